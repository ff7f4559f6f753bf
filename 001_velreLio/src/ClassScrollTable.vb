' Lays out a table as a DockPanel: a title panel and a header row docked to the top, a footer row
' docked to the bottom, and the data rows filling what is left. When the footer scrolls
' horizontally, the offset is passed on to the header and the data, so the columns stay aligned.
Imports System.Windows
Imports System.Windows.Controls
Imports dalteVio
Imports elteTra

Public Class ClassScrollTable
    Inherits DockPanel
    Public actTitelPanel As New StackPanel
    Public WithEvents actKopf As New ClassScrollZeile(Orientation.Horizontal, Orientation.Horizontal, ScrollBarVisibility.Disabled, ScrollBarVisibility.Disabled, ScrollBarVisibility.Hidden, ScrollBarVisibility.Visible)
    Public WithEvents actDaten As New ClassScrollZeile(Orientation.Vertical, Orientation.Vertical, ScrollBarVisibility.Hidden, ScrollBarVisibility.Hidden, ScrollBarVisibility.Hidden, ScrollBarVisibility.Visible)
    Public WithEvents actFuss As New ClassScrollZeile(Orientation.Horizontal, Orientation.Horizontal, ScrollBarVisibility.Visible, ScrollBarVisibility.Disabled, ScrollBarVisibility.Visible, ScrollBarVisibility.Visible)
    Public Sub New()
        Try
            DockPanel.SetDock(actTitelPanel, Dock.Top)
            Children.Add(actTitelPanel)
            DockPanel.SetDock(actKopf, Dock.Top)
            Children.Add(actKopf)
            DockPanel.SetDock(actFuss, Dock.Bottom)
            Children.Add(actFuss)
            ' This is added last and without a dock, so with the DockPanel's default last-child
            ' fill the data area takes the space left between header and footer.
            Children.Add(actDaten)

        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub
    ''' <summary>
    ''' The footer's new X offset is applied to the header and the data alike.
    ''' </summary>
    Private Sub actFuss_scrollChangedX(offset As Double) Handles actFuss.scrollChangedX
        Try
            actKopf.scrollDatenX(offset)
            actDaten.scrollDatenX(offset)
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub
End Class
