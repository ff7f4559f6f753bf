' Extends ComboBox so the drop-down opens while the user types, entries can be limited to list
' items, and a focus loss is reported only when focus really leaves. OnApplyTemplate finds the
' editable text box, which OnPreviewKeyUp uses to keep the caret and selection when it opens the
' list. PreviewLostKeyboardFocus decides whether focus is really leaving and blocks it when
' checkValue fails. It sets actEchterFocusVerlust, which LostFocus reads and clears before raising
' LostFocusx. Option Compare Text makes the string comparison in checkValue case-insensitive.
Option Compare Text

Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports elteTra

Partial Public Class aBComboBox
    Inherits ComboBox

    ''' <summary>
    ''' Raised from aBComboBox_LostFocus, and only after PreviewLostKeyboardFocus has approved the
    ''' focus change.
    ''' </summary>
    Public Event LostFocusx(sender As Object, e As RoutedEventArgs)
    Public Event previewKeyDownx(sender As Object, e As KeyEventArgs)


    ''' <summary>
    ''' Defaults to True, so any key release that is not filtered out in OnPreviewKeyUp opens the
    ''' list.
    ''' </summary>
    Dim actAutoOpenOnKeyDown As Boolean = True
    Public Property AutoOpenOnKeyDown() As Boolean
        Set(ByVal value As Boolean)
            actAutoOpenOnKeyDown = value
        End Set
        Get
            Return actAutoOpenOnKeyDown
        End Get
    End Property

    ''' <summary>
    ''' Defaults to False. When True, checkValue rejects text that has no matching SelectedItem.
    ''' </summary>
    Dim actOnlyListValues As Boolean = False
    Public Property OnlyListValues() As Boolean
        Set(ByVal value As Boolean)
            actOnlyListValues = value
        End Set
        Get
            Return actOnlyListValues
        End Get
    End Property

    ''' <summary>
    ''' Set by PreviewLostKeyboardFocus and cleared by LostFocus, so LostFocusx fires at most once
    ''' for each approved focus loss.
    ''' </summary>
    Dim actEchterFocusVerlust As Boolean
    Dim actView As ICollectionView
    ''' <summary>
    ''' Stays Nothing until OnApplyTemplate finds the template part, and OnPreviewKeyUp does nothing
    ''' while it is Nothing.
    ''' </summary>
    Public actEditTextbox As TextBox

    Protected Overrides Sub OnPreviewKeyUp(e As System.Windows.Input.KeyEventArgs)
        Try
            If Me.IsDropDownOpen = False And actEditTextbox IsNot Nothing Then
                ' Captured before IsDropDownOpen is set, so the caret and selection can be put
                ' back after the list opens.
                Dim actSelLength As Integer = actEditTextbox.SelectionLength
                Dim actSelStart As Integer = actEditTextbox.SelectionStart
                Select Case e.Key
                    ' Navigation, editing and modifier keys skip the automatic open, but the
                    ' selection is still restored if the list is already open.
                    Case Input.Key.Tab, Input.Key.Return, Input.Key.Escape
                        GoTo getout
                    Case Input.Key.Up, Input.Key.Left, Input.Key.Right, Input.Key.Home, Input.Key.End
                        GoTo getout
                    Case Input.Key.Insert, Input.Key.Delete
                        GoTo getout
                    Case Input.Key.LWin, Input.Key.LeftShift, Input.Key.LeftCtrl, Input.Key.LeftAlt, Input.Key.RWin, Input.Key.RightShift, Input.Key.RightCtrl, Input.Key.RightAlt, Input.Key.Apps
                        GoTo getout
                    ' This case is empty, so these keys fall through to the AutoOpenOnKeyDown
                    ' check.
                    Case Input.Key.Select, Input.Key.Execute, Input.Key.Print, Input.Key.Snapshot
                    ' Down opens the list even when AutoOpenOnKeyDown is False. It returns before
                    ' MyBase.OnPreviewKeyUp, so the base handler never sees this key.
                    Case Input.Key.Down
                        Me.IsDropDownOpen = True
                        Exit Sub
                End Select
                If AutoOpenOnKeyDown Then Me.IsDropDownOpen = True
getout:
                If Me.IsDropDownOpen Then
                    actEditTextbox.SelectionLength = actSelLength
                    actEditTextbox.SelectionStart = actSelStart
                End If
            End If
            MyBase.OnPreviewKeyUp(e)
        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")
        End Try
    End Sub

    Protected Overrides Sub OnPreviewKeyDown(e As KeyEventArgs)
        Try
            Select Case e.Key
                ' Closes the list before the base handler runs, so Tab or Enter acts on the field
                ' and not on the open popup.
                Case Key.Tab, Key.Enter
                    If Me.IsDropDownOpen Then
                        Me.IsDropDownOpen = False
                    End If
                Case Else
            End Select
            MyBase.OnPreviewKeyDown(e)
        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")
        End Try
    End Sub

    ''' <summary>
    ''' This instance handler runs after the class override above has closed the list. On Enter with
    ''' an invalid value, it keeps focus here and marks the key as handled.
    ''' </summary>
    Private Sub aBComboBox_PreviewKeyDown(sender As Object, e As System.Windows.Input.KeyEventArgs) Handles Me.PreviewKeyDown
        Try
            Select Case e.Key
                Case Key.Enter
                    If Me.checkValue = False Then
                        Me.Focus()
                        e.Handled = True
                    End If
                Case Else
            End Select
        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")
        End Try
    End Sub

    Private Sub aBComboBox_LostFocus(sender As Object, e As RoutedEventArgs) Handles Me.LostFocus
        Try
            If (actEchterFocusVerlust = False) Then Exit Sub

            actEchterFocusVerlust = False
            RaiseEvent LostFocusx(sender, e)
        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")
        End Try
    End Sub

    Private Sub aBComboBox_PreviewLostKeyboardFocus(sender As Object, e As System.Windows.Input.KeyboardFocusChangedEventArgs) Handles Me.PreviewLostKeyboardFocus
        Try
            ' Cleared first so a value left from an earlier event cannot make LostFocus raise
            ' LostFocusx.
            actEchterFocusVerlust = False

            ' Focus moving into this control's own parts, to a ComboBoxItem of the list, or to
            ' another window is not treated as a real loss. The flag then stays False.
            If Not (e.NewFocus Is Nothing) Then
                Dim fe As FrameworkElement = TryCast(e.NewFocus, FrameworkElement)
                If fe IsNot Nothing AndAlso fe.IsDescendantOf(Me) Then Exit Sub
                Dim newFocusObj As DependencyObject = TryCast(e.NewFocus, DependencyObject)
                If newFocusObj IsNot Nothing AndAlso Not (Window.GetWindow(newFocusObj) Is Window.GetWindow(Me)) Then Exit Sub
                If (e.NewFocus.GetType Is GetType(ComboBoxItem)) Then Exit Sub
            End If
            ' An invalid value cancels the focus change and pulls focus back, so the user cannot
            ' leave the field.
            If Not (Me.checkValue = True) Then
                e.Handled = True
                Me.Focus()
                Exit Sub
            End If

            actEchterFocusVerlust = True
        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")
        End Try
    End Sub

    Private Sub actItemsPanel_SizeChanged(sender As Object, e As System.Windows.SizeChangedEventArgs)
        Try
            ' MinWidth only ever grows, so the panel keeps its widest size as items of different
            ' widths are realized.
            If e.WidthChanged = False Then Exit Sub
            Dim panel As VirtualizingStackPanel = sender
            If e.NewSize.Width > panel.MinWidth Then
                panel.MinWidth = e.NewSize.Width
            End If
        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")
        End Try
    End Sub

    Private Function checkValue() As Boolean
        ' Starts as False, so an exception or a rejected value both make the function return
        ' False.
        checkValue = False
        Try
            If Me.OnlyListValues = True Then
                ' With OnlyListValues on, typed text that selected no list item shows a message
                ' box and fails the check.
                If Me.Text <> "" And Me.SelectedItem Is Nothing Then
                    aBMsgBox("Der eingegebene Wert ist kein Eintrag der Liste!", "", "", "", False, MessageBoxImage.None, False)
                    Exit Try
                End If
            End If
            checkValue = True
        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")
        End Try
    End Function


    Public Overrides Sub OnApplyTemplate()
        Try
            MyBase.OnApplyTemplate()
            ' The lookup returns Nothing when the current template has no editable text box. The
            ' right margin of 2 is then not set.
            actEditTextbox = Template.FindName("PART_EditableTextBox", Me)
            If actEditTextbox IsNot Nothing Then actEditTextbox.Margin = New Thickness(0, 0, 2, 0)
        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")
        End Try

    End Sub

End Class
