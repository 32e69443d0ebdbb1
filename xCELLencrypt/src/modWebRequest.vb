Imports Microsoft.Win32
Imports System.Net
Imports System.IO

''' <summary>
''' Sends HTTP requests, optionally through a proxy.
''' </summary>
Module modWebRequest
    ''' <summary>
    ''' Returns the body as UTF-8 text, or as Base64 when blnModeBinary is set. A 407 proxy error
    ''' returns "-1". Any other failure is rethrown as one generic exception.
    ''' </summary>
    Friend Function getWebRequest(myURI As String, blnModeBinary As Boolean, Optional strRequestMethod As String = "GET", Optional strPostData As String = Nothing, Optional strUserAgent As String = Nothing, Optional strProxyUserName As String = Nothing, Optional strProxyPassword As String = Nothing, Optional strProxyServer As String = Nothing) As String
        Try
            Dim strResult As String
            Dim myHttpWebRequest As HttpWebRequest = CType(WebRequest.Create(myURI), HttpWebRequest)
            Dim myHttpWebResponse As HttpWebResponse
            Dim receiveStream As Stream

            '--- proxies and credentials
            If Not strProxyServer = vbNullString Then
                Dim myWebProxy As New WebProxy
                myWebProxy.Address = New Uri(strProxyServer)
                ' VB treats Nothing and "" as equal, so credentials are set only when both are
                ' non-empty.
                If Not strProxyUserName = vbNullString And Not strProxyPassword = vbNullString Then
                    myWebProxy.Credentials = New NetworkCredential(strProxyUserName, strProxyPassword)
                End If
                myHttpWebRequest.Proxy = myWebProxy
            End If

            '--- User agent
            myHttpWebRequest.UserAgent = strUserAgent

            '--- HTTP POST method
            If strRequestMethod.ToUpper = "POST" Then
                ' Method, ContentLength and the headers must be set before GetRequestStream, and
                ' the body must be written before GetResponse. A Nothing strPostData throws and
                ' surfaces as the generic exception.
                myHttpWebRequest.Method = strRequestMethod.ToUpper
                myHttpWebRequest.ContentType = "application/x-www-form-urlencoded"
                Dim bytesForPosting() As Byte = System.Text.Encoding.UTF8.GetBytes(strPostData)
                myHttpWebRequest.ContentLength = bytesForPosting.Length
                Dim newStream As Stream = myHttpWebRequest.GetRequestStream()
                newStream.Write(bytesForPosting, 0, bytesForPosting.Length)
                newStream.Close()
            End If

            '--- get the web response
            myHttpWebResponse = CType(myHttpWebRequest.GetResponse, HttpWebResponse)
            receiveStream = myHttpWebResponse.GetResponseStream()

            If blnModeBinary = True Then '/*handle binary response*/
                Dim myReader As BinaryReader = New BinaryReader(receiveStream)
                Dim myBinary() As Byte = {}
                ' Reads exactly ContentLength bytes. When the server sends no length, the value is
                ' -1 and the stream is read to its end.
                If myHttpWebResponse.ContentLength < 0 Then
                    Dim msBinary As New MemoryStream
                    receiveStream.CopyTo(msBinary)
                    myBinary = msBinary.ToArray
                Else
                    myBinary = myReader.ReadBytes(CInt(myHttpWebResponse.ContentLength))
                End If

                strResult = Convert.ToBase64String(myBinary)

            Else '/*handle string response*/

                ' Pipes the stream to a higher level stream reader with the required encoding format. 
                Dim encode As System.Text.Encoding = System.Text.Encoding.GetEncoding("utf-8")
                Dim readStream As New StreamReader(receiveStream, encode)

                strResult = readStream.ReadToEnd

                readStream.Close()

            End If

            receiveStream.Close()
            myHttpWebResponse.Close()

            Return strResult

        Catch ex As Exception
            ' A proxy's 407 is found by its status code, whatever the language of the message.
            If TypeOf ex Is WebException AndAlso TypeOf CType(ex, WebException).Response Is HttpWebResponse AndAlso CType(CType(ex, WebException).Response, HttpWebResponse).StatusCode = HttpStatusCode.ProxyAuthenticationRequired Then Return "-1"
            Throw New Exception("Webrequest: Check network configuration.")
        End Try
    End Function
    Private Function getHomePageURL(myURI As String, blnUseProxyServer As Boolean, Optional strUserAgent As String = Nothing, Optional strProxyUserName As String = Nothing, Optional strProxyPassword As String = Nothing, Optional strProxyServer As String = Nothing) As String
        Dim strResult As String
        Try
            Dim myHttpWebRequest As HttpWebRequest = CType(WebRequest.Create(myURI), HttpWebRequest)

            '--- proxies and credentials
            If blnUseProxyServer Then
                Dim myWebProxy As New WebProxy
                myWebProxy.Address = New Uri(strProxyServer)
                If Not strProxyUserName = vbNullString And Not strProxyPassword = vbNullString Then
                    myWebProxy.Credentials = New NetworkCredential(strProxyUserName, strProxyPassword)
                End If
                myHttpWebRequest.Proxy = myWebProxy
            End If

            '--- User agent
            myHttpWebRequest.UserAgent = strUserAgent

            '--- get the web response
            Dim myHttpWebResponse As HttpWebResponse = CType(myHttpWebRequest.GetResponse, HttpWebResponse)
            strResult = myHttpWebResponse.ResponseUri.ToString
            myHttpWebResponse.Close()

            ' A final URI that does not start with myURI gives Nothing.
            strResult = If(strResult.StartsWith(myURI, StringComparison.OrdinalIgnoreCase), strResult.Substring(myURI.Length), Nothing)
        Catch ex As Exception
            strResult = Nothing
        End Try
        Return strResult
    End Function
End Module
