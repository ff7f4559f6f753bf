' Shows the current user's due reminders for appointments and tasks, either in one combined list
' or split over two tabs, depending on a per-user option that is read at construction and saved on
' close. updateErinnerungen counts the matching active records and closes the window when none
' remain. Otherwise it creates the list controls on the first call and later reuses them, swapping
' in a fresh base selection. Before each refresh the selected record is remembered, and the
' dataLoaded handlers put the focus back on it afterwards. Every button acts on the record
' returned by getActRecord, and toggling the separation option discards the lists so they are
' rebuilt for the new layout.
Option Compare Text

Imports System.Windows

Imports dalteVio.ModulWindow
Imports elteTra.ModulObjTypConst
Imports dalteVio
Imports elteTra

Public Class FormularErinnerungen

#Region " Declarations"
    ''' <summary>
    ''' Holds two different lists depending on the mode. In combined mode it is the single list of
    ''' appointments and tasks hosted in actBorderDaten; in separated mode it is the appointments
    ''' list on actTabTermine. It is declared WithEvents so the handlers below receive its
    ''' dataLoaded, newSelectedRow and openTabellenZeile events.
    ''' </summary>
    Private WithEvents actTabelleTermine As ClassTabelleDb
    ''' <summary>
    ''' Only created in separated mode; in combined mode it stays Nothing.
    ''' </summary>
    Private WithEvents actTabelleAufgaben As ClassTabelleDb
    Private actErinnerungen As ClassErinnerungen
    ''' <summary>
    ''' Record that was selected just before a refresh. The first dataLoaded handler that finds it
    ''' in its list refocuses the row and sets this field back to Nothing, so a later reload does
    ''' not move the focus again.
    ''' </summary>
    Private actSelektierterRecord As ClassObjektRecord
#End Region

    ''' <summary>
    ''' The window-size check runs here with True and in the Closed handler with False, so it
    ''' brackets the window's lifetime.
    ''' </summary>
    Public Sub New(erinnerungen As ClassErinnerungen)
        Try
            InitializeComponent()

            ' wenn die Anwendung im Tridion-Modus ist muss die Grösse angepasst werden 
            ' aber das Window muss trotzdem geöffnet werden

            dalteVio.ModulWindow.checkWindowSize(Me, "Reminder", True, True, 0)

            actErinnerungen = erinnerungen

            Title = "Erinnerung " & erinnerungen.actApplikationUI.actApplikation.actDatenordnerPfad.getInfo()

            ' Assigning IsChecked raises the Checked/Unchecked handler, which does nothing yet
            ' because the window is not loaded. The option defaults to False, meaning a combined
            ' list.
            optionAufgabenTermineTrennen.IsChecked =
                nzBool(erinnerungen.actApplikationUI.actApplikation.getGlobalUserOption(
                    "Erinnerungen", "AufgabenTermineTrennen", dbFeldTyp.typJaNein, False, False))

            ' At this point no list exists and IsLoaded is False, so this call only sets which
            ' host (border or tab control) is visible. The first list is built on a later
            ' updateErinnerungen call.
            setVisibility()

        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

#Region " Form Event"
  ''' <summary>
  ''' Releases both lists and persists the separation option, so the next reminder window opens in
  ''' the same layout.
  ''' </summary>
  Private Sub FormularErinnerung_Closed(sender As Object, e As EventArgs) Handles Me.Closed
        Try
            If actTabelleTermine IsNot Nothing Then
                actTabelleTermine.free()
            End If
            If actTabelleAufgaben IsNot Nothing Then
                actTabelleAufgaben.free()
            End If

            ' von 18.11.2015 - Einführung der Trennung von Aufgaben Termine
            actErinnerungen.actApplikationUI.actApplikation.setGlobalUserOption(
                "Erinnerungen", "AufgabenTermineTrennen", dbFeldTyp.typJaNein, optionAufgabenTermineTrennen.IsChecked)

            ' wenn die Anwendung im Tridion-Modus ist mus die Grösse angepasst werden

            dalteVio.ModulWindow.checkWindowSize(Me, "Reminder", False, True, 0)
        Catch ex As Exception
            showError(ex, 0, "")
        End Try

    End Sub
