Option Compare Text

''' <summary>
''' Start des Clients aBMainFX.exe: Anmeldung über initModul (Datenordner aus der Kommandozeile oder der Liste), Hauptfenster
''' mit Ribbon und der Abfrage-Liste der Adressen, Weitergabe der Ribbon-Befehle und der Ereignisse an die Aufgaben.
''' </summary>
Public Module ModulMain
    ''' <summary>
    ''' State shared by Main and every ribbon handler. The lambdas read these fields when they run,
    ''' not when they are created, so replacing actApplikation later also changes what the Closed
    ''' handler passes to endModul.
    ''' </summary>
    Private actApplikation As ClassApplikation
    Private actApplikationUI As ClassApplikationUI
    Private actFenster As Window
    Private actFormularListe As ClassFormularListe
    Private actErinnerungen As ClassErinnerungen

    ''' <summary>
    ''' WPF windows need a single-threaded apartment on the thread that runs Main.
    ''' </summary>
    <STAThread>
    Sub Main()
        Try
            'Anmeldefenster vor dem Hauptfenster: erst das Hauptfenster beendet die Anwendung
            Dim app As New System.Windows.Application With {.ShutdownMode = ShutdownMode.OnExplicitShutdown}

            ' Nothing means the login did not succeed, and Main returns before any window is
            ' built.
            actApplikation = initModul(0, True)
            If actApplikation Is Nothing Then Exit Sub

            actFenster = New Window With {.Title = actApplikation.actApplBezeichnung & " - " & actApplikation.actDatenordnerPfad.getInfo}
            actApplikationUI = New ClassApplikationUI(actApplikation, actFenster)
            ' Both flags are set before the handlers below are attached, so the UI raises
            ' datensatzAnzeigen and aufgabeTerminAnlegen to this module.
            actApplikationUI.actSupportDatensatzAnzeigen = True
            actApplikationUI.actSupportAufgabeTerminAnlegen = True
            ' The label argument is ignored, and the row opens in its own window.
            AddHandler actApplikationUI.datensatzAnzeigen, Sub(bezeichnung, zeile) datensatzÖffnen(zeile)
            AddHandler actApplikationUI.aufgabeTerminAnlegen, AddressOf aufgabeTerminAnlegen
            ' Every recordReload, whatever record it names, reloads the whole list and keeps its
            ' current filter state.
            AddHandler actApplikationUI.recordReload, Sub(record, inklRelationen) actFormularListe.actListe.updateListe(Nothing, actFormularListe.actListe.actFilterAktiviert, False)

            'Inhalt: Abfrage-Liste der Adressen
            Dim def = actApplikation.getObjektDefinition(ModulObjTypConst.IDObjektStandardAdressen, True)
            ' The address object definition feeds a selection query used only as a list, and that
            ' list is the single tab of the main window.
            Dim abfrage = actApplikation.newAbfrage(def, ClassAbfrage.abfrageTyp.Selektion, ClassAbfrage.abfrageAuswahl.NurListe)
            actFormularListe = New ClassFormularListe(actApplikationUI, Nothing, abfrage)
            Dim register As New ClassTabControl()
            register.Items.Add(New ClassTabItem(actApplikationUI.actStyleset, abfrage.getInfo(), def.actBildIndex, actFormularListe))

            ' The ribbon is docked at the top, and the tab control, added last, fills the
            ' remaining space.
            Dim panel As New DockPanel()
            Dim ribbon = createRibbon()
            DockPanel.SetDock(ribbon, Dock.Top)
            panel.Children.Add(ribbon)
            panel.Children.Add(register)
            actFenster.Content = panel

            actErinnerungen = New ClassErinnerungen(actApplikationUI)
            AddHandler actErinnerungen.datensatzAnzeigen, AddressOf datensatzÖffnen
            ' Reminders are computed at start only when the user's yes/no option
            ' Scheduler/ShowOnProgramStart is true.
            If CBool(actApplikation.getGlobalUserOption("Scheduler", "ShowOnProgramStart", dbFeldTyp.typJaNein, True)) Then actErinnerungen.erinnerungenBestimmen()
            ' The telephony event may arrive on another thread, so BeginInvoke moves the lookup
            ' onto the window's dispatcher.
            If actGlobalTapi IsNot Nothing Then AddHandler actGlobalTapi.nummerAnzeigen, Sub(telNummer) actFenster.Dispatcher.BeginInvoke(New Action(Sub() anrufAnzeigen(telNummer)))

            ' Closing is cancelled if checkClose returns False or checkActiveModul returns True.
            AddHandler actFenster.Closing, Sub(s, e) e.Cancel = Not actApplikationUI.checkClose() OrElse checkActiveModul(actApplikation)
            ' The UI is closed before endModul receives the application.
            AddHandler actFenster.Closed, Sub(s, e)
                                              actApplikationUI.close()
                                              endModul(actApplikation)
                                          End Sub
            ' The mode is switched only now, so from here on closing the main window ends the
            ' application.
            app.ShutdownMode = ShutdownMode.OnMainWindowClose
            app.Run(actFenster)
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    ''' <summary>Ribbon: je Zeile Registerkarte, Gruppe, Beschriftung, Symbol und Aufgabe.</summary>
    Private Function createRibbon() As ClassRibbon
        Dim rib As New ClassRibbon("", "D")
        ' This item closes the window, so the Closing checks still apply.
        AddHandler New ClassRibbonApplicationMenuItem(rib, "Beenden", "abbrechen.ico", "", True).ClickX, Sub() actFenster.Close()

        Dim start As New ClassRibbonTab(rib, "Start", "S")
        Dim gStart As New ClassRibbonGroup(start, "Datensätze")
        knopf(gStart, "Neu", "data_add.ico", AddressOf datensatzNeu)
        knopf(gStart, "Löschen", "data_delete.ico", AddressOf datensatzLöschen)
        knopf(gStart, "Favoriten", "user1_preferences.ico", AddressOf favoritenÖffnen)
        knopf(gStart, "Kategorien", "funnel_preferences.ico", Sub() openForm(New FormularKategorien(actApplikationUI), actFenster, True))
        knopf(gStart, "Statistik", "table_add.ico", AddressOf statistikAnzeigen)
        knopf(gStart, "Statistik exportieren", "export1.ico", AddressOf statistikExportieren)
        knopf(gStart, "Einstellungen", "gear_delete.ico", Sub() openForm(New FormularEinstellungen(actApplikationUI), actFenster, True))

        Dim dokumente As New ClassRibbonTab(rib, "Dokumente", "D")
        Dim gDoku As New ClassRibbonGroup(dokumente, "Dokumente")
        knopf(gDoku, "Brief aus Vorlage", "document.ico", AddressOf briefAusVorlage)
        ' actFormularListe is read at click time, so the template always belongs to the list's
        ' current definition.
        knopf(gDoku, "Vorlage bearbeiten", "document_gear.ico", Sub() Call New ClassVorlageBearbeiten(actApplikationUI, actFormularListe.actListe.actDef).vorlageBearbeiten(actFenster))
        knopf(gDoku, "Serienbrief", "Word_2007.ico", Sub() openForm(New FormularSerienbriefErstellung(actApplikationUI, actFormularListe.actListe.actAbfrage), actFenster, True))
        knopf(gDoku, "PDF erstellen", "acrobatX.ico", AddressOf pdfErstellen)
        knopf(gDoku, "Scannen", "photo_portrait.ico", AddressOf scannen)

        Dim extras As New ClassRibbonTab(rib, "Extras", "X")
        Dim gImport As New ClassRibbonGroup(extras, "Import")
        knopf(gImport, "Neues Import-Schema", "table_add.ico", Sub() importSchema(True))
        knopf(gImport, "Import-Schema laden", "folder.ico", Sub() importSchema(False))
        knopf(gImport, "Abgleich", "data_add.ico", AddressOf abgleichen)
        knopf(gImport, "Übernahme", "document_down.ico", AddressOf datenÜbernahme)
        Dim gExtras As New ClassRibbonGroup(extras, "Extras")
        knopf(gExtras, "Outlook-Ordner", "Outlook_2007.ico", AddressOf outlookOrdner)
        knopf(gExtras, "FTP-Upload", "document_up.ico", Sub() openForm(New FormularFtpUpload(getLizenzKundennummer(actApplikation), actApplikation.actApplHilfeDatei), actFenster, True))
        knopf(gExtras, "Touch", "cpu_run.ico", Sub() touchAufrufen(actApplikation))
        ' The dropdown is rebuilt every time it opens: it is cleared, then filled from
        ' additional_modules with non-hidden rows matching the licence filter, ordered by name.
        Dim zusatzmodule As New ClassRibbonDropDownButton(gExtras, "Zusatzmodule", "cpu_run.ico")
        AddHandler zusatzmodule.SubmenuOpenedX, Sub()
                                              zusatzmodule.clear()
                                              Dim filter = appendBedingung("NOT hide", getModulZusatzFilter(actApplikation.actLizenzKundennummer, actApplikation.actApplListe, True), "AND")
                                              For Each rec As ClassDbRecord In actProgrammDatenbank.actPrgDbInterface.loadRecords("additional_modules", filter, "ID, name", "name")
                                                  ' IDModul is declared inside the loop, so each
                                                  ' item's lambda captures its own module ID rather
                                                  ' than the last one.
                                                  Dim IDModul As Integer = CInt(rec.getValue("ID", True))
                                                  AddHandler New ClassRibbonDropDownButtonItem(zusatzmodule, nzStr(rec.getValue("name", True)), "").ClickX, Sub() modulStarten(IDModul)
                                              Next
                                          End Sub
        Return rib
    End Function

    ''' <summary>
    ''' Wraps an Action in a ribbon button so that each command above takes one line.
    ''' </summary>
    Private Sub knopf(gruppe As ClassRibbonGroup, text As String, bildIndex As String, aktion As Action)
        AddHandler New ClassRibbonButton(gruppe, text, bildIndex).ClickX, Sub() aktion()
    End Sub

    ''' <summary>
    ''' Returns the row selected in the address list; callers handle Nothing themselves.
    ''' </summary>
    Private Function aktZeile() As ClassObjektRecord
        Return actFormularListe.actListe.getActZeile()
    End Function

    ''' <summary>
    ''' A Nothing row is ignored, so callers can pass lookup or dialog results straight through.
    ''' </summary>
    Private Sub datensatzÖffnen(zeile As ClassObjektRecord)
        If zeile IsNot Nothing Then Call New ClassFormularListeFenster(actFenster, actApplikationUI, zeile, Nothing).show(False)
    End Sub

    Private Sub datensatzNeu()
        datensatzÖffnen(actApplikationUI.getNewZeile(actFenster, actFormularListe.actListe.actDef, actFormularListe.actListe.actAbfrage))
    End Sub

    Private Sub datensatzLöschen()
        Dim zeile = aktZeile()
        ' The row's current deleted state is passed on. On success, raiseRecordReload triggers the
        ' recordReload handler in Main, which reloads the list.
        If zeile IsNot Nothing AndAlso zeile.deleteRestoreDatensatz(zeile.getDeleted(), True, "", Nothing) Then actApplikationUI.raiseRecordReload(zeile, False)
    End Sub

    ''' <summary>Eingehender Anruf: die Adresse zur übertragenen Nummer im Datensatz-Fenster öffnen.</summary>
    Private Sub anrufAnzeigen(telNummer As String)
        Dim IDAdresse = findTelNummer(actApplikation, telNummer)
        ' An empty ID means the number matched no address, and nothing opens.
        If IDAdresse <> "" Then datensatzÖffnen(newObjektRecord(actApplikation, actApplikation.getObjektDefinition("523458883", True), IDAdresse))
    End Sub

    Private Sub aufgabeTerminAnlegen(aktion As velreLio.ModulArchiv.typAktion, dokuZeile As ClassObjektRecord)
        Dim record = terminAufgabeZuDokumentEinfügen(actApplikation, aktion, dokuZeile)
        If record IsNot Nothing Then openAufgabeTermin(actApplikationUI, actFenster, record)
    End Sub

    Private Sub favoritenÖffnen()
        Dim formular As New FormularFavoriten(actApplikationUI, aktZeile())
        openForm(formular, actFenster, True)
        ' actErgZeile is read after openForm returns; if it is Nothing, datensatzÖffnen does
        ' nothing.
        datensatzÖffnen(formular.actErgZeile)
    End Sub

    Private Sub statistikAnzeigen()
        Dim statistik = createStatistik(actFenster, actApplikationUI, actFormularListe.actListe.actAbfrage)
        If statistik Is Nothing Then Exit Sub
        ' Each statistics entry opens a new list window for that entry's query.
        AddHandler statistik.openEintrag, Sub(abfrage) Call New ClassFormularListeFenster(actFenster, actApplikationUI, Nothing, abfrage).show(False)
        showBaum(actFenster, statistik, "Statistik", "", actApplikationUI, "", True)
    End Sub

    Private Sub statistikExportieren()
        Dim statistik = createStatistik(actFenster, actApplikationUI, actFormularListe.actListe.actAbfrage)
        If statistik Is Nothing Then Exit Sub
        Dim datei As String = "", flagÜberschriften, flagKeineDatensatzAuswahl As Boolean
        ' dialogExport fills the file name and flags ByRef; exportTyp.kein means nothing is
        ' exported.
        Dim typ = dialogExport(actFenster, actApplikation, datei, flagÜberschriften, flagKeineDatensatzAuswahl)
        If typ <> ModulExport.exportTyp.kein Then statistik.exportStatistik(typ, datei, flagÜberschriften, False, True)
    End Sub

    Private Sub briefAusVorlage()
        Dim zeile = aktZeile()
        Dim datei = getVorlageLokal(actFenster, actApplikationUI, "", velreLio.ModulArchiv.dokumentTyp.dokumentMitPlatzhalter)
        ' An empty path means no template was chosen.
        If datei = "" Then Exit Sub
        Dim dokuArbeit As ClassDokumentInArbeit = Nothing
        If actApplikationUI.actDokumentenBearbeitung.insertDokument(datei, zeile, getVorlagenTyp(datei), dokuArbeit:=dokuArbeit) AndAlso dokuArbeit IsNot Nothing Then
            ' The row is reloaded once the document has been filed, not when it is inserted.
            AddHandler dokuArbeit.dokumentAbgelegt, Sub() actApplikationUI.raiseRecordReload(zeile, True)
        End If
    End Sub

    Private Sub pdfErstellen()
        Dim pdf As New ClassPDFErstellung
        Dim dokumente = pdf.dokumenteAuswählen(actApplikationUI, aktZeile())
        If dokumente IsNot Nothing Then dokumente = pdf.dokumenteSortieren(dokumente)
        ' This one check covers both a cancelled selection and a sort that returns Nothing.
        If dokumente Is Nothing Then Exit Sub
        Dim kennwort = getPDFKennwort(actApplikation)
        ' "-1" yields a PDF without a password; any other value goes through konvertString first.
        If kennwort = "-1" Then kennwort = "" Else kennwort = konvertString(kennwort)
        pdf.pdfErstellen(dokumente, kennwort)
    End Sub

    Private Sub scannen()
        Dim zeile = aktZeile()
        Dim scanning As New ClassScanning(actApplikationUI, zeile)
        ' The handler is attached before start so a successful insert reloads the row; start runs
        ' only if init succeeds.
        AddHandler scanning.erfolgreichEingefügt, Sub() actApplikationUI.raiseRecordReload(zeile, True)
        If scanning.init() Then scanning.start()
    End Sub

    Private Sub outlookOrdner()
        Dim outlook As New ClassOutlook
        If Not outlook.init() Then Exit Sub
        Dim ordner = outlook.pickFolder(actFenster)
        If ordner Is Nothing Then Exit Sub
        Dim tabelle As New ClassTabelleOutlook(actApplikationUI, ordner.Name, outlook, ordner)
        Dim betreff As New ClassTextelementFormatierung(actApplikationUI, actApplikationUI.actStyleset.getTextStylex(ClassStyleSet.typTextStyles.styleDatenfeld), dbFeldTyp.typText) With {.actGebundenAn = "Subject", .actBezeichnung = "Betreff"}
        Dim frm = openWait(actFenster, "Outlook-Ordner einlesen", 0)
        ' The folder is read with a single Betreff column bound to Subject, while a wait window
        ' shows progress; the wait window is closed before the tree is shown.
        tabelle.update("", "", False, True, New Collection From {betreff}, Nothing, frm.actFortschritt)
        frm.closeWait()
        showBaum(actFenster, tabelle, ordner.Name, "", actApplikationUI, "Outlook_2007.ico", False)
    End Sub

    Private Sub importSchema(neu As Boolean)
        ' Without the import-schema module, schemas are limited to address data.
        Dim nurAdressdaten = Not actApplikation.existiertModul(ModulImportSchema.actLizenzfeld)
        Dim schema = If(neu, neuesImportSchemaAnlegen(actFenster, actApplikation, nurAdressdaten, False), importSchemaLaden(actFenster, actApplikationUI))
        If schema IsNot Nothing Then showZuordnung(actFenster, actApplikationUI, schema, nurAdressdaten, "Import")
    End Sub

    ''' <summary>Automatischer und manueller Abgleich der temporären Übernahme-Datenbank mit dem Datenordner.</summary>
    Private Sub abgleichen()
        Dim tempApplikation As ClassApplikation = Nothing
        Dim frm = openWait(actFenster, actÜbernahmeProtokollInfo, 0)
        Dim import As ClassImport = Nothing
        If loadTempApplikation(tempApplikation, actFenster, actApplikation, actÜbernahmeUnterordner, frm.actFortschritt) Then
            import = New ClassImport(tempApplikation, actApplikation)
            ' If the automatic comparison fails, import becomes Nothing and the manual form is
            ' skipped.
            If Not automatischAbgleichen(import, False, False, frm.actFortschritt) Then import = Nothing
        End If
        frm.closeWait()
        If import IsNot Nothing Then showAbgleichFormular(actFenster, import, actÜbernahmeProtokollInfo, "", "", "", New Collection)
        ' The temporary database is closed on every path, including a failed load.
        closeTempApplikation(tempApplikation)
    End Sub

    ''' <summary>Übernahme der temporären Datenbank samt Dokumenten in den Datenordner.</summary>
    Private Sub datenÜbernahme()
        Dim tempApplikation As ClassApplikation = Nothing
        Dim getauscht As Boolean
        Dim import As ClassImport = Nothing
        Dim frm = openWait(actFenster, actÜbernahmeProtokollInfo, 0)
        If loadTempApplikation(tempApplikation, actFenster, actApplikation, actÜbernahmeUnterordner, frm.actFortschritt) Then
            import = getClassImport(actFenster, actApplikation, tempApplikation, actÜbernahmeUnterordner, "", frm.actFortschritt, getauscht)
            If import IsNot Nothing AndAlso import.importDatenordner(frm.actFortschritt, False, actÜbernahmeProtokollInfo) Then import.importDokumente(frm.actFortschritt, actÜbernahmeProtokollInfo)
        End If
        frm.closeWait()
        If getauscht Then
            'Der Tausch hat beide Anwendungen geschlossen und neu geöffnet: die neuen je einmal schließen, dann Programm beenden
            closeTempApplikation(import.actQuellApplikation)
            ' The Closed handler reads this field, so endModul runs on the reopened target
            ' application.
            actApplikation = import.actZielApplikation
            aBMsgBox("Die Datenbank wurde ersetzt. Bitte starten Sie das Programm neu!")
            actFenster.Close()
            Exit Sub
        End If
        closeTempApplikation(tempApplikation)
        ' Reloads the whole list after the transfer.
        actApplikationUI.raiseRecordReload(Nothing, False)
    End Sub

    ''' <summary>Startet ein Zusatzmodul: Schnittstellen-Module über das Aufruf-Fenster und openSchnittstelle, andere als Programm.</summary>
    Private Sub modulStarten(IDModul As Integer)
        Dim info As String = "", datei As String = "", para As String = ""
        Dim exclusiv, nurAdmin, flagInterface, flagNotRemote, automatischSchließen, eventApplikationBenötigt As Boolean
        Dim zeile = aktZeile()
        Dim abfrage = actFormularListe.actListe.actAbfrage
        ' getModulBefehl fills every ByRef output; False aborts the start.
        If Not getModulBefehl(InstallPfad(False), IDModul, actApplikationUI, zeile, False, info, exclusiv, datei, para, nurAdmin, flagInterface, flagNotRemote, automatischSchließen, eventApplikationBenötigt) Then Exit Sub
        If nurAdmin AndAlso Not checkAdmin(actApplikation) Then Exit Sub
        If flagNotRemote AndAlso actApplikation.actDatenordnerPfad.isRemote Then
            aBMsgBox("Dieses Modul darf nicht bei Remote-Zugriff geöffnet werden!",,,, False)
            Exit Sub
        End If
        ' A non-interface module runs as a separate process. An interface module opens directly
        ' when no row is selected; otherwise it opens from the call form's export button, with the
        ' row and query captured when the form opens.
        If Not flagInterface Then
            Process.Start(datei, para)
        ElseIf zeile Is Nothing Then
            openSchnittstelle(datei, actApplikationUI, Nothing, abfrage, IDModul, para, info, automatischSchließen, eventApplikationBenötigt)
        Else
            Dim formular As New FormularSchnittstellenAufruf(zeile, "Modul" & IDModul, info, "")
            AddHandler formular.exportClicked, Sub() openSchnittstelle(datei, actApplikationUI, zeile, abfrage, IDModul, para, info, automatischSchließen, eventApplikationBenötigt)
            openForm(formular, actFenster, False)
        End If
    End Sub
End Module
