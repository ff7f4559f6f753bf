' Provides a window for manually matching records from an import's source application against
' records in its target application. For the object type chosen in comboboxObjekte, a list of
' source records is shown. Its current record is held in actWorkbaseTempDaten, and each change of
' that record rebuilds a filtered list of candidate target records. The user then picks an import
' status and a target row, and saveZuordnung hands both rows and the status to
' änderungenÜbernehmen. Navigation, filter toggling, the query assistant and closing all call
' saveZuordnung(True) first and stop if it returns False. Option Compare Text makes every string
' comparison here case-insensitive, including the ID comparisons between stored destination IDs
' and target rows.
Option Compare Text

Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports elteTra
Imports dalteVio
Imports elteTra.ModulObjTypConst
Imports elteTra.ModulDatentypen
Imports elteTra.ModulDatentypenSystem
Imports elteTra.ModulSystem
Imports elteTra.ModulMeldung
Imports elteTra.ModulSql
Imports dalteVio.ModulSqlEx
Imports dalteVio.ModulSelektionEx
Imports dalteVio.ModulApplikationExt
Imports dalteVio.ModulListeSource
Imports dalteVio.ModulWindow
Imports dalteVio.ModulGlobalsFX
Imports velreLio.ModulImport
Imports velreLio.ModulManuellerAbgleich

