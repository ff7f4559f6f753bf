' Shows one record as an item in a navigation tree and keeps that item in step with the record.
' The header panel starts empty and is filled only when virtualisation reports it visible.
' Expanding the item runs a background worker that counts related records for each relation
' property, then adds relation child items on the UI thread. insertVater looks up the parent
' record on a second worker and, if that parent is not displayed, builds a partial branch above
' this item, repeating upward. Fields named actTemp* pass data from each starter method to its
' worker, and record events are sent to the dispatcher before they touch the tree.
Option Compare Text

Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports elteTra
Imports elteTra.ModulObjTypConst
Imports dalteVio


''' <summary>
''' Most handlers and both workers stop as soon as actTyp is typFormularDaten.leer, so work started
''' before that point does not go on changing the tree.
''' </summary>
Public Class ClassDatensatzTV
  Inherits ClassEintragTV

  ''' <summary>
  ''' Raised inside the expand worker's DoWork, so it fires on a worker thread. It is skipped if the
  ''' loop exits early on leer or throws.
  ''' </summary>
  Public Event relationenFertig()
  ''' <summary>
  ''' Raised from showRelation on the UI thread, once for each shown relation that has at least one
  ''' record.
  ''' </summary>
  Public Event insertRelation(ByVal relationTV As ClassRelationTV)


  ''' <summary>
  ''' WithEvents wires recordChanged, recordInsertx and recordNeuVerworfen to the handlers below.
  ''' Assigning another record moves those subscriptions to it.
  ''' </summary>
  Public WithEvents actRecord As ClassObjektRecord
  ''' <summary>
  ''' Wird bei Neuanlage der zu importierenden Datensätze auf dem TreeView benötigt ...
  ''' </summary>
  Public actRoot As ClassObjektDefinition


  ''' <summary>
  ''' Used as the item header. A panel with no children means its short info has not been loaded
  ''' yet, and the visibility handler relies on that.
  ''' </summary>
  Public actKurzinfoPanel As New StackPanel
  Public actInclObjInfo As Boolean

  ''' <summary>
  ''' Field name passed to insertKurzinfo by the visibility handler. setInfo passes the parent
  ''' relation's target field instead.
  ''' </summary>
  Private actKurzinfoAusschlussFeld As String

  ''' <summary>
  ''' When True, showRelation expands every relation that has records, not only the auto-open ones.
  ''' </summary>
  Private actOpenAllRelations As Boolean

  ''' <summary>
  ''' True while the relations are still loading, or when the item was built as part of a parent
  ''' branch that holds only one child path. isVollständig reads it.
  ''' </summary>
  Public actIsUnvollständig As Boolean = False
  ''' <summary>
  ''' Nothing when idle. The completion handler clears it first, so a chained insertVater on another
  ''' item, or a later call here, can start a new worker.
  ''' </summary>
  Private WithEvents actBwVater As System.ComponentModel.BackgroundWorker

  ''' <summary>
  ''' Guards insertRelationen against starting a second load. It is reset in the completion
  ''' handler's Finally block.
  ''' </summary>
  Private WithEvents actBwExpand As System.ComponentModel.BackgroundWorker

  Public WithEvents actVirtualisierung As ClassVirtualisierung

  Public Sub New(ByVal recordNavigation As ClassRecordNavigation, ByVal zeile As ClassObjektRecord, ByVal inclObjInfo As Boolean, _
                   Optional ByVal kurzinfoAusschlussFeld As String = "", Optional ByVal openAllRelations As Boolean = False)
    ' The two flags come from the record's definition: whether it has any relations, and whether
    ' it has the relation with ModulObjTypConst.IDObjektDokumente.
    MyBase.New(recordNavigation.actApplikationUI.actStyleset.getTextStylex(ClassStyleSet.typTextStyles.styleText), _
               ClassEintragTV.typFormularDaten.datensatz, recordNavigation, "", "", "", _
               hatRelationen(zeile.actDefinition, False), hatRelation(zeile.actDefinition, ModulObjTypConst.IDObjektDokumente))

    Try
      ' Cleared so that the MouseEnter handler builds the tooltip the first time it is needed.
      ToolTip = Nothing
      ModulControlAllgemein.setTooltipTime(Me)
      actRecord = zeile
      actRoot = zeile.actDefinition.actRootObjekt
      actVirtualisierung = recordNavigation.actVirtualisierung
      actInclObjInfo = inclObjInfo
      actOpenAllRelations = openAllRelations
      actKurzinfoAusschlussFeld = kurzinfoAusschlussFeld
      actKurzinfoPanel.Orientation = Orientation.Horizontal

      ' The header stays empty until the visibility check or setInfo fills the panel.
      header = actKurzinfoPanel

      BorderBrush = Media.Brushes.DarkRed
    Catch ex As Exception
      ModulMeldung.showError(ex, 0, "")
    End Try

  End Sub


  ''' <summary>
  ''' Fills the header only once, and only while the whole head panel is visible. Items scrolled out
  ''' of view therefore never build their short info or image.
  ''' </summary>
  Private Sub actVirtualisierung_checkVisiblity() Handles actVirtualisierung.checkVisiblity
    Try
      ' Once setInfo has filled the panel, this early exit also stops later visibility events from
      ' filling it again.
      If actKurzinfoPanel.Children.Count > 0 Then Exit Sub
      If Not actVirtualisierung.isVisible(actKopfPanelGesamt) Then Exit Sub

      ModulFormularSonstiges.insertKurzinfo(actKurzinfoPanel, actRecordNavigation.actApplikationUI, actRecord, actInclObjInfo, actKurzinfoAusschlussFeld)
      setImage(ModulFormularSonstiges.getZeileBildIndex(actRecord))

    Catch ex As Exception
      ModulMeldung.showError(ex, 0, "")
    End Try
  End Sub


  ''' <summary>
  ''' Gibt Wahr zurück, wenn der Datensatz mit allen Relationen aufgeklappt ist.
  ''' </summary>
  Public Function isVollständig() As Boolean
    ' An item that is expanded while its relation worker is still running reports False, as does a
    ' parent built by insertVater until it is expanded normally.
    Return IsExpanded And Not actIsUnvollständig
  End Function


  ''' <summary>
  ''' Walks up past at most one group item. For example, record under group under relation returns
  ''' that relation, and record directly under navigation returns Nothing.
  ''' </summary>
  Public Function getVaterRelationTV() As ClassRelationTV
    Dim ergebnis As ClassRelationTV = Nothing
    Dim vaterTV As ClassEintragTV

    Try
      vaterTV = actVaterTV
      If vaterTV Is Nothing Then Exit Function

      ' Only one group level is skipped. A second group level ends at the type check below and
      ' returns Nothing.
      If vaterTV.actTyp = typFormularDaten.gruppe Then vaterTV = vaterTV.actVaterTV

      If vaterTV.actTyp <> typFormularDaten.relation Then Exit Function

      ergebnis = vaterTV

    Catch ex As Exception
      ModulMeldung.showError(ex, 0, "")
    End Try

    Return ergebnis
  End Function


  ''' <summary>
  ''' Same walk as getVaterRelationTV, but it returns the relation item typed as ClassEintragTV.
  ''' </summary>
  Public Function getVaterTabelleTV() As ClassEintragTV
    Dim ergebnis As ClassEintragTV = Nothing
    Dim vaterTV As ClassEintragTV

    Try
      vaterTV = actVaterTV
      If vaterTV Is Nothing Then Exit Function

      If vaterTV.actTyp = typFormularDaten.gruppe Then vaterTV = vaterTV.actVaterTV

      Select Case vaterTV.actTyp
        Case typFormularDaten.relation
          ergebnis = vaterTV
      End Select

    Catch ex As Exception
      ModulMeldung.showError(ex, 0, "")
    End Try

    Return ergebnis
  End Function


  ''' <summary>
  ''' Starts the asynchronous parent lookup. The call is ignored while a previous lookup is still
  ''' running.
  ''' </summary>
  Public Sub insertVater()
    Try
      If actTyp = typFormularDaten.leer Then Exit Sub

      If Not actBwVater Is Nothing Then
        If actBwVater.IsBusy Then Exit Sub
      End If

      ' The worker is started without an argument, so the record is handed over through this field
      ' and cleared again inside DoWork.
      actTempZeile = actRecord

      actBwVater = New System.ComponentModel.BackgroundWorker
      actBwVater.RunWorkerAsync()

    Catch ex As Exception
      ModulMeldung.showError(ex, 0, "")
    End Try

  End Sub


  Public actTempZeile As ClassObjektRecord
  Public actTempVaterZeile As ClassObjektRecord
  ''' <summary>
  ''' Passed to getVater in DoWork. The completion handler later reads its actGebundenAn to find the
  ''' relation property that links parent and child.
  ''' </summary>
  Public actTempSohnVaterEigenschaft As ClassObjektEigenschaft = Nothing
  ''' <summary>
  ''' Runs on a worker thread. Exceptions are reported here, so actTempVaterZeile stays Nothing and
  ''' the completion handler exits without changes.
  ''' </summary>
  Private Sub actBwVater_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles actBwVater.DoWork
    Try
      actTempVaterZeile = actTempZeile.getVater(actTempSohnVaterEigenschaft)

      actTempZeile = Nothing

    Catch ex As Exception
      ModulMeldung.showError(ex, 0, "")
    End Try
  End Sub

  ''' <summary>
  ''' Runs on the thread that started the worker. It replaces this item's place in the tree with new
  ''' parent record item, then relation item, then optional group item, then this item.
  ''' </summary>
  Private Sub actBwVater_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles actBwVater.RunWorkerCompleted
    Dim vaterDatensatzTV As ClassDatensatzTV = Nothing
    Dim vaterRelationTV As ClassRelationTV = Nothing
    Dim relEigenschaft As ClassObjektEigenschaft
    Dim sohnDefinition As ClassObjektDefinition
    Dim vaterDefinition As ClassObjektDefinition
    Dim vaterTVOben As ClassEintragTV
    Dim gruppeTV As ClassGruppeTV
    Dim neuerDatensatzTV As ClassDatensatzTV = Nothing
    Dim selectedItemAlt As ClassEintragTV

    Try
      actBwVater = Nothing

      ' Stops when there is no parent or when the record is its own parent. The self case would
      ' otherwise build a branch under itself and recurse without end.
      If actTyp = typFormularDaten.leer Or actTempVaterZeile Is Nothing Or actTempVaterZeile Is actRecord Then Exit Sub

      'Prüfen, ob der Vater schon aufgeklappt und vorhanden ist
      findDatensatzTV(actTempVaterZeile, vaterDatensatzTV)
      If Not vaterDatensatzTV Is Nothing Then Exit Sub 'OK, der Vater ist da. Fertig!

      selectedItemAlt = actRecordNavigation.actSelectedEintragTV

      vaterDefinition = actTempVaterZeile.actDefinition

      ' The parent item hides its own parent field in its short info and leaves out object info.
      neuerDatensatzTV = New ClassDatensatzTV(actRecordNavigation, actTempVaterZeile, False, vaterDefinition.actVaterFeld)
      neuerDatensatzTV.actIsUnvollständig = True
      neuerDatensatzTV.actVaterTV = actVaterTV
      ' actIgnoreExpanded wraps the expand so the Expanded handler neither clears nor loads all
      ' relations. The item stays marked incomplete because it shows only this one path.
      neuerDatensatzTV.actIgnoreExpanded = True
      neuerDatensatzTV.IsExpanded = True
      neuerDatensatzTV.actIgnoreExpanded = False

      sohnDefinition = actRecord.actDefinition
      ' Looks for the parent definition's relation to this record's definition through the field
      ' that the child-to-parent property is bound to.
      relEigenschaft = ModulObjektDefinitionEx.findEigenschaftRelation(vaterDefinition, sohnDefinition, actTempSohnVaterEigenschaft.actGebundenAn)
      If relEigenschaft Is Nothing Then Exit Sub

      vaterRelationTV = New ClassRelationTV(neuerDatensatzTV, relEigenschaft, -1)
      vaterRelationTV.actIsUnvollständig = True
      vaterRelationTV.actIgnoreExpanded = True
      vaterRelationTV.IsExpanded = True
      vaterRelationTV.actIgnoreExpanded = False

      If vaterRelationTV.actGruppenEigenschaft Is Nothing Then
        gruppeTV = Nothing
      Else
        ' The group value is taken from this record, so the group item created here matches the
        ' group this record would fall into.
        Dim gruppenWert = actRecord.getValue(vaterRelationTV.actGruppenEigenschaft)
        gruppeTV = New ClassGruppeTV(vaterRelationTV, gruppenWert)
        gruppeTV.actIgnoreExpanded = True
        gruppeTV.IsExpanded = True
        gruppeTV.actIgnoreExpanded = False
      End If

      'Zerlegung des Astes
      If Parent Is actRecordNavigation Then
        vaterTVOben = Nothing
      Else
        vaterTVOben = actVater
      End If

      ' This item is detached before it is added under the new branch, because a WPF element
      ' cannot sit in two logical parents at once.
      If vaterTVOben Is Nothing Then
        actRecordNavigation.remove(Me)
      Else
        vaterTVOben.removex(Me)
      End If

      'neuen Ast aufbauen
      If vaterTVOben Is Nothing Then
        ' The new branch is appended, so it can end up at the end of its level rather than where
        ' this item was.
        actRecordNavigation.add(neuerDatensatzTV)
      Else
        vaterTVOben.add(neuerDatensatzTV)
      End If
      neuerDatensatzTV.add(vaterRelationTV)
      If Not gruppeTV Is Nothing Then vaterRelationTV.add(gruppeTV)
      If gruppeTV Is Nothing Then
        ' actVaterTV must point to the new direct parent so that getVaterRelationTV and remove
        ' work on the new position.
        actVaterTV = vaterRelationTV
        vaterRelationTV.add(Me)
      Else
        actVaterTV = gruppeTV
        gruppeTV.add(Me)
      End If

      ' The restructure can change the selection, so the entry that was selected before is
      ' selected again.
      If Not selectedItemAlt Is Nothing Then selectedItemAlt.selectItem(False)

      actRecordNavigation.raiseVaterEingefügt(Me, neuerDatensatzTV)

      ' Continues upward. For example, with C shown but its parent B and grandparent A not shown,
      ' C builds B's branch, then B builds A's branch, and A finds no parent and stops.
      neuerDatensatzTV.insertVater()

    Catch ex As Exception
      ModulMeldung.showError(ex, 0, "")
    Finally
      ' Both are cleared even after an exception, so a later insertVater starts from a clean
      ' state.
      actBwVater = Nothing
      actTempVaterZeile = Nothing
    End Try
  End Sub

  ''' <summary>
  ''' Wird aufgerufen, wenn auf das Plus-Zeichen im TreeView geklickt wird. Es wird dann geöffnet
  ''' und die Relationen eingehängt.
  ''' </summary>
  Private Sub ClassDatensatzTV_Expanded() Handles Me.Expanded
    Try
      ' Expansions done in code set actIgnoreExpanded around IsExpanded and are not loaded here.
      If actIgnoreExpanded Then Exit Sub

      clear()

      insertRelationen()
      updateFrame(IsSelected)

    Catch ex As Exception
      ModulMeldung.showError(ex, 0, "")
    End Try

  End Sub

  ''' <summary>
  ''' Frees the children so that the next expand reloads the relations from the data, and clears the
  ''' incomplete flag, which only has meaning while expanded.
  ''' </summary>
  Private Sub ClassDatensatzTV_Collapsed() Handles Me.Collapsed
    Try
      freeSons()
      actIsUnvollständig = False
      updateFrame(IsSelected)
    Catch ex As Exception
      ModulMeldung.showError(ex, 0, "")
    End Try
  End Sub


  ''' <summary>
  ''' Loads relation child items asynchronously. It returns without effect while a previous load is
  ''' still running.
  ''' </summary>
  Public Sub insertRelationen()
    Try
      If actTyp = typFormularDaten.leer Then Exit Sub

      If Not actBwExpand Is Nothing Then
        If actBwExpand.IsBusy Then Exit Sub
      End If

      freeSons()

      actIsUnvollständig = True
      ' Record, hide setting and delete selection are copied into fields so that the worker uses
      ' the values from the moment of the call.
      actTempZeileRel = actRecord
      actTempHideLeereRelationen = actRecordNavigation.actHideLeereRelationen
      actTempDelAuswahl = getDelAuswahl()

      actBwExpand = New System.ComponentModel.BackgroundWorker
      actBwExpand.RunWorkerAsync()
    Catch ex As Exception
      ModulMeldung.showError(ex, 0, "")
    End Try

  End Sub


  Private actTempZeileRel As ClassObjektRecord
  Private actTempHideLeereRelationen As Boolean
  Private actTempDelAuswahl As deleteAuswahl
  ''' <summary>
  ''' Runs in two passes. The first keeps relation properties that pass the optional navigation
  ''' filter. The second counts the records of each kept relation and creates the visible ones
  ''' through the dispatcher.
  ''' </summary>
  Private Sub actBwExpand_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles actBwExpand.DoWork
    Dim eigenschaften As Collection
    Dim relationen As New Collection
    Dim relDef As ClassObjektDefinition
    Dim flagZeigen As Boolean
    Dim selektion As String
    Dim anzahl As Integer

    Try
      eigenschaften = actTempZeileRel.actDefinition.getDefaultEigenschaften
      If Not eigenschaften Is Nothing Then

        For Each eigenschaft As ClassObjektEigenschaft In eigenschaften
          ' Checked on each property so that a cleared item stops the loop. Exit Sub here also
          ' skips resetting actTempZeileRel and raising relationenFertig.
          If actTyp = typFormularDaten.leer Then Exit Sub

          If eigenschaft.actTyp <> ModulObjTypConst.eigenschaftTyp.Relation Then Continue For

          relDef = eigenschaft.getUnterObjektDefinition(Nothing)

          'Wenn die Relation gefiltert ist
          If Not actRecordNavigation.actDefRelationsFilter Is Nothing Then
            If eigenschaft.actRelationNachFeld <> relDef.actVaterFeld _
              Or actRecordNavigation.actDefRelationsFilter.actIDRootObjekt <> relDef.actIDRootObjekt Then relDef = Nothing
          End If

          If Not relDef Is Nothing Then relationen.Add(eigenschaft)
        Next

        For Each eigenschaft As ClassObjektEigenschaft In relationen
          If actTyp = typFormularDaten.leer Then Exit Sub

          relDef = eigenschaft.getUnterObjektDefinition(Nothing)
          ' Relations whose target the application does not allow to be opened are neither counted
          ' nor shown.
          If actRecordNavigation.actApplikationUI.actApplikation.getRechtÖffnen(relDef) Then
            selektion = eigenschaft.getRelationSelektion(actTempZeileRel.actIDInstanz)
            ' Counts related records with the same delete status as this record. For example, if
            ' hiding empty relations is on and the count is 0, the relation is skipped.
            anzahl = actRecordNavigation.actApplikationUI.actApplikation.getCount(relDef, selektion, actTempDelAuswahl, "")

            If actTempHideLeereRelationen Then
              flagZeigen = anzahl > 0
            Else
              flagZeigen = True
            End If

            If flagZeigen Then
              ' Invoke is synchronous, so relation items are created on the UI thread in the same
              ' order as the properties, and the worker waits for each one.
              Me.Dispatcher.Invoke(New Action(Of ClassObjektEigenschaft, Integer, Boolean)(AddressOf showRelation), eigenschaft, anzahl, False)
            End If
          End If


        Next
      End If

      actTempZeileRel = Nothing

      RaiseEvent relationenFertig()

    Catch ex As Exception
      ModulMeldung.showError(ex, 0, "")
    End Try

  End Sub

  ''' <summary>
  ''' Marks the load as finished unless the item was cleared in the meantime. Finally frees the
  ''' guard field so insertRelationen can run again.
  ''' </summary>
  Private Sub actBwExpand_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles actBwExpand.RunWorkerCompleted
    Try
      If Me.actTyp = typFormularDaten.leer Then Exit Sub

      actIsUnvollständig = False
    Catch ex As Exception
      ModulMeldung.showError(ex, 0, "")
    Finally
      actBwExpand = Nothing
    End Try
  End Sub


  ''' <summary>
  ''' Gets or appends the relation item, refreshes its count, and expands it when its records should
  ''' be shown immediately.
  ''' </summary>
  Private Sub showRelation(ByVal eigenschaft As ClassObjektEigenschaft, ByVal anzahl As Integer, ByVal hideOrdner As Boolean)
    Dim relationTV As ClassRelationTV
    Dim relAutoOpen As Boolean

    Try
      If Me.actTyp = typFormularDaten.leer Then Exit Sub

      ' Auto-open applies only when the target definition is not an archive. findAutoOpenRelation
      ' uses the same rule.
      relAutoOpen = eigenschaft.actRelationAutoOpen AndAlso Not eigenschaft.getUnterObjektDefinition(Nothing).actArchiv

      ' flagLast True appends, which keeps property order. The header is hidden only when
      ' hideOrdner is set and the relation is also auto-open.
      relationTV = Me.getRelation(eigenschaft, True, hideOrdner And relAutoOpen)
      If relationTV Is Nothing Then Exit Sub

      'nur updaten, wenn es sich etwas geändert hat (performance ...)
      If relationTV.actAnzahl <> anzahl Then
        relationTV.actAnzahl = anzahl
        ' An expanded relation whose count changed no longer matches its children, so it is
        ' flagged incomplete.
        If relationTV.IsExpanded Then relationTV.actIsUnvollständig = True
        relationTV.updateInfo()
      End If


      'eventuell noch die eingeklappten Relationen bearbeiten
      If anzahl > 0 Then
        If actOpenAllRelations OrElse relAutoOpen Then relationTV.IsExpanded = True

        RaiseEvent insertRelation(relationTV)
      End If

    Catch ex As Exception
      ModulMeldung.showError(ex, 0, "")
    End Try

  End Sub


  ''' <summary>
  ''' Returns the first child relation that meets the auto-open rule, or Nothing when this item is
  ''' collapsed or no relation qualifies.
  ''' </summary>
  Public Function findAutoOpenRelation() As ClassRelationTV
    Dim ergebnis As ClassRelationTV = Nothing

    Try
      If Not Me.IsExpanded Then Exit Function

      For Each relationTV As ClassRelationTV In items
        If relationTV.actEigenschaft.actRelationAutoOpen AndAlso Not relationTV.actEigenschaft.getUnterObjektDefinition(Nothing).actArchiv Then
          ergebnis = relationTV
          Exit For
        End If
      Next

    Catch ex As Exception
      ModulMeldung.showError(ex, 0, "")
    End Try

    Return ergebnis
  End Function

  Public Function findRelationTV(ByVal eigenschaft As ClassObjektEigenschaft) As ClassRelationTV
    Dim ergebnis As ClassRelationTV = Nothing

    Try
      If Not Me.IsExpanded Then Exit Function

      For Each relationTV As ClassRelationTV In items
        ' Matches by reference, so the caller must pass the same property object that created the
        ' relation item.
        If relationTV.actEigenschaft Is eigenschaft Then
          ergebnis = relationTV
          Exit For
        End If
      Next

    Catch ex As Exception
      ModulMeldung.showError(ex, 0, "")
    End Try

    Return ergebnis
  End Function

  ''' <summary>
  ''' A deleted record lists only deleted related records, and an active record lists only active
  ''' ones.
  ''' </summary>
  Public Function getDelAuswahl() As ModulObjTypConst.deleteAuswahl
    Try
      If actRecord.getDeleted Then
        Return deleteAuswahl.nurGelöschte
      Else
        Return deleteAuswahl.nurAktive
      End If
    Catch ex As Exception
      ModulMeldung.showError(ex, 0, "")
    End Try
  End Function


  ''' <summary>
  ''' Stops the handler from starting another drag while the current one is still running. Every
  ''' exit path sets it back to False.
  ''' </summary>
  Private actDrag As Boolean = False
  Private Sub actInfoPanel_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs) Handles actInfoPanel.MouseMove
    Dim dokument As ClassDokument

    Try
      If e.LeftButton = Input.MouseButtonState.Pressed Then
        If actDrag Then Exit Sub

        actDrag = True

        dokument = ModulFormularSonstiges.getDokument(actRecord)
        If dokument Is Nothing Then
          actDrag = False
          Exit Sub
        End If
        ModulArchiv.dragDokument(Me, dokument)
        actDrag = False
      End If
    Catch ex As Exception
      actDrag = False
      ModulMeldung.showError(ex, 0, "")
    End Try
  End Sub


  Private Sub ClassDatensatzTV_MouseDoubleClick(ByRef abbruch As Boolean) Handles Me.MouseDoubleClick

    Dim abbruch2 As Boolean = False
    Dim archivDokument As ClassDokument

    Try
      ' Reacts only for selected items that are not cleared. The handler's own ByRef argument is
      ' not used for cancelling.
      If Me.actTyp = typFormularDaten.leer Or Not Me.IsSelected Then Exit Sub

      ' Listeners on the navigation can set abbruch2 to stop the default handling below.
      actRecordNavigation.raiseEventMouseDoubleClickDatensatzTV(Me, abbruch2)

      If abbruch2 Then Exit Sub

      'Wenn es ein Archivdokument ist, dann läuft die Bearbeitung hier separat ab
      archivDokument = ModulFormularSonstiges.getDokument(actRecord)

      If Not archivDokument Is Nothing Then
        actApplikationUI.actDokumentenBearbeitung.editArchivDokument(archivDokument)
      End If
    Catch ex As Exception
      ModulMeldung.showError(ex, 0, "")
    End Try
  End Sub

  Public Function getVaterDatensatzTV() As ClassDatensatzTV
    Dim relationTV As ClassRelationTV
    Dim vaterDatensatzTV As ClassDatensatzTV = Nothing

    Try
      relationTV = getVaterRelationTV()
      If relationTV Is Nothing Then Exit Function

      vaterDatensatzTV = relationTV.getVaterDatensatzTV

    Catch ex As Exception
      ModulMeldung.showError(ex, 0, "")
    End Try

    Return vaterDatensatzTV
  End Function

  ''' <summary>
  ''' Returns the label of the relation this record hangs under. The result is empty when there is
  ''' none or when that relation's target definition is a group.
  ''' </summary>
  Public Function getRelationInfo() As String
    Dim relationTV As ClassRelationTV
    Dim ergebnis As String = ""
    Dim relDef As ClassObjektDefinition

    Try
      relationTV = getVaterRelationTV()
      If relationTV Is Nothing Then Return ergebnis

      relDef = relationTV.actEigenschaft.getUnterObjektDefinition(Nothing)
      If relDef.actIsGroup Then Return ergebnis

      ergebnis = relationTV.actEigenschaft.actBezeichnung

    Catch ex As Exception
      ModulMeldung.showError(ex, 0, "")
    End Try

    Return ergebnis
  End Function


  Private Sub actStackPanel_DragEnter(ByVal sender As Object, ByVal e As System.Windows.DragEventArgs) Handles Me.DragEnterEx, Me.DragOverEx
    Try

      ' Sets the allowed drop effects on e, based on this record.
      ModulDragDrop.handleDragEnterOver(actRecord, e)

    Catch ex As Exception
      ModulMeldung.showError(ex, 0, "")
    End Try
  End Sub


  Private Sub actStackPanel_Drop(ByVal sender As Object, ByVal e As System.Windows.DragEventArgs) Handles Me.DropEx
    Dim ziel As DragDropEffects
    Try
      ' Drops that the drag-enter/over handling left without effects are ignored.
      If e.Effects = DragDropEffects.None Then Exit Sub

      ziel = ModulDragDrop.getZielEffects(e)

      ModulDragDrop.dragDropEinfügen(actRecordNavigation.actApplikationUI, actRecord, e.Data, ziel)
    Catch ex As Exception
      ModulMeldung.showError(ex, 0, "")
    End Try
  End Sub


  ''' <summary>
  ''' Application-wide event received by every record item. Root object ID and instance ID limit the
  ''' reaction to items showing the record the new child belongs to. Under Option Compare Text these
  ''' string comparisons ignore case.
  ''' </summary>
  Private Sub actApplikationUI_insertRelationRecord(ByVal def As ClassObjektDefinition, _
                  ByVal relEigenschaft As ClassObjektEigenschaft, ByVal IDInstanz As String, ByVal sohnZeile As ClassObjektRecord) Handles actApplikationUI.insertRelationRecord
    Try
      If actRecord Is Nothing Then Exit Sub
      If actRecord.actDefinition.actIDRootObjekt <> def.actIDRootObjekt Then Exit Sub
      If IDInstanz <> actRecord.actIDInstanz Then Exit Sub

      ' The event can arrive off the UI thread, so the tree change is sent through the dispatcher.
      Me.Dispatcher.Invoke(New Action(Of ClassObjektEigenschaft, ClassObjektRecord)(AddressOf handleInsertRelationRecord), relEigenschaft, sohnZeile)
    Catch ex As Exception
      ModulMeldung.showError(ex, 0, "")
    End Try
  End Sub


  ''' <summary>
  ''' Collapsed items ignore the insert. If the relation item is missing, getRelation creates it at
  ''' the top. An expanded relation receives the record item directly; a collapsed one only has its
  ''' count raised by one.
  ''' </summary>
  Private Sub handleInsertRelationRecord(ByVal eigenschaft As ClassObjektEigenschaft, ByVal zeile As ClassObjektRecord)
    Dim relationTV As ClassRelationTV
    Try
      If actTyp = typFormularDaten.leer Then Exit Sub
      If Not IsExpanded Then Exit Sub

      relationTV = getRelation(eigenschaft, False)
      If relationTV Is Nothing Then Exit Sub

      If relationTV.IsExpanded Then
        relationTV.getDatensatz(zeile, True)
      Else
        relationTV.updateAnzahl(1)
      End If
    Catch ex As Exception
      ModulMeldung.showError(ex, 0, "")
    End Try
  End Sub

  Private Sub actZeile_recordChanged(ByVal flagDeleteRestore As Boolean) Handles actRecord.recordChanged
    'Wenn es eine Abteilung ist, wird diese beim Verschieben verändert
    Try
      ' The flagDeleteRestore argument is not used. Every change refreshes the display and checks
      ' whether the item still belongs under its current parent.
      Me.Dispatcher.Invoke(New Action(AddressOf setInfoCheckVater))
    Catch ex As Exception
      ModulMeldung.showError(ex, 0, "")
    End Try
  End Sub

  ''' <summary>
  ''' The image and short info are rebuilt first, so checkVater works on an item that already shows
  ''' the current data.
  ''' </summary>
  Private Sub setInfoCheckVater()
    Try
      If actTyp = typFormularDaten.leer Then Exit Sub
      setImage(ModulFormularSonstiges.getZeileBildIndex(actRecord))

      setInfo()

      checkVater()
    Catch ex As Exception
      ModulMeldung.showError(ex, 0, "")
    End Try

  End Sub

  Private Sub actZeile_recordInsert() Handles actRecord.recordInsertx
    Try
      Me.Dispatcher.Invoke(New Action(AddressOf handleRecordInsert))
    Catch ex As Exception
      ModulMeldung.showError(ex, 0, "")
    End Try
  End Sub

  Private Sub handleRecordInsert()
    Try
      If Me.actTyp = typFormularDaten.leer Then Exit Sub
      setInfo()

      checkVater()
    Catch ex As Exception
      ModulMeldung.showError(ex, 0, "")
    End Try
  End Sub

  ''' <summary>
  ''' Removes the item when its record is a new record that was discarded.
  ''' </summary>
  Private Sub actZeile_recordNeuVerworfen() Handles actRecord.recordNeuVerworfen
    Try
      Me.Dispatcher.Invoke(New Action(AddressOf verwerfen))

    Catch ex As Exception
      ModulMeldung.showError(ex, 0, "")
    End Try
  End Sub


  Public Sub verwerfen()

    Try
      ' remove needs actVaterTV and a type other than leer, so it runs before free.
      remove()
      free()
    Catch ex As Exception
      ModulMeldung.showError(ex, 0, "")
    End Try

  End Sub

  ''' <summary>
  ''' Detaches the item and lowers the parent relation's count by one. getVaterRelationTV is called
  ''' after removex and reads actVaterTV.
  ''' </summary>
  Private Sub remove()
    Dim relationTV As ClassRelationTV = Nothing

    Try
      If actTyp = typFormularDaten.leer Then Exit Sub

      If Not actVaterTV Is Nothing Then
        actVaterTV.removex(Me)

        relationTV = getVaterRelationTV()
        If Not relationTV Is Nothing Then relationTV.updateAnzahl(-1)

      Else
        actRecordNavigation.remove(Me)
      End If

    Catch ex As Exception
      ModulMeldung.showError(ex, 0, "")
    End Try
  End Sub

  Private Sub setInfo()
    Dim feldAusschluss As String = ""
    Dim relationTV As ClassRelationTV

    Try
      relationTV = getVaterRelationTV()

      ' The parent relation's target field is left out of the short info. Items without a parent
      ' relation show all fields.
      If Not relationTV Is Nothing Then feldAusschluss = relationTV.actEigenschaft.actRelationNachFeld

      ModulFormularSonstiges.insertKurzinfo(actKurzinfoPanel, actRecordNavigation.actApplikationUI, actRecord, actInclObjInfo, feldAusschluss)
      ' Clearing the tooltip makes MouseEnter rebuild it from the changed record.
      ToolTip = Nothing
    Catch ex As Exception
      ModulMeldung.showError(ex, 0, "")
    End Try

  End Sub


  ''' <summary>
  ''' Moves the item when a change means it no longer fits its current relation or group. The
  ''' relation's owning record item supplies the new relation item, found or created. This item is
  ''' then inserted there, or dropped when the relation is expanded and loads its own children.
  ''' </summary>
  Private Sub checkVater()
    Dim defVater As ClassObjektDefinition = Nothing
    Dim defSohn As ClassObjektDefinition = Nothing
    Dim sohnRelationTV As ClassRelationTV = Nothing
    Dim neueRelationTV As ClassRelationTV = Nothing
    Dim relationGruppenWertVater As Object = Nothing
    Dim relationGruppenWertSohn As Object = Nothing

    Try
      If actVaterTV Is Nothing Then Exit Sub

      Dim istGedreht = Me.IsSelected
      Dim selectedItemAlt = actRecordNavigation.actSelectedEintragTV

      Dim vaterTyp As typFormularDaten
      Dim relationEigenschaftNeu As ClassObjektEigenschaft
      Dim neuerVaterDatensatzTV As ClassDatensatzTV

      vaterTyp = actVaterTV.actTyp
      Select Case vaterTyp
        Case typFormularDaten.gruppe
          Dim vaterGruppeTV As ClassGruppeTV

          vaterGruppeTV = CType(actVaterTV, ClassGruppeTV)
          sohnRelationTV = vaterGruppeTV.getVaterRelationTV
          ' If the parent is neither group nor relation, defVater stays Nothing and the method
          ' exits below.
          defVater = sohnRelationTV.actEigenschaft.getUnterObjektDefinition(Nothing)
          relationGruppenWertVater = vaterGruppeTV.actGruppenWert

        Case typFormularDaten.relation
          sohnRelationTV = CType(actVaterTV, ClassRelationTV)
          defVater = sohnRelationTV.actEigenschaft.getUnterObjektDefinition(Nothing)
      End Select

      If defVater Is Nothing Then Exit Sub
      defSohn = actRecord.actDefinition

      ' Without a group field the child's group value stays Nothing. Both values are compared
      ' through nzStr.
      If defSohn.actGruppeFeld <> "" Then relationGruppenWertSohn = actRecord.getValue(defSohn.actGruppeFeld)

      ' Beim Verschieben können Datensätze geändert werden. Dann stimmt die Relation aber nicht und muss neu aufgebaut werden.
      If defSohn.istAbleitung(defVater) And nzStr(relationGruppenWertVater) = nzStr(relationGruppenWertSohn) Then
        Exit Sub
      End If

      Select Case vaterTyp
        Case typFormularDaten.gruppe, typFormularDaten.relation
          Dim neueVaterDefinition As ClassObjektDefinition

          'Den neuen Vater aufbauen
          neuerVaterDatensatzTV = sohnRelationTV.getVaterDatensatzTV
          If neuerVaterDatensatzTV Is Nothing Then Exit Sub
          neueVaterDefinition = neuerVaterDatensatzTV.actRecord.actDefinition

          ' Looks up the relation on the owning record's definition through the same target field
          ' as the current relation.
          relationEigenschaftNeu = ModulObjektDefinitionEx.findEigenschaftRelation(neueVaterDefinition, defSohn, sohnRelationTV.actEigenschaft.actRelationNachFeld)
          If relationEigenschaftNeu Is Nothing Then Exit Sub

          neueRelationTV = neuerVaterDatensatzTV.getRelation(relationEigenschaftNeu)
          If neueRelationTV Is Nothing Then Exit Sub

          'Den bestehenden alten Datensatz rauslöschen
          remove()
          ' The old relation item is collapsed only when the item actually moves to a different
          ' relation item.
          If Not sohnRelationTV Is neueRelationTV Then sohnRelationTV.IsExpanded = False

          If neueRelationTV.IsExpanded Then
            neueRelationTV.insertDatensatz(Me, True)

            If istGedreht Then
              actRecordNavigation.actSelectedEintragTV = Nothing
              selectItem(False)
            End If

          Else
            ' Expanding the new relation loads its records, this one included, so this item is
            ' freed instead of being inserted. The selection then moves to that relation.
            neueRelationTV.IsExpanded = True
            Me.free()

            If istGedreht Then neueRelationTV.selectItem(False)
          End If

      End Select

    Catch ex As Exception
      ModulMeldung.showError(ex, 0, "")
    End Try
  End Sub


  ''' <summary>
  ''' When collapsed, the item is expanded in code and flagged incomplete, and a new relation item
  ''' is always created without a lookup. When expanded, an existing match is returned. New items
  ''' are appended if flagLast is set, otherwise put first.
  ''' </summary>
  Public Function getRelation(ByVal relEigenschaft As ClassObjektEigenschaft, Optional ByVal flagLast As Boolean = False, Optional ByVal hideOrdner As Boolean = False) As ClassRelationTV
    Dim ergebnis As ClassRelationTV = Nothing

    Try
      If Not IsExpanded Then
        manuellExpand()
        actIsUnvollständig = True
      Else
        ergebnis = findRelationTV(relEigenschaft)
        If Not ergebnis Is Nothing Then Return ergebnis
      End If

      ergebnis = New ClassRelationTV(Me, relEigenschaft, -1)
      If hideOrdner Then ergebnis.actKopfPanelGesamt.Visibility = Visibility.Collapsed

      If flagLast Then
        add(ergebnis)
      Else
        Insert(0, ergebnis)
      End If
    Catch ex As Exception
      ModulMeldung.showError(ex, 0, "")
    End Try

    Return ergebnis
  End Function

  Public Function insertNewRelRecord(ByVal relEigenschaft As ClassObjektEigenschaft, _
                                     ByVal def As ClassObjektDefinition, _
                                     ByVal abfrageStandardwerte As ClassAbfrage, _
                                     Optional ByVal first As Boolean = True) As ClassDatensatzTV
    Dim newZeile As ClassObjektRecord
    Dim relationTV As ClassRelationTV
    Dim ergebnis As ClassDatensatzTV = Nothing

    Try
      ' The new record is created with this record's instance ID in the relation's target field,
      ' which links it to this record.
      newZeile = actRecordNavigation.actApplikationUI.getNewZeile(Me, def, abfrageStandardwerte, relEigenschaft.actRelationNachFeld, actRecord.actIDInstanz)
      If newZeile Is Nothing Then Exit Function

      relationTV = getRelation(relEigenschaft)
      If relationTV Is Nothing Then Exit Function

      ' The first flag is passed on to getDatensatz unchanged.
      ergebnis = relationTV.getDatensatz(newZeile, first)
    Catch ex As Exception
      ModulMeldung.showError(ex, 0, "")
    End Try

    Return ergebnis
  End Function

  ''' <summary>
  ''' Returns the target field of the relation this item hangs under, or an empty string at the top
  ''' level or directly under a non-relation parent.
  ''' </summary>
  Public Function getVaterFeld() As String
    Dim relationTV As ClassRelationTV
    Dim ergebnis As String = ""

    Try
      relationTV = getVaterRelationTV()
      If relationTV Is Nothing Then Return ergebnis
      ergebnis = relationTV.actEigenschaft.actRelationNachFeld

    Catch ex As Exception
      ModulMeldung.showError(ex, 0, "")
    End Try

    Return ergebnis
  End Function


  Private Sub ClassDatensatzTV_MouseEnter(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs) Handles Me.MouseEnter
    Try
      ' Builds the tooltip only when none exists. The constructor and setInfo reset it to Nothing
      ' to force a rebuild.
      If Me.ToolTip IsNot Nothing Then Exit Sub
      Me.ToolTip = ModulFormularSonstiges.getDatensatzTooltip(actRecord)

    Catch ex As Exception
      ModulMeldung.showError(ex, 0, "")
    End Try
  End Sub


End Class
