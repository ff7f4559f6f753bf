' Builds a context menu for a preview window with a single item that moves the preview's button
' panel between the top and bottom of its DockPanel. The constructor adds the item with empty text
' and calls updateMenuPositionKnöpfe to label it. The click handler flips the docking and saves
' the new position as a global user option. It then relabels the item so that it always offers the
' opposite position.
Imports System.Windows.Controls
Imports elteTra

Public Class ClassKontextMenuVorschau
    Inherits ContextMenu

    Public actVorschau As ClassVorschau
    Public WithEvents actMenuPositionKnöpfe As ClassMenuItem

    Public Sub New(ByVal vorschau As ClassVorschau)
        Try
            ' The vorschau must be stored before updateMenuPositionKnöpfe runs, because that
            ' method reads the button panel through it.
            Me.actVorschau = vorschau
            ' Text and image start empty and are filled in by updateMenuPositionKnöpfe two lines
            ' later.
            actMenuPositionKnöpfe = New ClassMenuItem("", "", "")
            Me.Items.Add(actMenuPositionKnöpfe)
            updateMenuPositionKnöpfe()
        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")
        End Try
    End Sub

    Private Sub actMenuPositionKnöpfe_ClickX() Handles actMenuPositionKnöpfe.ClickX
        Try
            'Position umschalten
            Dim newDock As Dock
            ' Only Top and Bottom are switched; the item never offers other dock values.
            Select Case DockPanel.GetDock(actVorschau.actPanelKnöpfe)
                Case Dock.Top
                    newDock = Dock.Bottom
                Case Dock.Bottom
                    newDock = Dock.Top
            End Select
            DockPanel.SetDock(actVorschau.actPanelKnöpfe, newDock)
            ' The saved value is the Dock enum number, 3 for Bottom and 1 for Top.
            actVorschau.actApplikationUI.actApplikation.setGlobalUserOption("DokVorschau", "KnopfPosition", dbFeldTyp.typText, CInt(newDock))
            updateMenuPositionKnöpfe()
        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")
        End Try
    End Sub

    Private Sub updateMenuPositionKnöpfe()
        Dim tx As String = ""
        Dim img As String = ""
        Try
            ' The label and icon name the position the panel will move to, so a panel docked at
            ' Top gets a down arrow.
            Select Case DockPanel.GetDock(actVorschau.actPanelKnöpfe)
                Case Dock.Top
                    tx = "Knöpfe unten anzeigen"
                    img = "arrow_down_blue.ico"
                Case Dock.Bottom
                    tx = "Knöpfe oben anzeigen"
                    img = "arrow_up_blue.ico"
            End Select
            actMenuPositionKnöpfe.text = tx
            actMenuPositionKnöpfe.setImage(img)
        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")
        End Try
    End Sub
End Class
