' Shows a modal picker in which the user chooses an object definition from a tree and hands the
' choice back in the public field actObjektDefinition. The constructor fills the tree either below
' one given definition, whose root node is expanded, or with the whole object tree, and then
' preselects a matching item. Selection changes keep the OK button in step with the rules that
' selekt applies on OK or double-click. checkWindowSize is called with the key "Objects", passing
' True on opening and False on closing.
Imports System.Windows.Media
Imports elteTra
Imports dalteVio

Public Class FormularObjektauswahl

    Private actApplikationUI As ClassApplikationUI
    Private actGruppenAuswählbar As Boolean

    ''' <summary>
    ''' Stays Nothing when the dialog is cancelled or closed without a valid selection, so callers
    ''' should test it after the window closes.
    ''' </summary>
    Public actObjektDefinition As ClassObjektDefinition = Nothing

    Public Sub New(ByVal def As ClassObjektDefinition, ByVal alleAbleitungen As Boolean, ByVal dialogTitle As String, ByVal applikationUI As ClassApplikationUI, ByVal selObjektDef As ClassObjektDefinition, ByVal checkOpen As Boolean, ByVal checkInsert As Boolean, ByVal gruppenAuswählbar As Boolean, ByVal inclHidden As Boolean, Optional ByVal zusatzSelektion As String = "", Optional ByVal expandAll As Boolean = False, Optional ByVal nurHauptgruppen As Boolean = False)




        Try


            Me.InitializeComponent()


            checkWindowSize(Me, "Objects", True)

            Me.Title = dialogTitle

            Me.actApplikationUI = applikationUI
            Me.actGruppenAuswählbar = gruppenAuswählbar

            ' Assigning the WithEvents field hooks the Handles actTw handlers below; creating
            ' another tree later would move them to the new instance.
            Me.actTw = New ClassTreeview(applikationUI.actStyleset)
            Me.actTw.BorderBrush = Brushes.Transparent

            'auswahl der objekte einfügen
            Dim OA As New ClassObjektAuswahlMain(Me.actApplikationUI, inclHidden, checkOpen, checkInsert,
                                                 alleAbleitungen, zusatzSelektion, expandAll, nurHauptgruppen)

            If def IsNot Nothing Then
                ' Only the subtree of def is inserted here; the node returned is expanded so its
                ' children are visible at once.
                Dim jd As ClassObjektAuswahl = ModulObjektAuswahl.insertObjAuswahl(OA, Me.actTw, Nothing, Me.actApplikationUI.actStyleset.getTextStylex(ClassStyleSet.typTextStyles.styleDatenfeld), def, False, False)
                If jd IsNot Nothing Then jd.IsExpanded = True
            Else
                ModulObjektAuswahl.insertObjekteBaum(OA, Nothing, Nothing, Me.actTw)
            End If

            Me.actScrollViewer.Content = Me.actTw

            If selObjektDef IsNot Nothing Then
                ' Only the entries of the tree's items collection are compared, by reference, and
                ' the first match is selected.
                For Each tw As ClassObjektAuswahl In Me.actTw.items
                    If selObjektDef Is tw.actDef Then
                        tw.selectItem(False)
                        Exit For
                    End If
                Next


                selObjektDef = Nothing
            End If

            ' Sets the initial OK state explicitly rather than relying on a selection event from
            ' the preselection.
            enableMenu()

        Catch ex As Exception
            showError(ex)
        End Try


    End Sub

    Private Sub FormularObjektAuswählen_Closed(sender As Object, e As EventArgs) Handles Me.Closed

        Try

            checkWindowSize(Me, "Objects", False)


        Catch ex As Exception
            showError(ex)
        End Try

    End Sub

    Private Sub btnAbbruch_Click() Handles btnAbbruch.Click

        Try

            Me.Close()

        Catch ex As Exception
            showError(ex)
        End Try

    End Sub

    Private Sub btnHilfe_Click() Handles btnHilfe.Click

        Try

            openHelp(Me.actApplikationUI.actApplikation.actApplHilfeDatei, "objectSelection")

        Catch ex As Exception
            showError(ex)
        End Try

    End Sub

    Private Sub btnOk_Click() Handles btnOk.Click

        Try

            selekt()

        Catch ex As Exception
            showError(ex)
        End Try

    End Sub

    Private Sub selekt()


        Try

            Dim n As ClassObjektAuswahl = Me.actTw.SelectedItem

            If n Is Nothing Then Exit Sub

            ' A group is rejected silently and the dialog stays open, matching the disabled OK
            ' button from enableMenu.
            If n.actDef.actIsGroup And Not Me.actGruppenAuswählbar Then Exit Sub

            Me.actObjektDefinition = n.actDef

            Me.Close()


        Catch ex As Exception
            showError(ex)
        End Try


    End Sub

    Private Sub enableMenu()

        Try

            Dim n As ClassObjektAuswahl = Me.actTw.SelectedItem

            If n Is Nothing Then
                Me.btnOk.IsEnabled = False
            Else
                ' For example, a selected group with actGruppenAuswählbar False gives False Or
                ' False, so OK is disabled.
                Me.btnOk.IsEnabled = Me.actGruppenAuswählbar Or Not n.actDef.actIsGroup
            End If


        Catch ex As Exception
            showError(ex)
        End Try

    End Sub

    Private Sub actTw_MouseDoubleClick() Handles actTw.MouseDoubleClick

        Try

            ' Double-clicking empty space or an expander with nothing selected does nothing.
            If Me.actTw.SelectedItem Is Nothing Then Exit Sub
            selekt()

        Catch ex As Exception
            showError(ex)
        End Try

    End Sub

    Private Sub actTw_SelectedItemChanged() Handles actTw.SelectedItemChanged

        Try

            enableMenu()


        Catch ex As Exception
            showError(ex)
        End Try

    End Sub

    Private Sub actScrollViewer_PreviewMouseWheel(sender As Object, e As System.Windows.Input.MouseWheelEventArgs) Handles actScrollViewer.PreviewMouseWheel

        Try

            ' Marking the event handled stops the default scrolling so the wheel scrolls the outer
            ' viewer by hand.
            e.Handled = True
            ' Wheel up gives a positive Delta, such as 120, so the offset shrinks by 120 and the
            ' content moves up.
            Me.actScrollViewer.ScrollToVerticalOffset(Me.actScrollViewer.VerticalOffset - e.Delta)

        Catch ex As Exception
            showError(ex)
        End Try


    End Sub

    Private WithEvents actTw As ClassTreeview


End Class
