' Shows a mail-merge form in which the user picks a Word, Excel or Outlook template, chooses
' options, and then prints, sends or archives one filled copy of it for every row of a query
' table. A chosen template is first downloaded and copied to a temporary edit file, and every
' later step works on that copy. serienbriefErstellen loops over the records and copies the
' template per record, then fills its placeholders through the shared actPlatzhalterErsetzen
' before printing, mailing or filing the result. For mail templates, getMailAnhängeAusArchiv and
' getAnhangDokuRecord attach archived documents. enableMenu keeps the buttons and options
' consistent with the loaded template and the checked options, and it is rerun after every change.
' Option Compare Text makes all string comparisons here case-insensitive, so an extension such as
' "MSG" matches "msg".
Option Compare Text

Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Shapes

Imports elteTra
Imports dalteVio
Imports elteTra.ModulDatentypenSystem
Imports dalteVio.ModulObjektRecordset
Imports elteTra.ClassObjektEigenschaft
Imports elteTra.ModulDatentypen
Imports dalteVio.ClassObjektRecordset

Public Class FormularSerienbriefErstellung

    '******************************************************************************************************************
    ' Formular zur Serienbrieferstellung
    '******************************************************************************************************************

    Private WithEvents actPlatzhalterErsetzen As dalteVio.ClassPlatzhalterErsetzen
    ''' <summary>
    ''' Gives access to the application object, which is used for downloads, options, object
    ''' definitions and document management.
    ''' </summary>
    Private actApplikationUI As ClassApplikationUI
    ''' <summary>
    ''' The result table holding the records to merge. It is created only in ContentRendered, so it
    ''' is Nothing before that; its newSelectedRow event reruns enableMenu.
    ''' </summary>
    Private WithEvents actTabelle As ClassTabelleDb
    Private actAbfrage As dalteVio.ClassAbfrage
    Private actArchivMasterRecord As dalteVio.ClassObjektRecord
    ''' <summary>
    ''' Local, writable copy of the chosen template. An empty string means that no template is
    ''' loaded, and enableMenu disables almost everything in that case.
    ''' </summary>
    Private actTempEditDatei As String = ""
    ''' <summary>
    ''' Attachment template paths returned by the attachment selection dialog. For mail templates,
    ''' each one is downloaded and filled for every record.
    ''' </summary>
    Private actAnhangVorlagen As Collection
    ''' <summary>
    ''' Conditions returned by the archive filter dialog. getMailAnhängeAusArchiv uses them to pick
    ''' archived documents to attach.
    ''' </summary>
    Private actArchivDokumenteBedingungen As Collection
    ''' <summary>
    ''' Mail opened to edit the template. Its Close handler saves the edits back into
    ''' actTempEditDatei.
    ''' </summary>
    Private WithEvents actOutlookMail As Outlook.MailItem
    ''' <summary>
    ''' Filled mail shown by a preview run. Its handlers block sending and discard it on close.
    ''' </summary>
    Private WithEvents actOutlookMailVorschau As Outlook.MailItem
    Private actProc As Process
    ''' <summary>
    ''' Records of the last run: either the single preview record or the table's rows, up to the
    ''' export limit.
    ''' </summary>
    Public actRecords As dalteVio.ClassObjektRecordset

    Public Sub New(ByVal applikationUI As ClassApplikationUI, _
                   ByVal abfrage As dalteVio.ClassAbfrage, _
                   Optional ByVal vorlageServer As String = "", _
                   Optional ByVal platzhalterErsetzen As dalteVio.ClassPlatzhalterErsetzen = Nothing)

        Try
            ' Dieser Aufruf ist für den Designer erforderlich.
            InitializeComponent()

            ' The same key is used with True here and with False in the Closed handler, so the two
            ' calls pair up to restore and then store this window's size.
            dalteVio.ModulWindow.checkWindowSize(Me, "EinstellungenSerienbrief", True, True, 0)

            Me.actApplikationUI = applikationUI

            ' bei optionalem Parameter Platzhalter Klasse setzen
            Me.actPlatzhalterErsetzen = platzhalterErsetzen
            ' Builds a new ClassAbfrage from the passed query instead of keeping the caller's
            ' reference. The table created in ContentRendered is built on this instance.
            Me.actAbfrage = New dalteVio.ClassAbfrage(abfrage)

            ' The AttachmentsAsPDF option is read here and written back in the Closed handler.
            optionAnhängeAlsPDF.IsChecked = CBool(ModulSystem.actOptionsAllgemein.getOption("System", "AttachmentsAsPDF", dbFeldTyp.typJaNein, True))
            Dim pdfKennwort As String = ModulPDF.getPDFKennwort(actApplikationUI.actApplikation)
            ' A stored value of "-1" is shown as an empty password. Any other value goes through
            ' konvertString, and the Closed handler applies konvertString again to the box text
            ' before storing it.
            If pdfKennwort = "-1" Then
                pdfKennwort = ""
            Else
                pdfKennwort = konvertString(pdfKennwort)
            End If
            txtPDFKennwort.Password = pdfKennwort

            ' A preselected server template is loaded immediately, just as if it had been picked
            ' with btnVorlage.
            If vorlageServer <> "" Then
                Me.txtVorlage.Text = vorlageServer
                neueVorlageGewählt()
            End If

            enableMenu()

            ' 60000 ms keeps these tooltips visible for 60 seconds.
            ToolTipService.SetShowDuration(optionVorlagenAnhängen, 60000)
            ToolTipService.SetShowDuration(optionArchivDokumentAnhängen, 60000)

        Catch ex As Exception
            showError(ex, 0, "")
        End Try

    End Sub

    ''' <summary>
    ''' Stores the window size, the PDF password and the PDF option when the form closes, even if no
    ''' merge was run.
    ''' </summary>
    Private Sub FormularEinstellungenSerienbrief_Closed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Closed

        Try
            dalteVio.ModulWindow.checkWindowSize(Me, "EinstellungenSerienbrief", False, True, 0)

            Me.actApplikationUI.actApplikation.setGlobalDbOption("System", "PDFPassword", dbFeldTyp.typText, konvertString(Me.txtPDFKennwort.Password))

            ModulSystem.actOptionsAllgemein.setOption("System", "AttachmentsAsPDF", dbFeldTyp.typJaNein, Me.optionAnhängeAlsPDF.IsChecked)

        Catch ex As Exception
            showError(ex, 0, "")
        End Try

    End Sub

    Private Sub FormularEinstellungenSerienbrief_ContentRendered(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.ContentRendered
        Try
            ' The table is built only after the window has rendered and is placed in row 1 of
            ' actGrid. Until then actTabelle is Nothing, which enableMenu checks before enabling
            ' the preview button.
            Me.actTabelle = newTabelle(Me.actApplikationUI, Me.actAbfrage, False, True, False, False, True, True, True, False)
            Me.actTabelle.Margin = New Thickness(12, 0, 12, 0)
            Grid.SetRow(Me.actTabelle, 1)
            Me.actGrid.Children.Add(Me.actTabelle)
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    Private Sub btnVorlage_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnVorlage.Click

        Try
            Dim path As String
            ' The file dialog starts in the folder of the current template when that folder exists
            ' on the server. Otherwise it starts in the application's template path.
            If Me.txtVorlage.Text = "" Or Not Me.actApplikationUI.actApplikation.existOrdnerServer(cutName(Me.txtVorlage.Text, "\")) Then
                path = Me.actApplikationUI.actApplikation.getVorlagenPfad(True)
            Else
                path = cutName(Me.txtVorlage.Text, "\")
            End If

            Dim filter As String = "Unterstützte Vorlagen|*.doc;*.docm;*.docx;*.rtf;*.xls;*.xlsm;*.xlsx;*.msg;*.oft|" & _
                                   "Word-Dokumente (*.doc;*.docm;*.docx;*.rtf)|*.doc;*.docm;*.docx;*.rtf|" & _
                                   "Excel-Dokumente (*.xls;*.xlsm;*.xlsx)|*.xls;*.xlsm;*.xlsx|" & _
                                   "Outlook-Mail (*.msg;*.oft)|*.msg;*.oft"
            ' Filter index 1 preselects the first filter entry, which lists all supported template
            ' types.
            Dim dateiName As String = DateiAuswahlEx(Me.actApplikationUI, _
                                                     False, _
                                                     "Serienbrief-Vorlage auswählen", _
                                                     path, _
                                                     "", _
                                                     filter, _
                                                     1, _
                                                     True, _
                                                     Me, _
                                                     "")
            ' An empty result means that the dialog was cancelled, and the current template stays
            ' unchanged.
            If dateiName = "" Then Exit Sub

            Me.txtVorlage.Text = dateiName
            neueVorlageGewählt()

            enableMenu()

        Catch ex As Exception
            showError(ex, 0, "")
        End Try

    End Sub

    ''' <summary>
    ''' Downloads the template and copies it to the temporary edit file, so previews, edits and
    ''' merges never touch the source file. Any failed step leaves without changing the options.
    ''' </summary>
    Private Sub neueVorlageGewählt()

        Try
            If Me.txtVorlage.Text = "" Then Exit Sub

            Dim vorlagenDatei As String = Me.actApplikationUI.actApplikation.downloadFileSync(Me.txtVorlage.Text, Nothing, True)
            If vorlagenDatei = "" Then Exit Sub
            Me.actTempEditDatei = Me.actApplikationUI.actApplikation.getTempEditDatei(vorlagenDatei)

            If Not copyFile(vorlagenDatei, Me.actTempEditDatei, True) Then Exit Sub
            ' The write protection is removed so that edits made during the preview can be saved
            ' into the copy.
            setSchreibschutz(Me.actTempEditDatei, False)

            Dim extension As String = getExtension(Me.actTempEditDatei)
            ' The two template kinds exclude each other's option. Mail templates cannot use "only
            ' file the record", and document templates cannot attach archived documents, so the
            ' option that does not apply is unchecked.
            If extension = "msg" Or extension = "oft" Then
                Me.optionNurDatensatzAblegen.IsChecked = False
            Else
                Me.optionArchivDokumentAnhängen.IsChecked = False
            End If

        Catch ex As Exception
            showError(ex, 0, "")
        End Try

    End Sub

    ''' <summary>
    ''' Mail templates open in Outlook through actOutlookMail, so its Close handler can save the
    ''' edits. Any other template opens with the program the system associates with its extension.
    ''' </summary>
    Private Sub btnVorlageVorschau_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnVorlageVorschau.Click

        Try
            Dim extension As String = getExtension(Me.actTempEditDatei)
            If extension = "msg" Or extension = "oft" Then
                Me.actOutlookMail = openOutlookMail(Nothing, Me.actTempEditDatei, True, False)
                If Me.actOutlookMail Is Nothing Then Exit Sub
            Else
                Me.actProc = Process.Start(Me.actTempEditDatei)
            End If

        Catch ex As Exception
            showError(ex, 0, "")
        End Try

    End Sub

    Private Sub btnArchivDokumentBearbeiten_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnArchivDokumentBearbeiten.Click
        Try
            ' Nothing happens when the application has no documents object definition.
            If Me.actApplikationUI.actApplikation.getObjektDefinition(ModulObjTypConst.IDObjektDokumente, True) Is Nothing Then Exit Sub

            ' Ensures that the master record exists before the archive document form edits it.
            ' Because the record is kept, these edits carry over into the merge run.
            initArchivMasterRecord()

            openForm(New FormularArchivDokument(Me.actApplikationUI, Me.actArchivMasterRecord, False, True, False), Me, True)
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    ''' <summary>
    ''' Returns True without doing anything when archiving is unchecked. Otherwise it creates the
    ''' archive master record only once and fills it from the template; later calls keep the
    ''' existing record and any user edits. For example, the template "Einladung.docx" gives Typ
    ''' "Brief" (only if Typ is still empty), Info "Serienbrief: Einladung" and the standard draft
    ''' status. A template "Einladung.msg" gives "E-Mail", "Serienmail: Einladung" and Entwurf
    ''' False. On any failure the function returns False.
    ''' </summary>
    Private Function initArchivMasterRecord() As Boolean
        initArchivMasterRecord = False

        Try
            If Not Me.optionImArchivAblegen.IsChecked Then
                initArchivMasterRecord = True
                Exit Function
            End If

            If Me.actArchivMasterRecord Is Nothing Then
                Dim defDokumente As elteTra.ClassObjektDefinition = Me.actApplikationUI.actApplikation.getObjektDefinition(ModulObjTypConst.IDObjektDokumente, True)
                If defDokumente Is Nothing Then Exit Function
                Me.actArchivMasterRecord = newObjektRecord(Me.actApplikationUI.actApplikation, defDokumente, "", deleteAuswahl.nurAktive, "*", True, True)
                initNeueZeile(Me.actArchivMasterRecord, "", "", Nothing)
                Dim fileName As String = getName(Me.actTempEditDatei, "\")
                Dim typ As String
                Dim info As String
                Dim entwurf As Boolean = False
                Dim extension As String = getExtension(fileName)
                If extension = "msg" Or extension = "oft" Then
                    typ = "E-Mail"
                    entwurf = False
                    info = "Serienmail: "
                Else
                    typ = "Brief"
                    entwurf = Me.actApplikationUI.actApplikation.getStandardEntwurfStatus()
                    info = "Serienbrief: "
                End If
                ' Typ is set only when it is still empty, so a value already present after
                ' initNeueZeile is kept.
                If nzStr(Me.actArchivMasterRecord.getValue("Typ")) = "" Then
                    Me.actArchivMasterRecord.setValue("Typ", typ, True)
                End If
                Me.actArchivMasterRecord.setValue("Info", info & cutExtension(fileName), True)
                Me.actArchivMasterRecord.setValue("Entwurf", entwurf, True)
                Me.actArchivMasterRecord.setValue("Datum", Now, True)
                Me.actArchivMasterRecord.setValue("OrgFileName", fileName, True)
                Me.actArchivMasterRecord.setValue("IDMitarbeiter", Me.actApplikationUI.actApplikation.actIDMitarbeiter(), True)
            End If

            initArchivMasterRecord = True

        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Function

    Private Sub btnArchivDokumentFilterKriterien_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnArchivDokumentFilterKriterien.Click
        Try
            ' The current conditions are passed in so the dialog can show them. A result of
            ' Nothing, such as after a cancel, keeps the previous conditions.
            Dim form As New FormularArchivDokumentFilterKriterien(Me.actApplikationUI, Me.actArchivDokumenteBedingungen)
            openForm(form, Me, True)
            If form.actBedingungen Is Nothing Then Exit Sub

            Me.actArchivDokumenteBedingungen = form.actBedingungen
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    Private Sub btnAnhangVorlagenAuswahl_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnAnhangVorlagenAuswahl.Click
        Try
            ' The previous selection is passed in, and it is replaced only when the dialog returns
            ' a collection.
            Dim form As New FormularAnhangVorlagenAuswahl(Me.actApplikationUI, Me.actAnhangVorlagen)
            openForm(form, Me, True)
            If Not form.actAnhänge Is Nothing Then
                Me.actAnhangVorlagen = form.actAnhänge
            End If
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    Private Sub btnAbbruch_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnAbbruch.Click
        Try
            Me.Close()
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    Private Sub btnDruckenSenden_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnDruckenSenden.Click
        Try
            serienbriefErstellen()
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub
    Private Sub btnVorschau_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnVorschau.Click
        Try
            ' The preview runs the full merge for the selected row only. Without a selected row
            ' nothing happens.
            Dim vorschaurecord As dalteVio.ClassObjektRecord = Me.actTabelle.getActZeile()
            If vorschaurecord Is Nothing Then Exit Sub
            serienbriefErstellen(vorschaurecord)
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    Private Sub actOutlookMail_Close(ByRef Cancel As Boolean) Handles actOutlookMail.Close

        Try
            ' Cancel stops Outlook's own close handling. The mail is saved into the temporary
            ' template copy and then closed with discard, so later previews and merges use the
            ' edited template.
            Cancel = True
            Me.actOutlookMail.SaveAs(Me.actTempEditDatei)
            CType(Me.actOutlookMail, Outlook._MailItem).Close(Outlook.OlInspectorClose.olDiscard)
            Me.actOutlookMail = Nothing

        Catch ex As Exception
            showError(ex, 0, "")
        End Try

    End Sub
    Private Sub actOutlookMailVorschau_Send(ByRef Cancel As Boolean) Handles actOutlookMailVorschau.Send

        Try
            ' The preview mail must not be sent on its own, so sending is cancelled and the user
            ' is told why.
            Cancel = True
            aBMsgBox("Die Vorschau kann nicht einzeln versendet werden!", "", "", "", False, MessageBoxImage.None, False)
        Catch ex As Exception
            showError(ex, 0, "")
        End Try

    End Sub
    Private Sub actOutlookMailVorschau_Close(ByRef Cancel As Boolean) Handles actOutlookMailVorschau.Close

        Try
            ' The filled preview is closed with discard and is not saved back, so the template
            ' copy stays unchanged.
            Cancel = True
            CType(Me.actOutlookMailVorschau, Outlook._MailItem).Close(Outlook.OlInspectorClose.olDiscard)
            Me.actOutlookMailVorschau = Nothing

        Catch ex As Exception
            showError(ex, 0, "")
        End Try

    End Sub

    Private Sub actTabelle_newSelectedRow() Handles actTabelle.newSelectedRow
        Try
            enableMenu()
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub
    Private Sub enableMenu()

        Try
            ' Checking IsInitialized skips the update while the XAML controls are not yet set up.
            If Not Me.IsInitialized Then Exit Sub

            Dim extension As String = getExtension(Me.actTempEditDatei)

            Dim vorlageGeladen = (Me.actTempEditDatei <> "")

            Me.btnVorlageVorschau.IsEnabled = vorlageGeladen
            Me.optionImArchivAblegen.IsEnabled = vorlageGeladen
            ' The archive edit button needs both a loaded template and the archive option checked.
            Me.btnArchivDokumentBearbeiten.IsEnabled = vorlageGeladen And CBool(Me.optionImArchivAblegen.IsChecked)
            Me.optionRelationsDatensatzAuswahl.IsEnabled = vorlageGeladen
            ' For example, with a .docx template and archiving checked this option is enabled.
            ' With an .oft template it stays disabled whatever the archive setting is.
            Me.optionNurDatensatzAblegen.IsEnabled = vorlageGeladen And _
                                                     Me.optionImArchivAblegen.IsEnabled And _
                                                     CBool(Me.optionImArchivAblegen.IsChecked) And _
                                                     Not extension = "msg" And _
                                                     Not extension = "oft"

            ' The mail options group is enabled only for .msg and .oft templates.
            Me.groupMailOptionen.IsEnabled = vorlageGeladen And (extension = "msg" Or extension = "oft")
            Me.optionArchivDokumentAnhängen.IsEnabled = vorlageGeladen
            Me.btnArchivDokumentFilterKriterien.IsEnabled = vorlageGeladen And _
                                                            Me.optionArchivDokumentAnhängen.IsEnabled And _
                                                            CBool(Me.optionArchivDokumentAnhängen.IsChecked)
            Me.optionVorlagenAnhängen.IsEnabled = vorlageGeladen

            Me.btnAnhangVorlagenAuswahl.IsEnabled = vorlageGeladen And _
                                                    CBool(Me.optionVorlagenAnhängen.IsChecked)
            ' The PDF option applies only to attachments, so it needs at least one attachment kind
            ' to be checked. The password box additionally needs the PDF option itself to be
            ' checked.
            Me.optionAnhängeAlsPDF.IsEnabled = vorlageGeladen And _
                                               (CBool(Me.optionArchivDokumentAnhängen.IsChecked) Or _
                                               CBool(Me.optionVorlagenAnhängen.IsChecked))
            Me.txtPDFKennwort.IsEnabled = Me.optionAnhängeAlsPDF.IsEnabled And CBool(Me.optionAnhängeAlsPDF.IsChecked)
            ' Preview needs a built table with a current row, because btnVorschau_Click merges
            ' exactly that row.
            Me.btnVorschau.IsEnabled = vorlageGeladen AndAlso Not Me.actTabelle Is Nothing AndAlso Not Me.actTabelle.actTabellenZeile Is Nothing
            Me.btnDruckenSenden.IsEnabled = vorlageGeladen

            ' The caption and icon of the main button follow the action the run will take.
            ' "Ablegen" when records are only filed, "Senden" for mail templates, and "Drucken"
            ' for everything else.
            If CBool(Me.optionNurDatensatzAblegen.IsChecked) Then
                Me.btnDruckenSenden.text = "Ablegen"
                Me.btnDruckenSenden.imageSource = "document_gear.ico"
            Else
                Select Case extension
                    Case "msg", "oft"
                        Me.btnDruckenSenden.text = "Senden"
                        Me.btnDruckenSenden.imageSource = "186"
                    Case Else
                        Me.btnDruckenSenden.text = "Drucken"
                        Me.btnDruckenSenden.imageSource = "printer.ico"
                End Select
            End If

        Catch ex As Exception
            showError(ex, 0, "")
        End Try

    End Sub

    ''' <summary>
    ''' One handler serves both the checked and unchecked events of all five options, so every
    ''' toggle recomputes the enabled states.
    ''' </summary>
    Private Sub handleOptionenUnChecked(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles _
        optionAnhängeAlsPDF.Checked, optionAnhängeAlsPDF.Unchecked, _
        optionNurDatensatzAblegen.Checked, optionNurDatensatzAblegen.Unchecked, _
        optionVorlagenAnhängen.Checked, optionVorlagenAnhängen.Unchecked, _
        optionArchivDokumentAnhängen.Checked, optionArchivDokumentAnhängen.Unchecked, _
        optionImArchivAblegen.Checked, optionImArchivAblegen.Unchecked

        Try
            ' Checking IsLoaded skips the updates raised while the constructor sets option values.
            ' The constructor calls enableMenu itself at its end.
            If Not Me.IsLoaded Then Exit Sub
            enableMenu()
        Catch ex As Exception
            showError(ex, 0, "")
        End Try

    End Sub

    ''' <summary>
    ''' Merges the template for every record, or only for vorschauRecord when one is given. For each
    ''' record it copies the template, fills in the placeholders, and then prints it, sends it as a
    ''' mail, or only saves it. It also files the result in the archive when archiving is checked. A
    ''' preview leaves the filled copy open in its application instead. The Finally block releases
    ''' the Office objects on every exit, including each early Exit Function.
    ''' </summary>
    Private Function serienbriefErstellen(Optional ByVal vorschauRecord As dalteVio.ClassObjektRecord = Nothing) As Boolean
        serienbriefErstellen = False

        Dim vorlagenDatei As String
        Dim nr As Integer

        Dim wordDatei As Word.Document = Nothing
        Dim wordMaster As Word.Document = Nothing
        Dim excelDatei As Excel.Workbook = Nothing
        Dim wordDokumentTyp As ModulWord.typWordDokument
        Dim printMaster As Boolean = False
        Dim dialogPrint As Word.Dialog = Nothing
        Dim dialogPrintExcel As Excel.Dialog = Nothing

        Dim excelApp As Excel.Application = Nothing
        Dim wordApp As Word.Application = Nothing

        Dim outlookApp As Outlook.Application = Nothing
        Dim mail As Outlook.MailItem = Nothing

        Dim druckDokumente As Integer = 0
        Dim errorCount As Integer = 0

        Dim dokumentenVerwaltung As dalteVio.ClassDokumentenVerwaltung
        Dim fortschritt As elteTra.ClassFortschritt = Nothing

        Try
            ' The archive master record must exist before the loop, because both insertDokument
            ' and ClassOutlookMailVersenden receive it.
            initArchivMasterRecord()
            Dim actApp As dalteVio.ClassApplikation = actApplikationUI.actApplikation
            dokumentenVerwaltung = actApp.actDokumentenVerwaltung

            ' Assigning the WithEvents field connects selectRelationsDatensatz to the handler
            ' below, also for a replacer created here.
            If actPlatzhalterErsetzen Is Nothing Then
                actPlatzhalterErsetzen = New dalteVio.ClassPlatzhalterErsetzen(actApp, Nothing)
            End If

            ' When the relation record choice is unchecked, the relation row number is fixed at 1.
            If Not Me.optionRelationsDatensatzAuswahl.IsChecked Then actPlatzhalterErsetzen.actRelationsPlatzhalterZeilenNr = 1

            Dim vorlageExtension As String = getExtension(Me.actTempEditDatei)
            ' One Office application is started per run, before the loop, and every record reuses
            ' it. For mail templates, the run ends at once when Outlook cannot be reached.
            Select Case vorlageExtension
                Case "doc", "docm", "docx", "rtf"
                    wordApp = New Word.Application
                    wordApp.Visible = True
                    wordApp.Activate()
                    wordDokumentTyp = ModulWord.typWordDokument.wordStandard
                Case "xls", "xlsx", "xlsm"
                    excelApp = New Excel.Application
                    excelApp.Visible = True
                Case "msg", "oft"
                    outlookApp = getOutlook()
                    If outlookApp Is Nothing Then Exit Function
            End Select

            ' All per-record copies are written below the application's temporary folder, in a
            ' "Serienbrief" subfolder.
            Dim seriendruckOrdner As String = actApp.getTempApplOrdner() & "\Serienbrief"
            If Not existOrdner(seriendruckOrdner) Then createOrdner(seriendruckOrdner, True)

            Dim formularText As String

            ' die Tabelle vor eventuellen Neuabfüllungen schützen
            If Not vorschauRecord Is Nothing Then
                ' A preview uses a new recordset built from the table's query definition and
                ' holding only the preview record.
                Me.actRecords = New dalteVio.ClassObjektRecordset(Me.actApplikationUI.actApplikation, ModulApplikationExt.getAbfrageDef(Me.actApplikationUI.actApplikation, Me.actTabelle.actAbfrage), Nothing)
                Me.actRecords.Add(vorschauRecord)
            Else
                ' A full run takes the table's rows, limited by the current user's export limit.
                Me.actRecords = Me.actTabelle.getObjektInstanz(Me.actApplikationUI.actApplikation.actBenutzer().actExportLimit, False)
            End If

            fortschritt = New dalteVio.ClassFortschrittEx(actStatusZeile, _
                                                                     actProgBar, _
                                                                     Me, _
                                                                     Me.actRecords.Count())

            Dim actRecord As dalteVio.ClassObjektRecord
            For Each actRecord In Me.actRecords
                formularText = actRecord.getKurzinfo()

                ' startDoku and endDoku bracket each record's replacements in
                ' actPlatzhalterErsetzen.
                actPlatzhalterErsetzen.startDoku()

                If Not fortschritt Is Nothing Then
                    nr += 1
                    ' The progress text reads like "3. " followed by the record's short info. A
                    ' False result from update ends the run.
                    If Not fortschritt.update(nr, CStr(nr) & ". " & formularText, 0) Then Exit Function
                End If

                Dim mailDir As String
                ' Mail copies all have the template's file name, so each record gets a subfolder
                ' named after its instance ID, for example Serienbrief\42\Angebot.msg. Document
                ' copies all go to the same path and are overwritten on each pass.
                If vorlageExtension = "msg" Or vorlageExtension = "oft" Then
                    mailDir = seriendruckOrdner & "\" & actRecord.actIDInstanz
                    If Not existOrdner(mailDir) Then createOrdner(mailDir, True)
                Else
                    mailDir = seriendruckOrdner
                End If

                vorlagenDatei = mailDir & "\" & getName(Me.actTempEditDatei, "\")
                FileCopy(Me.actTempEditDatei, vorlagenDatei)

                Select Case vorlageExtension
                    Case "doc", "docm", "docx", "rtf"
                        wordDatei = wordApp.Documents.Open(vorlagenDatei)
                        If wordDatei Is Nothing Then Exit Function

                        ' The first document decides the template type. For an old report
                        ' template, the original copy is also opened once, hidden, as wordMaster
                        ' and kept for all later records.
                        If wordMaster Is Nothing Then
                            If ModulBericht_ALT.istAlteBerichtsVorlage(wordDatei) = True Then
                                wordDokumentTyp = ModulWord.typWordDokument.wordBerichtAlt

                                wordMaster = wordApp.Documents.Open(Me.actTempEditDatei, _
                                                                    Visible:=False)
                                If wordMaster Is Nothing Then Exit Function
                            End If

                        End If

                        ' For an old report template, the record copy's contents are deleted, its
                        ' window is shown, and wordMaster is passed to the replacement.
                        If wordDokumentTyp = ModulWord.typWordDokument.wordBerichtAlt Then
                            wordDatei.Select()
                            wordApp.Selection.Delete()
                            wordDatei.Windows(1).Visible = True
                        End If

                        If Not ModulWord.wordPlatzhalterErsetzen(actPlatzhalterErsetzen, actRecord, Nothing, wordDatei, wordMaster, wordDokumentTyp, "", "") Then
                            Exit Function
                        End If

                        wordDatei.Save()

                        ' A preview leaves the filled document open and active. Clearing wordApp
                        ' stops the Finally block from quitting Word.
                        If Not vorschauRecord Is Nothing Then
                            wordDatei.Activate()
                            wordDatei = Nothing
                            wordApp = Nothing
                        Else
                            If Not Me.optionNurDatensatzAblegen.IsChecked Then
                                ' For the first document only Word's print dialog is shown, and no
                                ' PrintOut call is made for it. Any dialog result other than -1
                                ' ends the run. Every later document is printed with PrintOut
                                ' without a dialog.
                                If printMaster Then
                                    wordDatei.PrintOut(Background:=False, Collate:=True)
                                Else
                                    dialogPrint = wordApp.Dialogs(Word.WdWordDialog.wdDialogFilePrint)
                                    If dialogPrint.Show() <> -1 Then Exit Function
                                    dialogPrint = Nothing
                                    printMaster = True
                                End If
                                druckDokumente += 1
                            End If
                            ' The document was already saved, so it is closed without saving
                            ' again.
                            CType(wordDatei, Word._Document).Close(False)
                            wordDatei = Nothing
                        End If

                    Case "xls", "xlsx", "xlsm"
                        excelDatei = excelApp.Workbooks.Open(vorlagenDatei)
                        If excelDatei Is Nothing Then Exit Function
                        If Not ModulExcel.excelPlatzhalterErsetzen(excelDatei, actPlatzhalterErsetzen, actRecord, Nothing) Then
                            Exit Function
                        End If
                        excelDatei.Save()

                        If Not vorschauRecord Is Nothing Then
                            excelDatei.Activate()
                            ' Clearing excelApp keeps the preview workbook open, because the
                            ' Finally block then neither quits nor releases Excel.
                            excelApp = Nothing
                        Else
                            If Not Me.optionNurDatensatzAblegen.IsChecked Then
                                ' For Excel the first workbook opens the printer setup dialog
                                ' instead, and a cancel (False) ends the run. Every workbook is
                                ' then printed with PrintOut.
                                If Not printMaster Then
                                    dialogPrintExcel = excelApp.Dialogs(Excel.XlBuiltInDialog.xlDialogPrinterSetup)
                                    If dialogPrintExcel.Show() = False Then Exit Function
                                    dialogPrintExcel = Nothing
                                    printMaster = True
                                End If
                                excelDatei.PrintOut(Collate:=True)
                                druckDokumente += 1
                            End If
                            excelDatei.Close(False)
                        End If
                        excelDatei = Nothing
                    Case "msg", "oft"
                        mail = openOutlookMail(outlookApp, vorlagenDatei, True, False)
                        If mail Is Nothing Then Exit Function
                        If Not outlookMailPlatzhalterErsetzen(actPlatzhalterErsetzen, actRecord, Nothing, mail, True) Then Exit Function
                        ' getMailAnhängeAusArchiv returns Nothing on failure, and in that case no
                        ' archive attachments are added.
                        If Me.optionArchivDokumentAnhängen.IsChecked Then
                            Dim anhaenge As Collection = getMailAnhängeAusArchiv(actRecord)
                            If Not anhaenge Is Nothing Then
                                Dim anhang As String
                                For Each anhang In anhaenge
                                    mail.Attachments.Add(anhang)
                                Next
                            End If
                        End If
                        ' Each attachment template is downloaded and filled for this record, and
                        ' converted to PDF when that option is checked. A failed download ends the
                        ' whole run. A filled file is attached only when the result is non-empty
                        ' and the file exists.
                        If Not Me.actAnhangVorlagen Is Nothing Then
                            Dim toPDF As Boolean = Me.optionAnhängeAlsPDF.IsChecked
                            Dim platzhalterDokument As New ClassPlatzhalterDokument(toPDF)
                            Dim vorlage As String
                            Dim vorlageDatei As String
                            Dim anhangDatei As String
                            For Each vorlage In Me.actAnhangVorlagen
                                vorlageDatei = actApplikationUI.actApplikation.downloadFileSync(vorlage, Nothing, True)
                                If vorlageDatei = "" Then Exit Function
                                anhangDatei = platzhalterDokument.platzhalterErsetzen(actPlatzhalterErsetzen, actRecord, Nothing, vorlageDatei, ModulArchiv.dokumentTyp.unbekannt)
                                If anhangDatei <> "" And existDatei(anhangDatei) Then
                                    mail.Attachments.Add(anhangDatei)
                                End If
                            Next
                            platzhalterDokument.free()
                        End If

                        ' The preview mail is saved and kept in actOutlookMailVorschau, so its
                        ' Send and Close handlers apply. Clearing mail and outlookApp keeps the
                        ' Finally block from releasing them.
                        If Not vorschauRecord Is Nothing Then
                            mail.SaveAs(vorlagenDatei)
                            Me.actOutlookMailVorschau = mail
                            mail = Nothing
                            outlookApp = Nothing
                        Else
                            ' The archive master record is passed only when archiving is checked.
                            ' A successful send counts as an output document; a failure is counted
                            ' and asks whether to continue, and the answer No ends the run.
                            Dim mailVersenden As ClassOutlookMailVersenden = New ClassOutlookMailVersenden(actApp, vorlagenDatei, actRecord, If(CBool(Me.optionImArchivAblegen.IsChecked), Me.actArchivMasterRecord, Nothing), mail, "Mailing")
                            If mailVersenden.mailVersenden() Then
                                druckDokumente += 1
                            Else
                                errorCount += 1
                                If aBMsgBoxX("E-Mail konnte nicht versendet werden. Fortfahren?", _
                                             MessageBoxButton.YesNo, _
                                             MessageBoxResult.Yes, _
                                             "", "", "", "", False, MessageBoxImage.None, False) = MessageBoxResult.No Then
                                    Exit Function
                                End If
                            End If
                            releaseComObject(mail)
                        End If
                End Select

                actPlatzhalterErsetzen.endDoku()

                ' Only full runs of document templates are filed here, while mail templates are
                ' left to ClassOutlookMailVersenden. A failed insert ends the run, and a
                ' successful one deletes the filed copy.
                If vorschauRecord Is Nothing _
                    AndAlso Not Me.actArchivMasterRecord Is Nothing _
                    AndAlso CBool(Me.optionImArchivAblegen.IsChecked) _
                    AndAlso vorlageExtension <> "msg" _
                    AndAlso vorlageExtension <> "oft" Then

                    If dokumentenVerwaltung.insertDokument(vorlagenDatei, _
                                                           actRecord, _
                                                           "Mailing", _
                                                           False, _
                                                           Nothing, _
                                                           "", _
                                                           Nothing, _
                                                           Me.actArchivMasterRecord, _
                                                           "", _
                                                           "", _
                                                           "", _
                                                           Nothing) Is Nothing Then Exit Function

                    deleteFile(vorlagenDatei, True, False)
                End If

            Next actRecord

            ' After a full run the form is activated and a summary is shown. For mail templates
            ' with failures, for example errorCount 1, the message reads "1 Dokument konnte nicht
            ' versendet werden!"; with 3 failures it reads "3 Dokumente konnten ...". Otherwise
            ' the number of output documents is reported.
            If vorschauRecord Is Nothing Then
                Activate()
                If (vorlageExtension = "msg" Or vorlageExtension = "oft") And _
                    errorCount > 0 Then
                    Dim dokumente As String
                    Dim konnten As String
                    If errorCount = 1 Then
                        dokumente = "Dokument"
                        konnten = "konnte"
                    Else
                        dokumente = "Dokumente"
                        konnten = "konnten"
                    End If
                    aBMsgBox("{Info1} {Info2} {Info3} nicht versendet werden!", _
                             nzStr(errorCount), _
                             dokumente, _
                             konnten, _
                             False, _
                             MessageBoxImage.None, _
                             False)
                Else
                    aBMsgBox("Seriendruck abgeschlossen. Es wurden {Info1} Dokumente ausgegeben/versendet.", _
                             CStr(druckDokumente), _
                             "", _
                             "", _
                             False, _
                             MessageBoxImage.None, _
                             False)
                End If
            End If

        Catch ex As Exception
            showError(ex, 0, "")
        Finally
            ' The progress display is stopped, and the COM objects are released only for the
            ' applications that are still referenced. Excel and Word are quit, Word without
            ' saving, while Outlook is only released and stays running.
            stopFortschritt(fortschritt)
            If Not excelApp Is Nothing Then
                releaseComObject(dialogPrintExcel)
                releaseComObject(excelDatei)
                excelApp.Quit()
                releaseComObject(excelApp)
            End If
            If Not wordApp Is Nothing Then
                releaseComObject(dialogPrint)
                releaseComObject(wordDatei)
                releaseComObject(wordMaster)
                wordApp.Quit(False)
                releaseComObject(wordApp)
            End If

            If Not outlookApp Is Nothing Then
                releaseComObject(mail)
                releaseComObject(outlookApp)
            End If

        End Try
    End Function

    ''' <summary>
    ''' Raised by the placeholder replacer when a relation record has to be chosen. The user's
    ''' choice goes back through the ByRef relationsZeile and erg.
    ''' </summary>
    Private Sub actPlatzhalterErsetzen_selectRelationsDatensatz(ByVal abfrage As dalteVio.ClassAbfrage, ByVal info As String, ByRef relationsZeile As dalteVio.ClassObjektRecord, ByRef erg As Boolean) Handles actPlatzhalterErsetzen.selectRelationsDatensatz
        Try
            erg = ModulRelation.selectRelationsDatensatz(actApplikationUI, abfrage, info, relationsZeile)
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub


    ''' <summary>
    ''' For every set archive filter condition, this builds an SQL predicate on the Dokumente table,
    ''' finds the newest matching document for the record or one of its ancestors, and copies the
    ''' file under a readable name. When the PDF option is checked, Word and Excel files are
    ''' converted to PDF first. Without any conditions it returns an empty collection. Any Exit
    ''' Function before the end, as well as an exception, returns Nothing, so no attachments are
    ''' added for that record.
    ''' </summary>
    Private Function getMailAnhängeAusArchiv(ByVal bezugRecord As dalteVio.ClassObjektRecord) As Collection
        getMailAnhängeAusArchiv = Nothing

        Dim wordApp As Word.Application = Nothing
        Dim excelApp As Excel.Application = Nothing

        Try
            Dim defDokumente As elteTra.ClassObjektDefinition = Me.actApplikationUI.actApplikation.getObjektDefinition(ModulObjTypConst.IDObjektDokumente, True)
            If defDokumente Is Nothing Then Exit Function
            Dim anhaenge As New Collection
            Dim dokuSel As String = ""
            Dim feldDef As elteTra.ClassObjektEigenschaft
            Dim bedingung As dalteVio.ClassBedingung

            Dim anhangDokuRecord As dalteVio.ClassObjektRecord
            Dim anhang As String
            Dim anhangName As String
            Dim anhangInfo As String

            Dim wordDatei As Word.Document
            Dim excelDatei As Excel.Workbook

            Dim extension As String

            Dim feld As String
            Dim quoteO As String = ""
            Dim quoteS As String = ""
            ' This separate replacer, created with Me, is used only to build the condition
            ' expressions.
            Dim platzhalterErsetzen As dalteVio.ClassPlatzhalterErsetzen = New dalteVio.ClassPlatzhalterErsetzen(Me.actApplikationUI.actApplikation, Me)

            If Me.actArchivDokumenteBedingungen Is Nothing Then Return anhaenge
            For Each bedingung In Me.actArchivDokumenteBedingungen
                feldDef = defDokumente.findEigenschaft(bedingung.actGebundenAn, True)
                getQuote(quoteO, quoteS)
                If bedingung.actArt <> ClassBedingung.selektionsArt.keineSelektion Then ' Bedingung gesetzt?
                    ' The field reference is built as quoted table name, a dot, and quoted column
                    ' name, using the quote characters from getQuote.
                    feld = quoteO & defDokumente.actTableName & quoteS & "." & quoteO & feldDef.actGebundenAn & quoteS
                    dokuSel = dalteVio.ModulSelektionEx.getBedingungAusdruck(platzhalterErsetzen, feldDef, bedingung.actArt, feld, bedingung.actVon, bedingung.actBis, True)
                    ' Each condition produces at most one attachment, the newest matching
                    ' document.
                    anhangDokuRecord = getAnhangDokuRecord(dokuSel, defDokumente, bezugRecord)
                    If Not anhangDokuRecord Is Nothing Then
                        anhang = Me.actApplikationUI.actApplikation.actDokumentenVerwaltung.getDokument(anhangDokuRecord).getDatei(Nothing)
                        If anhang <> "" Then
                            anhangInfo = nzStr(anhangDokuRecord.getValue("info"))
                            ' The attachment keeps its original path minus the extension, or it
                            ' uses the document's Info text, made file-name safe, in the same
                            ' folder. For example, C:\T\x.docx with Info "Vertrag" becomes
                            ' C:\T\Vertrag, plus ".pdf" when converted.
                            If anhangInfo = "" Then
                                anhangName = cutExtension(anhang)
                            Else
                                anhangName = Trim(cutName(anhang, "\") & "\" & checkFileName(anhangInfo))
                            End If
                            extension = getExtension(anhang)
                            If Me.optionAnhängeAlsPDF.IsChecked Then
                                Select Case extension
                                    Case "doc", "docx", "docm", "rtf", "txt"
                                        anhangName = anhangName & ".pdf"
                                        ' Word is started only for the first Word conversion and
                                        ' is then reused for the later ones.
                                        If wordApp Is Nothing Then wordApp = New Word.Application()
                                        wordDatei = openWordDokument(wordApp, anhang, False, False, False)
                                        If wordDatei Is Nothing Then Exit Function
                                        If Not ModulWord.saveWordAsPDF(wordDatei, anhangName) Then
                                            aBMsgBox("PDF-Export wird von Ihrer Office-Version nicht unterstützt. Sie benötigen mindestens Office 2010 oder 2007 mit PDF-Plugin.", "", "", "", False, MessageBoxImage.None, False)
                                            Exit Function
                                        End If
                                        CType(wordDatei, Word._Document).Close(False)
                                        wordDatei = Nothing
                                    Case "xls", "xlsx", "xlsm"
                                        anhangName = anhangName & ".pdf"
                                        excelDatei = openExcelDokument(excelApp, anhang, False, False, False)
                                        If excelDatei Is Nothing Then Exit Function
                                        If Not ModulExcel.saveExcelAsPDF(excelDatei, anhangName) Then
                                            aBMsgBox("PDF-Export wird von Ihrer Office-Version nicht unterstützt. Sie benötigen mindestens Office 2010 oder 2007 mit PDF-Plugin.", "", "", "", False, MessageBoxImage.None, False)
                                            Exit Function
                                        End If
                                        excelDatei.Close(False)
                                        excelDatei = Nothing
                                    Case Else
                                        anhangName = anhangName & "." & extension
                                End Select
                            Else
                                anhangName = anhangName & "." & extension
                            End If
                            ' The file is copied only when the target name differs from the
                            ' source. If the copy fails, the original file is attached instead.
                            If anhangName <> anhang Then
                                If Not dateiKopieren(anhang, anhangName, True, False, False) Then
                                    anhangName = anhang
                                End If
                            End If
                            anhaenge.Add(anhangName)
                        End If
                    End If
                End If
            Next

            getMailAnhängeAusArchiv = anhaenge

        Catch ex As Exception
            showError(ex, 0, "")
        Finally
            ' One Word and one Excel instance serve all conversions and are quit when the
            ' function ends.
            If Not wordApp Is Nothing Then wordApp.Quit(False)
            If Not excelApp Is Nothing Then excelApp.Quit()
        End Try
    End Function


    ''' <summary>
    ''' Searches the Dokumente object for the newest active document that matches dokuSel and
    ''' belongs to bezugRecord. A reference field whose sub-object definition the record's
    ''' definition derives from is matched on the record ID. Without such a field, a field with an
    ''' object type column is matched on the ID plus the record's main group. When nothing is found,
    ''' the search repeats for the parent record, and it ends when there is no parent. Returns
    ''' Nothing when no usable field exists or loading fails.
    ''' </summary>
    Private Function getAnhangDokuRecord(ByVal dokuSel As String, ByVal defDokumente As elteTra.ClassObjektDefinition, ByVal bezugRecord As dalteVio.ClassObjektRecord) As dalteVio.ClassObjektRecord
        getAnhangDokuRecord = Nothing
        Try

            Dim feldDefs As Collection = defDokumente.getFormularEigenschaften()
            Dim feldDef As elteTra.ClassObjektEigenschaft
            Dim feld As String = ""
            Dim relationsFeld As String = ""
            Dim relationsDef As String = ""
            Dim sel As String
            Dim anhangDokuRecord As dalteVio.ClassObjektRecord = Nothing
            Dim bezugVater As dalteVio.ClassObjektRecord

            ' The first direct reference field ends the scan. Relation fields are only remembered,
            ' so the last relation field found is the one used.
            For Each feldDef In feldDefs
                If feldDef.actTyp = eigenschaftTyp.Objekt Then
                    If bezugRecord.actDefinition.istAbleitung(feldDef.getUnterObjektDefinition(Nothing)) Then
                        feld = feldDef.actGebundenAn
                        Exit For
                    ElseIf feldDef.actObjektFeld <> "" Then
                        relationsFeld = feldDef.actGebundenAn
                        relationsDef = feldDef.actObjektFeld
                    End If
                End If
            Next feldDef
            If feld = "" And (relationsFeld = "" Or relationsDef = "") Then Exit Function

            If feld = "" Then
                sel = appendBedingung(dokuSel, getFeldSelektion(relationsFeld, dbFeldTyp.typText, bezugRecord.actIDInstanz, False, Nothing, "", "", True) & _
                                               " AND " & getFeldSelektion(relationsDef, dbFeldTyp.typText, bezugRecord.actDefinition.actIDHauptGruppe, False, Nothing, "", "", True), _
                                      "AND")
            Else
                sel = appendBedingung(dokuSel, getFeldSelektion(feld, dbFeldTyp.typText, bezugRecord.actIDInstanz, False, Nothing, "", "", True), "AND")
            End If

            ' Sorting by StatusDatum DESC makes the loaded record the newest matching document.
            If Not Me.actApplikationUI.actApplikation.loadRecordSel(anhangDokuRecord, _
                                                                    defDokumente, _
                                                                    "*", _
                                                                    sel, _
                                                                    "StatusDatum DESC", _
                                                                    False, _
                                                                    deleteAuswahl.nurAktive, _
                                                                    False, _
                                                                    "") Then Exit Function

            If anhangDokuRecord Is Nothing Then ' nicht gefunden oder nicht zuständig
                bezugVater = bezugRecord.getVater(Nothing)
                If Not bezugVater Is Nothing Then
                    Dim sql As String
                    ' Before moving up to the parent, the condition excludes documents bound to a
                    ' record of this kind. For a relation field this means an empty field or a
                    ' different main group, with single quotes in the group doubled for SQL.
                    If feld = "" Then
                        sql = relationsFeld & " IS NULL OR " & relationsDef & "<>'" & Replace(bezugRecord.actDefinition.actIDHauptGruppe, "'", "''") & "'"
                    Else
                        sql = feld & " IS NULL"
                    End If
                    dokuSel = appendBedingung(dokuSel, sql, "AND")
                    anhangDokuRecord = getAnhangDokuRecord(dokuSel, defDokumente, bezugVater)
                End If
            End If

            getAnhangDokuRecord = anhangDokuRecord

        Catch ex As Exception
            showError(ex, 0, "")
        End Try

    End Function

End Class
