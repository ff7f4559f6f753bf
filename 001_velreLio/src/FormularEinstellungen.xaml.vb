' Builds a settings window at runtime and writes changed values back to where they came from. When
' the content is first rendered, createEinstellungsMenue fills tabs with expander sections, and
' each option field comes from newRegisterDatenfeld. That method reads the current value from one
' of four stores chosen by optionTyp and records a ClassRegisterEintrag in actDatenfelder. On OK,
' saveRegister walks that collection and writes back only editable fields whose string form
' changed, each to the store it was read from, then saves the ticked holiday and vacation
' calendars as one comma-separated ID list. Without an application object, only the general tab is
' built and store types that need the application are skipped. Handlers on the WithEvents text
' elements check folder inputs and rebuild dependent fields such as TAPI addresses and scanner
' controls.
Option Compare Text

Imports System.Windows
Imports dalteVio
Imports elteTra

''' <summary>
''' Settings dialog; the caller checks actErg after the window closes to learn whether OK completed
''' a save.
''' </summary>
Public Class FormularEinstellungen

    ''' <summary>
    ''' The numeric values are also used as IDSpeicherort in the Application_Preferences filter in
    ''' applOptionenEinfügen, so they must match the stored rows; each value also picks the get/set
    ''' method pair used in newRegisterDatenfeld and saveRegister.
    ''' </summary>
    Enum optionTyp
        allgemein = 1
        datenbankLokal = 2
        datenbankGlobal = 3
        benutzer = 4
    End Enum

    ''' <summary>
    ''' Set in the constructor and replaced by a fresh ClassApplikationUI when none is passed; the
    ''' actApplikation inside it may still be Nothing, and many branches test for that.
    ''' </summary>
    Private actApplikationUI As ClassApplikationUI
    ''' <summary>
    ''' Becomes True only at the end of a save that reached its last step; cancel or closing the
    ''' window leaves it False.
    ''' </summary>
    Public actErg As Boolean = False
    ''' <summary>
    ''' Holds one ClassRegisterEintrag per created field, in creation order; saveRegister and
    ''' updateBreiteBezeichnung iterate it, so a field missing from here is neither saved nor
    ''' resized.
    ''' </summary>
    Private actDatenfelder As New Collection
    ''' <summary>
    ''' Taken from the constructor and read once in ContentRendered to choose the start tab.
    ''' </summary>
    Private actAktiviereKalenderTab As Boolean
    ''' <summary>
    ''' The WithEvents elements below have checkWert or changedx handlers at the end of the class;
    ''' actScanOrdner stays Nothing when no application exists, because its field is only created
    ''' then.
    ''' </summary>
    Private WithEvents actArchivPfad As ClassTextelement
    Private WithEvents actBriefvorlagenPfad As ClassTextelement
    Private WithEvents actSerienbriefePfad As ClassTextelement
    Private WithEvents actAbfragenPfad As ClassTextelement
    Private WithEvents actScanOrdner As ClassTextelement
    Private WithEvents actTapiTreiber As ClassTextelement
    ''' <summary>
    ''' Declared without events; its choice list is rebuilt by setTapiAdressen whenever the driver
    ''' changes.
    ''' </summary>
    Private actTapiAdresse As ClassTextelement
    Private WithEvents actTapiSonderzeichenLöschen As ClassTextelement
    Private actTapiLandesVorwahlAbschneiden As ClassTextelement
    ''' <summary>
    ''' Decides whether TAPI drivers are identified by line name or by permanent ID, which changes
    ''' both the option key ("Device" or "DeviceID") and the keys of the driver list.
    ''' </summary>
    Private actTapiUseDeviceName As Boolean
    ''' <summary>
    ''' Backing lists for the two calendar list boxes; their isChecked flags are edited through
    ''' two-way bindings and read back in saveRegister.
    ''' </summary>
    Private actListeFerienKalender As List(Of ClassCheckedListItem)
    Private actListeFeiertagsKalender As List(Of ClassCheckedListItem)
    ''' <summary>
    ''' The scanner-type field and the three fields whose state actScannerTyp_changedx adjusts
    ''' whenever the type changes.
    ''' </summary>
    Private WithEvents actScannerTyp As ClassTextelement
    Private actKomrimierungsrate As ClassTextelement
    Private actScanner As ClassTextelement
    Private actScanProgramm As ClassTextelement


    ''' <summary>
    ''' kalenderTabAktivieren only has an effect when an application object exists, because only
    ''' then is the calendar tab created.
    ''' </summary>
    Sub New(applikationUI As ClassApplikationUI, Optional kalenderTabAktivieren As Boolean = False)

        ' Any failure here is reported through showError, and the window is still constructed.
        Try
            ' Dieser Aufruf ist für das Windows Form-Design erforderlich.
            InitializeComponent()

            ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
            checkWindowSize(Me, "LocalOptions", True)


            ' The fallback UI object is built with this window as its second argument, so later
            ' code can use actApplikationUI without a null check.
            actApplikationUI = applikationUI
            If actApplikationUI Is Nothing Then actApplikationUI = New ClassApplikationUI(Nothing, Me)

            actAktiviereKalenderTab = kalenderTabAktivieren
            ' Tested on the parameter, not the field, so help stays disabled when the fallback UI
            ' object was created.
            btnHilfe.IsEnabled = (applikationUI IsNot Nothing)

        Catch ex As Exception
            showError(ex, 0)
        End Try

    End Sub

    ''' <summary>
    ''' The menu is built after the first render rather than in the constructor, so
    ''' actContentGrid.ActualWidth already has a real value when updateBreiteBezeichnung sizes the
    ''' labels.
    ''' </summary>
    Private Sub FormularEinstellungen_ContentRendered(sender As Object, e As EventArgs) Handles Me.ContentRendered

        Try

            createEinstellungsMenue()



            updateBreiteBezeichnung()

            ' Tab order is general (0), data folder (1), calendars (2), and the last two exist
            ' only with an application. Index 2 is therefore chosen only when an application
            ' exists and the caller asked for the calendar tab.
            If actApplikationUI.actApplikation Is Nothing Then
                actTabControl.SelectedIndex = 0
            ElseIf actAktiviereKalenderTab Then
                actTabControl.SelectedIndex = 2
            Else
                actTabControl.SelectedIndex = 0
            End If
        Catch ex As Exception
            showError(ex, 0)
        End Try

    End Sub

    ''' <summary>
    ''' Moves keyboard focus to the cancel button while the window closes, so any focus-loss
    ''' handling of the field being edited runs at that point.
    ''' </summary>
    Private Sub FormularEinstellungen_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        Try
            btnAbbruch.Focus()
        Catch ex As Exception
            showError(ex, 0)
        End Try

    End Sub

    ''' <summary>
    ''' The same "LocalOptions" key as in the constructor, this time passed False.
    ''' </summary>
    Private Sub FormularEinstellungen_Closed(sender As Object, e As EventArgs) Handles Me.Closed
        Try
            checkWindowSize(Me, "LocalOptions", False)
        Catch ex As Exception
            showError(ex, 0)
        End Try

    End Sub

    ''' <summary>
    ''' Builds every tab. The general tab holds scanning, telephone, print, misc and the database
    ''' timeout, plus the database-defined general and machine options. With an application it adds
    ''' the data-folder tab with backup, scheduler, documents, misc and folders, plus the global and
    ''' user options, and then the calendar tab. Each getAbschnittExpander call replaces panel, so
    ''' the newRegisterDatenfeld calls that follow land in that section. The order matters where a
    ''' field reads another one, such as TAPI address after driver and the area-code field after the
    ''' special-character field.
    ''' </summary>
    Sub createEinstellungsMenue()

        Dim cAbschnitt As String
        Dim backupPfad As String
        ' Starts as Nothing and is replaced by getAbschnittExpander, which passes back the
        ' section's new content panel by reference.
        Dim panel As Controls.StackPanel = Nothing
        Dim b As ClassExpander
        Dim sp As Controls.StackPanel = New Controls.StackPanel
        Dim scroll As New ClassScrollViewer
        Dim styleset As ClassStyleSet

        Dim tabItem As Controls.TabItem
        Dim spApp As Controls.StackPanel = New Controls.StackPanel
        Dim scrollApp As New ClassScrollViewer
        Dim tabItemApp As Controls.TabItem
        Dim appAbschnitt As String
        Dim flagAdmin As Boolean
        Dim l As dalteVio.ClassListeSource


        Try
            styleset = actApplikationUI.actStyleset

            scroll.Content = sp

            ' The general tab is always created and selected first; ContentRendered may move the
            ' selection afterwards.
            tabItem = New ClassTabItem(styleset, "Allgemein", "55", scroll)
            actTabControl.Items.Add(tabItem)
            actTabControl.SelectedItem = tabItem

            'Scannen
            '*******
            b = getAbschnittExpander(styleset, "Scannen", "85", panel)
            sp.Children.Add(b)

            ' Keys 0 to 3 are the stored "Typ" values and are compared against
            ' scannerEinstellungen members below; key 0 with an empty label stands for no
            ' interface chosen.
            Dim scanSchnittstelle As New dalteVio.ClassListeSource(True)
            scanSchnittstelle.addEintrag(0, "")
            scanSchnittstelle.addEintrag(1, "Externes Programm")
            scanSchnittstelle.addEintrag(2, "WIA")
            scanSchnittstelle.addEintrag(3, "TWAIN")

            cAbschnitt = "Scanning"

            scannerParameterAnpassen()

            actScannerTyp = newRegisterDatenfeld(optionTyp.allgemein, panel, "Scan-Schnittstelle", cAbschnitt, "Typ", dbFeldTyp.typGanzeZahl, False, Nothing, False, False, "", Nothing, Nothing, scanSchnittstelle).actFormularfeld.actTextelement

            ' The scanner field's form depends on the stored type. WIA gets a device-selection
            ' command, TWAIN gets a dropdown of installed TWAIN sources, and any other type gets a
            ' read-only plain text field (last argument True). actScannerTyp_changedx rebuilds the
            ' same three forms when the type is changed later.
            Select Case CType(actScannerTyp.actDatenUser, scannerEinstellungen)
                Case scannerEinstellungen.WIA
                    actScanner = newRegisterDatenfeld(optionTyp.allgemein, panel, "Scanner", cAbschnitt, "Scanner", dbFeldTyp.typText, "", ModulObjTypConst.typBefehl.befehlTWAINDeviceWählen, False, False, "").actFormularfeld.actTextelement
                Case scannerEinstellungen.TWAIN
                    actScanner = newRegisterDatenfeld(optionTyp.allgemein, panel, "Scanner", cAbschnitt, "Scanner", dbFeldTyp.typText, "", Nothing, False, False, "", , , getTwainTreiberListe()).actFormularfeld.actTextelement
                Case Else
                    actScanner = newRegisterDatenfeld(optionTyp.allgemein, panel, "Scanner", cAbschnitt, "Scanner", dbFeldTyp.typText, "", Nothing, False, False, "", , , Nothing, True).actFormularfeld.actTextelement
            End Select

            ' Stored as a currency-typed value with default 70; minWert is Nothing and maxWert is
            ' 99.
            actKomrimierungsrate = newRegisterDatenfeld(optionTyp.allgemein, panel, "Komprimierungs-Rate", cAbschnitt, "Komprimierungsrate", dbFeldTyp.typWährung, 70, Nothing, False, False, "", Nothing, 99).actFormularfeld.actTextelement
            actScanProgramm = newRegisterDatenfeld(optionTyp.allgemein, panel, "Scan-Programm", cAbschnitt, "Program", dbFeldTyp.typText, getDefaultScanProgramm, ModulObjTypConst.typBefehl.befehlDateiAuswahl, False, False, "", , , , False).actFormularfeld.actTextelement
            ' Only created with an application, because its default folder is derived from the
            ' application's name.
            If actApplikationUI.actApplikation IsNot Nothing Then actScanOrdner = newRegisterDatenfeld(optionTyp.allgemein, panel, "Scan-Ordner", cAbschnitt, "Path", dbFeldTyp.typText, getDefaultScanOrdner(actApplikationUI.actApplikation.actApplBezeichnung), ModulObjTypConst.typBefehl.befehlOrdnerAuswahl, False, False, "", , , , False).actFormularfeld.actTextelement

            'Telefon-Funktion
            '*****************
            b = getAbschnittExpander(styleset, "Telefon-Funktion", "25", panel)
            sp.Children.Add(b)

            cAbschnitt = "TAPI"
            newRegisterDatenfeld(optionTyp.allgemein, panel, "Aktivieren", cAbschnitt, "Active", dbFeldTyp.typJaNein, False)

            ' Read directly from the general options and not registered as a field, so this dialog
            ' cannot change it; it must be known before the driver field is created.
            actTapiUseDeviceName = elteTra.ModulSystem.actOptionsAllgemein.getOption(cAbschnitt, "useDeviceName", dbFeldTyp.typJaNein, False)

            ' The list keys are either line names or permanent IDs, matching the branch below, so
            ' the stored value matches a list key.
            l = getTapiTreiberListe()
            ' The two branches store under different keys with different defaults ("" for Device,
            ' 0 for DeviceID), so switching useDeviceName elsewhere leaves the other key
            ' untouched.
            If actTapiUseDeviceName Then
                actTapiTreiber = newRegisterDatenfeld(optionTyp.allgemein, panel, "Treiber", cAbschnitt, "Device", dbFeldTyp.typText, "", Nothing, False, False, "", , , l, False).actFormularfeld.actTextelement
            Else
                actTapiTreiber = newRegisterDatenfeld(optionTyp.allgemein, panel, "Treiber", cAbschnitt, "DeviceID", dbFeldTyp.typText, 0, Nothing, False, False, "", , , l, False).actFormularfeld.actTextelement
            End If
            ' Created without a list; setTapiAdressen then fills its choices from the driver value
            ' set just above, so this order is required.
            actTapiAdresse = newRegisterDatenfeld(optionTyp.allgemein, panel, "Wähl-Adresse", cAbschnitt, "wählAdresse", dbFeldTyp.typText, "", Nothing, False, False, "", , , , False).actFormularfeld.actTextelement
            setTapiAdressen()

            newRegisterDatenfeld(optionTyp.allgemein, panel, "Anruf-Erkennung", cAbschnitt, "Identify", dbFeldTyp.typJaNein, True)
            newRegisterDatenfeld(optionTyp.allgemein, panel, "Amtskennziffer", cAbschnitt, "Prefix", dbFeldTyp.typText, "")
            newRegisterDatenfeld(optionTyp.allgemein, panel, "eigene Ortsvorwahl", cAbschnitt, "AreaCode", dbFeldTyp.typText, "")
            newRegisterDatenfeld(optionTyp.allgemein, panel, "eigene Landesvorwahl", cAbschnitt, "CountryCode", dbFeldTyp.typText, landesVorwahlBestimmen)
            actTapiSonderzeichenLöschen = newRegisterDatenfeld(optionTyp.allgemein, panel, "Sonderzeichen ignorieren", cAbschnitt, "cutSpecialCharacters", dbFeldTyp.typJaNein, True).actFormularfeld.actTextelement
            ' Starts read-only when "cutSpecialCharacters" is off. For example, a stored False
            ' gives nzBool False, and Not gives True, so it is write-protected.
            ' actTapiSonderzeichenLöschen_changedx keeps this in sync afterwards.
            actTapiLandesVorwahlAbschneiden = newRegisterDatenfeld(optionTyp.allgemein, panel, "eigene Landesvorwahl beim Wählen abschneiden", cAbschnitt, "landesVorwahlBeimWählenAbscheiden", dbFeldTyp.typJaNein, False, , , , , , , , Not nzBool(actTapiSonderzeichenLöschen.getValueX)).actFormularfeld.actTextelement
            newRegisterDatenfeld(optionTyp.allgemein, panel, "Ausblenden in System-Tray", cAbschnitt, "hideInTray", dbFeldTyp.typJaNein, True)
            ' The string argument is the info text shown with the field.
            newRegisterDatenfeld(optionTyp.allgemein, panel, "Fenster immer im Vordergrund", cAbschnitt, "alwaysOnTop", dbFeldTyp.typJaNein, True, , , , "Soll das Fenster der Telefon-Funktion immer auf oberster Ebene angezeigt werden?")

            'Drucken
            '********
            b = getAbschnittExpander(styleset, "Druck-Optionen", "printer.ico", panel)
            sp.Children.Add(b)
            cAbschnitt = "Print"
            newRegisterDatenfeld(optionTyp.allgemein, panel, "Automatisch zoomen", cAbschnitt, "AutoZoom", dbFeldTyp.typJaNein, True)
            ' Margins are currency-typed values in centimetres, each defaulting to 1.
            newRegisterDatenfeld(optionTyp.allgemein, panel, "Links (cm)", cAbschnitt, "LeftMargin", dbFeldTyp.typWährung, 1)
            newRegisterDatenfeld(optionTyp.allgemein, panel, "Rechts (cm)", cAbschnitt, "RightMargin", dbFeldTyp.typWährung, 1)
            newRegisterDatenfeld(optionTyp.allgemein, panel, "Oben (cm)", cAbschnitt, "TopMargin", dbFeldTyp.typWährung, 1)
            newRegisterDatenfeld(optionTyp.allgemein, panel, "Unten (cm)", cAbschnitt, "BottomMargin", dbFeldTyp.typWährung, 1)
            ' minWert 1 keeps at least one form per page; no maximum is given.
            newRegisterDatenfeld(optionTyp.allgemein, panel, "Formulare pro Seite", cAbschnitt, "FormulareProSeite", dbFeldTyp.typGanzeZahl, 3, , , , , 1)
            newRegisterDatenfeld(optionTyp.allgemein, panel, "Formular-Liste ohne leere Felder", cAbschnitt, "FormulareLeereFelderAusblenden", dbFeldTyp.typJaNein, False)


            'Sonstiges
            '*********
            b = getAbschnittExpander(styleset, "Sonstiges", "113", panel)
            sp.Children.Add(b)
            cAbschnitt = "System"
            newRegisterDatenfeld(optionTyp.allgemein, panel, "Adobe Acrobat", cAbschnitt, "AdobeAcrobat", dbFeldTyp.typText, "", ModulObjTypConst.typBefehl.befehlDateiAuswahl)
            newRegisterDatenfeld(optionTyp.allgemein, panel, "Anzeigedauer Tooltip in Sekunden", cAbschnitt, "TooltipTime", dbFeldTyp.typGanzeZahl, 5)
            newRegisterDatenfeld(optionTyp.allgemein, panel, "Daten komplett markieren", cAbschnitt, "SelectAll", dbFeldTyp.typJaNein, False)
            newRegisterDatenfeld(optionTyp.allgemein, panel, "Temporärer Ordner", cAbschnitt, "TempPath", dbFeldTyp.typText, "", ModulObjTypConst.typBefehl.befehlOrdnerAuswahl)
            ' Percentage with default 100, limited to 50 through 200.
            newRegisterDatenfeld(optionTyp.allgemein, panel, "Zoom in %", cAbschnitt, "ZoomFactorFx", dbFeldTyp.typGanzeZahl, 100, , , , , 50, 200)

            cAbschnitt = "Database"
            ' Stored in the general store, not per database, so it applies to every data folder
            ' opened on this machine.
            newRegisterDatenfeld(optionTyp.allgemein, panel, "Timeout in Sekunden", cAbschnitt, "TimeoutSeconds", dbFeldTyp.typGanzeZahl, 300)

            ' Appends database-defined options for the general and machine-local stores to the
            ' general tab; applOptionenEinfügen returns at once when no application exists.
            applOptionenEinfügen(sp, optionTyp.allgemein)
            applOptionenEinfügen(sp, optionTyp.datenbankLokal)

            ' Everything below needs the application object: the data-folder tab, the calendar tab
            ' and every benutzer or datenbankGlobal field.
            If actApplikationUI.actApplikation IsNot Nothing Then

                ' Header combines a fixed text with the data folder's getInfo() text.
                appAbschnitt = "Optionen für Daten-Ordner: " & actApplikationUI.actApplikation.actDatenordnerPfad.getInfo()
                cAbschnitt = ""
                scrollApp.Content = spApp

                tabItemApp = New ClassTabItem(styleset, appAbschnitt, "55", scrollApp)
                actTabControl.Items.Add(tabItemApp)

                b = getAbschnittExpander(styleset, "Datensicherung", "77", panel)
                spApp.Children.Add(b)
                cAbschnitt = "Backup"
                ' The flag is the data folder's isRemote state. For a remote folder the backup
                ' path comes from the SQL login's server backup path and the field is read-only
                ' (flagAdmin is passed as the last argument). The external-backup field appears
                ' only for non-remote folders.
                flagAdmin = actApplikationUI.actApplikation.actDatenordnerPfad.isRemote
                If flagAdmin Then
                    backupPfad = actApplikationUI.actApplikation.actDatenordnerZugriff.actSqlAnmeldung.actBackupPfadServer
                Else
                    backupPfad = getDefaultBackupPfad(actApplikationUI.actApplikation.actDatenordnerPfad.actPfad)
                End If
                '## Datenbanken oben und global, weil immer nur das aktuell angemeldete Projekt betrifft 
                newRegisterDatenfeld(optionTyp.datenbankLokal, panel, "Backup-Ordner", cAbschnitt, "BackupPath", dbFeldTyp.typText, backupPfad, ModulObjTypConst.typBefehl.befehlOrdnerAuswahl, True, False, "", , , , flagAdmin)
                ' Default True, no command, adminRechtNotwendig True; such fields are read-only
                ' for non-admins and get a highlighted label.
                newRegisterDatenfeld(optionTyp.datenbankGlobal, panel, "Aktiviert", cAbschnitt, "Active", dbFeldTyp.typJaNein, True, , True)
                newRegisterDatenfeld(optionTyp.datenbankGlobal, panel, "Nur geänderte", cAbschnitt, "OnlyChanges", dbFeldTyp.typJaNein, True, , True)
                newRegisterDatenfeld(optionTyp.datenbankGlobal, panel, "Nur neue Dokumente", cAbschnitt, "OnlyNewDocuments", dbFeldTyp.typJaNein, True, , True)
                If Not flagAdmin Then
                    newRegisterDatenfeld(optionTyp.datenbankLokal, panel, "Backup-Ordner für externe Sicherung", cAbschnitt, "BackupPathExtern", dbFeldTyp.typText, "", ModulObjTypConst.typBefehl.befehlOrdnerAuswahl, True, False, "", , , , False)
                End If

                'Kalender/Termine
                b = getAbschnittExpander(styleset, "Terminplaner", "24", panel)
                spApp.Children.Add(b)
                cAbschnitt = "Scheduler"
                ' Hour of day from 0 to 23; the default is passed as the string "7".
                newRegisterDatenfeld(optionTyp.benutzer, panel, "Start Tagesübersicht", cAbschnitt, "DayBeginHour", dbFeldTyp.typGanzeZahl, "7", , , , , 0, 23)
                newRegisterDatenfeld(optionTyp.benutzer, panel, "Termine beim Start", cAbschnitt, "ShowOnProgramStart", dbFeldTyp.typJaNein, True)
                ' minWert 0; no maximum is given.
                newRegisterDatenfeld(optionTyp.benutzer, panel, "Erinnerungs-Intervall Minuten", cAbschnitt, "ReminderInterval", dbFeldTyp.typGanzeZahl, 5, , , , , 0)
                newRegisterDatenfeld(optionTyp.datenbankLokal, panel, "Erinnerungs-Sound", cAbschnitt, "ReminderSound", dbFeldTyp.typText, "", ModulObjTypConst.typBefehl.befehlDateiAuswahl)
                ' Default comes from ModulAufgabenTermine.actBreiteTage; save calls initBreiteTag
                ' afterwards so the changed value takes effect.
                newRegisterDatenfeld(optionTyp.benutzer, panel, "Tages-Breite in Pixel", cAbschnitt, "BreiteTag", dbFeldTyp.typWährung, ModulAufgabenTermine.actBreiteTage, , , , , 0)
                ' Stored values are 2 or 4, shown as 30 and 15 minutes, which matches 60/2 and
                ' 60/4.
                newRegisterDatenfeld(optionTyp.benutzer, panel, "Zeitraster", cAbschnitt, "Zeitraster", dbFeldTyp.typGanzeZahl, 2, , , , , , , getTerminplanerZeitrasterListe)
                newRegisterDatenfeld(optionTyp.benutzer, panel, "Immer aktualisieren beim Öffnen", cAbschnitt, "TermineAutoUpdate", dbFeldTyp.typJaNein, True)

                'Dokumente
                b = getAbschnittExpander(styleset, "Dokumenten-Verwaltung", "document.ico", panel)
                spApp.Children.Add(b)
                cAbschnitt = "System"
                newRegisterDatenfeld(optionTyp.datenbankGlobal, panel, "Archiv komprimieren", cAbschnitt, "CompressionActiv", dbFeldTyp.typJaNein, True, , True)
                newRegisterDatenfeld(optionTyp.datenbankGlobal, panel, "Dokumenten-Ansicht nur vorgangsbezogen", cAbschnitt, "dokumentenAblageVorgangsbezogen", dbFeldTyp.typJaNein, False, , True)
                ' May be Nothing when the document definition cannot be loaded; the field is then
                ' created without a choice list.
                l = getListeDatumsfelderDokumente()
                ' Admin-only, default "system_last_change_at", minWert 0, with choices limited to
                ' the document date fields.
                newRegisterDatenfeld(optionTyp.datenbankGlobal, panel, "Dokumente ins Archiv nach Feld", cAbschnitt, "documentsInArchiveField", dbFeldTyp.typText, "system_last_change_at", , True, False, "", 0, , l)
                newRegisterDatenfeld(optionTyp.datenbankGlobal, panel, "Dokumente ins Archiv nach Monaten", cAbschnitt, "documentsInArchiveMonths", dbFeldTyp.typGanzeZahl, 6, ModulObjTypConst.typBefehl.befehlKeiner, True, False, "", 0)
                ' Choices come from an application selection list fetched by a fixed identifier.
                l = dalteVio.ModulAuswahllisteDef.getListeSourceEx(actApplikationUI.actApplikation.getAuswahlliste("342566584597634976"))
                newRegisterDatenfeld(optionTyp.datenbankGlobal, panel, "Standard Scan-Typ", cAbschnitt, "StandardScanTyp", dbFeldTyp.typText, "Scan", , True, , , , , l)
                newRegisterDatenfeld(optionTyp.benutzer, panel, "Excel-Spalten anpassen", cAbschnitt, "AutoFitColumns", dbFeldTyp.typJaNein, True)
                newRegisterDatenfeld(optionTyp.datenbankGlobal, panel, "Standard-Entwurfsstatus", cAbschnitt, "DocumentState", dbFeldTyp.typJaNein, False)

                cAbschnitt = "DokumentenVerwaltung"
                ' Default "info"; the choices come from getFeldListeDokumente.
                newRegisterDatenfeld(optionTyp.benutzer, panel, "Standard-Eingabefeld", cAbschnitt, "StandardEingabefeld", dbFeldTyp.typText, "info", , , , , , , getFeldListeDokumente)

                'Sonstiges
                '*********
                b = getAbschnittExpander(styleset, "Sonstiges", "113", panel)
                spApp.Children.Add(b)
                cAbschnitt = "System"
                newRegisterDatenfeld(optionTyp.datenbankGlobal, panel, "Auswahl Folge-/Vorvertrag kundenbezogen", cAbschnitt, "Vor_FolgevertragProKunde", dbFeldTyp.typJaNein, True, , True)
                newRegisterDatenfeld(optionTyp.datenbankGlobal, panel, "Autowert-Vorsatz", cAbschnitt, "prefixAutoValues", dbFeldTyp.typText, "", , True)
                newRegisterDatenfeld(optionTyp.datenbankGlobal, panel, "Farbe der Registerkarten", cAbschnitt, "registerColor", dbFeldTyp.typGanzeZahl, 0, ModulObjTypConst.typBefehl.befehlFarbeAuswählen, True)
                ' minWert 0 for the history entry count; default 4.
                newRegisterDatenfeld(optionTyp.datenbankGlobal, panel, "Maximale Protokolleinträge", cAbschnitt, "MaxHistorie", dbFeldTyp.typGanzeZahl, 4, , True, , , 0)
                ' minWert 2, so at least two months stay in the recycle bin; default 2.
                newRegisterDatenfeld(optionTyp.datenbankGlobal, panel, "Monate im Papierkorb", cAbschnitt, "deleteDataBeforeMonths", dbFeldTyp.typGanzeZahl, 2, , True, , , 2)
                newRegisterDatenfeld(optionTyp.benutzer, panel, "Abfrage bei Speichern", cAbschnitt, "RequestBeforeSave", dbFeldTyp.typJaNein, True)
                ' Uses the literal section "Replication" instead of cAbschnitt and, unlike its
                ' neighbours, does not require admin rights.
                newRegisterDatenfeld(optionTyp.datenbankGlobal, panel, "Abgleich-Infos pro Benutzer speichern", "Replication", "saveReplInfoPerUser", dbFeldTyp.typJaNein, False)
                newRegisterDatenfeld(optionTyp.benutzer, panel, "Aktualisierungsintervall Autostart-Abfragen in Minuten", cAbschnitt, "IntervallAutostartAutoupdate", dbFeldTyp.typGanzeZahl, 10, , , , , 0)
                newRegisterDatenfeld(optionTyp.benutzer, panel, "Anzahlen im Hauptmenü", cAbschnitt, "CountsOnMainMenu", dbFeldTyp.typJaNein, True)
                newRegisterDatenfeld(optionTyp.datenbankLokal, panel, "Formular-Autoupdate in Sekunden", cAbschnitt, "AutoReload", dbFeldTyp.typGanzeZahl, 15)
                newRegisterDatenfeld(optionTyp.benutzer, panel, "Geöffnete Register wiederherstellen", cAbschnitt, "RestoreRegisters", dbFeldTyp.typJaNein, True, , , , "Die zuletzt geöffneten Register beim nächsten Programmstart wiederherstellen")
                ' Running bill counter in the global store, editable without admin rights.
                newRegisterDatenfeld(optionTyp.datenbankGlobal, panel, "Laufende Rechnungsnummer", cAbschnitt, "CounterBill", dbFeldTyp.typGanzeZahl, 1)
                newRegisterDatenfeld(optionTyp.datenbankGlobal, panel, "Lernfähige Listen-Einträge", cAbschnitt, "LearningListValues", dbFeldTyp.typGanzeZahl, 10, , , , , 0)
                newRegisterDatenfeld(optionTyp.benutzer, panel, "Neues Formular-Design", cAbschnitt, "NeuesFormularDesign", dbFeldTyp.typJaNein, True)
                newRegisterDatenfeld(optionTyp.benutzer, panel, "Nur Daten im Formular anzeigen", cAbschnitt, "fromShowDataOnly", dbFeldTyp.typJaNein, False)
                ' The info text says 0 switches automatic emptying off.
                newRegisterDatenfeld(optionTyp.benutzer, panel, "Papierkorb löschen alle x Tage", cAbschnitt, "papierkorbLöschenNachTagen", dbFeldTyp.typGanzeZahl, 7, , , , "Die Abfrage für die automatische Löschung des Papierkorbs erscheint alle x Tage. 0 schaltet die automatische Löschung des Papierkorbs ab.")
                newRegisterDatenfeld(optionTyp.benutzer, panel, "Suche innerhalb der Hauptgruppe", cAbschnitt, "searchInMainGroup", dbFeldTyp.typJaNein, False)
                newRegisterDatenfeld(optionTyp.benutzer, panel, "Suchkriterien speichern", cAbschnitt, "saveSearchCriteria", dbFeldTyp.typJaNein, False)
                newRegisterDatenfeld(optionTyp.benutzer, panel, "In Textfeldern standardmäßig nach Teilausdruck suchen", cAbschnitt, "SucheImmerTeilausdruck", dbFeldTyp.typJaNein, False, , , , "Zu suchende Zeichenfolgen werden nicht am Textanfang, sondern im gesamten Text gesucht")
                ' The info text says values below 200 ms disable the list info.
                newRegisterDatenfeld(optionTyp.benutzer, panel, "Verzögerung Listeninfo in ms", cAbschnitt, "PopupVerzögerung", dbFeldTyp.typGanzeZahl, 500, , , , "Werte kleiner als 200ms werden ignoriert und es wird keine Listeninfo angezeigt.")

                ' An empty image index falls back to "55" inside getAbschnittExpander.
                b = getAbschnittExpander(styleset, "Ordner", "", panel)
                spApp.Children.Add(b)
                cAbschnitt = "Archiv"
                ' Admin-only; actArchivPfad_checkWert rejects values that do not start with a UNC
                ' prefix.
                actArchivPfad = newRegisterDatenfeld(optionTyp.datenbankGlobal, panel, "Dokumenten-Archiv-Pfad", cAbschnitt, "ArchivOrdner", dbFeldTyp.typText, "", ModulObjTypConst.typBefehl.befehlOrdnerAuswahl, True).actFormularfeld.actTextelement

                cAbschnitt = "Vorlagen"
                ' These subfolder fields are checked by their checkWert handlers, which reject UNC
                ' or drive-letter paths so only relative names are kept.
                actBriefvorlagenPfad = newRegisterDatenfeld(optionTyp.benutzer, panel, "Brief-Vorlagen-Unterordner", cAbschnitt, "Einzelbriefe", dbFeldTyp.typText, "").actFormularfeld.actTextelement
                actSerienbriefePfad = newRegisterDatenfeld(optionTyp.benutzer, panel, "Serienbrief-Vorlagen-Unterordner", cAbschnitt, "Serienbriefe", dbFeldTyp.typText, "").actFormularfeld.actTextelement

                cAbschnitt = "Abfragen"
                actAbfragenPfad = newRegisterDatenfeld(optionTyp.benutzer, panel, "Abfragen-Unterordner", cAbschnitt, "Unterordner", dbFeldTyp.typText, "").actFormularfeld.actTextelement

                cAbschnitt = "Notizen"
                ' Same key name "Unterordner" as the query folder, kept apart by the "Notizen"
                ' section.
                newRegisterDatenfeld(optionTyp.benutzer, panel, "Notizen-Unterordner", cAbschnitt, "Unterordner", dbFeldTyp.typText, "")

                ' Database-defined global and user options go to the data-folder tab, after the
                ' built-in sections.
                applOptionenEinfügen(spApp, optionTyp.datenbankGlobal)
                applOptionenEinfügen(spApp, optionTyp.benutzer)

                ' Added last so it lands at tab index 2, which ContentRendered relies on.
                initFeiertageFerienTab()
            End If

        Catch ex As Exception
            showError(ex, 0)
        End Try

    End Sub

    ''' <summary>
    ''' Creates a new content StackPanel, passes it back through panel, and wraps it in an expander
    ''' with the section background and a small margin. Returns Nothing if construction fails.
    ''' </summary>
    Private Function getAbschnittExpander(styleset As ClassStyleSet, bezeichnung As String, bildIndex As String, ByRef panel As Controls.StackPanel) As ClassExpander
        Dim b As ClassExpander = Nothing

        Try

            ' An empty image index falls back to "55".
            If bildIndex = "" Then bildIndex = "55"

            panel = New Controls.StackPanel()
            b = New ClassExpander(styleset, bezeichnung, bildIndex, Nothing, True, panel)
            b.Background = styleset.actAbschnittHintergrund
            b.Margin = New Thickness(0, 2, 2, 0)
        Catch ex As Exception
            showError(ex, 0)
        End Try
        Return (b)

    End Function

    ''' <summary>
    ''' Lists TAPI lines as choices. Any earlier session is shut down first, the library is started
    ''' under the program title, and lines are filtered by media mode. The Finally block shuts the
    ''' session down again, even after the Return. Returns Nothing on error.
    ''' </summary>
    Private Function getTapiTreiberListe() As ClassListeSource
        Dim kriterien As ClassListeSource
        Dim tapiline As Traysoft.AddTapi.TapiLine

        Try
            kriterien = New ClassListeSource(True)


            Traysoft.AddTapi.TapiApp.Shutdown()

            ' Called between the two session calls, before Initialize.
            setTapiSerial()

            Traysoft.AddTapi.TapiApp.Initialize(ModulMeldung.prgTitle)

            For Each tapiline In Traysoft.AddTapi.TapiApp.Lines
                ' Only lines whose AvailableMediaModes flags include the bit with value 4 are
                ' listed.
                If (tapiline.AvailableMediaModes And 4) = 4 Then
                    Dim id As Object
                    ' The key is the name or the permanent ID, depending on actTapiUseDeviceName,
                    ' so it matches what is stored under "Device" or "DeviceID". The label is
                    ' always the line name.
                    If actTapiUseDeviceName Then id = tapiline.Name Else id = tapiline.PermanentID
                    kriterien.addEintrag(id, tapiline.Name)
                End If
            Next

            Return kriterien
        Catch ex As Exception
            showError(ex, 0)
        Finally
            Traysoft.AddTapi.TapiApp.Shutdown()
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Opens the TWAIN source manager and adds each source's product name as both key and label,
    ''' then closes and disposes it. A TwainException with ConditionCode 0 returns Nothing without a
    ''' message; any other failure is reported and also returns Nothing.
    ''' </summary>
    Private Function getTwainTreiberListe() As ClassListeSource
        Dim kriterien As ClassListeSource
        Dim quelle As String
        Dim twain As Saraff.Twain.Twain32

        Try
            kriterien = New ClassListeSource(True)

            twain = New Saraff.Twain.Twain32
            twain.OpenDSM()
            ' Sources are addressed by index from 0 to SourcesCount - 1; with no sources the list
            ' stays empty but is still returned.
            For i As Integer = 0 To twain.SourcesCount - 1
                quelle = twain.GetSourceProductName(i)
                kriterien.addEintrag(quelle, quelle)
            Next

            twain.CloseDSM()
            twain.Dispose()
            twain = Nothing

            Return kriterien
        Catch ex As Saraff.Twain.TwainException
            If ex.ConditionCode <> 0 Then showError(ex, 0)
        Catch ex As Exception
            showError(ex, 0)
        End Try
        Return Nothing
    End Function


    ''' <summary>
    ''' Builds the choices for "documentsInArchiveField". A document property is kept only when it
    ''' is not system_delete_at, appears in the definition's actFormOrder, and has a date or
    ''' date-time type. Returns Nothing without an application or definition.
    ''' </summary>
    Private Function getListeDatumsfelderDokumente() As ClassListeSource
        Dim objDef As ClassObjektDefinition
        Dim eigenschaften As Collection
        Dim dfeigenschaft As ClassObjektEigenschaft


        Try
            If Me.actApplikationUI.actApplikation Is Nothing Then Return Nothing
            objDef = actApplikationUI.actApplikation.getObjektDefinition(ModulObjTypConst.IDObjektDokumente, True)
            If objDef Is Nothing Then Return Nothing


            Dim kriterien As New ClassListeSource(True)

            eigenschaften = objDef.getDefaultEigenschaften()

            For Each dfeigenschaft In eigenschaften
                ' All three conditions use AndAlso, so later checks are skipped as soon as one
                ' fails.
                If dfeigenschaft.actGebundenAn <> "system_delete_at" AndAlso objDef.actFormOrder.Contains(dfeigenschaft.actGebundenAn) AndAlso (dfeigenschaft.actDatentypUser = dbFeldTyp.typDatumUhrzeit OrElse dfeigenschaft.actDatentypUser = dbFeldTyp.typDatum) Then
                    kriterien.addEintrag(dfeigenschaft.actGebundenAn, dfeigenschaft.actBezeichnung)
                End If
            Next


            Return kriterien
        Catch ex As Exception
            showError(ex, 0)
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Refills the address field's choices from the TAPI line that matches the currently selected
    ''' driver. The selected value is compared against the name or the permanent ID, depending on
    ''' actTapiUseDeviceName. The session is always shut down in Finally. A changed list replaces
    ''' the existing list source, or a new list definition is created when none exists.
    ''' </summary>
    Private Sub setTapiAdressen()
        Dim kriterien As ClassListeSource
        Dim treiber As String
        Dim tapi As Traysoft.AddTapi.TapiLine
        Dim adr As Traysoft.AddTapi.TapiAddress

        Try
            kriterien = New ClassListeSource(False)

            ' Reads the driver field's current value, so this must run after actTapiTreiber and
            ' actTapiAdresse have been created.
            treiber = nzStr(actTapiTreiber.getValueX)

            Traysoft.AddTapi.TapiApp.Shutdown()
            Traysoft.AddTapi.TapiApp.Initialize(ModulMeldung.prgTitle)

            For Each tapi In Traysoft.AddTapi.TapiApp.Lines
                ' And binds tighter than Or, so this reads (byName And name matches) Or (Not
                ' byName And ID matches). For example, with byName False and a stored value "12",
                ' only the line whose PermanentID gives "12" through nzStr contributes addresses.
                ' Option Compare Text makes the name comparison case-insensitive.
                If (actTapiUseDeviceName And treiber = tapi.Name) Or Not actTapiUseDeviceName And treiber = nzStr(tapi.PermanentID) Then
                    For Each adr In tapi.Addresses
                        kriterien.addEintrag(adr.Address, adr.Address)
                    Next
                End If
            Next

            If actTapiAdresse.actFormatierung.actAuswahllisteDef Is Nothing Then
                actTapiAdresse.actFormatierung.actAuswahllisteDef = New ClassAuswahllisteDef(kriterien)
            Else
                actTapiAdresse.actFormatierung.actAuswahllisteDef.actListeSource = kriterien
            End If

            Exit Sub
        Catch ex As Exception
            showError(ex, 0)
            Exit Sub
        Finally
            Traysoft.AddTapi.TapiApp.Shutdown()
        End Try

    End Sub

    ''' <summary>
    ''' Fixed two-entry list: key 2 labelled 30 minutes and key 4 labelled 15 minutes.
    ''' </summary>
    Private Function getTerminplanerZeitrasterListe() As ClassListeSource
        Dim kriterien As ClassListeSource

        Try
            kriterien = New ClassListeSource(True)

            kriterien.addEintrag(2, "30 Minuten")
            kriterien.addEintrag(4, "15 Minuten")

            Return kriterien
        Catch ex As Exception
            showError(ex, 0)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Builds the choices for "StandardEingabefeld" from document properties. It excludes Standard
    ''' and Relation types and standard system fields, and keeps only those for which getRechtÄndern
    ''' returns False. The application is not checked for Nothing because this is called only inside
    ''' the application branch of createEinstellungsMenue.
    ''' </summary>
    Private Function getFeldListeDokumente() As ClassListeSource
        Dim objDef As ClassObjektDefinition
        Dim eigenschaften As Collection
        Dim dfeigenschaft As ClassObjektEigenschaft


        Try
            objDef = actApplikationUI.actApplikation.getObjektDefinition(ModulObjTypConst.IDObjektDokumente, True)
            If objDef Is Nothing Then Return Nothing

            eigenschaften = objDef.getDefaultEigenschaften()
            If eigenschaften Is Nothing Then Return Nothing

            Dim kriterien As New ClassListeSource(True)

            For Each dfeigenschaft In eigenschaften
                ' Mixes And with a final AndAlso, so the right check is evaluated only when the
                ' three type tests pass.
                If Not dfeigenschaft.actTyp = ModulObjTypConst.eigenschaftTyp.Standard And Not dfeigenschaft.actTyp = ModulObjTypConst.eigenschaftTyp.Relation And Not dfeigenschaft.actIsStandardSystemFeld AndAlso Not actApplikationUI.actApplikation.getEigenschaftRecht(objDef, dfeigenschaft).getRechtÄndern Then
                    kriterien.addEintrag(dfeigenschaft.actGebundenAn, dfeigenschaft.actBezeichnung)
                End If
            Next

            Return kriterien
        Catch ex As Exception
            showError(ex, 0)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Creates the calendar tab with two group boxes, each holding a list box whose item template
    ''' is a CheckBox. The CheckBox binds Content to "info" and IsChecked to "isChecked" of
    ''' ClassCheckedListItem. IsChecked binds two-way by default, so ticking a box updates the item
    ''' that saveRegister reads later.
    ''' </summary>
    Private Sub initFeiertageFerienTab()
        Dim scroll As New ClassScrollViewer
        Dim sp As Controls.StackPanel = New Controls.StackPanel
        Dim groupKalender As Controls.GroupBox
        Dim groupFerien As Controls.GroupBox
        Dim factoryNode As FrameworkElementFactory
        Dim factoryNodeFerien As FrameworkElementFactory
        Dim tabItem As ClassTabItem
        Dim lbFeiertagsKalender As Controls.ListBox
        Dim lbFerienKalender As Controls.ListBox


        Try
            ' Must run first, because ItemsSource below takes whichever list objects exist at that
            ' moment.
            initFeiertagsFerienListen()

            scroll.Content = sp

            tabItem = New ClassTabItem(actApplikationUI.actStyleset, "Feiertags-/Ferienkalender", "calendar_preferences.ico", scroll)
            actTabControl.Items.Add(tabItem)

            factoryNode = New FrameworkElementFactory(GetType(Controls.CheckBox))
            factoryNode.Name = "factoryFeiertage"
            factoryNode.SetBinding(Controls.CheckBox.ContentProperty, New System.Windows.Data.Binding("info"))
            factoryNode.SetBinding(Controls.CheckBox.IsCheckedProperty, New System.Windows.Data.Binding("isChecked"))

            lbFeiertagsKalender = New Controls.ListBox
            lbFeiertagsKalender.Margin = New Thickness(6)
            lbFeiertagsKalender.FontWeight = FontWeights.Normal
            lbFeiertagsKalender.ItemTemplate = New DataTemplate()
            lbFeiertagsKalender.ItemTemplate.VisualTree = factoryNode
            lbFeiertagsKalender.ItemsSource = actListeFeiertagsKalender

            groupKalender = New Controls.GroupBox
            groupKalender.Margin = New Thickness(6, 6, 6, 0)
            groupKalender.FontWeight = FontWeights.Bold
            groupKalender.VerticalAlignment = Windows.VerticalAlignment.Top
            groupKalender.Header = "Feiertagskalender"
            groupKalender.Content = lbFeiertagsKalender
            sp.Children.Add(groupKalender)


            factoryNodeFerien = New FrameworkElementFactory(GetType(Controls.CheckBox))
            factoryNodeFerien.Name = "factoryFerien"
            factoryNodeFerien.SetBinding(Controls.CheckBox.ContentProperty, New System.Windows.Data.Binding("info"))
            factoryNodeFerien.SetBinding(Controls.CheckBox.IsCheckedProperty, New System.Windows.Data.Binding("isChecked"))

            lbFerienKalender = New Controls.ListBox
            lbFerienKalender.Margin = New Thickness(6)
            lbFerienKalender.FontWeight = FontWeights.Normal
            lbFerienKalender.ItemTemplate = New DataTemplate()
            lbFerienKalender.ItemTemplate.VisualTree = factoryNodeFerien
            lbFerienKalender.ItemsSource = actListeFerienKalender

            groupFerien = New Controls.GroupBox
            groupFerien.Margin = New Thickness(6, 6, 6, 0)
            groupFerien.FontWeight = FontWeights.Bold
            groupFerien.VerticalAlignment = Windows.VerticalAlignment.Top
            groupFerien.Header = "Ferienkalender"
            groupFerien.Content = lbFerienKalender

            sp.Children.Add(groupFerien)
        Catch ex As Exception
            showError(ex, 0)
        End Try
    End Sub

    ''' <summary>
    ''' Loads the calendars from System_Calendar, sorted by bezeichnung, once for the vacation type
    ''' and once for the holiday type. It marks an item as checked when its ID appears in the
    ''' comma-separated global option "showHolidaysFrom".
    ''' </summary>
    Private Sub initFeiertagsFerienListen()
        Dim feiertage As ClassDbRecordList
        Dim id As Integer
        Dim bezeichnung As String
        Dim isChecked As Boolean
        Dim item As ClassCheckedListItem
        Dim sichtbareFerien As Collection


        Try
            ' saveRegister writes both lists into this one option, so the same collection marks
            ' items in both lists. For example, a stored "3,7" checks the items with ID 3 and ID
            ' 7, whichever list they are in.
            sichtbareFerien = elteTra.ModulSonstiges.listeToCollection(nzStr(actApplikationUI.actApplikation.getGlobalDbOption("Scheduler", "showHolidaysFrom", dbFeldTyp.typText, "", False)), ",")

            actListeFerienKalender = New List(Of ClassCheckedListItem)
            feiertage = actApplikationUI.actApplikation.loadSystemRecords("System_Calendar", "ID,bezeichnung", "typ=" & nzStr(tagestyp.ferien), "bezeichnung")
            For Each feiertag As ClassDbRecord In feiertage
                id = nzInt(feiertag.getValue("ID"))
                bezeichnung = nzStr(feiertag.getValue("bezeichnung"))
                ' The ID is converted with nzStr so it matches the string entries of the
                ' collection.
                isChecked = sichtbareFerien.Contains(nzStr(id))
                item = New ClassCheckedListItem(bezeichnung, id, isChecked)
                actListeFerienKalender.Add(item)
            Next


            actListeFeiertagsKalender = New List(Of ClassCheckedListItem)
            feiertage = actApplikationUI.actApplikation.loadSystemRecords("System_Calendar", "ID,bezeichnung", "typ=" & nzStr(tagestyp.feiertag), "bezeichnung")
            For Each feiertag As ClassDbRecord In feiertage
                id = nzInt(feiertag.getValue("ID"))
                bezeichnung = nzStr(feiertag.getValue("bezeichnung"))
                isChecked = sichtbareFerien.Contains(nzStr(id))
                item = New ClassCheckedListItem(bezeichnung, id, isChecked)
                actListeFeiertagsKalender.Add(item)
            Next
        Catch ex As Exception
            showError(ex, 0)
        End Try
    End Sub

    ''' <summary>
    ''' The window stays open when save returns False.
    ''' </summary>
    Private Sub btnOk_Click() Handles btnOk.Click
        Try
            If Not save() Then Exit Sub

            Close()
        Catch ex As Exception
            showError(ex, 0)
        End Try

    End Sub

    ''' <summary>
    ''' Writes all options, then makes sure the template, serial-letter and query folders exist on
    ''' the server. New template folders get Adressen, Verträge and Schäden subfolders, and new
    ''' query folders get AutoStart and Hauptmenü. It refreshes the day width and sets actErg.
    ''' Returns False only when an exception reaches this method's own Catch.
    ''' </summary>
    Private Function save() As Boolean
        Dim erg As Boolean = False

        Try
            saveRegister()

            If actApplikationUI.actApplikation IsNot Nothing Then
                Dim pfad As String

                ' Paths are read after saveRegister, so subfolder names just changed in this
                ' dialog are already used.
                pfad = actApplikationUI.actApplikation.getVorlagenPfad(True)
                ' Subfolders are only created together with a missing parent; an existing parent
                ' is left as it is.
                If Not actApplikationUI.actApplikation.existOrdnerServer(pfad) Then
                    actApplikationUI.actApplikation.createOrdnerServer(pfad)
                    actApplikationUI.actApplikation.createOrdnerServer(pfad & "\Adressen")
                    actApplikationUI.actApplikation.createOrdnerServer(pfad & "\Verträge")
                    actApplikationUI.actApplikation.createOrdnerServer(pfad & "\Schäden")
                End If

                pfad = actApplikationUI.actApplikation.getSerienbriefPfad(True)
                If Not actApplikationUI.actApplikation.existOrdnerServer(pfad) Then
                    actApplikationUI.actApplikation.createOrdnerServer(pfad)
                End If

                pfad = actApplikationUI.actApplikation.getAbfragenPfad(True)
                If Not actApplikationUI.actApplikation.existOrdnerServer(pfad) Then
                    actApplikationUI.actApplikation.createOrdnerServer(pfad)
                    actApplikationUI.actApplikation.createOrdnerServer(pfad & "\AutoStart")
                    actApplikationUI.actApplikation.createOrdnerServer(pfad & "\Hauptmenü")
                End If

                ' Applies a possibly changed "BreiteTag" value.
                initBreiteTag(actApplikationUI.actApplikation, False)

            End If

            'Formulare aktualisieren etc.
            actErg = True

            erg = True
        Catch ex As Exception
            showError(ex, 0)
        End Try
        Return erg

    End Function

    ''' <summary>
    ''' Reads the option's current value from the store chosen by typ and creates the form field
    ''' with newDatenfeld. It records store, section, key, type and original value in a
    ''' ClassRegisterEintrag, which is added to actDatenfelder. Returns Nothing when reading or
    ''' field creation fails, and then nothing is registered. Callers that chain .actFormularfeld on
    ''' the result depend on success.
    ''' </summary>
    Friend Function newRegisterDatenfeld(typ As optionTyp, pan As Controls.StackPanel,
                                            Bezeichnung As String,
                                            regAbschnitt As String,
                                            regName As String,
                                            regDatentyp As dbFeldTyp,
                                            regDefaultWert As Object,
                                            Optional IDBefehl As ModulObjTypConst.typBefehl = ModulObjTypConst.typBefehl.befehlKeiner,
                                            Optional adminRechtNotwendig As Boolean = False,
                                            Optional verschlüsselt As Boolean = False,
                                            Optional infoText As String = "",
                                            Optional minWert As Object = Nothing,
                                            Optional maxWert As Object = Nothing,
                                            Optional auswahlliste As ClassListeSource = Nothing,
                                            Optional flagSchreibschutz As Boolean = False) As ClassRegisterEintrag

        Dim output As Object
        Dim eintrag As New ClassRegisterEintrag

        newRegisterDatenfeld = Nothing

        Try

            ' The benutzer and datenbank stores go through actApplikation, so those types are only
            ' requested when an application exists.
            Select Case typ
                Case optionTyp.allgemein
                    output = elteTra.ModulSystem.actOptionsAllgemein.getOption(regAbschnitt, regName, regDatentyp, regDefaultWert)
                Case optionTyp.benutzer
                    output = actApplikationUI.actApplikation.getGlobalUserOption(regAbschnitt, regName, regDatentyp, regDefaultWert)
                Case optionTyp.datenbankGlobal
                    output = actApplikationUI.actApplikation.getGlobalDbOption(regAbschnitt, regName, regDatentyp, regDefaultWert)
                Case optionTyp.datenbankLokal
                    output = actApplikationUI.actApplikation.getLokalOption(regAbschnitt, regName, regDatentyp, regDefaultWert)
                Case Else
                    output = Nothing
            End Select

            eintrag.actTyp = typ
            eintrag.actFeld = regName
            eintrag.actDatentyp = regDatentyp
            eintrag.actRegAbschnitt = regAbschnitt
            ' The value as read is kept as actOrgWert; saveRegister compares against it to decide
            ' whether to write.
            eintrag.actOrgWert = output

            ' Read-only if requested, or if admin rights are needed and there is no application or
            ' the current user is not an admin. For example, a non-admin opening "Archiv
            ' komprimieren" gets a read-only field.
            flagSchreibschutz = flagSchreibschutz Or (adminRechtNotwendig AndAlso (actApplikationUI.actApplikation Is Nothing OrElse Not actApplikationUI.actApplikation.actBenutzer.actIsAdmin))
            eintrag.actFormularfeld = newDatenfeld(pan, actApplikationUI, Bezeichnung, output, 0, regDatentyp, IDBefehl, "", flagSchreibschutz, verschlüsselt, infoText, minWert, maxWert, False, auswahlliste)
            ' Leaves the Try without registering the entry, so the function returns Nothing.
            If eintrag.actFormularfeld Is Nothing Then Exit Try

            ' Admin-only options get a fixed foreground colour and bold weight on their label,
            ' whether or not the current user may edit them.
            If adminRechtNotwendig Then
                eintrag.actFormularfeld.actLabel.Foreground = New System.Windows.Media.SolidColorBrush(System.Windows.Media.Color.FromRgb(175, 51, 61))
                eintrag.actFormularfeld.actLabel.FontWeight = FontWeights.Bold
            End If

            newRegisterDatenfeld = eintrag
            actDatenfelder.Add(newRegisterDatenfeld)

        Catch ex As Exception
            showError(ex, 0)
        End Try

    End Function


    ''' <summary>
    ''' Sets every registered label to 40 percent of the content grid's current width. For example,
    ''' a grid 800 px wide gives labels of 320 px.
    ''' </summary>
    Private Sub updateBreiteBezeichnung()
        Dim eintrag As New ClassRegisterEintrag
        Dim width As Double

        Try
            width = actContentGrid.ActualWidth * 0.4

            For Each eintrag In actDatenfelder
                eintrag.actFormularfeld.actLabel.Width = width
            Next

        Catch ex As Exception
            showError(ex, 0)
        End Try
    End Sub

    ''' <summary>
    ''' Writes back each registered field that is not read-only and whose value changed, using the
    ''' store recorded in the entry. With an application it then collects the checked holiday and
    ''' vacation calendars into one comma-separated list and writes it to "showHolidaysFrom" every
    ''' time, changed or not.
    ''' </summary>
    Private Sub saveRegister()
        Dim actFeld As New ClassRegisterEintrag
        Dim wert As Object
        Dim newAppl As dalteVio.ClassApplikation
        Dim item As ClassCheckedListItem
        Dim actFeiertageFerien As New Collection
        Dim ids As String

        Try
            newAppl = actApplikationUI.actApplikation

            If actDatenfelder IsNot Nothing Then
                For Each actFeld In actDatenfelder
                    ' Read-only fields are skipped entirely, so values shown only for information,
                    ' such as admin-only fields for non-admins, are never written.
                    If Not actFeld.actFormularfeld.actTextelement.actFormatierung.actSchreibschutz Then
                        wert = actFeld.actFormularfeld.actTextelement.getValueX

                        ' Values are compared in their nzStr string forms, so an original 5 and an
                        ' edited "5" count as unchanged and are not written.
                        If nzStr(wert) <> nzStr(actFeld.actOrgWert) Then
                            Select Case actFeld.actTyp
                                Case optionTyp.allgemein
                                    elteTra.ModulSystem.actOptionsAllgemein.setOption(actFeld.actRegAbschnitt, actFeld.actFeld, actFeld.actDatentyp, wert)
                                Case optionTyp.benutzer
                                    newAppl.setGlobalUserOption(actFeld.actRegAbschnitt, actFeld.actFeld, actFeld.actDatentyp, wert)
                                Case optionTyp.datenbankGlobal
                                    newAppl.setGlobalDbOption(actFeld.actRegAbschnitt, actFeld.actFeld, actFeld.actDatentyp, wert)
                                Case optionTyp.datenbankLokal
                                    newAppl.setLokalOption(actFeld.actRegAbschnitt, actFeld.actFeld, actFeld.actDatentyp, wert)
                            End Select
                        End If
                    End If
                Next
            End If


            If newAppl IsNot Nothing Then
                If actListeFeiertagsKalender IsNot Nothing Then
                    For Each item In actListeFeiertagsKalender
                        If item.isChecked Then
                            ' Items are keyed by their ID string, and both lists feed the same
                            ' collection.
                            actFeiertageFerien.Add(item.value, nzStr(item.value))
                        End If
                    Next
                End If

                If actListeFerienKalender IsNot Nothing Then
                    For Each item In actListeFerienKalender
                        If item.isChecked Then
                            actFeiertageFerien.Add(item.value, nzStr(item.value))
                        End If
                    Next
                End If

                ' The ID list goes into the same option that initFeiertagsFerienListen reads; with
                ' nothing checked, the collection is empty and that result is stored.
                ids = collectionToListe(actFeiertageFerien, ",")
                newAppl.setGlobalDbOption("Scheduler", "showHolidaysFrom", dbFeldTyp.typText, ids)
            End If

        Catch ex As Exception
            showError(ex, 0)
        End Try
    End Sub

    ''' <summary>
    ''' Prints the selected tab's content after scrolling its viewer to the top; every tab created
    ''' here wraps its content in a ClassScrollViewer, which the cast relies on.
    ''' </summary>
    Private Sub btnDrucken_Click() Handles btnDrucken.Click

        'Drucken
        Dim scroll As New ClassScrollViewer
        Dim t As Controls.TabItem

        Try
            t = CType(actTabControl.SelectedItem, Controls.TabItem)
            scroll = CType(t.Content, ClassScrollViewer)
            scroll.ScrollToTop()

            dokumentDrucken(scroll.Content)
        Catch ex As Exception
            showError(ex, 0)
        End Try

    End Sub

    ''' <summary>
    ''' Only reachable when a UI object was passed to the constructor, since the button is disabled
    ''' otherwise.
    ''' </summary>
    Private Sub btnHilfe_Click() Handles btnHilfe.Click
        Try
            openHelp(actApplikationUI.actApplikation.actApplHilfeDatei, "workplaceSettings")
        Catch ex As Exception
            showError(ex, 0)
        End Try

    End Sub

    ''' <summary>
    ''' Closes without saving, so actErg stays False.
    ''' </summary>
    Private Sub btnAbbruch_Click() Handles btnAbbruch.Click
        Try
            Close()
        Catch ex As Exception
            showError(ex, 0)
        End Try

    End Sub

    ''' <summary>
    ''' Adds the database-defined options for one store type. The type maps to a section name and
    ''' heading, Application_Preferences rows for the application list with IDSpeicherort equal to
    ''' the enum value are loaded by "sortierung", and each row becomes a field. An expander is
    ''' added only when rows exist. For example, benutzer selects IDSpeicherort=4 and section
    ''' "userAppOpts".
    ''' </summary>
    Private Sub applOptionenEinfügen(pan As Controls.StackPanel, typ As optionTyp)
        Dim line As String = ""
        Dim regAbschnitt As String = ""
        Dim exp As ClassExpander = Nothing
        Dim bezeichnung As String
        Dim regBezeichnung As String
        Dim datenTyp As dbFeldTyp
        Dim IDBefehl As ModulObjTypConst.typBefehl
        Dim standardwert As Object
        Dim sp As Controls.StackPanel = New Controls.StackPanel
        Dim liste As ClassDbRecordList
        Dim verschlüsselt As Boolean
        Dim bildIndex As String = ""

        Try
            ' Without an application there is no application list to filter on, so no options are
            ' added.
            If actApplikationUI.actApplikation Is Nothing Then Exit Sub

            Select Case typ
                Case optionTyp.allgemein
                    regAbschnitt = "localAppOpts"
                    line = "Lokale Applikations-Optionen"
                Case optionTyp.benutzer
                    regAbschnitt = "userAppOpts"
                    line = "Benutzerspezifische Applikations-Optionen"
                    bildIndex = "user1_preferences.ico"
                Case optionTyp.datenbankGlobal
                    regAbschnitt = "globalAppOpts"
                    line = "Globale Applikations-Optionen"
                    bildIndex = "202"
                Case optionTyp.datenbankLokal
                    regAbschnitt = "localDbAppOpts"
                    line = "Rechnerspezifische Applikations-Optionen"
            End Select

            Dim feldliste As String = "Bezeichnung,RegBezeichnung,Datentyp,IDBefehl,Standardwert,verschlüsselt"
            Dim filter As String = "IDApplikation IN (" & actApplikationUI.actApplikation.actApplListe() & ") AND IDSpeicherort=" & CInt(typ)
            liste = actApplikationUI.actApplikation.loadSystemRecords("Application_Preferences", feldliste, filter, "sortierung")
            If liste Is Nothing Then Exit Sub

            If liste.Count > 0 Then
                ' sp is replaced by the expander's new content panel, so the fields go into this
                ' section while the expander itself goes into pan.
                exp = getAbschnittExpander(actApplikationUI.actStyleset, line, bildIndex, sp)
                pan.Children.Add(exp)

                For Each datensatz As ClassDbRecord In liste
                    bezeichnung = nzStr(datensatz.getValue("Bezeichnung"))
                    regBezeichnung = nzStr(datensatz.getValue("RegBezeichnung"))
                    ' An empty registry name falls back to the display name, so that text becomes
                    ' the option key.
                    If regBezeichnung = "" Then regBezeichnung = bezeichnung
                    datenTyp = CType(datensatz.getValue("Datentyp"), dbFeldTyp)
                    IDBefehl = CType(datensatz.getValue("IDBefehl"), ModulObjTypConst.typBefehl)
                    standardwert = datensatz.getValue("Standardwert")
                    verschlüsselt = CBool(datensatz.getValue("verschlüsselt"))

                    ' adminRechtNotwendig is left at its default, so options defined here never
                    ' require admin rights.
                    newRegisterDatenfeld(typ, sp, bezeichnung, regAbschnitt, regBezeichnung, datenTyp, standardwert, IDBefehl, , verschlüsselt)
                Next

            End If

        Catch ex As Exception
            showError(ex, 0)
        End Try
    End Sub

    ''' <summary>
    ''' Accepts an empty value or a UNC path; any other value, such as a drive-letter path, is
    ''' rejected by setting abbruch after a message.
    ''' </summary>
    Private Sub actArchivPfad_checkWert(wert As Object, ByRef abbruch As Boolean) Handles actArchivPfad.checkWert

        Dim pfad As String

        Try
            pfad = nzStr(wert)
            If pfad <> "" AndAlso Not pfad.StartsWith("\\") Then
                aBMsgBox("Bitte wählen Sie den Archiv-Ordner über die Netzwerkumgebung aus (Pfad muss mit \\ beginnen)!")
                abbruch = True
            End If
        Catch ex As Exception
            showError(ex, 0)
        End Try
    End Sub

    ''' <summary>
    ''' Only a relative subfolder is allowed. A leading UNC prefix or a drive colon as the second
    ''' character is rejected. For example, "C:\Vorlagen" is rejected and "Briefe\Intern" is
    ''' accepted.
    ''' </summary>
    Private Sub actBriefvorlagenPfad_checkWert(wert As Object, ByRef abbruch As Boolean) Handles actBriefvorlagenPfad.checkWert

        Dim pfad As String

        Try
            pfad = nzStr(wert)

            If pfad <> "" AndAlso (pfad.StartsWith("\\") Or Mid(pfad, 2, 1) = ":") Then
                aBMsgBox("Bitte geben Sie für die Einzelbrief-Vorlagen keinen Pfad sondern nur einen Unterordner an!")
                abbruch = True
            End If
        Catch ex As Exception
            showError(ex, 0)
        End Try
    End Sub

    ''' <summary>
    ''' Same relative-subfolder rule as for the single-letter templates.
    ''' </summary>
    Private Sub actSerienbriefePfad_checkWert(wert As Object, ByRef abbruch As Boolean) Handles actSerienbriefePfad.checkWert

        Dim pfad As String

        Try
            pfad = nzStr(wert)

            If pfad <> "" AndAlso (pfad.StartsWith("\\") Or Mid(pfad, 2, 1) = ":") Then
                aBMsgBox("Bitte geben Sie für die Serienbrief-Vorlagen keinen Pfad sondern nur einen Unterordner an!")
                abbruch = True
            End If
        Catch ex As Exception
            showError(ex, 0)
        End Try
    End Sub

    ''' <summary>
    ''' Same relative-subfolder rule, applied to the query folder.
    ''' </summary>
    Private Sub actAbfragenPfad_checkWert(wert As Object, ByRef abbruch As Boolean) Handles actAbfragenPfad.checkWert

        Dim pfad As String

        Try
            pfad = nzStr(wert)

            If pfad <> "" AndAlso (pfad.StartsWith("\\") Or Mid(pfad, 2, 1) = ":") Then
                aBMsgBox("Bitte geben Sie für die Abfragen keinen Pfad sondern nur einen Unterordner an!")
                abbruch = True
            End If
        Catch ex As Exception
            showError(ex, 0)
        End Try
    End Sub

    ''' <summary>
    ''' A new driver makes the old address meaningless, so the address is cleared before its choices
    ''' are reloaded for the new line.
    ''' </summary>
    Private Sub actTapiTreiber_changedx() Handles actTapiTreiber.changedx
        Try
            actTapiAdresse.setValueX(Nothing)
            setTapiAdressen()
        Catch ex As Exception
            showError(ex, 0)
        End Try
    End Sub

    ''' <summary>
    ''' Keeps the area-code trimming option editable only while special-character removal is on, the
    ''' same rule used when the field was created.
    ''' </summary>
    Private Sub actTapiSonderzeichenLöschen_changedx() Handles actTapiSonderzeichenLöschen.changedx
        Try
            actTapiLandesVorwahlAbschneiden.setSchreibschutz(Not nzBool(actTapiSonderzeichenLöschen.getValueX))
        Catch ex As Exception
            showError(ex, 0)
        End Try
    End Sub

    ''' <summary>
    ''' Reconfigures the scanner fields for the new type. WIA gets the device-selection command,
    ''' with compression and program read-only. TWAIN gets the source list, with compression
    ''' editable and program read-only. Any other type makes the scanner field read-only and the
    ''' program editable. The scanner value is then cleared and the field rebuilt with initContent.
    ''' </summary>
    Private Sub actScannerTyp_changedx() Handles actScannerTyp.changedx
        Dim befehl As ClassBefehl
        Dim liste As ClassListeSource
        Dim schreibschutzWert As Boolean

        Try
            Select Case CType(actScannerTyp.actDatenUser, scannerEinstellungen)
                Case scannerEinstellungen.WIA
                    befehl = getBefehl(actApplikationUI.actApplikation, ModulObjTypConst.typBefehl.befehlTWAINDeviceWählen)
                    liste = Nothing
                    schreibschutzWert = False
                    actKomrimierungsrate.actFormatierung.actSchreibschutz = True
                    actScanProgramm.actFormatierung.actSchreibschutz = True
                Case scannerEinstellungen.TWAIN
                    befehl = getBefehl(actApplikationUI.actApplikation, ModulObjTypConst.typBefehl.befehlKeiner)
                    liste = getTwainTreiberListe()
                    schreibschutzWert = False
                    actKomrimierungsrate.actFormatierung.actSchreibschutz = False
                    actScanProgramm.actFormatierung.actSchreibschutz = True
                Case Else
                    befehl = getBefehl(actApplikationUI.actApplikation, ModulObjTypConst.typBefehl.befehlKeiner)
                    liste = Nothing
                    schreibschutzWert = True
                    actKomrimierungsrate.actFormatierung.actSchreibschutz = True
                    actScanProgramm.actFormatierung.actSchreibschutz = False
            End Select

            ' The old value belongs to the previous interface, so it is cleared before the new
            ' command and list are applied.
            actScanner.setValueX(Nothing)

            actScanner.actFormatierung.actBefehl = befehl
            actScanner.actFormatierung.actSchreibschutz = schreibschutzWert
            If liste Is Nothing Then
                actScanner.actFormatierung.actAuswahllisteDef = Nothing
            Else
                actScanner.actFormatierung.actAuswahllisteDef = New ClassAuswahllisteDef(liste)
            End If
            ' Rebuilds the field's content so the changed command, list and read-only state become
            ' visible.
            actScanner.initContent()
        Catch ex As Exception
            showError(ex, 0)
        End Try
    End Sub

    Private Sub FormularEinstellungen_SizeChanged(sender As Object, e As SizeChangedEventArgs) Handles Me.SizeChanged
        Try
            ' Size changes that arrive before the window has loaded are ignored; the first layout
            ' pass runs from ContentRendered.
            If Not IsLoaded Then Exit Sub

            updateBreiteBezeichnung()
        Catch ex As Exception
            showError(ex, 0)
        End Try

    End Sub

    ''' <summary>
    ''' Asks for confirmation with No as the default. On No, the change is rejected and the field is
    ''' reset to its actDatenUser value.
    ''' </summary>
    Private Sub actScanOrdner_checkWert(wert As Object, ByRef abbruch As Boolean) Handles actScanOrdner.checkWert

        Try
            If aBMsgBoxX("ACHTUNG! Der Inhalt des gewählten Scan-Ordners wird beim nächsten Scan-Vorgang komplett gelöscht. Wollen Sie den Ordner dennoch übernehmen?", MessageBoxButton.YesNo, MessageBoxResult.No) = MessageBoxResult.No Then
                abbruch = True
                actScanOrdner.setValueX(actScanOrdner.actDatenUser)
            End If
        Catch ex As Exception
            showError(ex, 0)
        End Try

    End Sub
End Class
