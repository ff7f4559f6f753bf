' Tree node for one object definition in an object selection tree, labelled with the definition's
' name and tied to the shared ClassObjektAuswahlMain settings. Child nodes are not built up front:
' the first Expanded event fills them through insertObjekteBaum, and a flag stops later expansions
' from inserting again. A pending focus request is served after the next layout pass. Preview
' expand and collapse requests are passed on to the owning tree view, which may cancel them.
Imports elteTra
Imports elteTra.ModulMeldung

Public Class ClassObjektAuswahl
    Inherits ClassTreeViewItem

    Public actAuswahlMain As ClassObjektAuswahlMain
    Public actDef As ClassObjektDefinition
    ''' <summary>
    ''' Becomes True once the children have been inserted.
    ''' </summary>
    Public actSöhneAngelegt As Boolean = False
    ''' <summary>
    ''' One-shot request: when set, the next LayoutUpdated focuses this node and resets the flag.
    ''' </summary>
    Public actSetFocusOnLayoutUpdated As Boolean = False

    'Konstruktor
    Public Sub New(auswahlMain As ClassObjektAuswahlMain, def As ClassObjektDefinition, bildIndex As String)
        MyBase.New(auswahlMain.actApplikationUI.actStyleset.getTextStylex(ClassStyleSet.typTextStyles.styleText), def.actBezeichnung, bildIndex, def.actIsGroup, False, Nothing, False)
        '
        Me.actAuswahlMain = auswahlMain
        Me.actDef = def
    End Sub

    'Knoten geöffnet
    Private Sub actKnoten_Expanded() Handles Me.Expanded
        '
        Try
            If Me.actSöhneAngelegt Then Exit Sub
            ' Set before inserting, so a nested or repeated Expanded event cannot insert the
            ' children twice; if the insertion throws, the flag stays set.
            Me.actSöhneAngelegt = True
            'TreeViewItems (Objekte) einfügen
            insertObjekteBaum(Me.actAuswahlMain, Me, Me.actDef, Nothing)
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    'Vater-Auswahlelement zurückgeben
    Public Function getVaterAuswahl() As ClassObjektAuswahl
        '
        Try
            If IsNothing(Me.Parent) Then Exit Function
            ' Exact type comparison: a parent of a derived type, like any other parent, yields
            ' Nothing.
            If Me.Parent.GetType Is GetType(ClassObjektAuswahl) Then
                Return CType(Me.Parent, ClassObjektAuswahl)
            End If
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Function

    'Layout fertig neu berechnet
    Private Sub ClassObjektAuswahl_LayoutUpdated(sender As Object, e As System.EventArgs) Handles Me.LayoutUpdated
        '
        Try
            If Me.actSetFocusOnLayoutUpdated Then
                Me.actSetFocusOnLayoutUpdated = False
                Me.Focus()
            End If
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    'Preview Expand/Collapse
    Private Sub ClassObjektAuswahl_previewChangeExpanded(flagExpanding As Boolean, ByRef abbruch As Boolean) Handles Me.previewChangeExpanded
        '
        Try
            ' abbruch is passed ByRef so a handler on the tree view can cancel the expand or
            ' collapse of this node.
            Me.actTreeView.raisePreviewChangeExpanded(flagExpanding, Me, abbruch)
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub
End Class
