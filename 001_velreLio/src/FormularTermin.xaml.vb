' Shows one appointment or task record in a window that hosts a ClassFormularListe record tree,
' and sets the button bar from whichever record is selected in that tree. The constructor only
' stores the record and application and checks the window size. ContentRendered builds the tree
' and hands it to the ClassWorkbase, whose changed event copies the selected record into actRecord
' and recomputes the buttons. Because actRecord is WithEvents, its recordBeforeUpdate hook can
' veto saving an appointment whose end lies before its start. Closing saves the workbase record
' and cancels the close if that fails, while Closed frees the tree. With Option Compare Text,
' every string comparison here, including the object ID tests, is case-insensitive.
Option Compare Text

Imports System.ComponentModel
Imports System.Windows
Imports elteTra
Imports elteTra.ModulDatentypen
Imports elteTra.ModulDatentypenSystem
Imports elteTra.ModulMeldung
Imports elteTra.ModulObjTypConst
Imports dalteVio
Imports dalteVio.ClassObjektRecord
Imports dalteVio.ClassSelektion
Imports dalteVio.ClassAbfrage
Imports dalteVio.ClassBedingungen
Imports dalteVio.ModulObjektRecordset
Imports dalteVio.ModulWindow

''' <summary>
''' Formular zu Anzeige und Bearbeitung der Termin-Daten.
''' </summary>
Public Class FormularTermin
    ''' <summary>
    ''' Terminobjekt, für welches das Formular geöffnet wurde.
    ''' </summary>
    Private actTermin As ClassObjektRecord
    ''' <summary>
    ''' Zur Anzeige ausgewählter Datensatz.
    ''' </summary>
    Private WithEvents actRecord As ClassObjektRecord = Nothing
    ''' <summary>
    ''' Gemeinsame Applikation.
    ''' </summary>
    Private actApplikationUI As ClassApplikationUI
    ''' <summary>
    ''' Formular-Listenansicht des Termins.
    ''' </summary>
    Private WithEvents actFormularListe As ClassFormularListe
    ''' <summary>
    ''' Workbase-Object zur Anzeige des Aufgaben-Datensatzes bei Event gotfocus.
    ''' </summary>
    Private WithEvents actWorkbase As New ClassWorkbase
    ''' <summary>
    ''' Erzeugt ein neues Termin-Formular.
    ''' </summary>
    ''' <param name="applikationUI">Gemeinsame Applikation.</param>
    ''' <param name="zeile">Termin-Aufgaben-Datensatz.</param>
    Public Sub New(applikationUI As ClassApplikationUI, zeile As ClassObjektRecord)
        ' Any exception is shown through showError and does not stop construction, so the window
        ' can still open even if these steps did not all run.
        Try
            ' Dieser Aufruf ist für den Designer erforderlich.
            InitializeComponent()
            ' This passes True here and False in the Closed handler, both under the same
            ' "Appointments_Tasks" key, so appointment and task windows share one window-size
            ' entry.
            checkWindowSize(Me, "Appointments_Tasks", True, True, 0)

            ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
            actTermin = zeile
            actApplikationUI = applikationUI

            ' This only disables the button when the "OutlookAbgleich" feature is not unlocked.
            ' enableMenu later assigns btnOutlook.IsEnabled again from the selected record's
            ' state.
            If Not actApplikationUI.actApplikation.checkFreigeschaltet("OutlookAbgleich", False, "", False) Then
                btnOutlook.IsEnabled = False
            End If
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub
    ''' <summary>
    ''' Event wird gestartet wenn das Formular vollständig geladen ist.
    ''' </summary>
    ''' <param name="sender">Objekt, welches den Event ausgelöst hat.</param>
    ''' <param name="e">Event-Argumente.</param>
    Private Sub FormularTermin_ContentRendered(sender As Object, e As EventArgs) Handles Me.ContentRendered
        Dim breiteNavigation As Double

        Try
            ' The navigation width is read from the general options, with 300 as the default. For
            ' example, if the list border is 250 wide and the option holds 300, the window grows
            ' by 300 - 250 + 100 = 150.
            breiteNavigation = actOptionsAllgemein.getOption("Splitter", "NavigationWidth", dbFeldTyp.typLong, 300)

            If actBorderFormularliste.ActualWidth < breiteNavigation Then
                Me.Width += breiteNavigation - actBorderFormularliste.ActualWidth + 100
            End If
            ' The title depends only on the main group of the record the window was opened for,
            ' not on the record that is selected later.
            If actTermin.actDefinition.actIDHauptGruppe = ModulObjTypConst.IDObjektTermine Then
                Me.Title = "Termin"
            Else
                Me.Title = "Aufgabe"
            End If
            ' The list is built here, after rendering, rather than in the constructor. Every
            ' handler that uses actFormularListe relies on this event having run first.
            actFormularListe = New ClassFormularListe(actApplikationUI, actTermin, Nothing, False, Nothing, True, 0, 0, False, 0, False, False)
            actBorderFormularliste.Child = actFormularListe
            ' The workbase gets the new list so it can track the selected record. enableMenu is
            ' then called directly so the buttons are set even before any changed event fires.
            actWorkbase.update(actFormularListe)
            enableMenu()
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub
    ''' <summary>
    ''' Event wird gestartet wenn das Formular geschlossen werden soll.
    ''' </summary>
    ''' <param name="sender">Objekt, welches den Event ausgelöst hat.</param>
    ''' <param name="e">Event-Argumente.</param>
    Private Sub FormularTermin_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
        Try
            ' This asks before saving. If the user declines, the save fails, or saveActZeile
            ' catches an exception, it returns False and the close is cancelled.
            e.Cancel = Not saveActZeile(True)
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    ''' <summary>
    ''' Event wird gestartet wenn das Formular geschlossen wurde.
    ''' </summary>
    ''' <param name="sender">Objekt, welches den Event ausgelöst hat.</param>
    ''' <param name="e">Event-Argumente.</param>
    Private Sub FormularTermin_Closed(sender As Object, e As EventArgs) Handles Me.Closed
        Try
            ' The list is freed first, and then the window size is checked with the False flag
            ' under the same key as in the constructor.
            clear()
            checkWindowSize(Me, "Appointments_Tasks", False, True, 0)
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub
    ''' <summary>
    ''' Event wird gestartet wenn der Ausgang gedrückt wurde.
    ''' </summary>
    Private Sub btnExit_Click() Handles btnExit.Click
        Try
            Me.Close()
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub
    ''' <summary>
    ''' Event wird gestartet wenn die Hilfe gedrückt wurde.
    ''' </summary>
    Private Sub btnHilfe_Click() Handles btnHilfe.Click
        Try
            Dim hilfeProzedur As String

            ' The help topic follows the same appointment-or-task test that sets the window title.
            If actTermin.actDefinition.actIDHauptGruppe = ModulObjTypConst.IDObjektTermine Then
                hilfeProzedur = "formAppointment"
            Else
                hilfeProzedur = "formTask"
            End If
            openHelp(actApplikationUI.actApplikation.actApplHilfeDatei, hilfeProzedur)
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub
    ''' <summary>
    ''' Event wird gestartet wenn der Drucken-Button gedrückt wurde
    ''' </summary>
    Private Sub btnDrucken_Click() Handles btnDrucken.Click
        Dim selektionString As String
        Dim auswahl As ClassSelektion

        Try
            ' For a record under the task/appointment root, the code prints through termineDrucken
            ' with a selection of exactly this record's system_ID. Any other record prints the
            ' whole form list as a document.
            If actTermin.actDefinition.actIDRootObjekt() = ModulObjTypConst.IDObjektAufgabenTermine Then
                selektionString = getFeldSelektion("system_ID", dbFeldTyp.typText, actTermin.getValue("system_ID"), False, dbFeldTyp.typUnbekannt, "", "", True)
                auswahl = New ClassSelektion(selektionString, Nothing, deleteAuswahl.nurAktive)

                termineDrucken(Me, actApplikationUI, auswahl, "", "")
            Else
                dokumentDrucken(actFormularListe)
            End If
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub
    ''' <summary>
    ''' Event wird ausgelöst wenn der Button zum Löschen/Restore gedrückt wird.
    ''' </summary>
    Private Sub btnLöschen_Click() Handles btnLöschen.Click
        Try
            ' The button has nothing to act on until the workbase has supplied a selected record.
            If actRecord Is Nothing Then Exit Sub

            ' The record's current deleted flag is passed in, which matches the button label:
            ' "Wiederherstellen" for a deleted record and "Löschen" otherwise. enableMenu then
            ' updates the label.
            actRecord.deleteRestoreDatensatz(actRecord.getDeleted, True, "", Nothing)
            enableMenu()
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub
    ''' <summary>
    ''' Enabled Menu entsprechend des Terminzustandes.
    ''' </summary>
    Private Sub enableMenu()
        ' These defaults apply when no record is selected. With editDatensatz True and everything
        ' else False, every button below is disabled.
        Dim istAufgabeOderTermin As Boolean = False
        Dim istTermin As Boolean = False
        Dim istBeteiligtenRelation As Boolean
        Dim editAufgabeTermine As Boolean = False
        Dim editDatensatz As Boolean = True
        Dim actDatensatzTV As ClassEintragTV

        Try
            If Not actRecord Is Nothing Then
                If actRecord.getDeleted Then
                    btnLöschen.text = "Wiederherstellen"
                Else
                    btnLöschen.text = "Löschen"
                End If
                ' editDatensatz holds isNew, so a record that has not been saved yet cannot be
                ' deleted and cannot get participants or child entries.
                editDatensatz = actRecord.isNew

                istAufgabeOderTermin = (actRecord.actDefinition.actIDRootObjekt() = ModulObjTypConst.IDObjektAufgabenTermine)
                istTermin = actRecord.actDefinition.actIDHauptGruppe = ModulObjTypConst.IDObjektTermine
                editAufgabeTermine = (actRecord.getEditStatus = typEditStatus.edit)
            End If
            ' Only a selected data row or a selected relation node can set istBeteiligtenRelation.
            ' Any other entry type leaves it False.
            actDatensatzTV = actFormularListe.actRecordNavigation.actSelectedEintragTV
            With actDatensatzTV
                Select Case .actTyp
                    Case ClassEintragTV.typFormularDaten.datensatz
                        istBeteiligtenRelation = CType(actDatensatzTV, ClassDatensatzTV).actRecord.actDefinition.actIDObjekt = ModulObjTypConst.IDObjektTerminTeilnehmer

                    Case ClassEintragTV.typFormularDaten.relation
                        ' For a relation node, the code checks the object definition that the
                        ' relation points to, not a record.
                        istBeteiligtenRelation = CType(actDatensatzTV, ClassRelationTV).actEigenschaft.getUnterObjektDefinition(Nothing).actIDObjekt = ModulObjTypConst.IDObjektTerminTeilnehmer
                End Select
            End With

            btnSpeichern.IsEnabled = editAufgabeTermine
            btnLöschen.IsEnabled = Not editDatensatz
            ' Example: an existing record that is not under the task/appointment root, with a
            ' participant row selected, still enables this button, because istBeteiligtenRelation
            ' is True.
            btnWeitererTeilnehmer.IsEnabled = Not editDatensatz And (istAufgabeOderTermin Or istBeteiligtenRelation)
            btnNeuerUntertermin.IsEnabled = Not editDatensatz And istAufgabeOderTermin
            btnNeueTeilAufgabe.IsEnabled = Not editDatensatz And istAufgabeOderTermin
            btnOutlook.IsEnabled = Not editDatensatz And istTermin
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub
    ''' <summary>
    ''' Neue Unteraufgabe hinzufügen.
    ''' </summary>
    Private Sub btnNeuerUntertermin_Click() Handles btnNeuerUntertermin.Click
        Try
            neueUnteraufgabeTermin(ModulObjTypConst.IDObjektTermineOffen)
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub
    ''' <summary>
    ''' Neue Teilaufgabe hinzufügen.
    ''' </summary>
    Private Sub btnNeueTeilAufgabe_Click() Handles btnNeueTeilAufgabe.Click
        Try
            neueUnteraufgabeTermin(ModulObjTypConst.IDObjektAufgabenOffen)
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub
    ''' <summary>
    ''' Ruft Formular auf um einen Termin-Teilnehmer auszuwählen, welcher dem Termin zugeordnet werden soll.
    ''' </summary>
    ''' <param name="sender">Objekt, welches den Event ausgelöst hat.</param>
    ''' <param name="e">Klasse mit Event Argumenten.</param>
    Private Sub btnWeitererTeilnehmer_Click(sender As Object, e As RoutedEventArgs) Handles btnWeitererTeilnehmer.Click
        Dim actDatensatzTV As ClassDatensatzTV = Nothing
        Dim actRelationTV As ClassRelationTV
        Dim formZeilenAuswahl As FormularZeilenAuswahl
        Dim objDefinitionBeteiligte As ClassObjektDefinition
        Dim objDefinitionAdressen As ClassObjektDefinition
        Dim neuerTeilnehmer As ClassObjektRecord
        Dim rootAbfrage As ClassAbfrage
        Dim zeile As ClassObjektRecord
        Dim objRelation As ClassObjektEigenschaft
        Dim selektionString As String
        Dim listeTV As ClassUnterseiteListeTV
        Dim showAlleFelder As Boolean
        Dim auswahlTyp As abfrageAuswahl

        Try
            ' This finds the record that the participants will belong to. A selected participant
            ' row is replaced by its parent row, and a relation node is replaced by the row above
            ' it. Any other selection leaves actDatensatzTV as Nothing, and the method exits.
            Select Case actFormularListe.actRecordNavigation.actSelectedEintragTV.actTyp
                Case ClassEintragTV.typFormularDaten.datensatz
                    actDatensatzTV = actFormularListe.actRecordNavigation.actSelectedEintragTV
                    If actDatensatzTV.actRecord.actDefinition.actIDHauptGruppe = ModulObjTypConst.IDObjektTerminTeilnehmer Then
                        actDatensatzTV = actDatensatzTV.getVaterDatensatzTV()
                    End If

                Case ClassEintragTV.typFormularDaten.relation
                    actRelationTV = actFormularListe.actRecordNavigation.actSelectedEintragTV
                    actDatensatzTV = actRelationTV.getVaterDatensatzTV
            End Select
            If actDatensatzTV Is Nothing Then Exit Sub
            objDefinitionBeteiligte = actApplikationUI.actApplikation.getObjektDefinition(ModulObjTypConst.IDObjektTerminTeilnehmer, True)
            If objDefinitionBeteiligte Is Nothing Then Exit Sub

            ' The address list excludes the record's employee and anyone who is already a
            ' participant.
            selektionString = getTeilnehmerSelektion(actDatensatzTV.actRecord, objDefinitionBeteiligte)
            objDefinitionAdressen = actApplikationUI.actApplikation.getObjektDefinition(ModulObjTypConst.IDObjektMitarbeiterVermittler, True)
            If objDefinitionAdressen Is Nothing Then Exit Sub
            ' auswahlTyp is NurKurzinfo when showAlleFelder is True and Alle otherwise. The same
            ' showAlleFelder value is also passed as the selection form's last argument.
            showAlleFelder = Not checkAlleFelderAnzeigen(actApplikationUI.actApplikation, objDefinitionAdressen)
            If showAlleFelder Then
                auswahlTyp = abfrageAuswahl.NurKurzinfo
            Else
                auswahlTyp = abfrageAuswahl.Alle
            End If
            rootAbfrage = actApplikationUI.actApplikation.newAbfrage(objDefinitionAdressen, ClassAbfrage.abfrageTyp.Selektion, auswahlTyp, Nothing, "", deleteAuswahl.nurAktive)
            ' The exclusion string becomes the query's base selection, so the user can only choose
            ' from addresses that are not yet linked.
            rootAbfrage.actSelektion.actGrundSelektion = selektionString
            formZeilenAuswahl = New FormularZeilenAuswahl("Neue Termin-Teilnehmer wählen", objDefinitionBeteiligte.actBildIndex, actApplikationUI, rootAbfrage, False, False, -1, False, True, False, Nothing, True, showAlleFelder)
            openForm(formZeilenAuswahl, Me, True)
            ' actRecords is read right after openForm returns. Nothing means no selection was
            ' made, and nothing is created.
            If formZeilenAuswahl.actRecords Is Nothing Then Exit Sub

            ' Each chosen address becomes one participant record, linked by IDAufgabeTermin to the
            ' parent's instance ID and by IDAdresse to the address. The first failed update ends
            ' the method. Participants saved before that point remain, and the tree is not
            ' refreshed.
            For Each zeile In formZeilenAuswahl.actRecords
                neuerTeilnehmer = newObjektRecord(actApplikationUI.actApplikation, objDefinitionBeteiligte, "", deleteAuswahl.nurAktive, "*", True, True)
                neuerTeilnehmer.setValue("IDAufgabeTermin", actDatensatzTV.actRecord.actIDInstanz, True)
                neuerTeilnehmer.setValue("IDAdresse", zeile.actIDInstanz, True)
                If Not neuerTeilnehmer.update("", True, False, False, False) Then Exit Sub
            Next
            ' The tree is refreshed through the parent's relation to the participant definition.
            ' An expanded relation node gets insertDatensätze, while a collapsed one is only
            ' expanded.
            objRelation = actDatensatzTV.actRecord.actDefinition.findEigenschaftRelation(objDefinitionBeteiligte, False)
            If objRelation Is Nothing Then Exit Sub
            actRelationTV = actDatensatzTV.getRelation(objRelation, True, False)
            If actRelationTV Is Nothing Then Exit Sub
            If actRelationTV.IsExpanded Then
                actRelationTV.insertDatensätze()
            Else
                actRelationTV.IsExpanded = True
            End If
            ' The matching sub-list in the form is reloaded with its own query and filter state so
            ' that the new participants appear there as well.
            listeTV = actFormularListe.findUnterListe(actRelationTV)
            If listeTV Is Nothing Then Exit Sub
            listeTV.actListe.updateListe(listeTV.actListe.actAbfrage, listeTV.actListe.actFilterAktiviert, False)
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub
    ''' <summary>
    ''' Liefert den SQL-String zur Selektion der Termin-Beteiligten, welche noch nicht dem Termin zugeordnet sind.
    ''' </summary>
    ''' <param name="recordTermin">Termin-Objekt, dessen Beteiligte ermittelt werden.</param>
    ''' <param name="defTeilnehmer">Definition des Objektes "Personen/Beteiligten".</param>
    ''' <returns>SQL-String.</returns>
    Private Function getTeilnehmerSelektion(recordTermin As ClassObjektRecord, defTeilnehmer As ClassObjektDefinition) As String
        Dim str1 As String = ""
        Dim str2 As String = ""
        Dim recordset As ClassObjektRecordset
        Dim zeile As ClassObjektRecord
        Dim ersterTeilnehmerID As String

        Try
            ' The record's IDMitarbeiter is excluded first. Single quotes are doubled so the value
            ' can sit inside an SQL string literal.
            ersterTeilnehmerID = nzStr(recordTermin.getValue("IDMitarbeiter"))
            If ersterTeilnehmerID <> "" Then str1 = "'" & Replace(ersterTeilnehmerID, "'", "''") & "'"
            ' Only the IDAdresse field of active participant rows whose IDAufgabeTermin equals
            ' this record's instance ID is loaded.
            recordset = actApplikationUI.actApplikation.loadRecords(defTeilnehmer, "IDAdresse", "IDAufgabeTermin='" & Replace(recordTermin.actIDInstanz, "'", "''") & "'", "", 0, False, deleteAuswahl.nurAktive, Nothing, Nothing)
            ' If there is no recordset, an empty string is returned, and no base selection is
            ' applied.
            If recordset Is Nothing Then Return str2

            For Each zeile In recordset
                If str1 <> "" Then str1 = str1 & ","
                str1 = str1 & "'" & Replace(nzStr(zeile.getValue("IDAdresse")), "'", "''") & "'"
            Next
            ' The result is always limited to the two listed system_idObject values, and existing
            ' IDs are excluded only when there are any. Example: IDMitarbeiter A1 and participants
            ' B2 and O'K give system_idObject IN (...) AND NOT system_ID IN ('A1','B2','O''K').
            str2 = "system_idObject IN ('253453361','366304453')"
            If str1 <> "" Then str2 = str2 & _
                    " AND NOT system_ID IN (" & str1 & ")"
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
        ' If an exception occurs, str2 is returned with whatever value it had, which is the empty
        ' string if the error came before its assignment.
        Return str2
    End Function
    ''' <summary>
    ''' Event wird gestartet wenn der Speichern Button gedrückt wurde.
    ''' </summary>
    ''' <param name="sender">Objekt, welches den Event ausgelöst hat.</param>
    ''' <param name="e">Klasse mit Event Argumenten.</param>
    Private Sub btnSpeichern_Click(sender As Object, e As RoutedEventArgs) Handles btnSpeichern.Click
        Try
            ' Unlike closing, this saves without asking first, and the result is ignored.
            saveActZeile(False)
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub
    ''' <summary>
    ''' Exportiert die angezeigte Aufgabe in einen Outlook-Termin.
    ''' </summary>
    ''' <param name="sender">Objekt, welches den Event ausgelöst hat.</param>
    ''' <param name="e">Klasse mit Event Argumenten.</param>
    Private Sub btnOutlook_Click(sender As Object, e As RoutedEventArgs) Handles btnOutlook.Click
        Dim outlookKlasse As ClassOutlook
        Dim optionsClass As ClassOutlookImExportOptions
        Dim actRecord As ClassObjektRecord
        Dim Outlook_Termin As Outlook.AppointmentItem = Nothing
        Dim ordnerCollection As Collection
        Dim outlookOrdner As Outlook.MAPIFolder = Nothing
        Dim MitarbeiterID As String
        Dim calendarNameOption As String
        Dim IDOutlookOrdner As String
        Dim optionsBereich As String = "OutlookImExport"
        Dim outlookItem As Object = Nothing

        Try
            ' The local actRecord hides the field of the same name. The record comes straight from
            ' the workbase, and only appointments are exported.
            actRecord = actWorkbase.actRecord
            If actRecord Is Nothing Then Exit Sub
            If actRecord.actDefinition.actIDHauptGruppe <> ModulObjTypConst.IDObjektTermine Then Exit Sub

            outlookKlasse = New ClassOutlook
            If Not outlookKlasse.init Then
                aBMsgBox("Outlook konnte nicht initialisiert werden!", "", "", "", False, MessageBoxImage.None, False)
                Exit Sub
            End If
            optionsClass = New ClassOutlookImExportOptions(actApplikationUI.actApplikation, outlookKlasse)

            ' If an existing Outlook item is found, it is updated in place. If the search succeeds
            ' but returns no item, a target folder is resolved. When findOutlookDatensatz returns
            ' False, exportTermin is still called with both the folder and the item left as
            ' Nothing.
            If findOutlookDatensatz(outlookKlasse, actRecord, outlookItem, Nothing, Nothing) Then
                Outlook_Termin = outlookItem

                If Outlook_Termin Is Nothing Then
                    ' The folder is looked up in this order: first a folder EntryID stored under
                    ' "calendar_" plus the employee ID in the OutlookImExport options (for
                    ' example, employee 42 uses calendar_42), then the only appointment folder if
                    ' there is exactly one, and finally a folder picked by the user.
                    MitarbeiterID = nzStr(actRecord.getValue("IDMitarbeiter"))
                    calendarNameOption = "calendar_" & MitarbeiterID
                    If MitarbeiterID <> "" Then
                        IDOutlookOrdner = nzStr(actOptionsAllgemein.getOption(optionsBereich, calendarNameOption, dbFeldTyp.typText, ""))
                        If IDOutlookOrdner <> "" Then
                            outlookOrdner = outlookKlasse.getFolderFromID(IDOutlookOrdner)
                        End If
                    End If

                    If outlookOrdner Is Nothing Then
                        ordnerCollection = outlookKlasse.getFolders(Outlook.OlItemType.olAppointmentItem)
                        If ordnerCollection.Count = 1 Then
                            ' The collection is 1-based, so Item(1) is its only element.
                            outlookOrdner = ordnerCollection.Item(1)
                        Else
                            outlookOrdner = selectOutlookFolder(outlookKlasse)
                            ' Cancelling the picker, or picking a folder that is not an
                            ' appointment folder, ends the export without a message about the
                            ' export itself.
                            If outlookOrdner Is Nothing Then Exit Sub

                            If MitarbeiterID <> "" Then
                                ' The chosen folder's EntryID is offered for storage only when the
                                ' record has an employee, so that the next export for that
                                ' employee finds the folder without asking.
                                If aBMsgBoxX("Soll die getroffene Kalender-Zuordnung für diesen Mitarbeiter für zukünftige Übertragungen gespeichert werden?", MessageBoxButton.YesNo, MessageBoxResult.Yes, "", "", "", "", False, MessageBoxImage.None, False) = MessageBoxResult.Yes Then
                                    actOptionsAllgemein.setOption(optionsBereich, calendarNameOption, dbFeldTyp.typText, outlookOrdner.EntryID)
                                End If
                            End If
                        End If
                    End If
                End If
            End If
            ' The result message is based only on what exportTermin returns. The Outlook
            ' connection is then closed.
            If exportTermin(outlookKlasse, outlookOrdner, Outlook_Termin, actRecord, optionsClass) Then
                aBMsgBox("Der Termin wurde erfolgreich exportiert!", "", "", "", False, MessageBoxImage.None, False)
            Else
                aBMsgBox("Termin konnte nicht exportiert werden!", "", "", "", False, MessageBoxImage.None, False)
            End If
            outlookKlasse.close()
            outlookKlasse = Nothing
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub
    ''' <summary>
    ''' Ermittelt den Outlook-Ordner für Termindaten.
    ''' </summary>
    ''' <param name="outlookClass">Outlook-Klasse, über welche die Ermittlung ausgeführt werden soll.</param>
    ''' <returns>Outlook-Ordner.</returns>
    Public Function selectOutlookFolder(outlookClass As ClassOutlook) As Outlook.MAPIFolder
        Dim outlookOrdner As Outlook.MAPIFolder = Nothing
        Dim outlookOrdnerTyp As Outlook.OlItemType

        Try
            ' The result stays Nothing if the picker is cancelled or if the chosen folder's
            ' default item type is not appointment, and the latter case also shows a message.
            outlookOrdner = outlookClass.pickFolder(Me)
            If outlookOrdner Is Nothing Then Exit Function
            outlookOrdnerTyp = outlookOrdner.DefaultItemType()
            If outlookOrdnerTyp <> Outlook.OlItemType.olAppointmentItem Then
                aBMsgBox("Bitte wählen Sie einen Ordner für Termin-Elemente aus!", "", "", "", False, MessageBoxImage.None, False)
                Exit Function
            End If
            selectOutlookFolder = outlookOrdner
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Function
    ''' <summary>
    ''' Neue Unteraufgabe/Teilaufgabe hinzufügen.
    ''' </summary>
    ''' <param name="IDObjektUnterdatensatz">ID-Objekt, welches hinzugefügt werden soll.</param>
    ''' <returns>Flag, ob die Unteraufgabe/Teilaufgabe hinzugefügt wurde</returns>
    Friend Function neueUnteraufgabeTermin(IDObjektUnterdatensatz As String) As Boolean
        Dim actDatensatzTV As ClassDatensatzTV
        Dim objectDefinition As ClassObjektDefinition
        Dim objRelation As ClassObjektEigenschaft
        Dim neueZeile As ClassDatensatzTV

        Try
            ' The new row goes under the data row that is selected in the tree, through whatever
            ' relation the parent's definition has to the requested object type.
            actDatensatzTV = actFormularListe.actRecordNavigation.getSelectedDatensatzTV()
            If actDatensatzTV Is Nothing Then Exit Function
            objectDefinition = actApplikationUI.actApplikation.getObjektDefinition(IDObjektUnterdatensatz, True)
            objRelation = actDatensatzTV.actRecord.actDefinition.findEigenschaftRelation(objectDefinition, False)
            ' Nothing is inserted, and False is returned, if the parent's definition has no
            ' relation to that type.
            If objRelation Is Nothing Then Exit Function
            neueZeile = actDatensatzTV.insertNewRelRecord(objRelation, objectDefinition, Nothing, True)
            If neueZeile Is Nothing Then Exit Function
            ' Focusing the new row lets the selection change through the tree, so the buttons can
            ' follow the new unsaved record.
            neueZeile.Focus()
            neueUnteraufgabeTermin = True
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Function
    ''' <summary>
    ''' Gibt die verwendeten Ressourcen frei.
    ''' </summary>
    Private Sub clear()
        Try
            If Not actFormularListe Is Nothing Then
                ' The list is freed before its reference is dropped. Setting the WithEvents fields
                ' to Nothing also detaches their handlers.
                actFormularListe.free()
                actFormularListe = Nothing
            End If
            If Not actWorkbase Is Nothing Then
                actWorkbase = Nothing
            End If
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub
    ''' <summary>
    ''' Speichert den aktuellen Datensatz.
    ''' </summary>
    ''' <param name="mitAbfrage">Flag, ob vor dem Speichern von geänderten Werten gefragt werden soll.</param>
    ''' <returns>Flag, ob die Änderungen gespeichert wurden.</returns>
    Private Function saveActZeile(mitAbfrage As Boolean) As Boolean
        Dim selectedRecord As ClassObjektRecord

        Try
            ' The record to save is the workbase's current selection, not the record the window
            ' was opened for.
            selectedRecord = actWorkbase.actRecord
            If Not selectedRecord Is Nothing Then
                If Not saveRecord(actApplikationUI, selectedRecord, mitAbfrage, "") Then Exit Function
            End If
            ' True is returned when nothing is selected or the save succeeds. If saveRecord fails
            ' or is declined, the method exits early and returns the default False.
            saveActZeile = True
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Function

    ''' <summary>
    ''' Each time the window regains focus, the workbase is updated from the list again, so edits
    ''' made elsewhere are picked up.
    ''' </summary>
    Private Sub FormularTermin_GotFocus(sender As Object, e As RoutedEventArgs) Handles Me.GotFocus
        Try
            actWorkbase.update(actFormularListe)
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    ''' <summary>
    ''' Assigning the WithEvents field moves the recordBeforeUpdate handler from the previous record
    ''' to the new one.
    ''' </summary>
    Private Sub actWorkbase_changed() Handles actWorkbase.changed
        Try
            actRecord = actWorkbase.actRecord
            enableMenu()
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    ''' <summary>
    ''' This applies to appointments only. A missing Datum skips the check, and abbruch is left as
    ''' it is.
    ''' </summary>
    Private Sub actRecord_recordBeforeUpdate(ByRef abbruch As Boolean) Handles actRecord.recordBeforeUpdate
        Dim termindatum, termindatumEnde, uhrzeit, uhrzeitEnde As DateTime?

        Try
            If actRecord.actDefinition.actIDHauptGruppe = ModulObjTypConst.IDObjektTermine Then
                termindatum = actRecord.getValue("Datum")

                If termindatum IsNot Nothing Then
                    uhrzeit = CDateX(nzStr(actRecord.getValue("Uhrzeit")))
                    If uhrzeit IsNot Nothing Then
                        ' The time is added as the full Ticks of the parsed value, so the result
                        ' relies on that value carrying only a time of day.
                        termindatum = termindatum.Value.AddTicks(uhrzeit.Value.Ticks)
                    End If

                    termindatumEnde = actRecord.getValue("end_date")
                    ' A missing end_date falls back to Datum, and a missing end_time falls back to
                    ' the start time. Example: start at 14:00 with end_time 13:00 and no end_date
                    ' gives an end before the start, so the save is aborted.
                    If termindatumEnde Is Nothing Then termindatumEnde = actRecord.getValue("Datum")

                    uhrzeitEnde = CDateX(nzStr(actRecord.getValue("end_time")))
                    If uhrzeitEnde Is Nothing Then uhrzeitEnde = uhrzeit
                    If uhrzeitEnde IsNot Nothing Then
                        termindatumEnde = termindatumEnde.Value.AddTicks(uhrzeitEnde.Value.Ticks)
                    End If
                    ' Both values are set at this point. Setting abbruch to True aborts the update
                    ' after the message is shown.
                    If termindatumEnde < termindatum Then
                        aBMsgBox("Das Termin-Ende kann nicht vor dem Termin-Beginn liegen. Bitte Termindaten anpassen.", "", "", "", False, MessageBoxImage.None, False)
                        abbruch = True
                    End If
                End If
            End If
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub
End Class
