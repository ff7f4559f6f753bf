' A WPF user control for editing a nullable date and time, made of a text box, a button and a
' popup calendar. Typed text is checked by checkDate on Enter or when the text box loses focus,
' and a calendar pick goes through actKalender_SelectedDatesChanged. Both paths end in the
' SelectedDate setter, which is the only code that writes actSelectedDate. The setter raises the
' cancellable preview event, refreshes the text and raises SelectedDateChanged. Focus is steered
' into the text box, and the button appears on mouse hover unless the control is read-only.
Option Compare Text

Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports elteTra

''' <summary>
''' Designers use SelectedDateChanged as the control's default event.
''' </summary>
<System.ComponentModel.DefaultEvent("SelectedDateChanged")>
Public Class aBDateTimePicker

    Event SelectedDateChanged()

    ''' <summary>
    ''' Handlers set abbruch to True to veto a change. It is raised before either the text or the
    ''' stored value changes.
    ''' </summary>
    Event previewSelectedDateChanged(ByRef abbruch As Boolean)

    ''' <summary>
    ''' Setting abbruch to True marks the button's mouse-down as handled, so the click never arrives
    ''' and the popup stays closed.
    ''' </summary>
    Event previewCalendarOpened(ByRef abbruch As Boolean)

    Event CalendarClosed()



    ''' <summary>
    ''' actAnzeigeFormat is the format string that setDateTimeText passes to Format.
    ''' actGültigkeitsMeldung is shown whenever checkDate moves a typed date onto a calendar bound.
    ''' </summary>
    Private actSelectedDate As DateTime? = Nothing, actAnzeigeFormat As String = ModulDatentypen.getAnzeigeFormat(ModulDatentypen.dbFeldTyp.typDatumUhrzeit),
                                                        actGültigkeitsMeldung As String = "Das angegebene Datum liegt außerhalb des erlaubten Bereichs!"

    ''' <summary>
    ''' GotFocus sets this flag when the text box cannot be focused yet. The next LayoutUpdated of
    ''' the text box consumes it once.
    ''' </summary>
    Private actSetFocusOnLayoutUpdated As Boolean = False

    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' This is the raw text, which can differ from SelectedDate while the user types, until
    ''' checkDate runs.
    ''' </summary>
    ReadOnly Property text As String
        Get
            Return actTextBox.Text
        End Get
    End Property

    Property IsReadOnly As Boolean
        Get
            Return actTextBox.IsReadOnly
        End Get
        Set(ByVal [readOnly] As Boolean)
            actTextBox.IsReadOnly = [readOnly]
            ' A read-only control hides the button so the calendar cannot be opened.
            actButton.Visibility = If([readOnly], Visibility.Collapsed, Visibility.Visible)
        End Set
    End Property

    Property AnzeigeFormat As String
        Get
            Return actAnzeigeFormat
        End Get
        Set(value As String)
            ' The new format does not change the current text. It is used at the next
            ' setDateTimeText call.
            actAnzeigeFormat = value
        End Set
    End Property

    Property SelectedDate As DateTime?
        Get
            Return actSelectedDate
        End Get
        Set(ByVal value As DateTime?)
            ' When dateIsEqual reports the values equal, the assignment does nothing and raises no
            ' events.
            If dateIsEqual(Me.SelectedDate, value, True) = False Then
                Dim abbruch As Boolean = False
                RaiseEvent previewSelectedDateChanged(abbruch)
                If abbruch = False Then
                    ' The text is refreshed before actSelectedDate is stored, so
                    ' SelectedDateChanged handlers see text and value in step.
                    If value.HasValue Then
                        Dim Wert As DateTime = value.Value
                        setDateTimeText(Wert)
                    Else
                        actTextBox.Text = ""
                    End If

                    actSelectedDate = value
                    RaiseEvent SelectedDateChanged()
                End If
            End If
        End Set
    End Property

    Property DisplayDateEnd As DateTime?
        Get
            Return actKalender.DisplayDateEnd
        End Get
        Set(value As DateTime?)
            ' checkDate also uses these calendar bounds to clamp typed dates.
            actKalender.DisplayDateEnd = value
        End Set
    End Property

    Property DisplayDateStart As DateTime?
        Get
            Return actKalender.DisplayDateStart
        End Get
        Set(value As DateTime?)
            actKalender.DisplayDateStart = value
        End Set
    End Property

    Property GültigkeitsMeldung As String
        Get
            Return actGültigkeitsMeldung
        End Get
        Set(value As String)
            actGültigkeitsMeldung = value
        End Set
    End Property

    Private Sub actBtnSelect_Click(sender As Object, e As RoutedEventArgs) Handles actButton.Click
        Try
            ' If focus cannot be moved into the text box, the popup is not opened.
            If Me.IsKeyboardFocusWithin = False Then
                If actTextBox.Focus() = False Then Exit Sub
            End If

            ' The calendar opens on the current value. With no value it keeps its earlier
            ' selection and display.
            If Me.SelectedDate.HasValue Then
                Me.actKalender.SelectedDate = Me.SelectedDate
                Me.actKalender.DisplayDate = Me.SelectedDate.Value
            End If

            Me.actPopup.IsOpen = True
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    Private Sub actBtnSelectDate_PreviewMouseDown(sender As Object, e As MouseButtonEventArgs) Handles actButton.PreviewMouseDown
        Dim abbruch As Boolean = False
        Try
            ' This returns early so the preview event fires only when opening the popup, not when
            ' clicking while it is open.
            If Me.actPopup.IsOpen Then Exit Sub
            RaiseEvent previewCalendarOpened(abbruch)
            e.Handled = abbruch
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    Private Sub actPopup_Closed(sender As Object, e As EventArgs) Handles actPopup.Closed
        Try
            ' Focus returns to the text box after every close, whether from a pick or a dismissal.
            actTextBox.Focus()
            RaiseEvent CalendarClosed()
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    Private Sub actKalender_SelectedDatesChanged(sender As Object, e As SelectionChangedEventArgs) Handles actKalender.SelectedDatesChanged
        Try
            Me.actPopup.IsOpen = False

            ' A cleared calendar selection closes the popup but leaves SelectedDate unchanged.
            If Me.actKalender.SelectedDate.HasValue = False Then Exit Sub
            Dim WertNeu As DateTime = Me.actKalender.SelectedDate.Value

            ' Calendar picks carry a midnight time. Only a pick of today gets the current time
            ' added, so picking today at 14:35 gives today 14:35. Other days stay at 00:00.
            If WertNeu.TimeOfDay.TotalMinutes = 0 Then
                If WertNeu = Today Then
                    WertNeu += Now().TimeOfDay
                End If
            End If

            Me.SelectedDate = WertNeu
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    Private Sub actTxtDateTime_KeyDown(sender As Object, e As KeyEventArgs) Handles actTextBox.KeyDown
        Try
            If e.Key = Key.Enter Then checkDate()
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    Private Sub actTxtDateTime_PreviewLostKeyboardFocus(sender As Object, e As KeyboardFocusChangedEventArgs) Handles actTextBox.PreviewLostKeyboardFocus
        Try
            ' A False result marks the focus change as handled, which keeps the keyboard focus in
            ' the text box.
            e.Handled = checkDate() = False
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    ''' <summary>
    ''' Returns True when the text is empty or accepted. Returns False when the text cannot be
    ''' parsed, is earlier than keinDatumVor, or raises an error. A date outside DisplayDateStart or
    ''' DisplayDateEnd is not rejected: after the message it is replaced by that bound. A veto from
    ''' a preview handler still returns True.
    ''' </summary>
    Function checkDate(Optional ByVal keinDatumVor As DateTime? = Nothing) As Boolean
        Dim rueckgabe As Boolean = False
        Try
            Dim wert As String = actTextBox.Text
            ' Empty text clears the value.
            If wert = "" Then
                Me.SelectedDate = Nothing
            Else
                If IsDate(wert) Then
                    Dim datum As Date = CType(actTextBox.Text, Date)

                    If Me.DisplayDateStart.HasValue Then
                        If datum < Me.DisplayDateStart.Value Then
                            aBMsgBox(actGültigkeitsMeldung, "", "", "", False, MessageBoxImage.None, False)
                            datum = Me.DisplayDateStart.Value
                        End If
                    End If

                    If Me.DisplayDateEnd.HasValue Then
                        If datum > Me.DisplayDateEnd.Value Then
                            aBMsgBox(actGültigkeitsMeldung, "", "", "", False, MessageBoxImage.None, False)
                            datum = Me.DisplayDateEnd.Value
                        End If
                    End If

                    If keinDatumVor.HasValue Then
                        ' A date earlier than keinDatumVor restores the text of the current value
                        ' and returns False.
                        If datum < keinDatumVor Then
                            setDateTimeText(Me.SelectedDate)
                            Exit Try
                        End If
                    End If

                    If Me.SelectedDate.HasValue Then
                        ' The same date typed in another layout is only reformatted, and
                        ' SelectedDate is not assigned.
                        If datum = Me.SelectedDate.Value Then
                            setDateTimeText(datum)
                            rueckgabe = True
                            Exit Try
                        End If
                    End If

                    Me.SelectedDate = datum
                Else
                    ' The range and keinDatumVor checks above apply only to text that parses
                    ' directly. This branch assigns the value from formatDatum as it is.
                    Dim neuerText As String = formatDatum(wert)
                    If IsDate(neuerText) Then
                        Me.SelectedDate = CType(neuerText, Date)
                        ' If a handler vetoed the change, this shows the unchanged value again.
                        setDateTimeText(Me.SelectedDate)
                    Else
                        ' Unparseable text is replaced by the current value and the result stays
                        ' False, so focus is held.
                        setDateTimeText(Me.SelectedDate)
                        Exit Try
                    End If
                End If
            End If

            rueckgabe = True
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
        Return rueckgabe
    End Function

    Private Sub setDateTimeText(datum As DateTime?)
        Try
            actTextBox.Text = Format(datum, Me.AnzeigeFormat)
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    Private Sub aBDateTimePickerSizeChanged(sender As Object, e As SizeChangedEventArgs) Handles Me.SizeChanged
        Try
            ' The button stays square, with its width one less than the control's height.
            If e.HeightChanged Then actButton.Width = Me.ActualHeight - 1
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    Private Sub aBDateTimePicker_GotFocus(sender As Object, e As RoutedEventArgs) Handles Me.GotFocus
        Try
            ' Only focus given to the control itself counts. Focus bubbling up from child elements
            ' is ignored.
            If e.OriginalSource IsNot Me Then Exit Sub
            ' When the text box is not focused yet, moving focus waits for the next layout pass.
            If actTextBox.IsFocused = False Then
                actSetFocusOnLayoutUpdated = True
            Else
                actTextBox.Focus()
            End If
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    Private Sub actTxtDateTime_LayoutUpdated(sender As Object, e As EventArgs) Handles actTextBox.LayoutUpdated
        Try
            ' The flag is cleared first so the focus move happens at most once per GotFocus.
            If actSetFocusOnLayoutUpdated = False Then Exit Sub
            actSetFocusOnLayoutUpdated = False
            If actTextBox.IsFocused Then Exit Sub
            actTextBox.Focus()
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    Private Sub aBDateTimePicker_MouseEnter(sender As Object, e As MouseEventArgs) Handles Me.MouseEnter
        Try
            ' A read-only control keeps the button collapsed on hover, as the IsReadOnly setter
            ' left it.
            If IsReadOnly Then Exit Sub
            actButton.Visibility = Windows.Visibility.Visible
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    Private Sub aBDateTimePicker_MouseLeave(sender As Object, e As MouseEventArgs) Handles Me.MouseLeave
        Try
            ' The button is collapsed again when the mouse leaves, unless the control is
            ' read-only.
            If IsReadOnly Then Exit Sub
            actButton.Visibility = Windows.Visibility.Collapsed
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

End Class
