Option Compare Text
Imports System.IO
Imports System.Windows
Imports Dart.PowerTCP.Zip

''' <summary>
''' Klasse für die Behandlung von ZIP-Dateien
'''Um zu verhindern, dass die DLL gesperrt wird, möglichst die Zip-Klasse immer mit "Using" binden
''' </summary>
''' <remarks></remarks>
Public Class ClassZIP
    Implements IDisposable
    Private WithEvents actZip As Archive

    ''' <summary>
    ''' Initialisiert die Zip-Klasse
    ''' </summary>
    ''' <param name="zipDatei">ZIP-Datei, die geöffnet werden soll</param>
    ''' <param name="kennwort">ggf. Kennwort der ZIP-Datei</param>
    ''' <param name="pfadErhalten">Wenn beim Hinzufügen ein Pfad angegeben wird, soll dieser erhalten bleiben?</param>
    ''' <remarks></remarks>
    Public Sub New(zipDatei As String, kennwort As String, Optional pfadErhalten As Boolean = False, Optional mitMeldung As Boolean = True)
        ' Errors are caught here, so the object is always created even if opening fails. With
        ' mitMeldung = False that failure is silent.
        Try
            'Klasse initialisieren
            actZip = New Archive
            'Standardmäßig den Systemtempordner verwenden!
            actZip.TempFileDirectory() = getTempOrdnerSystem()
            actZip.Delimiter() = vbNullChar
            actZip.PreservePath() = pfadErhalten
            ' An empty password leaves the archive's default encryption untouched.
            If kennwort <> "" Then setPassword(actZip, kennwort)
            'Die ZipDatei öffnen
            If zipDatei <> "" Then actZip.Open(zipDatei)
        Catch ex As Exception
            'Fehlermeldung
            If mitMeldung Then showError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Einer ZIP-Datei eine Datei hinzufügen
    ''' </summary>
    ''' <param name="vonDatei">Hinzuzufügende Datei</param>
    ''' <param name="inklUnterverzeichnisse">Wenn als "vondatei" ein Verzeichnis angegeben wird, sollen dann auch alle Verzeichnisse hinzugefügt werden?</param>
    ''' <remarks></remarks>
    Public Sub add(vonDatei As String, Optional inklUnterverzeichnisse As Boolean = False, Optional internalFileName As String = "", Optional path As String = "")
        Try
            ' IncludeSubs stays set on the archive for later adds.
            actZip.IncludeSubs() = inklUnterverzeichnisse
            Dim item As ArchiveItem
            ' Only a "*.*" name goes to the library as a pattern. Any other name becomes a single
            ' item so that its name and path can be overridden.
            If getName(vonDatei) <> "*.*" Then
                item = New ArchiveItem(vonDatei)
                If internalFileName <> "" Then
                    item.Name = internalFileName
                End If
                ' The path argument is used only if pfadErhalten was True in the constructor;
                ' otherwise it is ignored.
                If actZip.PreservePath = True Then
                    item.Path() = path
                End If
                actZip.Add(item)
            Else
                actZip.Add(vonDatei)
            End If

        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    Public Sub add(vonStream As Stream, Optional inklUnterverzeichnisse As Boolean = False, Optional internalFileName As String = "", Optional path As String = "")
        Try
            actZip.IncludeSubs() = inklUnterverzeichnisse
            Dim item = New ArchiveItem(vonStream)
            If internalFileName <> "" Then
                item.Name = internalFileName
            End If
            If actZip.PreservePath = True Then
                item.Path() = path
            End If
            actZip.Add(item)
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Aktuelle Zip-Datei nach "nachDatei" speichern
    ''' </summary>
    ''' <param name="nachDatei"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>

    Public Function save(nachDatei As String, Optional überschreiben As Boolean = True) As Boolean
        Dim anzahl As Integer = 0
        Dim tempDatei As String = Nothing
        Save = False
        Try
            ' The existing target is deleted before the archive is built, so a failed build leaves
            ' no target file behind.
            If überschreiben And existDatei(nachDatei) Then
                deleteFile(nachDatei)
            End If
            ' The archive is built in the system temp folder under the target's file name. A
            ' leftover file of that name is removed first so the check below cannot pick up an
            ' older archive.
            tempDatei = getTempOrdnerSystem() & "\" & getName(nachDatei)
            If existDatei(tempDatei) Then deleteFile(tempDatei)
            Try
                'ZIP-Datei erzeugen
                actZip.Zip(tempDatei)
            Catch ex As Exception
                showError(ex)
                aBMsgBox("ZIP-Datei '{Info1}' konnte nicht erstellt werden!", tempDatei, "", "", False, MessageBoxImage.Error)
                Exit Function
            End Try
            If existDatei(tempDatei) = False Then
                aBMsgBox("ZIP-Datei '{Info1}' konnte nicht erstellt werden!", tempDatei, "", "", False, MessageBoxImage.Error)
                Exit Function
            End If
            'Für einen Laufzeit-Test
            Using zz As New Archive
                setPassword(zz, actZip.Password)
                zz.Open(tempDatei)
                anzahl = zz.Count
            End Using
            If anzahl = 0 Then
                aBMsgBox("ZIP-Datei konnte nicht korrekt erstellt werden (ungültige Anzahl von Elementen)!", , , , , MessageBoxImage.Error)
                Exit Function
            End If
            If copyFile(tempDatei, nachDatei) = False Then
                aBMsgBox("Zip-Datei ""{Info1}"" konnte nicht nach ""{Info2}"" kopiert werden.", tempDatei, nachDatei)
                Exit Function
            End If
            save = True
        Catch ex As Exception
            showError(ex)
        Finally
            ' This also runs after every Exit Function above, so the temp file never outlives a
            ' call, whether it succeeds or fails.
            If existDatei(tempDatei) Then deleteFile(tempDatei)
        End Try
    End Function

    ''' <summary>
    ''' Datei "DateiNameInZip" aus der aktuellen ZIP-Datei nach "ZielDatei" entpacken und umbenennen in: "ZielDateiName"
    ''' </summary>
    ''' <param name="dateiNameInZip">Dateiname der Datei, wie er in der ZIP-Datei steht</param>
    ''' <param name="zielPfad">Zielpfad</param>
    ''' <param name="zielDateiName">Optional: Zieldateiname. Wenn "": übernimmt Name aus der ZIP Datei. </param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function unzipDatei(ByRef dateiNameInZip As String, zielPfad As String, Optional zielDateiName As String = "", Optional überschreiben As Boolean = True) As Boolean
        Dim item As ArchiveItem
        Dim überschreibenParam As Dart.PowerTCP.Zip.Overwrite = Overwrite.Always
        unzipDatei = False
        Try
            item = getArchivEintrag(dateiNameInZip)
            If item Is Nothing Then
                Exit Function
            End If
            If zielDateiName <> "" Then
                ' This renames the entry in the open archive, so later lookups in this instance
                ' must use the new name.
                item.Name() = zielDateiName
            End If
            If überschreiben = False Then
                überschreibenParam = Overwrite.No
            End If
            item.Unzip(zielPfad, False, überschreibenParam)
            unzipDatei = True
        Catch ex As Exception
            showError(ex)
        End Try
    End Function

    ''' <summary>
    '''  Datei nach Stream auslagern
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function unzipToStream(Optional ByRef dateiNameInZip As String = "") As Stream
        Dim item As ArchiveItem
        ' The caller owns the returned stream. Nothing is returned if the entry is missing.
        Dim ms As New MemoryStream
        unzipToStream = Nothing
        Try
            item = getArchivEintrag(dateiNameInZip)
            If item Is Nothing Then
                Exit Function
            End If
            item.Unzip(ms)
            'Ansonsten wird der Zeiger auf das Ende gesetzt 
            ms.Position = 0
            unzipToStream = ms
        Catch ex As Exception
            showError(ex)
        End Try
    End Function

    ''' <summary>
    ''' Alles Enpacken.
    ''' </summary>
    ''' <param name="zielPfad"></param>
    ''' <param name="verzeichnisStrukturErhalten"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function unzipAll(zielPfad As String, Optional verzeichnisStrukturErhalten As Boolean = False, Optional überschreiben As Boolean = True) As Boolean
        unzipAll = False
        Try
            ' PreservePath and Overwrite stay set on the archive, so a later add on this instance
            ' uses the PreservePath value set here.
            actZip.PreservePath() = verzeichnisStrukturErhalten
            If überschreiben Then
                actZip.Overwrite() = Overwrite.Always
            Else
                actZip.Overwrite() = Overwrite.No
            End If
            actZip.Unzip(zielPfad)
            unzipAll = True
        Catch ex As Exception
            showError(ex)
        End Try
    End Function

    ''' <summary>
    ''' Nach Beendigung unbedingt immer den Close-Befehl aufrufen!
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub close()
        ' Afterwards actZip is Nothing, so any later call on this instance fails and its error is
        ' shown.
        Try
            actZip.Clear()
            actZip.Dispose()
            actZip = Nothing
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Zu der angegebenen Datei (HostDatei) wird der interne Dateiname zurückgegeben. 
    ''' Dieser darf maximal 127 Zeichen lang sein.
    ''' </summary>
    ''' <param name="datei">Datei, für die der interne ZIP-Name erzeugt werden soll.</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function getInternalName(datei As String) As String
        getInternalName = datei
        Try
            Dim ext = getExtension(datei)
            ' The base name keeps at most 126 minus the extension length characters, e.g. 123 for
            ' "pdf". Any folder part of the path is dropped.
            getInternalName = Left(cutExtension(getName(datei)), 126 - ext.Length) & "." & ext
        Catch ex As Exception
            showError(ex)
        End Try
    End Function

    Public Function getArchivEintrag(ByRef dateiNameInZip As String) As ArchiveItem
        getArchivEintrag = Nothing
        Try
            For Each si As ArchiveItem In actZip.Items
                ' Option Compare Text makes this name match case-insensitive. An empty name
                ' selects the first entry and writes its name back through the ByRef argument.
                If dateiNameInZip = "" OrElse si.Name = dateiNameInZip Then
                    If dateiNameInZip = "" Then
                        dateiNameInZip = si.Name
                    End If
                    Return si
                End If
            Next
            aBMsgBox("Datei '{Info1}' in ZIP-Archiv nicht gefunden!", dateiNameInZip)
        Catch ex As Exception
            showError(ex)
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Gibt den Dateinamen des Vorganges an einem bestimmten Index wieder
    ''' </summary>
    ''' <param name="index"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function getFileNameIndex(index As Integer) As String
        getFileNameIndex = ""
        Try
            ' Only the upper bound is checked; an error from any other index is caught here and ""
            ' is returned.
            If index >= actZip.Items.Count Then Exit Function
            getFileNameIndex = DirectCast(actZip.Items(index), ArchiveItem).Name
        Catch ex As Exception
            showError(ex)
        End Try
    End Function

    Public Function count() As Integer
        count = 0
        Try
            ' Returns 0 if the archive cannot be read.
            count = actZip.Count
        Catch ex As Exception
            showError(ex)
        End Try
    End Function

#Region "IDisposable Support"
    Private disposedValue As Boolean ' Dient zur Erkennung redundanter Aufrufe.

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        Try
            ' disposedValue lets close run only once through Dispose. There is no finalizer, so
            ' close runs only through Dispose or a direct call.
            If disposedValue = False And disposing = True Then
                disposedValue = True
                close()
            End If
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    ' Dieser Code wird von Visual Basic hinzugefügt, um das Dispose-Muster richtig zu implementieren.
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
    End Sub
#End Region
End Class
