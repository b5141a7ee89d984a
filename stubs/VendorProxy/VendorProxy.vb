' Stand-in for the vendor's web server behind a proxy, which cannot be had here: an HTTP proxy on
' 127.0.0.1 that http_proxy points at. Run as VendorProxy.exe PORT [USER PASSWORD]. It answers a
' GET of the vendor's thankyou.html with 200 and a short page and prints the MID that it got, other
' requests with 404; given a user and a password, it answers 407 (Proxy-Authenticate: Basic) to
' every request that does not carry them.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text

Module VendorProxy

    Sub Main(ByVal args As String())
        Dim sCredentials As String = Nothing
        If args.Length >= 3 Then
            sCredentials = "Basic " & Convert.ToBase64String(Encoding.UTF8.GetBytes(args(1) & ":" & args(2)))
        End If
        Dim tcpListener As New TcpListener(IPAddress.Loopback, CInt(args(0)))
        tcpListener.Start()
        Console.WriteLine("Listening on 127.0.0.1:" & args(0))
        Do
            Using tcpClient As TcpClient = tcpListener.AcceptTcpClient()
                Dim nsClient As NetworkStream = tcpClient.GetStream()
                Dim srRequest As New StreamReader(nsClient, Encoding.ASCII)
                Dim sRequestLine As String = srRequest.ReadLine()
                Dim sAuthorization As String = Nothing
                Dim sHeader As String = srRequest.ReadLine()
                Do While Not String.IsNullOrEmpty(sHeader)
                    If sHeader.StartsWith("Proxy-Authorization:", StringComparison.OrdinalIgnoreCase) Then
                        sAuthorization = sHeader.Substring(20).Trim()
                    End If
                    sHeader = srRequest.ReadLine()
                Loop
                If sRequestLine Is Nothing Then Continue Do

                Dim asRequest As String() = sRequestLine.Split(" "c)
                Dim uriRequest As New Uri(asRequest(1), UriKind.RelativeOrAbsolute)
                Dim sStatus As String = "404 Not Found"
                Dim sExtraHeader As String = ""
                Dim sBody As String = "<html><body>Not found</body></html>"
                If sCredentials IsNot Nothing AndAlso sAuthorization <> sCredentials Then
                    sStatus = "407 Proxy Authentication Required"
                    sExtraHeader = "Proxy-Authenticate: Basic realm=""vendor proxy""" & vbCrLf
                    sBody = "<html><body>Proxy authentication required</body></html>"
                ElseIf asRequest(0) = "GET" AndAlso uriRequest.IsAbsoluteUri AndAlso uriRequest.AbsolutePath.EndsWith("/thankyou.html") Then
                    For Each sPair As String In uriRequest.Query.TrimStart("?"c).Split("&"c)
                        If sPair.StartsWith("MID=") Then Console.WriteLine("MID=" & Uri.UnescapeDataString(sPair.Substring(4)))
                    Next
                    sStatus = "200 OK"
                    sBody = "<html><body>Thank you for installing xCELLcolor.</body></html>"
                End If
                Dim abBody As Byte() = Encoding.UTF8.GetBytes(sBody)
                Dim abHead As Byte() = Encoding.ASCII.GetBytes("HTTP/1.1 " & sStatus & vbCrLf & sExtraHeader & "Content-Type: text/html" & vbCrLf & "Content-Length: " & abBody.Length & vbCrLf & "Connection: close" & vbCrLf & vbCrLf)
                nsClient.Write(abHead, 0, abHead.Length)
                If asRequest(0) <> "HEAD" Then nsClient.Write(abBody, 0, abBody.Length)
            End Using
        Loop
    End Sub
End Module