#End Region

    ''' <summary>
    ''' Refreshes the lists from the database and closes the window when the current employee has no
    ''' active reminders left. It is called after every change made from the menu and after a layout
    ''' switch.
    ''' </summary>
    Public Sub updateErinnerungen()
        Try
            Dim applikation As ClassApplikation = actErinnerungen.actApplikationUI.actApplikation

            ' Captured before the lists reload, so the dataLoaded handlers can find the same
            ' record again and refocus it.
            actSelektierterRecord = getActRecord()

            If optionAufgabenTermineTrennen.IsChecked Then

                ' nur wenn die Option auswahl ist werden sie unterschiedlich dargestellt

                Dim actODefTermine As ClassObjektDefinition = applikation.getObjektDefinition(ModulObjTypConst.IDObjektTermineOffen, True)
                Dim selektionTermine As String = getSelektionErinnerungen(actODefTermine.actIDObjekt, applikation.actIDMitarbeiter)

                Dim cntTermin As Integer = applikation.getCount(actODefTermine, selektionTermine, deleteAuswahl.nurAktive, "")

                Dim actODefAufgaben As ClassObjektDefinition = applikation.getObjektDefinition(ModulObjTypConst.IDObjektAufgabenOffen, True)
                Dim selektionAufgaben As String = getSelektionErinnerungen(actODefAufgaben.actIDObjekt, applikation.actIDMitarbeiter)

                Dim cntAufgabe As Integer = applikation.getCount(actODefAufgaben, selektionAufgaben, deleteAuswahl.nurAktive, "")

                ' Both counts are already computed, so the non-short-circuit And is harmless. The
                ' window closes only when both categories are empty.
                If cntAufgabe = 0 And cntTermin = 0 Then
                    Me.Close()
                    Exit Sub
                End If

                Dim abfrage As ClassAbfrage

                ' On the first call the list is created and placed on its tab. Later calls keep
                ' the control and only replace the selection of its existing query.
                If actTabelleTermine Is Nothing Then

                    abfrage = applikation.newAbfrage(
                        actODefTermine, ClassAbfrage.abfrageTyp.Selektion, ClassAbfrage.abfrageAuswahl.NurListe, Nothing, selektionTermine, deleteAuswahl.nurAktive)

                    actTabelleTermine = newTabelle(actErinnerungen.actApplikationUI, abfrage, False, True, False, False, True, False, False, False)
                    actTabTermine.Content = actTabelleTermine

                Else

                    abfrage = actTabelleTermine.actAbfrage
                    abfrageAnpassen(abfrage, selektionTermine)

                    actTabelleTermine.updateListe(Nothing, actTabelleTermine.actFilterAktiviert, False)

                End If

                If actTabelleAufgaben Is Nothing Then

                    abfrage = applikation.newAbfrage(
                        actODefAufgaben, ClassAbfrage.abfrageTyp.Selektion, ClassAbfrage.abfrageAuswahl.NurListe, Nothing, selektionAufgaben, deleteAuswahl.nurAktive)

                    actTabelleAufgaben = newTabelle(actErinnerungen.actApplikationUI, abfrage, False, True, False, False, True, False, False, False)
                    actTabAufgaben.Content = actTabelleAufgaben

                Else

                    abfrage = actTabelleAufgaben.actAbfrage
                    abfrageAnpassen(abfrage, selektionAufgaben)

                    actTabelleAufgaben.updateListe(Nothing, actTabelleAufgaben.actFilterAktiviert, False)

                End If

                ' Tabs that contain reminders are shown in red. Appointments take focus first. For
                ' example, with cntTermin = 0 and cntAufgabe = 3, the appointments tab turns black
                ' and the tasks tab turns red and takes focus.
                If cntTermin > 0 Then
                    actTabTermine.Foreground = System.Windows.Media.Brushes.Red
                    actTabTermine.Focus()
                Else
                    actTabTermine.Foreground = System.Windows.Media.Brushes.Black
                End If

                If cntAufgabe > 0 Then
                    actTabAufgaben.Foreground = System.Windows.Media.Brushes.Red
                    If cntTermin = 0 Then
                        actTabAufgaben.Focus()
                    End If
                Else
                    actTabAufgaben.Foreground = System.Windows.Media.Brushes.Black
                End If


            Else

                ' Combined mode uses one definition that covers both kinds. It passes an empty
                ' object id to the selection builder, unlike the per-kind ids used above.
                Dim actODef As ClassObjektDefinition = applikation.getObjektDefinition(ModulObjTypConst.IDObjektAufgabenTermine, True)
                Dim selektion As String = getSelektionErinnerungen("", applikation.actIDMitarbeiter)

                Dim anzahlErinnerungen As Integer = applikation.getCount(actODef, selektion, deleteAuswahl.nurAktive, "")

                If anzahlErinnerungen = 0 Then
                    Me.Close()
                    Exit Sub
                End If

                Dim abfrage As ClassAbfrage

                If actTabelleTermine Is Nothing Then

                    abfrage = applikation.newAbfrage(
                        actODef, ClassAbfrage.abfrageTyp.Selektion, ClassAbfrage.abfrageAuswahl.NurListe, Nothing, selektion, deleteAuswahl.nurAktive)

                    actTabelleTermine = newTabelle(actErinnerungen.actApplikationUI, abfrage, False, True, False, False, True, False, False, False)
                    ' The combined list reuses the actTabelleTermine field but is hosted in
                    ' actBorderDaten rather than on a tab. This is why setVisibility must free it
                    ' before switching modes.
                    actBorderDaten.Child = actTabelleTermine

                Else

                    abfrage = actTabelleTermine.actAbfrage
                    abfrageAnpassen(abfrage, selektion)

                    actTabelleTermine.updateListe(abfrage, actTabelleTermine.actFilterAktiviert, False)

                End If

            End If

            ' Updates the buttons and header for whatever row is now current.
            enableMenü()
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

#Region "Termine"

    ''' <summary>
    ''' Refocuses the remembered record only when it is a task, because only this list can contain
    ''' it in separated mode.
    ''' </summary>
    Private Sub actTabelleAufgaben_dataLoaded() Handles actTabelleAufgaben.dataLoaded
        Try
            If actSelektierterRecord Is Nothing OrElse actSelektierterRecord.actDefinition.actIDHauptGruppe <> ModulObjTypConst.IDObjektAufgaben Then
                Exit Sub
            End If

            Dim tabellenZeile As ClassTabellenZeile = actTabelleAufgaben.findZeile(actSelektierterRecord.actIDInstanz, "")
            If tabellenZeile IsNot Nothing Then tabellenZeile.focus("")

            actSelektierterRecord = Nothing

            enableMenü()
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub


    Private Sub actTabelleTermine_dataLoaded() Handles actTabelleTermine.dataLoaded
        Try
            ' In combined mode this list holds both kinds, so any remembered record is looked up.
            ' In separated mode only appointments are looked up here.
            If actSelektierterRecord Is Nothing OrElse (optionAufgabenTermineTrennen.IsChecked AndAlso actSelektierterRecord.actDefinition.actIDHauptGruppe <> ModulObjTypConst.IDObjektTermine) Then
                Exit Sub
            End If

            Dim tabellenZeile As ClassTabellenZeile = actTabelleTermine.findZeile(actSelektierterRecord.actIDInstanz, "")
            If tabellenZeile IsNot Nothing Then tabellenZeile.focus("")

            actSelektierterRecord = Nothing

            enableMenü()
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub
#End Region

#Region "Tabellen : "

    ''' <summary>
    ''' Clears the query's existing conditions before replacing its base selection, so the reload is
    ''' driven only by the newly computed reminder selection.
    ''' </summary>
    Private Sub abfrageAnpassen(abfrage As ClassAbfrage, sel As String)
        Try
            abfrage.actSelektion.actBedingungen.resetBedingungen()
            abfrage.actSelektion.actGrundSelektion = sel
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    Private Sub actTabellen_newSelectedRow() Handles actTabelleAufgaben.newSelectedRow, actTabelleTermine.newSelectedRow
        Try
            enableMenü()
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    ''' <summary>
    ''' The cast assumes rows from these lists are ClassTabellenZeileDb. Any other row type throws,
    ''' and the error is reported through showError.
    ''' </summary>
    Private Sub actTabellen_openZeile(tabellenZeile As ClassTabellenZeile) Handles actTabelleAufgaben.openTabellenZeile, actTabelleTermine.openTabellenZeile
        Try

            Dim actTZeile As ClassTabellenZeileDb = CType(tabellenZeile, ClassTabellenZeileDb)
            datensatzÖffnen(actTZeile.actZeile)

        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub
#End Region

#Region "Menü"
    ''' <summary>
    ''' Marks the record done for the current user, then refreshes. The refresh may close the window
    ''' if this was the last reminder.
    ''' </summary>
    Private Sub btnErledigt_Click() Handles btnErledigt.Click
        Try
            Dim zeile As ClassObjektRecord = getActRecord()
            If zeile Is Nothing Then Exit Sub

            aufgabeTerminErledigt(zeile, zeile.actApplikation.actIDBenutzer)
            updateErinnerungen()

        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub
    Private Sub btnÖffnen_Click() Handles btnÖffnen.Click
        Try
            Dim zeile As ClassObjektRecord = getActRecord()
            If zeile Is Nothing Then Exit Sub

            datensatzÖffnen(zeile)
        Catch ex As Exception
            showError(ex, 0, "")
        End Try

    End Sub

    Private Sub btnBezugAnzeigen_Click(sender As Object, e As RoutedEventArgs) Handles btnBezugAnzeigen.Click
        Try
            Dim record As ClassObjektRecord = getActRecord()
            If record Is Nothing Then Exit Sub

            ' hat die Bezugsaufgabe

            Dim info As ClassObjektRecord = getTerminBezugRecord(record)
            If info IsNot Nothing Then
                datensatzÖffnen(info)
            End If

        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    Private Sub btnErinnerungLöschen_Click() Handles btnErinnerungLöschen.Click
        Try
            erinnerungenLöschen(False)
        Catch ex As Exception
            showError(ex, 0, "")
        End Try

    End Sub

    ''' <summary>
    ''' Postpones the selected reminder by a count of minutes, hours or days, converted to minutes
    ''' by faktor.
    ''' </summary>
    Private Sub btnErinnernIn_Click() Handles btnErinnernIn.Click
        Try
            Dim faktor As Integer

            ' The selected item is compared by reference against the three named combo items;
            ' anything else asks the user to choose an interval.
            If comboboxIntervall.SelectedItem Is minuten Then
                faktor = 1
            ElseIf comboboxIntervall.SelectedItem Is stunden Then
                faktor = 60
            ElseIf comboboxIntervall.SelectedItem Is tage Then
                faktor = 1440
            Else
                aBMsgBox("Bitte wählen sie ein korrektes Intervall aus!", "", "", "", False, MessageBoxImage.None, False)
                Exit Sub
            End If

            Dim record As ClassObjektRecord = getActRecord()
            If record Is Nothing Then Exit Sub

            ' A count of zero leaves the record unchanged.
            Dim anzahl As Integer = nzInt(txtAnzahl.Text)
            If anzahl = 0 Then Exit Sub

            Dim now As Date = Date.Now()
            ' Rebuilding the value from its parts drops the fractional seconds. For example,
            ' 10:15:30.750 becomes 10:15:30, and with 2 hours (2 × 60 = 120 minutes) the result is
            ' 12:15:30.
            Dim dtNow As New Date(now.Year, now.Month, now.Day, now.Hour, now.Minute, now.Second)

            Dim datum As Date = dtNow.AddMinutes(anzahl * faktor)

            ' The day is stored separately in reminder_date, and the full date and time go into
            ' reminder_time.
            record.setValue("reminder_date", datum.Date, True)
            record.setValue("reminder_time", datum, True)

            ' The lists are refreshed only when the save reports success.
            If record.update("", True, False, False, False) Then
                updateErinnerungen()
            End If
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    Private Sub btnAlleErinnerungenLöschen_Click() Handles btnAlleErinnerungenLöschen.Click
        Try
            erinnerungenLöschen(True)
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    Private Sub btnHilfe_Click() Handles btnHilfe.Click
        Try
            dalteVio.ModulWindow.openHelp(Me.actErinnerungen.actApplikationUI.actApplikation.actApplHilfeDatei(), "reminder")
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

#End Region

#Region "Funktionen"
    ''' <summary>
    ''' Switches off either the selected reminder or, after confirmation, every reminder of the
    ''' visible list. It then refreshes, which can close the window.
    ''' </summary>
    Private Sub erinnerungenLöschen(alleLöschen As Boolean)
        Dim record As ClassObjektRecord
        Dim info As String = ""

        Try
            If alleLöschen Then

                ' The suffix fills the {Info1} placeholder of the question, so the user sees which
                ' tab will be cleared in separated mode.
                If optionAufgabenTermineTrennen.IsChecked Then
                    If actTabTermine.IsSelected Then
                        info = " für Termine"
                    Else
                        info = " für Aufgaben"
                    End If
                End If

                ' nur für erinnerungsdatum 

                If aBMsgBoxX("Sollen wirklich alle Erinnerungen{Info1} gelöscht werden?",
                              MessageBoxButton.YesNo,
                              MessageBoxResult.Yes,
                              "", info, "", "", False, MessageBoxImage.None, False) = MessageBoxResult.No Then Exit Sub

                ' Nothing means every record of the currently shown list.
                doErinnerungenLöschen(Nothing)

            Else

                record = getActRecord()
                If record Is Nothing Then Exit Sub

                doErinnerungenLöschen(record)

            End If

            updateErinnerungen()

        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    ''' <summary>
    ''' With a record, it clears reminder_activated and saves; the result of the save is not
    ''' checked. With Nothing, it chooses the visible list and calls itself once per record.
    ''' </summary>
    Private Sub doErinnerungenLöschen(record As ClassObjektRecord)
        Try
            If record IsNot Nothing Then
                ' Erinnerungszeit wieder ausschalten
                record.setValue("reminder_activated", False, True)
                record.update("", True, False, False, False)
                Exit Sub
            End If

            Dim tabelle As ClassTabelleDb

            ' With nothing passed in, the list to clear is the combined list, or in separated mode
            ' the list of the selected tab.
            If Not optionAufgabenTermineTrennen.IsChecked OrElse actTabTermine.IsSelected Then
                tabelle = actTabelleTermine
            Else
                tabelle = actTabelleAufgaben
            End If

            ' The loop below indexes the recordset from 1 to Count.
            Dim records As ClassObjektRecordset = tabelle.getObjektInstanz(-1, False)

            For index As Integer = 1 To records.Count
                ' Erinnerungszeit wieder ausschalten
                doErinnerungenLöschen(records.getRecord(index))
            Next
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    ''' <summary>
    ''' Appointments are opened in an editor owned by this window. Any other main group is handed to
    ''' the owner through the raiseDatensatzAnzeigen event of the reminders object.
    ''' </summary>
    Private Sub datensatzÖffnen(zeile As ClassObjektRecord)
        Try

            ' je nach Objekttyp einen eigenen Datensatz öffnen?

            If zeile.actDefinition.actIDHauptGruppe = ModulObjTypConst.IDObjektTermine Then
                openAufgabeTermin(actErinnerungen.actApplikationUI, Me, zeile)
            Else
                ' Anzeige öffnen
                actErinnerungen.raiseDatensatzAnzeigen(zeile)
            End If

        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    ''' <summary>
    ''' Handles both Checked and Unchecked. The IsLoaded guard skips the assignment made in the
    ''' constructor, before any list exists.
    ''' </summary>
    Private Sub optionAufgabenTermineTrennen_Checked(sender As Object, e As RoutedEventArgs) Handles optionAufgabenTermineTrennen.Checked, optionAufgabenTermineTrennen.Unchecked
        Try
            If Not IsLoaded Then Exit Sub

            setVisibility()
            enableMenü()
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    ''' <summary>
    ''' Both lists are always freed and detached from their hosts, because the actTabelleTermine
    ''' field means a different list in each mode and must be rebuilt by updateErinnerungen with the
    ''' matching definition.
    ''' </summary>
    Private Sub setVisibility()
        Try

            If actTabelleAufgaben IsNot Nothing Then
                actTabelleAufgaben.free()
                actTabelleAufgaben = Nothing
                actTabAufgaben.Content = Nothing
            End If

            If actTabelleTermine IsNot Nothing Then
                actTabelleTermine.free()
                actTabelleTermine = Nothing
                actTabTermine.Content = Nothing
                actBorderDaten.Child = Nothing
            End If

            If optionAufgabenTermineTrennen.IsChecked Then

                actBorderDaten.Visibility = Visibility.Hidden
                actTabDaten.Visibility = Visibility.Visible

            Else

                actBorderDaten.Visibility = Visibility.Visible
                actTabDaten.Visibility = Visibility.Hidden

            End If

            ' Before loading, rebuilding is left to the first updateErinnerungen call.
            If IsLoaded Then updateErinnerungen()

        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    ''' <summary>
    ''' Syncs the action area with the current row. The group header shows the record's Kurzinfo or
    ''' a no-selection message, and the related-record button is enabled only when
    ''' getTerminBezugRecord finds a record.
    ''' </summary>
    Private Sub enableMenü()
        Dim termin As ClassObjektRecord
        Dim zeile As ClassObjektRecord = Nothing

        Try
            termin = getActRecord()

            Dim meldung As String
            Dim enable As Boolean

            If termin Is Nothing Then

                meldung = "kein Datensatz ausgewählt"
                enable = False

            Else

                zeile = getTerminBezugRecord(termin)

                meldung = nzStr(termin.getValue("Kurzinfo"))
                enable = True

            End If

            btnBezugAnzeigen.IsEnabled = zeile IsNot Nothing

            groupErinnerung.IsEnabled = enable
            groupErinnerung.Header = meldung

            ' The caption of the clear-all button names the category that erinnerungenLöschen will
            ' clear, so the two stay consistent.
            If optionAufgabenTermineTrennen.IsChecked Then
                If actTabTermine.IsSelected Then
                    btnAlleErinnerungenLöschen.text = "Alle Erinnerungen für Termine löschen"
                Else
                    btnAlleErinnerungenLöschen.text = "Alle Erinnerungen für Aufgaben löschen"
                End If
            Else
                btnAlleErinnerungenLöschen.text = "Alle Erinnerungen löschen"
            End If

        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub
#End Region

#Region "Access"

    ''' <summary>
    ''' Clears the selection in the hidden tab's list and bolds the selected tab's header, then
    ''' updates the menu for the visible list.
    ''' </summary>
    Private Sub actTabDaten_SelectionChanged(sender As Object, e As Controls.SelectionChangedEventArgs) Handles actTabDaten.SelectionChanged
        Dim fweight As FontWeight

        Try
            If Not IsLoaded Then Exit Sub

            If actTabTermine.IsSelected Then
                actTabelleAufgaben.doSelectZeile(Nothing)
            Else
                actTabelleTermine.doSelectZeile(Nothing)
            End If

            For Each tabItem As Controls.TabItem In actTabDaten.Items
                If tabItem.IsSelected Then
                    fweight = FontWeights.Bold
                Else
                    fweight = FontWeights.Normal
                End If
                tabItem.FontWeight = fweight
            Next

            enableMenü()
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub


#End Region

#Region "Rückgabe"
    ''' <summary>
    ''' Returns the current row of the visible list: the combined list, or in separated mode the
    ''' list on the selected tab. It returns Nothing if that list has not been created yet or an
    ''' error occurs.
    ''' </summary>
    Public Function getActRecord() As ClassObjektRecord
        Dim actTabelle As ClassTabelleDb

        Dim record As ClassObjektRecord = Nothing

        Try

            If optionAufgabenTermineTrennen.IsChecked Then

                If actTabTermine.IsSelected Then
                    actTabelle = actTabelleTermine
                Else
                    actTabelle = actTabelleAufgaben
                End If

            Else
                actTabelle = actTabelleTermine
            End If

            If actTabelle IsNot Nothing Then record = actTabelle.getActZeile

        Catch ex As Exception
            showError(ex, 0, "")
        End Try

        Return record
    End Function

#End Region

End Class
