' Builds a record browsing view on a WPF DockPanel. A collapsible navigation dock on the left
' holds an optional list caption and a record navigation tree, and a collapsible preview dock on
' the right shows documents. A bordered centre area shows either a result list or a stack of form
' subpages. The list, tree, form page and preview drive each other through their events: selecting
' a list row makes it the tree's main record, focusing the tree builds form subpages for the
' selected entry, and focusing the list caption swaps the list back in. actTypAnsicht records
' which centre view is active and steers getActZeile and the other current-item lookups; with the
' one-argument constructor, init must run before the view is used, and free releases the child
' controls.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports dalteVio
Imports elteTra

Public Class ClassFormularListe
    Inherits DockPanel

    Public actApplikationUI As ClassApplikationUI
    Public WithEvents actDockTV As ClassDock
    ''' <summary>
    ''' Content of the left dock: the list caption, when a query was given, above the record
    ''' navigation tree.
    ''' </summary>
    Public actNavigationPanel As New DockPanel
    Public WithEvents actListeLabel As ClassLabelImage = Nothing
    Public WithEvents actRecordNavigation As ClassRecordNavigation
    ''' <summary>
    ''' Centre area whose Child is swapped between actFormularSeite and actListe. It is added to the
    ''' panel last, so with DockPanel's default last-child fill it takes the space left between the
    ''' two docks.
    ''' </summary>
    Public actDatenBorder As New Border
    ''' <summary>
    ''' Records which control actDatenBorder currently shows. It is leer until the first view is
    ''' chosen and again after free.
    ''' </summary>
    Public actTypAnsicht As typDatenAnsicht = typDatenAnsicht.leer
    Public WithEvents actFormularSeite As ClassFormularSeite
    Public WithEvents actListe As ClassTabelleDb = Nothing
    Public WithEvents actDockVorschau As ClassDock
    Public WithEvents actVorschau As ClassVorschau
    ''' <summary>
    ''' Subpage returned by the showFormularSeiteAndVorschau call in init when the navigation has a
    ''' start record. It stays Nothing when the list is shown first.
    ''' </summary>
    Public actStartFormularSeite As ClassUnterseiteBasis = Nothing
    ''' <summary>
    ''' Main record most recently handed from the list to the navigation tree. It is declared
    ''' WithEvents so that its insert and discard events update the list and the caption count.
    ''' </summary>
    Public WithEvents actListeHauptRecord As ClassObjektRecord = Nothing

    Sub New(ByVal applikationUI As ClassApplikationUI, ByVal zeile As ClassObjektRecord, ByVal abfrage As ClassAbfrage, _
            Optional ByVal hideLeereDatenfelder As Boolean = False, _
            Optional ByVal markiereÄnderungenAb As Object = Nothing, _
            Optional ByVal hideLeereRelationen As Boolean = True, _
            Optional ByVal dy As Double = 0, Optional ByVal dummy As Integer = 0, _
            Optional ByVal schreibschutz As Boolean = False, _
            Optional ByVal dockTimeOffset As Integer = 0, _
            Optional ByVal showMarke As Boolean = False, _
            Optional ByVal defaultMarke As Boolean = False)

        ' Any exception raised while building the view goes to showError instead of the caller, so
        ' a partly built instance can still be returned.
        Try
            actApplikationUI = applikationUI
            init(zeile, abfrage, hideLeereDatenfelder, markiereÄnderungenAb, hideLeereRelationen, dy, schreibschutz, dockTimeOffset, showMarke, defaultMarke)

        Catch ex As Exception
            showError(ex, 0, "")
        End Try

    End Sub

    ''' <summary>
    ''' Leaves every child control unbuilt. init must be called with a record and a query before the
    ''' view is shown or any other member is used.
    ''' </summary>
    Sub New(ByVal applikationUI As ClassApplikationUI)

        Try
            actApplikationUI = applikationUI

        Catch ex As Exception
            showError(ex, 0, "")
        End Try

    End Sub

    ''' <summary>
    ''' Builds the controls in a fixed order: list and caption, navigation tree, left dock, hidden
    ''' preview dock, border, form page, and then the first view. The form page must exist before
    ''' showFormularSeiteAndVorschau or showListe runs, because both of them clear it.
    ''' </summary>
    Sub init(ByVal zeile As ClassObjektRecord, ByVal abfrage As ClassAbfrage, _
             Optional ByVal hideLeereDatenfelder As Boolean = False, _
             Optional ByVal markiereÄnderungenAb As Object = Nothing, _
             Optional ByVal hideLeereRelationen As Boolean = True, _
             Optional ByVal dy As Double = 0, Optional ByVal schreibschutz As Boolean = False, _
             Optional ByVal dockTimeOffset As Integer = 0, _
            Optional ByVal showMarke As Boolean = False, _
            Optional ByVal defaultMarke As Boolean = False)

        Try
            ' Without a query neither list nor caption is created, so the list view cannot be
            ' entered and the caption handlers never fire.
            If Not abfrage Is Nothing Then
                actListe = newTabelle(actApplikationUI, abfrage, False, schreibschutz, True, False, True, showMarke, defaultMarke, False)
                ' If the table cannot be created, init stops here, before the tree, the docks and
                ' the form page exist.
                If actListe Is Nothing Then Exit Sub
                actListeLabel = New ClassLabelImage(abfrage.getInfo, HorizontalAlignment.Left, actApplikationUI.actStyleset.getTextStylex(ClassStyleSet.typTextStyles.styleTextHervorgehoben), _
                                        getAbfrageBildIndex(actApplikationUI.actApplikation, abfrage), _
                                        Nothing, False, True)
                ' The caption must be focusable so that the Focus call in the MouseDown handler
                ' raises GotFocus, which switches to the list view.
                actListeLabel.Focusable = True
                DockPanel.SetDock(actListeLabel, Dock.Top)
                actNavigationPanel.Children.Add(actListeLabel)

            End If

            actRecordNavigation = New ClassRecordNavigation(actApplikationUI, zeile, hideLeereRelationen)
            actNavigationPanel.Children.Add(actRecordNavigation)

            actDockTV = New ClassDock("Navigationsmenü", "132", actApplikationUI.actStyleset, actNavigationPanel, "NavigationWidth", False, False, dockTimeOffset, 0)
            DockPanel.SetDock(actDockTV, Dock.Left)
            Me.Children.Add(actDockTV)

            actVorschau = New ClassVorschau(actApplikationUI)
            actDockVorschau = New ClassDock("Vorschau", "127", actApplikationUI.actStyleset, actVorschau, "PreviewWidth", True, False, 0, 0)
            ' The preview starts collapsed. showDokumentVorschau makes it visible only for records
            ' whose definition is a document.
            actDockVorschau.Visibility = Visibility.Collapsed
            DockPanel.SetDock(actDockVorschau, Dock.Right)
            Me.Children.Add(actDockVorschau)

            actDatenBorder.BorderBrush = Brushes.Gray
            actDatenBorder.BorderThickness = New Thickness(1)

            actFormularSeite = New ClassFormularSeite(actApplikationUI, hideLeereDatenfelder, schreibschutz, markiereÄnderungenAb)
            ' The form page is not yet placed in the border; the view chosen below decides which
            ' child the border gets.
            Me.Children.Add(actDatenBorder)

            ' A start record in the navigation opens the form view, and otherwise the list is
            ' shown. With neither, the border stays empty and actTypAnsicht stays leer.
            If Not actRecordNavigation.actStartDatensatz Is Nothing Then
                actStartFormularSeite = showFormularSeiteAndVorschau()
            ElseIf Not actListe Is Nothing Then
                showListe()
            End If

        Catch ex As Exception
            showError(ex, 0, "")
        End Try

    End Sub

    ''' <summary>
    ''' Keeps the two side docks from crowding out the centre. Each docked side gets a maximum size
    ''' equal to the panel width, minus the other dock's width, minus a 50 pixel gap, floored at
    ''' zero. For example, with a panel width of 1000 and a preview 300 wide, the navigation dock
    ''' may grow to 650.
    ''' </summary>
    Private Sub actFormularSeite_SizeChanged(sender As Object, e As System.Windows.SizeChangedEventArgs) Handles actFormularSeite.SizeChanged

        Dim h As Double
        Dim w As Double
        Dim parentWidth As Double
        Dim spaceWidth As Double = 50

        Try
            ' A zero width means the form page is not laid out yet, so no limits are computed from
            ' it.
            If actFormularSeite.ActualWidth = 0 Then Exit Sub

            parentWidth = Me.ActualWidth

            If actDockTV.actIsDocked Then
                w = parentWidth - actDockVorschau.ActualWidth - spaceWidth
                If w < 0 Then w = 0
                actDockTV.setMaxSize(w)
            End If

            If actDockVorschau.actIsDocked Then
                h = parentWidth - actDockTV.ActualWidth - spaceWidth
                If h < 0 Then h = 0
                actDockVorschau.setMaxSize(h)
            End If

        Catch ex As Exception
            showError(ex, 0, "")
        End Try

    End Sub

    ''' <summary>
    ''' Releases the preview, navigation tree, form page and list in that order and drops the
    ''' references to them, leaving actTypAnsicht at leer. The caption is removed only when a list
    ''' exists, because the caption is only ever created together with the list.
    ''' </summary>
    Sub free()

        Try
            actTypAnsicht = typDatenAnsicht.leer

            If Not actVorschau Is Nothing Then
                actVorschau.clear()
                actVorschau = Nothing
            End If

            actRecordNavigation.clearEx()
            actRecordNavigation = Nothing
            actFormularSeite.free()
            actFormularSeite = Nothing

            actDatenBorder.Child = Nothing

            If Not actListe Is Nothing Then
                actNavigationPanel.Children.Remove(actListeLabel)
                actListeLabel = Nothing
                actListe.free()
                actListe = Nothing
            End If

        Catch ex As Exception
            showError(ex, 0, "")
        End Try

    End Sub

    ''' <summary>
    ''' Makes zeile the main record of the navigation tree, follows its events through
    ''' actListeHauptRecord and refreshes the caption count. A document record also loads the
    ''' preview. With a Nothing zeile the tree is given Nothing and the preview is left as it was.
    ''' </summary>
    Sub updateListeHauptRecord(ByVal zeile As ClassObjektRecord)

        Try
            actRecordNavigation.clearEx()
            actRecordNavigation.setHauptZeile(zeile, False, False)
            actListeHauptRecord = zeile
            updateListeInfo()

            If zeile IsNot Nothing Then
                If zeile.actDefinition.isDokument Then showDokumentVorschau(zeile)
            End If

        Catch ex As Exception
            showError(ex, 0, "")
        End Try

    End Sub

    ''' <summary>
    ''' Raised by the current main record. The record is inserted into the list as a row, and that
    ''' row then takes the focus.
    ''' </summary>
    Private Sub actListeHauptRecord_recordInsertx() Handles actListeHauptRecord.recordInsertx

        Try
            actListe.insertZeile(actListeHauptRecord, True).focus("")

        Catch ex As Exception
            showError(ex, 0, "")
        End Try

    End Sub

    ''' <summary>
    ''' A discarded new main record is dropped here, so that updateListeInfo no longer counts it.
    ''' </summary>
    Private Sub actListeHauptRecord_recordNeuVerworfen() Handles actListeHauptRecord.recordNeuVerworfen

        Try
            actListeHauptRecord = Nothing
            updateListeInfo()

        Catch ex As Exception
            showError(ex, 0, "")
        End Try

    End Sub

    ''' <summary>
    ''' Centre view modes. leer means that neither the form page nor the list is in the border.
    ''' </summary>
    Public Enum typDatenAnsicht
        leer = 1
        formularSeite = 2
        liste = 3
    End Enum

    ''' <summary>
    ''' Tree entry whose form subpages are currently built. showFormularSeiteAndVorschau returns
    ''' early while this entry is still selected, and showListe resets the field so that returning
    ''' to the form view rebuilds it.
    ''' </summary>
    Private actEintrag As ClassEintragTV = Nothing
    ''' <summary>
    ''' Subpage created for actEintrag. For group and relation entries it is the relation list, and
    ''' for record entries it is the record's own form.
    ''' </summary>
    Private actEintragUnterseite As ClassUnterseiteBasis = Nothing
    ''' <summary>
    ''' Record entry shown at the top of the form view. It is declared WithEvents so that its
    ''' insertRelation event can add an auto-open relation list after the form was built.
    ''' </summary>
    Private WithEvents actHauptDatensatz As ClassDatensatzTV = Nothing
    ''' <summary>
    ''' Set while a record entry has no auto-open relation yet. The first qualifying insertRelation
    ''' event adds the relation list and clears the flag.
    ''' </summary>
    Public actInsertRelOnCreate As Boolean = False

    ''' <summary>
    ''' Rebuilds the form view for the tree's selected entry. Group and relation entries get a list
    ''' subpage for the relation, plus forms for the relation's current record and its fathers.
    ''' Record entries get their form chain with the first form expanded, plus their auto-open
    ''' relation list when one is found. Only record entries pass a record on to the preview, so the
    ''' preview is hidden for groups and relations. Returns the entry's subpage, or Nothing when the
    ''' selection is unchanged, empty or an error occurs.
    ''' </summary>
    Function showFormularSeiteAndVorschau() As ClassUnterseiteBasis

        Dim zeile As ClassObjektRecord = Nothing
        Dim gruppe As ClassGruppeTV
        Dim relation As ClassRelationTV
        Dim eintrag As ClassEintragTV
        Dim unterseite As ClassUnterseiteBasis = Nothing

        Try
            eintrag = actRecordNavigation.actSelectedEintragTV

            ' Same entry as last time: nothing is rebuilt and Nothing is returned. Because
            ' clearFormular is skipped, new records already in the page are not discarded by
            ' repeated focus events.
            If actEintrag Is eintrag Then Exit Function

            actTypAnsicht = typDatenAnsicht.formularSeite
            actEintrag = eintrag
            actEintragUnterseite = Nothing

            ' Clearing before the swap discards any unsaved new records held in form subpages (see
            ' clearFormular).
            clearFormular()
            actDatenBorder.Child = actFormularSeite

            actHauptDatensatz = Nothing
            actInsertRelOnCreate = False

            ' For a missing or leer entry the form view stays active but empty, and the preview is
            ' not updated.
            If eintrag Is Nothing Then Exit Function
            If eintrag.actTyp = ClassEintragTV.typFormularDaten.leer Then Exit Function

            Select Case eintrag.actTyp
                Case ClassEintragTV.typFormularDaten.gruppe
                    gruppe = eintrag
                    ' A group shows the rows of its parent relation, narrowed to that group.
                    ' Without a parent relation nothing is added.
                    relation = gruppe.getVaterRelationTV
                    If relation Is Nothing Then Exit Function
                    actEintragUnterseite = insertRelationsUnterseite(relation, gruppe)
                    showFormularSeite(relation.getActDatensatz, False)

                Case ClassEintragTV.typFormularDaten.relation
                    relation = eintrag
                    actEintragUnterseite = insertRelationsUnterseite(relation, Nothing)
                    showFormularSeite(relation.getActDatensatz, False)

                Case ClassEintragTV.typFormularDaten.datensatz
                    actHauptDatensatz = eintrag
                    relation = actHauptDatensatz.findAutoOpenRelation
                    ' No auto-open relation exists yet, so the flag lets
                    ' actHauptDatensatz_insertRelation add one when the record reports it.
                    If relation Is Nothing Then
                        actInsertRelOnCreate = True
                    Else
                        actInsertRelOnCreate = False
                    End If
                    actEintragUnterseite = showFormularSeite(actHauptDatensatz, True)
                    ' The relation list is added after the form chain has been built.
                    If Not actInsertRelOnCreate Then insertRelationsUnterseite(relation, Nothing)
                    zeile = actHauptDatensatz.actRecord
            End Select

            showDokumentVorschau(zeile)
            actEintragUnterseite.actSetFocusOnLayoutUpdated = True
            unterseite = actEintragUnterseite

        Catch ex As Exception
            showError(ex, 0, "")
        End Try

        Return unterseite

    End Function

    ''' <summary>
    ''' Shows each record entry of liste as its own expanded form in the form view and hides the
    ''' preview. Returns False when the tree has no selected entry, which leaves the cleared page
    ''' empty. It also returns False when an item is not a ClassDatensatzTV; in that case the forms
    ''' added before that item remain.
    ''' </summary>
    Function showDatensätze(ByVal liste As Collection) As Boolean

        Dim ret As Boolean = False

        Try
            actTypAnsicht = typDatenAnsicht.formularSeite
            clearFormular()
            actDatenBorder.Child = actFormularSeite
            actHauptDatensatz = Nothing
            actInsertRelOnCreate = False

            If actRecordNavigation.actSelectedEintragTV Is Nothing Then Exit Function

            For Each datensatz As ClassDatensatzTV In liste
                Dim formularTV As New ClassUnterseiteFormularTV(Me, datensatz, False)
                actFormularSeite.add(formularTV, False)
                formularTV.actExpander.IsExpanded = True
            Next

            showDokumentVorschau(Nothing)

            ret = True

        Catch ex As Exception
            showError(ex, 0, "")
        End Try

        Return ret

    End Function

    ''' <summary>
    ''' Empties the form page after first calling verwerfen on each form subpage whose row is new,
    ''' so a change of view leaves no unsaved new records behind. Every child of the data panel is
    ''' cast to ClassUnterseiteBasis.
    ''' </summary>
    Private Sub clearFormular()

        Try

            For Each unterseite As ClassUnterseiteBasis In actFormularSeite.actDatenPanel.Children
                Select Case unterseite.actTyp
                    Case ClassUnterseiteBasis.typUnterseite.formular
                        Dim formularTV As ClassUnterseiteFormularTV = unterseite
                        If formularTV.actZeile.isNew Then formularTV.actDatensatzTV.verwerfen()
                End Select

            Next

            actFormularSeite.clear()

        Catch ex As Exception
            showError(ex, 0, "")
        End Try

    End Sub

    ''' <summary>
    ''' Adds the main record's relation list only while actInsertRelOnCreate is set. It also
    ''' requires the relation to be marked auto-open and its sub-object definition not to be an
    ''' archive. Because the flag is cleared afterwards, the list is added only once.
    ''' </summary>
    Private Sub actHauptDatensatz_insertRelation(relationTV As ClassRelationTV) Handles actHauptDatensatz.insertRelation

        Try
            If actInsertRelOnCreate = False Then Exit Sub

            Dim eig As ClassObjektEigenschaft = relationTV.actEigenschaft
            If eig.actRelationAutoOpen = False Or eig.getUnterObjektDefinition(Nothing).actArchiv = True Then Exit Sub

            insertRelationsUnterseite(relationTV, Nothing)
            actInsertRelOnCreate = False

        Catch ex As Exception
            showError(ex, 0, "")
        End Try

    End Sub

    ''' <summary>
    ''' Adds one form subpage for datensatzTV and one for each father found through
    ''' getVaterDatensatzTV. When openDatensatz is True only the first is expanded, and that first
    ''' subpage is returned. For a record C under B under A, subpages for C, B and A are added in
    ''' that order and C's subpage is returned. A Nothing argument adds nothing and returns Nothing.
    ''' </summary>
    Public Function showFormularSeite(ByVal datensatzTV As ClassDatensatzTV, ByVal openDatensatz As Boolean) As ClassUnterseiteFormularTV

        Dim unterseite As ClassUnterseiteFormularTV = Nothing

        Try

            Do Until datensatzTV Is Nothing
                Dim unterseiteNeu As New ClassUnterseiteFormularTV(Me, datensatzTV, False)
                actFormularSeite.add(unterseiteNeu, True)

                If unterseite Is Nothing Then unterseite = unterseiteNeu
                datensatzTV = datensatzTV.getVaterDatensatzTV

                If openDatensatz Then
                    unterseiteNeu.actExpander.IsExpanded = True
                    openDatensatz = False
                End If

            Loop

        Catch ex As Exception
            showError(ex, 0, "")
        End Try

        Return unterseite

    End Function

    ''' <summary>
    ''' Builds a list subpage for the relation's current record. A fresh query comes from the
    ''' relation, narrowed by gruppeTV when one is given and by the record's getDelAuswahl. It is
    ''' loaded into a new table that takes the form page's write protection. The caption is the
    ''' group header for groups and the property's label otherwise. The subpage is added expanded
    ''' and returned; a Nothing relation returns Nothing.
    ''' </summary>
    Function insertRelationsUnterseite(ByVal relationTV As ClassRelationTV, ByVal gruppeTV As ClassGruppeTV) As ClassUnterseiteListeTV

        Dim unterseite As ClassUnterseiteListeTV = Nothing
        Dim abfrage As ClassAbfrage
        Dim datensatzTV As ClassDatensatzTV
        Dim bezeichnung As String
        Dim tabelle As ClassTabelleDb

        Try
            If relationTV Is Nothing Then Exit Function

            datensatzTV = relationTV.getActDatensatz()

            abfrage = relationTV.getNewAbfrage(gruppeTV, datensatzTV.getDelAuswahl)
            tabelle = New ClassTabelleDb(actFormularSeite.actApplikationUI, abfrage, actFormularSeite.actSchreibschutz, _
                                          True, 0, relationTV.actEigenschaft.actRelationShowAbleitungsInfo, _
                                          False, False, True, False, True, False)

            If gruppeTV Is Nothing Then
                bezeichnung = relationTV.actEigenschaft.actBezeichnung
            Else
                bezeichnung = nzStr(gruppeTV.header)
            End If

            unterseite = New ClassUnterseiteListeTV(Me, tabelle, relationTV, bezeichnung)
            actFormularSeite.add(unterseite, False)

            unterseite.actExpander.IsExpanded = True


        Catch ex As Exception
            showError(ex, 0, "")
        End Try

        Return unterseite

    End Function

    ''' <summary>
    ''' Switches the centre to the list and does nothing if the list is already shown. Clearing the
    ''' form page discards its unsaved new records. Resetting actEintrag makes the next tree focus
    ''' rebuild the form view. The preview follows the list's current row, and the start record is
    ''' selected in the tree again.
    ''' </summary>
    Sub showListe()

        Try
            If actTypAnsicht = typDatenAnsicht.liste Then Exit Sub
            actTypAnsicht = typDatenAnsicht.liste
            actEintrag = Nothing
            actEintragUnterseite = Nothing
            clearFormular()
            actDatenBorder.Child = actListe
            showDokumentVorschau(actListe.getActZeile)
            If Not actRecordNavigation.actStartDatensatz Is Nothing Then
                actRecordNavigation.actStartDatensatz.selectItem(False)
            End If

        Catch ex As Exception
            showError(ex, 0, "")
        End Try

    End Sub

    ''' <summary>
    ''' For a document record, shows the preview dock with that record's document. For Nothing or
    ''' any other record, collapses the dock and clears the preview.
    ''' </summary>
    Sub showDokumentVorschau(ByVal zeile As ClassObjektRecord)

        Try
            If zeile Is Nothing OrElse zeile.actDefinition.isDokument = False Then
                showVorschau(False)
                showDokument(Nothing)
            Else
                showVorschau(True)
                showDokument(zeile)
            End If

        Catch ex As Exception
            showError(ex, 0, "")
        End Try

    End Sub

    Sub showVorschau(ByVal flag As Boolean)

        Try

            If flag Then
                actDockVorschau.Visibility = Visibility.Visible
            Else
                actDockVorschau.Visibility = Visibility.Collapsed
            End If

        Catch ex As Exception
            showError(ex, 0, "")
        End Try

    End Sub

    ''' <summary>
    ''' Loading is skipped while the dock or its content is not visible.
    ''' actDockVorschau_Eingeblendet loads the document once the dock is shown.
    ''' </summary>
    Sub showDokument(ByVal zeile As ClassObjektRecord)

        Dim dokument As ClassDokument

        Try

            If zeile Is Nothing Then
                actVorschau.clear()
            Else
                If actDockVorschau.isContentVisible = False Or actDockVorschau.IsVisible = False Then Exit Sub

                dokument = getDokument(zeile)
                actVorschau.showDokument(dokument)
            End If

        Catch ex As Exception
            showError(ex, 0, "")
        End Try

    End Sub

    ''' <summary>
    ''' When the preview dock is shown, loads the document of the current row of the active view, as
    ''' found by getActZeile.
    ''' </summary>
    Private Sub actDockVorschau_Eingeblendet() Handles actDockVorschau.Eingeblendet

        Dim zeile As ClassObjektRecord

        Try
            zeile = getActZeile()
            showDokumentVorschau(zeile)

        Catch ex As Exception
            showError(ex, 0, "")
        End Try

    End Sub

    ''' <summary>
    ''' Forwarded unchanged from the navigation tree. handled is ByRef, so a subscriber can report
    ''' that it dealt with the double click.
    ''' </summary>
    Public Event eventMouseDoubleClickDatensatzTV(ByVal datensatzTV As ClassDatensatzTV, ByRef handled As Boolean)

    ''' <summary>
    ''' Gives modifier clicks on record entries their own actions. Ctrl asks the application to show
    ''' the record, Shift toggles a separate expanded form for it and closes the navigation dock,
    ''' and Alt opens the record in a new window. Setting abbruch tells the tree that the click was
    ''' handled. Keyboard.Modifiers is compared for equality, so combined modifiers, no modifier,
    ''' and entries that are not records all leave abbruch False.
    ''' </summary>
    Private Sub actRecordNavigation_ButtonDown(ByVal eintrag As ClassTreeViewItem, ByRef abbruch As Boolean) Handles actRecordNavigation.ButtonDown

        Dim datensatzTV As ClassDatensatzTV
        Dim eintragTV As ClassEintragTV
        Dim unterseiteTV As ClassUnterseiteFormularTV

        Try
            abbruch = False
            eintragTV = eintrag
            If eintragTV.actTyp <> ClassEintragTV.typFormularDaten.datensatz Then Exit Sub

            datensatzTV = eintragTV

            Select Case Keyboard.Modifiers

                Case ModifierKeys.Control
                    abbruch = True
                    ' The click counts as handled even when the application does not support
                    ' showing records.
                    If actApplikationUI.actSupportDatensatzAnzeigen = False Then Exit Sub
                    actApplikationUI.raiseDatensatzAnzeigen("", datensatzTV.actRecord)

                Case ModifierKeys.Shift
                    abbruch = True
                    eintrag.selectItem(False)
                    ' An existing form for this record is removed and otherwise one is added, so
                    ' repeated Shift clicks toggle it.
                    unterseiteTV = findUnterFormular(datensatzTV)
                    If Not unterseiteTV Is Nothing Then
                        actFormularSeite.remove(unterseiteTV)
                    Else
                        unterseiteTV = New ClassUnterseiteFormularTV(Me, datensatzTV, True)
                        actFormularSeite.add(unterseiteTV, False)
                        unterseiteTV.actExpander.IsExpanded = True
                    End If
                    actDockTV.close()

                Case ModifierKeys.Alt
                    abbruch = True
                    Dim neuesFenster As New ClassFormularListeFenster(Nothing, actApplikationUI, datensatzTV.actRecord, Nothing, "")
                    neuesFenster.show(False)

            End Select

        Catch ex As Exception
            showError(ex, 0, "")
        End Try

    End Sub

    Private Sub actRecordNavigation_eventMouseDoubleClickDatensatzTV(ByVal datensatzTV As ClassDatensatzTV, ByRef handled As Boolean) Handles actRecordNavigation.eventMouseDoubleClickDatensatzTV

        RaiseEvent eventMouseDoubleClickDatensatzTV(datensatzTV, handled)

    End Sub

    ''' <summary>
    ''' Raised before a list row is opened in the form view; a subscriber can set abbruch to stop
    ''' it.
    ''' </summary>
    Public Event eventPreviewOpenTabellenZeile(ByVal tabellenZeile As ClassTabellenZeileDb, ByRef abbruch As Boolean)
    Public Event newSelectedEintrag()

    Private Sub actRecordNavigation_newSelectedEintrag() Handles actRecordNavigation.newSelectedEintrag

        RaiseEvent newSelectedEintrag()

    End Sub

    ''' <summary>
    ''' Focusing the tree builds the form view for its selected entry. An unchanged selection is
    ''' left as it is.
    ''' </summary>
    Private Sub actRecordNavigation_GotFocusEx() Handles actRecordNavigation.GotFocusEx

        Try
            showFormularSeiteAndVorschau()

        Catch ex As Exception
            showError(ex, 0, "")
        End Try

    End Sub

    ''' <summary>
    ''' Returns the first form subpage bound to this exact record entry, compared by reference, or
    ''' Nothing if there is none.
    ''' </summary>
    Function findUnterFormular(ByVal datensatz As ClassDatensatzTV) As ClassUnterseiteFormularTV

        Dim unterForm As ClassUnterseiteFormularTV = Nothing

        Try

            For Each unterseite As ClassUnterseiteBasis In actFormularSeite.actDatenPanel.Children
                If unterseite.actTyp = ClassUnterseiteBasis.typUnterseite.formular Then
                    Dim formularTV As ClassUnterseiteFormularTV = unterseite
                    If formularTV.actDatensatzTV Is datensatz Then
                        unterForm = formularTV
                        Exit For
                    End If
                End If
            Next

        Catch ex As Exception
            showError(ex, 0, "")
        End Try

        Return unterForm

    End Function

    ''' <summary>
    ''' Same search for list subpages, matched by their relation entry.
    ''' </summary>
    Function findUnterListe(ByVal relation As ClassRelationTV) As ClassUnterseiteListeTV

        Dim unterListe As ClassUnterseiteListeTV = Nothing

        Try
            For Each unterseite As ClassUnterseiteBasis In actFormularSeite.actDatenPanel.Children
                If unterseite.actTyp = ClassUnterseiteBasis.typUnterseite.liste Then
                    Dim listeTV As ClassUnterseiteListeTV = unterseite
                    If listeTV.actRelationTV Is relation Then
                        unterListe = listeTV
                        Exit For
                    End If
                End If
            Next

        Catch ex As Exception
            showError(ex, 0, "")
        End Try

        Return unterListe

    End Function

    ''' <summary>
    ''' Focusing the list caption switches the centre to the list view.
    ''' </summary>
    Private Sub actListeLabel_GotFocus(sender As Object, e As System.Windows.RoutedEventArgs) Handles actListeLabel.GotFocus

        Try
            showListe()

        Catch ex As Exception
            showError(ex, 0, "")
        End Try

    End Sub

    ''' <summary>
    ''' A click focuses the caption, which raises GotFocus and so shows the list.
    ''' </summary>
    Private Sub actListeLabel_MouseDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles actListeLabel.MouseDown

        Try
            actListeLabel.Focus()

        Catch ex As Exception
            showError(ex, 0, "")
        End Try

    End Sub

    ''' <summary>
    ''' A newly selected row becomes the tree's main record. A selection with no current row is
    ''' ignored and leaves the tree unchanged.
    ''' </summary>
    Private Sub actListe_newSelectedRow() Handles actListe.newSelectedRow

        Dim zeile As ClassObjektRecord

        Try
            zeile = actListe.getActZeile
            If zeile Is Nothing Then Exit Sub
            updateListeHauptRecord(zeile)

        Catch ex As Exception
            showError(ex, 0, "")
        End Try

    End Sub

    ''' <summary>
    ''' The list's row is cast to ClassTabellenZeileDb and passed to showTabellenZeile.
    ''' </summary>
    Private Sub actListe_openTabellenZeile(tabellenZeile As ClassTabellenZeile) Handles actListe.openTabellenZeile

        Try
            Dim zeile As ClassTabellenZeileDb = tabellenZeile
            showTabellenZeile(zeile)

        Catch ex As Exception
            showError(ex, 0, "")
        End Try

    End Sub

    ''' <summary>
    ''' Opens a list row in the form view after subscribers to eventPreviewOpenTabellenZeile have
    ''' had the chance to cancel. The form is built only when the tree's selected record is the very
    ''' object behind that row; otherwise nothing happens.
    ''' </summary>
    Sub showTabellenZeile(ByVal tabellenZeile As ClassTabellenZeileDb)

        Dim datensatzTV As ClassDatensatzTV
        Dim abbruch As Boolean = False

        Try

            RaiseEvent eventPreviewOpenTabellenZeile(tabellenZeile, abbruch)

            If abbruch = True Then Exit Sub

            datensatzTV = actRecordNavigation.getSelectedDatensatzTV
            If datensatzTV Is Nothing OrElse datensatzTV.actRecord IsNot tabellenZeile.actZeile Then Exit Sub

            showFormularSeiteAndVorschau()

        Catch ex As Exception
            showError(ex, 0, "")
        End Try

    End Sub

    ''' <summary>
    ''' After the list is updated, the tree loses its main record and the caption count is
    ''' recomputed without a new record.
    ''' </summary>
    Private Sub actListe_updated() Handles actListe.updated

        Try
            updateListeHauptRecord(Nothing)

        Catch ex As Exception
            showError(ex, 0, "")
        End Try

    End Sub

    Public Event hauptlisteDataLoaded()

    ''' <summary>
    ''' The caption count is refreshed before hauptlisteDataLoaded is raised, so subscribers already
    ''' see the updated caption.
    ''' </summary>
    Private Sub actListe_dataLoaded() Handles actListe.dataLoaded

        Try
            updateListeInfo()
            RaiseEvent hauptlisteDataLoaded()

        Catch ex As Exception
            showError(ex, 0, "")
        End Try

    End Sub

    ''' <summary>
    ''' Sets the caption to the query info followed by the row count in brackets. A new, unsaved
    ''' main record is counted on top of actAnzahlDb, so 12 stored rows plus a new record show as
    ''' (13).
    ''' </summary>
    Sub updateListeInfo()

        Dim anzahl As Integer

        Try
            anzahl = actListe.actAnzahlDb
            If Not actListeHauptRecord Is Nothing AndAlso actListeHauptRecord.isNew = True Then anzahl += 1
            actListeLabel.setText(actListe.actAbfrage.getInfo & " (" & anzahl & ")")

        Catch ex As Exception
            showError(ex, 0, "")
        End Try

    End Sub

    ''' <summary>
    ''' When the tree reports a father inserted above a record, adds a form for that father. This
    ''' happens only in the form view, and only if the page's first subpage is the form of that
    ''' record, compared with isEqual rather than by reference.
    ''' </summary>
    Private Sub actRecordNavigation_vaterEingefügt(ByVal datensatzTV As ClassDatensatzTV, ByVal vaterDatensatzTV As ClassDatensatzTV) Handles actRecordNavigation.vaterEingefügt

        Dim unterseite As ClassUnterseiteBasis
        Dim formular As ClassUnterseiteFormular

        Try
            If actTypAnsicht <> typDatenAnsicht.formularSeite Then Exit Sub

            unterseite = actFormularSeite.getFirstUnterseite
            If unterseite Is Nothing Then Exit Sub
            If unterseite.actTyp <> ClassUnterseiteBasis.typUnterseite.formular Then Exit Sub

            formular = unterseite

            If formular.actZeile.isEqual(datensatzTV.actRecord) Then
                formular = New ClassUnterseiteFormularTV(Me, vaterDatensatzTV, False)
                actFormularSeite.add(formular, True)
            End If

        Catch ex As Exception
            showError(ex, 0, "")
        End Try

    End Sub

    ''' <summary>
    ''' Current record of the active view. In the form view it is the current subpage's row, falling
    ''' back to the tree's current record when no subpage is current. In the list view it is the
    ''' list's current row, and it is Nothing when the view is leer.
    ''' </summary>
    Function getActZeile() As ClassObjektRecord

        Dim zeile As ClassObjektRecord = Nothing

        Try
            Select Case actTypAnsicht
                Case typDatenAnsicht.formularSeite
                    If Not actFormularSeite.actUnterseite Is Nothing Then
                        zeile = actFormularSeite.actUnterseite.getActZeile
                    Else
                        zeile = actRecordNavigation.getActZeile
                    End If

                Case typDatenAnsicht.liste
                    zeile = actListe.getActZeile

            End Select

        Catch ex As Exception
            showError(ex, 0, "")
        End Try

        Return zeile

    End Function

    ''' <summary>
    ''' Definition of the active view's current object, following the same cases as getActZeile.
    ''' When a current subpage has no row the result is Nothing, without falling back to the tree.
    ''' In the list view it is the list's definition even when no row is selected.
    ''' </summary>
    Function getActDefinition() As ClassObjektDefinition

        Dim def As ClassObjektDefinition = Nothing
        Dim zeile As ClassObjektRecord

        Try
            Select Case actTypAnsicht
                Case typDatenAnsicht.formularSeite
                    If Not actFormularSeite.actUnterseite Is Nothing Then
                        zeile = actFormularSeite.actUnterseite.getActZeile

                        If zeile Is Nothing Then Exit Function
                        def = zeile.actDefinition
                    Else
                        def = actRecordNavigation.getActDefinition
                    End If

                Case typDatenAnsicht.liste
                    def = actListe.actDef

            End Select

        Catch ex As Exception
            showError(ex, 0, "")
        End Try

        Return def

    End Function

    ''' <summary>
    ''' Table of the active view. In the form view it is the current subpage's table, or else the
    ''' table of the subpage built for the still-selected tree entry, or else Nothing. In the list
    ''' view it is the list itself.
    ''' </summary>
    Function getActTabelle() As ClassTabelleDb

        Dim tabelle As ClassTabelleDb = Nothing

        Try
            Select Case actTypAnsicht
                Case typDatenAnsicht.formularSeite
                    If Not actFormularSeite.actUnterseite Is Nothing Then
                        tabelle = actFormularSeite.actUnterseite.getActTabelle
                    Else
                        If actRecordNavigation.actSelectedEintragTV Is actEintrag And Not actEintragUnterseite Is Nothing Then
                            tabelle = actEintragUnterseite.getActTabelle
                        End If
                    End If

                Case typDatenAnsicht.liste
                    tabelle = actListe

            End Select

        Catch ex As Exception
            showError(ex, 0, "")
        End Try


        Return tabelle

    End Function

    ''' <summary>
    ''' Form of the active view, found the same way as in getActTabelle. The list view has no form,
    ''' so the result is Nothing there.
    ''' </summary>
    Function getActFormular() As ClassFormular

        Dim formular As ClassFormular = Nothing

        Try
            Select Case actTypAnsicht
                Case typDatenAnsicht.formularSeite
                    If Not actFormularSeite.actUnterseite Is Nothing Then
                        formular = actFormularSeite.actUnterseite.getActFormular()
                    Else
                        If actRecordNavigation.actSelectedEintragTV Is actEintrag And Not actEintragUnterseite Is Nothing Then
                            formular = actEintragUnterseite.getActFormular
                        End If
                    End If

            End Select

        Catch ex As Exception
            showError(ex, 0, "")
        End Try


        Return formular

    End Function

    Public Event afterInsertFormularFeld(ByVal feld As ClassFormularFeld)
    Public Event checkFeldFormatierung(ByVal formatierung As ClassTextelementFormatierung, ByVal record As ClassObjektRecord)

    ''' <summary>
    ''' Field and formatting events of the form page are passed on, so the owner of this view can
    ''' react without reaching into the form page.
    ''' </summary>
    Private Sub actFormularSeite_afterInsertFormularFeld(ByVal feld As ClassFormularFeld) Handles actFormularSeite.afterInsertFormularFeld

        Try
            RaiseEvent afterInsertFormularFeld(feld)

        Catch ex As Exception
            showError(ex, 0, "")
        End Try

    End Sub

    Private Sub actFormularSeite_checkFeldFormatierung(ByVal formatierung As ClassTextelementFormatierung, ByVal zeile As ClassObjektRecord) Handles actFormularSeite.checkFeldFormatierung

        Try
            RaiseEvent checkFeldFormatierung(formatierung, zeile)

        Catch ex As Exception
            showError(ex, 0, "")
        End Try

    End Sub
End Class
