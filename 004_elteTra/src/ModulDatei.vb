' Gathers the program's file-system chores: deleting, copying, renaming, read-only handling, path
' splitting, whole-file loading and saving, a lock probe, file-name cleanup and file-type
' detection from leading bytes. Most routines catch their own exceptions, pass them to showError
' (some only when a message flag is set) and return a neutral default such as False, "" or
' Nothing, so callers test return values instead of catching. The synchronisation routines are
' built from the smaller ones: dateiAbgleichen chooses a direction and calls dateiKopieren, which
' uses getFileInfo, the .bak renaming and copyFile. With Option Compare Text, every = and InStr
' string comparison in this module ignores case.
Option Compare Text

Public Module ModulDatei

#Region "Löschen/Kopieren/Umbenennen..."
    ''' <summary>
    ''' A file that is already gone still gives True, because File.Delete does not throw for a
    ''' missing file in an existing folder. inclSchreibschutz clears the read-only flag first, since
    ''' Delete refuses read-only files.
    ''' </summary>
    Public Function deleteFile(ByVal [file] As String, Optional ByVal inclMeldung As Boolean = True, Optional ByVal inclSchreibschutz As Boolean = False) As Boolean
        Dim ergebnis As Boolean = False

        Try
            If inclSchreibschutz Then setSchreibschutz([file], False)
            System.IO.File.Delete([file])
            ergebnis = True
        Catch e As Exception
            If inclMeldung = True Then
                showError(e, 0, "")
            End If
        End Try

        Return ergebnis
    End Function

    ''' <summary>
    ''' An empty path returns False before File.Exists is asked. File.Exists reports only files, so
    ''' a folder path also gives False.
    ''' </summary>
    Public Function existDatei(ByVal [file] As String) As Boolean
        Dim ergebnis As Boolean = False

        Try
            If [file] = "" Then Return ergebnis
            ergebnis = System.IO.File.Exists([file])
        Catch e As Exception
            showError(e, 0, "")
        End Try

        Return ergebnis
    End Function

    ''' <summary>
    ''' Creates the target folder when needed. With überschreiben=False an existing target makes
    ''' File.Copy throw, so showError runs and the result is False.
    ''' </summary>
    Public Function copyFile(ByVal von As String, ByVal nach As String, Optional ByVal überschreiben As Boolean = True) As Boolean
        Dim ergebnis As Boolean = False

        Try
            ' Clearing read-only before the silent delete lets a protected target be replaced.
            ' File.Copy below does not overwrite, so if the target still exists after this step
            ' the copy throws.
            If überschreiben AndAlso existDatei(nach) Then
                setSchreibschutz(nach, False)
                deleteFile(nach, False)
            End If
            ' Only a path containing a backslash has a folder part. cutName strips the file name,
            ' and createOrdner must report success for that folder before copying, e.g.
            ' "D:\a\b\c.txt" needs "D:\a\b".
            If InStr(nach, "\") <> 0 AndAlso createOrdner(cutName(nach), True) = False Then Return ergebnis

            System.IO.File.Copy(von, nach)
            ergebnis = True
        Catch e As Exception
            showError(e, 0, "")
        End Try

        Return ergebnis
    End Function

    ''' <summary>
    ''' File.Move also moves the file between folders. An existing target makes Move throw, and the
    ''' result is then False.
    ''' </summary>
    Public Function renameFile(ByVal von As String, ByVal nach As String, Optional inclMeldung As Boolean = True) As Boolean
        Dim ergebnis As Boolean = False

        Try
            System.IO.File.Move(von, nach)
            ergebnis = True
        Catch e As Exception
            If inclMeldung Then showError(e, 0, "")
        End Try

        Return ergebnis
    End Function
#End Region

#Region "Dateieigenschaften"
    ''' <summary>
    ''' Returns Nothing if any step fails, for example reading Length of a missing file. This is why
    ''' callers check existDatei before they read its fields.
    ''' </summary>
    Public Function getFileInfo(datei As String) As ClassFileInfo
        Dim ergebnis As ClassFileInfo = Nothing

        Try
            Dim info As New System.IO.FileInfo(datei)
            Dim versionInfo = System.Diagnostics.FileVersionInfo.GetVersionInfo(datei)

            ergebnis = New ClassFileInfo()
            ergebnis.actÄnderungsDatum = info.LastWriteTime
            ergebnis.actLänge = info.Length
            ergebnis.actSchreibschutz = info.IsReadOnly
            ergebnis.actErstellungsDatum = info.CreationTime()
            ergebnis.actVersion = versionInfo.FileVersion
        Catch e As Exception
            showError(e, 0, "")
        End Try

        Return ergebnis
    End Function

    Public Function getSchreibschutz(datei As String) As Boolean
        Dim ergebnis As Boolean = False

        Try
            ergebnis = (System.IO.File.GetAttributes(datei) And System.IO.FileAttributes.ReadOnly) <> 0
        Catch e As Exception
            showError(e, 0, "")
        End Try

        Return ergebnis
    End Function

    Public Function setSchreibschutz(datei As String, schreibschutz As Boolean) As Boolean
        Dim ergebnis As Boolean = False

        Try
            Dim art As System.IO.FileAttributes
            ' SetAttributes replaces the whole attribute set, so both branches also clear flags
            ' such as Hidden or Archive. Normal stands for no flags.
            If schreibschutz = True Then art = IO.FileAttributes.ReadOnly Else art = IO.FileAttributes.Normal
            System.IO.File.SetAttributes(datei, art)
            ergebnis = True
        Catch e As Exception
            showError(e, 0, "")
        End Try

        Return ergebnis
    End Function
#End Region

#Region "Systemsynchronisation"
    ''' <summary>
    ''' Copies vonDatei over nachDatei, optionally only when the source is strictly newer,
    ''' optionally keeping the old target as .bak, and optionally marking the result read-only. A
    ''' missing source is not an error: nothing is done and True is returned.
    ''' </summary>
    Public Function dateiKopieren(ByVal vonDatei As String, ByVal nachDatei As String, nurFallsNeuer As Boolean, Backup As Boolean, Optional flagSchreibschutz As Boolean = False) As Boolean
        Dim ergebnis As Boolean = False

        Try
            If existDatei(vonDatei) Then
                Dim kopieren As Boolean = True
                If nurFallsNeuer Then
                    If existDatei(nachDatei) Then
                        Dim info1 As ClassFileInfo = getFileInfo(vonDatei)
                        Dim info2 As ClassFileInfo = getFileInfo(nachDatei)
                        ' Equal write times count as up to date, so both at 10:00:00 means no
                        ' copy, while a source at 10:00:01 is copied.
                        If info1.actÄnderungsDatum <= info2.actÄnderungsDatum Then
                            kopieren = False
                        End If
                    End If
                End If

                If kopieren Then
                    If Backup AndAlso existDatei(nachDatei) Then
                        ' The .bak suffix replaces the extension, or is appended when there is
                        ' none: "D:\x\plan.xml" → "D:\x\plan.bak", "D:\x\liste" →
                        ' "D:\x\liste.bak". Testing getExtension first stops cutExtension from
                        ' cutting at a dot inside a folder name.
                        Dim bakDatei As String = If(getExtension(nachDatei) = "", nachDatei, cutExtension(nachDatei)) & ".bak"
                        ' A target that already ends in .bak, in any case, maps onto itself, so no
                        ' backup is made then.
                        If bakDatei <> nachDatei Then
                            If existDatei(bakDatei) Then
                                ' An older .bak is deleted first, read-only flag included, so the
                                ' rename below has a free target.
                                deleteFile(bakDatei, True, True)
                            End If
                            renameFile(nachDatei, bakDatei)
                        End If
                    End If
                    ' copyFile overwrites by default, so whatever is still at nachDatei is deleted
                    ' before the copy.
                    If copyFile(vonDatei, nachDatei) = False Then Return ergebnis
                End If
                ' This runs whenever the source exists, so the target is marked read-only even
                ' when the copy was skipped as not newer.
                If flagSchreibschutz Then setSchreibschutz(nachDatei, True)
            End If
            ergebnis = True
        Catch e As Exception
            showError(e, 0, "")
        End Try

        Return ergebnis
    End Function

    ''' <summary>
    ''' Syncs two files in either direction: the only existing file, or the one with the later write
    ''' time, becomes the source. If neither exists or both times are equal, both stay untouched and
    ''' True is still returned. nurFallsNeuer is False because the direction is already decided
    ''' here.
    ''' </summary>
    Public Function dateiAbgleichen(datei1 As String, datei2 As String, Backup As Boolean) As Boolean
        Dim ergebnis As Boolean = False

        Try
            Dim quelle As String
            Dim ziel As String
            Dim ex1 As Boolean = existDatei(datei1)
            Dim ex2 As Boolean = existDatei(datei2)

            quelle = ""
            ziel = ""
            If ex1 = True And ex2 = False Then
                quelle = datei1
                ziel = datei2
            ElseIf ex1 = False And ex2 = True Then
                quelle = datei2
                ziel = datei1
            ElseIf ex1 = True And ex2 = True Then
                Dim i1 As ClassFileInfo = getFileInfo(datei1)
                Dim i2 As ClassFileInfo = getFileInfo(datei2)

                If i1.actÄnderungsDatum < i2.actÄnderungsDatum Then
                    quelle = datei2
                    ziel = datei1
                ElseIf i1.actÄnderungsDatum > i2.actÄnderungsDatum Then
                    quelle = datei1
                    ziel = datei2
                End If
            End If

            If quelle <> "" And ziel <> "" Then
                If dateiKopieren(quelle, ziel, False, Backup) = False Then Return ergebnis
            End If
            ergebnis = True
        Catch e As Exception
            showError(e, 0, "")
        End Try

        Return ergebnis
    End Function
