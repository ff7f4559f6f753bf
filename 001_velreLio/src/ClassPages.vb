' Keeps a stack of pages in one Grid cell, with a back button docked above it. addPage pushes a
' page and slides it in from the right. The back button asks listeners through beforeBack and then
' slides the top page out and removes it. animatePage records the direction in actInsert and
' starts two margin animations: actTa1 on the page below the top, actTa2 on the top page. Their
' Completed handlers finish the step by hiding the page below or removing the top page. The back
' button is enabled only while more than one page is stacked.
Imports System.Windows
Imports dalteVio
Imports elteTra
Imports System.Windows.Media.Animation
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives

Public Class ClassPages
    Inherits DockPanel

    ''' <summary>
    ''' A handler sets abbruch to True to cancel the back step.
    ''' </summary>
    Public Event beforeBack(ByRef abbruch As Boolean)
    Private WithEvents actZurück As New aBButton
    Private actGrid As New Grid
    Private WithEvents actTa1 As ThicknessAnimation
    Private WithEvents actTa2 As ThicknessAnimation
    Private actAnimate As Boolean = True
    ''' <summary>
    ''' Direction of the last transition, read by the Completed handlers after the animations
    ''' finish.
    ''' </summary>
    Private actInsert As Boolean


    Public Sub New()

        Try
            actZurück.text = "Zurück"
            actZurück.imageSource = "209" 'Pfeil links
            actZurück.HorizontalAlignment = HorizontalAlignment.Left
            actZurück.Margin = New Thickness(0, 0, 0, 2)
            DockPanel.SetDock(actZurück, Dock.Top)
            Me.Children.Add(actZurück)
            Me.Children.Add(actGrid)
            ' The grid is still empty here, so the back button starts disabled.
            Call enableMenu()

        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")
        End Try

    End Sub

    Public Sub addPage(ByVal ctl As FrameworkElement)

        Try
            ' All pages share the grid's single cell, and the page added last is drawn on top.
            actGrid.Children.Add(ctl)
            enableMenu()
            ' With only one page there is nothing to slide, so animatePage returns without doing
            ' anything.
            animatePage(True)
        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")
        End Try

    End Sub

    Private Sub actZurück_Click() Handles actZurück.Click

        Dim abbruch As Boolean = False

        Try
            RaiseEvent beforeBack(abbruch)
            If abbruch = True Then Exit Sub
            ' The page is not removed here: it is removed either immediately when animations are
            ' off, or later in actTa2_Completed.
            animatePage(False)
        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")
        End Try

    End Sub

    Private Sub enableMenu()

        Try
            actZurück.IsEnabled = (actGrid.Children.Count > 1)
        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")
        End Try

    End Sub

    ''' <summary>
    ''' Page numbers start at 1. A number above the count returns Nothing. Zero or a negative number
    ''' makes the index lookup throw, which is reported, and Nothing is returned.
    ''' </summary>
    Public Function getPage(ByVal nr As Integer) As FrameworkElement

        Dim getPage_Error As FrameworkElement = Nothing

        Try

            If nr > actGrid.Children.Count Then Exit Function
            getPage_Error = actGrid.Children(nr - 1)

        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")
        End Try

        Return getPage_Error

    End Function

    Public Function getCount() As Integer

        Dim getCount_Error As Integer = 0

        Try
            getCount_Error = actGrid.Children.Count
        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")
        End Try

        Return getCount_Error

    End Function

    Private Sub animatePage(ByVal flagInsert As Boolean)

        Try
            If actGrid.Children.Count < 2 Then Exit Sub

            Dim breite As Double
            Dim dauer As Integer
            Dim ctl1 As FrameworkElement
            Dim ctl2 As FrameworkElement

            actInsert = flagInsert
            ' ctl1 is the page below the top and ctl2 is the top page, in both directions.
            ctl1 = getPage(actGrid.Children.Count - 1)
            ctl2 = getPage(actGrid.Children.Count)

            ' Cleared on every call so that the branch below picks the immediate path when
            ' animation is off or the duration is not positive.
            actTa1 = Nothing
            actTa2 = Nothing
            If actAnimate Then
                ' The duration comes from the System/AnimationTime option in milliseconds, with
                ' 500 as the default. A value of 0 or less turns the transition into an instant
                ' switch.
                dauer = CInt(ModulSystem.actOptionsAllgemein.getOption("System", "AnimationTime", dbFeldTyp.typGanzeZahl, 500))
                If (dauer > 0) Then
                    actTa1 = New ThicknessAnimation
                    actTa1.Duration = New Duration(New TimeSpan(0, 0, 0, 0, dauer))
                    actTa2 = New ThicknessAnimation
                    actTa2.Duration = New Duration(New TimeSpan(0, 0, 0, 0, dauer))
                End If
            End If

            If Not actTa1 Is Nothing Then

                If flagInsert Then

                    ' Example insert with a 400-wide lower page: the new page starts at left
                    ' margin 400, just off the right edge, and slides to 0. Meanwhile the lower
                    ' page moves from 0 to -400.
                    breite = ctl1.ActualWidth
                    ctl2.Margin = New Thickness(breite, 0, 0, 0)

                    actTa1.From = New Thickness(0)
                    actTa1.To = New Thickness(-breite, 0, 0, 0)
                    actTa2.From = New Thickness(breite, 0, 0, 0)
                    actTa2.To = New Thickness(0)

                Else

                    ' Back is the reverse: the top page moves from 0 to +width and the page below
                    ' returns from -width to 0. The page below is made visible again first because
                    ' it was hidden after its insert.
                    breite = ctl2.ActualWidth

                    actTa1.From = New Thickness(-breite, 0, 0, 0)
                    actTa1.To = New Thickness(0)
                    actTa2.From = New Thickness(0)
                    actTa2.To = New Thickness(breite, 0, 0, 0)

                    ctl1.Visibility = Visibility.Visible

                End If

                ctl1.BeginAnimation(FrameworkElement.MarginProperty, actTa1)
                ctl2.BeginAnimation(FrameworkElement.MarginProperty, actTa2)

            Else

                If flagInsert Then
                    ' Without animation the covered page is hidden at once instead of in
                    ' actTa1_Completed.
                    ctl1.Visibility = Visibility.Hidden
                Else
                    actGrid.Children.Remove(ctl2)
                    ctl1.Visibility = Visibility.Visible
                End If

                ' Refreshes the back button here. On the animated back path this is done by
                ' actTa2_Completed after the removal.
                Call enableMenu()

            End If

        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")
        End Try

    End Sub

    ''' <summary>
    ''' After an insert, the page that has slid out to the left is hidden so that it no longer takes
    ''' part in rendering or hit testing.
    ''' </summary>
    Private Sub actTa1_Completed(ByVal sender As Object, ByVal e As EventArgs) Handles actTa1.Completed

        Try
            Dim ctl As FrameworkElement = getPage(actGrid.Children.Count - 1)

            If actInsert Then
                ctl.Visibility = Visibility.Hidden
            End If
        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")
        End Try

    End Sub

    Private Sub actTa2_Completed(ByVal sender As Object, ByVal e As EventArgs) Handles actTa2.Completed

        Try
            ' The top page is looked up at completion time, so it is the page that was just
            ' animated, provided no page was added meanwhile.
            Dim ctl As FrameworkElement = getPage(actGrid.Children.Count)

            If Not actInsert Then
                actGrid.Children.Remove(ctl)
                enableMenu()
            End If
        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")
        End Try

    End Sub

End Class
