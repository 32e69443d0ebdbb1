' Stand-in for the maker's download server and an HTTP proxy in front of it (the machine has no
' network). Usage: mono Proxy.exe <port> [user:password]
' Listens on 127.0.0.1:<port>, forwards nothing and answers each request itself:
'   with user:password, a request without that Proxy-Authorization (Basic) gets 407;
'   http://<host>/ (the connectivity probe) gets 200 with a small page;
'   http://<host>/thankyou.html?MID=... gets 200 and prints "thankyou.html MID=<value>";
'   anything else gets 404. One line is printed per request.
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

Module Proxy
    Private g_sAuth As String = Nothing

    Sub Main(ByVal args() As String)
        If args.Length < 1 Then
            Console.WriteLine("Usage: mono Proxy.exe <port> [user:password]")
            Environment.Exit(1)
        End If
        If args.Length > 1 Then g_sAuth = "Basic " & Convert.ToBase64String(Encoding.UTF8.GetBytes(args(1)))
        Dim listener As New TcpListener(IPAddress.Loopback, CInt(args(0)))
        listener.Start()
        Say("Proxy listening on 127.0.0.1:" & args(0) & If(g_sAuth Is Nothing, "", " (sign-in required)"))
        Do
            Dim client As TcpClient = listener.AcceptTcpClient()
            Dim th As New Thread(AddressOf Serve)
            th.IsBackground = True
            th.Start(client)
        Loop
    End Sub

    ' Serves the requests of one connection until the client closes it or asks to close.
    Private Sub Serve(ByVal oClient As Object)
        Dim client As TcpClient = CType(oClient, TcpClient)
        Try
            Dim ns As NetworkStream = client.GetStream()
            Dim reader As New StreamReader(ns, Encoding.ASCII)
            Do
                Dim sLine As String = reader.ReadLine()
                If sLine Is Nothing Then Exit Do
                If sLine = "" Then Continue Do
                Dim parts() As String = sLine.Split(" "c)
                Dim headers As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
                Dim sHeader As String = reader.ReadLine()
                Do While Not String.IsNullOrEmpty(sHeader)
                    Dim i As Integer = sHeader.IndexOf(":"c)
                    If i > 0 Then headers(sHeader.Substring(0, i).Trim) = sHeader.Substring(i + 1).Trim
                    sHeader = reader.ReadLine()
                Loop
                ' Only a body announced by Content-Length is read off the stream here. A body sent
                ' with chunked Transfer-Encoding is not decoded, although an HTTP/1.1 server must
                ' decode it, so its bytes would be read as the next request line.
                If headers.ContainsKey("Content-Length") Then
                    Dim body(CInt(headers("Content-Length")) - 1) As Char
                    reader.ReadBlock(body, 0, body.Length)
                End If

                Dim sStatus As String, sPage As String, sExtra As String = "", sMID As String = Nothing
                Dim u As Uri = New Uri(New Uri("http://127.0.0.1/"), parts(1))
                ' The header must equal the expected text exactly, so a scheme sent as "basic"
                ' gets 407 here, whereas HTTP treats the scheme name case-insensitively.
                If g_sAuth IsNot Nothing AndAlso Not (headers.ContainsKey("Proxy-Authorization") AndAlso headers("Proxy-Authorization") = g_sAuth) Then
                    sStatus = "407 Proxy Authentication Required"
                    sPage = "<html><body>Proxy sign-in required.</body></html>"
                    sExtra = "Proxy-Authenticate: Basic realm=""proxy""" & vbCrLf
                ElseIf u.AbsolutePath = "/" Then
                    sStatus = "200 OK"
                    sPage = "<html><body>" & u.Host & " is reachable.</body></html>"
                ElseIf u.AbsolutePath.ToLower = "/thankyou.html" Then
                    sStatus = "200 OK"
                    sPage = "<html><body>Thank you.</body></html>"
                    sMID = ""
                    For Each q As String In u.Query.TrimStart("?"c).Split("&"c)
                        If q.ToUpper.StartsWith("MID=") Then sMID = Uri.UnescapeDataString(q.Substring(4))
                    Next
                Else
                    sStatus = "404 Not Found"
                    sPage = "<html><body>Not found.</body></html>"
                End If

                Dim sConn As String = ""
                If headers.ContainsKey("Proxy-Connection") Then sConn = headers("Proxy-Connection")
                If headers.ContainsKey("Connection") Then sConn = headers("Connection")
                Dim bClose As Boolean = sConn.ToLower = "close" OrElse (parts.Length > 2 AndAlso parts(2) = "HTTP/1.0" AndAlso sConn.ToLower <> "keep-alive")
                Dim b() As Byte = Encoding.UTF8.GetBytes(sPage)
                Dim sHead As String = "HTTP/1.1 " & sStatus & vbCrLf & sExtra &
                    "Content-Type: text/html; charset=utf-8" & vbCrLf &
                    "Content-Length: " & b.Length & vbCrLf &
                    If(bClose, "Connection: close", "Connection: keep-alive") & vbCrLf & vbCrLf
                Dim h() As Byte = Encoding.ASCII.GetBytes(sHead)
                ns.Write(h, 0, h.Length)
                ns.Write(b, 0, b.Length)
                ns.Flush()
                Say(parts(0) & " " & parts(1) & " " & sStatus.Substring(0, 3))
                If sMID IsNot Nothing Then Say("thankyou.html MID=" & sMID)
                If bClose Then Exit Do
            Loop
        Catch ex As Exception
            Say("Connection error: " & ex.Message)
        Finally
            client.Close()
        End Try
    End Sub

    Private Sub Say(ByVal s As String)
        SyncLock GetType(Proxy)
            Console.WriteLine(s)
            Console.Out.Flush()
        End SyncLock
    End Sub

End Module
