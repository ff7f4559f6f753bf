' Builds one row of two scroll viewers: an info part docked on the left and a data part that fills
' the rest of the row. Each viewer wraps a StackPanel whose orientation and scroll bar visibility
' come from the constructor. Vertical offsets are mirrored both ways, so the two parts always
' scroll up and down together. Horizontal scrolling of the data part is raised as scrollChangedX,
' and scrollDatenX applies such an offset, so one row's event can drive another row.
Imports System.Windows.Controls
Imports elteTra

Public Class ClassScrollZeile
    Inherits DockPanel
    Public WithEvents actInfoViewer As New ClassScrollViewer
    Public actInfoPanel As New StackPanel
    Public WithEvents actDatenViewer As New ClassScrollViewer
    Public actDatenPanel As New StackPanel
    Public Event scrollChangedX(ByVal offset As Double)
    Public Sub New(ByVal infoOrientation As Orientation, datenOrientation As Orientation,
                   ByVal infoX As ScrollBarVisibility, ByVal infoY As ScrollBarVisibility,
                   ByVal datenX As ScrollBarVisibility, ByVal datenY As ScrollBarVisibility)
        Try

            actInfoPanel.Orientation = infoOrientation
            actInfoViewer.HorizontalScrollBarVisibility = infoX
            actInfoViewer.VerticalScrollBarVisibility = infoY
            actInfoViewer.Content = actInfoPanel

            ' The info viewer is docked left, and the data viewer is added last, so with the
            ' DockPanel default it takes the remaining width.
            DockPanel.SetDock(actInfoViewer, Dock.Left)
            Me.Children.Add(actInfoViewer)

            actDatenPanel.Orientation = datenOrientation
            actDatenViewer.HorizontalScrollBarVisibility = datenX
            actDatenViewer.VerticalScrollBarVisibility = datenY
            actDatenViewer.Content = actDatenPanel
            Me.Children.Add(actDatenViewer)


        Catch ex As Exception
            ModulMeldung.showError(ex)
        End Try

    End Sub

    Private Sub actDatenViewer_ScrollChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.ScrollChangedEventArgs) Handles actDatenViewer.ScrollChanged
        Try
            ' Comparing first stops endless feedback: scrolling one viewer raises the other's
            ' ScrollChanged, which then finds equal offsets and does nothing.
            If actInfoViewer.ContentVerticalOffset <> e.VerticalOffset Then
                actInfoViewer.ScrollToVerticalOffset(e.VerticalOffset)
            End If
            ' Only real horizontal movement is reported, so vertical scrolls and extent changes
            ' don't raise scrollChangedX.
            If e.HorizontalChange <> 0 Then
                RaiseEvent scrollChangedX(e.HorizontalOffset)
            End If
        Catch ex As Exception
            ModulMeldung.showError(ex)
        End Try
    End Sub
    Public Sub scrollDatenX(ByVal offset As Double)
        Try
            ' Skipping equal offsets ends the loop when two rows forward scrollChangedX to each
            ' other's scrollDatenX.
            If actDatenViewer.ContentHorizontalOffset <> offset Then
                actDatenViewer.ScrollToHorizontalOffset(offset)
            End If
        Catch ex As Exception
            ModulMeldung.showError(ex)
        End Try
    End Sub
    Private Sub actInfoViewer_ScrollChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.ScrollChangedEventArgs) Handles actInfoViewer.ScrollChanged
        Try
            If actDatenViewer.ContentVerticalOffset <> e.VerticalOffset Then
                actDatenViewer.ScrollToVerticalOffset(e.VerticalOffset)
            End If
        Catch ex As Exception
            ModulMeldung.showError(ex)
        End Try
    End Sub
End Class
