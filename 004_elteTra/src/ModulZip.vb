' Wraps ClassZIP in one-call helpers. Each helper creates a ClassZIP inside a Using block, does
' one add and save, extraction or count, and disposes it so the archive is closed before
' returning. Writing helpers pass an empty archive name so nothing is opened, then add one file or
' stream and save to the target. Reading helpers open the given archive with the password.
' setPassword is also called by ClassZIP, both in its constructor and when it re-opens a saved
' archive to verify it.
Option Compare Text
Imports System.IO
Imports Dart.PowerTCP.Zip

''' <summary>
''' Zip-Erweiterungen
''' </summary>
''' <remarks></remarks>
Public Module ModulZip
    ''' <summary>
    ''' Zip-Datei erstellen
    ''' </summary>
    ''' <param name="von">Datei bzw. Verzeichnis</param>
    ''' <param name="nach">Datei in die gezippt wird</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function zipDatei(von As String, nach As String, kennwort As String, Optional internerDateiName As String = "") As Boolean
        zipDatei = False
        Try
            ' The old target is removed first. If it were not, ClassZIP.save would still delete
            ' it, because its overwrite flag defaults to True.
            If existDatei(nach) Then deleteFile(nach)
            'Sicherstellen, dass das Verzeichnis existiert!
            createOrdner(cutName(nach))

            'Zip-datei erstellen
            Using zipOBJ As New ClassZIP("", kennwort)
                ' An empty internerDateiName keeps the source name. If von ends in "*.*", the
                ' pattern is added as is and the name is ignored.
                zipOBJ.add(von, , internerDateiName)
                zipOBJ.save(nach)
            End Using
            zipDatei = True
        Catch ex As Exception
            showError(ex)
        End Try
    End Function

    ''' <summary>
    ''' Unlike zipDatei, this does not delete the old target or create the target folder beforehand.
    ''' </summary>
    Public Function zipFromStream(vonStream As MemoryStream, nach As String, kennwort As String, internerDateiName As String) As Boolean
        zipFromStream = False
        Try
            Using zipOBJ As New ClassZIP("", kennwort)
                zipOBJ.add(vonStream, , internerDateiName)
                zipOBJ.save(nach)
            End Using
            zipFromStream = True
        Catch ex As Exception
            showError(ex)
        End Try
    End Function
    ''' <summary>
    ''' Einzelne Datei aus einer Zipdatei nach entpacken
    ''' </summary>
    ''' <param name="vonZipDatei"></param>
    ''' <param name="nachOrdner"></param>
    ''' <param name="kennwort"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function unzipDatei(vonZipDatei As String, nachOrdner As String, kennwort As String, Optional ByRef dateiNameInZip As String = "", Optional dateiNachName As String = "", Optional überschreiben As Boolean = True) As Boolean
        unzipDatei = False
        Try
            Using zipOBJ As New ClassZIP(vonZipDatei, kennwort)
                ' If dateiNameInZip is empty, the first entry is extracted and its name is written
                ' back through the ByRef parameter.
                zipOBJ.unzipDatei(dateiNameInZip, nachOrdner, dateiNachName, überschreiben)

            End Using
            unzipDatei = True
        Catch ex As Exception
            showError(ex)
        End Try
    End Function


    Public Function unzipToStream(vonZipDatei As String, kennwort As String, Optional ByRef dateiNameInZip As String = "") As Stream
        unzipToStream = Nothing
        Try
            Using zipOBJ As New ClassZIP(vonZipDatei, kennwort)
                ' Disposing zipOBJ only clears and disposes its archive. The MemoryStream returned
                ' here was created separately and rewound to position 0, so it stays readable for
                ' the caller.
                unzipToStream = zipOBJ.unzipToStream(dateiNameInZip)
            End Using
        Catch ex As Exception
            showError(ex)
        End Try
    End Function

    ''' <summary>
    ''' Gibt die Anzahl der Dateien in einer ZIP-Datei wieder.
    ''' </summary>
    ''' <param name="zipDatei">Name der Zip-Datei</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function getZipDateiAnzahl(zipDatei As String, Optional mitMeldung As Boolean = True) As Integer
        ' -1 marks an exception that escaped. A successful count returns 0 or more.
        getZipDateiAnzahl = -1
        'Um eine Sperren in der DLL zu vermeiden!
        Try
            ' mitMeldung is passed through so that an error while opening the archive shows no
            ' message.
            Using zipOBJ As New ClassZIP(zipDatei, "", , mitMeldung)
                getZipDateiAnzahl = zipOBJ.count()
            End Using
        Catch ex As Exception
            If mitMeldung Then showError(ex)
        End Try
    End Function

    Public Function unzipAll(vonZipDatei As String, nachOrdner As String, kennwort As String, Optional überschreiben As Boolean = True) As Boolean
        unzipAll = False
        Try
            Using zipOBJ As New ClassZIP(vonZipDatei, kennwort)
                ' The structure flag is left at False, so entries are extracted without their
                ' stored folders.
                zipOBJ.unzipAll(nachOrdner, , überschreiben)
            End Using
            unzipAll = True
        Catch ex As Exception
            showError(ex)
        End Try
    End Function

    Public Sub setPassword(zipDatei As Archive, kennwort As String)
        Try
            Dim enc As Encryption
            ' Encryption is turned on only when a password is given. For example, "" gives None,
            ' and any other text gives Standard.
            If kennwort = "" Then
                enc = Encryption.None
            Else
                enc = Encryption.Standard
            End If
            zipDatei.DefaultEncryption() = enc
            zipDatei.Password() = kennwort
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

End Module
