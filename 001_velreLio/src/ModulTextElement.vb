' Holds helpers for text controls: font scaling for zoom, keyboard-style navigation between text
' elements, and creation of small command buttons. getNextPrev starts a recursive walk of the
' control tree in findNextPrev. A ByRef flag shared across the recursion marks when the reference
' element has been passed, so the next text element met afterwards is returned. With flagPrev,
' children are visited in reverse, which yields the previous element instead.
Option Compare Text

Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports elteTra
Imports dalteVio

Public Module ModulTextElement

    Public Sub setTextboxZoom(ByVal txtbox As TextBox)
        Try
            Dim zoomfaktor As Double = ModulWindow.getZoomFaktor()
            ' At a zoom factor of 100 or more, the box is left unchanged.
            If zoomfaktor < 100 Then
                ' For example, a factor of 80 turns font size 15 into 12 and passes 125 to
                ' setZoom. Each call multiplies the current FontSize again, so repeated calls keep
                ' shrinking the font.
                txtbox.FontSize = (txtbox.FontSize * zoomfaktor) / 100
                ModulWindow.setZoom(txtbox, (100 / zoomfaktor) * 100)
            End If
        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")
        End Try
    End Sub

    Public Sub setTextboxZoom(ByVal rtfbox As RichTextBox)
        Try
            Dim zoomfaktor As Double = ModulWindow.getZoomFaktor()
            ' Does the same scaling as the TextBox overload, applied to a RichTextBox.
            If zoomfaktor < 100 Then
                rtfbox.FontSize = (rtfbox.FontSize * zoomfaktor) / 100
                ModulWindow.setZoom(rtfbox, (100 / zoomfaktor) * 100)
            End If
        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")
        End Try
    End Sub

    ''' <summary>
    ''' With textelement set to Nothing, this returns the first visible, enabled text element, or
    ''' the last one when flagPrev is set. If the reference is never met, it returns Nothing.
    ''' </summary>
    Public Function getNextPrev(ByVal vater As FrameworkElement, ByVal textelement As ClassTextelement, ByVal flagPrev As Boolean) As ClassTextelement
        Dim bezugFound As Boolean = False
        Dim ret As ClassTextelement = Nothing
        Try
            ret = findNextPrev(vater, textelement, flagPrev, bezugFound)
        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")
        End Try
        Return ret
    End Function

    ''' <summary>
    ''' bezugFound is shared ByRef across all recursive calls. Once a deeper call sets it, the next
    ''' text element reached anywhere later in the walk is returned.
    ''' </summary>
    Private Function findNextPrev(ByVal ctl As FrameworkElement, ByVal bezugTextelement As ClassTextelement, ByVal flagPrev As Boolean, ByRef bezugFound As Boolean) As ClassTextelement
        Dim ret As ClassTextelement = Nothing
        Dim collChilds As UIElementCollection = Nothing
        Dim child As FrameworkElement = Nothing
        Try
            'Check
            If ctl Is Nothing OrElse ctl.IsVisible = False OrElse ctl.IsEnabled = False Then Return ret
            'Textelement?
            If ModulDatentypenSystem.isAbleitung(ctl.GetType, GetType(ClassTextelement)) Then
                'Check
                Dim ctltextelement As ClassTextelement = DirectCast(ctl, ClassTextelement)
                ' Text elements are leaves, and the walk never looks inside them. One is returned
                ' only after the reference has been passed or when there is no reference;
                ' otherwise only the flag is set.
                If bezugFound Or bezugTextelement Is Nothing Then
                    ret = ctltextelement
                ElseIf ctltextelement Is bezugTextelement Then
                    bezugFound = True
                End If
                Return ret
                'Window?
            ElseIf ModulDatentypenSystem.isAbleitung(ctl.GetType, GetType(Window)) Then
                ' Window, Border, Frame and ScrollViewer each lead to one child. Content that is
                ' not a FrameworkElement makes DirectCast throw, and the error is shown with
                ' Nothing returned.
                child = DirectCast(DirectCast(ctl, Window).Content, FrameworkElement)
                'Border?
            ElseIf ModulDatentypenSystem.isAbleitung(ctl.GetType, GetType(Border)) Then
                child = DirectCast(DirectCast(ctl, Border).Child, FrameworkElement)
                'Frame?
            ElseIf ModulDatentypenSystem.isAbleitung(ctl.GetType, GetType(Controls.Frame)) Then
                child = DirectCast(DirectCast(ctl, Controls.Frame).Content, FrameworkElement)
                'ScrollViewer?
            ElseIf ModulDatentypenSystem.isAbleitung(ctl.GetType, GetType(ScrollViewer)) Then
                child = DirectCast(DirectCast(ctl, ScrollViewer).Content, FrameworkElement)
                'Panel?
            ElseIf ModulDatentypenSystem.isAbleitung(ctl.GetType, GetType(Panel)) Then
                collChilds = DirectCast(ctl, Panel).Children
                'TabControl?
            ElseIf ModulDatentypenSystem.isAbleitung(ctl.GetType, GetType(TabControl)) Then
                ' Only the selected tab's content is searched, so elements on other tabs are never
                ' reached.
                Dim selTab As TabItem = TryCast(DirectCast(ctl, TabControl).SelectedItem, TabItem)
                If selTab IsNot Nothing Then child = TryCast(selTab.Content, FrameworkElement)
                'Grid?
            ElseIf ModulDatentypenSystem.isAbleitung(ctl.GetType, GetType(Grid)) Then
                collChilds = DirectCast(ctl, Grid).Children
            Else
                ' Controls of any other type end this branch of the walk.
                collChilds = Nothing
            End If
            'Collection vorhanden?
            If collChilds IsNot Nothing Then
                ' For panel children A, B, C with reference B, a forward walk passes A, sets the
                ' flag at B and returns C. A backward walk goes C, then B, and returns A.
                If flagPrev Then
                    For x As Integer = collChilds.Count To 1 Step -1
                        child = DirectCast(collChilds(x - 1), FrameworkElement)
                        ret = findNextPrev(child, bezugTextelement, flagPrev, bezugFound)
                        ' If a child sets the flag but holds no later element, ret stays Nothing
                        ' and the loop moves on to the next sibling.
                        If ret IsNot Nothing Then Exit For
                    Next x
                Else
                    For Each child In collChilds
                        ret = findNextPrev(child, bezugTextelement, flagPrev, bezugFound)
                        If ret IsNot Nothing Then Exit For
                    Next
                End If
            ElseIf child IsNot Nothing Then
                ' A single child is searched in the same way as one list entry.
                ret = findNextPrev(child, bezugTextelement, flagPrev, bezugFound)
            End If
        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")
        End Try
        Return ret
    End Function

    ''' <summary>
    ''' Returns a flat, non-focusable button that starts collapsed, so the caller must make it
    ''' visible. It returns Nothing if creation throws.
    ''' </summary>
    Public Function createBefehl(ByVal bildIndex As String, ByVal dx As Double, ByVal tooltip As String) As dalteVio.aBButton
        Dim btn As dalteVio.aBButton = Nothing
        Try
            btn = New dalteVio.aBButton("", bildIndex)
            ' Clicking the button does not take keyboard focus.
            btn.Focusable = False
            btn.BorderThickness = New Thickness(0)
            btn.BorderBrush = Brushes.Transparent
            btn.VerticalAlignment = VerticalAlignment.Stretch
            btn.Width = dx
            btn.Visibility = Windows.Visibility.Collapsed
            ' A tooltip is set only when the text is not empty, but setTooltipTime is applied in
            ' every case.
            If tooltip <> "" Then btn.ToolTip = tooltip
            ModulControlAllgemein.setTooltipTime(btn)
        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")
        End Try
        Return btn
    End Function

End Module
