Option Compare Text

Imports System.Net
Imports System.IO
Imports elteTra

Public Module ModulFTP


    Public Function ftpUpload(ByVal quelldatei As String, ByVal zielOrdner As String, ByVal serverAdresse As String, ByVal serverBenutzer As String, ByVal serverPasswort As String, ByVal fortschritt As ClassFortschritt) As Boolean

        Dim bufferSize As Integer = 2048
        Dim buffer(bufferSize - 1) As Byte
        Dim fileSize As Integer
        Dim reqStream As Stream = Nothing
        Dim file As FileStream = Nothing

        ftpUpload = False

        Try

            Dim ftpFullPath As String = "ftp://" & serverAdresse & "/" & zielOrdner


            'Name der Datei, die auf dem Server angelegt wird
            Dim targetFile = ftpFullPath & "/" & getName(quelldatei, "\")

            If fortschritt IsNot Nothing Then fortschritt.update(0, "Ziel-Ordner anlegen ...", 0)

            ' The upload is never attempted when the target folder can neither be found nor
            ' created.
            If Not createFtpFolder(ftpFullPath, serverBenutzer, serverPasswort) Then Exit Function


            'Create FTP request
            Dim ftpReq As FtpWebRequest = DirectCast(WebRequest.Create(targetFile), FtpWebRequest)
            ' KeepAlive = False ends the control connection after this request, and binary mode
            ' sends the bytes unchanged.
            ftpReq.KeepAlive = False
            ftpReq.UseBinary = True
            ftpReq.Credentials = New NetworkCredential(serverBenutzer, serverPasswort)
            ftpReq.Method = WebRequestMethods.Ftp.UploadFile

            'Get io stream 
            reqStream = ftpReq.GetRequestStream()

            'Upload file
            file = New FileStream(quelldatei, FileMode.Open, FileAccess.Read)
            Dim sGes = getWertAlsString(file.Length)

            ' The progress maximum is the file length in bytes, and update later receives
            ' file.Position on the same scale.
            If fortschritt IsNot Nothing Then fortschritt.setCount(file.Length)

            Do
                fileSize = file.Read(buffer, 0, bufferSize)
                ' Read returns 0 only at end of file. The abort flag is checked before each write,
                ' so an abort stops after the last chunk already sent.
                If fileSize = 0 Or (fortschritt IsNot Nothing AndAlso fortschritt.actAbbruch) Then Exit Do

                'Update Status
                If fortschritt IsNot Nothing Then
                    ' Position is read after Read, so the reported count already includes the
                    ' chunk about to be written. For example, the first update shows 2048 for a
                    ' large file.
                    fortschritt.update(file.Position, "Upload läuft: " & getWertAlsString(file.Position) & "/" & sGes, 0)
                End If

                'upload next package
                reqStream.Write(buffer, 0, fileSize)
            Loop

            'Close & disconnect
            file.Close()
            reqStream.Close()

            If fortschritt IsNot Nothing Then
                If fortschritt.actAbbruch Then
                    fortschritt.update(0, "Upload abgebrochen", 0)
                Else
                    fortschritt.update(0, "Upload erfolgreich", 0)
                End If
            End If

            ' With no progress object, a finished loop always counts as success.
            Return fortschritt Is Nothing OrElse Not fortschritt.actAbbruch


        Catch ex As Exception
            showError(ex, 0, "")
        Finally
            ' The streams are closed again here so an exception mid-transfer does not leave them
            ' open. Closing an already closed stream has no effect.
            If file IsNot Nothing Then file.Close()
            If reqStream IsNot Nothing Then reqStream.Close()
        End Try

    End Function
    ''' <summary>
    ''' Abfrage, ob Ordner auf FTP-Server existiert
    ''' </summary>
    ''' <param name="serverOrdner">FTP-Serveradresse mit Ordner (Format: ftp://Server/Ordner)</param>
    ''' <param name="ftpServerBenutzer">Benutzer-Name auf dem Server</param>
    ''' <param name="ftpServerPasswort">Passwort auf dem Server</param>
    ''' <returns>True, falls Ordner existiert</returns>
    Private Function checkFtpFolderExists(ByVal serverOrdner As String, ByVal ftpServerBenutzer As String, ByVal ftpServerPasswort As String) As Boolean

        Dim responseStream As Stream
        Dim reader As StreamReader = Nothing
        Dim response As FtpWebResponse = Nothing
        Dim strBufferData As StringReader = Nothing

        checkFtpFolderExists = False

        Try

            ' A malformed URL returns False without any network call.
            If Not Uri.IsWellFormedUriString(serverOrdner, UriKind.Absolute) Then Exit Function

            'Nach letztem Schrägstrich suchen
            Dim last_space As Integer = lastInStr(serverOrdner, "/")

            'Serverpfad bis zum letzten Schrägstrich abschneiden
            Dim ftpServerAdresse = Left(serverOrdner, last_space)

            Dim serverVerzeichnis = Mid(serverOrdner, last_space + 1)


            'Create request
            Dim request As FtpWebRequest = DirectCast(WebRequest.Create(ftpServerAdresse), FtpWebRequest)
            request.KeepAlive = False
            request.Credentials = New NetworkCredential(ftpServerBenutzer, ftpServerPasswort)
            'Use NLST to fetch directory contents ..
            request.Method = WebRequestMethods.Ftp.ListDirectory

            response = DirectCast(request.GetResponse(), FtpWebResponse)
            responseStream = response.GetResponseStream()

            reader = New StreamReader(responseStream)

            'Text einlesen
            strBufferData = New StringReader(reader.ReadToEnd)

            ' The listing is already buffered in strBufferData, so the connection can be released
            ' before the names are scanned.
            response.Close()
            reader.Close()

            'Directorynamen auslesen
            While strBufferData.Peek > 0
                If strBufferData.ReadLine() = serverVerzeichnis Then
                    Return True
                End If

            End While

        Catch ex As Exception
            ' Any failure, including a refused listing, yields False, which makes createFtpFolder
            ' go on to issue MakeDirectory.
            showError(ex, 0, "")
        Finally
            If strBufferData IsNot Nothing Then strBufferData.Close()
            If reader IsNot Nothing Then reader.Close()
            If response IsNot Nothing Then response.Close()
        End Try

    End Function
    ''' <summary>
    ''' Anlegen eines Ornders auf Ftp-Server
    ''' </summary>
    ''' <param name="serverOrdner">FTP-Serveradresse mit Ordner (Format: ftp://Server/Ordner)</param>
    ''' <param name="ftpServerBenutzer">Benutzer-Name auf dem Server</param>
    ''' <param name="ftpServerPasswort">Passwort auf dem Server</param>
    ''' <returns>True, falls Ordner angelegt oder schon existiert</returns>
    Private Function createFtpFolder(ByVal serverOrdner As String, ByVal ftpServerBenutzer As String, ByVal ftpServerPasswort As String) As Boolean
        ' Creates only the last path segment, and only when checkFtpFolderExists does not report
        ' it. The result is True if the folder already existed or the server answered
        ' PathnameCreated (257). A refusal from GetResponse is caught and yields False.
        createFtpFolder = False

        Try

            If Not Uri.IsWellFormedUriString(serverOrdner, UriKind.Absolute) Then Exit Function

            If Not checkFtpFolderExists(serverOrdner, ftpServerBenutzer, ftpServerPasswort) Then

                'Create FTP request
                Dim request As FtpWebRequest = DirectCast(WebRequest.Create(serverOrdner), FtpWebRequest)
                request.KeepAlive = False
                request.Credentials = New NetworkCredential(ftpServerBenutzer, ftpServerPasswort)
                request.Method = WebRequestMethods.Ftp.MakeDirectory
                Dim response = DirectCast(request.GetResponse, FtpWebResponse)
                Dim statusCode = response.StatusCode


                response.Close()

                ' Any other status code from MakeDirectory counts as failure.
                If statusCode <> FtpStatusCode.PathnameCreated Then Exit Function
            End If

            Return True

        Catch ex As Exception
            showError(ex, 0, "")
        End Try

    End Function


End Module
