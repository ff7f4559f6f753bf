' Shows one value of a relation's grouping property as a tree node whose children are the related
' records in that group. Expanding the node starts a background load of those records, and the
' completion handler turns them into child record nodes. Collapsing the node discards the
' children. The parent relation node supplies the sub-object definition, the selection and the
' grouping property. actSelRecord marks one record to be re-selected after the next load.
Option Compare Text
Imports System.ComponentModel
Imports System.Windows
Imports elteTra
Imports dalteVio


Public Class ClassGruppeTV : Inherits ClassEintragTV
    ''' <summary>
    ''' The raw grouping value this node stands for; the constructor formats it into the node's
    ''' title text.
    ''' </summary>
    Public actGruppenWert As Object
    ''' <summary>
    ''' Declared WithEvents so the DoWork and RunWorkerCompleted handlers below attach; each
    ''' expansion that is not blocked creates a fresh worker.
    ''' </summary>
    Private WithEvents actBwExpand As BackgroundWorker
    ''' <summary>
    ''' Written on the worker thread in DoWork and read in RunWorkerCompleted; it is reset to
    ''' Nothing at the start of each load, so an aborted or failed load inserts nothing.
    ''' </summary>
    Private actRecords As ClassObjektRecordset
    ''' <summary>
    ''' Consumed and cleared by insertEinträge, so it affects only the next rebuild of the children.
    ''' </summary>
    Public actSelRecord As ClassObjektRecord

    Public Sub New(rel As ClassRelationTV, gruppenWert As Object)
        MyBase.New(
            rel.actRecordNavigation.actApplikationUI.actStyleset.getTextStylex(ClassStyleSet.typTextStyles.styleGruppeTitel),
            typFormularDaten.gruppe,
            rel.actRecordNavigation,
            rel.actRecordNavigation.actApplikationUI.actApplikation.actDatenordnerBenutzer.actDatenordnerZugriff.eigenschaftToString(rel.actGruppenEigenschaft, gruppenWert, True), "", "55", True)
        ' Set after the base constructor; the loading and inserting code treats this parent as the
        ' relation node.
        actVaterTV = rel
        actGruppenWert = gruppenWert
    End Sub
    Public Function getVaterRelationTV() As ClassRelationTV
        Dim ret As ClassRelationTV = Nothing
        Try
            ' Yields Nothing for a missing parent or one that is not a relation node, so callers
            ' must handle Nothing.
            If actVaterTV Is Nothing OrElse actVaterTV.actTyp <> typFormularDaten.relation Then Exit Try
            ret = actVaterTV
        Catch ex As Exception
            Call showError(ex)
        End Try
        Return ret
    End Function
    Public Function getGruppenEigenschaft() As ClassObjektEigenschaft
        Dim ret As ClassObjektEigenschaft = Nothing
        Try
            Dim rel As ClassRelationTV = getVaterRelationTV()
            If rel Is Nothing Then Exit Try
            ret = rel.actGruppenEigenschaft
        Catch ex As Exception
            Call showError(ex)
        End Try
        Return ret
    End Function
    Public Sub insertDatensätze()
        Try
            If actTyp = typFormularDaten.formular Then Exit Sub
            ' While a load is still running, a new expand request is dropped rather than queued.
            If actBwExpand IsNot Nothing AndAlso actBwExpand.IsBusy = True Then Exit Sub
            actBwExpand = New BackgroundWorker
            actBwExpand.RunWorkerAsync()
        Catch ex As Exception
            Call showError(ex)
        End Try
    End Sub
    Private Sub actBwExpand_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) Handles actBwExpand.DoWork
        Try
            actRecords = Nothing
            Dim relation As ClassRelationTV = actVaterTV
            If relation Is Nothing Then Exit Sub
            Dim rel As ClassObjektDefinition = relation.actEigenschaft.getUnterObjektDefinition
            If rel Is Nothing Then Exit Sub
            Dim vaterdatensatz As ClassDatensatzTV = relation.getVaterDatensatzTV
            If vaterdatensatz Is Nothing Then Exit Sub
            ' The relation builds the query selection with this group node passed in.
            Dim selektion As String = relation.getSelektion(Me)
            Dim del_at As deleteAuswahl = vaterdatensatz.getDelAuswahl
            ' With short-info fields "a,b" the list becomes "a,b,system_delete_at,<bound field>";
            ' with none it starts at system_delete_at without a leading comma.
            Dim fields As String = eigenschaftenToFelder(rel.getKurzinfoEigenschaften, False)
            If fields <> "" Then fields &= ","
            fields &= "system_delete_at," & relation.actGruppenEigenschaft.actGebundenAn
            ' Runs on the worker thread, so nothing here touches the UI; the nodes are built after
            ' completion.
            actRecords = actApplikationUI.actApplikation.loadRecords(rel, fields, selektion, "", 0, True, del_at, Nothing, Nothing)
        Catch ex As Exception
            Call showError(ex)
        End Try
    End Sub
    Private Sub actBwExpand_RunWorkerCompleted(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles actBwExpand.RunWorkerCompleted
        Try
            ' Nothing here means the load exited early or threw.
            If actRecords Is Nothing Then Exit Try
            Call insertEinträge(actRecords)
        Catch ex As Exception
            Call showError(ex)
        End Try
    End Sub
    Public Sub insertEinträge(objektInstanz As ClassObjektRecordset)
        Try
            Dim selectItem As ClassDatensatzTV = Nothing
            ' Old children are removed first, so repeated expansions do not duplicate entries.
            Call freeSons()
            Dim rel As ClassRelationTV = actVaterTV
            If rel Is Nothing Then Exit Sub
            Dim rel_objekt As ClassObjektDefinition = rel.actEigenschaft.getUnterObjektDefinition
            If rel_objekt Is Nothing Then Exit Sub
            For Each record As ClassObjektRecord In objektInstanz
                Dim dtv As ClassDatensatzTV = insertEintrag(record, rel_objekt.actIsGroup, rel.actEigenschaft.actRelationNachFeld)
                If actSelRecord IsNot Nothing AndAlso record.isEqual(actSelRecord) = True Then
                    ' The node gets the caller's own record instance in place of the freshly
                    ' loaded equal one.
                    dtv.actRecord = actSelRecord
                    selectItem = dtv
                End If
            Next
            ' Selection happens after all children exist; if several records match, the last one
            ' wins.
            If selectItem IsNot Nothing Then selectItem.selectItem(False)
            actSelRecord = Nothing
        Catch ex As Exception
            Call showError(ex)
        End Try
    End Sub
    Public Function insertEintrag(record As ClassObjektRecord, inclObjInfo As Boolean, relationNachfeld As String) As ClassDatensatzTV
        Dim ret As ClassDatensatzTV = Nothing
        Try
            Dim dtv As New ClassDatensatzTV(actRecordNavigation, record, inclObjInfo, relationNachfeld, False)
            ' When the header panel is collapsed, the child is shifted left by the open/close
            ' image width plus 2.
            If Me.actKopfPanelGesamt.Visibility = Windows.Visibility.Collapsed Then
                dtv.Margin = New Thickness(-(actOpenCloseImage.Width + 2), 0, 0, 0)
            End If
            dtv.actVaterTV = Me
            Me.add(dtv)
            ret = dtv
        Catch ex As Exception
            Call showError(ex)
        End Try
        Return ret
    End Function
    ''' <summary>
    ''' Collapsing frees the children; the next expansion reloads them from the data source.
    ''' </summary>
    Private Sub ClassGruppeTV_Collapsed() Handles Me.Collapsed
        Try
            Call freeSons()
        Catch ex As Exception
            Call showError(ex)
        End Try
    End Sub
    Private Sub ClassGruppeTV_Expanded() Handles Me.Expanded
        Try
            ' When actIgnoreExpanded is set, an expansion does not trigger a reload.
            If Me.actIgnoreExpanded = True Then Exit Sub
            Call insertDatensätze()
        Catch ex As Exception
            Call showError(ex)
        End Try
    End Sub

End Class
