Imports System.Net
Imports System.Net.NetworkInformation

Module modCheckNetworkConn

    ' The vendor's address, whose way through the system's proxy is checked.
    Private ReadOnly uriVendor As New Uri("http://downloads.vendor.example/")

    ''' <summary>
    ''' Whether a network connection is up.
    ''' </summary>
    Friend Function CheckConnection() As Boolean
        Return NetworkInterface.GetIsNetworkAvailable()
    End Function

    ''' <summary>
    ''' Nothing where the system's proxy setting sends the vendor's address direct; else
    ''' "proxy host:port,flag", the flag "AUTHENTICATE" where the proxy asks for credentials (407),
    ''' "NONE" otherwise.
    ''' </summary>
    Friend Function checkProxyServer() As String
        Dim wpSystem As IWebProxy = WebRequest.GetSystemWebProxy()
        If wpSystem.IsBypassed(uriVendor) Then
            Return Nothing
        End If
        Dim sFlag As String = "NONE"
        Try
            Dim wrCheck As HttpWebRequest = CType(WebRequest.Create(uriVendor), HttpWebRequest)
            wrCheck.Proxy = wpSystem
            wrCheck.Method = "HEAD"
            wrCheck.GetResponse().Close()
        Catch ex As WebException
            Dim wrAnswer As HttpWebResponse = TryCast(ex.Response, HttpWebResponse)
            If wrAnswer IsNot Nothing AndAlso wrAnswer.StatusCode = HttpStatusCode.ProxyAuthenticationRequired Then
                sFlag = "AUTHENTICATE"
            End If
        End Try
        Return wpSystem.GetProxy(uriVendor).Authority & "," & sFlag
    End Function
End Module
