' Handles WPF drag and drop of files, mail messages and text onto a record. It checks whether
' dropped data is usable, picks the drop effect, returns or saves a single dropped file, and
' inserts each dropped item as a document. Dropped data arrives as an IDataObject and is read in a
' fixed priority order: first virtual files through FileGroupDescriptor(W) with FileContents, then
' real paths through FileDrop, then an RFC 822 message stream, then RTF, HTML or plain text.
' Virtual content, mail and text are first written to the temporary folder, passed to insertDatei,
' and the temporary file is deleted afterwards. Message files (.msg, .oft) are opened through
' Outlook automation to read subject, sent date and draft state, and errors are reported through
' showError and turned into empty or False results.
Option Compare Text

Imports elteTra
Imports dalteVio
Imports Microsoft.Win32
Imports System.Security.AccessControl
Imports System.IO
Imports System.Web
Imports System.Windows
Imports Microsoft.Office.Interop

Public Module ModulDragDrop


    ''' <summary>
    ''' Returns True when any format that dragDropEinfügen reads is present. handleDragEnterOver
    ''' uses it to choose between no effect and a real one, and the non-short-circuit Or operators
    ''' query every format.
    ''' </summary>
    Public Function isDragDropDokument(ByVal data As IDataObject) As Boolean
        Dim flagOK As Boolean = False
        Try
            flagOK = data.GetDataPresent("FileGroupDescriptor") Or data.GetDataPresent("FileGroupDescriptorW") Or
                     data.GetDataPresent(DataFormats.FileDrop) Or
                     data.GetDataPresent("Internet Message (rfc822/rfc1522)") Or
                     data.GetDataPresent("RenPrivateMessages") Or
                     data.GetDataPresent(DataFormats.Text) Or data.GetDataPresent(DataFormats.Html) Or data.GetDataPresent(DataFormats.Rtf)

        Catch ex As Exception
            ' A failing format query is shown to the user, and the drop is treated as not
            ' acceptable.
            showError(ex)
        End Try

        Return flagOK
    End Function

    ''' <summary>
    ''' Returns the name of exactly one dropped file, or an empty string when none or several are
    ''' dropped. For virtual files it prefers the Unicode FileGroupDescriptorW over the ANSI
    ''' descriptor and yields only the descriptor name, not a path on disk, while FileDrop yields
    ''' the full path.
    ''' </summary>
    Public Function getDragDropDatei(ByVal data As IDataObject) As String
        Dim datei As String = ""
        Try
            If data.GetDataPresent(DataFormats.FileDrop) = False _
               And data.GetDataPresent("FileGroupDescriptor") = False _
               And data.GetDataPresent("FileGroupDescriptorW") = False Then Exit Try
            If data.GetDataPresent("FileGroupDescriptorW") Or data.GetDataPresent("FileGroupDescriptor") Then
                Dim dataObj As New ClassFileDataObject(data)
                Dim namen As String()
                If data.GetDataPresent("FileGroupDescriptorW") Then
                    namen = dataObj.GetData("FileGroupDescriptorW")
                Else
                    namen = dataObj.GetData("FileGroupDescriptor")
                End If
                ' Two dropped files, for example, give an empty result rather than the first name.
                If namen.Length <> 1 Then Exit Try
                datei = namen(0)
            Else
                Dim dateien As String() = data.GetData(DataFormats.FileDrop)
                If dateien.GetLength(0) <> 1 Then Exit Try
                datei = dateien(0)
            End If

        Catch ex As Exception
            showError(ex)
        End Try
        Return datei
    End Function

    ''' <summary>
    ''' Works like getDragDropDatei, but for a virtual file it writes the content to the temporary
    ''' folder and returns that new path. A FileDrop path is returned unchanged because the file
    ''' already exists on disk.
    ''' </summary>
    Public Function saveDragDropDatei(ByVal data As IDataObject) As String
        Dim datei As String = ""
        Try
            If data.GetDataPresent(DataFormats.FileDrop) = False _
               And data.GetDataPresent("FileGroupDescriptor") = False _
               And data.GetDataPresent("FileGroupDescriptorW") = False Then Exit Try
            Dim pfad As String
            If data.GetDataPresent("FileGroupDescriptorW") Or data.GetDataPresent("FileGroupDescriptor") Then
                Dim dataObj As New ClassFileDataObject(data)
                Dim namen As String()
                If data.GetDataPresent("FileGroupDescriptorW") Then
                    namen = dataObj.GetData("FileGroupDescriptorW")
                Else
                    namen = dataObj.GetData("FileGroupDescriptor")
                End If
                If namen.Length <> 1 Then Exit Try
                ' getDateiName strips any folder part from the descriptor name, so "sub\a.pdf" is
                ' saved as "<temp>\a.pdf". FileMode.Create overwrites an earlier temp file of the
                ' same name.
                pfad = ModulDatenordnerAllgemein.getTempOrdner() & "\" & getDateiName(namen(0))
                Dim inhalt() As MemoryStream = dataObj.GetData("FileContents")
                ' Only the first FileContents stream is written, matching the single name checked
                ' above.
                Dim file As MemoryStream = inhalt(0)
                Dim stream As New FileStream(pfad, FileMode.Create)
                Dim contentsData As Byte() = file.ToArray()
                stream.Write(contentsData, 0, contentsData.GetLength(0))
                stream.Close()
            Else
                Dim dateien As String() = data.GetData(DataFormats.FileDrop)
                If dateien.GetLength(0) <> 1 Then Exit Try
                pfad = dateien(0)
            End If
            ' datei is set only after the content has been written, so an exception while writing
            ' returns an empty string.
            datei = pfad

        Catch ex As Exception
            showError(ex)
        End Try

        Return datei
    End Function

    ''' <summary>
    ''' The decision rests on the extension of the single dropped name. Option Compare Text lets
    ''' "PNG" match as well as "png", and extensions missing from the list, such as jpeg or tiff,
    ''' give False.
    ''' </summary>
    Public Function isDragDropImage(ByVal data As IDataObject) As Boolean
        Dim flagOK As Boolean = False
        Try
            Dim datei As String = getDragDropDatei(data)
            If datei = "" Then Exit Try
            Dim ext As String = ModulDatei.getExtension(datei)
            If ext = "jpg" Or ext = "tif" Or ext = "bmp" Or ext = "gif" Or ext = "ico" Or ext = "png" Then flagOK = True
        Catch ex As Exception
            showError(ex)
        End Try

        Return flagOK
    End Function

    ''' <summary>
    ''' Inserts the dropped data as one or more documents under bezugZeile. Only the first matching
    ''' format in the ElseIf chain is processed, so a drag carrying both file descriptors and text
    ''' is stored as files only. The result is True when processing reaches the end, even if an
    ''' individual insert returned Nothing; a missing mail stream, a failed text save or an
    ''' exception gives False. effects matters only for FileDrop, where a Move deletes the source
    ''' files after a successful insert.
    ''' </summary>
    Public Function dragDropEinfügen(ByVal applikationUI As ClassApplikationUI, ByVal bezugZeile As ClassObjektRecord, ByVal dataObj As Windows.IDataObject, ByVal effects As DragDropEffects) As Boolean
        Dim flagOK As Boolean = False
        Dim streamByte() As Byte
        Dim inhalt As String
        Dim datei As String
        Dim dokuZeile As ClassDokument
        Dim file As MemoryStream
        Dim flagInsert As Boolean
        Dim info As String = ""
        Dim obj As Object = Nothing
        Dim format As String
        Dim dateverweis As String
        Dim extension As String
        Dim filetyp As String
        Dim datum As Date? = Nothing
        Try
            'wenn da nix steht, abbrechen
            If dataObj Is Nothing Or bezugZeile Is Nothing Then
                ' A drop without data or without a target record is a no-op, not an error.
                flagOK = True 'nicht als Fehler betrachten
                Exit Try
            End If
            If dataObj.GetDataPresent("FileGroupDescriptorW") Or dataObj.GetDataPresent("FileGroupDescriptor") Then
                Dim obj1 As New ClassFileDataObject(dataObj)
                Dim namen As String()
                If dataObj.GetDataPresent("FileGroupDescriptorW") Then
                    namen = obj1.GetData("FileGroupDescriptorW")
                Else
                    namen = obj1.GetData("FileGroupDescriptor")
                End If
                ' FileContents holds one stream per descriptor entry, matched to namen by index i.
                Dim inhalte() As MemoryStream = obj1.GetData("FileContents")
                Dim i As Integer
                For i = 0 To namen.Length - 1
                    filetyp = ModulDatei.checkFileName(getDateiName(namen(i)))
                    extension = ModulDatei.getExtension(filetyp)
                    ' Long names are shortened while keeping the extension. With extension "pdf"
                    ' the base name is cut to 100 - 4 = 96 characters, giving 96 + 1 + 3 = 100.
                    If filetyp.Length > 100 Then filetyp = Left(ModulDatei.cutExtension(filetyp), 100 - (extension.Length + 1)) & "." & extension
                    datei = ModulDatenordnerAllgemein.getTempOrdner & "\" & filetyp
                    ' The base name without extension becomes the document info when nothing
                    ' better is found.
                    dateverweis = ModulDatei.cutExtension(filetyp)
                    file = inhalte(i)
                    Dim stream As New FileStream(datei, FileMode.Create)
                    streamByte = file.ToArray()
                    stream.Write(streamByte, 0, streamByte.GetLength(0))
                    stream.Close()
                    'prüfen, ob outlook-item-typ
                    If extension = "msg" Or extension = "oft" Then
                        ' These are reset before each message so that values from the previous
                        ' loop item do not carry over.
                        info = ""
                        obj = Nothing
                        datum = Nothing
                        getDokuInfoMSG(datei, info, obj, datum, flagInsert)
                        ' The return value and flagInsert of getDokuInfoMSG are not checked here.
                        ' A message of another item type is therefore still inserted, with the
                        ' file name as info.
                        If info = "" Then info = dateverweis
                        dokuZeile = insertDatei(applikationUI, datei, bezugZeile, info, obj, datum)
                    Else
                        'bei allen anderen keine Zuordnung
                        dokuZeile = insertDatei(applikationUI, datei, bezugZeile, dateverweis)
                    End If
                    ' The temporary copy is deleted after each insert, whether or not the insert
                    ' returned a document.
                    ModulDatei.deleteFile(datei, True)
                Next
                obj1 = Nothing
            ElseIf dataObj.GetDataPresent(DataFormats.FileDrop) Then
                Dim dateien As String() = dataObj.GetData(DataFormats.FileDrop)
                Dim datenordner As String = applikationUI.actApplikation.getTempApplOrdner & "\" & ModulSystem.newGUID()
                If Not existOrdner(datenordner) Then createOrdner(datenordner, True)
                For Each datei1 As String In dateien
                    datei = datei1
                    ' Cleared for each file so that a skipped message does not reuse the previous
                    ' file's document in the Move check below.
                    dokuZeile = Nothing
                    filetyp = ModulDatei.getName(datei, "\")
                    extension = ModulDatei.getExtension(filetyp)
                    If extension = "msg" Or extension = "oft" Then
                        'per drag&drop größere Anlage bei Nachricht aus Outlook über Buffer nicht ausgewähhlt
                        If getDokuInfoMSG(datei, info, obj, datum, flagInsert) = False Then Continue For
                        ' Here a message that getDokuInfoMSG cannot read is skipped. One of an
                        ' unknown Outlook item type (flagInsert False) is not inserted.
                        If flagInsert Then dokuZeile = insertDatei(applikationUI, datei, bezugZeile, info, obj, datum)
                    Else
                        ' An empty info makes insertDatei derive the info from the file name.
                        dokuZeile = insertDatei(applikationUI, datei, bezugZeile, "")
                    End If
                    ' Source files are deleted only after a successful insert under a Move effect.
                    ' The mask isolates the Move bit, so a combined value such as Copy Or Move
                    ' also counts.
                    If dokuZeile IsNot Nothing And (effects And DragDropEffects.Move) = DragDropEffects.Move Then deleteFile(datei, False)
                Next
                If existOrdner(datenordner) Then deleteOrdner(datenordner, False)
            ElseIf dataObj.GetDataPresent("Internet Message (rfc822/rfc1522)") Then
                'Handle emails dropped or pasted from Outlook
                'Outlook 2000 uses the "RenPrivateMessages" and 
                'Outlook 2002 uses "Internet Message (rfc822/rfc1522)"
                file = dataObj.GetData("Internet Message (rfc822/rfc1522)")
                ' A missing stream ends the method with False and inserts nothing.
                If file Is Nothing Then Exit Try
                ' The message is written under a fixed .eml name in the temp folder, overwritten
                ' on each drop and deleted after insertion.
                datei = ModulDatenordnerAllgemein.getTempOrdner & "\DragDropMail.eml"
                Dim infoDatei As New FileStream(datei, FileMode.Create)
                streamByte = file.ToArray()
                infoDatei.Write(streamByte, 0, streamByte.GetLength(0))
                infoDatei.Close()
                inhalt = ModulDatei.loadText(datei)
                If inhalt <> "" Then
                    ' Takes the text after the first "subject:" (case-insensitive) up to the end of
                    ' the line, trimmed and capped at 128 characters. For example, "Subject: Offer"
                    ' followed by CRLF gives "Offer".
                    Dim i1 As Integer = InStr(inhalt, "subject:", CompareMethod.Text)
                    If i1 = 0 Then
                        info = ""
                    Else
                        inhalt = Trim(Mid(inhalt, i1 + 8))
                        Dim i2 As Integer = InStr(inhalt, vbLf, CompareMethod.Text)
                        ' Without a line feed, the subject runs to the end of the text.
                        If i2 = 0 Then i2 = Len(inhalt) + 1
                        info = Left(Trim(Mid(inhalt, 1, i2 - 1).TrimEnd(ControlChars.Cr)), 128)
                    End If
                End If
                ' False is passed as objEntwurf, so the mail is stored as not a draft instead of
                ' taking the application's default draft status. When no subject is found, info
                ' stays empty and insertDatei falls back to "DragDropMail".
                dokuZeile = insertDatei(applikationUI, datei, bezugZeile, info, False)
                ModulDatei.deleteFile(datei, True)
            ElseIf dataObj.GetDataPresent(DataFormats.Text) _
                   Or dataObj.GetDataPresent(DataFormats.Html) _
                   Or dataObj.GetDataPresent(DataFormats.Rtf) Then
                ' When several text formats are offered, RTF wins over HTML and HTML over plain
                ' text. info then names the chosen format instead of a title.
                If dataObj.GetDataPresent(DataFormats.Rtf) Then
                    extension = "rtf"
                    format = DataFormats.Rtf
                    info = "RTF-Text"
                ElseIf dataObj.GetDataPresent(DataFormats.Html) Then
                    extension = "htm"
                    format = DataFormats.Html
                    info = "HTM-Datei"
                Else
                    extension = "txt"
                    format = DataFormats.Text
                    info = "TXT-Datei"
                End If
                inhalt = dataObj.GetData(format)
                datei = ModulDatenordnerAllgemein.getTempOrdner() & "\DragDropText." & extension
                ' A failed save returns False without inserting anything.
                If ModulDatei.saveText(datei, inhalt) = False Then Exit Try
                dokuZeile = insertDatei(applikationUI, datei, bezugZeile, info, Nothing, Nothing)
                ModulDatei.deleteFile(datei, True)
            End If

            flagOK = True

        Catch ex As Exception
            showError(ex)
        End Try
        Return flagOK
    End Function

    ''' <summary>
    ''' Returns the part after the last backslash or slash. LastIndexOfAny gives -1 when there is
    ''' none, so "a.txt" comes back whole and "x/y\a.txt" gives "a.txt".
    ''' </summary>
    Private Function getDateiName(ByVal name As String) As String
        If name Is Nothing Then Return ""
        Return name.Substring(name.LastIndexOfAny(New Char() {"\"c, "/"c}) + 1)
    End Function

    ''' <summary>
    ''' Opens a .msg or .oft file through Outlook, reusing a running instance when one is found, and
    ''' passes back through the ByRef parameters the subject (at most 128 characters), the sent date
    ''' and the draft state. flagInsert is False for item types other than mail, report or meeting
    ''' items. The result is False only when an exception occurs.
    ''' </summary>
    Private Function getDokuInfoMSG(ByVal datei As String, ByRef info As String, ByRef entwurf As Object, ByRef datum As Date?, ByRef flagInsert As Boolean) As Boolean
        Dim flagOK As Boolean = False 'also Fehler
        Dim oApp As Outlook.Application = Nothing
        Dim objItem As Object

        Try
            If oApp Is Nothing Then
                oApp = ModulOutlook.getRunningOutlookApplication()
                If oApp Is Nothing Then oApp = New Outlook.Application
            End If
            objItem = ModulOutlook.openOutlookItem(oApp, datei)
            info = ""
            datum = Nothing
            flagInsert = True
            Select Case TypeName(objItem)
                Case "MailItem"
                    Dim mailItem As Outlook.MailItem = objItem
                    If mailItem.Subject <> "" Then info = Left(mailItem.Subject, 128)
                    datum = mailItem.SentOn
                    If CDate(datum).Year = 4501 Then datum = Nothing 'Entwurf!
                    ' entwurf is True exactly when no sent date remains, so an unsent mail, whose
                    ' year-4501 date was cleared above, is stored as a draft.
                    entwurf = Not datum.HasValue
                Case "ReportItem"
                    Dim reportItem As Outlook.ReportItem = objItem
                    If reportItem.Subject <> "" Then info = Left(reportItem.Subject, 128)
                    ' Report and meeting items get no date here and are never marked as drafts.
                    entwurf = False
                Case "MeetingItem"
                    Dim meetingItem As Outlook.MeetingItem = objItem
                    If meetingItem.Subject <> "" Then info = Left(meetingItem.Subject, 128)
                    entwurf = False
                Case Else
                    ' Other item types leave info empty and entwurf unchanged, and are marked as
                    ' not to be inserted.
                    flagInsert = False
            End Select
            flagOK = True

        Catch ex As Exception
            showError(ex)
        Finally
            ' Only the local reference is dropped; Outlook is not closed, whether it was already
            ' running or started here.
            oApp = Nothing
        End Try

        Return flagOK
    End Function

    ''' <summary>
    ''' Inserts one file as a document through the application's insert dialog and returns what that
    ''' call gives, or Nothing on error. An empty info is replaced by the file name without
    ''' extension, capped at 128 characters, so "C:\tmp\Offer.pdf" gives "Offer". A given objEntwurf
    ''' is converted with CBool; when it is Nothing, the application's standard draft status is
    ''' used.
    ''' </summary>
    Private Function insertDatei(ByVal applikationUI As ClassApplikationUI, ByVal datei As String, ByVal bezugZeile As ClassObjektRecord, ByVal info As String, Optional ByVal objEntwurf As Object = Nothing, Optional ByVal erstellungsDatum As Date? = Nothing) As ClassDokument
        Dim dokuZeile As ClassDokument = Nothing
        Dim entwurfStatus As Boolean

        Try
            'info wird geübertragen, wenn vorhanden (z.B. eml, msg)
            If info = "" Then info = Left(ModulDatei.cutExtension(ModulDatei.getName(datei, "\")), 128)
            If objEntwurf IsNot Nothing Then
                entwurfStatus = CBool(objEntwurf)
            Else 'unbekannt
                entwurfStatus = applikationUI.actApplikation.getStandardEntwurfStatus
            End If
            dokuZeile = applikationUI.insertDokumentInclDialog(applikationUI.actWindow, datei, bezugZeile, info, entwurfStatus, erstellungsDatum, "Drag & Drop", False, Nothing)

        Catch ex As Exception
            showError(ex)
        End Try

        Return dokuZeile
    End Function

    ''' <summary>
    ''' Serves both DragEnter and DragOver. A new record, or data in no readable format, shows no
    ''' effect; otherwise the effect comes from getZielEffects. Handled is set so the event is not
    ''' routed further.
    ''' </summary>
    Public Sub handleDragEnterOver(ByVal zeile As ClassObjektRecord, ByVal e As System.Windows.DragEventArgs)
        Try
            ' AndAlso binds tighter than OrElse, so this reads as (zeile set and new) or not a
            ' document. A Nothing record is still allowed when the data fits.
            If zeile IsNot Nothing AndAlso zeile.isNew OrElse Not isDragDropDokument(e.Data) Then
                e.Effects = DragDropEffects.None
            Else
                e.Effects = getZielEffects(e)
            End If
            e.Handled = True

        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Chooses Copy, Move or None from the source's allowed effects and the Shift key. Without
    ''' Shift, Copy is chosen when allowed. With Shift, Move is chosen only for FileDrop data whose
    ''' source allows Move, and otherwise Copy when allowed. A FileDrop drag allowing both, for
    ''' example, gives Move with Shift and Copy without.
    ''' </summary>
    Function getZielEffects(ByVal e As System.Windows.DragEventArgs) As DragDropEffects
        Dim zielEffects As DragDropEffects = DragDropEffects.None
        Try
            ' If the source allows neither Copy nor Move, the result stays None.
            If (e.AllowedEffects And DragDropEffects.Copy) <> DragDropEffects.Copy And
                (e.AllowedEffects And DragDropEffects.Move) <> DragDropEffects.Move Then Exit Try
            Dim flagShift As DragDropKeyStates = e.KeyStates And DragDropKeyStates.ShiftKey
            If flagShift = DragDropKeyStates.ShiftKey Then
                'Shift-key = Move or Copy
                If (e.AllowedEffects And DragDropEffects.Move) = DragDropEffects.Move And e.Data.GetDataPresent(DataFormats.FileDrop) Then
                    'prevent Move, except for files
                    zielEffects = DragDropEffects.Move
                ElseIf (e.AllowedEffects And DragDropEffects.Copy) = DragDropEffects.Copy Then
                    zielEffects = DragDropEffects.Copy
                End If
            Else
                'Shift-key not pressed - Prefer a Copy
                If (e.AllowedEffects And DragDropEffects.Copy) = DragDropEffects.Copy Then
                    zielEffects = DragDropEffects.Copy
                End If
            End If

        Catch ex As Exception
            showError(ex)
        End Try
        Return zielEffects
    End Function

End Module
