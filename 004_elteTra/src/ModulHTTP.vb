' Fetches files and text over HTTP. downloadFile uses the "http" prefix to choose between a
' download and a plain file copy. httpDownload builds the URL and the target path and hands them
' to doHttpDownload. doHttpDownload streams the response into the file, reports progress through
' ClassFortschritt and checks the byte count against Content-Length. getResponse is the shared
' place where request failures become messages and a Nothing result. webRequest returns a response
' body as a string for GET or POST, getDownloadDateiGröße asks only for a size, and
' getBasicAuthHeader builds an Authorization value.
Option Compare Text
Imports System.Net

Public Module ModulHTTP
    Public Function httpDownload(ByVal sURL As String, _
                                 ByVal proxy As System.Net.IWebProxy, _
                                 ByVal strFile As String, _
                                 ByVal strFolder As String, _
                                 ByVal fortschritt As ClassFortschritt, _
                                 Optional ByRef count As Integer = 0, _
                                 Optional ByVal updateFortschrittCount As Boolean = True, _
                                 Optional ByVal nurFallsNichtVorhanden As Boolean = False, _
                                 Optional ByVal cacheDeaktivieren As Boolean = False, _
                                 Optional ByVal inklMeldung As Boolean = True) As Boolean

        httpDownload = False

        Try

            ' The folder and file name are joined with "\", and the URL and file name with "/"
            ' below, so a trailing separator on either argument ends up doubled.
            Dim sTotalDownload As String = strFolder & "\" & strFile

            ' The result comes only from doHttpDownload, and inklMeldung decides whether messages
            ' are shown there.
            If Not doHttpDownload(sURL & "/" & strFile, proxy, sTotalDownload, fortschritt, count, updateFortschrittCount, nurFallsNichtVorhanden, cacheDeaktivieren, inklMeldung) Then Exit Function

            httpDownload = True


        Catch ex As Exception
            If inklMeldung Then showError(ex, 0, "")
        End Try

    End Function

    Public Function doHttpDownload(ByVal url As String, _
                                 ByVal proxy As System.Net.IWebProxy, _
                                 ByVal zielDatei As String, _
                                 ByVal fortschritt As ClassFortschritt, _
                                 Optional ByRef count As Integer = 0, _
                                 Optional ByVal updateFortschrittCount As Boolean = True, _
                                 Optional ByVal nurFallsNichtVorhanden As Boolean = False, _
                                 Optional ByVal cacheDeaktivieren As Boolean = False, _
                                 Optional ByVal inklMeldung As Boolean = True) As Boolean

        Dim httpReq As HttpWebRequest
        Dim httpResp As HttpWebResponse
        Dim httpRespStream As IO.BinaryReader = Nothing
        Dim FileStreamWriter As IO.BinaryWriter = Nothing
        Dim fStream As IO.FileStream = Nothing
        ' VB array bounds are inclusive, so this buffer holds 2049 bytes.
        Dim Buffer() As [Byte] = New [Byte](2048) {}
        Dim dateiLänge As Integer
        Dim gelesen As Integer

        doHttpDownload = False

        Try

            ' count is reset first, so every exit reports only the bytes handled in this call.
            count = 0
            httpReq = DirectCast(HttpWebRequest.Create(url), HttpWebRequest)

            If Not proxy Is Nothing Then httpReq.Proxy = proxy

            If cacheDeaktivieren Then
                httpReq.Headers.Add("Cache-Control", "deny-all")
                httpReq.Headers.Add("Cache-Control", "no-cache")
                httpReq.Headers.Add("Pragma", "deny-all")
                httpReq.Headers.Add("Pragma", "no-cache")
            End If

            ' getResponse has already shown any message, so a Nothing result just ends with False.
            httpResp = getResponse(httpReq, inklMeldung)
            If httpResp Is Nothing Then Exit Function

            ' ContentLength is -1 when the server sends no length. That value turns off both the
            ' skip test and the length check below.
            dateiLänge = CInt(httpResp.ContentLength)

            ' Skips the transfer when the existing file has exactly the announced size: 5000 bytes
            ' on disk against a Content-Length of 5000 counts as done, and count is set as if the
            ' file had been downloaded. With an unknown length (-1), the file is always fetched
            ' again.
            If nurFallsNichtVorhanden = True Then
                If existDatei(zielDatei) Then
                    If New IO.FileInfo(zielDatei).Length = dateiLänge Then
                        count = dateiLänge
                        httpResp.Close()
                        doHttpDownload = True
                        Exit Function
                    End If
                End If
            End If

            ' Gives the progress object its total, which is -1 when the length is unknown.
            If Not fortschritt Is Nothing And updateFortschrittCount Then
                fortschritt.setCount(dateiLänge)
            End If

            ' FileMode.Create truncates an existing file, so a cancelled or failed transfer leaves
            ' a partial file behind.
            fStream = New IO.FileStream(zielDatei, IO.FileMode.Create)

            httpRespStream = New IO.BinaryReader(httpResp.GetResponseStream())
            FileStreamWriter = New IO.BinaryWriter(fStream)

            Do
                If Not fortschritt Is Nothing Then
                    ' A False from update means the user cancelled. The function returns False,
                    ' and the Finally block closes the streams.
                    If Not fortschritt.update(count, "", 50) Then Exit Function
                End If

                ' Read returns 0 only at the end of the response. That last pass writes 0 bytes
                ' and ends the loop.
                gelesen = httpRespStream.Read(Buffer, 0, Buffer.Length)
                FileStreamWriter.Write(Buffer, 0, gelesen)
                count = count + gelesen
            Loop While Not gelesen = 0

            ' Each stream is closed and set to Nothing here, so the Finally block does not close
            ' it a second time.
            FileStreamWriter.Close()
            FileStreamWriter = Nothing
            httpRespStream.Close()
            httpRespStream = Nothing
            fStream.Close()
            fStream = Nothing

            ' Checked only when the server gave a length. For example, an expected 5000 against
            ' 4096 received shows this message (even when inklMeldung is False) and returns False.
            If Not dateiLänge = -1 Then
                If count <> dateiLänge Then
                    aBMsgBox("Download-Error: " & getName(zielDatei, "\") & vbCrLf & _
                             "Erwartete Länge: " & dateiLänge & vbCrLf & _
                             "Heruntergeladen: " & count, "", "", "", False, System.Windows.MessageBoxImage.None, False)
                    Exit Function
                End If
            End If

            doHttpDownload = True

        Catch ex As Exception
            If inklMeldung Then showError(ex, 0, "")
        Finally
            If Not FileStreamWriter Is Nothing Then FileStreamWriter.Close()
            If Not httpRespStream Is Nothing Then httpRespStream.Close()
            If Not fStream Is Nothing Then fStream.Close()
        End Try

    End Function


    ''' <summary>
    ''' Returns the response or Nothing. Every failure is reported here when inklMeldung is set, so
    ''' callers only have to test for Nothing.
    ''' </summary>
    Private Function getResponse(ByVal webreq As HttpWebRequest, Optional ByVal inklMeldung As Boolean = True) As HttpWebResponse
        Dim httpResp As HttpWebResponse = Nothing

        getResponse = Nothing

        Try
            httpResp = DirectCast(webreq.GetResponse, HttpWebResponse)
        Catch ex1 As WebException
            ' No response object means no HTTP answer came back, such as when the name can't be
            ' resolved or the connection fails.
            If ex1.Response Is Nothing Then
                If inklMeldung Then showError(ex1, 0, "")
                Exit Try
            End If
            ' A 404 gets a short message, and any other status gets the full error. Either way the
            ' error response is closed, and Nothing is returned because httpResp was never set.
            Select Case DirectCast(ex1.Response, System.Net.HttpWebResponse).StatusCode
                Case HttpStatusCode.NotFound
                    If inklMeldung Then aBMsgBox("Internet-Download: Datei nicht gefunden", "", "", "", False, System.Windows.MessageBoxImage.None, False)
                    ex1.Response.Close()
                    Exit Try
                Case Else
                    If inklMeldung Then showError(ex1, 0, "")
                    ex1.Response.Close()
                    Exit Try
            End Select
        Catch ex As Exception
            If inklMeldung Then showError(ex, 0, "")
            ' Any other exception also ends with Nothing.
            Exit Function
        End Try

        Return httpResp
    End Function


    Public Function downloadFile(ByVal sURL As String, _
                                 ByVal proxy As System.Net.IWebProxy, _
                                 ByVal strFile As String, _
                                 ByVal strFolder As String, _
                                 ByVal fortschritt As ClassFortschritt, _
                                 Optional ByRef count As Integer = 0, _
                                 Optional ByVal updateFortschrittCount As Boolean = True, _
                                 Optional ByVal nurFallsNichtVorhanden As Boolean = False, _
                                 Optional cacheDeaktivieren As Boolean = False, _
                                 Optional ByVal inklMeldung As Boolean = True) As Boolean

        downloadFile = False


        Try

            ' Without the "http" prefix, sURL is treated as a folder path and the file is copied.
            ' The progress, skip and cache options only affect the HTTP path.
            If isInternetDownload(sURL) Then
                downloadFile = httpDownload(sURL, proxy, strFile, strFolder, fortschritt, count, updateFortschrittCount, nurFallsNichtVorhanden, cacheDeaktivieren, inklMeldung)
            Else
                Dim quellDatei As String = sURL & "\" & strFile
                Dim zielDatei As String = strFolder & "\" & strFile
                FileCopy(quellDatei, zielDatei)
                ' count becomes the copied file's size. FileLen returns a Long, so CInt throws for
                ' files larger than Integer.MaxValue, and the function then returns False.
                count = CInt(FileLen(zielDatei))
                downloadFile = True
            End If


        Catch ex As Exception
            If inklMeldung Then showError(ex, 0, "")
        End Try

    End Function

    Public Function isInternetDownload(ByVal sURL As String) As Boolean
        isInternetDownload = False

        Try
            isInternetDownload = (Left(sURL, 4) = "http")
        Catch ex As Exception
            showError(ex, 0, "")
        End Try


    End Function


    Public Function webRequest(ByVal requestUrl As String, _
                               Optional ByVal method As String = "", _
                               Optional ByVal postData As String = "", _
                               Optional ByVal encoding As System.Text.Encoding = Nothing, _
                               Optional ByVal addPOSTHeaderUrlEncoded As Boolean = True) As String

        Dim postDataBytes As Byte() = Nothing

        webRequest = ""

        Try
            If encoding Is Nothing Then
                encoding = System.Text.Encoding.UTF8
            End If

            ' Empty post data leaves the byte array as Nothing.
            If postData <> "" Then
                postDataBytes = encoding.GetBytes(postData)
            End If

            ' Because postDataBytes is a Byte array, this call goes to the private overload, not
            ' back to this function.
            webRequest = ModulHTTP.webRequest(requestUrl, method, postDataBytes, encoding, addPOSTHeaderUrlEncoded)
        Catch ex As Exception
            showError(ex, 0, "")
        End Try

    End Function

    Private Function webRequest(ByVal requestUrl As String, _
                               Optional ByVal method As String = "", _
                               Optional ByVal postData As Byte() = Nothing, _
                               Optional ByVal encoding As System.Text.Encoding = Nothing, _
                               Optional ByVal addPOSTHeaderUrlEncoded As Boolean = True) As String

        Dim web As New WebClient
        Dim respData As Byte() = Nothing

        webRequest = ""

        Try
            ' "POST" is matched case-insensitively. Any other method, including "" or "PUT",
            ' performs a GET that ignores postData.
            If method = "POST" Then
                If encoding Is Nothing Then
                    encoding = System.Text.Encoding.UTF8
                End If

                web.Encoding = encoding
                If addPOSTHeaderUrlEncoded Then
                    ' The form content type is added unless the caller passes False.
                    web.Headers.Add("Content-Type", "application/x-www-form-urlencoded")
                End If

                respData = web.UploadData(requestUrl, method, postData)
                If respData Is Nothing Then Exit Function

                ' The response bytes are decoded with the same encoding that was used for the
                ' request body.
                webRequest = encoding.GetString(respData)
            Else
                ' DownloadString decodes with the WebClient's own default encoding, not with the
                ' encoding argument.
                webRequest = web.DownloadString(requestUrl)
            End If

        Catch ex As Exception
            showError(ex, 0, "")
        End Try

    End Function

    Public Function getDownloadDateiGröße(ByVal proxy As WebProxy, ByVal url As String, ByVal datei As String) As Integer

        getDownloadDateiGröße = 0

        Try

            Dim httpReq As HttpWebRequest
            Dim httpResp As HttpWebResponse

            ' Same URL shape as httpDownload: base and file name joined with "/".
            httpReq = DirectCast(HttpWebRequest.Create(url & "/" & datei), HttpWebRequest)
            If Not proxy Is Nothing Then httpReq.Proxy = proxy

            httpResp = getResponse(httpReq, True)
            If httpResp Is Nothing Then Exit Function

            ' Only the header is used, and Finally closes the response even though Return exits
            ' here. The result is -1 when no length is sent and 0 when the request fails.
            Try
                Return CInt(httpResp.ContentLength)
            Finally
                httpResp.Close()
            End Try

        Catch ex As Exception
            showError(ex, 0, "")
        End Try

    End Function

    Public Function getBasicAuthHeader(ByVal userName As String, _
                                       ByVal userPassword As String, _
                                   Optional ByVal inklHeaderName As Boolean = True) As String

        getBasicAuthHeader = ""

        Try
            ' With user "a" and password "b" this gives "a:b", whose Base64 is "YTpi". The result
            ' is then "Authorization: Basic YTpi", or "Basic YTpi" when inklHeaderName is False.
            Dim header As String = userName & ":" & userPassword
            ' The bytes come from Encoding.Default, so how non-ASCII characters are encoded
            ' depends on the platform's default encoding.
            header = System.Convert.ToBase64String(System.Text.Encoding.Default.GetBytes(header))

            getBasicAuthHeader = "Basic " & header
            If inklHeaderName Then
                getBasicAuthHeader = "Authorization: " & getBasicAuthHeader
            End If

        Catch ex As Exception
            showError(ex, 0, "")
        End Try

    End Function

End Module
