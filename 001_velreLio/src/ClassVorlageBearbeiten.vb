' Lets the user open a template file, or a mail-merge letter template, for editing in the matching
' Word, Excel, Outlook or Acrobat object, and sends the edited file back to the server afterwards.
' vorlageBearbeiten picks the file and downloads a local copy. It opens the copy, keeps the
' document in one of the WithEvents fields and shows the placeholder form. The close handlers of
' those fields call upload, which only acts for a remote data folder. upload stores the path and
' starts a two-second timer, and the timer handler waits until the file is free before running the
' synchronous upload on the UI thread.
Option Compare Text

Imports System.Windows
Imports elteTra
Imports dalteVio

Public Class ClassVorlageBearbeiten

    ''' <summary>
    ''' Each opened document sits in a WithEvents field so that its close event reaches the handlers
    ''' below; those handlers set the field back to Nothing once the upload is queued.
    ''' </summary>
    Public WithEvents actWordDoku As Word.Document = Nothing
    Public WithEvents actExcelBook As Excel.Workbook = Nothing
    Public WithEvents actOutlookMail As Outlook.MailItem = Nothing
    Public WithEvents actPdfDoku As Acrobat.CAcroAVDoc = Nothing

    Public actApplikationUI As ClassApplikationUI
    Private actDef As ClassObjektDefinition

    ''' <summary>
    ''' Path of the downloaded local copy; an empty value means the download failed.
    ''' doOutlookMailClose also derives the proposed server folder and file name from it.
    ''' </summary>
    Private actVorlageLokal As String = ""
    ''' <summary>
    ''' Read by the timer handler; a second upload call before the timer fires replaces the stored
    ''' path.
    ''' </summary>
    Private actUploadDatei As String

    ''' <summary>
    ''' AutoReset is not changed here, so Elapsed repeats every 2000 ms until Stop is called.
    ''' </summary>
    Private WithEvents actUploadTimer As New Timers.Timer(2000)


#Region "Vorlage bearbeiten"

    Public Sub New(applikationUI As ClassApplikationUI, def As ClassObjektDefinition)
        Try
            actApplikationUI = applikationUI
            actDef = def

        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' An empty datei prompts the user with a dialog. isWordSerienbrief limits the choice to Word
    ''' files from the mail-merge folder and attaches a freshly exported data source.
    ''' </summary>
    Public Sub vorlageBearbeiten(vaterWindow As Window, Optional datei As String = "", Optional isWordSerienbrief As Boolean = False)
        Try
            Dim filter As String
            Dim verz As String
            Dim mqFilter As String = "Word-Dokumente (*.doc, *.docm, *.docx)|*.doc;*.docm;*.docx"

            'Hole neue Version des Dokuments
            If Not isWordSerienbrief Then
                ' Filter entries are description|pattern pairs; the first entry merges all
                ' supported patterns, so every known type is visible by default.
                filter = "Unterstützte Vorlagen" & "|" & "*.doc;*.docm;*.docx;*.rtf;*.pdf;*.xls;*.xlsm;*.xlsx;*.msg;*.oft" & "|" & mqFilter & "|" & "Adobe PDF-Dateien (*.pdf)|*.pdf" & "|" & "RTF-Dokumente (*.rtf)|*.rtf" & "|" & "Excel-Dokumente (*.xls, *.xlsm, *.xlsx)|*.xls;*.xlsm;*.xlsx" & "|" & "Outlook-Mail (*.msg, *.oft)|*.msg;*.oft" & "|" & "Alle Dateien (*.*)|*.*"
                verz = actApplikationUI.actApplikation.getVorlagenPfad(True)
            Else
                filter = mqFilter
                verz = actApplikationUI.actApplikation.getSerienbriefPfad(True)
            End If

            ' Returns here without doing anything if the user cancels the dialog, which yields an
            ' empty string.
            If datei = "" Then
                datei = DateiAuswahlEx(actApplikationUI, False, "Vorlage auswählen", verz, "", filter)
                If datei = "" Then Exit Sub
            End If

            Dim frmWait = openWait(vaterWindow, "Vorlage '" & getName(datei) & "' laden", 0)
            ' The wait window is closed before the result is checked, so it does not stay open
            ' when the download fails.
            actVorlageLokal = actApplikationUI.actApplikation.downloadFileSync(datei, frmWait.actFortschritt)

            frmWait.closeWait()

            If actVorlageLokal = "" Then Exit Sub

            If isWordSerienbrief Then
                ' The data source always uses the fixed name Mailing.txt. The old file is deleted
                ' first and the folder is created if needed, so the export starts from an empty
                ' file.
                Dim pfadMailing As String = actApplikationUI.actApplikation.getTempApplOrdner & "\" & "Mailing.txt"
                If existDatei(pfadMailing) Then deleteFile(pfadMailing, True)
                Dim verzMailing As String = cutName(pfadMailing)
                If Not existOrdner(verzMailing) Then createOrdner(verzMailing, True)

                Dim rs As ClassObjektRecordset = actApplikationUI.actApplikation.loadRecords(actDef, "*", "")
                If rs Is Nothing Then Exit Sub
                Dim spalten = New ClassObjektSpalten(actApplikationUI.actApplikation, actDef, False)

                ' The wait window is sized by rs.Count so that the export can report progress per
                ' record.
                frmWait = openWait(vaterWindow, "Serienbrief-Datenquelle anlegen", rs.Count)
                ' Writes all records as a comma-separated text file; that file becomes the merge
                ' data source below.
                Dim exportOk As Boolean = exportListe(exportTyp.txt, pfadMailing, True, ",", frmWait.actFortschritt, rs, spalten, True)
                frmWait.closeWait()
                If Not exportOk Then Exit Sub

                actWordDoku = openWordDokument(Nothing, actVorlageLokal, True)
                If actWordDoku Is Nothing Then Exit Sub

                ' The data source can only be attached after the document has opened successfully.
                actWordDoku.MailMerge.OpenDataSource(pfadMailing)

            Else

                ' Option Compare Text makes this match case-insensitive, so "Brief.DOCX" is
                ' handled as docx.
                Select Case getExtension(actVorlageLokal)
                    Case "doc", "docm", "docx", "rtf"
                        actWordDoku = openWordDokument(Nothing, actVorlageLokal, True)
                        If actWordDoku Is Nothing Then Exit Sub

                        Dim wordTyp As typWordDokument
                        ' The detected template style sets the placeholder type passed to the
                        ' form; only Word files make this distinction.
                        If istAlteBerichtsVorlage(actWordDoku) Then
                            wordTyp = typWordDokument.wordBerichtAlt
                        Else
                            wordTyp = typWordDokument.wordStandard
                        End If

                        showPlatzhalter(actDef, wordTyp)

                    Case "pdf"
                        actPdfDoku = openPDFDokument(actVorlageLokal)
                        If actPdfDoku Is Nothing Then Exit Sub

                        actPdfDoku.BringToFront()

                        showPlatzhalter(actDef)

                    Case "xls", "xlsm", "xlsx"
                        actExcelBook = openExcelDokument(Nothing, actVorlageLokal, True)
                        If actExcelBook Is Nothing Then Exit Sub

                        showPlatzhalter(actDef)

                    Case "msg", "oft"
                        actOutlookMail = openOutlookMail(Nothing, actVorlageLokal, True)
                        If actOutlookMail Is Nothing Then Exit Sub

                        showPlatzhalter(actDef)

                    Case Else
                        ' Reached, for example, when a .txt file is chosen through the "Alle
                        ' Dateien" filter.
                        aBMsgBox("Ungültige Vorlage")

                End Select


            End If

        Catch ex As Exception
            showError(ex)
        End Try

    End Sub


    Private Sub showPlatzhalter(def As ClassObjektDefinition, Optional dokuTyp As typWordDokument = typWordDokument.wordStandard)
        Try
            Dim frm As New FormularPlatzhalter(def, Me, dokuTyp)
            openForm(frm, actApplikationUI.actWindow)

        Catch ex As Exception
            showError(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Queues the upload of the closed document's file, then clears the field.
    ''' </summary>
    Private Sub actWordDoku_Close() Handles actWordDoku.Close
        Try
            upload(actWordDoku.FullName)
            actWordDoku = Nothing

        Catch ex As Exception
            showError(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Cancel is left unchanged, so the workbook still closes after its upload is queued.
    ''' </summary>
    Private Sub actExcelBook_BeforeClose(ByRef Cancel As Boolean) Handles actExcelBook.BeforeClose
        Try
            upload(actExcelBook.FullName)
            actExcelBook = Nothing

        Catch ex As Exception
            showError(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Setting Cancel keeps the mail open. BeginInvoke runs doOutlookMailClose after this event has
    ''' returned, so the save dialog is not shown inside Outlook's close event.
    ''' </summary>
    Private Sub actOutlookMail_Close(ByRef Cancel As Boolean) Handles actOutlookMail.Close
        Try
            Cancel = True
            actApplikationUI.actWindow.Dispatcher.BeginInvoke(New Action(AddressOf doOutlookMailClose))

        Catch ex As Exception
            showError(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Asks where to save the mail, starting in the server folder of the local copy. If the user
    ''' cancels at any point, the Finally block closes the mail with olDiscard, so the changes are
    ''' not saved.
    ''' </summary>
    Private Sub doOutlookMailClose()
        Try
            Dim verzLokal As String = cutName(actApplikationUI.actApplikation.localToServerPfad(actVorlageLokal))
            Dim datei As String = getName(actVorlageLokal)
            Dim verzServer As String = verzLokal
            Dim ergDatei As String
            Dim filter As String = "Outlook-Vorlage (*.msg,*.oft)|*.msg;*.oft"

            actApplikationUI.actWindow.Activate()

            Do
                ' msg is passed as the default extension, so a name typed without an extension is
                ' saved as .msg.
                ergDatei = DateiAuswahlEx(actApplikationUI, True, "Outlook-Vorlage speichern", verzServer, datei, filter, 0, True, Nothing, "msg")
                If ergDatei = "" Then Exit Sub

                If actApplikationUI.actApplikation.existDateiServer(ergDatei) Then
                    Dim info As ClassFileInfo = actApplikationUI.actApplikation.getFileInfoServer(ergDatei)
                    If info Is Nothing Then Exit Sub

                    If info.actSchreibschutz Then
                        ' OK shows the dialog again for another file; Cancel leaves the loop and
                        ' lets the Finally block discard the mail.
                        If aBMsgBoxX("Die Datei ist schreibgeschützt. Wählen Sie bitte eine andere Datei aus.", MessageBoxButton.OKCancel, MessageBoxResult.Cancel) <> MessageBoxResult.Cancel Then
                            Continue Do
                        Else
                            Exit Sub
                        End If
                    End If
                End If

                ' Reached for a new file or for an existing file that is not write-protected.
                Exit Do
            Loop

            ' SaveAs needs the local path; upload then sends the file from that location.
            ergDatei = actApplikationUI.actApplikation.serverToLocalPfad(ergDatei)

            actOutlookMail.SaveAs(ergDatei)
            ' The field is cleared so that the Finally block does not close the mail a second
            ' time.
            CType(actOutlookMail, Outlook._MailItem).Close(Outlook.OlInspectorClose.olDiscard)
            actOutlookMail = Nothing

            upload(ergDatei)

        Catch ex As Exception
            showError(ex)
        Finally
            ' Covers early exits and exceptions, so a cancelled close never leaves the mail open.
            If actOutlookMail IsNot Nothing Then
                CType(actOutlookMail, Outlook._MailItem).Close(Outlook.OlInspectorClose.olDiscard)
                actOutlookMail = Nothing
            End If
        End Try

    End Sub


    ''' <summary>
    ''' If the data folder is not remote, nothing is queued and the timer stays idle.
    ''' </summary>
    Private Sub upload(uploadDatei As String)
        Try
            If Not actApplikationUI.actApplikation.actDatenordnerPfad.isRemote Then Exit Sub

            actUploadDatei = uploadDatei
            actUploadTimer.Start()

        Catch ex As Exception
            showError(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Runs on a timer thread. While the file is still in use, for example because the application
    ''' is still releasing it, the handler returns and tries again two seconds later. Once the file
    ''' is free, the timer is stopped and the upload runs on the UI thread through
    ''' Dispatcher.Invoke.
    ''' </summary>
    Private Sub actUploadTimer_TimerElapsed() Handles actUploadTimer.Elapsed
        Try
            If dateiInBenutzung(actUploadDatei) Then Exit Sub

            actUploadTimer.Stop()

            actApplikationUI.actWindow.Dispatcher.Invoke(New Action(AddressOf handleElapsed))

        Catch ex As Exception
            showError(ex)
        End Try

    End Sub

    Private Sub handleElapsed()
        Try
            actApplikationUI.actApplikation.uploadFileSync(actUploadDatei)

        Catch ex As Exception
            showError(ex)
        End Try

    End Sub

#End Region

End Class
