' Shows one archive document as a read-only preview inside a WPF border, with a button row for
' opening and saving, a list of mail attachments and a child border that holds whichever viewer
' the file type needs. showDokument resets the pane, then has getDokuVorschauDatei write a sibling
' "_vorschau" file: Word and Excel files are exported to HTML through COM, and everything else is
' copied. doShowDatei picks a viewer by that file's extension. Media, HTML, PDF and images are
' shown at once on the UI thread. Text, Office and Outlook files are read on an STA worker thread
' that hands its result back through Dispatcher.Invoke. Option Compare Text makes every = and
' Select Case string test below case-insensitive, so "PDF" and "pdf" take the same branch.
Option Compare Text

Imports System.Windows
Imports System.Windows.Controls
Imports System.Threading
Imports System.Windows.Controls.Primitives
Imports System.Windows.Interop
Imports System.Windows.Media
Imports System.Windows.Media.Imaging

Imports elteTra.ModulDatentypen
Imports elteTra.ModulDatentypenSystem
Imports elteTra.ModulMeldung
Imports elteTra.ModulString
Imports dalteVio.ModulApplikationExt
Imports dalteVio.ModulControls2

Imports appKontext = elteTra.ModulAppKontext
Imports System.Runtime.InteropServices
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports dalteVio.ModulSonstiges3
Imports System.Collections.ObjectModel
Imports System.Windows.Threading
Imports dalteVio.ModulIcons
Imports elteTra.ModulDatei
Imports elteTra.ModulOutlook
Imports elteTra.ModulWindowsStore
Imports dalteVio.ModulControlAllgemein
Imports System.Timers

