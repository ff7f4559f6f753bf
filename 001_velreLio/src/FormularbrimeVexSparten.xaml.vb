' Shows a tree of ClassSpartenAuswahl entries and hands the chosen entry's identifiers back
' through two public fields. The constructor builds the tree with insertSpartenBaum, places it in
' the scroll viewer and sets the OK button state. Selection changes run enableMenu again. OK, or a
' double-click on an entry without children, runs selekt, which copies the IDs and closes the
' window. checkWindowSize is called with True on open and False on close, both under the key
' "Products".
Imports elteTra.ModulMeldung
Imports dalteVio.ModulWindow
Imports System
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Media

''' <summary>
''' Interaction logic for FormularbrimeVexSparten.xaml
''' </summary>
Partial Public Class FormularbrimeVexSparten

    Private actApplikationUI As ClassApplikationUI

    ''' <summary>
    ''' Output field: it is assigned only by selekt, so it stays Nothing unless a selection was
    ''' confirmed.
    ''' </summary>
    Public actIDHauptsparte As String
    ''' <summary>
    ''' Output field: the constructor argument is stored here and then overwritten with an empty
    ''' string at the end of construction, so after closing it holds a confirmed selection's ID or
    ''' "".
    ''' </summary>
    Public actIDSparte As String

    ''' <summary>
    ''' Declared WithEvents so that the Handles clauses for double-click and selection change attach
    ''' to the tree created in the constructor.
    ''' </summary>
    Private WithEvents actTw As ClassTreeview

    ''' <summary>
    ''' ct-Konstruktor
    ''' </summary>
    ''' <param name="applikationUI"></param>
    ''' <param name="IDSparte"></param>
    ''' <remarks></remarks>
    Sub New(ByVal applikationUI As ClassApplikationUI,
            ByVal IDSparte As String,
            ByVal info As String,
            ByVal showHide As Boolean)

        Try
            ' This call is required by the designer.
            InitializeComponent()

            ' Set Window Size
            checkWindowSize(Me, "Products", True)

            actApplikationUI = applikationUI
            actIDSparte = IDSparte
            Me.Title = info


            ' *** Treeview ---------------------- *** 
            actTw = New ClassTreeview(applikationUI.actStyleset)

            actTw.BorderBrush = Brushes.Transparent

            ' Fills actTw using applikationUI and passes showHide through unchanged.
            Call insertSpartenBaum(applikationUI,
                                   Nothing,
                                   "",
                                   showHide,
                                   actTw)

            actScrollViewer.Content = actTw

            ' *** Menüpunkte bearbeiten --------- *** 
            enableMenu()

            ' Clearing this field lets a caller tell a window closed by Cancel or the title bar
            ' (empty) apart from a confirmed selection.
            actIDSparte = ""

        Catch ex As Exception
            ' Errors are shown rather than rethrown, so the window can still open with a partly
            ' built tree.
            showError(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Fenster schliessen
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub FormularListe_Closed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Closed
        Try
            ' Set Window Size
            checkWindowSize(Me, "Products", False)
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Hilfe
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub btnHilfe_Click() Handles btnHilfe.Click
        Try
            Call openHelp(actApplikationUI.actApplikation.actApplHilfeDatei, "productSelection")
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Abbruch
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub btnAbbruch_Click() Handles btnAbbruch.Click
        Try
            ' Close Window
            Me.Close()
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Drucken
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub btnDrucken_Click() Handles btnDrucken.Click
        Try
            Call dokumentDrucken(actTw)
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' OK-Button
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub btnOk_Click() Handles btnOk.Click
        Try
            Call selekt()
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    Private Sub selekt()
        Try

            Dim item As ClassSpartenAuswahl

            ' If nothing is selected, the result is Nothing and the window stays open. A selected
            ' node of another type makes CType throw, and that error is shown by the handler
            ' below.
            item = CType(actTw.SelectedItem, ClassSpartenAuswahl)

            If item Is Nothing Then Exit Sub

            ' Both IDs are set before Close, so they are already filled when the Closed event runs
            ' and when the caller reads them.
            Me.actIDSparte = item.actIDSparte
            Me.actIDHauptsparte = item.actIDHauptsparte

            ' Close the window
            Me.Close()

        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Seiten - Menübuttons setzen
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub enableMenu()
        ' ***
        ' *** Seiten - Menü
        ' ***
        Dim [enabled] As Boolean = False
        Try

            ' OK is enabled only while a ClassSpartenAuswahl is selected. This method runs once at
            ' construction and again on every selection change.
            If CType(actTw.SelectedItem, ClassSpartenAuswahl) Is Nothing Then
                enabled = False
            Else
                enabled = True
            End If
            btnOk.IsEnabled = enabled

        Catch ex As Exception
            showError(ex)
        End Try


    End Sub

    ''' <summary>
    ''' Browsersteuerung - DoubleClick
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub actTw_MouseDoubleClick() Handles actTw.MouseDoubleClick
        Try

            Dim item As ClassSpartenAuswahl

            item = CType(actTw.SelectedItem, ClassSpartenAuswahl)

            If item Is Nothing Then Exit Sub

            ' A double-click confirms only entries with no children; on a parent node it does
            ' nothing here.
            If item.itemsCount > 0 Then Exit Sub

            '<---- hier die Aktion


            Call selekt()

        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Browsersteuerung - Selektionswechsel
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub actTw_SelectedItemChanged() Handles actTw.SelectedItemChanged

        Try
            Call enableMenu()
        Catch ex As Exception
            showError(ex)
        End Try

    End Sub

    ''' <summary>
    ''' PreviewMousewheel Event: Scrollen mit der Mousewheel
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub actScrollViewer_PreviewMouseWheel(sender As Object, e As System.Windows.Input.MouseWheelEventArgs) Handles actScrollViewer.PreviewMouseWheel
        Try
            'Disable zooming in control
            e.Handled = True
            ' Delta is positive when the wheel rolls up, so subtracting it scrolls toward the top;
            ' for example, a Delta of 120 lowers the offset by 120. Setting Handled first keeps
            ' the tree from also processing the wheel.
            actScrollViewer.ScrollToVerticalOffset(actScrollViewer.VerticalOffset - e.Delta)
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

End Class