#End Region

#Region "penzliche Dateinamen"
    ''' <summary>
    ''' Returns the part after the last separator, or the input unchanged when there is none. If
    ''' lastInStr gives 5 for "C:\a\b.txt", Mid from position 6 yields "b.txt".
    ''' </summary>
    Public Function getName(ByVal file As String, Optional ByVal trennzeichen As String = "\") As String
        Dim ergebnis As String = file
        Dim i As Integer

        Try
            i = lastInStr(file, trennzeichen)
            If i <> 0 Then
                ergebnis = Mid(file, i + 1)
            Else
                Return ergebnis
            End If
        Catch e As Exception
            showError(e, 0, "")
        End Try

        Return ergebnis
    End Function

    ''' <summary>
    ''' Counterpart of getName: keeps the part before the last separator, without the separator, so
    ''' "C:\a\b.txt" gives "C:\a". A name without a separator comes back whole, not empty.
    ''' </summary>
    Public Function cutName(ByVal file As String, Optional ByVal trennzeichen As String = "\") As String
        Dim ergebnis As String = file
        Dim i As Integer

        Try
            i = lastInStr(file, trennzeichen)
            If i <> 0 Then
                ergebnis = Left(file, i - 1)
            End If
        Catch e As Exception
            showError(e, 0, "")
        End Try

        Return ergebnis
    End Function

    ''' <summary>
    ''' Returns the text after the last dot, without the dot. It returns "" when there is no dot, or
    ''' when that dot lies in a folder name: "C:\v1.2\readme" leaves "2\readme", which contains a
    ''' backslash, so the result is "".
    ''' </summary>
    Public Function getExtension(ByVal file As String) As String
        Dim ergebnis As String = ""
        Dim i As Integer, ext As String

        Try
            i = lastInStr(file, ".")
            If i <> 0 Then
                ext = Mid(file, i + 1)
                If InStr(ext, "\") <> 0 Then Return ergebnis
                ergebnis = ext
            End If
        Catch e As Exception
            showError(e, 0, "")
        End Try

        Return ergebnis
    End Function

    ''' <summary>
    ''' Drops everything from the last dot on. There is no backslash check here, which is why
    ''' dateiKopieren consults getExtension before calling it.
    ''' </summary>
    Public Function cutExtension(ByVal file As String) As String
        Dim ergebnis As String = file
        Dim i As Integer

        Try
            i = lastInStr(file, ".")
            If i <> 0 Then
                ergebnis = Left(file, i - 1)
            End If
        Catch e As Exception
            showError(e, 0, "")
        End Try

        Return ergebnis
    End Function

#End Region

#Region "Unterordner"
    Public Function istUnterordner(ByVal unterordner As String, ByVal hauptordner As String) As Boolean
        Dim ergebnis As Boolean = False

        Try
            ' Compares the start of unterordner with hauptordner plus a backslash: "C:\Daten\A" is
            ' inside "C:\Daten", but "C:\DatenAlt" and "C:\Daten" itself are not. hauptordner must
            ' be given without a trailing backslash.
            ergebnis = (Left(unterordner, Len(hauptordner) + 1) = hauptordner & "\")
        Catch e As Exception
            showError(e, 0, "")
        End Try

        Return ergebnis
    End Function
#End Region

#Region "Ladefunktionen"
    ''' <summary>
    ''' Lädt den Text einer Textdatei
    ''' </summary>
    Public Function loadText(ByVal pfad As String, Optional dekodieren As Boolean = False) As String
        Dim ergebnis As String = ""

        Try
            Dim daten As Byte()
            Dim länge As Integer
            Using fs As New System.IO.FileStream(pfad, System.IO.FileMode.Open, System.IO.FileAccess.Read), s As New System.IO.BinaryReader(fs)

                ' The whole file is read in one call. CInt throws for lengths beyond
                ' Integer.MaxValue, and the function then returns "".
                länge = CInt(fs.Length)
                daten = s.ReadBytes(länge)

                s.Close()
                fs.Close()
            End Using

            ' With dekodieren the raw bytes pass through konvertBytes before bytesToString turns
            ' them into text.
            If dekodieren Then daten = konvertBytes(daten)
            ergebnis = bytesToString(daten)
        Catch e As Exception
            showError(e, 0, "")
        End Try

        Return ergebnis
    End Function

    ''' <summary>
    ''' lädt beliebige Dateien als Byte-Array
    ''' </summary>
    Public Function loadBytes(ByVal pfad As String, encoding As System.Text.Encoding) As Byte()
        ' Uses the same whole-file read as loadText but returns the bytes unchanged. On failure
        ' the result is Nothing, not an empty array.
        Dim ergebnis As Byte() = Nothing

        Try
            Dim daten As Byte()
            Dim länge As Integer
            Using fs As New System.IO.FileStream(pfad, System.IO.FileMode.Open, System.IO.FileAccess.Read), s As New System.IO.BinaryReader(fs, encoding)
                länge = CInt(fs.Length)
                daten = s.ReadBytes(länge)

                s.Close()
                fs.Close()
            End Using

            ergebnis = daten
        Catch e As Exception
            showError(e, 0, "")
        End Try

        Return ergebnis
    End Function
#End Region

#Region "Speicherfunktionen"
    ''' <summary>
    ''' Schreibt einen Text in eine Textdatei
    ''' </summary>
    ''' <param name="pfad">Pfad der Textdatei</param>
    Public Function saveText(ByVal pfad As String, ByVal Daten As String, Optional kodieren As Boolean = False) As Boolean
        Dim ergebnis As Boolean = False

        Try
            Dim bytesDaten As Byte() = stringToBytes(Daten)

            ' kodieren applies the same konvertBytes step that loadText applies when dekodieren is
            ' set.
            If kodieren Then bytesDaten = konvertBytes(bytesDaten)
            ' FileMode.Create creates the file or truncates an existing one, so the previous
            ' content is fully replaced.
            Using fs As New System.IO.FileStream(pfad, System.IO.FileMode.Create, System.IO.FileAccess.Write), s As New System.IO.BinaryWriter(fs)

                s.Write(bytesDaten)

                s.Close()
                fs.Close()
            End Using
            ergebnis = True
        Catch e As Exception
            showError(e, 0, "")
        End Try

        Return ergebnis
    End Function
#End Region

#Region "Tests"
    ''' <summary>
    ''' Ermittelt, ob die Datei besetzt ist
    ''' </summary>
    ''' <param name="datei">Pfad der Datei</param>
    ''' <returns>True: Datei ist nicht zugreifbar, False: Datei ist frei</returns>
    Public Function dateiInBenutzung(ByVal datei As String) As Boolean
        Dim fi As Integer
        Dim ergebnis As Boolean = False

        Try
            If existDatei(datei) Then
                fi = FreeFile()
                ' Opening with LockReadWrite fails while any other handle on the file is open, or
                ' when the file cannot be read. That failure is the signal, and the Catch turns it
                ' into True. A missing file is reported as free.
                FileOpen(fi, datei, OpenMode.Binary, OpenAccess.Read, OpenShare.LockReadWrite)
            End If
        Catch
            ergebnis = True
        Finally
            ' Releases the handle taken by the probe, so the check itself does not leave the file
            ' locked.
            FileClose(fi)
        End Try

        Return ergebnis
    End Function
#End Region

#Region "checkFileName"
    Public Function checkFileName(ByVal dateiName As String) As String
        ' Replaces each character that is invalid in a file name with "_", e.g. "a:b?.txt" →
        ' "a_b_.txt". Path separators are among these characters, so pass a bare name, not a full
        ' path.
        Dim ungültige As Char() = System.IO.Path.GetInvalidFileNameChars()
        Dim zeichen As Char
        Dim ergebnis As String = dateiName

        Try

            For Each zeichen In ungültige
                dateiName = dateiName.Replace(zeichen, "_"c)
            Next

            ergebnis = dateiName
        Catch e As Exception
            showError(e, 0, "")
        End Try

        Return ergebnis
    End Function
#End Region

#Region "dateienLöschen"
    Public Function dateienLöschen(ordner As String, suchOption As Microsoft.VisualBasic.FileIO.SearchOption, Optional inklMeldung As Boolean = True, Optional inklSchreibschutz As Boolean = False) As Boolean
        Dim ergebnis As Boolean = False

        Try
            ' suchOption decides whether GetFiles lists only ordner or all its subfolders too.
            ' Deletion stops at the first file that cannot be removed and returns False, and files
            ' deleted before it stay deleted.
            Dim dateien As System.Collections.ObjectModel.ReadOnlyCollection(Of String) = Microsoft.VisualBasic.FileIO.FileSystem.GetFiles(ordner, suchOption, "*.*")
            For Each datei In dateien
                If Not deleteFile(datei, inklMeldung, inklSchreibschutz) Then Return ergebnis
            Next
            ergebnis = True
        Catch e As Exception
            showError(e, 0, "")
        End Try

        Return ergebnis
    End Function
#End Region

#Region "Dateityp"
    ''' <summary>
    ''' Unterstützte Dateitypen der DMS-Funktionalität
    ''' </summary>
    Public Enum Dateityp
        PDF
        TIFF
        ZIP
        JPEG
        PNG
        BMP
        Unbekannt
    End Enum

    ''' <summary>
    ''' Leading-byte signatures for each type. TIFF has four variants, and the PNG signature is the
    ''' longest at eight bytes, which sets the buffer size in getDateitypAusInhalt.
    ''' </summary>
    Private ReadOnly SignaturPdf As Byte() = New Byte() {&H25, &H50, &H44, &H46}
    Private ReadOnly SignaturTiff As Byte() = New Byte() {&H49, &H20, &H49}
    Private ReadOnly SignaturTiff2 As Byte() = New Byte() {&H49, &H49, &H2A, &H0}
    Private ReadOnly SignaturTiff3 As Byte() = New Byte() {&H4D, &H4D, &H0, &H2A}
    Private ReadOnly SignaturTiff4 As Byte() = New Byte() {&H4D, &H4D, &H0, &H2B}
    Private ReadOnly SignaturPkzip As Byte() = New Byte() {&H50, &H4B, &H3, &H4}
    Private ReadOnly SignaturJpeg As Byte() = New Byte() {&HFF, &HD8, &HFF}
    Private ReadOnly SignaturPng As Byte() = New Byte() {&H89, &H50, &H4E, &H47, &HD, &HA, &H1A, &HA}
    Private ReadOnly SignaturBmp As Byte() = New Byte() {&H42, &H4D}

    ''' <summary>
    ''' Versucht anhand von signaturtypischen Bytes den Dateityp zu ermitteln
    ''' </summary>
    Public Function getDateitypAusInhalt(ByVal dateiPfad As String) As Dateityp
        Dim ergebnis As Dateityp = Dateityp.Unbekannt

        Try
            ' A freshly opened stream starts at position 0, so the check sees the first bytes of
            ' the file.
            Using datei As New System.IO.FileStream(dateiPfad, System.IO.FileMode.Open, System.IO.FileAccess.Read)
                ergebnis = getDateitypAusInhalt(datei)
            End Using
        Catch e As Exception
            showError(e, 0, "")
        End Try

        Return ergebnis
    End Function

    ''' <summary>
    ''' Versucht anhand von signaturtypischen Bytes den Dateityp zu ermitteln
    ''' </summary>
    Public Function getDateitypAusInhalt(ByVal datei As IO.Stream) As Dateityp
        ' Eight bytes cover the longest signature. This overload reads from the stream's current
        ' position without seeking, so a caller's own stream must be positioned at the start.
        ' Bytes that a short file does not fill stay 0.
        Dim buf(7) As Byte
        Dim ergebnis As Dateityp = Dateityp.Unbekannt

        Try
            ' Prüfdaten auslesen
            datei.Read(buf, 0, buf.Length)

            ' The checks run in this fixed order and the first match wins. If nothing matches, the
            ' result stays Unbekannt.
            If vergleichen(buf, SignaturPdf) Then
                Return Dateityp.PDF
            ElseIf vergleichen(buf, SignaturTiff, SignaturTiff2, SignaturTiff3, SignaturTiff4) Then
                Return Dateityp.TIFF
            ElseIf vergleichen(buf, SignaturPkzip) Then
                Return Dateityp.ZIP
            ElseIf vergleichen(buf, SignaturJpeg) Then
                Return Dateityp.JPEG
            ElseIf vergleichen(buf, SignaturPng) Then
                Return Dateityp.PNG
            ElseIf vergleichen(buf, SignaturBmp) Then
                Return Dateityp.BMP
            End If
        Catch e As Exception
            showError(e, 0, "")
        End Try

        Return ergebnis
    End Function

    ''' <summary>
    ''' Returns True when the leading bytes of dateiAuszug equal any one of the given signatures. A
    ''' signature that is Nothing or longer than the excerpt is skipped, and excerpt bytes past a
    ''' signature's length are ignored.
    ''' </summary>
    Private Function vergleichen(ByVal dateiAuszug() As Byte, ParamArray ByVal signaturen()() As Byte) As Boolean
        If dateiAuszug Is Nothing Then Return False

        Dim gleich As Boolean

        For Each signatur In signaturen
            If signatur IsNot Nothing AndAlso dateiAuszug.Length >= signatur.Length Then
                gleich = True
                For i As Integer = 0 To signatur.Length - 1
                    If signatur(i) <> dateiAuszug(i) Then
                        gleich = False
                        Exit For
                    End If
                Next
                If gleich Then Return True
            End If
        Next

        Return False
    End Function

    ''' <summary>
    ''' Extensions come without a dot, with the usual one first, since getEndung uses only index 0.
    ''' Unbekannt yields one empty string rather than an empty array, so index 0 always exists.
    ''' </summary>
    Public Function getEndungen(typ As Dateityp) As String()
        Select Case typ
            Case Dateityp.PDF
                Return New String() {"pdf"}
            Case Dateityp.TIFF
                Return New String() {"tif", "tiff"}
            Case Dateityp.BMP
                Return New String() {"bmp"}
            Case Dateityp.JPEG
                Return New String() {"jpg", "jpeg"}
            Case Dateityp.PNG
                Return New String() {"png"}
            Case Dateityp.ZIP
                Return New String() {"zip"}
            Case Else
                Return New String() {""}
        End Select
    End Function

    Public Function getEndung(typ As Dateityp, Optional inklPunkt As Boolean = False) As String
        Dim ergebnis As String = getEndungen(typ)(0)
        ' TIFF gives "tif", or ".tif" with inklPunkt. Unbekannt stays "" either way because the
        ' dot is only added to a non-empty extension.
        If inklPunkt And ergebnis <> "" Then ergebnis = "." & ergebnis
        Return ergebnis
    End Function
#End Region

End Module