''' <summary>
''' Both lists are rebuilt whenever the object type or the current source record changes. Helpers
''' such as checkDef reject rows whose definition does not derive from the currently selected
''' object, so rows left over from a previous selection are ignored.
''' </summary>
Public Class FormularManuellerAbgleich

    ''' <summary>
    ''' Appended to the source list's query info, after the object's display name.
    ''' </summary>
    Private actInfo As String
    Private actHelpTheme As String
    ''' <summary>
    ''' Key under which the last chosen object is read on ContentRendered and written on Closed;
    ''' when empty, nothing is remembered.
    ''' </summary>
    Private actFeldLastIDObjekt As String
    ''' <summary>
    ''' Selection string that limits which objects comboboxObjekte offers.
    ''' </summary>
    Private actSelektionObjektListe As String
    ''' <summary>
    ''' Public so the caller can read it after the window closes: each object ID the user selects is
    ''' removed, and it is looked up by key, so entries must be keyed by object ID.
    ''' </summary>
    Public actPflichtObjekte As Collection
    Private actImport As ClassImport
    Private actZielApplikationUI As ClassApplikationUI
    Private actTempApplikationUI As ClassApplikationUI
    ''' <summary>
    ''' Cached matching properties for the current object; reset to Nothing on each object change so
    ''' checkListenfelder fetches them again.
    ''' </summary>
    Private actAbgleichEigenschaften As Collection

    ''' <summary>
    ''' Replaced with a new instance for every object selection; WithEvents rebinds the handlers
    ''' below to whichever instance the field holds.
    ''' </summary>
    Private WithEvents actFormularListeTempDaten As ClassFormularListe
    Private WithEvents actFormularListeZielDaten As ClassFormularListe
    ''' <summary>
    ''' Created once and kept for the window's lifetime; it follows the current row of the source
    ''' list, and its changed event drives the rebuild of the target list.
    ''' </summary>
    Private WithEvents actWorkbaseTempDaten As New ClassWorkbase

    Public Sub New(ByVal import As ClassImport, _
                   ByVal info As String, _
                   ByVal hilfeThema As String, _
                   ByVal selektionObjektListe As String, _
                   ByVal pflichtObjekte As Collection, _
                   ByVal feldLastIDObjekt As String, _
                   ByVal nurHauptgruppenSelektieren As Boolean)

        Try

            InitializeComponent()

            ' Stored for later use by the event handlers; nothing is loaded yet because the object
            ' combobox is only initialised in ContentRendered.
            actInfo = info
            actHelpTheme = hilfeThema
            actPflichtObjekte = pflichtObjekte
            actFeldLastIDObjekt = feldLastIDObjekt


            ' Paired with the call using False in the Closed handler.
            checkWindowSize(Me, "ManuellerAbgleich", True)

            actImport = import
            ' The "temp" side works on the import's source application and the "ziel" side on its
            ' target application; checkDef tells the two apart through their mask objects.
            actTempApplikationUI = New ClassApplikationUI(import.actQuellApplikation, Me)
            actZielApplikationUI = New ClassApplikationUI(import.actZielApplikation, Me)

            actSelektionObjektListe = selektionObjektListe
            ' With no explicit object list, the filter is derived from the target application.
            If actSelektionObjektListe = "" Then actSelektionObjektListe = getImportObjektFilter(actZielApplikationUI.actApplikation, False, "", nurHauptgruppenSelektieren, "")

            ' A stored height of 0 means no value has been saved yet, so the XAML default row
            ' height is kept; the current height is written back in the Closed handler.
            Dim splitter_ManuellerAbgleich As Integer = nzInt(actOptionsAllgemein.getOption("ManuellerAbgleich", "Splitter_ManuellerAbgleich", dbFeldTyp.typDezimalzahl, 0))
            If splitter_ManuellerAbgleich <> 0 Then actGrid.RowDefinitions(0).Height = New GridLength(splitter_ManuellerAbgleich)


            ' Setting the display-mode combobox here raises SelectionChanged, but updateTempListe
            ' returns at once because no source list exists yet.
            initComboBoxen()

        Catch ex As Exception
            showError(ex)

        End Try

    End Sub

    ''' <summary>
    ''' GotFocus is a routed event, so this also runs when focus moves into a child control. When
    ''' focus is inside the source list, the workbase is synchronised with that list's current row,
    ''' which in turn can raise its changed event.
    ''' </summary>
    Private Sub FormularManuellerAbgleich_GotFocus(sender As Object, e As RoutedEventArgs) Handles Me.GotFocus

        Try

            If actFormularListeTempDaten IsNot Nothing AndAlso actFormularListeTempDaten.IsKeyboardFocusWithin Then actWorkbaseTempDaten.update(actFormularListeTempDaten)

        Catch ex As Exception
            showError(ex)

        End Try

    End Sub


    ''' <summary>
    ''' Runs after the window has rendered and fills the object combobox, preselecting the
    ''' remembered object. The argument lastObjekt = "" is True only when nothing was remembered.
    ''' </summary>
    Private Sub FormularManuellerAbgleich_ContentRendered(sender As Object, e As EventArgs) Handles Me.ContentRendered

        Dim lastObjekt As String = ""

        Try

            If actFeldLastIDObjekt <> "" Then lastObjekt = getLastObjektManAbgleich(actFeldLastIDObjekt)

            Dim objektDefinition As ClassObjektDefinition = actZielApplikationUI.actApplikation.getObjektDefinition(ModulObjTypConst.IDObjektObjekte, True)
            comboboxObjekte.init(actZielApplikationUI, objektDefinition, actSelektionObjektListe, "name", lastObjekt, lastObjekt = "", "", "")

        Catch ex As Exception
            showError(ex)

        End Try

    End Sub

    ''' <summary>
    ''' A False result from saveZuordnung cancels the close and keeps the window open. checkAbgleich
    ''' runs only when closing goes ahead.
    ''' </summary>
    Private Sub FormularAbgleich_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Me.Closing

        Try

            e.Cancel = Not saveZuordnung(True)

            If Not e.Cancel Then checkAbgleich()

        Catch ex As Exception
            showError(ex)

        End Try

    End Sub

    ''' <summary>
    ''' Persists the user's display mode, the splitter height and the last selected object, then
    ''' frees both lists.
    ''' </summary>
    Private Sub FormularAbgleich_Closed(sender As Object, e As EventArgs) Handles Me.Closed

        Try

            actZielApplikationUI.actApplikation.setGlobalUserOption("ManuellerAbgleich", "DatensatzAnzeige", dbFeldTyp.typGanzeZahl, nzInt(getSelectedValue(comboboxDatensatzAnzeige)))
            actOptionsAllgemein.setOption("ManuellerAbgleich", "Splitter_ManuellerAbgleich", dbFeldTyp.typDezimalzahl, actGrid.RowDefinitions(0).Height.Value)

            If actFeldLastIDObjekt <> "" Then setLastObjektManAbgleich(actFeldLastIDObjekt, comboboxObjekte.actIDInstanz)

            If actFormularListeZielDaten IsNot Nothing Then actFormularListeZielDaten.free()
            If actFormularListeTempDaten IsNot Nothing Then actFormularListeTempDaten.free()

            checkWindowSize(Me, "ManuellerAbgleich", False)

        Catch ex As Exception
            showError(ex)
        End Try

    End Sub


    ''' <summary>
    ''' F12 does the same as the btnDeaktivieren button, whose label mentions the key.
    ''' </summary>
    Private Sub FormularManuellerAbgleich_PreviewKeyDown(sender As Object, e As Input.KeyEventArgs) Handles Me.PreviewKeyDown

        Try

            If e.Key = Input.Key.F12 Then filterDeAktivieren()

        Catch ex As Exception
            showError(ex)
        End Try

    End Sub

    Private Sub btnExit_Click(sender As Object, e As RoutedEventArgs) Handles btnExit.Click

        Try

            Close()

        Catch ex As Exception
            showError(ex)

        End Try

    End Sub

    ''' <summary>
    ''' Prints whichever list holds the keyboard focus, checking the source list first. When neither
    ''' has focus, nothing is printed.
    ''' </summary>
    Private Sub btnDrucken_Click(sender As Object, e As RoutedEventArgs) Handles btnDrucken.Click

        Dim printControl As FrameworkElement = Nothing

        Try

            If actFormularListeTempDaten IsNot Nothing AndAlso actFormularListeTempDaten.IsKeyboardFocusWithin Then
                printControl = actFormularListeTempDaten

            ElseIf actFormularListeZielDaten IsNot Nothing AndAlso actFormularListeZielDaten.IsKeyboardFocusWithin Then
                printControl = actFormularListeZielDaten

            End If

            If printControl Is Nothing Then Exit Sub

            dokumentDrucken(printControl)

        Catch ex As Exception
            showError(ex)

        End Try

    End Sub

    Private Sub btnHilfe_Click(sender As Object, e As RoutedEventArgs) Handles btnHilfe.Click

        Try

            openHelp(actZielApplikationUI.actApplikation.actApplHilfeDatei(), actHelpTheme)

        Catch ex As Exception
            showError(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Unlike the implicit saves before navigation or closing, this passes mitAbfrage False.
    ''' </summary>
    Private Sub btnSaveZuordnung_aBButtonClick(sender As Object, e As RoutedEventArgs) Handles btnSaveZuordnung.Click

        Try

            saveZuordnung(False)

        Catch ex As Exception
            showError(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Creates a new target record from a copy of the current source record and lets the user edit
    ''' it in a form. After the form returns, the record is still new if it was not stored, and the
    ''' method stops there. Otherwise the source record is linked to the stored record with status
    ''' keineAktion, and the target list is refreshed. The button is only enabled when the source
    ''' record has no parent value (see enableTempButtons).
    ''' </summary>
    Private Sub btnDatensatzManuellImportieren_Click(sender As Object, e As Windows.RoutedEventArgs) Handles btnDatensatzManuellImportieren.Click

        Dim tempDaten As ClassObjektRecord
        Dim formular As ClassFormular
        Dim aktualisieren As Boolean = False

        Try

            ' The copy is reassigned to the target application, so the source record itself is
            ' left untouched.
            tempDaten = actWorkbaseTempDaten.actRecord.kopie("")
            If tempDaten Is Nothing Then Exit Sub

            tempDaten.actApplikation = actImport.actZielApplikation
            formular = New ClassFormular(actZielApplikationUI, tempDaten, False, Nothing)

            openForm(New FormularControl("ManuellerAbgleich_ManuellerImport", actZielApplikationUI, "", formular, tempDaten.actDefinition.actBildIndex, False, "Datensatz manuell importieren"), Me, True)
            If tempDaten.isNew Then Exit Sub

            ' aktualisieren is handed over as the ByRef meldung argument and is not read again
            ' afterwards.
            If Not änderungenÜbernehmen(actTempApplikationUI.actApplikation, actImport, actWorkbaseTempDaten.actRecord, tempDaten, typImportStatus.keineAktion, False, aktualisieren) Then Exit Sub
            zielListeAktualisieren()

        Catch ex As Exception
            showError(ex)
        End Try

    End Sub

    Private Sub comboboxDatensatzAnzeige_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles comboboxDatensatzAnzeige.SelectionChanged

        Try

            updateTempListe()

        Catch ex As Exception
            showError(ex)

        End Try

    End Sub

    ''' <summary>
    ''' Re-queries the existing source list for the new display mode. It resets the conditions and
    ''' replaces the base selection, and does nothing when no list or no object is present.
    ''' </summary>
    Private Sub updateTempListe()

        Dim abfrage As ClassAbfrage

        Try

            If actFormularListeTempDaten Is Nothing Then Exit Sub

            Dim IDObjekt As String = comboboxObjekte.actIDInstanz
            If IDObjekt = "" Then Exit Sub

            Dim def As ClassObjektDefinition = actTempApplikationUI.actApplikation.getObjektDefinition(IDObjekt, True)

            With actFormularListeTempDaten.actListe
                abfrage = .actAbfrage
                abfrage.actSelektion.actBedingungen.resetBedingungen()
                abfrage.actSelektion.actGrundSelektion = getListenSelektion(def, getDatensatzAnzeige())
                .updateListe(abfrage, True, False)
            End With

        Catch ex As Exception
            showError(ex)

        End Try

    End Sub

    ''' <summary>
    ''' Falls back to undefiniert when the combobox value cannot be converted.
    ''' </summary>
    Private Function getDatensatzAnzeige() As typDatensatzAnzeige

        Dim datensatzAnzeige As typDatensatzAnzeige = typDatensatzAnzeige.undefiniert

        Try

            datensatzAnzeige = CInt(getSelectedValue(comboboxDatensatzAnzeige))

        Catch ex As Exception
            showError(ex)

        End Try
        Return datensatzAnzeige

    End Function

    ''' <summary>
    ''' After the target list loads, the row already assigned to the current source record is
    ''' selected and the menu state refreshed.
    ''' </summary>
    Private Sub actFormularListeZielDaten_hauptlisteDataLoaded() Handles actFormularListeZielDaten.hauptlisteDataLoaded

        Try

            selectZielZeile()
            enableMenu()

        Catch ex As Exception
            showError(ex)

        End Try

    End Sub


    ''' <summary>
    ''' Sets the status combobox when the user selects a target row. Selections other than the
    ''' navigation's start record are ignored.
    ''' </summary>
    Private Sub actFormularListeZielDaten_newSelectedEintrag() Handles actFormularListeZielDaten.newSelectedEintrag

        Try

            Dim rec As ClassObjektRecord = actFormularListeZielDaten.getActZeile
            ' Option Compare Text makes the ID comparison below case-insensitive.
            If rec Is Nothing OrElse rec IsNot actFormularListeZielDaten.actRecordNavigation.actStartDatensatz.actRecord Then Exit Sub

            If Not checkDef(rec.actDefinition) Then
                resetComboboxStatus()
                Exit Sub
            End If

            Dim actWorkbaseRecordTempDaten As ClassObjektRecord = actWorkbaseTempDaten.actRecord
            If actWorkbaseRecordTempDaten Is Nothing Then Exit Sub

            Dim status As typImportStatus
            ' When the selected row is the stored destination, the stored status is used.
            ' Otherwise the import handler may supply one through the ByRef argument, and if it
            ' leaves 0 the default applies. For example, an address record whose stored
            ' destination is "A1", with the user now selecting "B2" and no handler answering, gets
            ' keineAktion; any other object type gets aktualisieren.
            If nzStr(actWorkbaseRecordTempDaten.getValue("system_ImportDestID")) = rec.actIDInstanz Then
                status = CInt(actWorkbaseRecordTempDaten.getValue("system_ImportStatus"))
            Else
                status = 0
                actImport.raiseGetImportStatus(rec.actDefinition, rec.actIDInstanz, status)
                If status = 0 Then
                    If rec.actDefinition.actIDRootObjekt = ModulObjTypConst.IDObjektAdressen Then
                        status = typImportStatus.keineAktion

                    Else
                        status = typImportStatus.aktualisieren

                    End If
                End If
            End If

            ' The value is only assigned when it differs, which avoids an extra SelectionChanged
            ' that would re-evaluate the buttons.
            If CInt(comboBoxStatus.SelectedValue) <> status Then comboBoxStatus.SelectedValue = status

            enableMenu()

        Catch ex As Exception
            showError(ex)

        End Try

    End Sub

    Private Sub actWorkbaseTempDaten_changed() Handles actWorkbaseTempDaten.changed

        Try

            zielListeAktualisieren()


        Catch ex As Exception
            showError(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Rebuilds the target side for the current source record. With no record, or one not of the
    ''' selected object, the target list is cleared.
    ''' </summary>
    Private Sub zielListeAktualisieren()

        Dim importDestID As String = ""
        Dim importStatus As typImportStatus = typImportStatus.neuEinfügen
        Dim suchPrinzip As String
        Dim selKrit As ClassSelKriterium = Nothing
        Dim selKrits As Collection = Nothing

        Try

            Dim actWorkbaseRecordTempDaten As ClassObjektRecord = actWorkbaseTempDaten.actRecord
            If actWorkbaseRecordTempDaten Is Nothing OrElse Not checkDef(actWorkbaseRecordTempDaten.actDefinition) Then

                resetTabelleZieldaten()
                Exit Sub
            End If

            importDestID = nzStr(actWorkbaseRecordTempDaten.getValue("system_ImportDestID"))
            importStatus = CInt(actWorkbaseRecordTempDaten.getValue("system_ImportStatus"))

            ' The import handler may supply selection criteria through the ByRef collection.
            ' Without any, address records are matched on an exact Name, while records with a
            ' parent field are matched partially on the parent value as mapped into the target by
            ' getDestVater. If neither fallback applies, selKrits is passed on as the handler left
            ' it.
            actImport.raiseGetSelektionZielListe(actWorkbaseRecordTempDaten, selKrits)
            If selKrits Is Nothing OrElse selKrits.Count = 0 Then

                If actWorkbaseRecordTempDaten.actDefinition.actIDRootObjekt = ModulObjTypConst.IDObjektAdressen Then
                    selKrit = New ClassSelKriterium("Name", actWorkbaseRecordTempDaten.getValue("Name"), Nothing, ClassBedingung.selektionsArt.keinTeilausdruck)

                ElseIf actWorkbaseRecordTempDaten.actDefinition.actVaterFeld <> "" Then
                    suchPrinzip = getDestVater(actWorkbaseRecordTempDaten.actApplikation, actWorkbaseRecordTempDaten.actDefinition, nzStr(actWorkbaseRecordTempDaten.getValue(actWorkbaseRecordTempDaten.actDefinition.actVaterFeld)), actWorkbaseRecordTempDaten.actDefinition.actVaterFeld)
                    If suchPrinzip <> "" Then selKrit = New ClassSelKriterium(actWorkbaseRecordTempDaten.actDefinition.actVaterFeld, suchPrinzip, Nothing, ClassBedingung.selektionsArt.teilausdruck)
                End If

                If selKrit IsNot Nothing Then
                    selKrits = New Collection
                    selKrits.Add(selKrit)
                End If
            End If

            updateZuordnungsListe(selKrits, importDestID)
            ' After the list is set up, the status combobox shows the status stored on the source
            ' record.
            comboBoxStatus.SelectedValue = importStatus
            enableTempButtons()

        Catch ex As Exception
            showError(ex)

        End Try

    End Sub


    ''' <summary>
    ''' Focuses the first row once the source list has loaded. An empty list leaves everything as
    ''' is.
    ''' </summary>
    Private Sub actFormularListeTempDaten_hauptlisteDataLoaded() Handles actFormularListeTempDaten.hauptlisteDataLoaded

        Dim zeile As ClassTabellenZeile

        Try

            zeile = actFormularListeTempDaten.actListe.getFirstZeile
            If zeile Is Nothing Then Exit Sub

            zeile.focus("")
            enableMenu()

        Catch ex As Exception
            showError(ex)

        End Try

    End Sub


    ''' <summary>
    ''' A changed status is not saved here; it only affects whether btnSaveZuordnung is enabled.
    ''' </summary>
    Private Sub comboBoxStatus_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles comboBoxStatus.SelectionChanged

        Try

            enableTempButtons()

        Catch ex As Exception
            showError(ex)

        End Try

    End Sub

    ''' <summary>
    ''' The target list is cleared first, and checkAbgleich runs before actFormularListeTempDaten is
    ''' replaced, so it still works on the previous object's source list. If no object is selected,
    ''' the source area stays empty.
    ''' </summary>
    Private Sub comboboxObjekte_SelectionChanged() Handles comboboxObjekte.selectionChanged

        Dim IDObjekt As String
        Dim def As ClassObjektDefinition
        Dim selektion As String
        Dim zusatzBedingung As String = ""
        Dim abfrage As ClassAbfrage

        Try

            resetTabelleZieldaten()
            actBorderTempDaten.Child = Nothing
            checkAbgleich()

            IDObjekt = comboboxObjekte.actIDInstanz
            If IDObjekt <> "" Then

                def = actTempApplikationUI.actApplikation.getObjektDefinition(IDObjekt, True)
                ' The display-mode filter is combined with AND with any extra condition the import
                ' handler supplies.
                selektion = getListenSelektion(def, getDatensatzAnzeige())

                actImport.raiseGetZusatzSelektionTempDaten(def, zusatzBedingung)
                If zusatzBedingung <> "" Then selektion = appendBedingung(selektion, zusatzBedingung, "AND")

                abfrage = actTempApplikationUI.actApplikation.newAbfrage(def, ClassAbfrage.abfrageTyp.Selektion, ClassAbfrage.abfrageAuswahl.NurKurzinfo, Nothing, selektion, deleteAuswahl.nurAktive)
                abfrage.actGruppe = ""
                abfrage.setInfo(def.actBezeichnung & " " & actInfo)

                ' Cleared so checkListenfelder loads the properties for the new definition. The
                ' cached result is then reused by updateZuordnungsListe for the target query of
                ' the same object.
                actAbgleichEigenschaften = Nothing
                checkListenfelder(def, abfrage)

                If actFormularListeTempDaten IsNot Nothing Then actFormularListeTempDaten.free()
                actFormularListeTempDaten = New ClassFormularListe(actTempApplikationUI, Nothing, abfrage, False, Nothing, True, Nothing, Nothing, False, Nothing, False, False)
                actBorderTempDaten.Child = actFormularListeTempDaten

                ' Selecting an object counts as visiting it, so the object is removed from the
                ' required list.
                If actPflichtObjekte IsNot Nothing Then
                    If actPflichtObjekte.Contains(IDObjekt) Then actPflichtObjekte.Remove(IDObjekt)
                End If

            End If

        Catch ex As Exception
            showError(ex)

        End Try

    End Sub

    ''' <summary>
    ''' Uses the import handler's properties if it supplies any, otherwise the definition's
    ''' defaults. For each property's bound field not yet present, it adds a visible condition to
    ''' the query. Fields already present keep their existing conditions.
    ''' </summary>
    Private Sub checkListenfelder(ByVal def As ClassObjektDefinition, abfrage As ClassAbfrage)

        Try

            If actAbgleichEigenschaften Is Nothing Then
                actImport.raiseGetUserAbgleichEigenschaften(def, actAbgleichEigenschaften)
                If actAbgleichEigenschaften Is Nothing Then actAbgleichEigenschaften = def.getAbgleichEigenschaften()
            End If

            For Each abgleichEigenschaft As ClassObjektEigenschaft In actAbgleichEigenschaften
                If abfrage.actSelektion.actBedingungen.findBedingung(abgleichEigenschaft.actGebundenAn) Is Nothing Then abfrage.actSelektion.actBedingungen.addBedingung(abgleichEigenschaft.actGebundenAn).actAnzeigen = True
            Next

        Catch ex As Exception
            showError(ex)

        End Try

    End Sub

    ''' <summary>
    ''' Navigation is ignored when the list's definition no longer matches the selected object.
    ''' </summary>
    Private Sub btnVorherigerDS_Click(sender As Object, e As System.EventArgs) Handles btnVorherigerDS.Click

        Dim tabelle As ClassTabelleDb

        Try

            tabelle = actFormularListeTempDaten.actListe
            If Not checkDef(tabelle.actDef) Then Exit Sub

            zeileWechseln(tabelle, True)

        Catch ex As Exception
            showError(ex)

        End Try
    End Sub

    Private Sub btnNächsterDS_Click(sender As Object, e As System.EventArgs) Handles btnNächsterDS.Click

        Dim tabelle As ClassTabelleDb

        Try

            tabelle = actFormularListeTempDaten.actListe
            If Not checkDef(tabelle.actDef) Then Exit Sub

            zeileWechseln(tabelle, False)

        Catch ex As Exception
            showError(ex)

        End Try
    End Sub

    ''' <summary>
    ''' Saves the current source record in the source application and refreshes the button states.
    ''' </summary>
    Private Sub btnSaveDatensatz_Click(sender As Object, e As RoutedEventArgs) Handles btnSaveDatensatz.Click

        Dim rec As ClassObjektRecord

        Try

            rec = actWorkbaseTempDaten.actRecord
            If rec Is Nothing Then Exit Sub

            saveRecord(actTempApplikationUI, rec, False, "")
            enableTempButtons()

        Catch ex As Exception
            showError(ex)

        End Try

    End Sub


    ''' <summary>
    ''' Passing the current deleted flag toggles the record: a deleted record is restored and an
    ''' active one is deleted. enableTempButtons swaps the button label to match.
    ''' </summary>
    Private Sub btnDeleteDatensatz_Click(sender As Object, e As RoutedEventArgs) Handles btnDeleteDatensatz.Click

        Dim rec As ClassObjektRecord

        Try

            rec = actWorkbaseTempDaten.actRecord
            If rec Is Nothing Then Exit Sub

            rec.deleteRestoreDatensatz(rec.getDeleted, True)
            enableTempButtons()

        Catch ex As Exception
            showError(ex)

        End Try

    End Sub

    ''' <summary>
    ''' The current assignment is saved, with the prompt, before the query assistant may change the
    ''' target list.
    ''' </summary>
    Private Sub btnAbfrage_Click(sender As Object, e As RoutedEventArgs) Handles btnAbfrage.Click

        Try

            If actFormularListeZielDaten Is Nothing OrElse actFormularListeZielDaten.actListe Is Nothing Then Exit Sub
            If Not saveZuordnung(True) Then Exit Sub

            actFormularListeZielDaten.actListe.menuAbfrageAssistent()
            enableMenu()

        Catch ex As Exception
            showError(ex)

        End Try

    End Sub

    Private Sub btnDeaktivieren_Click(sender As Object, e As RoutedEventArgs) Handles btnDeaktivieren.Click

        Try

            filterDeAktivieren()

        Catch ex As Exception
            showError(ex)

        End Try

    End Sub

    ''' <summary>
    ''' Selects the target row whose ID is stored as the source record's destination and shows its
    ''' stored status. The status is set before the row is selected, so newSelectedEintrag finds a
    ''' matching ID and keeps that status. With no stored destination, or none in the list, nothing
    ''' is selected.
    ''' </summary>
    Private Sub selectZielZeile()

        Dim zielTabelleZeileDb As ClassTabellenZeileDb = Nothing
        Dim actWorkbaseRecordTempDaten As ClassObjektRecord
        Dim importID As String = ""
        Dim importStatus As typImportStatus = typImportStatus.neuEinfügen

        Try

            actWorkbaseRecordTempDaten = actWorkbaseTempDaten.actRecord
            If actWorkbaseRecordTempDaten Is Nothing OrElse Not checkDef(actWorkbaseRecordTempDaten.actDefinition) Then

                resetComboboxStatus()
                Exit Sub
            End If

            importID = nzStr(actWorkbaseRecordTempDaten.getValue("system_ImportDestID"))
            If importID <> "" Then

                If actFormularListeZielDaten.actListe Is Nothing Then Exit Sub

                zielTabelleZeileDb = actFormularListeZielDaten.actListe.findZeile(importID)

                If zielTabelleZeileDb IsNot Nothing Then

                    importStatus = CInt(actWorkbaseRecordTempDaten.getValue("system_ImportStatus"))
                    comboBoxStatus.SelectedValue = importStatus

                    zielTabelleZeileDb.selectZeile()

                End If
            End If

        Catch ex As Exception
            showError(ex)

        End Try

    End Sub

    ''' <summary>
    ''' Builds a new target list when none exists or when the selected object differs from the
    ''' list's object; otherwise it updates the existing list. In the update case, a list whose
    ''' filter was on but now has no criteria is reloaded unfiltered, because updateAbfrage sets
    ''' filterAktiviert to False. With no filter and no criteria, only the assigned row is
    ''' reselected.
    ''' </summary>
    Private Sub updateZuordnungsListe(ByVal selKrits As Collection, ByVal importDestID As String)

        Dim abfrage As ClassAbfrage
        Dim IDObjekt As String
        Dim def As ClassObjektDefinition = Nothing
        Dim filterAktiviert As Boolean = False
        Dim zielTabelleDb As ClassTabelleDb = Nothing

        Try

            IDObjekt = comboboxObjekte.actIDInstanz
            def = actZielApplikationUI.actApplikation.getObjektDefinition(IDObjekt, True)
            If def Is Nothing Then Exit Sub

            If actFormularListeZielDaten IsNot Nothing Then zielTabelleDb = actFormularListeZielDaten.actListe
            If zielTabelleDb Is Nothing OrElse IDObjekt <> zielTabelleDb.actAbfrage.actIDObjekt Then

                abfrage = actZielApplikationUI.actApplikation.newAbfrage(def, ClassAbfrage.abfrageTyp.Selektion, ClassAbfrage.abfrageAuswahl.NurKurzinfo, Nothing, "", deleteAuswahl.nurAktive)
                abfrage.actGruppe = ""
                abfrage.setInfo(def.actBezeichnung & " (brimeVex)")
                ' checkListenfelder runs before updateAbfrage, which is called without a reset
                ' here, so the added list-field conditions are kept in the new query.
                checkListenfelder(def, abfrage)
                updateAbfrage(actZielApplikationUI.actApplikation, abfrage, selKrits, False, filterAktiviert, importDestID)

                If actFormularListeZielDaten IsNot Nothing Then actFormularListeZielDaten.free()
                actFormularListeZielDaten = New ClassFormularListe(actZielApplikationUI, Nothing, abfrage, False, Nothing, True, Nothing, Nothing, True, Nothing, False, False)
                actBorderZielDaten.Child = actFormularListeZielDaten
                actFormularListeZielDaten.actListe.actFilterAktiviert = filterAktiviert


            Else

                If zielTabelleDb.actFilterAktiviert Or selKrits IsNot Nothing Then
                    updateAbfrage(actZielApplikationUI.actApplikation, zielTabelleDb.actAbfrage, selKrits, True, filterAktiviert, importDestID)
                    zielTabelleDb.updateListe(zielTabelleDb.actAbfrage, filterAktiviert, True)

                Else
                    selectZielZeile()

                End If

            End If

        Catch ex As Exception
            showError(ex)

        End Try

    End Sub

    ''' <summary>
    ''' Drops the target list and disables the status combobox.
    ''' </summary>
    Private Sub resetTabelleZieldaten()

        Try

            actFormularListeZielDaten = Nothing
            actBorderZielDaten.Child = Nothing
            resetComboboxStatus()
            enableMenu()

        Catch ex As Exception
            showError(ex)

        End Try

    End Sub

    ''' <summary>
    ''' Saves the current assignment with the prompt and stays on the row if that fails. At the
    ''' first or last row there is no neighbour, and focus does not move.
    ''' </summary>
    Public Sub zeileWechseln(ByVal tabelleDb As ClassTabelleDb, ByVal prev As Boolean)

        Dim zeileDB As ClassTabellenZeileDb
        Dim zeileNext As ClassTabellenZeile

        Try

            If Not saveZuordnung(True) Then Exit Sub

            zeileDB = tabelleDb.getActTabellenZeile
            If zeileDB Is Nothing Then Exit Sub

            If prev Then
                zeileNext = zeileDB.getPrevZeile()

            Else
                zeileNext = zeileDB.getNextZeile()

            End If

            If zeileNext IsNot Nothing Then zeileNext.focus("")

        Catch ex As Exception
            showError(ex)
        End Try

    End Sub


    ''' <summary>
    ''' Saves first, then reloads the target list with its filter flag inverted. The row stored as
    ''' the current destination is refocused if it is still in the list, and enableMenu updates the
    ''' button label to match.
    ''' </summary>
    Private Sub filterDeAktivieren()

        Dim selIDInstanz As String = ""
        Dim rec As ClassObjektRecord
        Dim tabelle As ClassTabelleDb
        Dim zeile As ClassTabellenZeile = Nothing

        Try

            If Not saveZuordnung(True) Then Exit Sub

            rec = actWorkbaseTempDaten.actRecord
            If rec IsNot Nothing Then selIDInstanz = nzStr(rec.getValue("system_ImportDestID"))

            If actFormularListeZielDaten Is Nothing OrElse actFormularListeZielDaten.actListe Is Nothing Then Exit Sub

            tabelle = actFormularListeZielDaten.actListe
            With tabelle
                .updateListe(.actAbfrage, Not .actFilterAktiviert, False)
                If selIDInstanz <> "" Then zeile = .findZeile(selIDInstanz)
            End With

            If zeile IsNot Nothing Then zeile.focus("")

            Me.enableMenu()

        Catch ex As Exception
            showError(ex)

        End Try

    End Sub

    ''' <summary>
    ''' Returns True when there is nothing to save: a list is missing, either list has no current
    ''' row, or a row does not belong to the selected object. Otherwise it passes both rows and the
    ''' chosen status to änderungenÜbernehmen and returns False if that refuses or an exception
    ''' occurs. Callers use False to abort navigation, closing or filter changes.
    ''' </summary>
    Private Function saveZuordnung(ByVal mitAbfrage As Boolean, Optional ByRef meldung As Boolean = False) As Boolean

        Dim sourceTempRecord As ClassObjektRecord
        Dim sourceZielRecord As ClassObjektRecord
        Dim selectedStatus As typImportStatus

        Dim status As Boolean = False

        Try

            If actFormularListeTempDaten Is Nothing OrElse actFormularListeZielDaten Is Nothing Then
                status = True
                Exit Try
            End If

            sourceTempRecord = actFormularListeTempDaten.actListe.getActZeile
            If sourceTempRecord Is Nothing OrElse Not checkDef(sourceTempRecord.actDefinition) Then
                status = True
                Exit Try
            End If

            sourceZielRecord = actFormularListeZielDaten.actListe.getActZeile
            If sourceZielRecord Is Nothing OrElse Not checkDef(sourceZielRecord.actDefinition) Then
                status = True
                Exit Try
            End If

            selectedStatus = CInt(comboBoxStatus.SelectedValue)
            If Not änderungenÜbernehmen(actTempApplikationUI.actApplikation, actImport, sourceTempRecord, sourceZielRecord, selectedStatus, mitAbfrage, meldung) Then Exit Try

            enableTempButtons()
            status = True

        Catch ex As Exception
            showError(ex)

        End Try

        Return status

    End Function

    ''' <summary>
    ''' Picks the target application when the definition shares the target application's mask
    ''' object, and the source application otherwise. It returns True only when the definition
    ''' derives from the selected object's definition in that application, and False for Nothing or
    ''' when no object is selected.
    ''' </summary>
    Private Function checkDef(ByVal defToCheck As ClassObjektDefinition) As Boolean

        Dim checkStatus As Boolean = False

        Try

            If defToCheck Is Nothing Then Exit Try

            Dim applikation As ClassApplikation
            If defToCheck.actMasken Is actZielApplikationUI.actApplikation.actDatenordnerZugriff.actMasken Then
                applikation = actZielApplikationUI.actApplikation

            Else
                applikation = actTempApplikationUI.actApplikation

            End If

            Dim actDef As ClassObjektDefinition = getActAbgleichObjektdefinition(applikation)
            If actDef Is Nothing Then Exit Try

            checkStatus = defToCheck.istAbleitung(actDef)

        Catch ex As Exception
            showError(ex)

        End Try

        Return checkStatus

    End Function

    Private Function getActAbgleichObjektdefinition(ByVal applikation As ClassApplikation) As ClassObjektDefinition

        Dim def As ClassObjektDefinition = Nothing

        Try

            If comboboxObjekte.actIDInstanz = "" Then Exit Try
            def = applikation.getObjektDefinition(comboboxObjekte.actIDInstanz, True)

        Catch ex As Exception
            showError(ex)

        End Try
        Return def

    End Function


    ''' <summary>
    ''' filterAktiviert is returned ByRef and is True exactly when criteria were given. Without a
    ''' stored destination, each criterion becomes its own condition. With one, the criteria are
    ''' turned into a single extra condition that also admits the assigned record.
    ''' </summary>
    Private Sub updateAbfrage(ByVal applikation As ClassApplikation, ByVal abfrage As ClassAbfrage, ByVal selKrits As Collection, ByVal resetFilter As Boolean, ByRef filterAktiviert As Boolean, ByVal importDestID As String)

        Try

            Dim selKrit As ClassSelKriterium
            Dim bed As ClassBedingung
            Dim bedingungen As ClassBedingungen = abfrage.actSelektion.actBedingungen

            If resetFilter Then bedingungen.resetBedingungen()

            filterAktiviert = False
            If selKrits Is Nothing Then Exit Sub
            filterAktiviert = True

            If importDestID = "" Then

                For Each selKrit In selKrits
                    bed = bedingungen.addBedingung(selKrit.actBoundOn)
                    bed.actVon = selKrit.actVon
                    bed.actBis = selKrit.actBis
                    bed.actArt = selKrit.actSelArt
                Next

            Else
                bedingungen.actZusatzBedingung = getSelektionFromSelKrits(applikation, getAbfrageDef(applikation, abfrage), selKrits, importDestID)

            End If

        Catch ex As Exception
            showError(ex)

        End Try

    End Sub


    ''' <summary>
    ''' The criteria are converted into a selection string and combined with OR with a system_ID
    ''' match. For example, a Name criterion plus destination "X" yields the Name condition OR
    ''' system_ID = "X", so the assigned row stays visible even when it no longer matches. If the
    ''' conversion fails, the result is empty and carries no ID condition either.
    ''' </summary>
    Private Function getSelektionFromSelKrits(ByVal applikation As ClassApplikation, ByVal def As ClassObjektDefinition, ByVal selKrits As Collection, ByVal importDestID As String) As String

        Dim selektionStr As String = ""
        Dim selektion As String = ""
        Dim bedingungen As ClassBedingungen
        Dim selKrit As ClassSelKriterium

        Try

            If selKrits IsNot Nothing Then

                bedingungen = New ClassBedingungen(Nothing)
                For Each selKrit In selKrits
                    With bedingungen.addBedingung(selKrit.actBoundOn)
                        .actVon = selKrit.actVon
                        .actBis = selKrit.actBis
                        .actArt = selKrit.actSelArt
                    End With
                Next
                If Not getBedingungenSelektion(applikation, def, bedingungen, selektionStr) Then Exit Try
            End If

            selektion = selektionStr
            If importDestID <> "" Then selektion = appendBedingung(selektion, getFeldSelektion("system_ID", dbFeldTyp.typText, importDestID), "OR")

        Catch ex As Exception
            showError(ex)

        End Try
        Return selektion

    End Function

    ''' <summary>
    ''' The status entry with value 0 and an empty label is the blank choice that
    ''' resetComboboxStatus selects.
    ''' </summary>
    Private Sub initComboBoxen()

        Dim listeSource As ClassListeSource

        Try

            listeSource = New ClassListeSource(True)
            listeSource.addEintrag(typImportStatus.neuEinfügen, "Datensatz neu einfügen")
            listeSource.addEintrag(typImportStatus.aktualisieren, "Datensatz aktualisieren")
            listeSource.addEintrag(typImportStatus.keineAktion, "Datensatz beibehalten")
            listeSource.addEintrag(0, "")

            comboBoxStatus.ItemsSource = listeSource
            comboBoxStatus.DisplayMemberPath = "info"
            comboBoxStatus.SelectedValuePath = "wert"

            listeSource = New ClassListeSource(True)
            listeSource.addEintrag(typDatensatzAnzeige.alle, "alle Datensätze anzeigen")
            listeSource.addEintrag(typDatensatzAnzeige.nurDatensätzeOhneZuordnung, "nur Datensätze ohne Zuordnung anzeigen")
            listeSource.addEintrag(typDatensatzAnzeige.nurDatensätzeIndirekteZuordnung, "nur Datensätze mit indirekter Zuordnung anzeigen")
            listeSource.addEintrag(typDatensatzAnzeige.nurZugeordneteDatensätze, "nur zugeordnete Datensätze anzeigen")

            comboboxDatensatzAnzeige.ItemsSource = listeSource
            comboboxDatensatzAnzeige.DisplayMemberPath = "info"
            comboboxDatensatzAnzeige.SelectedValuePath = "wert"
            ' Defaults to 1 when the user has no stored display mode; the Closed handler stores
            ' the current choice.
            comboboxDatensatzAnzeige.SelectedValue = CType(CInt(actZielApplikationUI.actApplikation.getGlobalUserOption("ManuellerAbgleich", "DatensatzAnzeige", dbFeldTyp.typGanzeZahl, 1)), typDatensatzAnzeige)

        Catch ex As Exception
            showError(ex)

        End Try

    End Sub

    ''' <summary>
    ''' Selects the blank status entry and disables the combobox until a row makes it usable again.
    ''' </summary>
    Private Sub resetComboboxStatus()

        Try

            comboBoxStatus.SelectedValue = 0
            comboBoxStatus.IsEnabled = False

        Catch ex As Exception
            showError(ex)

        End Try

    End Sub

    ''' <summary>
    ''' The filter button's text and icon name the action F12 would take next, based on the target
    ''' list's current filter state.
    ''' </summary>
    Private Sub enableMenu()

        Dim zielTabelleDb As ClassTabelleDb = Nothing

        Try

            If actFormularListeZielDaten IsNot Nothing Then zielTabelleDb = actFormularListeZielDaten.actListe

            If zielTabelleDb IsNot Nothing Then

                If zielTabelleDb.actFilterAktiviert Then
                    btnDeaktivieren.text = "Selektion deaktivieren (F12)"
                    btnDeaktivieren.imageSource = "funnel_delete.ico"

                Else
                    btnDeaktivieren.text = "Selektion aktivieren (F12)"
                    btnDeaktivieren.imageSource = "funnel_preferences.ico"

                End If
            End If

            enableTempButtons()

        Catch ex As Exception
            showError(ex)

        End Try

    End Sub

    ''' <summary>
    ''' Derives every button state from the workbase record and the lists. Save needs an open edit
    ''' status, and delete or restore needs any record. Manual import needs a record of the selected
    ''' object whose definition has a parent field with a null value.
    ''' </summary>
    Private Sub enableTempButtons()

        Dim enableSaveDatensatz As Boolean
        Dim enableDeleteDatensatz As Boolean
        Dim bDeleteLabel As String = "Datensatz löschen"
        Dim enablevorherigerDS As Boolean
        Dim enablenächsterDS As Boolean
        Dim zielTabelleZeileDb As ClassTabellenZeileDb = Nothing
        Dim tempTabelleDb As ClassTabelleDb = Nothing

        Try

            If actWorkbaseTempDaten.actRecord IsNot Nothing AndAlso actWorkbaseTempDaten.actRecord.getEditStatus = typEditStatus.offen Then
                enableSaveDatensatz = True

            Else
                enableSaveDatensatz = False

            End If

            btnSaveDatensatz.IsEnabled = enableSaveDatensatz


            If actWorkbaseTempDaten.actRecord Is Nothing Then
                enableDeleteDatensatz = False

            Else
                enableDeleteDatensatz = True
                If actWorkbaseTempDaten.actRecord.getDeleted Then bDeleteLabel = "Datensatz wiederherstellen"
            End If

            btnDeleteDatensatz.IsEnabled = enableDeleteDatensatz
            btnDeleteDatensatz.text = bDeleteLabel

            btnDatensatzManuellImportieren.IsEnabled = actWorkbaseTempDaten.actRecord IsNot Nothing AndAlso _
                                                       checkDef(actWorkbaseTempDaten.actRecord.actDefinition) AndAlso _
                                                       actWorkbaseTempDaten.actDefinition.actVaterFeld <> "" AndAlso _
                                                       isNullObj(actWorkbaseTempDaten.actRecord.getValue(actWorkbaseTempDaten.actDefinition.actVaterFeld))

            If actFormularListeTempDaten IsNot Nothing Then tempTabelleDb = actFormularListeTempDaten.actListe
            If tempTabelleDb Is Nothing Then
                enablenächsterDS = False
                enablevorherigerDS = False

            Else
                zielTabelleZeileDb = tempTabelleDb.getActTabellenZeile
                If zielTabelleZeileDb Is Nothing Then
                    enablenächsterDS = False
                    enablevorherigerDS = False

                Else
                    ' Row numbers are compared against the database row count. For example, on row
                    ' 1 of 5 only "next" is enabled, and on row 5 of 5 only "previous".
                    enablevorherigerDS = zielTabelleZeileDb.actZeilenNr > 1
                    enablenächsterDS = zielTabelleZeileDb.actZeilenNr < tempTabelleDb.actAnzahlDb
                End If
            End If

            btnVorherigerDS.IsEnabled = enablevorherigerDS
            btnNächsterDS.IsEnabled = enablenächsterDS

            ' Despite its name, this row comes from the source list, so the status combobox is
            ' enabled whenever the source list has a current row.
            comboBoxStatus.IsEnabled = zielTabelleZeileDb IsNot Nothing

            btnSaveZuordnung.IsEnabled = enableSaveZuordnung()

        Catch ex As Exception
            showError(ex)

        End Try

    End Sub

    ''' <summary>
    ''' Reports whether the on-screen choice differs from the status and destination stored on the
    ''' source record. When neuEinfügen is chosen, no target ID applies and "" is compared. For
    ''' example, a record stored as neuEinfügen with destination "" and still showing neuEinfügen
    ''' gives False; choosing aktualisieren with target "X" gives True.
    ''' </summary>
    Private Function enableSaveZuordnung() As Boolean

        Dim selectedImportStatus As Integer
        Dim saveStatus As typImportStatus
        Dim saveTempRecID As String
        Dim neueZuordnung As Boolean = False

        Dim selIDInstanz As String = ""

        Try

            Dim actWorkbaseRecordTempDaten As ClassObjektRecord = actWorkbaseTempDaten.actRecord
            If actWorkbaseRecordTempDaten Is Nothing OrElse Not checkDef(actWorkbaseRecordTempDaten.actDefinition) Then Exit Try

            saveStatus = CInt(actWorkbaseRecordTempDaten.getValue("system_ImportStatus"))
            saveTempRecID = nzStr(actWorkbaseRecordTempDaten.getValue("system_ImportDestID"))

            selectedImportStatus = CInt(getSelectedValue(comboBoxStatus))
            If selectedImportStatus <> typImportStatus.neuEinfügen Then

                If actFormularListeZielDaten Is Nothing Then
                    selIDInstanz = ""

                Else
                    Dim actRec As ClassObjektRecord = actFormularListeZielDaten.actListe.getActZeile
                    If actRec Is Nothing OrElse Not checkDef(actRec.actDefinition) Then
                        selIDInstanz = ""

                    Else
                        selIDInstanz = actRec.actIDInstanz

                    End If

                End If

            End If

            neueZuordnung = selectedImportStatus <> saveStatus Or selIDInstanz <> saveTempRecID


        Catch ex As Exception
            showError(ex)

        End Try
        Return neueZuordnung

    End Function

    ''' <summary>
    ''' For address-rooted objects only, abgleichRelationen is run on the source list's definition.
    ''' Other objects are left alone.
    ''' </summary>
    Private Function checkAbgleich() As Boolean

        Try

            If actFormularListeTempDaten IsNot Nothing Then

                Dim tempDef As ClassObjektDefinition = actFormularListeTempDaten.actListe.actDef
                If tempDef.actIDRootObjekt = ModulObjTypConst.IDObjektAdressen Then abgleichRelationen(Me, actImport, tempDef)

            End If

        Catch ex As Exception
            showError(ex)
        End Try

    End Function

End Class
