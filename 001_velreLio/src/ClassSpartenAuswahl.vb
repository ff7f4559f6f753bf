' Tree node for one category record that keeps its IDs, hide flag, tax and UI context, and loads
' its children lazily: the first time it is expanded while it has no children, it calls
' insertSpartenBaum with its own ID as the parent, so each level is read only on demand.
Imports elteTra

Public Class ClassSpartenAuswahl
    Inherits ClassTreeViewItem
    Public actIDSparte As String
    Public actIDHauptsparte As String
    Public actShowHide As Boolean
    Public actHide As Boolean
    Public actTax As Double
    Public actApplikationUI As ClassApplikationUI

    Public Sub New(ByVal applikationUI As ClassApplikationUI, ByVal IDSparte As String, ByVal IDHauptsparte As String, ByVal text As String, ByVal bildIndex As String,
                   ByVal flagOrdner As Boolean, ByVal showHide As Boolean, ByVal typ As ClassStyleSet.typTextStyles, ByVal textFarbe As System.Windows.Media.Brush, ByVal hide As Boolean,
                   ByVal tax As Double)
        ' The text style is looked up in the application's style set from typ. A textFarbe of
        ' Nothing keeps the base class's foreground.
        MyBase.New(applikationUI.actStyleset.getTextStylex(typ), text, bildIndex, flagOrdner, False, Nothing, False)
        If textFarbe IsNot Nothing Then textForeground = textFarbe
        actApplikationUI = applikationUI
        actIDSparte = IDSparte
        actIDHauptsparte = IDHauptsparte
        actShowHide = showHide
        actHide = hide
        actTax = tax
    End Sub

    Private Sub actKnoten_Expanded() Handles Me.Expanded
        Try

            ' Children already present mean this level was loaded before, so re-expanding returns
            ' early instead of adding the same records a second time.
            If itemsCount > 0 Then Exit Sub
            insertSpartenBaum(actApplikationUI, Me, actIDSparte, actShowHide, Nothing)
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub
End Class