''' <summary>
''' The Border's single Child is actDockPanel. All later display changes go through actBorder.Child,
''' so the button row and the attachment area stay in place while viewers are swapped.
''' </summary>
Public Class ClassVorschau
    Inherits Border

    Public actDockPanel As New DockPanel
    Public actPanelKnöpfe As New StackPanel
    ''' <summary>
    ''' This border is added last, so the DockPanel gives it all the space that the docked buttons
    ''' and attachment controls leave over.
    ''' </summary>
    Private actBorder As New Border                             'Teil mit der Vorschau
    Public actApplikationUI As ClassApplikationUI
    ''' <summary>
    ''' Because of WithEvents, assigning this field wires dokumentChanged to the refresh handler.
    ''' Setting it to Nothing in clear detaches that handler from the previous document.
    ''' </summary>
    WithEvents actDokument As dalteVio.ClassDokument = Nothing

    ''' <summary>
    ''' This holds the generated preview copy, not the archive file itself. An empty value means
    ''' there is no preview, which disables both buttons and makes btnSave_Click do nothing.
    ''' </summary>
    Private actDokumentDatei As String = ""             'Datei, die in der Vorschau angezeigt wird
    Private actInfo As String = ""                       'Info, der bei der Anzeige eingetragen werden soll
    Private actWebCtl As WebBrowser                       'Browser-Element für die HTML- und PDF-Anzeige
    Private actBildCtl As Image
    Private actMediaElement As MediaElement          'dies ist das Videoelement
    Private actRtf As RichTextBox
    ''' <summary>
    ''' This holds the worker that extracts RTF or Outlook content. clearVorschau aborts it, and the
    ''' worker sets it back to Nothing once it has delivered its result.
    ''' </summary>
    Private actThread As Thread = Nothing
    Private WithEvents btnÖffnen As New dalteVio.aBButton
    Private WithEvents btnSave As New dalteVio.aBButton

    ''' <summary>
    ''' This stays collapsed until setAttachments fills it for msg/oft files, and clear collapses it
    ''' again.
    ''' </summary>
    Private actMailAnhänge As New ListBox
    Private actLabelMailAnhänge As New Label

    Sub New(ByVal applikationUI As ClassApplikationUI)

        Try
            actApplikationUI = applikationUI
            ' The DockPanel becomes the Border's only child before anything is added to it.
            child = actDockPanel

            'Knopfleiste (Position aus den Benutzeroptionen)
            actPanelKnöpfe.Orientation = Orientation.Horizontal
            actPanelKnöpfe.HorizontalAlignment = HorizontalAlignment.Left
            actPanelKnöpfe.Margin = New Thickness(0, 0, 0, 2)
            ' The stored option is converted to the Dock enumeration. The default 3 is
            ' Dock.Bottom, so without a saved option the buttons sit below the preview.
            Dim knopfPosition As Dock = applikationUI.actApplikation.getGlobalUserOption("DokVorschau", "KnopfPosition",
                                                                                dbFeldTyp.typGanzeZahl, 3, False)
            DockPanel.SetDock(actPanelKnöpfe, knopfPosition)

            contextMenu = New ClassKontextMenuVorschau(Me)

            btnÖffnen.imageSource = "document_find.ico"
            btnÖffnen.Width = 75
            btnÖffnen.text = "Öffnen"
            btnÖffnen.Margin = New Thickness(2, 2, 0, 0)
            btnÖffnen.ToolTip = "Dokument im zugehörigem Programm öffnen"
            setTooltipTime(btnÖffnen)
            actPanelKnöpfe.Children.Add(btnÖffnen)

            btnSave.imageSource = "73"
            btnSave.Width = 115
            btnSave.text = "Speichern unter"
            btnSave.Margin = New Thickness(2, 2, 0, 0)
            btnSave.ToolTip = "Dokument als neue Datei speichern"
            setTooltipTime(btnSave)
            actPanelKnöpfe.Children.Add(btnSave)

            actDockPanel.Children.Add(actPanelKnöpfe)

            'Anzeige der Mail-Anhänge
            actMailAnhänge.Visibility = Visibility.Collapsed
            actMailAnhänge.Height = 75
            actMailAnhänge.BorderThickness = New Thickness(0, 0, 0, 1)
            ' Both attachment controls dock to the bottom. The list is added first, so it ends up
            ' lowest and the "Anhänge" label sits directly above it.
            DockPanel.SetDock(actMailAnhänge, Dock.Bottom)
            actDockPanel.Children.Add(actMailAnhänge)

            actLabelMailAnhänge.Content = "Anhänge"
            actLabelMailAnhänge.FontWeight = FontWeights.Bold
            actLabelMailAnhänge.Padding = New Thickness(7, 0, 2, 0)
            actLabelMailAnhänge.VerticalContentAlignment = VerticalAlignment.Center
            actLabelMailAnhänge.BorderThickness = New Thickness(0, 1, 0, 0)
            actLabelMailAnhänge.BorderBrush = Brushes.LightGray
            actLabelMailAnhänge.Visibility = Visibility.Collapsed
            DockPanel.SetDock(actLabelMailAnhänge, Dock.Bottom)
            actDockPanel.Children.Add(actLabelMailAnhänge)

            'Borderelement in dem die Anzeige erzeugt wird
            actDockPanel.Children.Add(actBorder)

            ' actDokumentDatei is still empty here, so both buttons start disabled.
            enableMenu()
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    ''' <summary>
    ''' Both buttons share one rule: they are usable only while a preview file path exists. This is
    ''' called again whenever that path may have changed.
    ''' </summary>
    Private Sub enableMenu()
        Try
            Dim enable As Boolean = (actDokumentDatei <> "")
            btnÖffnen.IsEnabled = enable
            btnSave.IsEnabled = enable
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    ''' <summary>
    ''' Passing the instance that is already shown does nothing, so the same document is not
    ''' converted a second time. clear() runs before the new document is stored, which drops the old
    ''' viewer, the timer and the worker.
    ''' </summary>
    Public Sub showDokument(ByVal doku As dalteVio.ClassDokument)
        Try
            If actDokument Is doku Then Exit Sub
            clear()

            actDokument = doku
            ' The preview file is built synchronously here, which may start Word or Excel, even
            ' when the display below ends up using the stored "Daten" text instead.
            actDokumentDatei = getDokuVorschauDatei(doku)

            enableMenu()

            ' An empty relative path means the document has no file of its own, and its content is
            ' taken from the "Daten" column. For example, "  <HTML><body>…" is trimmed and goes to
            ' the browser, while plain or RTF text goes to the RichTextBox.
            If getRelPfad(doku.actDokuZeile) = "" Then
                Dim html As String
                html = Trim(nzStr(doku.actDokuZeile.getValue("Daten")))
                If html.StartsWith("<html", StringComparison.OrdinalIgnoreCase) Or html.StartsWith("<!DOCTYPE HTML", StringComparison.OrdinalIgnoreCase) Then
                    doShowHtml(html)
                Else
                    ' A width of 0 leaves the RichTextBox page width at its default.
                    doShowRtfText(html, 0)
                End If
            Else
                'Bilddatei oder pdf-Datei vorhanden ?
                If actDokumentDatei <> "" Then
                    doShowDatei()
                Else
                    doShowInfo("Datei existiert nicht oder konnte nicht geladen werden")
                End If
            End If

            ' Buttons are updated a second time after the display work has finished.
            enableMenu()
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    ''' <summary>
    ''' Returns the preview path, or "" when the document has no file, the copy fails or an
    ''' exception other than a COM export error occurs. For example, C:\a\brief.docx becomes
    ''' C:\a\brief_vorschau.html, and scan.pdf becomes scan_vorschau.pdf.
    ''' </summary>
    Private Function getDokuVorschauDatei(ByVal doku As dalteVio.ClassDokument) As String
        Dim datei As String = ""
        Dim vorschauDatei As String = ""
        Dim doc As Word.Document = Nothing
        Dim wordApp As Word.Application = Nothing
        Dim xl As Excel.Application = Nothing
        Dim workbook As Excel.Workbook = Nothing
        Try
            'In dieser Funktion wird für das Dokument eine Datei für die Vorschau erzeugt.
            'Word- und Excel-Dokumente werden als HTML gespeichert, alle anderen Dateien werden kopiert.
            'Das Ergebnis wird als Datei abgelegt und der Dateiname zurückgegeben.

            Dim dokuDatei As String = doku.getDatei(Nothing)
            If dokuDatei = "" Then Return datei

            Dim ext As String = elteTra.ModulDatei.getExtension(dokuDatei)

            If ext = "doc" Or ext = "docx" Or ext = "docm" Then 'Word-Dokument

                vorschauDatei = cutExtension(dokuDatei) & "_vorschau.html"
                ' An existing preview with the same name is deleted before Word writes the new
                ' HTML export.
                If existDatei(vorschauDatei) Then deleteFile(vorschauDatei, True, False)

                'Word Application starten
                wordApp = New Word.Application
                doc = openWordDokument(wordApp, dokuDatei, False, True, False)

                Try
                    ' Only COMException is caught here. A failed export clears vorschauDatei, and
                    ' the fallback below then copies the original file under its own extension.
                    doc.SaveAs(vorschauDatei, Word.WdSaveFormat.wdFormatHTML)
                Catch ex As COMException
                    vorschauDatei = ""
                End Try

                ' Word is quit here. The COM references themselves are released in Finally,
                ' whether or not the export succeeded.
                wordApp.Quit(False)

            ElseIf ext = "xls" Or ext = "xlsx" Or ext = "xlsm" Then 'Excel-Dokument

                vorschauDatei = cutExtension(dokuDatei) & "_vorschau.html"
                If existDatei(vorschauDatei) Then deleteFile(vorschauDatei, True, False)

                'Excel Application starten
                xl = New Excel.ApplicationClass
                workbook = openExcelDokument(xl, dokuDatei, False, True, False)

                Try
                    workbook.SaveAs(vorschauDatei, Excel.XlFileFormat.xlHtml)
                Catch ex As COMException
                    vorschauDatei = ""
                End Try

                ' The workbook is closed without saving, so the source file is left untouched
                ' before Excel quits.
                workbook.Close(False)
                xl.Quit()

            End If

            ' Reached for all non-Office files and for failed exports. A copied doc or xls keeps
            ' its extension, which is the only way doShowDatei's Office branch is entered through
            ' this path.
            If vorschauDatei = "" Then
                'Hier landen alle Dokumente, die nicht umgewandelt wurden
                '(keine Word- oder Excel-Dokumente oder Fehler beim Umwandeln).
                'Sie werden als Kopie für die Vorschau abgelegt.

                vorschauDatei = cutExtension(dokuDatei) & "_vorschau." & elteTra.ModulDatei.getExtension(dokuDatei)
                ' The copy overwrites any earlier preview. If the copy fails, the function returns
                ' "", and showDokument then shows the "Datei existiert nicht" message.
                If Not copyFile(dokuDatei, vorschauDatei, True) Then Return datei
            End If

            datei = vorschauDatei

        Catch ex As Exception
            showError(ex, 0, "")
        Finally
            ' Finally releases all four references on success and on failure alike.
            releaseComObject(doc)
            releaseComObject(wordApp)
            releaseComObject(workbook)
            releaseComObject(xl)
        End Try

        Return datei

    End Function

    'Timer für die verzögerte Aktualisierung der PDF-Vorschau
    Private WithEvents actTimerUpdatePDF As System.Timers.Timer

    ''' <summary>
    ''' clearVorschau drops the viewer references and aborts any worker, while the visible child
    ''' stays until doShowDatei replaces it. Each change to a PDF assigns a new one-shot timer, and
    ''' the WithEvents assignment unhooks the previous timer. Three changes within 200 ms therefore
    ''' lead to a single reload 500 ms after the last one.
    ''' </summary>
    Private Sub actDokument_dokumentChangedx() Handles actDokument.dokumentChanged
        Try
            'Für PDF-Dokumente wird die Aktualisierung der Anzeige über einen Timer um 0,5 Sekunden verzögert.

            clearVorschau()
            If getExtension(actDokumentDatei) = "pdf" Then
                actTimerUpdatePDF = New System.Timers.Timer(500)
                actTimerUpdatePDF.AutoReset = False
                actTimerUpdatePDF.Start()
            Else
                ' Non-PDF documents are rebuilt immediately on the calling thread.
                loadAndShow()
            End If
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    ''' <summary>
    ''' System.Timers.Timer raises Elapsed on a thread-pool thread, so the handler moves its work
    ''' to the UI thread through Dispatcher.Invoke.
    ''' </summary>
    Private Sub actTimerUpdatePDF_RunWorkerCompleted(ByVal sender As Object, ByVal e As ElapsedEventArgs) Handles actTimerUpdatePDF.Elapsed
        ' Inside the UI-thread call, the sender is compared with the current timer. An elapsed
        ' event from a replaced timer, or from one that clear() set to Nothing, is ignored. The
        ' field is cleared before reloading, so a later clear() has nothing left to stop.
        Try
            Dispatcher.Invoke(Sub()
                                  If sender IsNot actTimerUpdatePDF Then Exit Sub
                                  actTimerUpdatePDF = Nothing
                                  loadAndShow()
                              End Sub)
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    ''' <summary>
    ''' The preview file is regenerated from the current document so that changed content is picked
    ''' up. Dispatcher.Invoke runs doShowDatei on the UI thread whether this was called from the
    ''' timer path or directly from the change handler.
    ''' </summary>
    Private Sub loadAndShow()
        Try
            actDokumentDatei = getDokuVorschauDatei(actDokument)
            Dispatcher.Invoke(Sub() doShowDatei())
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' The pane returns to its empty state. enableMenu is not called here, so showDokument
    ''' refreshes the buttons afterwards.
    ''' </summary>
    Public Sub clear()
        Try
            actInfo = ""
            actBorder.Child = Nothing
            actDokument = Nothing
            actDokumentDatei = ""
            actMailAnhänge.Visibility = Visibility.Collapsed
            actLabelMailAnhänge.Visibility = Visibility.Collapsed

            ' The pending PDF timer is stopped and dropped so that a late Elapsed fails the sender
            ' check in the timer handler.
            If actTimerUpdatePDF IsNot Nothing Then
                actTimerUpdatePDF.Stop()
                actTimerUpdatePDF = Nothing
            End If

            clearVorschau()
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    ''' <summary>
    ''' Only the browser needs explicit teardown: it is navigated to about:blank and disposed. The
    ''' image, media and RTF controls are simply unreferenced.
    ''' </summary>
    Public Sub clearVorschau()
        Try
            If actWebCtl IsNot Nothing Then actWebCtl.Navigate("about:blank") : actWebCtl.Dispose() : actWebCtl = Nothing 'Die Navigation führt zu einer leeren Anzeige
            actBildCtl = Nothing
            actMediaElement = Nothing
            actRtf = Nothing

            'Den Thread anhalten, falls es dafür eine Aufgabe gibt z.B. im Zusammenhang mit Anzeige von E-Mail vom Outlook
            If actThread IsNot Nothing Then actThread.Abort() : actThread = Nothing

        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    ''' <summary>
    ''' A loading message is shown first. Media, HTML, PDF and image viewers replace it immediately.
    ''' The text, Office and Outlook cases replace it later, when the worker thread calls back
    ''' through the Dispatcher.
    ''' </summary>
    Public Sub doShowDatei()
        Try
            doShowInfo("Vorschau wird geladen ...")

            Dim source As Uri
            Dim ext As String = elteTra.ModulDatei.getExtension(actDokumentDatei)

            Select Case ext
                Case "wmv", "mp3", "mp4"
                    'Bei den gängigen Musik- und Filmdateien kann der MediaElement zum Zuge kommen
                    source = New Uri(actDokumentDatei, UriKind.RelativeOrAbsolute)
                    actMediaElement = New MediaElement
                    actMediaElement.Source = source
                    actBorder.Child = actMediaElement

                Case "pdf", "htm", "html", "xml"
                    ' PDF, HTM, HTML and XML files are all handed to the WebBrowser by file URI.
                    doShowHtml(New Uri(actDokumentDatei, UriKind.RelativeOrAbsolute))

                Case "ico", "jpg", "png", "bmp", "tif", "tiff", "wdp", "gif", "jpeg"
                    'Bilddateien können ggf. WPF-seitig angezeigt werden
                    Dim bild As BitmapImage = dalteVio.ModulIcons.loadBitmap(actDokumentDatei, UriKind.Absolute, BitmapCacheOption.OnLoad, True)

                    If bild Is Nothing Then
                        doShowInfo("Bildformat wird nicht unterstützt")
                    Else
                        actBildCtl = New Image
                        actBildCtl.Stretch = Stretch.Uniform 'das Bild wird mittels Fit-Algorithmus passend eingeordnet
                        actBildCtl.Source = bild
                        actBildCtl.Effect = shadowEffect
                        actBorder.Child = actBildCtl
                    End If

                ' Plain and RTF text, and Office files whose HTML export failed, are read on a
                ' worker thread.
                Case "txt", "rtf", "doc", "docx", "docm", "xls", "xlsx", "xlsm"
                    actThread = New Thread(AddressOf createRtf)
                    ' STA is set because the worker drives Office COM objects and the WPF
                    ' Clipboard, both of which need a single-threaded apartment. IsBackground
                    ' keeps the thread from holding the process open.
                    actThread.SetApartmentState(ApartmentState.STA)
                    actThread.IsBackground = True
                    actThread.Start()

                Case "msg", "oft" 'Outlook Mail-Dokumente
                    ' Outlook items get the same STA background treatment as the Office files.
                    actThread = New Thread(AddressOf createOutlook)
                    actThread.SetApartmentState(ApartmentState.STA)
                    actThread.IsBackground = True
                    actThread.Start()

                Case Else
                    ' The message is only written when a path exists. With an empty path the
                    ' loading text set above stays visible.
                    If actDokumentDatei <> "" Then
                        doShowInfo("Keine Vorschau für " & ext & "-Dokumente möglich")
                    End If
            End Select
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    ''' <summary>
    ''' Runs on the worker thread, so every UI change goes through Dispatcher.Invoke. The opened
    ''' item is read by its COM type name, then closed with its changes discarded. Outlook is quit
    ''' only when openOutlookMail reported that this call started it.
    ''' </summary>
    Private Sub createOutlook()

        '22.11.2013
        'Erstmal die Datei mit Outlook öffnen und immer als Mail interpretieren
        'Bei den msg-Dateien kann das auch so passieren

        'Allerdings gibt es die oft-Datei auch.
        'Hier handelt es sich um unterschiedliche Typen: Erinnerungen, Termine, Kontakte, Mails (haben Standard-Format)
        'Der Typ wird anhand des Typnamens des geöffneten Elements geprüft.

        Dim body As String = "" 'Format als Text
        Dim html As String = "" 'Format als HTML

        'Das geöffnete Element: MailItem, ReportItem, MeetingItem, AppointmentItem, .....
        Dim itemObjekt As Object
        Dim mail As Outlook.MailItem = Nothing 'Mail
        Dim mail1 As Outlook.MeetingItem = Nothing
        Dim mail2 As Outlook.AppointmentItem = Nothing
        Dim olk As Outlook.Application = Nothing

        'Gibt an, ob Outlook beim Öffnen der Datei gestartet wurde (dann wird es am Ende wieder beendet)
        Dim openedOutlook As Boolean = False

        'Variable, in der die Anhänge gesammelt werden
        Dim attachments As New Collection
        Try
            Dim ext As String = elteTra.ModulDatei.getExtension(actDokumentDatei)

            Select Case ext
                Case "msg", "oft"
                    ' openedOutlook is passed in and read again afterwards, so its value comes
                    ' from this call.
                    itemObjekt = openOutlookMail(Nothing, actDokumentDatei, False, openedOutlook)

                    ' A file Outlook cannot open ends the worker with a message, without touching
                    ' the attachment list.
                    If itemObjekt Is Nothing Then
                        Dispatcher.Invoke(Sub()
                                              doShowInfo("Datei konnte nicht mit Outlook geöffnet werden")
                                          End Sub)
                        Exit Sub
                    End If

                    Dim typ As String = TypeName(itemObjekt)
                    Select Case typ
                        Case "MailItem"
                            mail = itemObjekt
                            Select Case mail.BodyFormat
                                ' Rich-text mails are read through HTMLBody as well, so only
                                ' plain-text mails fill body.
                                Case Outlook.OlBodyFormat.olFormatHTML, Outlook.OlBodyFormat.olFormatRichText
                                    html = mail.HTMLBody
                                Case Else
                                    body = mail.Body
                            End Select

                            For Each anhang As Outlook.Attachment In mail.Attachments
                                ' For mails without HTML, every attachment is listed.
                                If html = "" Then
                                    attachments.Add(anhang)
                                Else
                                    'Anhänge, die in der HTML-Mail als Bild (img src mit dem Dateinamen) eingebunden sind,
                                    'werden nicht als Anhang aufgeführt, da sie in der Mail bereits dargestellt werden.
                                    If Not Regex.IsMatch(html, "<img\s+?.*?src=""(?!cid:).*?" & Regex.Escape(anhang.FileName) & ".*?"".*?>") Then
                                        attachments.Add(anhang)
                                    End If
                                End If
                            Next

                            ' The Application reference is taken before the item is closed and
                            ' released, because it is needed for Quit below.
                            olk = mail.Application
                            CType(mail, Outlook._MailItem).Close(Outlook.OlInspectorClose.olDiscard)
                            mail = Nothing

                        Case "ReportItem"
                            Dim report As Outlook.ReportItem = itemObjekt
                            body = report.Body
                            olk = report.Application
                            report.Close(Outlook.OlInspectorClose.olDiscard)

                        Case "MeetingItem"
                            mail1 = itemObjekt
                            body = "Betreff: " & vbNewLine & mail1.Subject & vbNewLine & vbNewLine & "Inhalt: " & vbNewLine & mail1.Body
                            For Each anhang As Outlook.Attachment In mail1.Attachments
                                attachments.Add(anhang)
                            Next
                            olk = mail1.Application
                            mail1.Close(Outlook.OlInspectorClose.olDiscard)
                            mail1 = Nothing

                        Case "AppointmentItem"
                            mail2 = itemObjekt
                            body = "Betreff: " & vbNewLine & mail2.Subject & vbNewLine & vbNewLine & "Inhalt: " & vbNewLine & mail2.Body
                            For Each anhang As Outlook.Attachment In mail2.Attachments
                                attachments.Add(anhang)
                            Next
                            olk = mail2.Application
                            mail2.Close(Outlook.OlInspectorClose.olDiscard)
                            mail2 = Nothing

                        ' Other item types leave body and html empty, which results in an empty
                        ' info label below.
                        Case Else
                            'Das kann nur passieren, wenn eine entsprechende Dokumentart noch nicht implementiert wurde

                    End Select

                    If openedOutlook And olk IsNot Nothing Then olk.Quit()
                    olk = Nothing

            End Select

            ' For msg and oft files the attachment area is always made visible, even when nothing
            ' was collected.
            Dispatcher.Invoke(Sub() setAttachments(attachments))

            ' Plain text wins over HTML. Meeting, appointment and report items only fill body.
            If body <> "" Then
                Dispatcher.Invoke(Sub() doShowRtfText(body, 0))
            ElseIf html <> "" Then
                Dispatcher.Invoke(Sub() doShowHtml(html))
            Else
                Dispatcher.Invoke(Sub() doShowInfo(""))
            End If

            actThread = Nothing
        Catch ex As ThreadAbortException 'Der Abbruch des Threads beim Wechsel der Vorschau ist kein Fehler
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    ''' <summary>
    ''' Runs on the UI thread. Each list entry keeps only the preview file path and the attachment
    ''' file name, not the COM attachment object. An empty collection gives a disabled list with a
    ''' hint line.
    ''' </summary>
    Private Sub setAttachments(ByVal anhänge As Collection)
        Try
            actMailAnhänge.Items.Clear()

            'Wenn keine Anhänge vorhanden sind, wird ein Hinweis angezeigt
            If anhänge.Count = 0 Then
                actMailAnhänge.IsEnabled = False
                actMailAnhänge.Items.Add("Keine Anhänge vorhanden")
            Else
                actMailAnhänge.IsEnabled = True
                For Each anhang As Outlook.Attachment In anhänge
                    Dim oneAnhang As New ClassMailAnhang(actApplikationUI.actApplikation, actDokumentDatei, anhang.FileName)
                    actMailAnhänge.Items.Add(oneAnhang)
                Next
            End If

            actMailAnhänge.Visibility = Visibility.Visible
            actLabelMailAnhänge.Visibility = Visibility.Visible
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    ''' <summary>
    ''' The string is encoded with the system default code page and the stream is rewound to
    ''' position 0 before NavigateToStream, so the browser reads the HTML from its start.
    ''' </summary>
    Private Sub doShowHtml(ByVal html As String)
        Dim mStream As New MemoryStream
        Try
            createHtmlCtl()

            Dim bytes As Byte() = Encoding.Default.GetBytes(html)
            mStream.Write(bytes, 0, bytes.Length)
            mStream.Seek(0, SeekOrigin.Begin)
            actWebCtl.NavigateToStream(mStream)
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    ''' <summary>
    ''' The browser navigates straight to the preview file's URI.
    ''' </summary>
    Private Sub doShowHtml(ByVal source As Uri)
        Try
            createHtmlCtl()
            actWebCtl.Navigate(source)
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    ''' <summary>
    ''' Each call creates a fresh browser and makes it the visible child, overwriting actWebCtl.
    ''' Only the instance held in that field when clearVorschau runs is blanked and disposed.
    ''' </summary>
    Public Sub createHtmlCtl()
        Try
            actWebCtl = New WebBrowser
            actBorder.Child = actWebCtl
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub
    ''' <summary>
    ''' The box is read-only with automatic scrollbars. A positive dx sets the FlowDocument's
    ''' minimum page width so that wide Word or Excel content keeps its layout. asciiOrRtfToDoc then
    ''' fills that document from text.
    ''' </summary>
    Private Sub doShowRtfText(ByVal text As String, ByVal dx As Double)
        Try
            actRtf = New RichTextBox
            actRtf.IsReadOnly = True
            actRtf.HorizontalScrollBarVisibility = ScrollBarVisibility.Auto
            actRtf.VerticalScrollBarVisibility = ScrollBarVisibility.Auto

            actBorder.Child = actRtf
            If dx > 0 Then actRtf.Document.MinPageWidth = dx

            asciiOrRtfToDoc(text, actRtf.Document)
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    ''' <summary>
    ''' Produces an RTF or plain string and a page width, then hands both to doShowRtfText on the UI
    ''' thread. For doc and xls files this goes through the system clipboard, which replaces and
    ''' then clears whatever the user had copied.
    ''' </summary>
    Private Sub createRtf()
        Dim value As String = ""
        Dim dx As Double = 0
        Dim wordApp As Word.Application = Nothing
        Dim doc As Word.Document = Nothing
        Dim actSection As Word.Section = Nothing
        Dim xls As Excel.Application = Nothing
        Dim workbook As Excel.Workbook = Nothing
        Try
            'In diesem Kontext wird eine Vorschau für Dateiformate erzeugt, die nicht direkt
            'von der RichTextBox interpretiert werden können. Die Daten werden dazu über die
            'Zwischenablage umkopiert und dann in der RichTextBox angezeigt.

            Dim ext As String = elteTra.ModulDatei.getExtension(actDokumentDatei)
            If ext = "txt" Then
                value = cutLeerzeilen(loadText(actDokumentDatei, False))
            ElseIf ext = "rtf" Then
                value = loadText(actDokumentDatei, False)

                'bei doc und xls wird der Inhalt über die Zwischenablage kopiert (Vorteil: das Format bleibt erhalten)
            ElseIf ext = "doc" Or ext = "docx" Or ext = "docm" Then
                ' Locking on this instance keeps two workers of the same pane from driving Office
                ' and the clipboard at the same time.
                SyncLock Me
                    wordApp = New Word.Application
                    wordApp.Visible = False
                    doc = openWordDokument(wordApp, actDokumentDatei, False, True, False)

                    ' Exit Sub leaves the SyncLock, which releases the lock, and Finally still
                    ' quits Word.
                    If doc Is Nothing Then
                        Dispatcher.Invoke(Sub() doShowInfo("Datei konnte nicht mit Word geöffnet werden"))
                        Exit Sub
                    End If

                    ' For a password-protected document, the notice itself becomes the displayed
                    ' text and dx stays 0.
                    If doc.HasPassword Then
                        value = "Das Dokument hat einen Passwort-Schutz"
                    Else

                        If doc.ProtectionType <> Word.WdProtectionType.wdNoProtection Then doc.Unprotect() 'Den Dokumentenschutz entfernen, um das ganze Dokument anzeigen zu können

                        'Beim Löschen der Bilder können Fehler auftreten (z.B. OutOfMemory bei sehr großen Bildern).
                        Try
                            'Bilder löschen, damit der Text-String leichter wird.
                            Do While doc.Shapes.Count > 0
                                doc.Shapes(0).Delete()
                            Loop
                        Catch ex As Exception
                        End Try

                        ' WholeStory selects the entire main text, and Copy places it on the
                        ' clipboard as RTF.
                        doc.Application.Selection.WholeStory()
                        doc.Application.Selection.Copy()
                        value = nzStr(Clipboard.GetData(DataFormats.Rtf))
                        Clipboard.Clear()

                        dx = doc.PageSetup.PageWidth
                        ' 9999999 is not used as a width. Each section's width is checked instead
                        ' and the widest valid one is kept. For example, sections of 595 and 842
                        ' give dx = 842. If every section reports 9999999, dx stays 0 and the
                        ' default width applies.
                        If dx = 9999999 Then
                            dx = 0
                            For Each actSection In doc.Sections
                                Dim x As Double = actSection.PageSetup.PageWidth
                                If x > dx And Not x = 9999999 Then dx = x
                            Next
                        End If

                    End If

                    ' Closing without saving discards the Unprotect call and the shape deletions,
                    ' so the file on disk is unchanged.
                    CType(doc, Word._Document).Close(False)
                    doc = Nothing
                End SyncLock
            ElseIf ext = "xls" Or ext = "xlsx" Or ext = "xlsm" Then

                SyncLock Me
                    xls = New Excel.ApplicationClass
                    workbook = openExcelDokument(xls, actDokumentDatei, False, True, False)

                    If workbook Is Nothing Then
                        Dispatcher.Invoke(Sub() doShowInfo("Datei konnte nicht mit Excel geöffnet werden"))
                        Exit Sub
                    End If

                    ' Only the used range of the active sheet is copied, and its width becomes dx.
                    CType(workbook.ActiveSheet, Excel.Worksheet).UsedRange.Cells.Copy()
                    value = nzStr(Clipboard.GetData(DataFormats.Rtf))
                    Clipboard.Clear()
                    dx = nzDbl(CType(workbook.ActiveSheet, Excel.Worksheet).UsedRange.Width)

                    xls.CutCopyMode = 0 'Um ein Nachfragen beim Beenden von Excel zu unterbinden
                    workbook.Close(False)
                    workbook = Nothing
                End SyncLock

            End If

            ' Invoke is synchronous, so the text is displayed before Finally quits Word or Excel.
            Dispatcher.Invoke(Sub() doShowRtfText(value, dx))
            actThread = Nothing

        Catch ex As ThreadAbortException 'Die Selbstzerstörung im Thread muss gesondert behandelt werden  
        Catch ex As Exception
            showError(ex, 0, "")
        Finally
            ' Finally quits whichever Office application was started, even after an error or a
            ' thread abort, and then releases its COM references.
            If wordApp IsNot Nothing Then
                wordApp.Quit(False)
                releaseComObject(actSection)
                releaseComObject(doc)
                releaseComObject(wordApp)
            End If
            If xls IsNot Nothing Then
                xls.CutCopyMode = 0
                xls.Quit()
                releaseComObject(workbook)
                releaseComObject(xls)
            End If
        End Try

    End Sub

    ''' <summary>
    ''' This replaces whatever viewer is visible with a styled text label. It serves for loading,
    ''' error and empty ("") messages.
    ''' </summary>
    Public Sub doShowInfo(ByVal info As String)
        Try
            Dim textStyle As ClassTextStyle = actApplikationUI.actStyleset.getTextStylex(ClassStyleSet.typTextStyles.styleText)
            actBorder.Child = New ClassLabelImage(info, HorizontalAlignment.Left, textStyle, "", Nothing, False, True)

        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    ''' <summary>
    ''' A left mouse press on the pane hands the current document to dragDokument.
    ''' </summary>
    Private Sub ClassVorschau_MouseLeftButtonDown(ByVal sender As Object, ByVal e As Input.MouseButtonEventArgs) Handles Me.MouseLeftButtonDown
        Try
            dragDokument(Me, actDokument)
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    ''' <summary>
    ''' With an application UI, the archive document itself is opened for editing. Without one, the
    ''' preview copy is opened.
    ''' </summary>
    Private Sub btnÖffnen_Click() Handles btnÖffnen.Click
        Try
            If actDokument Is Nothing Then Exit Sub

            If actApplikationUI Is Nothing Then
                openDokument(actDokumentDatei)
            Else
                actApplikationUI.actDokumentenBearbeitung.editArchivDokument(actDokument)
            End If
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    ''' <summary>
    ''' The filter comes from the preview file's extension, for example "html-Dateien|*.html". For a
    ''' Word or Excel file that was converted, this saves the HTML preview, not the original.
    ''' </summary>
    Private Sub btnSave_Click() Handles btnSave.Click
        Try
            If actDokumentDatei = "" Then Exit Sub

            Dim title As String = "Dokument speichern"
            Dim ext As String = elteTra.ModulDatei.getExtension(actDokumentDatei)
            Dim f As String = ext & "-Dateien|*." & ext

            Dim fNew As String = elteTra.ModulDialoge.DateiAuswahl(True, title, "", "", f, 0, True, Nothing)
            ' A cancelled dialog or a target equal to the source does nothing. Otherwise the copy
            ' overwrites an existing target.
            If fNew = "" Or fNew = actDokumentDatei Then Exit Sub

            elteTra.ModulDatei.copyFile(actDokumentDatei, fNew, True)

        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub


End Class
