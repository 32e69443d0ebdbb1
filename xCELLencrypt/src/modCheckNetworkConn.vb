' Checks network availability by resolving the local host name, retrying for a bounded time, and
' looks up the default proxy for web requests.
Imports System.Threading
Imports System.Net

Module modCheckNetworkConn
    Private ReadOnly Property Connected() As Boolean
        Get
            Try
                Return Not Dns.GetHostEntry(Dns.GetHostName).AddressList(0).ToString _
                   = IPAddress.Parse("127.0.0.1").ToString
            Catch
                Return False
            End Try
        End Get
    End Property

    'checks for connection
    Friend Function CheckConnection() As Boolean
        'check for connection
        Dim i As Integer = 0
        ' Checks up to 21 times with 7-second sleeps between, so it gives up after about 140
        ' seconds of waiting and returns True as soon as a check passes.
        While Not Connected
            If i < 20 Then
                Thread.Sleep(7000)
                i += 1
            Else
                Return False
            End If
        End While
        Return True

    End Function
    Friend Function checkProxyServer() As String
        Dim _webRequest As HttpWebRequest = CType(WebRequest.Create("http://www.google.com"), HttpWebRequest)  'gets HttpWebReq object
        Dim _proxyServer As IWebProxy = _webRequest.Proxy
        Dim endpoint As String
        If _proxyServer IsNot Nothing Then
            endpoint = _proxyServer.GetProxy(_webRequest.RequestUri).ToString
            ' GetProxy returns the request URI itself when no proxy applies, which yields Nothing;
            ' otherwise a test request goes through the proxy and a "-1" result appends
            ' ",AUTHENTICATE" to the returned endpoint.
            If _webRequest.RequestUri.AbsoluteUri.Equals(endpoint) Then
                Return Nothing
            Else

                If getWebRequest("http://www.google.com", False, "GET", Nothing, Nothing, Nothing, Nothing, endpoint).Equals("-1") Then
                    endpoint &= ",AUTHENTICATE"
                    Return endpoint
                Else
                    Return endpoint

                End If
            End If
        Else
            Console.WriteLine("Proxy is null; no proxy will be used")
        End If

        Return Nothing
    End Function

End Module
