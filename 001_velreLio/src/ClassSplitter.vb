' Resizes a neighbouring element by dragging. An invisible Thumb covering this thin canvas
' captures the drag, and each delta changes the target's Height (horizontal splitter) or Width
' (vertical), clamped to a minimum and an optional maximum. The size is restored from and saved to
' the general options under section "Splitter", with the register entry as key, so an empty entry
' turns persistence off. Listeners get start when a drag begins, sized on every change, and fertig
' with the final rendered size. A drag counts only while actChangeSplitter is set; DragStarted
' sets it, and cancel or DragCompleted clears it.
Option Compare Text
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports dalteVio
Imports elteTra

Public Class ClassSplitter
    Inherits Canvas
    'Ctl bei Resize vergrößern bzw verkleinern
    'SplitterCTL, um horizontals verschieben zu können
    Private Const defaultSplitterSize As Integer = 300
    ''' <summary>
    ''' Opacity 0 keeps the Thumb invisible while it still receives mouse input; SizeChanged
    ''' stretches it over the whole splitter.
    ''' </summary>
    Public WithEvents actDragger As New Primitives.Thumb
    Public Event start()
    Public Event fertig(newSize As Double)
    Public Event sized(newSize As Double)
    Public actCtl As FrameworkElement
    Public actHorizontal As Boolean
    ''' <summary>
    ''' When True the target lies right of or below the splitter, so the drag direction is inverted.
    ''' </summary>
    Public actSplitRightBottom As Boolean
    Public actMinSize As Double
    ''' <summary>
    ''' Zero or less means no upper limit; setMaxSize changes it and also clamps the current size.
    ''' </summary>
    Private actMaxSize As Double
    ''' <summary>
    ''' True only between DragStarted and DragCompleted or cancel; DragDelta and DragCompleted do
    ''' nothing while it is False.
    ''' </summary>
    Public actChangeSplitter As Boolean = False
    Public actRegisterEintrag As String

    Public Sub New(ctl As FrameworkElement, horizontal As Boolean,
                   Optional minSize As Double = 2, Optional maxSize As Double = 0, Optional splitRightBottom As Boolean = False, Optional registerEintrag As String = "",
                   Optional defaultSize As Integer = defaultSplitterSize)
        Try
            actCtl = ctl
            actHorizontal = horizontal
            actMinSize = minSize
            actMaxSize = maxSize
            actSplitRightBottom = splitRightBottom
            actRegisterEintrag = registerEintrag
            actDragger.Opacity = 0
            Children.Add(actDragger)

            ' Runs before the splitter's own 4-pixel thickness is set, because it only touches the
            ' target element.
            setSize(defaultSize)

            If horizontal = True Then
                Height = 4
                Cursor = Cursors.SizeNS
            Else
                Width = 4
                Cursor = Cursors.SizeWE
            End If
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub
    ''' <summary>
    ''' Reads the stored size, passing defaultSize as the option's default, then clamps it and
    ''' applies it to the target. Example: minSize 2, maxSize 150, stored 300 gives 150. Nothing
    ''' changes when there is no register entry or no target.
    ''' </summary>
    Public Sub setSize(Optional defaultSize As Integer = defaultSplitterSize)
        Try
            If actRegisterEintrag = "" Or actCtl Is Nothing Then Exit Sub
            Dim size As Double = CDbl(actOptionsAllgemein.getOption("Splitter", actRegisterEintrag, dbFeldTyp.typGanzeZahl, defaultSize))
            If size < actMinSize Then size = actMinSize
            If actMaxSize > 0 AndAlso size > actMaxSize Then size = actMaxSize
            If actHorizontal = True Then
                actCtl.Height = size
            Else
                actCtl.Width = size
            End If
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    Public Sub setMaxSize(maxSize As Double)
        Try
            actMaxSize = maxSize
            If actHorizontal = True Then
                If actMaxSize > 0 AndAlso actCtl.Height > actMaxSize Then actCtl.Height = actMaxSize
            Else
                If actMaxSize > 0 AndAlso actCtl.Width > actMaxSize Then actCtl.Width = actMaxSize
            End If
            ' An unset Height or Width is NaN, so the rendered size is reported instead.
            Dim size As Double = If(actHorizontal, actCtl.Height, actCtl.Width)
            If Double.IsNaN(size) Then size = If(actHorizontal, actCtl.ActualHeight, actCtl.ActualWidth)
            RaiseEvent sized(size)
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub
    Public Sub setCtl(ctl As FrameworkElement, Optional defaultSize As Integer = defaultSplitterSize)
        Try
            actCtl = ctl
            setSize(defaultSize)
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub
    ''' <summary>
    ''' Clearing the flag mid-drag makes the remaining DragDelta and DragCompleted calls return
    ''' early, so there is no further resizing, nothing is saved and no fertig event is raised.
    ''' </summary>
    Public Sub cancel()
        Try
            If actChangeSplitter = False Then Exit Sub
            actChangeSplitter = False
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    Private Sub actDragger_DragStarted(sender As Object, e As Primitives.DragStartedEventArgs) Handles actDragger.DragStarted
        Try
            actChangeSplitter = True
            RaiseEvent start()
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    Private Sub actDragger_DragCompleted(sender As Object, e As Primitives.DragCompletedEventArgs) Handles actDragger.DragCompleted
        Try
            If actChangeSplitter = False Then Exit Sub
            actChangeSplitter = False

            e.Handled = True
            ' The rendered ActualHeight or ActualWidth is saved, which can differ from the value
            ' set during the drag when layout constrains the element.
            Dim size As Double
            If actHorizontal = True Then
                size = actCtl.ActualHeight
            Else
                size = actCtl.ActualWidth
            End If
            If actRegisterEintrag <> "" Then
                actOptionsAllgemein.setOption("Splitter", actRegisterEintrag, dbFeldTyp.typGanzeZahl, size)
            End If

            RaiseEvent fertig(size)
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    ''' <summary>
    ''' Adds the drag change to the current explicit size, clamps the result and raises sized.
    ''' Example: horizontal, Height 300, VerticalChange +20 gives 320, or 280 with
    ''' actSplitRightBottom, since dragging down then moves the edge into the target.
    ''' </summary>
    Private Sub actDragger_DragDelta(sender As Object, e As Primitives.DragDeltaEventArgs) Handles actDragger.DragDelta
        Try
            If actChangeSplitter = False Then Exit Sub
            e.Handled = True

            Dim size As Double
            Dim change As Double
            If actHorizontal = True Then
                If actSplitRightBottom = True Then
                    change = -e.VerticalChange
                    size = actCtl.Height + change
                Else
                    change = e.VerticalChange
                    size = actCtl.Height + change

                End If
                If size < actMinSize Then size = actMinSize
                If actMaxSize > 0 AndAlso size > actMaxSize Then size = actMaxSize
                actCtl.Height = size
            Else
                If actSplitRightBottom = True Then
                    change = -e.HorizontalChange
                    size = actCtl.Width + change
                Else
                    change = e.HorizontalChange
                    size = actCtl.Width + change
                End If
                If size < actMinSize Then size = actMinSize
                If actMaxSize > 0 AndAlso actMaxSize > 0 AndAlso size > actMaxSize Then size = actMaxSize
                actCtl.Width = size
            End If

            RaiseEvent sized(size)
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    ''' <summary>
    ''' Keeps the Thumb the same size as the splitter so the whole strip can be grabbed.
    ''' </summary>
    Private Sub ClassSplitter_SizeChanged(sender As Object, e As SizeChangedEventArgs) Handles Me.SizeChanged
        Try
            actDragger.Width = ActualWidth
            actDragger.Height = ActualHeight
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub
End Class
