Imports System.IO
Imports System.Net

Module modWebRequest

    ''' <summary>
    ''' Sends the request through the system's proxy, with the user's credentials for the proxy where
    ''' sProxyFlag is "AUTHENTICATE", and returns the response's body.
    ''' </summary>
    Friend Function getWebRequest(ByVal sUrl As String, ByVal bKeepAlive As Boolean, ByVal sMethod As String, ByVal ccCookies As CookieContainer, ByVal sUserAgent As String, ByVal sUser As String, ByVal sPassword As String, ByVal sProxyFlag As String) As String
        Dim wrRequest As HttpWebRequest = CType(WebRequest.Create(sUrl), HttpWebRequest)
        wrRequest.KeepAlive = bKeepAlive
        wrRequest.Method = sMethod
        wrRequest.CookieContainer = ccCookies
        wrRequest.UserAgent = sUserAgent
        wrRequest.Proxy = WebRequest.GetSystemWebProxy()
        If sProxyFlag = "AUTHENTICATE" Then
            wrRequest.Proxy.Credentials = New NetworkCredential(sUser, sPassword)
        End If
        Using wrResponse As WebResponse = wrRequest.GetResponse()
            Using srBody As New StreamReader(wrResponse.GetResponseStream())
                Return srBody.ReadToEnd()
            End Using
        End Using
    End Function
End Module
