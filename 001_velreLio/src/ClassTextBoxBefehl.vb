' Hosts the editor control for one text element. The editor is an editable combo box when the
' writable field has a non-empty selection list. Otherwise it is a date picker for date types, a
' password box for encrypted fields, or a plain text box. showDaten loads the element's value into
' the control with change events muted, and user edits set actChanged. save converts and validates
' the text and writes it back through doSetValue. save runs when keyboard focus leaves, on date or
' list selection changes, and before the optional command button on the right runs its action.
' With Option Compare Text, string comparisons and InStr below ignore case.
Option Compare Text

Imports System.Windows
Imports System.Windows.Controls
Imports elteTra
Imports dalteVio
Imports elteTra.ModulObjTypConst
Imports elteTra.ModulDatentypen
Imports dalteVio.ModulIBAN_BIC
Imports dalteVio.ModulListeSource
Imports elteTra.ModulDatentypenSystem

Public Class ClassTextBoxBefehl
    Inherits DockPanel

#Region "properties"
    'control objects
    Public WithEvents actTextelement As ClassTextelement
    ''' <summary>
    ''' Whichever control the constructor created; used for focus, borders, padding, tooltip and
    ''' layout. For the date picker this is the picker itself, while actTextBox points at the
    ''' picker's inner text box.
    ''' </summary>
    Public WithEvents actCtl As Control
    ''' <summary>
    ''' Set by the constructor only for a plain text box or to the date picker's inner text box, so
    ''' the zoom, selection and clipboard code below also serves date fields.
    ''' </summary>
    Public WithEvents actTextBox As TextBox = Nothing
    Public WithEvents actPassword As PasswordBox
    Public WithEvents actComboBoxStandard As ClassComboBox
    Public WithEvents actDateTimePicker As aBDateTimePicker

    'other objects
    Public actListeSource As ClassListeSource = Nothing
    ''' <summary>
    ''' Reset to False by showDaten and after a successful save; while False, save returns
    ''' immediately without touching the record.
    ''' </summary>
    Public actChanged As Boolean    'flag that the value of the textbox has been changed by the user (insert, delete a character; select another row in the combobox)

    'commmandbutton for processing
    Public WithEvents actBefehl As aBButton

    ''' <summary>
    ''' One-shot request: the next LayoutUpdated of actCtl moves focus to it and clears this flag.
    ''' </summary>
    Public setFocusOnLayoutUpdate As Boolean = False
    Public actMouseIsWithin As Boolean = False

    'flags for handling the events
    Private actIgnoreChanged As Boolean = False  'ignore changes of the value in the textbox
    ''' <summary>
    ''' Set when a mouse click focuses the text box under the SelectAll option; passed to
    ''' setMarkierung on GotFocus and then cleared.
    ''' </summary>
    Private actFlagKlick As Boolean = False
    ''' <summary>
    ''' Set when a click focuses the text box without the SelectAll option, so GotFocus leaves the
    ''' caret where the user clicked.
    ''' </summary>
    Private actIgnoreSetMarkierung As Boolean = False
    ''' <summary>
    ''' One-shot: when set, the next PreviewLostKeyboardFocus skips saving and clears the flag.
    ''' </summary>
    Public actIgnoreLostKeyboardFocus As Boolean = False

    ''' <summary>
    ''' Height last applied by initSize (element height minus one); SizeChanged compares against it
    ''' to skip redundant resizing.
    ''' </summary>
    Private actAktuelleHöhe As Double
#End Region

    ''' <summary>
    ''' Steps run in a fixed order: the control is created, then filled by showDaten, then the
    ''' button is made and sized. The button is added to Children before actCtl and docked right, so
    ''' actCtl, as the last child, fills the remaining width. initSize runs here only if the element
    ''' is already loaded; otherwise the SizeChanged handler sizes things later.
    ''' </summary>
    Public Sub New(ByVal textelement As ClassTextelement)
        MyBase.New()
        Try

            'get the properties
            actTextelement = textelement
            With actTextelement.actFormatierung

                Dim markierung As ClassTextStyle = .actApplikationUI.actStyleset.getTextStylex(ClassStyleSet.typTextStyles.styleSelectedAktiv)

                'create the control
                Dim listeDef As ClassAuswahllisteDef = .actAuswahllisteDef
                Dim schreibschutz As Boolean = actTextelement.getSchreibschutz

                ' A selection list is only used for writable fields; a read-only field always gets
                ' a plain control, even if it has a list.
                If listeDef IsNot Nothing And Not schreibschutz Then
                    actListeSource = listeDef.getListeSource(textelement.actRecord)
                    ' An empty list counts as no list, so the field falls back to the data-type
                    ' based control.
                    If actListeSource IsNot Nothing AndAlso actListeSource.Count = 0 Then actListeSource = Nothing
                End If

                If actListeSource Is Nothing Then
                    Select Case .actDatentyp
                        Case dbFeldTyp.typDatum, dbFeldTyp.typDatumUhrzeit
                            actDateTimePicker = New aBDateTimePicker
                            actDateTimePicker.IsReadOnly = schreibschutz
                            actDateTimePicker.AnzeigeFormat = getAnzeigeFormat(.actDatentyp)
                            ' The calendar button is as wide as one standard row is high, so it
                            ' appears square next to the text.
                            actDateTimePicker.actButton.Width = .actApplikationUI.actStyleset.actHöhe
                            actTextBox = actDateTimePicker.actTextBox
                            actCtl = actDateTimePicker

                        Case Else
                            ' PasswordBox has no IsReadOnly property, so write protection disables
                            ' it instead.
                            If .actVerschlüsselt Then
                                actPassword = New PasswordBox()
                                actPassword.IsEnabled = Not schreibschutz
                                actPassword.Background = Nothing
                                ' MaxLength is set only for a positive field length; otherwise the
                                ' control keeps its own default limit.
                                If .actFeldlänge > 0 Then actPassword.MaxLength = .actFeldlänge
                                actCtl = actPassword
                            Else
                                actTextBox = New TextBox()
                                actTextBox.IsReadOnly = schreibschutz
                                actTextBox.Background = Nothing
                                If .actFeldlänge > 0 Then actTextBox.MaxLength = .actFeldlänge
                                ' Memo fields and fields with line wrapping become multi-line
                                ' boxes that wrap, scroll vertically and accept Enter.
                                If .actDatentyp = dbFeldTyp.typMemo Or .actZeilenumbruch Then
                                    actTextBox.TextWrapping = TextWrapping.Wrap
                                    actTextBox.VerticalScrollBarVisibility = ScrollBarVisibility.Auto
                                    actTextBox.AcceptsReturn = True

                                End If
                                actCtl = actTextBox
                            End If
                    End Select
                Else
                    ' For a text field bound to a record, an uncoded placeholder list is swapped
                    ' for the selection built by createPlatzhalterAuswahl from that record.
                    If textelement.actRecord IsNot Nothing AndAlso .actDatentyp = dbFeldTyp.typText AndAlso actListeSource IsNot Nothing AndAlso actListeSource.actKodiert = False AndAlso actListeSource.isPlatzhalterListe Then
                        actListeSource = createPlatzhalterAuswahl(actListeSource, textelement.actRecord)
                    End If

                    ' The list items expose "info" for display and "wert" as the value; the box
                    ' stays editable so the user can also type text that isn't in the list.
                    actComboBoxStandard = New ClassComboBox(Me, True, .actAuswahllisteAutofilter)
                    actComboBoxStandard.Background = Nothing

                    actComboBoxStandard.DisplayMemberPath = "info"
                    actComboBoxStandard.SelectedValuePath = "wert"

                    actComboBoxStandard.ItemsSource = actListeSource
                    actComboBoxStandard.IsReadOnly = schreibschutz
                    actComboBoxStandard.IsEditable = True
                    actComboBoxStandard.BorderThickness = New Thickness(0)
                    actCtl = actComboBoxStandard
                End If

                actCtl.BorderThickness = New Thickness(0)
                actCtl.Padding = actTextelement.Padding

                ' Text-based controls get the zoom, and multi-line ones align to the top; all
                ' other controls are centred vertically.
                If actTextBox IsNot Nothing Then
                    'set the zoom
                    setTextboxZoom(actTextBox)


                    actTextBox.HorizontalContentAlignment = .actAusrichtung
                    If .actDatentyp = dbFeldTyp.typMemo Or .actZeilenumbruch Then
                        actTextBox.VerticalContentAlignment = VerticalAlignment.Top
                    Else
                        actTextBox.VerticalContentAlignment = VerticalAlignment.Center
                    End If
                Else
                    actCtl.HorizontalContentAlignment = .actAusrichtung
                    actCtl.VerticalContentAlignment = VerticalAlignment.Center
                End If

                If .actMenu IsNot Nothing Then
                    ' For the date picker, the menu goes onto the inner text box rather than onto
                    ' the picker as a whole.
                    If actTextBox IsNot Nothing Then
                        actTextBox.ContextMenu = .actMenu
                    Else
                        actCtl.ContextMenu = .actMenu
                    End If
                End If

                ' A tooltip is set only when one is defined, so an empty string never shows an
                ' empty tooltip.
                If .actTooltip <> "" Then
                    actCtl.ToolTip = .actTooltip
                End If

                'copy font format
                copyFontFormat(actTextelement, actCtl)

                'show the data
                showDaten()

                'Create the button
                setBefehl(.actBefehl)

                'set the size
                If actTextelement.IsLoaded Then initSize()

                'add the textbox to the panel
                Children.Add(actCtl)

            End With

        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' No button is created when there is no command, or when the command needs change rights and
    ''' the field is write-protected. The button height comes from the style's row height; initSize
    ''' later matches it to the element.
    ''' </summary>
    Public Sub setBefehl(ByVal befehl As ClassBefehl)
        Try

            If befehl Is Nothing OrElse (befehl.actÄnderungsrecht And actTextelement.getSchreibschutz) Then
                actBefehl = Nothing
            Else
                actBefehl = createBefehl(befehl.actBildIndex, actTextelement.actFormatierung.actApplikationUI.actStyleset.actHöhe, befehl.actInfo)
                SetDock(actBefehl, Dock.Right)
                Children.Add(actBefehl)
            End If

        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Only the read-only state of the existing control changes; the control type chosen in the
    ''' constructor stays. A field built read-only therefore keeps its plain control, without a
    ''' combo box, even after it becomes writable.
    ''' </summary>
    Public Sub setSchreibschutz(ByVal schreibschutz As Boolean)
        Try

            If actDateTimePicker IsNot Nothing Then actDateTimePicker.IsReadOnly = schreibschutz
            If actPassword IsNot Nothing Then actPassword.IsEnabled = Not schreibschutz
            If actTextBox IsNot Nothing Then actTextBox.IsReadOnly = schreibschutz

            If actComboBoxStandard IsNot Nothing Then actComboBoxStandard.IsReadOnly = schreibschutz

        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    Private Sub actTextelement_SizeChanged(sender As Object, e As System.Windows.SizeChangedEventArgs) Handles actTextelement.SizeChanged
        Try

            ' Resizing happens only when the new height differs from the last height applied by
            ' initSize.
            If actAktuelleHöhe = e.NewSize.Height Then Return

            'set the size
            initSize()

        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Sizes the combo box and buttons from the element's height. Example: ActualHeight 25 makes
    ''' the combo box and buttons 24 high. For a memo of 3 lines with a 20-unit row height,
    ''' MaxHeight becomes 59. At ActualHeight 100 the height of 99 is then capped at 59 for the
    ''' buttons.
    ''' </summary>
    Private Sub initSize()
        Try

            Dim höhe As Double = actTextelement.ActualHeight - 1
            ' Before layout, ActualHeight is 0; the method stops here, and the SizeChanged handler
            ' calls it again once a height exists.
            If höhe < 0 Then Return
            actAktuelleHöhe = höhe

            If actComboBoxStandard IsNot Nothing Then actComboBoxStandard.Height = höhe

            'set only the height if the element is higher than the standard height
            With actTextelement.actFormatierung
                If (.actDatentyp = dbFeldTyp.typMemo Or .actZeilenumbruch) And .actHöheInZeilen > 0 Then
                    ' The multi-line limit is lines × row height − 1, applied only when a line
                    ' count is configured.
                    If actTextBox IsNot Nothing Then actTextBox.MaxHeight = .actHöheInZeilen * .actApplikationUI.actStyleset.actHöhe - 1
                    If actPassword IsNot Nothing Then actPassword.MaxHeight = .actHöheInZeilen * .actApplikationUI.actStyleset.actHöhe - 1
                End If
            End With

            'höhe of the control
            höhe = actTextelement.ActualHeight
            If höhe = 0 Then höhe = actTextelement.actFormatierung.actApplikationUI.actStyleset.actHöhe
            höhe -= 1

            If actTextBox IsNot Nothing AndAlso höhe > actTextBox.MaxHeight AndAlso actTextBox.MaxHeight > 0 Then höhe = actTextBox.MaxHeight
            If actPassword IsNot Nothing AndAlso höhe > actPassword.MaxHeight AndAlso actPassword.MaxHeight > 0 Then höhe = actPassword.MaxHeight

            'höhe of datepicker- and befehl-button
            If actDateTimePicker IsNot Nothing Then actDateTimePicker.actButton.Height = höhe
            If actBefehl IsNot Nothing Then actBefehl.Height = höhe

        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Writes a value produced by a command into the text control and marks it changed. It doesn't
    ''' store the value; that happens on the next save, for example when focus leaves. Nothing is
    ''' written if beginEdit refuses editing, such as for records in another version.
    ''' </summary>
    Private Sub setText(ByVal text As String)
        Try

            'don't edit values of records in a different version
            If actTextelement.beginEdit = False Then Return

            If actTextBox IsNot Nothing Then
                actTextBox.Text = text
            ElseIf actPassword IsNot Nothing Then
                actPassword.Password = text
            End If

            actChanged = True

        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Runs the configured command. The pending edit is saved first so the command sees the current
    ''' value, and a failed save aborts. A Return inside the cases skips raiseBefehlAusgeführt,
    ''' while Exit Select still raises it. The Finally block always clears actNotHideOnLeave and
    ''' puts focus back on the control.
    ''' </summary>
    Private Sub actBefehl_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles actBefehl.Click
        Try

            'without focus the current value in the text could be obsolete
            If Not actCtl.IsKeyboardFocusWithin Then
                actCtl.Focus()
                If Not actCtl.IsKeyboardFocusWithin Then Return
            End If

            If save() = False Then Return


            actTextelement.actNotHideOnLeave = True
            With actTextelement.actFormatierung

                Dim befehl As ClassBefehl = .actBefehl
                ' Read after save, so the value already includes the user's latest typing.
                Dim value As String = actTextelement.getText

                Select Case befehl.actID
                    ' A non-empty value is opened directly. An empty value opens a file dialog
                    ' instead, and the chosen path is written back.
                    Case typBefehl.befehlDateiÖffnen
                        Dim wert As String = actTextelement.getText
                        If wert <> "" Then
                            openDokument(wert)
                        Else
                            wert = elteTra.ModulDialoge.DateiAuswahl(False, "Datei auswählen", "", "*.*", "")
                            If wert = "" Then Exit Select

                            setText(wert)
                        End If


                    Case typBefehl.befehlArchivDateiÖffnen
                        'open a document stored in the document management
                        Dim record As ClassObjektRecord = actTextelement.actRecord
                        ' Only works for records whose definition is a document; any other case
                        ' returns without raising the executed event.
                        If record Is Nothing Then Return

                        If record.actDefinition.isDokument = False Then Return

                        Dim dokument As ClassDokument = actTextelement.actFormatierung.actApplikationUI.actApplikation.actDokumentenVerwaltung.getDokument(record)
                        If dokument Is Nothing Then Return

                        actTextelement.actFormatierung.actApplikationUI.actDokumentenBearbeitung.editArchivDokument(dokument)


                    Case typBefehl.befehlOrdnerAuswahl
                        'choose a folder
                        Dim wert As String = getFolder(Window.GetWindow(actTextelement), .actBezeichnung & " auswählen", value)
                        If wert = "" Then Exit Select

                        setText(wert)


                    Case typBefehl.befehlDateiAuswahl
                        'choose a file
                        Dim wert As String = elteTra.ModulDialoge.DateiAuswahl(False, .actBezeichnung & " auswählen", cutName(value), "*.*", "Alle Dateien|*.*", , , Window.GetWindow(actTextelement))
                        If wert = "" Then Exit Select
                        setText(wert)


                    Case typBefehl.befehlTexteditor

                        ' When openTextEditor returns False, the method returns without writing
                        ' and without raising the executed event.
                        If openTextEditor(Window.GetWindow(Me), .actApplikationUI, value, .actBezeichnung, False, .actFeldlänge, .actIsRtfMemo) = False Then Return
                        setText(value)


                    Case typBefehl.befehlInternet
                        If value = "" Then Exit Select

                        'Internet address
                        If Left(value, 4) <> "http" And Left(value, 3) <> "ftp" Then
                            value = "http://" & value
                        End If
                        openDokument(value)


                    Case typBefehl.befehlEMail
                        If value = "" Then Exit Select

                        'EMail-address
                        openDokument("mailto:" & value)

                    Case typBefehl.befehlTelefon
                        'Telefonnummer wählen
                        If value = "" Then Exit Select
                        telefonNummerWählen(value)


                    ' The record's "typ" column decides the action by substring search, checked in
                    ' order: mail, then internet, then telefon. If none matches, nothing happens.
                    Case typBefehl.befehlKommunikation
                        Dim record As ClassObjektRecord = actTextelement.actRecord
                        If record Is Nothing Then Return

                        Dim typ As String = nzStr(record.getValue("typ"))

                        If InStr(typ, "mail") Then
                            'EMail-address
                            openDokument("mailto:" & value)

                        ElseIf InStr(typ, "internet") Then
                            'Internet address
                            If Left(value, 4) <> "http" And Left(value, 3) <> "ftp" Then
                                value = "http://" & value
                            End If
                            openDokument(value)
                        ElseIf InStr(typ, "telefon") Then
                            'Telefon-Nummer wählen
                            telefonNummerWählen(value)
                        End If

                    ' The TAPI form is opened with the application's actApplHilfeDatei value, or
                    ' an empty string without an application. Whatever actIDTapi holds afterwards
                    ' is written back.
                    Case typBefehl.befehlTapiTreiberWählen
                        'TAPI
                        Dim dllName As String
                        If .actApplikationUI.actApplikation Is Nothing Then
                            dllName = ""
                        Else
                            dllName = .actApplikationUI.actApplikation.actApplHilfeDatei
                        End If

                        Dim form As New FormularTAPITreiber(dllName, value)
                        openForm(form, Window.GetWindow(actTextelement))

                        setText(form.actIDTapi)


                    ' Uses the Windows Image Acquisition COM library. A message appears when no
                    ' devices are attached; otherwise the ID of the scanner chosen in the
                    ' selection dialog is stored.
                    Case typBefehl.befehlWIADeviceWählen
                        'Twain

                        Dim WiaDeviceManager As New WIA.DeviceManager
                        Dim WiaDialog As New WIA.CommonDialog

                        If WiaDeviceManager.DeviceInfos.Count = 0 Then
                            aBMsgBox("Es sind keine unterstützten Geräte angeschlossen!")
                            Exit Select
                        End If

                        Dim WiaDevice As WIA.Device = WiaDialog.ShowSelectDevice(WIA.WiaDeviceType.ScannerDeviceType, False, False)
                        If WiaDevice Is Nothing Then Exit Select
                        setText(WiaDevice.DeviceID)


                    Case typBefehl.befehlKennwortAnzeigen
                        ' Only administrators may see the value. Encrypted values are first
                        ' converted with konvertString, and an empty value shows no message.
                        If .actApplikationUI.actApplikation.actBenutzer.actIsAdmin = False Then
                            aBMsgBox("Sie besitzen nicht die notwendigen Rechte, um das Kennwort anzuzeigen!")
                            Exit Select
                        End If

                        If .actVerschlüsselt Then value = konvertString(value)


                        If value <> "" Then aBMsgBox("Das Kennwort lautet: " & value)


                    ' Needs a record and a bound property with an auto-value ID. If a value
                    ' already exists, the user must confirm replacing it, and answering No returns
                    ' without raising the executed event.
                    Case typBefehl.befehlNeuerAutoWert
                        'When a record to the table is added automatically insert a new ID (should work for ID auch as for other columns)
                        If actTextelement.actRecord Is Nothing Then Exit Select

                        Dim eigenschaft As ClassObjektEigenschaft = actTextelement.actRecord.actDefinition.findEigenschaft(.actGebundenAn, True)
                        If eigenschaft Is Nothing OrElse eigenschaft.actIDAutoValue = "" Then Exit Select

                        If value <> "" Then
                            If aBMsgBoxX("Soll der bestehende Wert durch einen neuen Auto-Wert ersetzt werden?", MessageBoxButton.YesNo, MessageBoxResult.Yes) = MessageBoxResult.No Then Return
                        End If
                        setText(nzStr(.actApplikationUI.actApplikation.getNextAutoValue(eigenschaft)))

                    Case typBefehl.befehlIBANBerechnen
                        ' Runs only for bank-connection objects in the application with the ID
                        ' checked here. Otherwise it returns early and raises nothing.
                        If actTextelement.actRecord.actDefinition.actIDObjekt <> ModulObjTypConst.IDObjektBankverbindungen Or .actApplikationUI.actApplikation.actApplIDApplikation <> "16" Then Return

                        'get the input values
                        Dim BLZ As String = nzStr(actTextelement.actRecord.getValue("BLZ"))
                        Dim Kontonummer As String = nzStr(actTextelement.actRecord.getValue("Kontonummer"))
                        Dim BIC As String = nzStr(actTextelement.actRecord.getValue("bic"))

                        'check inputs
                        If BLZ = "" Or Kontonummer = "" Then
                            aBMsgBox("Bitte geben Sie eine BLZ und eine Kontonummer ein!")
                            Return
                        End If

                        ' calcIban receives the record's BLZ, account number and BIC. The IBAN is
                        ' written only if one comes back, but the BIC is written back to the
                        ' record's "bic" column in every case.
                        value = calcIban(actProgrammDatenbank.actPrgDbInterface, BLZ, Kontonummer, .actApplikationUI.actApplikation.actApplIDApplikation, BIC, True)
                        If value <> "" Then setText(value)
                        actTextelement.actRecord.setValue("bic", BIC, True)

                    ' Does nothing, but still raises the executed event after the Select.
                    Case typBefehl.befehlKeiner

                    Case Else
                        aBMsgBox("Dieser Befehl wird nicht unterstützt")

                End Select
            End With

            actTextelement.raiseBefehlAusgeführt()

        Catch ex As Exception
            showError(ex)
        Finally
            actTextelement.actNotHideOnLeave = False
            actCtl.Focus()
        End Try
    End Sub

    ''' <summary>
    ''' Only clicks into an unfocused box matter. With the System/SelectAll option on, the click is
    ''' swallowed and focus is set in code, so GotFocus can select the text and the caret isn't
    ''' placed by the click. With the option off, GotFocus skips the selection logic.
    ''' </summary>
    Private Sub actTextBox_PreviewMouseLeftButtonDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles actTextBox.PreviewMouseLeftButtonDown
        Try

            If actTextBox.IsFocused Then Return

            Dim selectAll As Boolean = CBool(actOptionsAllgemein.getOption("System", "SelectAll", dbFeldTyp.typJaNein, False))
            If selectAll Then
                e.Handled = True
                actFlagKlick = True
                actTextBox.Focus()
            End If

            actIgnoreSetMarkierung = Not selectAll

        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Focus gained by keyboard reaches setMarkierung with klick False; both flags are cleared so
    ''' they apply to one focus change only.
    ''' </summary>
    Private Sub actTextBox_GotFocus(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles actTextBox.GotFocus
        Try
            If Not actIgnoreSetMarkierung Then setMarkierung(actTextBox, actFlagKlick)
            actIgnoreSetMarkierung = False
            actFlagKlick = False

        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' abbruch is passed by reference; setting it vetoes the date change when the record can't be
    ''' edited. Changes made in code while actIgnoreChanged is set are never vetoed.
    ''' </summary>
    Private Sub actDateTimePicker_previewSelectedDateChanged(ByRef abbruch As Boolean) Handles actDateTimePicker.previewSelectedDateChanged
        Try
            If actIgnoreChanged Then Return

            If Not actTextelement.beginEdit Then abbruch = True

        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' A date picked by the user is saved at once, rather than waiting for focus to leave.
    ''' </summary>
    Private Sub actDateTimePicker_SelectedDateChanged() Handles actDateTimePicker.SelectedDateChanged
        Try

            If actIgnoreChanged Then Return

            actChanged = True
            save()

        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' If editing can't begin, the previous selection is restored, or the selection cleared when
    ''' there was none. The guard flag keeps that restore from re-entering this handler. Otherwise
    ''' the choice is saved at once with invalid values allowed, so a failed conversion shows no
    ''' message.
    ''' </summary>
    Private Sub actComboBoxStandard_SelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles actComboBoxStandard.SelectionChanged
        Try

            If actIgnoreChanged Then Return

            If Not actTextelement.beginEdit Then

                actIgnoreChanged = True
                If e.RemovedItems.Count > 0 Then actComboBoxStandard.SelectedItem = e.RemovedItems(0) Else actComboBoxStandard.SelectedItem = Nothing
                actIgnoreChanged = False

                Return
            End If

            actChanged = True
            If actComboBoxStandard.SelectedItem IsNot Nothing Then save(True)

        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    Private Sub actCtl_LayoutUpdated(sender As Object, e As System.EventArgs) Handles actCtl.LayoutUpdated
        Try
            ' Focuses the control once, after a layout pass, when requested through
            ' setFocusOnLayoutUpdate.
            If Not setFocusOnLayoutUpdate Then Return
            setFocusOnLayoutUpdate = False

            actCtl.Focus()

        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Saving on focus loss keeps the record current. If save fails, marking the event handled
    ''' cancels the focus move, so the user stays in the field to correct it.
    ''' </summary>
    Private Sub actCtl_PreviewLostKeyboardFocus(sender As Object, e As System.Windows.Input.KeyboardFocusChangedEventArgs) Handles actCtl.PreviewLostKeyboardFocus
        Try
            If actIgnoreLostKeyboardFocus Then
                actIgnoreLostKeyboardFocus = False
                Return
            End If

            If save() = False Then
                e.Handled = True
                actCtl.Focus()
            End If

        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The guard flag is raised before filling, so the change handlers ignore these writes, and
    ''' actChanged is cleared afterwards. Coded lists select their item by value; uncoded lists,
    ''' text boxes and date pickers get the element's text or value.
    ''' </summary>
    Public Sub showDaten()
        actIgnoreChanged = True
        Try

            With actTextelement.actFormatierung

                Dim value As String = actTextelement.getText

                If actDateTimePicker IsNot Nothing Then
                    actDateTimePicker.SelectedDate = actTextelement.getValueX
                ElseIf actComboBoxStandard IsNot Nothing Then
                    If actListeSource.actKodiert Then
                        actComboBoxStandard.SelectedValue = actTextelement.getValueX
                    Else
                        actComboBoxStandard.Text = value
                    End If
                ElseIf actPassword IsNot Nothing Then
                    ' The real password is never loaded. A stored value shows as five spaces and
                    ' an empty one stays empty, and since actChanged is reset, the placeholder is
                    ' saved only if the user edits it.
                    If value <> "" Then value = "     "
                    actPassword.Password = value

                ElseIf actTextBox IsNot Nothing Then
                    actTextBox.Text = value
                End If
            End With
            actIgnoreChanged = False
            actChanged = False


        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    'Check the value in the textbox and change the value in the table if the table value differs from the textbox value.
    Public Function save(Optional ByVal ungültigeWerteZulässig As Boolean = False) As Boolean
        ' Returns True when nothing was edited or the value was stored, and False when validation
        ' fails; callers use False to keep focus or cancel a command. Because the result starts as
        ' True, an exception is reported and still yields True.
        Dim wert As Object = Nothing
        Dim changed As Boolean = False
        Dim neuerText As String = ""
        Dim fehler As Boolean = False

        save = True
        Try
            'change the value only, if the text has been changed
            If actChanged = False Then Return True

            With actTextelement.actFormatierung

                'get the new value from the combobox or the datepicker
                If actDateTimePicker IsNot Nothing Then

                    ' checkDate is run with the guard flag up, so any correction it writes into
                    ' the picker doesn't trigger SelectedDateChanged and save again.
                    actIgnoreChanged = True
                    Dim datumOk As Boolean = actDateTimePicker.checkDate(#1/1/1753#)
                    actIgnoreChanged = False
                    If datumOk = False Then
                        aBMsgBox("Ungültige Daten im Feld '{Info1}'", .actBezeichnung)
                        save = False
                        Return False
                    End If
                    ' For the date picker, changed stays False, so the date goes straight to
                    ' doSetValue without the min/max checks and raiseCheckWert.
                    wert = actDateTimePicker.SelectedDate

                ElseIf actComboBoxStandard IsNot Nothing Then
                    wert = getSelectedValue(actComboBoxStandard)
                    ' A coded list stores only the selected value. For an uncoded list, typed text
                    ' is used when no item is selected or the text differs from the selected
                    ' value.
                    If Not actListeSource.actKodiert AndAlso (wert Is Nothing OrElse nzStr(wert) <> actTextBox.Text) Then
                        changed = True
                        neuerText = actTextBox.Text
                    End If

                ElseIf actPassword IsNot Nothing Then
                    changed = True
                    ' The password is converted with konvertString before it is converted to a
                    ' value and stored.
                    neuerText = konvertString(actPassword.Password)
                ElseIf actTextBox IsNot Nothing Then
                    changed = True
                    neuerText = actTextBox.Text
                End If


                If changed Then

                    ' Time text is normalised by formatUhrzeit first, except when invalid values
                    ' are allowed.
                    If .actDatentyp = dbFeldTyp.typUhrzeit AndAlso Not ungültigeWerteZulässig Then neuerText = formatUhrzeit(neuerText)

                    'build the value from the text
                    If stringToData(neuerText, .actDatentyp, wert) Then
                        If .actDatentyp = dbFeldTyp.typDatum Or .actDatentyp = dbFeldTyp.typDatumUhrzeit Then
                            Dim datum As Date? = CType(wert, Date?)
                            If datum.HasValue AndAlso datum.Value < #1/1/1753# Then fehler = True
                        End If
                    Else
                        fehler = True
                    End If


                    'errors with the input
                    If fehler Then
                        ' With invalid values allowed, the method reports success but stores
                        ' nothing, and actChanged stays True. The value is therefore checked again
                        ' on the next save.
                        If ungültigeWerteZulässig Then
                            save = True
                        Else
                            aBMsgBox("Ungültige Daten im Feld '{Info1}'", .actBezeichnung)
                            save = False
                        End If
                        Exit Function
                    End If

                    'check min and max
                    If isNull(.actMinWert, .actDatentyp) = False Then
                        If compare(wert, .actMinWert, .actDatentyp) < 0 Then
                            aBMsgBox("Im Datenfeld '{Info1}' muss ein Wert größer oder gleich {Info2} eingegeben werden!", .actBezeichnung, dataToString(.actMinWert, .actDatentyp, True))
                            save = False
                            Return False
                        End If
                    End If

                    If isNull(.actMaxWert, .actDatentyp) = False Then
                        If compare(wert, .actMaxWert, .actDatentyp) > 0 Then
                            aBMsgBox("Im Datenfeld '{Info1}' muss ein Wert kleiner oder gleich {Info2} eingegeben werden!", .actBezeichnung, dataToString(.actMaxWert, .actDatentyp, True))
                            save = False
                            Return False
                        End If
                    End If

                    'raise the CheckWert Event
                    If Not actTextelement.raiseCheckWert(wert) Then
                        save = False
                        Return False
                    End If
                End If

                ' Reached with the picker's date, the selected list value or the converted text;
                ' clearing actChanged afterwards stops the same edit from being saved twice.
                actTextelement.doSetValue(wert)
                actChanged = False
            End With

        Catch ex As Exception
            showError(ex)
        End Try
    End Function

    ''' <summary>
    ''' With no selection, the whole text is selected first, so a copy always takes the full value.
    ''' </summary>
    Public Sub doCopy()
        Try
            If actTextBox Is Nothing Then Return
            If actTextBox.SelectedText.Length = 0 Then actTextBox.SelectAll()

            actTextBox.Copy()

        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    Public Sub doCut()
        Try
            If actTextBox Is Nothing Then Return
            ' Cut and paste change the value, so they need beginEdit to succeed; copy and undo
            ' don't check it.
            If actTextelement.beginEdit = False Then Return

            If actTextBox.SelectedText.Length = 0 Then actTextBox.SelectAll()
            actTextBox.Cut()

        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    Public Sub doPaste()
        Try
            If actTextBox Is Nothing Then Return
            If actTextelement.beginEdit = False Then Return

            actTextBox.Paste()

        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    Public Sub doUndo()
        Try

            If actTextBox Is Nothing Then Return
            If actTextBox.CanUndo = False Then Return
            actTextBox.Undo()

        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' One handler serves both the text box and the password box; writes made while
    ''' actIgnoreChanged is set are not counted as edits.
    ''' </summary>
    Private Sub actTextBox_TextChanged(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles actPassword.PasswordChanged, actTextBox.TextChanged
        Try
            If actIgnoreChanged Then Return
            actChanged = True

        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    Private Sub showHideBefehl(ByVal show As Boolean)
        Try
            ' Collapsed, rather than Hidden, gives the button's width back to the editing control
            ' in the DockPanel.
            If actBefehl IsNot Nothing Then actBefehl.Visibility = If(show, Visibility.Visible, Visibility.Collapsed)
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub
    Public Sub show()
        showHideBefehl(True)
    End Sub

    Public Sub hide()
        showHideBefehl(False)
    End Sub

End Class
