' Shows a record and its relations as a tree and keeps track of the selected entry.
' ClassRecordNavigation holds the start record and reacts to each selection change. It closes
' sibling records, expands folders, and loads incomplete relations or records only when they are
' reached. ClassEintragTV is the base of every tree entry, such as records, groups and relations.
' Each entry holds its type, its parent entry and a link back to the navigation. The base class
' releases references, searches for a record recursively, and draws frame borders along the chain
' of records above the selection. A selection change runs updateNewEintrag, which unframes the old
' entry, frames the new one and then raises newSelectedEintrag.
Option Compare Text

Imports elteTra.ModulMeldung
Imports elteTra.ModulDatentypenSystem
Imports dalteVio
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media


''' <summary>
''' The tree control itself: owns the root entries, the current selection, and the virtualization
''' that is refreshed on scrolling.
''' </summary>
Public Class ClassRecordNavigation
    Inherits ClassTreeview


    ''' <summary>
    ''' Raised at the end of every updateNewEintrag that actually changes the selection, also when
    ''' the new selection is Nothing.
    ''' </summary>
    Public Event newSelectedEintrag()
    ''' <summary>
    ''' handled is ByRef, so a listener can set it and the value reaches whoever called
    ''' raiseEventMouseDoubleClickDatensatzTV.
    ''' </summary>
    Public Event eventMouseDoubleClickDatensatzTV(datensatzTV As ClassDatensatzTV, ByRef handled As Boolean)
    Public Event vaterEingefügt(datensatzTV As ClassDatensatzTV, vaterDatensatzTV As ClassDatensatzTV)


    Public actApplikationUI As ClassApplikationUI 'muss public sein, sonst kann man beim Klick in den TreeviewItems nicht auf die actApplikationUI-Funktionen zugreifen!
    Public actHideLeereRelationen As Boolean
    Public actDefRelationsFilter As elteTra.ClassObjektDefinition = Nothing 'wird auch vom RecordControl gesetzt.
    ''' <summary>
    ''' The root record entry created by setHauptZeile; reset to Nothing by clearEx.
    ''' </summary>
    Public actStartDatensatz As ClassDatensatzTV
    ''' <summary>
    ''' Last entry processed by updateNewEintrag; compared by reference there to skip repeated
    ''' selections.
    ''' </summary>
    Public actSelectedEintragTV As ClassEintragTV = Nothing
    Public actVirtualisierung As ClassVirtualisierung


    ''' <summary>
    ''' Builds the control from the application's style set and immediately shows the given record
    ''' as root, selected but not focused and without opening all relations.
    ''' </summary>
    Public Sub New(ByVal applikationUI As ClassApplikationUI, ByVal zeile As dalteVio.ClassObjektRecord, ByVal hideLeereRelationen As Boolean)

        MyBase.New(applikationUI.actStyleset)

        Me.actApplikationUI = applikationUI
        Me.actHideLeereRelationen = hideLeereRelationen

        ' Created before setHauptZeile, so the virtualization object already exists when the first
        ' entry is added.
        Me.actVirtualisierung = New ClassVirtualisierung(Me)

        Background = Brushes.Transparent
        BorderThickness = New Thickness(0)
        Me.setHauptZeile(zeile, False, False)

    End Sub


    ''' <summary>
    ''' Frees every root entry before removing it, which recursively drops record, parent and
    ''' navigation references in the whole subtree; then resets selection and start record, so a
    ''' later updateNewEintrag does not reframe a freed entry.
    ''' </summary>
    Public Sub clearEx()

        Try

            For Each tempEintrag As ClassEintragTV In Me.items
                tempEintrag.free()
            Next
            clear()

            Me.actSelectedEintragTV = Nothing
            Me.actStartDatensatz = Nothing

        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub


    ''' <summary>
    ''' Adds the record as a new root entry without clearing existing items; a Nothing record does
    ''' nothing.
    ''' </summary>
    Public Sub setHauptZeile(ByVal zeile As dalteVio.ClassObjektRecord, Optional ByVal openAllRelations As Boolean = False, Optional ByVal setFocus As Boolean = False)

        Try
            Dim flagGruppe As Boolean = False

            If zeile Is Nothing Then Exit Sub
            With zeile.actDefinition
                ' The entry counts as a group only if all of these hold: the definition names a
                ' parent field, the record has a non-empty value in it, the parent property is
                ' found, and its sub-definition is a group. E.g. an empty parent field value
                ' leaves flagGruppe False.
                If .actVaterFeld <> "" Then

                    If nzStr(zeile.getValue(.actVaterFeld)) <> "" Then
                        Dim vaterEigenschaft As elteTra.ClassObjektEigenschaft = getRelEigenschaftVater(zeile.actDefinition)
                        If Not vaterEigenschaft Is Nothing Then 'Die vaterEigenschaft muss verfügbar sein, wenn das Vaterfeld gesetzt ist
                            flagGruppe = vaterEigenschaft.getUnterObjektDefinition(Nothing).actIsGroup
                        End If
                    End If
                End If

                'Hauptdatensatz anhängen
                actStartDatensatz = New ClassDatensatzTV(Me, zeile, flagGruppe, .actVaterFeld, openAllRelations)
                add(actStartDatensatz)
                ' Either focuses the entry or just selects it; selectItem is passed False here.
                If setFocus Then
                    actStartDatensatz.Focus()
                Else
                    actStartDatensatz.selectItem(False)
                End If
                ' The parent is inserted only after the entry has been added and selected.
                actStartDatensatz.insertVater()
                actStartDatensatz.IsExpanded = True
            End With

        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    ''' <summary>
    ''' Selection changes from the UI always use autoOpen = True, so siblings get closed and folders
    ''' opened.
    ''' </summary>
    Private Sub ClassRecordNavigation_SelectedItemChanged() Handles MyBase.SelectedItemChanged

        Try
            Me.updateNewEintrag(Me.actSelectedItem, True)

        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    ''' <summary>
    ''' Central selection handler: unframes the previous entry, prepares the new one by type, frames
    ''' it, scrolls it into view and raises newSelectedEintrag.
    ''' </summary>
    Public Sub updateNewEintrag(ByVal eintrag As ClassEintragTV, ByVal autoOpen As Boolean)

        Try

            ' Reference comparison; reselecting the same entry returns before the event is raised.
            If Me.actSelectedEintragTV Is eintrag Then 'Wenn sich nichts ändert, braucht auch Nichts upgedated werden.
                Exit Sub
            End If

            If Not Me.actSelectedEintragTV Is Nothing Then
                Me.actSelectedEintragTV.updateFrameGesamt(False)
            End If 'SelectedEintrag abstempeln

            Me.actSelectedEintragTV = eintrag

            If Not Me.actSelectedEintragTV Is Nothing Then

                Select Case Me.actSelectedEintragTV.actTyp
                    Case ClassEintragTV.typFormularDaten.datensatz
                        Dim datensatzTV As ClassDatensatzTV = Me.actSelectedEintragTV
                        ' Sibling records under the same parent relation are closed only when
                        ' autoOpen is set and the record has a parent; the root has none.
                        If autoOpen And Not datensatzTV.actVaterTV Is Nothing Then
                            Dim relationTV As ClassRelationTV = datensatzTV.getVaterRelationTV()
                            If Not relationTV Is Nothing Then
                                relationTV.datensätzeSchliessen(Me.actSelectedEintragTV) 'Alle Geschwisterdatensätze schließen.
                            End If
                        End If
                        ' For folder records: a collapsed one is expanded only with autoOpen. An
                        ' expanded but incomplete one has its relations inserted now. A collapsed
                        ' incomplete one is not loaded here.
                        If datensatzTV.actIsOrdner Then
                            If Not datensatzTV.IsExpanded Then
                                If autoOpen Then Me.actSelectedEintragTV.IsExpanded = True
                            ElseIf datensatzTV.actIsUnvollständig Then
                                datensatzTV.insertRelationen()
                            End If
                        End If

                    Case ClassEintragTV.typFormularDaten.relation
                        Dim relationTV As ClassRelationTV = Me.actSelectedEintragTV
                        ' A relation's records are inserted only when it is already expanded and
                        ' still incomplete.
                        If relationTV.IsExpanded And relationTV.actIsUnvollständig Then relationTV.insertDatensätze()

                End Select

                Me.actSelectedEintragTV.updateFrameGesamt(True)
                Me.bringItemIntoView(Me.actSelectedEintragTV)
            End If

            RaiseEvent newSelectedEintrag()

        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub


    ''' <summary>
    ''' Returns Nothing when nothing is selected or the selection is not a record entry (group,
    ''' relation, etc.).
    ''' </summary>
    Public Function getSelectedDatensatzTV() As ClassDatensatzTV

        Dim resultat As ClassDatensatzTV = Nothing

        Try
            If Me.actSelectedEintragTV Is Nothing OrElse Me.actSelectedEintragTV.actTyp <> ClassEintragTV.typFormularDaten.datensatz Then GoTo ende

            resultat = Me.actSelectedEintragTV

        Catch ex As Exception
            showError(ex, 0, "")
        End Try

ende:
        Return resultat
    End Function

    ''' <summary>
    ''' The record object behind the selected record entry, or Nothing if the selection is not a
    ''' record.
    ''' </summary>
    Public Function getActZeile() As dalteVio.ClassObjektRecord

        Dim resultat As dalteVio.ClassObjektRecord = Nothing

        Try

            Dim datensatzTV As ClassDatensatzTV = Me.getSelectedDatensatzTV()

            If datensatzTV Is Nothing Then GoTo ende

            resultat = datensatzTV.actRecord

        Catch ex As Exception
            showError(ex, 0, "")
        End Try

ende:
        Return resultat
    End Function

    ''' <summary>
    ''' A selected relation is returned directly; for a selected record or group, the relation above
    ''' it is returned. Any other entry type leaves the result Nothing.
    ''' </summary>
    Public Function getActRelationTV() As ClassRelationTV

        Dim resultat As ClassRelationTV = Nothing

        Try
            If Me.actSelectedEintragTV Is Nothing Then GoTo ende

            Select Case Me.actSelectedEintragTV.actTyp
                Case ClassEintragTV.typFormularDaten.relation
                    resultat = Me.actSelectedEintragTV
                Case ClassEintragTV.typFormularDaten.datensatz
                    resultat = CType(Me.actSelectedEintragTV, ClassDatensatzTV).getVaterRelationTV()
                Case ClassEintragTV.typFormularDaten.gruppe
                    resultat = CType(Me.actSelectedEintragTV, ClassGruppeTV).getVaterRelationTV()
            End Select

        Catch ex As Exception
            showError(ex, 0, "")
        End Try

ende:
        Return resultat
    End Function

    ''' <summary>
    ''' A relation or group yields the sub-definition of the relation's property, the group via its
    ''' parent relation; a record yields its own definition. Other types give Nothing.
    ''' </summary>
    Public Function getActDefinition() As elteTra.ClassObjektDefinition

        Dim resultat As elteTra.ClassObjektDefinition = Nothing

        Try
            If Me.actSelectedEintragTV Is Nothing Then GoTo ende

            Select Case Me.actSelectedEintragTV.actTyp
                Case ClassEintragTV.typFormularDaten.relation
                    resultat = CType(Me.actSelectedEintragTV, ClassRelationTV).actEigenschaft.getUnterObjektDefinition(Nothing)
                Case ClassEintragTV.typFormularDaten.datensatz
                    resultat = CType(Me.actSelectedEintragTV, ClassDatensatzTV).actRecord.actDefinition
                Case ClassEintragTV.typFormularDaten.gruppe
                    Dim relationTV As ClassRelationTV = CType(Me.actSelectedEintragTV, ClassGruppeTV).getVaterRelationTV()
                    If relationTV Is Nothing Then GoTo ende
                    resultat = relationTV.actEigenschaft.getUnterObjektDefinition(Nothing)
            End Select

        Catch ex As Exception
            showError(ex, 0, "")
        End Try

ende:
        Return resultat
    End Function

    ''' <summary>
    ''' RaiseEvent can only be used inside the declaring class, so entries call this method to raise
    ''' the double-click event; handled is passed back by reference.
    ''' </summary>
    Public Sub raiseEventMouseDoubleClickDatensatzTV(datensatzTV As ClassDatensatzTV, ByRef handled As Boolean)
        Try
            RaiseEvent eventMouseDoubleClickDatensatzTV(datensatzTV, handled)
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    ''' <summary>
    ''' Same pattern for the event announcing that a parent record was inserted above datensatzTV.
    ''' </summary>
    Public Sub raiseVaterEingefügt(datensatzTV As ClassDatensatzTV, vaterDatensatzTV As ClassDatensatzTV)
        Try
            RaiseEvent vaterEingefügt(datensatzTV, vaterDatensatzTV)
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    ''' <summary>
    ''' Every scroll change recalculates the virtualization.
    ''' </summary>
    Private Sub actScrollViewer_ScrollChanged(sender As Object, e As ScrollChangedEventArgs) Handles actScrollViewer.ScrollChanged
        Try
            Me.actVirtualisierung.update()
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

End Class

''' <summary>
''' Base for all entries in the navigation tree; derived record, group and relation entries are
''' reached by casting on actTyp.
''' </summary>
Public Class ClassEintragTV
    Inherits ClassTreeViewItem


    ''' <summary>
    ''' leer marks an entry that has been freed (see free).
    ''' </summary>
    Public Enum typFormularDaten
        leer = 0
        datensatz = 1
        gruppe = 2
        relation = 3
        listenEintrag = 4
        formular = 5
    End Enum

    Public actTyp As typFormularDaten
    Public actVaterTV As ClassEintragTV
    Public actRecordNavigation As ClassRecordNavigation
    Public WithEvents actApplikationUI As ClassApplikationUI

    ''' <summary>
    ''' True only while manuellExpand sets IsExpanded.
    ''' </summary>
    Public actIgnoreExpanded As Boolean = False

    ''' <summary>
    ''' If no tooltip text is given, the label is used as tooltip.
    ''' </summary>
    Public Sub New(ByVal textStyle As ClassTextStyle, ByVal typ As typFormularDaten, ByVal recordNavigation As ClassRecordNavigation, ByVal bezeichnung As String, ByVal paraTooltip As String, ByVal bildIndex As String, Optional ByVal flagOrdner As Boolean = True, Optional ByVal flagAllowDrop As Boolean = False)

        MyBase.New(textStyle, bezeichnung, bildIndex, flagOrdner, flagAllowDrop, textStyle.actBackgroundBrush, False)

        Try
            Me.actTyp = typ
            Me.actRecordNavigation = recordNavigation
            Me.actApplikationUI = recordNavigation.actApplikationUI


            If paraTooltip = "" Then paraTooltip = bezeichnung
            Me.ToolTip = paraTooltip

            setTooltipTime(Me)

        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub


    ''' <summary>
    ''' Clears record-specific references for record entries, detaches from parent and navigation,
    ''' marks the type as leer, then frees all children recursively.
    ''' </summary>
    Public Sub free()
        Try
            Select Case Me.actTyp
                Case typFormularDaten.datensatz
                    Dim datensatz As ClassDatensatzTV = Me
                    datensatz.actRecord = Nothing
                    datensatz.actTempVaterZeile = Nothing
                    datensatz.actVirtualisierung = Nothing
            End Select
            Me.actVaterTV = Nothing
            Me.actRecordNavigation = Nothing
            Me.actTyp = typFormularDaten.leer
            Me.actApplikationUI = Nothing
            doFreeSons()

        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    ''' <summary>
    ''' Only children whose exact runtime type is TreeViewItem are skipped; every other child is
    ''' cast to ClassEintragTV and freed. The collection is cleared afterwards.
    ''' </summary>
    Public Sub doFreeSons()
        Try
            Dim tempChild As System.Windows.UIElement
            For Each tempChild In Me.items
                If tempChild.GetType IsNot GetType(TreeViewItem) Then
                    CType(tempChild, ClassEintragTV).free()
                End If
            Next
            Me.clear()
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    Public Sub freeSons()
        Try
            doFreeSons()
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub


    ''' <summary>
    ''' Does nothing if already expanded; otherwise expands with actIgnoreExpanded set for the
    ''' duration of the change.
    ''' </summary>
    Public Sub manuellExpand()
        Try
            If Me.IsExpanded Then Exit Sub
            Me.actIgnoreExpanded = True
            Me.IsExpanded = True
            Me.actIgnoreExpanded = False

        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub


    ''' <summary>
    ''' Depth-first search for record. Only expanded entries are searched into. A record entry
    ''' matches via isEqual and is returned in gefundenerDatensatz. A collapsed matching group is
    ''' expanded instead and returns True with gefundenerDatensatz left Nothing.
    ''' </summary>
    Public Function findDatensatzTV(record As dalteVio.ClassObjektRecord, ByRef gefundenerDatensatz As ClassDatensatzTV) As Boolean

        Dim resultat As Boolean = False

        Try
            gefundenerDatensatz = Nothing
            Dim datensatzTV As ClassDatensatzTV = Nothing
            If record Is Nothing Then GoTo ende

            Select Case Me.actTyp
                Case typFormularDaten.datensatz
                    datensatzTV = Me
                    If record.isEqual(datensatzTV.actRecord) Then
                        gefundenerDatensatz = datensatzTV
                        resultat = True
                        GoTo ende
                    End If
                Case typFormularDaten.gruppe
                    Dim gruppeTV As ClassGruppeTV = Me
                    If Not Me.IsExpanded Then
                        Dim gruppenEigenschaft As elteTra.ClassObjektEigenschaft = gruppeTV.getGruppenEigenschaft()
                        If gruppenEigenschaft Is Nothing Then GoTo ende
                        Dim gruppenObdef As elteTra.ClassObjektDefinition = gruppenEigenschaft.getUnterObjektDefinition(Nothing)
                        If gruppenObdef Is Nothing Then GoTo ende
                        ' A group matches when its main group ID equals the record's and its group
                        ' value equals the record's value for the group property. The value
                        ' comparison is case-insensitive because of Option Compare Text, and nzStr
                        ' is applied to both sides. On a match the record is stored in
                        ' actSelRecord before the group expands.
                        If gruppenObdef.actIDHauptGruppe = record.actDefinition.actIDHauptGruppe AndAlso nzStr(gruppeTV.actGruppenWert) = nzStr(record.getValue(gruppenEigenschaft)) Then
                            gruppeTV.actSelRecord = record
                            gruppeTV.IsExpanded = True
                            resultat = True
                            GoTo ende
                        End If
                    End If
            End Select

            If Me.IsExpanded Then
                Dim sonTV As ClassEintragTV
                For Each sonTV In Me.items
                    If sonTV.findDatensatzTV(record, datensatzTV) Then
                        gefundenerDatensatz = datensatzTV
                        resultat = True
                        GoTo ende
                    End If
                Next
            End If

        Catch ex As Exception
            showError(ex, 0, "")
        End Try

ende:
        Return resultat
    End Function


    ''' <summary>
    ''' Intercepts collapsing an unselected entry that has the current selection somewhere below it.
    ''' The default collapse is cancelled and the current record is saved first. If saving fails,
    ''' the entry stays expanded because abbruch is already True. Otherwise it collapses through
    ''' doExpand(False) and the entry receives focus.
    ''' </summary>
    Private Sub ClassEintragTV_previewChangeExpanded(flagExpanding As Boolean, ByRef abbruch As Boolean) Handles Me.previewChangeExpanded

        Try
            If Me.IsSelected Or flagExpanding Then Exit Sub
            If Not Me.actRecordNavigation.actSelectedEintragTV Is Nothing AndAlso Me.actRecordNavigation.actSelectedEintragTV.IsDescendantOf(Me) Then
                abbruch = True

                Dim zeile As ClassObjektRecord = Me.actRecordNavigation.getActZeile()
                If Not zeile Is Nothing Then
                    If Not saveRecord(Me.actRecordNavigation.actApplikationUI, zeile, True, "") Then Exit Sub
                End If

                Me.doExpand(False)
                Me.Focus()
            End If

        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub


    ''' <summary>
    ''' Walks up actVaterTV until it reaches a record entry; returns Nothing if the chain ends
    ''' first.
    ''' </summary>
    Public Function getActDatensatz() As ClassDatensatzTV

        Dim resultat As ClassDatensatzTV = Nothing

        Try
            Select Case Me.actTyp
                Case typFormularDaten.datensatz
                    resultat = Me
                Case Else
                    If Me.actVaterTV Is Nothing Then GoTo ende
                    resultat = Me.actVaterTV.getActDatensatz()
            End Select

        Catch ex As Exception
            showError(ex, 0, "")
        End Try

ende:
        Return resultat
    End Function

    ''' <summary>
    ''' Applies updateFrame to the own record and each record above it, stopping at the root, which
    ''' has no parent. With flag True, the topmost non-root record then gets a full one-pixel
    ''' border. E.g. C under B under root A: C and B are framed, the loop stops at A, and B ends
    ''' with Thickness(1).
    ''' </summary>
    Public Sub updateFrameGesamt(ByVal flag As Boolean)

        Try
            Dim datensatz As ClassDatensatzTV
            Dim gruppe As ClassDatensatzTV = Nothing

            datensatz = Me.getActDatensatz()
            While Not datensatz Is Nothing
                If datensatz.actVaterTV Is Nothing Then
                    Exit While
                End If
                datensatz.updateFrame(flag)

                gruppe = datensatz
                ' The parent may be a relation or group entry, so getActDatensatz climbs further
                ' to the next record.
                datensatz = datensatz.actVaterTV.getActDatensatz()
            End While

            If flag Then
                If Not gruppe Is Nothing AndAlso Not gruppe.actVaterTV Is Nothing Then
                    gruppe.BorderThickness = New Thickness(1.0)
                End If
            End If

        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    ''' <summary>
    ''' Root entries are never framed; an expanded entry gets left, top and bottom borders when flag
    ''' is set, every other case removes the border.
    ''' </summary>
    Public Sub updateFrame(ByVal flag As Boolean)

        Try
            If Me.actVaterTV Is Nothing Then Exit Sub

            If flag And Me.IsExpanded Then
                Me.BorderThickness = New Thickness(1.0, 1.0, 0.0, 1.0)
            Else
                Me.BorderThickness = New Thickness(0)
            End If

        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub


End Class
