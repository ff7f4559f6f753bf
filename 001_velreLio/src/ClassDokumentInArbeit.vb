' Tracks one archive document while it is edited in an outside application and writes it back into
' the archive. A new document (first constructor) has no actDokument until its first save, and an
' existing document (second constructor) carries its record from the start.
' openDokumentPlatzhalter fills a template into the edit file, while openDokumentInArbeit opens an
' existing edit file by its extension and records its last write time. save runs doSave on the UI
' dispatcher, which inserts or updates the record and raises dokumentAbgelegt. getBenutzung is
' polled to tell whether editing is still going on. The Outlook handlers keep the info text, the
' draft flag and the saved mail file in step, using a GUID stamped into BillingInformation.
Option Compare Text

Imports dalteVio
Imports elteTra

Public Class ClassDokumentInArbeit
    ''' <summary>
    ''' The ByRef flag lets doSave report a failed update; save reads it back from the argument
    ''' array it hands to Dispatcher.Invoke.
    ''' </summary>
    Public Delegate Sub doSaveCallback(ByRef abbruch As Boolean)
    ''' <summary>
    ''' Raised by doSave only after a record was inserted or updated.
    ''' </summary>
    Public Event dokumentAbgelegt()
    Public actDokumentenBearbeitung As ClassDokumentenBearbeitung
    ''' <summary>
    ''' Process started by startProzess for files without a dedicated handler; getBenutzung treats
    ''' its exit as the end of editing.
    ''' </summary>
    Public actAnwendung As System.Diagnostics.Process = Nothing
    ''' <summary>
    ''' Untyped, Nothing until the edit file was opened or saved; holds the file's LastWriteTime
    ''' from then on, and doSave skips the update when the file still has this time.
    ''' </summary>
    Public actLetzteÄnderung = Nothing
    ''' <summary>
    ''' actFirstCheck and actNichtVerwerfen drive getBenutzung: if its very first check already
    ''' finds the file free, actNichtVerwerfen is set and later checks return benutzungUnbekannt
    ''' instead of benutzungNein.
    ''' </summary>
    Public actFirstCheck As Boolean = True
    Public actNichtVerwerfen As Boolean = False
    ''' <summary>
    ''' Close and Send of this mail are handled below; setting the field to Nothing detaches those
    ''' handlers.
    ''' </summary>
    Public WithEvents actOutlookMail As Outlook.MailItem
    ''' <summary>
    ''' GUID written into the mail's BillingInformation so ItemAdd can recognise the sent copy among
    ''' all items of the sent folder.
    ''' </summary>
    Private actOutlookID As String
    ''' <summary>
    ''' Set only in the Send handler and cleared once the matching sent copy arrived or the mail was
    ''' closed.
    ''' </summary>
    Private WithEvents actOutlookSentItems As Outlook.Items
    Public actEditDatei As String
    Public actDokument As ClassDokument = Nothing
    Public actInfo As String = ""
    Public actTyp As String = ""
    Public actStatus As String = ""
    ''' <summary>
    ''' Draft flag for a new document, taken from the application default and cleared when the mail
    ''' is sent.
    ''' </summary>
    Public actEntwurf As Boolean
    Public actBezugZeile As ClassObjektRecord = Nothing
    ''' <summary>
    ''' Passed through to insertDokumentInclDialog on the first save of a new document; the
    ''' constructors leave it Nothing.
    ''' </summary>
    Public actZusatzWerte As Dictionary(Of String, Object)


    ''' <summary>
    ''' Constructor for a document not yet in the archive: actDokument stays Nothing, so isNew is
    ''' True and the first doSave inserts the record with these values.
    ''' </summary>
    Public Sub New(ByVal dokumentenBearbeitung As ClassDokumentenBearbeitung, ByVal info As String,
                   ByVal bezugZeile As ClassObjektRecord, editDatei As String,
                   typ As String, status As String)
        Try
            actDokumentenBearbeitung = dokumentenBearbeitung
            actInfo = info
            actTyp = typ
            actStatus = status
            actEntwurf = dokumentenBearbeitung.actApplikationUI.actApplikation.getStandardEntwurfStatus
            actBezugZeile = bezugZeile
            actEditDatei = editDatei
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub
    ''' <summary>
    ''' Constructor for a document already archived; info, type and status come from its record, and
    ''' actEntwurf stays False.
    ''' </summary>
    Public Sub New(ByVal dokumentenBearbeitung As ClassDokumentenBearbeitung, ByVal dokument As ClassDokument, editDatei As String)
        Try
            actDokumentenBearbeitung = dokumentenBearbeitung
            actDokument = dokument
            actEditDatei = editDatei
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub
    ''' <summary>
    ''' Clearing the WithEvents fields detaches the Outlook handlers, so no later Close, Send or
    ''' ItemAdd reaches this object.
    ''' </summary>
    Public Sub free()
        Try
            actDokument = Nothing
            actDokumentenBearbeitung = Nothing
            actOutlookSentItems = Nothing
            actOutlookMail = Nothing
            actEditDatei = ""
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub
    ''' <summary>
    ''' True until doSave has inserted the record.
    ''' </summary>
    Public Function isNew() As Boolean
        Try
            Return actDokument Is Nothing
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Function
    ''' <summary>
    ''' Returns True only if every step succeeded; each Exit Function leaves the default False.
    ''' Failed steps close or keep the document depending on platzhalter.actAbbruch.
    ''' </summary>
    Public Function openDokumentPlatzhalter(orgDatei As String, editDatei As String, typ As dokumentTyp, zeileOrg As ClassObjektRecord, zeileAlternative As ClassObjektRecord) As Boolean
        Dim info As String = ""
        Dim adresse As String = ""
        Dim outlookApp As Outlook.Application = Nothing
        Dim wordDokument As Word.Document = Nothing
        Dim excelApp As Excel.Application = Nothing
        Dim wordApp As Word.Application = Nothing
        Dim platzhalter As ClassPlatzhalterErsetzen
        Dim dokument As Word.Document = Nothing
        Dim excelDokument As Excel.Workbook = Nothing
        Dim pdfDokument As Acrobat.CAcroAVDoc = Nothing
        Dim extension As String
        Dim openBeendet As Boolean = False
        Dim createResult As Boolean
        Dim wordDokumentTyp As ModulWord.typWordDokument
        Dim excelResult As Boolean
        Dim wordOpenResult As Boolean

        Try
            platzhalter = actDokumentenBearbeitung.actPlatzhalterObj
            extension = getExtension(orgDatei)
            ' The type is read from the whole template path, folders included: a path containing
            ' "mail" becomes wordEMail, else one containing "fax" becomes wordFax.
            If InStr(orgDatei, "mail", CompareMethod.Text) <> 0 Then
                wordDokumentTyp = ModulWord.typWordDokument.wordEMail
            ElseIf InStr(orgDatei, "fax", CompareMethod.Text) <> 0 Then
                wordDokumentTyp = ModulWord.typWordDokument.wordFax
            Else
                wordDokumentTyp = ModulWord.typWordDokument.wordStandard
            End If
            If typ = ModulArchiv.dokumentTyp.dokumentWord And extension = "rtf" Then
                ' RTF Word templates are written to the edit file by openRtfPlatzhalter, which
                ' also collects adresse and info for the steps after the Select.
                If Not openRtfPlatzhalter(platzhalter, orgDatei, editDatei, zeileOrg, zeileAlternative, wordDokumentTyp, adresse, info) Then Exit Function
                dokument = openWordDokument(Nothing, editDatei, True, False, False)
                If dokument Is Nothing Then Exit Function
            Else
                ' Other templates are copied over the edit file and made writable before they are
                ' opened and filled in place.
                If Not copyFile(orgDatei, editDatei, True) Then Exit Function
                setSchreibschutz(editDatei, False)
                Select Case typ
                    Case ModulArchiv.dokumentTyp.dokumentWord
                        wordOpenResult = actOptionsAllgemein.getOption("System", "WordVisible", dbFeldTyp.typJaNein, False)
                        dokument = openWordDokument(Nothing, editDatei, wordOpenResult, False, openBeendet)
                        If dokument Is Nothing Then Exit Function
                        ' For an old report template the original is opened read-only as a second
                        ' document and the edit copy is emptied, so the replacement builds the
                        ' content from the original.
                        If istAlteBerichtsVorlage(dokument) Then
                            wordDokumentTyp = ModulWord.typWordDokument.wordBerichtAlt
                            wordDokument = dokument.Application.Documents.Open(orgDatei, ReadOnly:=True)
                            dokument.Select()
                            dokument.Application.Selection.Delete()
                        End If

                        createResult = ModulWord.wordPlatzhalterErsetzen(platzhalter, zeileOrg, zeileAlternative, dokument, wordDokument, wordDokumentTyp, adresse, info)

                        ' On failure the helper document is closed unsaved; a user abort also
                        ' closes the edit document and quits Word only when openBeendet is set,
                        ' otherwise Word is brought back up so the user can go on.
                        If createResult = False Then
                            If Not wordDokument Is Nothing Then
                                CType(wordDokument, Word._Document).Close(False)
                            End If

                            If platzhalter.actAbbruch Then
                                wordApp = dokument.Application
                                CType(dokument, Word._Document).Close(False)
                                If openBeendet Then
                                    wordApp.Quit()
                                End If
                            Else
                                ' Fenster wieder aktiv nach oben
                                activateWord(dokument)
                            End If
                            Exit Function
                        Else
                            If Not wordDokument Is Nothing Then
                                CType(wordDokument, Word._Document).Close(False)
                            End If
                        End If

                        dokument.Save()
                        ' activateWord is called here only when the document was opened with the
                        ' WordVisible option off.
                        If Not wordOpenResult Then activateWord(dokument)
                        platzhalter.raiseFertig(dokument)
                    Case ModulArchiv.dokumentTyp.dokumentPDF
                        pdfDokument = openPDFDokument(editDatei)
                        If pdfDokument Is Nothing Then Exit Function
                        If Not pdfPlatzhalterErsetzen(platzhalter, zeileOrg, zeileAlternative, pdfDokument) Then
                            ' Only an abort closes the PDF, with Close(1) discarding changes;
                            ' other failures leave it open.
                            If platzhalter.actAbbruch Then
                                pdfDokument.Close(1)
                            End If
                            Exit Function
                        End If
                        Dim pddoc As Acrobat.CAcroPDDoc = pdfDokument.GetPDDoc
                        If pddoc IsNot Nothing Then
                            ' The filled PDF is saved through its PDDoc to the edit file.
                            pddoc.Save(1, editDatei)
                            releaseComObject(pddoc)
                        End If

                    Case ModulArchiv.dokumentTyp.dokumentOutlook
                        outlookApp = ModulOutlook.getOutlook
                        If outlookApp Is Nothing Then Exit Function
                        actOutlookMail = openOutlookMail(outlookApp, editDatei, False, False)
                        If actOutlookMail Is Nothing Then Exit Function
                        ' The GUID is stamped before placeholders are filled, so the sent copy can
                        ' be matched in actOutlookSentItems_ItemAdd.
                        setOutlookID()
                        If Not outlookMailPlatzhalterErsetzen(platzhalter, zeileOrg, zeileAlternative, actOutlookMail, True) Then
                            ' The mail is discarded on failure; on success it stays in
                            ' actOutlookMail and its Close and Send events finish the work.
                            CType(actOutlookMail, Outlook._MailItem).Close(Outlook.OlInspectorClose.olDiscard)
                            Exit Function
                        End If
                    Case ModulArchiv.dokumentTyp.dokumentExcel
                        excelDokument = openExcelDokument(excelApp, editDatei, False, False, openBeendet)
                        If excelDokument Is Nothing Then Exit Function
                        excelResult = excelPlatzhalterErsetzen(excelDokument, platzhalter, zeileOrg, zeileAlternative)
                        If Not excelResult Then
                            If platzhalter.actAbbruch Then
                                excelDokument.Close(False)
                                ' Excel is quit only when openBeendet is set, so an Excel instance
                                ' the user already had stays running.
                                If openBeendet Then
                                    excelApp.Quit()
                                End If
                            Else
                                ' Fenster wieder aktiv nach oben
                                excelDokument.Application.Visible = True
                            End If
                            Exit Function
                        Else
                            excelDokument.Save()
                            ' Minimising, showing, activating and then maximising brings the
                            ' filled workbook to the foreground.
                            excelDokument.Application.WindowState = Excel.XlWindowState.xlMinimized
                            excelDokument.Application.Visible = True
                            excelDokument.Activate()
                            excelDokument.Application.ActiveWindow.Activate()
                            excelDokument.Application.WindowState = Excel.XlWindowState.xlMaximized
                        End If
                End Select
            End If
            ' Applies to the RTF branch as well, using info and adresse gathered during the
            ' replacement.
            If typ = dokumentTyp.dokumentWord Then
                Select Case wordDokumentTyp
                    Case ModulWord.typWordDokument.wordFax
                        ' For faxes the numbers taken out of info by getZahlen go to the
                        ' clipboard, unless that leaves an empty string.
                        info = getZahlen(info)
                        If info <> "" Then System.Windows.Forms.Clipboard.SetDataObject(info)
                    Case ModulWord.typWordDokument.wordEMail
                        showWordEnvelope(dokument.Application, adresse)
                End Select
            End If
            openDokumentPlatzhalter = True
        Catch ex As Exception
            showError(ex, 0, "")
        Finally
            ' Only local COM references are released; actOutlookMail is kept because its events
            ' are still needed.
            releaseComObject(outlookApp)
            releaseComObject(wordDokument)
            releaseComObject(dokument)
            releaseComObject(wordApp)
            releaseComObject(excelDokument)
            releaseComObject(excelApp)
            releaseComObject(pdfDokument)
        End Try
    End Function
    ''' <summary>
    ''' Replaces any earlier GUID, so only the mail opened last is matched in the sent folder.
    ''' </summary>
    Private Sub setOutlookID()
        Try
            actOutlookID = newGUID()
            actOutlookMail.ItemProperties("BillingInformation").Value = actOutlookID
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub
    ''' <summary>
    ''' The last write time is taken before opening, so doSave only writes back when the file
    ''' changed afterwards.
    ''' </summary>
    Public Sub openDokumentInArbeit()
        Dim dateiInfo As System.IO.FileInfo
        Dim wordApp As Word.Application = Nothing
        Dim wordDokument As Word.Document = Nothing
        Dim excelApp As Excel.Application = Nothing
        Dim excelDokument As Excel.Workbook = Nothing
        Dim pdfDokument As Acrobat.CAcroAVDoc = Nothing
        Try
            dateiInfo = FileIO.FileSystem.GetFileInfo(actEditDatei)
            actLetzteÄnderung = dateiInfo.LastWriteTime

            Select Case getExtension(actEditDatei)
                Case "doc", "docx", "docm"
                    wordDokument = openWordDokument(wordApp, actEditDatei, True, False, False)
                Case "xls", "xlsx", "xlsm"
                    excelDokument = openExcelDokument(excelApp, actEditDatei, True, False, False)
                ' Mails are tracked through actOutlookMail and its events instead of a process.
                Case "msg", "oft"
                    actOutlookMail = openOutlookMail(Nothing, actEditDatei, True, False)
                    If actOutlookMail Is Nothing Then Exit Sub
                    setOutlookID()
                Case "pdf"
                    If isAcrobatInstalled() Then

                        pdfDokument = openPDFDokument(actEditDatei)
                        If pdfDokument Is Nothing Then Exit Sub
                        pdfDokument.BringToFront()

                    Else
                        ' Without Acrobat the PDF is opened through the shell like any other file.
                        startProzess(actEditDatei)
                    End If
                Case Else
                    startProzess(actEditDatei)
            End Select
            Exit Sub
        Catch ex As Exception
            showError(ex, 0, "")
        Finally
            ' Releasing these references leaves the documents open in Word, Excel or Acrobat for
            ' the user.
            releaseComObject(wordDokument)
            releaseComObject(wordApp)
            releaseComObject(excelDokument)
            releaseComObject(excelApp)
            releaseComObject(pdfDokument)

        End Try
    End Sub
    ''' <summary>
    ''' Process.Start returns Nothing when no new process was started; a process that has already
    ''' exited is dropped as well, so getBenutzung then relies on dateiInBenutzung alone.
    ''' </summary>
    Private Sub startProzess(datei As String, Optional argumente As String = "")
        Dim access As System.Diagnostics.Process
        Try
            access = System.Diagnostics.Process.Start(datei, argumente)
            If access Is Nothing = False Then
                If access.HasExited Then
                    access = Nothing
                Else
                    access.EnableRaisingEvents = True
                End If
            End If
            actAnwendung = access
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub
    ''' <summary>
    ''' Runs doSave on the UI thread, where its dialogs can be shown. Returns False on a failed
    ''' update or an exception; an absent edit file or a cancelled dialog still returns True.
    ''' </summary>
    Public Function save() As Boolean
        Dim abbruch As Boolean
        Dim cb As doSaveCallback
        Dim results(0) As Object
        save = False
        Try
            results(0) = False
            cb = AddressOf doSave
            actDokumentenBearbeitung.actApplikationUI.actWindow.Dispatcher.Invoke(cb, results)

            abbruch = CBool(results(0))

            Return Not abbruch

            Exit Function
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Function

    ''' <summary>
    ''' A new document is inserted through a dialog; an existing one is updated only if its
    ''' LastWriteTime changed. Example: opened with 10:00:00, written at 10:05:00, the first save
    ''' updates and stores 10:05:00, and a second save without another write exits at the time
    ''' check.
    ''' </summary>
    Private Sub doSave(ByRef abbruch As Boolean)
        Dim dateiInfo As System.IO.FileInfo
        Dim letzteÄnderung As Date

        abbruch = False
        Try
            If existDatei(actEditDatei) = False Then
                Exit Sub
            End If
            dateiInfo = FileIO.FileSystem.GetFileInfo(actEditDatei)
            letzteÄnderung = dateiInfo.LastWriteTime
            If actDokument Is Nothing Then
                actDokument = actDokumentenBearbeitung.actApplikationUI.insertDokumentInclDialog(
                    actDokumentenBearbeitung.actApplikationUI.actWindow, actEditDatei, actBezugZeile,
                    actInfo, actEntwurf, Now, "", False, Nothing, Nothing, actTyp, actStatus, actZusatzWerte)
                ' A cancelled insert dialog clears actEditDatei, so later saves exit at the
                ' existence check.
                If actDokument Is Nothing Then
                    actEditDatei = ""
                    Exit Sub
                End If
            Else
                If Not actLetzteÄnderung Is Nothing AndAlso CDate(actLetzteÄnderung) = letzteÄnderung Then
                    Exit Sub
                End If
                ' StatusDatum takes the file's write time, not the current time.
                actDokument.actDokuZeile.setValue("StatusDatum", letzteÄnderung, True)

                ' Cancelling the metadata dialog ends tracking the same way as a cancelled insert.
                If Not editDokument(actDokumentenBearbeitung.actApplikationUI, actDokument.actDokuZeile) Then
                    actEditDatei = ""
                    Exit Sub
                End If
                ' Only a failed file update sets abbruch, which makes save return False.
                If Not actDokument.updateDokument(actEditDatei, Nothing, "", "") Then
                    abbruch = True
                    Exit Sub
                End If
            End If
            ' Stored only after a successful insert or update, so a failed update is retried on
            ' the next save.
            actLetzteÄnderung = letzteÄnderung
            RaiseEvent dokumentAbgelegt()

        Catch ex As Exception
            showError(ex, 0, "")
        End Try

    End Sub

    ''' <summary>
    ''' Order of checks: open Outlook objects mean in use, a missing file means deleted, a flagged
    ''' entry stays unknown. Otherwise the file counts as free when its process has exited or it is
    ''' not locked. Example: first check free gives Unbekannt and sets actNichtVerwerfen; first
    ''' check locked, then later free, gives Ja then Nein.
    ''' </summary>
    Public Function getBenutzung() As typInBenutzung
        Dim RetValue As typInBenutzung = typInBenutzung.benutzungUnbekannt
        Try
            If actOutlookMail IsNot Nothing OrElse actOutlookSentItems IsNot Nothing Then
                RetValue = typInBenutzung.benutzungJa
            ElseIf existDatei(actEditDatei) = False Then
                RetValue = typInBenutzung.benutzungGelöscht
            ElseIf actNichtVerwerfen = True Then
            Else
                If (Not actAnwendung Is Nothing AndAlso actAnwendung.HasExited = True) _
                OrElse dateiInBenutzung(actEditDatei) = False Then
                    If actFirstCheck = True Then
                        actNichtVerwerfen = True
                    Else
                        RetValue = typInBenutzung.benutzungNein
                    End If
                Else
                    RetValue = typInBenutzung.benutzungJa
                End If
                actFirstCheck = False
            End If
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
        Return RetValue
    End Function
    Public Enum typInBenutzung
        benutzungUnbekannt = 1
        benutzungNein = 2
        benutzungJa = 3
        benutzungGelöscht = 4

    End Enum
    ''' <summary>
    ''' Takes the info from the mail, marks it as no longer a draft if sent, and saves the mail over
    ''' the edit file. Clearing both fields detaches the handlers and lets getBenutzung stop
    ''' reporting benutzungJa through them.
    ''' </summary>
    Private Sub actOutlookMail_Close(ByRef Cancel As Boolean) Handles actOutlookMail.Close
        Dim info As String
        Try
            info = getMailInfo(actOutlookMail)
            If actDokument Is Nothing Then
                actInfo = info
                If actOutlookMail.Sent Then
                    actEntwurf = False
                End If
            Else
                actDokument.actDokuZeile.setValue("Info", info, True)
                If actOutlookMail.Sent Then
                    actDokument.actDokuZeile.setValue("Entwurf", False, True)
                End If
            End If
            actOutlookMail.SaveAs(actEditDatei)
            actOutlookSentItems = Nothing
            actOutlookMail = Nothing
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub
    ''' <summary>
    ''' From here on the sent copy is awaited in the sent folder. Clearing actOutlookMail in Finally
    ''' detaches Close, so the outgoing item is not saved, even when this handler fails.
    ''' </summary>
    Private Sub actOutlookMail_Send(ByRef Cancel As Boolean) Handles actOutlookMail.Send
        Try
            actOutlookSentItems = actOutlookMail.SaveSentMessageFolder.Items
            If actDokument Is Nothing Then
                actEntwurf = False
            Else
                actDokument.actDokuZeile.setValue("Entwurf", False, True)
            End If
        Catch ex As Exception
            showError(ex, 0, "")
        Finally
            actOutlookMail = Nothing
        End Try
    End Sub
    Private Sub actOutlookSentItems_ItemAdd(Item As Object) Handles actOutlookSentItems.ItemAdd
        Dim mailItem As Outlook.MailItem
        Dim info As String
        Try
            ' Ignores other item types and items without the stamped GUID, since anything may
            ' arrive in the sent folder.
            If TypeName(Item) <> "MailItem" Or actOutlookID = "" Then Exit Sub
            mailItem = Item
            If nzStr(mailItem.ItemProperties("BillingInformation").Value) <> actOutlookID Then Exit Sub
            ' Detached before saving, so only the first matching item is handled and getBenutzung
            ' stops reporting use.
            actOutlookSentItems = Nothing
            info = getMailInfo(mailItem)
            If actDokument Is Nothing Then
                actInfo = info
            Else
                actDokument.actDokuZeile.setValue("Info", info, True)
            End If
            ' The sent copy overwrites the edit file, so the next save archives the mail as sent.
            mailItem.SaveAs(actEditDatei)
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub
    ''' <summary>
    ''' Keeps a user-given info text; an empty one, or one equal to the edit file name without
    ''' extension (compared without regard to case), is replaced by the mail subject.
    ''' </summary>
    Private Function getMailInfo(mailItem As Outlook.MailItem) As String
        Dim RetValue As String = ""
        Try
            If actInfo = "" Or actInfo = cutExtension(getName(actEditDatei, "\")) Then
                RetValue = getInfoFromSubject(mailItem)
            Else
                RetValue = actInfo
            End If
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
        Return RetValue
    End Function
    Private Function getInfoFromSubject(mailItem As Outlook.MailItem) As String
        Dim RetValue As String = ""
        Try
            If mailItem Is Nothing Then Return RetValue
            ' At most the first 128 characters of the subject are kept; for example, a
            ' 200-character subject is cut to 128.
            RetValue = Left(mailItem.Subject, 128)
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
        Return RetValue
    End Function

End Class
