' Builds a side panel that is either docked, taking its own space at the left or right edge, or
' set to auto-hide, where only a rotated label strip stays and the panel slides out over
' neighbouring content. The constructor assembles the strip and a clipped dock holding a splitter
' and a bordered window with a header, a pin icon and the supplied content, then restores the
' state saved under regName. The pin calls setDock, which saves the state and switches layouts
' through showControls, while showWindow changes visibility and raises Eingeblendet or
' Ausgeblendet. In auto-hide mode, hovering or dragging over the strip opens the window, leaving
' the window calls close, and animateWindow slides the border's margin while a non-Nothing actTa
' blocks further open or close requests.
Imports elteTra.ModulSystem
Imports elteTra.ModulMeldung
Imports elteTra.ModulDatentypen
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media

Public Class ClassDock
    Inherits Grid

    ''' <summary>
    ''' Both events are raised only from showWindow, on every show or hide, even when the window was
    ''' already in that state.
    ''' </summary>
    Public Delegate Sub AusgeblendetEventHandler()
    Public Event Ausgeblendet As AusgeblendetEventHandler
    Public Delegate Sub EingeblendetEventHandler()
    Public Event Eingeblendet As EingeblendetEventHandler

    Public actIsDocked As Boolean
    Public actRegName As String
    Public actAnimate As Boolean
    Public actDockRight As Boolean
    ''' <summary>
    ''' Hover delay in milliseconds handed to the timer; zero opens the window at once.
    ''' </summary>
    Public actTimeOffset As Integer
    Public actButtonPanel As DockPanel = New DockPanel()
    Public WithEvents actButton As ClassLabelImage
    Public WithEvents actWindowDock As DockPanel = New Controls.DockPanel
    Public actWindowRahmen As Border
    Public actWindow As DockPanel = New DockPanel()
    Public WithEvents actSplitter As ClassSplitter
    Public actKopf As DockPanel = New DockPanel()
    Public WithEvents actPinImage As ClassImage
    ''' <summary>
    ''' Held only while a slide runs; close, MouseEnter and DragEnter treat a non-Nothing value as
    ''' busy, and Completed clears it.
    ''' </summary>
    Public WithEvents actTa As Animation.ThicknessAnimation
    ''' <summary>
    ''' Direction of the latest animateWindow call, so actTa_Completed knows whether to hide the
    ''' window at the end.
    ''' </summary>
    Public actEinblenden As Boolean
    ''' <summary>
    ''' unsichtbar and sichtbarUndock both use the auto-hide layout and differ only in whether
    ''' showControls leaves the window shown.
    ''' </summary>
    Public Enum typDarstellung
        unsichtbar = 1
        sichtbarUndock = 2
        docked = 3
    End Enum
    Sub New(ByVal btnText As String, ByVal imageIndex As String,
            ByVal styleSet As ClassStyleSet, ByVal dockInhalt As FrameworkElement, ByVal regName As String,
            Optional ByVal dockRight As Boolean = False, Optional ByVal animate As Boolean = False,
            Optional ByVal timeOffset As Integer = 0, Optional ByVal maxSize As Double = 0)
        Try
            Dim mTextStyle As ClassTextStyle = styleSet.getTextStylex(ClassStyleSet.typTextStyles.styleStandardExpander)

            actRegName = regName
            actAnimate = animate
            actDockRight = dockRight
            actTimeOffset = timeOffset
            If actDockRight Then
                actWindowDock.HorizontalAlignment = HorizontalAlignment.Right
            Else
                actWindowDock.HorizontalAlignment = HorizontalAlignment.Left
            End If
            ' Clipping lets animateWindow push the border out through a negative margin so it
            ' appears to slide behind the edge.
            actWindowDock.ClipToBounds = True

            Me.Children.Add(actWindowDock)

            actSplitter = New ClassSplitter(actWindow, False, 50, maxSize, actDockRight, regName, 300)

            ' The splitter goes on the side of the window that faces away from the screen edge.
            If actDockRight Then
                DockPanel.SetDock(actSplitter, Dock.Left)
            Else
                DockPanel.SetDock(actSplitter, Dock.Right)
            End If
            actWindowDock.Children.Add(actSplitter)
            actWindowRahmen = New Border
            actWindowRahmen.BorderThickness = New Thickness(1, 1, 1, 1)
            actWindowRahmen.BorderBrush = Brushes.Gray
            actWindowRahmen.Background = Brushes.White

            actWindowRahmen.Child = actWindow
            actWindowDock.Children.Add(actWindowRahmen)

            Dim actKopfRahmen As Border = New Border
            actKopfRahmen.BorderThickness = New Thickness(0, 0, 0, 1)
            actKopfRahmen.BorderBrush = Brushes.Gray
            actKopfRahmen.Background = mTextStyle.actBackgroundBrush

            actKopfRahmen.Child = actKopf
            DockPanel.SetDock(actKopfRahmen, Dock.Top)
            actWindow.Children.Add(actKopfRahmen)

            actPinImage = New ClassImage("101", 16, 16, True)
            actPinImage.HorizontalAlignment = System.Windows.HorizontalAlignment.Right
            actPinImage.Margin = New Thickness(0, 0, 2, 0)
            setTooltipTime(actPinImage)

            DockPanel.SetDock(actPinImage, Dock.Right)
            actKopf.Children.Add(actPinImage)

            Dim btnOpen As ClassLabelImage = New ClassLabelImage(btnText, HorizontalAlignment.Center,
                                                                 mTextStyle, imageIndex, Nothing, False, True)
            btnOpen.Margin = New Thickness(2, 0, 0, 0)
            actKopf.Children.Add(btnOpen)

            ' Added after the header, the content is the DockPanel's last child and fills the
            ' space below the header.
            actWindow.Children.Add(dockInhalt)

            actButtonPanel.Width = styleSet.actHöhe
            If actDockRight Then
                actButtonPanel.HorizontalAlignment = HorizontalAlignment.Right
            Else
                actButtonPanel.HorizontalAlignment = HorizontalAlignment.Left
            End If
            Me.Children.Add(actButtonPanel)

            actButton = New ClassLabelImage(btnText, HorizontalAlignment.Left, mTextStyle, "", Nothing, False, True)
            ' The strip is one style height wide, so the button is rotated to run its text
            ' vertically.
            actButton.LayoutTransform = New RotateTransform(90)
            ' AllowDrop is needed for DragEnter to fire, which lets a drag over the strip open the
            ' window.
            actButton.AllowDrop = True
            actButtonPanel.Children.Add(actButton)

            ' With nothing stored the panel starts docked; an undocked start shows the auto-hide
            ' layout with the window hidden.
            actIsDocked = actOptionsAllgemein.getOption("Dock", actRegName, dbFeldTyp.typJaNein, True)
            If actIsDocked Then
                showControls(typDarstellung.docked)
            Else
                showControls(typDarstellung.unsichtbar)
            End If

        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub
    Public Sub setMaxSize(ByVal maxSize As Double)
        Try
            actSplitter.setMaxSize(maxSize)
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub
    Public Sub setDock(ByVal flag As Boolean)
        Try
            ' Returning on an unchanged flag skips the save and keeps an undock from hiding a
            ' window that is already hidden.
            If actIsDocked = flag Then Exit Sub

            actIsDocked = flag
            If actIsDocked Then
                ' Removing the margin animation drops any slide in progress and its held end
                ' value, so the border returns to its local margin when pinned.
                actTa = Nothing
                actWindowRahmen.BeginAnimation(MarginProperty, Nothing)
                showControls(typDarstellung.docked)
            Else
                showControls(typDarstellung.sichtbarUndock)
            End If
            ' Stored under the same key the constructor reads, so the panel starts in this mode
            ' next time.
            actOptionsAllgemein.setOption("Dock", actRegName, dbFeldTyp.typJaNein, actIsDocked)

            If Not flag Then
                'Wenn von if auf else (undock) gestellt wird, das Fenster sofort ausblenden
                animateWindow(False)
            End If
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub
    Public Sub showControls(ByVal darstellung As typDarstellung)
        Try
            If darstellung = typDarstellung.docked Then
                actButtonPanel.Visibility = Visibility.Hidden
                actWindowDock.Visibility = Visibility.Visible
                ' Undoes the offset setRand applies in auto-hide mode so the docked window takes
                ' its normal place in the grid.
                actWindowDock.Margin = New Thickness(0)
                actPinImage.ToolTip = "Automatisch ausblenden"
                actWindowRahmen.Effect = Nothing
                Dim winkel As Double
                If actDockRight Then
                    winkel = 270
                Else
                    winkel = 90
                End If
                ' The pin is turned 270 degrees on a right dock and 90 on a left one, and
                ' unrotated in auto-hide mode, so its look tells the modes apart.
                actPinImage.LayoutTransform = New RotateTransform(winkel)
            Else
                ' The high z-index raises the control above its sibling panels so the sliding
                ' window overlays their content.
                Panel.SetZIndex(Me, 1000)
                actButtonPanel.Visibility = Visibility.Visible
                setRand()
                actPinImage.ToolTip = "Immer einblenden"
                actPinImage.LayoutTransform = Nothing
                Dim effect As New Media.Effects.DropShadowEffect()
                effect.Color = Colors.LightGray
                actWindowRahmen.Effect = effect
                showWindow(darstellung = typDarstellung.sichtbarUndock)
            End If
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub
    Public Sub showWindow(ByVal flag As Boolean)
        Try
            If flag Then
                actWindowDock.Visibility = Visibility.Visible
                RaiseEvent Eingeblendet()
            Else
                actWindowDock.Visibility = Visibility.Hidden
                RaiseEvent Ausgeblendet()
            End If
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub
    Private Sub actPinImage_PreviewMouseDown(sender As Object, e As MouseButtonEventArgs) Handles actPinImage.PreviewMouseDown
        Try
            setDock(Not actIsDocked)
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub
    Private Sub actSplitter_sized(newSize As Double) Handles actSplitter.sized
        Try
            ' While docked the margin stays zero, so only the auto-hide layout needs setRand after
            ' the window width changes.
            If actIsDocked Then Exit Sub
            setRand()
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub
    ''' <summary>
    ''' Shifts the window dock past the strip and gives it a negative margin on the far side so it
    ''' can extend past the grid. Example: window width 300, splitter width 5 and strip width 24 on
    ''' a left dock give bWidth 405 and Thickness(24, 0, -405, 0).
    ''' </summary>
    Private Sub setRand()
        Try
            Dim bWidth As Double = actWindow.Width + actSplitter.Width + 100
            If actDockRight Then
                actWindowDock.Margin = New Thickness(-bWidth, 0, actButtonPanel.Width, 0)
            Else
                actWindowDock.Margin = New Thickness(actButtonPanel.Width, 0, -bWidth, 0)
            End If
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub
    Private Sub actButton_DragEnter(sender As Object, e As System.Windows.DragEventArgs) Handles actButton.DragEnter
        Try
            ' Effects None means nothing is dropped on the strip; the drag only serves to open the
            ' window.
            e.Effects = DragDropEffects.None
            ' A visible window or a running slide means the panel is already open or moving, so
            ' nothing new starts.
            If actWindowDock.IsVisible Or actTa IsNot Nothing Then Exit Sub
            showWindow(True)
            animateWindow(True)
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub
    Private Sub actButton_MouseEnter(sender As Object, e As Input.MouseEventArgs) Handles actButton.MouseEnter
        Try
            If actWindowDock.IsVisible Or actTa IsNot Nothing Then Exit Sub
            If actTimeOffset = 0 Then
                showWindow(True)
                animateWindow(True)
            Else
                ' MouseLeave stops and clears this timer, so a pointer that leaves before
                ' actTimeOffset milliseconds never opens the window.
                actTimer = New Timers.Timer(actTimeOffset)
                actTimer.Start()
            End If
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub
    Private Sub actButton_MouseLeave(sender As Object, e As Input.MouseEventArgs) Handles actButton.MouseLeave
        Try
            If actTimer IsNot Nothing Then
                actTimer.Stop()
                actTimer = Nothing
            End If
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub
    WithEvents actTimer As Timers.Timer
    ''' <summary>
    ''' System.Timers.Timer raises Elapsed on a worker thread, so the WPF elements may only be
    ''' touched through the Dispatcher. Stopping it in handleElapsed makes the delay fire once.
    ''' </summary>
    Private Sub actTimer_TimerElapsed() Handles actTimer.Elapsed
        Try
            ' Invoke blocks the timer thread until handleElapsed has finished on the UI thread.
            Dispatcher.Invoke(New Action(AddressOf handleElapsed), New Object() {})

        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub
    Private Sub handleElapsed()
        Try
            ' MouseLeave may clear the timer after Elapsed fired but before this runs, which drops
            ' the delayed open.
            If actTimer Is Nothing Then Exit Sub
            actTimer.Stop()
            actTimer = Nothing
            showWindow(True)
            animateWindow(True)
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub
    Private Sub actWindowDock_MouseLeave(sender As Object, e As Input.MouseEventArgs) Handles actWindowDock.MouseLeave
        Try
            ' close ignores the call while docked or mid-slide.
            close()
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub
    Public Sub close()
        Try
            If actIsDocked Or actTa IsNot Nothing Then Exit Sub
            animateWindow(False)
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub
    Private Sub animateWindow(ByVal einblenden As Boolean)
        Try
            ' Resetting actTa first makes the no-animation path run when animation is off or
            ' AnimationTime, default 500 ms, is zero or less.
            actTa = Nothing
            actEinblenden = einblenden
            If actAnimate Then
                Dim duration As Integer = actOptionsAllgemein.getOption("System", "AnimationTime", dbFeldTyp.typGanzeZahl, 500)
                If duration > 0 Then
                    actTa = New Animation.ThicknessAnimation()
                    actTa.Duration = New Duration(New TimeSpan(0, 0, 0, 0, duration))
                End If
            End If
            ' Without a slide, opening needs nothing more because callers already called
            ' showWindow(True); closing hides at once.
            If actTa Is Nothing Then
                If Not actEinblenden Then
                    showWindow(False)
                End If
            Else
                ' The offset is the border's rendered width toward the screen edge: for a right
                ' dock 300 wide, closing animates the margin from 0 to (0, 0, -300, 0) and opening
                ' runs the reverse.
                Dim bWidth As Double = actWindowRahmen.ActualWidth
                Dim nThick As Thickness
                If actDockRight Then
                    nThick = New Thickness(0, 0, -bWidth, 0)
                Else
                    nThick = New Thickness(-bWidth, 0, 0, 0)
                End If
                If Not einblenden Then
                    actTa.From = New Thickness(0)
                    actTa.To = nThick
                Else
                    actTa.From = nThick
                    actTa.To = New Thickness(0)
                End If
                actWindowRahmen.BeginAnimation(MarginProperty, actTa)
            End If
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub
    Private Sub actTa_Completed(sender As Object, e As EventArgs) Handles actTa.Completed
        Try
            ' Hiding only after a slide out keeps the window visible during the motion.
            If Not actEinblenden Then
                showWindow(False)
            End If
            ' Clearing actTa here reopens the guards in close, MouseEnter and DragEnter.
            actWindowRahmen.Margin = New Thickness(0)
            actTa = Nothing
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub
    ''' <summary>
    ''' Returns False on an error; IsVisible is also False while any ancestor is hidden.
    ''' </summary>
    Public Function isContentVisible() As Boolean
        isContentVisible = False
        Try
            isContentVisible = actWindowDock.IsVisible
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Function
End Class
