' Drives a setup window that installs or updates a program folder and a SQL Server data folder,
' then records the result in options, the licence file and the databases. The constructor reads
' stored options and fills both path boxes; enableProgram and enableDatenordner turn the existence
' of each folder into the install type shown in two combo boxes, which getInstallProgrammTyp and
' getInstallDatabaseTyp later read back. installationStarten runs the whole install in a fixed
' order inside one Try and leaves by Exit Try at the first failed step, while its Finally closes
' connections, restarts a stopped service and may launch a start file. saveOptions and
' checkSQLServer are helpers of that sequence, and the demo-data button replaces the content of an
' existing data folder on its own path. Option Compare Text makes every string comparison and
' Select Case in this class case-insensitive.
Option Compare Text

Imports System.Windows
Imports System.Windows.Controls
Imports dalteVio
Imports elteTra

Partial Public Class FormularMain


    'Konstanten:
    Private Const ICON_FLAG_GERMANY As String = "flag_germany.ico"
    ''' <summary>
    ''' File names handed to getIcon by comboBoxSprache_SelectionChanged; only the languages Deutsch
    ''' and English are given a flag.
    ''' </summary>
    Private Const ICON_FLAG_GREAT_BRITAIN As String = "flag_great_britain.ico"


    'Declarations:
    Private actLizenz As ClassLizenz
    ''' <summary>
    ''' Install source; isInternetDownload decides whether it stands for a download, in which case
    ''' the path box shows the word Internet while this field keeps the raw value.
    ''' </summary>
    Private actSourceOrdner As String
    ''' <summary>
    ''' Proxy passed on to the SQL installation check, the archive installer, the demo-data download
    ''' and the system components form.
    ''' </summary>
    Private actProxy As System.Net.IWebProxy
    ''' <summary>
    ''' Setup database passed to markArchives, installArchives and ClassApplDef.load, so every
    ''' install step reads its file and application data from it.
    ''' </summary>
    Private actSetupDatabase As ClassDatenbank


    'Konstruktor:
    Public Sub New(ByVal proxy As System.Net.IWebProxy, ByVal setupDatabase As ClassDatenbank, ByVal lizenz As ClassLizenz, ByVal programmOrdner As String, ByVal datenOrdner As String, ByVal sourceOrdner As String)

        ' Any exception while building the window is reported by showError, and the window still
        ' opens with whatever had been filled in before the failure.
        Try

            'This call is required by the designer.
            Me.InitializeComponent()
            ' Called with the same key and True here, and with False in the Closed handler.
            Call ModulWindow.checkWindowSize(Me, "valraNorSetupFX", True, False, 0)

            'Parameter merken:
            Me.actLizenz = lizenz
            Me.actSetupDatabase = setupDatabase
            Me.actProxy = proxy

            Me.actSourceOrdner = sourceOrdner

            'Formular anpassen:
            Me.Title = prgTitle

            ' The stored language is a 0-based combo index, 0 when no option exists; setting it
            ' raises comboBoxSprache_SelectionChanged when the index changes, which shows the flag
            ' and enables Next.
            Me.comboBoxSprache.SelectedIndex = nzInt(actOptionsAllgemein.getOption("System", "Language", dbFeldTyp.typLong, 0)) 'Sprache sofort anpassen 
            Me.optionVorlagenNichtKopieren.IsChecked = CBool(actOptionsAllgemein.getOption("System", "DontCopyTemplates", dbFeldTyp.typJaNein, False))
            Me.optionOpenBlog.IsChecked = CBool(actOptionsAllgemein.getOption("System", "showBlog", dbFeldTyp.typJaNein, True))

            'Standartpfade anzeigen:
            If isInternetDownload(Me.actSourceOrdner) Then
                ' Only the display reads Internet; installationStarten still works with the raw
                ' value in actSourceOrdner.
                Me.txtSourceOrdner.Text = "Internet"
            Else
                Me.txtSourceOrdner.Text = Me.actSourceOrdner
            End If

            ' Both calls also choose the install type for each folder, and enableDatenordner reads
            ' actLizenz, so they must run after the licence has been stored above.
            Call enableProgram(programmOrdner)
            Call enableDatenordner(datenOrdner)

        Catch ex As Exception
            Call showError(ex, 0, "")
        End Try

    End Sub

    'Initialisiert:
    Private Sub FormularInstallation_Closed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Closed

        Try
            ' Only these two check boxes are stored on close; the language is stored by
            ' saveOptions and only when an install reaches that step.
            Call actOptionsAllgemein.setOption("System", "DontCopyTemplates", dbFeldTyp.typJaNein, Me.optionVorlagenNichtKopieren.IsChecked)
            Call actOptionsAllgemein.setOption("System", "showBlog", dbFeldTyp.typJaNein, Me.optionOpenBlog.IsChecked)
            Call ModulWindow.checkWindowSize(Me, "valraNorSetupFX", False, False, 0)
        Catch ex As Exception
            Call showError(ex, 0, "")
        End Try

    End Sub


    'Setup:
    Private Sub saveOptions(ByVal programmOrdner As String, ByVal typProgramm As ModulSetup.installTyp, ByVal typDatabase As ModulSetup.installTyp, ByVal datenOrdner As String, ByVal datenordnertyp As ModulDatenordnerPfad.typDatenordnerpfad, ByVal demoMailAdresse As String)

        ' Set to today plus 28 days; this value is written into the nextUpdate field of the
        ' program database.
        Dim oneYear As Date
        Dim programmDatenbank As ClassDatenbank = Nothing
        Dim updateRecordset As ClassRecordset = Nothing

        Try

            oneYear = Today.AddDays(28)

            Call actOptionsAllgemein.setOption("System", "Language", dbFeldTyp.typLong, Me.comboBoxSprache.SelectedIndex) 'Sprache auch allgemein für alle Setup-Programme speichern 

            Dim section As String = "Setup"
            ' The program folder is remembered only for a new program install; an update leaves
            ' the stored folder as it was.
            If typProgramm = ModulSetup.installTyp.installNew Then
                Call actOptionsAllgemein.setOption(section, "Programm-Verzeichnis", dbFeldTyp.typText, programmOrdner)
            End If

            ' The setDataPath command-line option gates the whole Select Case: when it is absent
            ' (empty) or 1 the data folder may be registered, any other value skips registration.
            Dim rPath As String = ModulOptions.getOption(getCmdLine(), "setDataPath")
            If rPath = "" Or rPath = "1" Then
                'Datenordner-Pfad bei Autostart und Setup aus dem Downloadordner nur automatisch eintragen, wenn es noch keine Ordner gibt. (Siehe auch ModulMain)
                Select Case datenordnertyp
                    ' This branch has no statements, so for this folder type the folder list and
                    ' last data folder are left untouched here.
                    Case ModulDatenordnerPfad.typDatenordnerpfad.vollversionRemote 'Teilnehmerlizenz mit Pfaden aus Ordner-Liste eintragen, wenn es noch keine Ordner gibt
                    Case ModulDatenordnerPfad.typDatenordnerpfad.datenpfadLokal 'Eigentümerlizenz
                        ' The local data folder becomes the last used folder and is added to the
                        ' saved folder list.
                        Dim pfad As New ClassDatenOrdnerPfad(datenOrdner)
                        Call setLastDatenordner(pfad)
                        Call loadVerzeichnisliste.insertAndSaveVerzeichnisListe(pfad)
                    Case ModulDatenordnerPfad.typDatenordnerpfad.demoRemote 'Online-Demo
                        ' The remote demo folder is built from the fixed name Online-Demo and the
                        ' licence mail address.
                        Dim newD As New ClassDatenOrdnerPfad("Online-Demo", demoMailAdresse)
                        Call setLastDatenordner(newD)
                        Call loadVerzeichnisliste.insertAndSaveVerzeichnisListe(newD)
                End Select
            End If

            'Update-Tag bei Lizensierung und Update setzen, sodass das Update noch serhoben werden kann.
            programmDatenbank = New ClassOleDbDatenbank(getTimeoutSec, programmOrdner & "\aBProgram.mdb", "", "", kennwortAnpassen("{database-password}"), "", ModulDbVerbindungen.oleTyp.oleAccess, False, False, "")
            ' A failed open of the database or recordset leaves quietly through Exit Try without a
            ' message; Finally still closes whatever was created.
            If programmDatenbank.open() = False Then Exit Try
            Dim sql As String = "SELECT * FROM Info"
            updateRecordset = programmDatenbank.createRst(sql, True)
            If updateRecordset.open() = False Then Exit Try

            ' Only the first row of Info (getRow is called with 1) gets the new nextUpdate; an
            ' empty table is left unchanged.
            If updateRecordset.count > 0 Then
                Dim updateRow As ClassRow = updateRecordset.getRow(1)
                Call updateRow.setValue("nextUpdate", oneYear)
                Call updateRow.update()
            End If

        Catch ex As Exception
            Call showError(ex, 0, "")
        Finally
            ' The recordset is closed before the database it belongs to.
            If updateRecordset IsNot Nothing Then Call updateRecordset.close()
            If programmDatenbank IsNot Nothing Then Call programmDatenbank.close() 'Typ Access: Nicht unbeding konvertieren ...
        End Try


    End Sub

    Private Function getInstallProgrammTyp() As ModulSetup.installTyp

        Dim retTyp As ModulSetup.installTyp = ModulSetup.installTyp.keineAktion

        Try
            ' The combo index is converted directly to the enum, so the order of the combo items
            ' must match the enum values; enableProgram sets index 0 or 1 depending on whether the
            ' folder exists.
            retTyp = comboboxProgrammTyp.SelectedIndex
        Catch ex As Exception
            Call showError(ex, 0, "")
        End Try

        Return retTyp

    End Function

    Private Function getInstallDatabaseTyp() As ModulSetup.installTyp

        Dim retTyp As ModulSetup.installTyp = ModulSetup.installTyp.keineAktion

        Try
            ' For an only-remote licence this always returns keineAktion, so installationStarten
            ' skips every data-folder and SQL database step for it.
            If actLizenz.actOnlyRemote = False Then retTyp = comboboxDatenTyp.SelectedIndex
        Catch ex As Exception
            Call showError(ex, 0, "")
        End Try

        Return retTyp

    End Function


    'Handles:
    Private Sub btnExit_Click(sender As Object, e As RoutedEventArgs) Handles btnExit.Click

        Try
            ' Closing raises the Closed event, which stores the two check box options.
            Call Me.Close()
        Catch ex As Exception
            Call showError(ex, 0, "")
        End Try

    End Sub

    Private Sub btnProgrammOrdner_Click(sender As Object, e As RoutedEventArgs) Handles btnProgrammOrdner.Click

        Dim ordner As String

        Try
            ordner = getFolder(Me, "Programm-Ordner auswählen ...", "")
            ' getFolder returns an empty string when no folder is chosen; the path box and install
            ' type then stay as they were.
            If ordner = "" Then Exit Try
            Call enableProgram(ordner)
        Catch ex As Exception
            Call showError(ex, 0, "")
        End Try

    End Sub

    Private Sub btnDatenOrdner_Click(sender As Object, e As RoutedEventArgs) Handles btnDatenOrdner.Click

        Dim ordner As String

        Try
            ordner = getFolder(Me, "Daten-Ordner auswählen ...", "")
            If ordner = "" Then Exit Try
            Call enableDatenordner(ordner)
        Catch ex As Exception
            Call showError(ex, 0, "")
        End Try

    End Sub

    Private Sub btnNext_Click(sender As Object, e As RoutedEventArgs) Handles btnNext.Click

        Try
            ' The Next button always runs the interactive mode; the success result is not used
            ' here.
            Call installationStarten(False)
        Catch ex As Exception
            Call showError(ex, 0, "")
        End Try

    End Sub

    ''' <summary>
    ''' Runs the complete install and returns True only when every step reaches the end of the Try.
    ''' With autoStart True a new install is refused, the backup and version questions are skipped,
    ''' and no start file is computed, so the window neither launches anything nor closes itself.
    ''' Every early exit leaves through Exit Try, so the Finally block always runs.
    ''' </summary>
    Public Function installationStarten(autoStart As Boolean) As Boolean
        Const userPara As String = ""
        Dim successfull As Boolean = False
        Dim channelFactoryClient As System.ServiceModel.DuplexChannelFactory(Of IServerInterfaceWebEx) = Nothing
        Dim sqlServer As ClassMSSqlServer = Nothing
        Dim db As ClassMSSQLDatenbank = Nothing
        Dim actFortschritt As ClassFortschritt = Nothing
        Dim sc As ServiceProcess.ServiceController = Nothing
        Dim sc2 As ServiceProcess.ServiceController = Nothing
        Dim startDatei As String = ""
        Try

            ' Called only for its side effect; the returned text is discarded.
            Call kennwortAnpassen("{database-password}")

            'Parameter:

            Dim prgPfad As String = Me.txtProgrammOrdner.Text
            Dim datenPfad As String = Me.txtDatenOrdner.Text
            Dim installTypProgramm As ModulSetup.installTyp = Me.getInstallProgrammTyp
            Dim installTypDatenbank As ModulSetup.installTyp = Me.getInstallDatabaseTyp
            ' Templates can only be skipped when a database action is chosen; with keineAktion the
            ' flag is False regardless of the check box.
            Dim vorlagenNichtKopieren As Boolean = Me.optionVorlagenNichtKopieren.IsChecked And installTypDatenbank <> ModulSetup.installTyp.keineAktion

            ' Under autostart only updates may run, because a new install needs user input such as
            ' the SQL login dialog.
            If autoStart = True AndAlso (installTypProgramm = ModulSetup.installTyp.installNew OrElse installTypDatenbank = ModulSetup.installTyp.installNew) Then
                Call aBMsgBox("Eine automatische Neuinstallation ist nicht erlaubt!", "", "", "", False, MessageBoxImage.None, False)
                Exit Try
            End If

            Dim onlyDemoUpdate As Boolean
            ' A data folder counts as a demo update only when a database action is chosen,
            ' Prov.mdb or renriViks.mdb exists and aBDatabase.mdf does not. Such a folder then
            ' takes the new-install SQL path and imports the Access demo file. Once aBDatabase.mdf
            ' is copied, a rerun no longer qualifies.
            If installTypDatenbank = ModulSetup.installTyp.keineAktion Then onlyDemoUpdate = False Else onlyDemoUpdate = (existDatei(datenPfad & "\Prov.mdb") Or existDatei(datenPfad & "\renriViks.mdb")) And Not existDatei(datenPfad & "\aBDatabase.mdf")

            ' Paths and install types are validated before any progress display, network
            ' connection or service stop.
            If checkPfade(prgPfad, datenPfad, installTypProgramm, installTypDatenbank) = False Then Exit Try


            actFortschritt = New ClassFortschrittEx(Me.actStatusLabel, Me.actProgressBar, Me, 0)

            ' Example: an unlicensed copy installed from the internet gives True, an original
            ' licence gives False whatever the source.
            Dim isOnlineDemoDownload As Boolean = Not Me.actLizenz.actOriginal And (isInternetDownload(Me.actSourceOrdner) Or Me.actLizenz.actOnlyRemote)

            '1. Download-Ordner prüfen:
            Dim pcDialog As ClassServerInterfaceWebCallbacks = Nothing
            Dim serverInterface As IServerInterfaceWebEx = Nothing
            ' The connection is tried for an internet source or an only-remote licence; a failed
            ' connection aborts only for an online demo, otherwise serverInterface stays Nothing
            ' and later uses check for that.
            If isInternetDownload(Me.actSourceOrdner) Or Me.actLizenz.actOnlyRemote Then
                If actFortschritt.update(0, "Verbindung aufbauen ...", 0) = False Then Exit Try
                pcDialog = New ClassServerInterfaceWebCallbacks
                Dim fehlerAusgabe As Boolean = nzBool(actOptionsAllgemein.getOption("Setup", "Fehler-Ausgabe", dbFeldTyp.typJaNein, False))
                serverInterface = openRemoteClientTcp("login.example", 50002, "demo", "{demo-password}", "", pcDialog, channelFactoryClient, startUpdateTyp.keinUpdate, userPara, fehlerAusgabe)
                If serverInterface Is Nothing And isOnlineDemoDownload Then
                    Call aBMsgBox("Die Installation kann momentan aus technischen Gründen nicht durchgeführt werden. Setzen Sie sich bitte mit dem Hersteller in Verbindung!", "", "", "", False, MessageBoxImage.None, False)
                    Exit Try
                End If
            End If

            Dim neueAnmeldedaten As ClassDbRecord = Nothing
            Dim demoDatenordnerPfad As String = ""
            Dim machDemo As Boolean = False

            'Demo-Anwender registrieren
            If isOnlineDemoDownload = True Then
                ' isOnlineDemoDownload implies the connection branch above ran and that a missing
                ' interface already left the method, so serverInterface is set here.
                demoDatenordnerPfad = getDemoDatenordnerPfad(Me.actLizenz.acteMail)
                Call serverInterface.checkExistDemoUserOrdner(Me.actLizenz.acteMail, demoDatenordnerPfad, False, neueAnmeldedaten, Me.actLizenz.actOnlyRemote)
                If neueAnmeldedaten Is Nothing Then Exit Try

                ' The contact form edits the record returned by the server; a Nothing result from
                ' the form ends the install.
                Dim kontaktFormular As New FormularKontaktdaten(neueAnmeldedaten)
                Call openForm(kontaktFormular, Me, True)
                neueAnmeldedaten = kontaktFormular.actRecord

                If neueAnmeldedaten Is Nothing Then Exit Try

                Call neueAnmeldedaten.setValue("OnlineDemo", Me.actLizenz.actOnlyRemote, True)
                Call neueAnmeldedaten.setValue("IDApplication", Me.actLizenz.actIDApplikation, True)

                ' Only the remote demo gets the server-side data folder path written into the
                ' registration.
                If Me.actLizenz.actOnlyRemote = True Then Call neueAnmeldedaten.setValue("Datenordner", demoDatenordnerPfad, True)

                ' Bereits_vorhanden falls through with machDemo False, so an already registered
                ' user skips demo folder creation; machDemo becomes True only for a successful
                ' registration of an only-remote licence.
                Select Case serverInterface.registerDemoUser(neueAnmeldedaten)
                    Case serverAktionErgebnis.Fehler : Call aBMsgBox("Die Registrierung ist fehlgeschlagen. Setzen Sie sich mit dem Hersteller in Verbindung!", "", "", "", False, MessageBoxImage.None, False) : Exit Try
                    Case serverAktionErgebnis.Bereits_vorhanden
                    Case serverAktionErgebnis.Erfolgreich : machDemo = Me.actLizenz.actOnlyRemote
                End Select

            End If

            'SQL: Installieren, prüfen und für Bestandsdatenbank anmelden
            Dim sqlSucher As String = ""
            Dim sqlName As String = ""
            Dim sqlBenutzer As Boolean = False
            ' SQL Server is checked for a new database and for a demo update; if that check fails
            ' the install ends, and when a restart is needed a RunOnce value built by
            ' getAutostartEintrag from both paths and the licence numbers is written first.
            If installTypDatenbank = ModulSetup.installTyp.installNew Or onlyDemoUpdate = True Then
                If checkSqlInstallation(Me, Me.actProxy, Me.actSourceOrdner, Me.actLizenz, actFortschritt, sqlSucher, sqlName, sqlBenutzer) = False Then
                    If checkNeustartNotwendig() = True Then Call setRegkeyAutostart(Microsoft.Win32.Registry.CurrentUser, "RunOnce", "aBSetup", getAutostartEintrag(prgPfad, datenPfad, Me.actLizenz.actKundennummer, Me.actLizenz.actSeriennummer), False)
                    Exit Try
                End If
            End If

            'Services stoppen:
            If installTypProgramm <> ModulSetup.installTyp.keineAktion Then
                Call actFortschritt.update(0, "aBServer-Dienst beenden ...", 0)
                ' The server service is stopped only when the program folder is touched; if
                ' stopping fails, nothing has been copied yet.
                Dim serverService As New ClassServiceEinstellungen
                Call serverService.loadServerSicherheit()
                If stopService(serverService.actServiceName, prgPfad, sc) = False Then Exit Try
            End If

            Dim checkEinloggungen As Ini.IniErgebnis = Ini.IniErgebnis.iOK
            Dim eingeloggteRechner As String = ""

            'Einloggungen prüfen:
            Call actFortschritt.update(0, "Rechner-Einloggungen überprüfen ...", 0)
            ' Logins are checked only for a program update: after a 2 second wait, missing
            ' exclusive access to aBProgram.ldb aborts and lists the logged-in computers,
            ' otherwise the login records are reset.
            If installTypProgramm = ModulSetup.installTyp.installUpdate Then
                Call ModulSonstiges.sleep(2) 'Wartet 2 Sekunden
                If checkExclusiv(prgPfad & "\aBProgram.ldb") = False Then
                    checkEinloggungen = Ini.IniErgebnis.iError
                    eingeloggteRechner = getEingeloggteRechner(prgPfad)
                End If

                Select Case checkEinloggungen
                    Case Ini.IniErgebnis.iError
                        Dim info As String = "Stellen Sie sicher, dass alle Anwender das Programm geschlossen haben."
                        If eingeloggteRechner <> "" Then info &= vbNewLine & "Folgende Computer sind zurzeit eingeloggt:" & vbNewLine & eingeloggteRechner
                        Call aBMsgBox(info, "", prgTitle, "", False, MessageBoxImage.None, False)
                        Exit Try

                    Case Ini.IniErgebnis.iOK
                        Call ModulSetup.resetLogins(prgPfad)

                End Select
            End If

            'Lizenz:
            Call actFortschritt.update(0, "Lizenz überprüfen ...", 0)
            ' Computed once before the licence checks so that every path that saves the licence,
            ' including the refusals below, uses the same value.
            Dim notDownloadbehindert As Integer = ModulLizenz.getResttageNeuaktivierung(Me.actLizenz, True)

            ' An original licence without active maintenance may not install from the internet or
            ' update a program; for an update the activation is still refreshed and the licence
            ' saved, e.g. to aBLicence7.liz for application ID 7, before the install stops.
            If Me.actLizenz.actOriginal And Not Me.actLizenz.hatAktiveWartung And (isInternetDownload(Me.actSourceOrdner) Or installTypProgramm = ModulSetup.installTyp.installUpdate) Then
                Call aBMsgBox("Das Online-Update ist nur für lizenzierte Kunden mit Servicevertrag möglich!", "", "", "", False, MessageBoxImage.None, False)
                If installTypProgramm = ModulSetup.installTyp.installUpdate Then
                    Call Me.actLizenz.updateAktivierung(notDownloadbehindert)
                    Call Me.actLizenz.saveLizenz(prgPfad & "\aBLicence" & Me.actLizenz.actIDApplikation & ".liz")
                End If
                Exit Try
            End If

            Dim error1 As String = ""

            ' The error text is shown only when checkLizenzDaten filled it; a program update again
            ' refreshes and saves the licence before stopping.
            If Me.actLizenz.checkLizenzDaten(userPara, startUpdateTyp.keinUpdate, error1, isInternetDownload(Me.actSourceOrdner), True) = False Then
                If error1 <> "" Then Call aBMsgBox(error1, "", "", "", False, MessageBoxImage.None, False)
                If installTypProgramm = ModulSetup.installTyp.installUpdate Then
                    Call Me.actLizenz.updateAktivierung(notDownloadbehindert)
                    Call Me.actLizenz.saveLizenz(prgPfad & "\aBLicence" & Me.actLizenz.actIDApplikation & ".liz")
                End If
                Exit Try
            End If

            ' The update log is sent only for an original licence with a live server connection.
            If actLizenz.actOriginal = True AndAlso Not serverInterface Is Nothing Then
                Dim produktArt As Integer = CInt(Me.actLizenz.getProduktArt)
                Call serverInterface.saveUpdateLog(Me.actLizenz.actKundennummer, Me.actLizenz.actSeriennummer, Me.actLizenz.actIDApplikation, produktArt, getRechnerNameFromPfad(prgPfad))
            End If

            ' The backup warning appears only for an interactive database update; Cancel stops
            ' before any file is marked or copied.
            If installTypDatenbank = ModulSetup.installTyp.installUpdate And autoStart = False Then
                Dim mbResult As MessageBoxResult = aBMsgBoxX("Stellen Sie unbedingt sicher, dass eine aktuelle externe Datensicherung des Programm- und insbesondere des Daten-Ordners '{Info1}' vorhanden ist und dass das Programm auf allen Arbeitsplätzen geschlossen ist!", MessageBoxButton.OKCancel, MessageBoxResult.OK, "", datenPfad, "", "", False, MessageBoxImage.None, False)
                If mbResult = Windows.MessageBoxResult.Cancel Then Exit Try
            End If

            Call actFortschritt.update(0, "Applikations-Daten ermitteln ...", 0)
            Dim applDefinition As New ClassApplDef
            ' The application definition supplies the help file, application list and display name
            ' used by later steps.
            If applDefinition.load(Me.actLizenz.actIDApplikation, Me.actSetupDatabase) = False Then Exit Try

            Dim sqlAnmeldung As ClassAnmeldung = Nothing

            If installTypDatenbank <> ModulSetup.installTyp.keineAktion Then

                Call actFortschritt.update(0, "Verbindung zum SQL-Server herstellen ...", 0)

                sqlAnmeldung = New ClassAnmeldung

                ' For a new database or demo update the server name is the local PC name plus the
                ' found instance, e.g. PC01 with an empty sqlSucher gives PC01\valranor2008.
                If installTypDatenbank = ModulSetup.installTyp.installNew Or onlyDemoUpdate = True Then

                    If sqlSucher = "" Then sqlSucher = "valranor2008"
                    Call sqlAnmeldung.loadPara(New ClassParameter("", ""), "anmeldung", datenPfad, getDefaultBackupPfad(datenPfad), getPcName & "\" & sqlSucher, sqlName)

                    If sqlBenutzer = False Then
                        ' The login dialog is shown unless checkSqlInstallation reported
                        ' sqlBenutzer; cancelling it ends the install.
                        If velreLio.ModulDialoge.editSqlAnmeldung(Me, sqlAnmeldung, applDefinition.actHilfeDatei, False, False, False) = False Then Exit Try
                    End If

                    ' True makes checkSQLServer reject a database name that already exists, so a
                    ' new install never reuses an existing database.
                    If checkSQLServer(sqlAnmeldung, applDefinition, True, sqlServer) = False Then Exit Try

                Else

                    ' An existing data folder must carry its SQL login in aBOptions.ini; without
                    ' it the update stops.
                    sqlAnmeldung = loadAnmeldung(datenPfad, getPcName, "aBOptions.ini", True)
                    If sqlAnmeldung Is Nothing Then Exit Try

                    If checkSQLServer(sqlAnmeldung, applDefinition, False, sqlServer) = False Then Exit Try

                    If autoStart = False Then

                        ' The version questions appear only in interactive mode and only when the
                        ' database is already attached.
                        If isConnectDatabase(sqlServer, sqlAnmeldung.actDatenbank) = True Then

                            Dim infoRecord As ClassDbRecord = Nothing

                            ' The database name is bracket-quoted with every ] doubled, e.g. a]b
                            ' becomes [a]]b].dbo.Info, so any name forms a valid three-part table
                            ' name.
                            If sqlServer.loadRecordSel(infoRecord, "[" & Replace(sqlAnmeldung.actDatenbank, "]", "]]") & "].dbo.Info", "", "*", True, "") = False Then Exit Try

                            If infoRecord IsNot Nothing Then

                                Dim dateValue As Nullable(Of Date)
                                Dim db_versionNew As Date = New Date(2013, 12, 10)

                                dateValue = infoRecord.getValue("database_version", True)
                                ' A missing database_version counts as older than the threshold
                                ' and also triggers the question; No ends the install.
                                If dateValue.HasValue = False OrElse dateValue.Value < db_versionNew Then
                                    Dim mbResult As MessageBoxResult = aBMsgBoxX("Nach der Installation dieses Updates ist die alte Version brimeVex 14.0 mit diesem Daten-Ordner nicht mehr lauffähig.{Info1}Soll das Update durchgeführt werden?", MessageBoxButton.YesNo, MessageBoxResult.Yes, "", vbNewLine & vbNewLine, "", "", False, MessageBoxImage.Exclamation, False)
                                    If mbResult = Windows.MessageBoxResult.No Then Exit Try
                                End If

                                ' The same check is repeated for object_version against a later
                                ' threshold, asking about the index rebuild.
                                db_versionNew = New Date(2015, 12, 8)

                                dateValue = infoRecord.getValue("object_version", True)
                                If dateValue.HasValue = False OrElse dateValue.Value < db_versionNew Then
                                    Dim mbResult As MessageBoxResult = aBMsgBoxX("Bei dieser Installation werden in einigen Tabellen Indizes zur Performance-Verbesserung nachgepflegt. Je nach Datenmenge kann das einige Zeit dauern.{Info1}Soll das Update durchgeführt werden?", MessageBoxButton.YesNo, MessageBoxResult.Yes, "", vbNewLine & vbNewLine, "", "", False, MessageBoxImage.Exclamation, False)
                                    If mbResult = Windows.MessageBoxResult.No Then Exit Try
                                End If

                            End If

                        End If

                    End If

                End If

            End If

            Call actFortschritt.update(0, "Installations-Dateien bestimmen ...", 0)
            Dim actFileCount As Integer = 0
            ' markArchives chooses the files for the chosen install types and returns their count,
            ' which sets the progress range before installArchives extracts them.
            If ModulSetup.markArchives(Me.actSetupDatabase, prgPfad, datenPfad, installTypProgramm, installTypDatenbank, applDefinition, vorlagenNichtKopieren, actFileCount, Me.actLizenz.actKundennummer, actFortschritt) = False Then Exit Try

            Call actFortschritt.setCount(actFileCount)
            If ModulSetup.installArchives(Me.actProxy, Me.actSetupDatabase, Me.actSourceOrdner, getOrdnerTrennzeichen(Me.actSourceOrdner), prgPfad, datenPfad, actFortschritt) = False Then Exit Try

            If installTypDatenbank = ModulSetup.installTyp.installNew Or onlyDemoUpdate = True Then
                'Im neuen Datenbank-Verzeichnis das Template-MD-File anlegen:
                If dateiKopieren(datenPfad & "\aBDatabaseInit.mdf", datenPfad & "\aBDatabase.mdf", False, False, False) = False Then Exit Try
                If dateiKopieren(datenPfad & "\aBDatabaseInit.ldf", datenPfad & "\aBDatabase.ldf", False, False, False) = False Then Exit Try
            End If

            Call actFortschritt.update(0, "SQL-Anmeldedaten speichern ...", 0)

            If (installTypDatenbank = ModulSetup.installTyp.installNew Or onlyDemoUpdate = True) Then
                ' The login is written only for a new database or demo update; an ordinary update
                ' already read it from this file.
                If sqlAnmeldung.saveAnmeldung(datenPfad, "aBOptions.ini") = False Then Exit Try
            End If

            Call actFortschritt.update(0, "Lizenz speichern ...", 0)
            ' Every run that reaches this point refreshes the activation and writes the licence
            ' file; a failed write ends the install.
            Call Me.actLizenz.updateAktivierung(notDownloadbehindert)
            If Me.actLizenz.saveLizenz(prgPfad & "\aBLicence" & Me.actLizenz.actIDApplikation & ".liz") = False Then Exit Try

            If installTypProgramm = ModulSetup.installTyp.installNew Then
                'Programm-Verknüpfung:
                Call actFortschritt.update(0, "Verknüpfungen anlegen ...", 0)
                ' Links are created only for a new program install; an update instead removes old
                ' JS files and a leftover file in the program folder.
                Call ModulClientSetup.installLinks(Me.optionAllUsers.IsChecked, prgPfad, datenPfad, applDefinition, True, applDefinition.actBezeichnung)
            Else
                Call ModulSetup.alteJSDateienLöschen(prgPfad)
                Call teamviewerDateiLöschen(prgPfad)
            End If

            ' For a fresh remote demo the activation code mailed by the server must be entered; an
            ' empty entry ends the install before the demo folder is created on the server.
            If machDemo = True Then

                Dim freischaltCode As String = aBInputBoxX("Der Demo-Zugang wurde erfolgreich eingerichtet und der Freischaltcode per E-Mail an '" & Me.actLizenz.acteMail & "' versendet. Bitte tragen Sie diesen hier ein und fahren mit OK fort.", "Freischaltcode", "", -1, -1)
                If freischaltCode = "" Then Exit Try

                Call actFortschritt.update(0, "Online-Demo-Datenordner anlegen ...", 0)
                'Datenordner anlegen:
                If serverInterface.initDemoUserOrdner(Me.actLizenz.acteMail, demoDatenordnerPfad, Me.actLizenz.actIDApplikation, freischaltCode) = False Then Exit Try

            Else

                ' Local database handling runs only when a database action was chosen, and never
                ' for the remote demo branch above.
                If installTypDatenbank <> ModulSetup.installTyp.keineAktion Then

                    Call actFortschritt.update(0, "Datenbank anbinden ...", 0)

                    ' The database is attached from the server-side data path with file base
                    ' aBDatabase only when it is not attached yet.
                    If isConnectDatabase(sqlServer, sqlAnmeldung.actDatenbank) = False Then
                        Dim autoCloseNeueDatenbanken As Boolean = CBool(actOptionsAllgemein.getOption("Entwicklung", "autoCloseNeueDatenbanken", dbFeldTyp.typJaNein, False))
                        If connectDatabase(sqlServer, sqlAnmeldung.actDatenPfadServer, "aBDatabase", sqlAnmeldung.actDatenbank, autoCloseNeueDatenbanken, "", "") = False Then Exit Try
                    End If

                    ' CLR is switched on only if the server reports it off.
                    If sqlServer.checkClrEnabled = False Then
                        Call actFortschritt.update(0, "CLR-Option einschalten ...", 0)
                        Call sqlServer.enableClrEnabled(False, actFortschritt)
                    End If

                    ' The server connection is closed before a separate database connection is
                    ' opened for the update steps.
                    Call sqlServer.close() 'aBClasses.dll kann nicht in Datenbank benötigt werden

                    Call actFortschritt.update(0, "Datenbank-Optionen einstellen ...", 0)
                    ' The database connection uses a 3600 second timeout (60 * 60), allowing long
                    ' structure updates and imports.
                    db = New ClassMSSQLDatenbank(60 * 60, sqlAnmeldung.actServer, sqlAnmeldung.actDatenbank, sqlAnmeldung.actBenutzer, sqlAnmeldung.actKennwort, ModulDbVerbindungen.typAuthentifizierung.SqlServer)
                    If db.open() = False Then Exit Try

                    If ModulDatenbankUpdate.updateFelderSchweiz(db, Me.actLizenz) = False Then Exit Try

                    Dim licenceInfo As String = ""

                    Dim modulenEnabled As Boolean
                    Dim update As Date
                    Dim lastUpdate As Date
                    Dim nextUpdate As Date
                    Dim eMailDLLPfad As String = ""
                    Dim userList As String = ""
                    ' getApplikation fills the user list, module flag, update dates and mail DLL
                    ' path that the data-folder access object needs.
                    If getApplikation(db, licenceInfo, modulenEnabled, userList, update, lastUpdate, nextUpdate, eMailDLLPfad, True) = False Then Exit Try

                    'Objekte anlegen und Eingabedaten initialisieren:
                    Dim datenordnerZugriffServer As New ClassDatenordnerZugriffServer(db, datenPfad, applDefinition, sqlAnmeldung, userList, modulenEnabled, update, lastUpdate, nextUpdate, eMailDLLPfad)

                    ' A new database gets the IBAN option set, then the demo data is downloaded
                    ' into the temp setup folder and imported.
                    If installTypDatenbank = ModulSetup.installTyp.installNew Then

                        'Grundoptionen setzen:
                        Call datenordnerZugriffServer.doSetOption("Bankverbindungen\IBAN_berechnet", dbFeldTyp.typJaNein, True)

                        'Bestandsdaten laden
                        Dim demoImportOrdner As String = ""
                        If demoDatenLaden(actProxy, Me.actSourceOrdner, getTempSetupOrdner(), applDefinition.actIDApplikation, actFortschritt, demoImportOrdner) = False Then Exit Try
                        If exportImportDaten(db, demoImportOrdner, False, "Demo-Daten importieren", applDefinition.actApplListe, actFortschritt, True, False) = False Then Exit Try

                    Else

                        ' A demo update imports the Access demo file found in the data folder,
                        ' with the connection closed first as the existing comment explains.
                        If onlyDemoUpdate = True Then

                            Call db.close() 'Sonst geht die exportImportDaten-Funktion recht langsam wegen ständigen Handle-Wechslen ...
                            If exportImportDaten(db, datenPfad & gTriennung & gDemoAccessMDBFile, False, "Demo-Daten importieren", applDefinition.actApplListe, actFortschritt, True, False) = False Then Exit Try

                        Else

                            ' The question text is built from up to four parts; answering No ends
                            ' the install before any structure change.
                            Dim logMessage As String = "Update durchführen?" & vbNewLine & vbNewLine
                            If Me.actLizenz.actValraNor = True Then
                                logMessage &= "Im Rahmen des Updates auf brimeVex 20 wird derzeit die Anlage den Daten-Ordners ohne vorhandene brimeVex-Datenbank empfohlen. Damit ist ein Umzug des Daten-Ordners etwa auf einen externen Laptop einfacher möglich." & vbNewLine & vbNewLine
                            End If
                            If datenordnerZugriffServer.hasOldTemplates() = True Then logMessage &= "Ihre Templates im aktuellen Datenordner liegen nicht in einem Formate, das zur Archivierung geeignet ist. Wir empfehlen Ihnen, dass Sie Ihre eigenen Templates zunächst in der aktuellen Version speichern, bevor Sie weitere Änderungen daran vornehmen. Unsere Standard-Vorlagen werden jedoch im Rahmen des Updates gespeichert." & vbNewLine & vbNewLine
                            logMessage &= "Bei dieser Installation werden in einigen Tabellen Indizes zur Performance-Verbesserung nachgepflegt. Je nach Datenmenge kann das einige Zeit dauern." & vbNewLine & vbNewLine
                            If aBMsgBoxX(logMessage, MessageBoxButton.YesNo, MessageBoxResult.Yes) = MessageBoxResult.No Then Exit Try

                            'Datenbankstrukturen anpassen:
                            Call actFortschritt.update(0, "Datenbank-Struktur anpassen ...", 0)
                            ' The structure is updated before the templates, and updateVorlagen
                            ' receives the update date read by getApplikation.
                            If ModulDatenbankUpdate.updateDatabase(datenordnerZugriffServer, actFortschritt, Me.actLizenz, Me.actSourceOrdner, prgPfad) = False Then Exit Try

                            If updateVorlagen(datenordnerZugriffServer, actFortschritt, update) = False Then Exit Try

                        End If

                    End If

                    ' The licence information is written for all three database cases before the
                    ' connection is closed.
                    If ModulDatenbankUpdate.updateLicenceInformation(db, Me.actLizenz) = False Then Exit Try

                    Call db.close()

                End If

            End If

            Call actFortschritt.update(0, "Einstellungen speichern ...", 0)

            Dim datenordnertyp As ModulDatenordnerPfad.typDatenordnerpfad
            ' Only-remote with an original licence gives vollversionRemote, only-remote without
            ' one gives demoRemote, every other licence gives datenpfadLokal.
            If Me.actLizenz.actOnlyRemote = True Then
                If Me.actLizenz.actOriginal = True Then
                    datenordnertyp = ModulDatenordnerPfad.typDatenordnerpfad.vollversionRemote
                Else
                    datenordnertyp = ModulDatenordnerPfad.typDatenordnerpfad.demoRemote
                End If
            Else
                datenordnertyp = ModulDatenordnerPfad.typDatenordnerpfad.datenpfadLokal
            End If
            ' Options and folder registration are written only after all install steps succeeded.
            Call saveOptions(prgPfad, installTypProgramm, installTypDatenbank, datenPfad, datenordnertyp, Me.actLizenz.acteMail)

            'Wichtige Dlls registrieren:
            Call actFortschritt.update(0, "Systemeinstellungen prüfen ...", 0)
            Call wiaDllRegistrieren(prgPfad)

            Call checkBerechtigungJetEngineExcel()

            Call actFortschritt.reset()

            If autoStart = False Then Call checkFrameworkSqlServerProbleme(datenPfad, Me.actLizenz)

            ' An empty startDatei later means nothing is launched and the window stays open.
            If autoStart = False Then startDatei = getStartDatei(prgPfad, datenPfad, applDefinition.actBezeichnung, installTypProgramm, datenordnertyp, Me.optionOpenBlog.IsChecked, Me.actLizenz.acteMail)

            ' At the end of a successful run the RunOnce value named aBSetup is written again with
            ' an empty entry and the last flag True.
            Call setRegkeyAutostart(Microsoft.Win32.Registry.CurrentUser, "RunOnce", "aBSetup", "", True)

            ' The only place where the result becomes True; every Exit Try above leaves it False.
            successfull = True

        Catch ex As Exception
            Call showError(ex, 0, "")
            ' The failure mail is offered only for exceptions, not for steps that stopped through
            ' Exit Try.
            Call openMailSetupFehlgeschlagen("Installation fehlgeschlagen!", Me.actLizenz, "")
        Finally

            Try

                ' Errors while closing the channel are swallowed so the remaining cleanup still
                ' runs.
                If channelFactoryClient IsNot Nothing Then
                    Try
                        Call channelFactoryClient.Close()
                    Catch exEx As Exception
                        'Nichts tun ...
                    End Try
                End If

                If db IsNot Nothing Then Call db.close()
                If sqlServer IsNot Nothing Then Call sqlServer.close()

                If actFortschritt IsNot Nothing Then Call actFortschritt.update(0, "aBServer-Dienst starten ...", 0)
                ' Restarting the service here means a service stopped earlier is started again
                ' after any later abort or exception.
                If sc IsNot Nothing Then Call serviceStarten(sc)
                If sc2 IsNot Nothing Then Call serviceStarten(sc2)
                Call stopFortschritt(actFortschritt)

                If startDatei <> "" Then

                    ' For a download source with aBStartSetupFX running, the start file and
                    ' optional blog address are written to Setup.ini in the install folder instead
                    ' of being launched now.
                    If isInternetDownload(Me.actSourceOrdner) AndAlso Process.GetProcessesByName("aBStartSetupFX").Count > 0 Then
                        'Nach einem Neustart startet die Update-Datei, sobald aBStartSetupFX sich angemeldet hat ...
                        Dim paras As New ClassParameter("", "")
                        Call paras.setPara("Setup", "StartDatei", dbFeldTyp.typText, startDatei)
                        If Me.optionOpenBlog.IsChecked = True Then Call paras.setPara("Setup", "BlogURL", dbFeldTyp.typText, "http://blog.example/topics/update")
                        Call saveText(InstallPfad(True) & "\Setup.ini", paras.getParaString, True)

                    Else
                        Call Interaction.Shell(startDatei, AppWinStyle.MinimizedFocus, False, -1)
                        If Me.optionOpenBlog.IsChecked = True Then openDokumentShell("http://blog.example/topics/update", AppWinStyle.NormalFocus, "")
                    End If

                    ' The window closes itself only when a start file was computed.
                    Call Me.Close()

                End If

            Catch ex As Exception
                Call showError(ex, 0, "")
            End Try

        End Try

        Return successfull

    End Function

    ''' <summary>
    ''' Opens a server connection with the given login and returns True once it is open and, when
    ''' checkDatenbankVorhanden is True, the named database is not attached; the open server is
    ''' handed back through sqlServer.
    ''' </summary>
    Private Function checkSQLServer(ByVal sqlAnmeldung As ClassAnmeldung, ByVal applDef As ClassApplDef, ByVal checkDatenbankVorhanden As Boolean, ByRef sqlServer As ClassMSSqlServer) As Boolean

        Dim returnValue As Boolean = False

        Try

            ' Each pass builds a new server object from the current login, which the login dialog
            ' may have changed in the previous pass.
            Do

                sqlServer = New ClassMSSqlServer(getTimeoutSec, sqlAnmeldung.actServer, sqlAnmeldung.actBenutzer, sqlAnmeldung.actKennwort, ModulDbVerbindungen.typAuthentifizierung.SqlServer)
                If sqlServer.open = True Then

                    If checkDatenbankVorhanden = True AndAlso isConnectDatabase(sqlServer, sqlAnmeldung.actDatenbank) = True Then
                        Call aBMsgBox("Die in der SQL-Anmeldung angegebene Datenbank ist bereits vorhanden.", "", "", "", False, MessageBoxImage.None, False)
                        Call sqlServer.close()
                    Else
                        Exit Do
                    End If

                End If

                ' Reached when the connection failed or the database already exists; cancelling
                ' the dialog leaves through Exit Function with returnValue still False.
                If velreLio.ModulDialoge.editSqlAnmeldung(Me, sqlAnmeldung, applDef.actHilfeDatei, False, False, False) = False Then Exit Function

            Loop

            returnValue = True

        Catch ex As Exception
            Call showError(ex, 0, "")
        End Try

        Return returnValue

    End Function

    Private Sub enableDatenordner(ByVal datenOrdner As String)

        Try

            ' An only-remote licence has no local data folder: the path is cleared and the whole
            ' data group disabled.
            If Me.actLizenz.actOnlyRemote = True Then

                Me.txtDatenOrdner.Text = ""
                Me.actGroupDaten.IsEnabled = False

            Else

                Me.txtDatenOrdner.Text = datenOrdner

                ' An existing folder selects index 1, a missing one index 0; getInstallDatabaseTyp
                ' turns that index into the install type.
                If existOrdner(Me.txtDatenOrdner.Text) Then
                    Me.comboboxDatenTyp.SelectedIndex = 1
                Else
                    Me.comboboxDatenTyp.SelectedIndex = 0
                End If

            End If

        Catch ex As Exception
            Call showError(ex, 0, "")
        End Try

    End Sub

    Private Sub enableProgram(ByVal programmOrdner As String)

        Try

            Me.txtProgrammOrdner.Text = programmOrdner

            ' Same rule as for the data folder: index 1 for an existing program folder, index 0
            ' otherwise.
            If existOrdner(Me.txtProgrammOrdner.Text) Then
                Me.comboboxProgrammTyp.SelectedIndex = 1
            Else
                Me.comboboxProgrammTyp.SelectedIndex = 0
            End If

        Catch ex As Exception
            Call showError(ex, 0, "")
        End Try

    End Sub


    'Button-Events:
    Private Sub btnSystemKomponenten_Click(sender As Object, e As RoutedEventArgs) Handles btnSystemKomponenten.Click

        Try
            ' The system components form opens modally with the current program path from the text
            ' box.
            Call openForm(New FormularSystemKomponenten(Me.actProxy, Me.actSourceOrdner, Me.txtProgrammOrdner.Text, ModulMain.actHilfeDatei), Me, True)
        Catch ex As Exception
            Call showError(ex, 0, "")
        End Try

    End Sub

    Private Sub btnHelp_Click(sender As Object, e As RoutedEventArgs) Handles btnHelp.Click

        Try
            Call openHelp(InstallPfad(True) & "\" & ModulMain.actHilfeDatei, "")
        Catch ex As Exception
            Call showError(ex, 0, "")
        End Try

    End Sub

    Private Sub comboBoxSprache_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles comboBoxSprache.SelectionChanged

        Dim iconName As String = ""

        Try

            ' The selected item's content is read as text; an empty text hides the flag and
            ' disables Next.
            Dim actLanguage As String = nzStr(DirectCast(Me.comboBoxSprache.SelectedItem, System.Windows.Controls.ComboBoxItem).Content)
            Dim languageOK As Boolean = (actLanguage <> "")

            If languageOK = True Then
                Me.actImageLanguage.Visibility = Visibility.Visible
            Else
                Me.actImageLanguage.Visibility = Visibility.Hidden
            End If
            Me.btnNext.IsEnabled = languageOK

            ' Matching is case-insensitive under Option Compare Text; any other language leaves
            ' iconName empty when getIcon is called.
            Select Case actLanguage

                Case "Deutsch"
                    iconName = ICON_FLAG_GERMANY

                Case "English"
                    iconName = ICON_FLAG_GREAT_BRITAIN

            End Select

            Me.actImageLanguage.Source = getIcon(iconName)

        Catch ex As Exception
            Call showError(ex, 0, "")
        End Try

    End Sub

    Private Sub btnDemoDaten_Click(sender As Object, e As RoutedEventArgs) Handles btnDemoDaten.Click

        Dim actApplikation As ClassApplikationServer = Nothing
        Dim demoImportOrdner As String
        Dim prgPfad As String
        Dim actFortschritt As ClassFortschritt = Nothing
        Dim importOrdner As String = ""
        Dim datenbank As ClassDatenbank
        Dim newIDMasterBestand As String
        Dim irInfo As ClassDbRecord = Nothing

        Try

            demoImportOrdner = txtDatenOrdner.Text
            prgPfad = txtProgrammOrdner.Text

            ' Both folders must exist, as the demo import works on an existing data folder and
            ' program folder.
            If existOrdner(demoImportOrdner) = False Or existOrdner(prgPfad) = False Then
                Call aBMsgBox("Ungültiger Programm- bzw. Daten-Ordner", "", "", "", False, MessageBoxImage.None, False)
                Exit Try
            End If

            ' Two confirmations are required because the existing data is replaced irreversibly.
            If aBMsgBoxX("Sollen die vorhandenen Daten in '{Info1}' durch die Demo-Daten ersetzt werden?", MessageBoxButton.YesNo, MessageBoxResult.Yes, "", demoImportOrdner, "", "", False, MessageBoxImage.None, False) = Windows.MessageBoxResult.No Then Exit Try
            If aBMsgBoxX("Sollen die vorhandenen Daten in '{Info1}' wirklich unwiderruflich durch die Demo-Daten ersetzt werden?", MessageBoxButton.YesNo, MessageBoxResult.Yes, "", demoImportOrdner, "", "", False, MessageBoxImage.None, False) = Windows.MessageBoxResult.No Then Exit Try

            actFortschritt = New ClassFortschrittEx(Me.actStatusLabel, Me.actProgressBar, Me, 0)

            'Programm-Datenbank öffnen:
            actProgrammDatenbank = New ClassProgrammDatenbank(prgPfad)
            ' The program database is kept in the module-level actProgrammDatenbank and closed in
            ' Finally.
            If actProgrammDatenbank.open() = False Then Exit Try

            Dim demoImportPfad As New ClassDatenOrdnerPfad(demoImportOrdner)
            actApplikation = openApplikation(demoImportPfad, prgPfad, True, startUpdateTyp.keinUpdate, "", "", False, "", "", True, "")
            If actApplikation Is Nothing Then Exit Try

            'Sicherheitsfrage:
            If velreLio.ModulDevelop.loginEx(actApplikation, Me, "", "") = False Then Exit Try

            ' Only an administrator of the opened application may continue after logging in.
            If velreLio.ModulDevelop.checkAdmin(actApplikation, True) = False Then Exit Try

            ' The demo data is loaded into the temp setup folder, and importOrdner receives the
            ' path used for the import.
            If demoDatenLaden(Me.actProxy, Me.actSourceOrdner, getTempSetupOrdner(), actApplikation.actApplIDApplikation, actFortschritt, importOrdner) = False Then Exit Try

            datenbank = actApplikation.getDbDirekt

            'Swap oder Merge (liefert je nach Lizenz bereits lizenziertes Recordset zurück)
            If exportImportDaten(datenbank, importOrdner, False, "Demo-Daten importieren", actApplikation.actApplListe, actFortschritt, True, True) = False Then Exit Try

            If datenbank.loadRecordSel(irInfo, "Info", "", "*", True, "") = False Then Exit Try

            ' A missing Info record ends the method silently, without the success message.
            If irInfo Is Nothing Then Exit Try

            'Bestandsdaten verknüpfen:
            Dim newID As String = nzStr(irInfo.getValue("id_data", True))
            ' A master-bestand licence links the data to its own id_data; otherwise the link is
            ' cleared with an empty string.
            If actLizenz.actMasterBestand = False Then
                newIDMasterBestand = ""
            Else
                newIDMasterBestand = newID
            End If

            Call irInfo.setValue("IDMasterBestand", newIDMasterBestand, True)

            ' The Info record is written back using the ID column as key.
            If datenbank.update("Info", "ID", irInfo, dbFeldTyp.typText, False) = False Then Exit Try

            Call aBMsgBox("Die Demo-Daten wurden erfolgreich importiert.", "", "", "", False, MessageBoxImage.None, False)

        Catch ex As Exception
            Call showError(ex, 0, "")
        Finally
            ' The application is closed before the program database and the progress display.
            If actApplikation IsNot Nothing Then Call closeApplikation(actApplikation)
            If actProgrammDatenbank IsNot Nothing Then Call actProgrammDatenbank.close() 'Typ Access: Nicht unbeding konvertieren ...
            Call stopFortschritt(actFortschritt)
        End Try

    End Sub


End Class
