' Option Compare Text makes every string comparison below case-insensitive, including the
' binding-key match in actRecord_valueChanged and the empty-string checks. The code is a WPF label
' that shows one field value and edits it. The value is bound through
' actFormatierung.actGebundenAn to a record, or kept locally in actDatenUser when there is no
' record. Content switches between a plain display string and an editing control picked from the
' formatting: image, rich text, object combo box, color box, check box or command text box. Mouse
' and focus handlers turn the string into a text box and turn it back on leave, and dataToCtl
' refreshes whatever content is current. Record events are moved onto the dispatcher, and two
' flags stop the element's own writes from triggering a redundant refresh.
Option Compare Text

Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports dalteVio
Imports elteTra
Imports elteTra.ModulObjTypConst
Imports elteTra.ModulDatentypen
Imports System.Windows.Controls.Primitives
Imports velreLio.ModulControlAllgemein

Public Class ClassTextelement
    Inherits Label

    ''' <summary>
    ''' Raised from doSetValue when there is no record, and from doValueChanged when the record
    ''' reports a change to the bound field.
    ''' </summary>
    Public Event changedx()
    ''' <summary>
    ''' Handlers set abbruch to True to reject wert; raiseCheckWert returns the negation.
    ''' </summary>
    Public Event checkWert(ByVal wert As Object, ByRef abbruch As Boolean)
    Public Event befehlAusgeführt()

    ''' <summary>
    ''' Read by almost every member; it chooses the content type, binding key, default read-only
    ''' state, alignment and display format.
    ''' </summary>
    Public actFormatierung As ClassTextelementFormatierung
    ''' <summary>
    ''' Holds the value only while actRecord is Nothing; getValueX, getText and doSetValue use it in
    ''' place of the record.
    ''' </summary>
    Public actDatenUser As Object
    ''' <summary>
    ''' Nullable override: when it has a value, getSchreibschutz uses it in place of
    ''' actFormatierung.actSchreibschutz.
    ''' </summary>
    Public actUserSchreibschutz As Boolean?
    ''' <summary>
    ''' Declared WithEvents, so the recordBeforeUpdate, recordReload and valueChanged handlers below
    ''' follow whatever record is assigned here.
    ''' </summary>
    Public WithEvents actRecord As ClassObjektRecord
    ''' <summary>
    ''' When True, neither MouseLeave nor LostFocus removes or hides the command text box.
    ''' </summary>
    Public actNotHideOnLeave As Boolean = False
    ''' <summary>
    ''' When True, the command text box is created at start and only hidden on leave, instead of
    ''' being replaced by the display string.
    ''' </summary>
    Public actShowAlwaysControl As Boolean = False
    Private actPopup As Popup

    ''' <summary>
    ''' Set by beginEdit around actRecord.beginEdit so any recordReload raised during that call
    ''' skips the refresh.
    ''' </summary>
    Public actIgnoreReload As Boolean = False
    ''' <summary>
    ''' Set by doSetValue around its own setValue, so doValueChanged still raises changedx but skips
    ''' the refresh.
    ''' </summary>
    Private actIgnoreRecordChanged As Boolean = False

    Public Sub New(ByVal formatierung As ClassTextelementFormatierung,
                   ByVal zeile As ClassObjektRecord,
                   Optional ByVal datenUser As Object = Nothing,
                   Optional ByVal showAlwaysControl As Boolean = False,
                   Optional ByVal suchFeld As String = "")
        MyBase.New()

        Try
            actFormatierung = formatierung
            actDatenUser = datenUser
            actRecord = zeile

            ' Word-wrapped formats are always treated as always-control, so initContent builds a
            ' text box instead of a string for them.
            actShowAlwaysControl = showAlwaysControl Or formatierung.actZeilenumbruch

            Me.Padding = New Thickness(0)
            Me.Focusable = True
            setTextFormat(Me, actFormatierung.actAusrichtung, actFormatierung.actTextStyle)
            initContent()

        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    Public Sub free()
        Try
            ' Assigning Nothing to a WithEvents field detaches the record handlers, so a freed
            ' element stops reacting to record events.
            actRecord = Nothing

            ' Only the image element gets its own free call; other content types are left as they
            ' are.
            If Me.Content.GetType Is GetType(ClassImageTextElement) Then
                CType(Me.Content, ClassImageTextElement).free()
            End If

        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Example: actUserSchreibschutz = False with actFormatierung.actSchreibschutz = True gives
    ''' False, so the element is editable.
    ''' </summary>
    Public Function getSchreibschutz() As Boolean
        getSchreibschutz = False

        Try
            If actUserSchreibschutz IsNot Nothing Then
                getSchreibschutz = actUserSchreibschutz
            Else
                getSchreibschutz = actFormatierung.actSchreibschutz
            End If

        Catch ex As Exception
            showError(ex)
        End Try
    End Function

    ''' <summary>
    ''' Returns False when read-only, which makes PreviewKeyDown swallow the key. Returns True
    ''' without a record, and otherwise returns the record's own answer.
    ''' </summary>
    Public Function beginEdit() As Boolean
        beginEdit = False

        Try
            If getSchreibschutz() = True Then
            ElseIf actRecord Is Nothing Then
                beginEdit = True
            Else
                actIgnoreReload = True

                beginEdit = actRecord.beginEdit(True)

                actIgnoreReload = False
            End If

        Catch ex As Exception
            showError(ex)
        End Try
    End Function

    ''' <summary>
    ''' The explicit dataToCtl is needed because doSetValue suppresses the refresh that the record's
    ''' valueChanged would otherwise trigger.
    ''' </summary>
    Public Sub setValueX(ByVal wert As Object)
        Try
            doSetValue(wert)
            dataToCtl()
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Without a record the value is stored locally and changedx is raised. If the record is not in
    ''' edit status, a message is shown and the value is dropped. Otherwise the record is written
    ''' and its formulas are recalculated.
    ''' </summary>
    Public Sub doSetValue(ByVal wert As Object)
        Try
            If actRecord Is Nothing Then
                actDatenUser = wert
                RaiseEvent changedx()
            ElseIf actRecord.getEditStatus <> typEditStatus.edit Then
                aBMsgBox("Zeile ist nicht im Bearbeitungsmodus", "", "", "", False, MessageBoxImage.None, False)
            Else
                actIgnoreRecordChanged = True
                actRecord.setValue(actFormatierung.actGebundenAn, wert)
                actIgnoreRecordChanged = False
                ' Runs after the flag is reset, so change events caused by the recalculation
                ' refresh the control normally.
                actRecord.recalcFormeln(actFormatierung.actGebundenAn)
            End If

        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the record's value for the bound field, or the local actDatenUser when there is no
    ''' record.
    ''' </summary>
    Public Function getValueX() As Object
        getValueX = Nothing

        Try
            If actRecord Is Nothing Then
                getValueX = actDatenUser
            Else
                getValueX = actRecord.getValue(actFormatierung.actGebundenAn)
            End If

        Catch ex As Exception
            showError(ex)
        End Try
    End Function

    ''' <summary>
    ''' Without a record, the formatting turns actDatenUser into text; with a record, the record
    ''' formats the bound field. jahreAnzeigen is passed through unchanged in both cases.
    ''' </summary>
    Public Function getText(Optional ByVal jahreAnzeigen As Boolean = False) As String
        getText = ""

        Try
            If actRecord Is Nothing Then
                getText = actFormatierung.dataToText(actDatenUser, jahreAnzeigen)
            Else
                getText = actRecord.getText(actFormatierung.actGebundenAn, jahreAnzeigen)
            End If

        Catch ex As Exception
            showError(ex)
        End Try
    End Function

    ''' <summary>
    ''' Measures the currently shown text with the control that carries its font, and returns 0 when
    ''' no measuring control is found. An image element yields 0, and a check box is measured with
    ''' empty text.
    ''' </summary>
    Public Function getTextDx() As Double
        Dim ctl As Control = Nothing
        Dim txt As String = ""

        getTextDx = 0

        Try
            If Me.Content.GetType Is GetType(String) Then

                ctl = Me
                txt = nzStr(Me.Content)
            ElseIf Me.Content.GetType Is GetType(ClassTextBoxBefehl) Then
                Dim txtCtl As TextBox = CType(Me.Content, ClassTextBoxBefehl).actTextBox
                ' The command box may not have an inner TextBox; the width then stays 0.
                If txtCtl Is Nothing Then Exit Function

                ctl = txtCtl
                txt = txtCtl.Text
            ElseIf Me.Content.GetType Is GetType(ClassObjektComboBox) Then
                Dim wrgCtl As TextBox = CType(Me.Content, ClassObjektComboBox).actTextBox
                ctl = wrgCtl
                txt = wrgCtl.Text
            ElseIf Me.Content.GetType Is GetType(ClassImageTextElement) Then
            ElseIf Me.Content.GetType Is GetType(ClassCheckBox) Then
                ctl = CType(Me.Content, ClassCheckBox)
                txt = ""
            ElseIf Me.Content.GetType Is GetType(ClassRichTextBox) Then
                Dim rtfCtl As ClassRichTextBox = CType(Me.Content, ClassRichTextBox)
                ctl = rtfCtl
                txt = asciiOrRtfToString(docToRtf(rtfCtl.Document))
            End If

            If ctl Is Nothing Then Exit Function

            getTextDx = getTextWidth(ctl, txt)

        Catch ex As Exception
            showError(ex)
        End Try
    End Function

    ''' <summary>
    ''' Branches are tested in a fixed order: an explicit ctl, then image, rich-text memo, selection
    ''' list, color-choice command, yes/no check box, and finally string or text box.
    ''' setSchreibschutzControl repeats this same order for its casts.
    ''' </summary>
    Public Sub initContent(Optional ByVal ctl As FrameworkElement = Nothing)
        Try
            If ctl IsNot Nothing Then
                Me.Padding = New Thickness(0)
                Me.Content = ctl
            ElseIf actFormatierung.actIsImage Then
                Me.HorizontalContentAlignment = HorizontalAlignment.Stretch
                Me.VerticalContentAlignment = VerticalAlignment.Stretch

                Me.Content = New ClassImageTextElement(Me)
            ElseIf actFormatierung.actDatentyp = dbFeldTyp.typMemo And actFormatierung.actIsRtfMemo Then
                Me.VerticalContentAlignment = VerticalAlignment.Stretch

                Me.Content = New ClassRichTextBox(Me)
            ElseIf actFormatierung.actAuswahllisteDef IsNot Nothing _
                 AndAlso ((actFormatierung.actAuswahllisteDef.actIDObjekt <> "") _
                          OrElse ((actFormatierung.actAuswahllisteDef.actObjektFeld <> ""))) Then

                Me.HorizontalContentAlignment = HorizontalAlignment.Stretch
                Me.Content = New ClassObjektComboBox(Me)
            ElseIf actFormatierung.actBefehl IsNot Nothing _
               AndAlso actFormatierung.actBefehl.actID = typBefehl.befehlFarbeAuswählen Then

                Me.HorizontalContentAlignment = HorizontalAlignment.Stretch
                Me.Content = New ClassColorBox(Me)
            Else
                Select Case actFormatierung.actDatentyp
                    Case dbFeldTyp.typJaNein
                        ' Left-aligned check boxes stretch across the cell; any other alignment is
                        ' passed to the content unchanged.
                        If actFormatierung.actAusrichtung = HorizontalAlignment.Left Then
                            Me.HorizontalContentAlignment = HorizontalAlignment.Stretch
                        Else
                            Me.HorizontalContentAlignment = actFormatierung.actAusrichtung
                        End If

                        Me.VerticalContentAlignment = VerticalAlignment.Center
                        Me.Content = New ClassCheckBox(Me)
                    Case Else
                        If actFormatierung.actZeilenumbruch Then
                            Me.VerticalContentAlignment = VerticalAlignment.Top
                        Else
                            Me.VerticalContentAlignment = VerticalAlignment.Center
                        End If

                        ' Always-control elements start with the editing text box; all others
                        ' start with the read-only display string.
                        If actShowAlwaysControl Then
                            showTextBoxBefehl()
                        Else
                            showText()
                        End If
                End Select
            End If

        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Replaces the content with the display string. Memo or wrapped text is top-aligned, and 2
    ''' units of padding are added left and right.
    ''' </summary>
    Public Sub showText()
        Try
            ' Memo content is top-aligned even without word wrap, unlike initContent, which checks
            ' only actZeilenumbruch.
            If actFormatierung.actZeilenumbruch Or actFormatierung.actDatentyp = dbFeldTyp.typMemo Then
                Me.VerticalContentAlignment = VerticalAlignment.Top
            Else
                Me.VerticalContentAlignment = VerticalAlignment.Center
            End If

            Me.HorizontalContentAlignment = actFormatierung.actAusrichtung
            Me.Padding = New Thickness(2, 0, 2, 0)
            Me.Content = getAnzeigeText()
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Creates a new command text box on every call and makes it the content. It returns Nothing if
    ''' that fails, which the mouse and focus handlers check for.
    ''' </summary>
    Public Function showTextBoxBefehl() As ClassTextBoxBefehl
        showTextBoxBefehl = Nothing

        Try
            Me.HorizontalContentAlignment = HorizontalAlignment.Stretch
            Me.Padding = New Thickness(0)

            showTextBoxBefehl = New ClassTextBoxBefehl(Me)
            Me.Content = showTextBoxBefehl

        Catch ex As Exception
            showError(ex)
            Return showTextBoxBefehl
        End Try
    End Function

    ''' <summary>
    ''' Passing Nothing clears the override and applies the formatting's flag to the control, so
    ''' getSchreibschutz falls back to the formatting as well.
    ''' </summary>
    Public Sub setUserSchreibschutz(ByVal schreibschutz As Boolean?)
        Try
            actUserSchreibschutz = schreibschutz

            If schreibschutz Is Nothing Then
                schreibschutz = actFormatierung.actSchreibschutz
            End If

            setSchreibschutzControl(schreibschutz)
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Writes into actFormatierung rather than the override, so getSchreibschutz still prefers
    ''' actUserSchreibschutz when that has a value.
    ''' </summary>
    Public Sub setSchreibschutz(ByVal schreibschutz As Boolean)
        Try
            actFormatierung.actSchreibschutz = schreibschutz
            setSchreibschutzControl(schreibschutz)

        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Casts Content to the type initContent created for the same formatting. Image and color-box
    ''' content are left untouched. For a string display, a text box is built only in always-control
    ''' mode; otherwise read-only status is enforced by beginEdit on key presses.
    ''' </summary>
    Private Sub setSchreibschutzControl(ByVal schreibschutz As Boolean)
        Try
            If actFormatierung.actIsImage Then
            ElseIf actFormatierung.actDatentyp = dbFeldTyp.typMemo And actFormatierung.actIsRtfMemo Then
                CType(Me.Content, ClassRichTextBox).IsReadOnly = schreibschutz
            ElseIf actFormatierung.actAuswahllisteDef IsNot Nothing _
                 AndAlso ((actFormatierung.actAuswahllisteDef.actIDObjekt <> "") _
                          OrElse ((actFormatierung.actAuswahllisteDef.actObjektFeld <> ""))) Then
                CType(Me.Content, ClassObjektComboBox).schreibschutz = schreibschutz
            ElseIf actFormatierung.actBefehl IsNot Nothing _
               AndAlso actFormatierung.actBefehl.actID = typBefehl.befehlFarbeAuswählen Then
            Else
                Select Case actFormatierung.actDatentyp
                    Case dbFeldTyp.typJaNein
                        CType(Me.Content, ClassCheckBox).IsEnabled = Not schreibschutz
                    Case Else
                        If Me.Content.GetType Is GetType(ClassTextBoxBefehl) Then
                            CType(Me.Content, ClassTextBoxBefehl).setSchreibschutz(schreibschutz)
                        ElseIf actShowAlwaysControl Then
                            showTextBoxBefehl()
                        End If
                End Select
            End If

        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Hovering turns the display string into the text box. actMouseIsWithin tells LostFocus to
    ''' keep the box while the pointer is over it.
    ''' </summary>
    Private Sub classTextelement_MouseEnter(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles Me.MouseEnter
        Try
            Dim txtBox As ClassTextBoxBefehl

            If Me.Content.GetType Is GetType(String) Then
                txtBox = showTextBoxBefehl()
            ElseIf Me.Content.GetType Is GetType(ClassTextBoxBefehl) Then
                txtBox = CType(Me.Content, ClassTextBoxBefehl)
            Else
                txtBox = Nothing
            End If

            If txtBox Is Nothing Then Exit Sub
            txtBox.actMouseIsWithin = True
            txtBox.show()
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' A newly created box is not yet laid out, so its focus is requested for the next layout
    ''' update. Existing content gets focus forwarded to its inner control through doSetFocus.
    ''' </summary>
    Private Sub ClassTextelement_GotFocus(sender As Object, e As System.Windows.RoutedEventArgs) Handles Me.GotFocus
        Dim txtBox As ClassTextBoxBefehl = Nothing

        Try
            If Me.Content.GetType Is GetType(String) Then
                txtBox = showTextBoxBefehl()
                If txtBox Is Nothing Then Exit Sub

                txtBox.setFocusOnLayoutUpdate = True
            Else
                doSetFocus()

                If Me.Content.GetType Is GetType(ClassTextBoxBefehl) Then
                    txtBox = CType(Me.Content, ClassTextBoxBefehl)
                End If
            End If

            If txtBox IsNot Nothing Then
                txtBox.show()
            End If
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Reverts only when keyboard focus is not inside the element, its text box or its password
    ''' box, so leaving with the mouse while typing keeps the editor.
    ''' </summary>
    Private Sub classTextelement_MouseLeave(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles Me.MouseLeave
        Try
            If Me.Content.GetType IsNot GetType(ClassTextBoxBefehl) Then Exit Sub

            Dim txtBox As ClassTextBoxBefehl = CType(Me.Content, ClassTextBoxBefehl)
            txtBox.actMouseIsWithin = False

            If actNotHideOnLeave Then Exit Sub

            If Me.IsKeyboardFocusWithin() = False _
            AndAlso (txtBox.actTextBox Is Nothing OrElse (txtBox.actTextBox.IsFocused = False)) _
            AndAlso (txtBox.actPassword Is Nothing OrElse (txtBox.actPassword.IsFocused = False)) Then
                If actShowAlwaysControl Then
                    txtBox.hide()
                Else
                    showText()
                End If
            End If
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The history popup is closed on every focus loss, before any of the early exits.
    ''' </summary>
    Private Sub ClassTextelement_LostFocus(sender As Object, e As System.Windows.RoutedEventArgs) Handles Me.LostFocus
        Try
            hidePopup()

            If Me.Content.GetType IsNot GetType(ClassTextBoxBefehl) Then Exit Sub
            Dim txtBox As ClassTextBoxBefehl = CType(Me.Content, ClassTextBoxBefehl)
            If txtBox Is Nothing Then Exit Sub
            If actNotHideOnLeave Then Exit Sub

            ' Focus may have moved into the box's own child controls, or the pointer may still be
            ' over it; in both cases the editor stays.
            If (txtBox.actMouseIsWithin = True) _
                OrElse (txtBox.IsKeyboardFocusWithin = True) Then Exit Sub

            If actShowAlwaysControl Then
                txtBox.hide()
            Else
                showText()
            End If

        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Non-empty encrypted values are masked with a fixed dot string, while an empty value stays
    ''' empty, so the mask does not hide whether a value exists. checkLabelText is applied last.
    ''' </summary>
    Public Function getAnzeigeText() As String
        getAnzeigeText = ""

        Try
            Dim wert = getValueX()
            getAnzeigeText = getText(actFormatierung.actAlterAnzeigen)

            If actFormatierung.actVerschlüsselt And getAnzeigeText <> "" Then
                getAnzeigeText = "●●●●●"
            End If

            getAnzeigeText = checkLabelText(getAnzeigeText)

        Catch ex As Exception
            showError(ex)
        End Try
    End Function

    ''' <summary>
    ''' Picks the inner control that should receive focus for the current content type.
    ''' </summary>
    Private Sub doSetFocus()
        Dim ctl As FrameworkElement = Nothing
        Try
            If (Me.Content.GetType Is GetType(ClassImageTextElement)) _
                OrElse (Me.Content.GetType Is GetType(ClassCheckBox)) _
                OrElse (Me.Content.GetType Is GetType(ClassColorBox)) _
                OrElse (Me.Content.GetType Is GetType(ClassRichTextBox)) Then
                ctl = CType(Me.Content, FrameworkElement)
            ElseIf Me.Content.GetType Is GetType(ClassObjektComboBox) Then
                ctl = CType(Me.Content, ClassObjektComboBox).actTextBox
            ElseIf Me.Content.GetType Is GetType(ClassTextBoxBefehl) Then
                ctl = CType(Me.Content, ClassTextBoxBefehl).actCtl
            End If

            If ctl Is Nothing Then Exit Sub
            ' Skipping when focus is already inside keeps focus on a child that already has it.
            If ctl.IsKeyboardFocusWithin Then Exit Sub

            ctl.Focus()
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the inner editing control, or Nothing while the content is the display string.
    ''' </summary>
    Public Function getControl() As FrameworkElement
        getControl = Nothing

        Try
            If Me.Content.GetType Is GetType(ClassTextBoxBefehl) Then
                getControl = CType(Me.Content, ClassTextBoxBefehl).actCtl
            ElseIf Me.Content.GetType IsNot GetType(String) Then
                getControl = CType(Me.Content, FrameworkElement)
            End If

        Catch ex As Exception
            showError(ex)
        End Try
    End Function

    ''' <summary>
    ''' Each content type reloads its own data; a display string is rebuilt from getAnzeigeText.
    ''' </summary>
    Protected Sub dataToCtl()
        Try
            If Me.Content Is Nothing Then

            ElseIf Me.Content.GetType Is GetType(ClassColorBox) Then
                CType(Me.Content, ClassColorBox).showDaten()
            ElseIf Me.Content.GetType Is GetType(ClassImageTextElement) Then
                CType(Me.Content, ClassImageTextElement).showDaten()
            ElseIf Me.Content.GetType Is GetType(ClassCheckBox) Then
                CType(Me.Content, ClassCheckBox).showDaten()
            ElseIf Me.Content.GetType Is GetType(ClassRichTextBox) Then
                CType(Me.Content, ClassRichTextBox).showDaten()
            ElseIf Me.Content.GetType Is GetType(ClassObjektComboBox) Then
                CType(Me.Content, ClassObjektComboBox).showDaten()
            ElseIf Me.Content.GetType Is GetType(ClassTextBoxBefehl) Then
                CType(Me.Content, ClassTextBoxBefehl).showDaten()
            ElseIf Me.Content.GetType Is GetType(String) Then
                Me.Content = getAnzeigeText()
            End If

        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Commits pending editor input. The combo box's handleLost counts as success either way, so
    ''' False comes only from a failed rich-text or text-box save or from an exception.
    ''' </summary>
    Public Function save() As Boolean
        save = False

        Try
            If Me.Content.GetType Is GetType(ClassObjektComboBox) Then
                Dim cbo As ClassObjektComboBox = CType(Me.Content, ClassObjektComboBox)
                cbo.handleLost()
            ElseIf Me.Content.GetType Is GetType(ClassRichTextBox) Then
                Dim editor As ClassRichTextBox = CType(Me.Content, ClassRichTextBox)
                If editor.save() = False Then Exit Function
            ElseIf Me.Content.GetType Is GetType(ClassTextBoxBefehl) Then
                Dim editor As ClassTextBoxBefehl = CType(Me.Content, ClassTextBoxBefehl)
                If editor.save(False) = False Then Exit Function
            End If

            save = True

        Catch ex As Exception
            showError(ex)
        End Try
    End Function

    ''' <summary>
    ''' The ByRef parameter lets doSave report an abort through the argument array passed to
    ''' Dispatcher.Invoke.
    ''' </summary>
    Public Delegate Sub doSaveCallback(ByRef abbruch As Boolean)
    Private Sub actRecord_recordBeforeUpdate(ByRef abbruch As Boolean) Handles actRecord.recordBeforeUpdate
        Dim param(0) As Object

        Try
            param(0) = False
            Dim d As New doSaveCallback(AddressOf doSave)
            ' Dispatcher.Invoke runs doSave synchronously on the element's UI thread, so the
            ' editor contents are committed before the record update continues.
            Me.Dispatcher.Invoke(d, param)

            ' param(0) starts as False, so the update proceeds unless doSave reports a failed
            ' save.
            abbruch = CType(param(0), Boolean)
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Sets abbruch to True when save fails; an exception leaves it False.
    ''' </summary>
    Private Sub doSave(ByRef abbruch As Boolean)
        abbruch = False

        Try
            abbruch = Not save()
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Skipped while beginEdit is running. Otherwise BeginInvoke queues the refresh asynchronously
    ''' instead of blocking the record's caller.
    ''' </summary>
    Private Sub actZeile_recordReload() Handles actRecord.recordReload
        Try
            If actIgnoreReload Then Exit Sub

            Me.Dispatcher.BeginInvoke(New Action(AddressOf dataToCtl))
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    Private Sub actRecord_valueChanged(ByVal eigenschaft As ClassObjektEigenschaft) Handles actRecord.valueChanged
        Try
            ' Only changes to this element's bound field count; other fields of the same record
            ' are ignored.
            If eigenschaft.actGebundenAn <> actFormatierung.actGebundenAn Then Exit Sub

            Me.Dispatcher.Invoke(New Action(AddressOf doValueChanged))
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' changedx is raised even when the refresh is suppressed by doSetValue's own write.
    ''' </summary>
    Public Sub doValueChanged()
        Try
            If actIgnoreRecordChanged = False Then dataToCtl()
            RaiseEvent changedx()
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub


    ''' <summary>
    ''' The combo box and image element support copy; cut, paste and undo are limited to rich text
    ''' and the command text box.
    ''' </summary>
    Public Sub copy()
        Try
            If Me.Content.GetType Is GetType(ClassRichTextBox) Then
                CType(Me.Content, ClassRichTextBox).doCopy()
            ElseIf Me.Content.GetType Is GetType(ClassTextBoxBefehl) Then
                CType(Me.Content, ClassTextBoxBefehl).doCopy()
            ElseIf Me.Content.GetType Is GetType(ClassObjektComboBox) Then
                CType(Me.Content, ClassObjektComboBox).doCopy()
            ElseIf Me.Content.GetType Is GetType(ClassImageTextElement) Then
                CType(Me.Content, ClassImageTextElement).doCopy()
            End If

        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    Public Sub cut()
        Try
            If Me.Content.GetType Is GetType(ClassRichTextBox) Then
                CType(Me.Content, ClassRichTextBox).doCut()
            ElseIf Me.Content.GetType Is GetType(ClassTextBoxBefehl) Then
                CType(Me.Content, ClassTextBoxBefehl).doCut()
            End If

        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Acts only when the clipboard holds text, HTML or RTF. zielformatierungBeibehalten matters
    ''' only for rich text.
    ''' </summary>
    Public Sub paste(Optional ByVal zielformatierungBeibehalten As Boolean = False)
        Try
            Dim clpBrd As IDataObject = Clipboard.GetDataObject()

            If clpBrd.GetDataPresent(DataFormats.Text) Or _
               clpBrd.GetDataPresent(DataFormats.Html) Or _
               clpBrd.GetDataPresent(DataFormats.Rtf) Then
                If Me.Content.GetType Is GetType(ClassRichTextBox) Then
                    CType(Me.Content, ClassRichTextBox).doPaste(zielformatierungBeibehalten)
                ElseIf Me.Content.GetType Is GetType(ClassTextBoxBefehl) Then
                    CType(Me.Content, ClassTextBoxBefehl).doPaste()
                End If
            End If

        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    Public Sub undo()
        Try
            If Me.Content.GetType Is GetType(ClassRichTextBox) Then
                CType(Me.Content, ClassRichTextBox).doUndo()
            ElseIf Me.Content.GetType Is GetType(ClassTextBoxBefehl) Then
                CType(Me.Content, ClassTextBoxBefehl).doUndo()
            End If

        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

#Region "KeyBoard"
    Private Sub ClassTextelement_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles Me.KeyDown
        Try
            Select Case e.Key
                ' F5 forces formula recalculation for the bound field; there is nothing to
                ' recalculate without a record.
                Case Key.F5
                    If actRecord Is Nothing Then Exit Sub
                    actRecord.recalcFormeln(actFormatierung.actGebundenAn, True)
            End Select
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' In preview, Tab and Enter move focus to the next element, or the previous one with Shift,
    ''' within the record control or else the window. Most other keys pass only if editing can
    ''' begin.
    ''' </summary>
    Private Sub ClassTextelement_PreviewKeyDown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles Me.PreviewKeyDown
        Dim akt As FrameworkElement
        Dim naechstesElement As ClassTextelement
        Dim isShiftPressed As Boolean

        Try
            Select Case e.Key
                    Case Key.Tab, Key.Enter
                        akt = getRecordControl(Me)
                        If akt Is Nothing Then akt = Window.GetWindow(Me)

                        ' Rich text, Enter in wrapped text and a wildcard combo box keep these
                        ' keys for their own use, for example to insert a line break.
                        If Me.Content.GetType Is GetType(ClassRichTextBox) Then Exit Sub
                        If actFormatierung.actZeilenumbruch = True AndAlso e.Key = Key.Enter Then Exit Sub

                        If Me.Content.GetType Is GetType(ClassObjektComboBox) _
                           AndAlso CType(Me.Content, ClassObjektComboBox).isWildcard() Then Exit Sub

                        ' The test is for equality, so Shift+Ctrl+Tab does not count as a backward
                        ' move.
                        isShiftPressed = Keyboard.Modifiers = ModifierKeys.Shift

                        naechstesElement = getNextPrev(akt, Me, isShiftPressed)
                        ' When nothing follows the current element, the search starts over from
                        ' the beginning, so focus wraps around.
                        If naechstesElement Is Nothing Then naechstesElement = getNextPrev(akt, Nothing, isShiftPressed)

                        ' If the only candidate is the element itself, the key is not marked
                        ' handled and passes on.
                        If naechstesElement IsNot Nothing AndAlso naechstesElement IsNot Me Then
                            e.Handled = True
                            naechstesElement.Focus()
                        End If
                    ' Navigation and modifier keys pass through without starting an edit.
                    Case Key.Escape, Key.Left, Key.Up, Key.Right, Key.Down, Key.LeftShift, Key.RightShift, Key.LeftCtrl, Key.RightCtrl, Key.LeftAlt, Key.RightAlt

                    Case Key.C
                        ' Example: a read-only element gets Ctrl+C, so copy runs here; beginEdit
                        ' then returns False and the key is marked handled.
                        If getSchreibschutz() = True AndAlso (Keyboard.Modifiers And ModifierKeys.Control) = ModifierKeys.Control Then
                            copy()
                        End If

                        If beginEdit() = False Then
                            e.Handled = True
                        End If
                    ' Any other key has to start an edit first; a read-only or refused edit
                    ' swallows the key.
                    Case Else
                        If beginEdit() = False Then
                            e.Handled = True
                        End If
            End Select
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub
#End Region

    ''' <summary>
    ''' True means the value is accepted. It also stays True if a handler throws, because the
    ''' initial value is kept.
    ''' </summary>
    Public Function raiseCheckWert(ByVal wert As Object) As Boolean
        Dim abbruch As Boolean = False

        raiseCheckWert = True

        Try
            RaiseEvent checkWert(wert, abbruch)
            raiseCheckWert = Not abbruch
        Catch ex As Exception
            showError(ex)
        End Try
    End Function


    Public Sub raiseBefehlAusgeführt()
        Try
            RaiseEvent befehlAusgeführt()

        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' A non-transparent background color from the formatting wins; otherwise the text style's
    ''' brush is used.
    ''' </summary>
    Public Sub setTextelementBackground()
        Try
            If isEqualColor(actFormatierung.actHintergrundFarbe, Colors.Transparent) = False Then
                Me.Background = New SolidColorBrush(actFormatierung.actHintergrundFarbe)
            Else
                Me.Background = actFormatierung.actTextStyle.actBackgroundBrush
            End If

        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The popup is stored so that hidePopup, and through it LostFocus, can close it later.
    ''' </summary>
    Public Sub showFeldHistorie()
        Try
            If actRecord Is Nothing Then Exit Sub

            Dim cc As New ClassProtokoll(actFormatierung.actApplikationUI, actRecord, Nothing, actFormatierung.actGebundenAn)
            actPopup = doShowPopup(cc, Me)

        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Does nothing when no popup is open; otherwise it closes the popup and drops the reference.
    ''' </summary>
    Public Sub hidePopup()
        Try
            If actPopup Is Nothing Then Exit Sub

            actPopup.IsOpen = False
            actPopup = Nothing

        Catch ex As Exception
            showError(ex)
        End Try
    End Sub
End Class
