' Runs a setup program: it reads command-line switches, prepares a temporary setup database from
' the source's ProgramZipFiles folder, obtains a licence, picks program and data folders, and
' hands off to the main setup form. Main drives this path in a fixed order: proxy, then
' preparation, then database, then licence, then folder lookup, then installation. Each later step
' needs the result of the one before it. getLizenz gathers known customer and serial data and gets
' the licence either silently through downloadLizenz or through a licence form. The open
' ClassDatenbank is passed down to every helper and closed only in Main's Finally. Option Compare
' Text makes every = and <> string comparison in this module case-insensitive.
Option Compare Text

Imports elteTra
Imports dalteVio

Module ModulMain

    Public actHilfeDatei As String = "aBSetupManual.pdf"

    ''' <summary>
    ''' Windows Forms dialogs shown during setup need the single-threaded apartment on the entry
    ''' thread.
    ''' </summary>
    <STAThread()>
    Function Main() As Integer

        ' Starts as Nothing so the Finally block can tell whether a database was ever opened
        ' before closing it.
        Dim setupDatabase As ClassDatenbank = Nothing
        Dim tempOrdner As String

        Dim programmOrdner As String
        Dim licence As ClassLizenz
        Dim automatischeInstallation As Boolean
        Dim autostart As Boolean

        Dim appName, sourceOrdner, netzwerkOrdner As String
        ' Object because dLookup hands its result back through this ByRef argument; nzStr turns it
        ' into text later.
        Dim installFolder As Object = Nothing

        Dim signifikanterDatenOrdner As ClassDatenOrdnerPfad

        Dim ordnerTrenner As String
        ' Stays Nothing for local sources; only an internet source resolves a proxy.
        Dim proxy As Net.IWebProxy = Nothing

        ' The function result starts as the unknown error code, so every Exit Function below
        ' returns that code; only a completed run reaches the reassignment after installation.
        actErrorCode = errorCode.unknown
        main = CInt(actErrorCode)

        Try

            prgTitle = "valraNor! - Setup"

            ' autostart
            Dim cmdLine As String = getCmdLine()

            autostart = CBoolX(getOption(cmdLine, "autoStart"))

            Dim logFile As String = getOption(cmdLine, "logFile")
            ' Without a logFile switch the log name falls back to a fixed default, and the file
            ' always lives in the temporary setup folder.
            If logFile = "" Then logFile = "valraNor-Setup.log"
            actMeldung.setLogFile(getTempSetupOrdner & "\" & logFile, Not autostart, True)

            sourceOrdner = getOption(cmdLine, "Sourceordner")
            If sourceOrdner = "" Then
                ' An install location that already holds ProgramZipFiles is used as the source;
                ' otherwise the download folder is used.
                If existOrdner(InstallPfad() & "\ProgramZipFiles") Then
                    sourceOrdner = InstallPfad()
                Else
                    sourceOrdner = getDownloadOrdner()
                End If
            End If

            If isInternetDownload(sourceOrdner) Then
                ' When no proxy can be resolved for an internet source, setup stops with the
                ' unknown error code.
                If Not getHttpProxy("http://www.setup-vendor.example", proxy) Then Exit Function
            End If

            ' The separator is chosen for this particular source, so the ProgramZipFiles location
            ' built below matches the source's form.
            ordnerTrenner = getOrdnerTrennzeichen(sourceOrdner)

            ' temp_ordner
            tempOrdner = getTempSetupOrdner()

            ' setup-datenbank
            Dim frmVorbereitung As New FormularVorbereitung(proxy, sourceOrdner & ordnerTrenner & "ProgramZipFiles", tempOrdner)
            ' The preparation form is shown modelessly and then driven directly; getSetupDatabase
            ' reads from tempOrdner, so preparation must have succeeded first.
            frmVorbereitung.Show()

            If Not frmVorbereitung.startVorbereitung Then Exit Function

            setupDatabase = getSetupDatabase(tempOrdner)

            If setupDatabase Is Nothing Then Exit Function

            ' programmordner
            programmOrdner = getOption(Environment.CommandLine, "program_path")
            If programmOrdner = "" Then
                programmOrdner = nzStr(actOptionsAllgemein.getOption("Setup", "Programm-Verzeichnis", dbFeldTyp.typText, ""))
            End If

            ' Installation counts as automatic for an internet source, or when the install
            ' location holds no *.liz file and no licence_path switch was given; with And, both
            ' conditions on the right are always evaluated. The result is passed to getLizenz as
            ' isInternetLizenz.
            automatischeInstallation = isInternetDownload(sourceOrdner) OrElse
                                       (Dir(InstallPfad(True) & "\*.liz") = "" And
                                        getOption(Environment.CommandLine, "licence_path") = "")

            licence = ModulMain.getLizenz(setupDatabase, sourceOrdner, automatischeInstallation, autostart, tempOrdner, proxy, programmOrdner)
            If licence Is Nothing Then Exit Function

            ' datenordner
            If Not setupDatabase.dLookup("applications", "installFolder", licence.actIDApplikation, installFolder, Nothing, "ID") Then

                Exit Function
            End If

            appName = nzStr(installFolder)

            ' Example: appName "Demo" gives the program folder "c:\Demo Programm".
            If programmOrdner = "" Then programmOrdner = "c:\" & appName & " Programm"

            ' Remote-only licences get no local data folder at all.
            If licence.actOnlyRemote Then
                netzwerkOrdner = ""
            Else
                signifikanterDatenOrdner = ModulVerzeichnisListe.getDatenordnerCmdLine()
                ' Priority order: a data folder from the command line that is not remote, then the
                ' last entry of the local directory list, then the old data path, then
                ' "c:\<appName> Daten".
                If Not signifikanterDatenOrdner Is Nothing AndAlso Not signifikanterDatenOrdner.isRemote() Then
                    netzwerkOrdner = signifikanterDatenOrdner.actPfad
                Else
                    ' letzter lokaler
                    netzwerkOrdner = getLastDatenordnerNotRemote()
                    If netzwerkOrdner = "" Then

                        ' Altdaten
                        netzwerkOrdner = getbrimeVex12DatenPfad()
                    End If
                    If netzwerkOrdner = "" Then

                        ' Standard
                        netzwerkOrdner = "c:\" & appName & " Daten"
                    End If
                End If
            End If

            If Not hauptInstallationStarten(proxy, setupDatabase, licence, programmOrdner, netzwerkOrdner, sourceOrdner, autostart) Then Exit Function

            ' Reached only after hauptInstallationStarten returns True; the exit code then comes
            ' from whatever actErrorCode holds at that point.
            main = CInt(actErrorCode)

        Catch ex As Exception
            showError(ex)

        Finally

            ' Runs on success, early exit and exception alike, so the setup database is closed on
            ' every path out of Main.
            If Not setupDatabase Is Nothing Then setupDatabase.close()

        End Try

    End Function

    ''' <summary>
    ''' Returns "" when the local directory list is empty or loading it throws; the error is shown
    ''' but not passed on, so Main simply falls through to its next candidate.
    ''' </summary>
    Private Function getLastDatenordnerNotRemote() As String
        getLastDatenordnerNotRemote = ""

        Dim lastDatenordnerNotRemote As ClassDatenOrdnerPfad
        Dim listeLokal As ClassVerzeichnisListe

        Try


            listeLokal = ModulVerzeichnisListe.loadVerzeichnisliste()

            If listeLokal.actListeDirekt.Count = 0 Then Exit Try

            ' Reads the entry at index Count of actListeDirekt and returns only its path.
            lastDatenordnerNotRemote = listeLokal.actListeDirekt.Item(listeLokal.actListeDirekt.Count)

            getLastDatenordnerNotRemote = lastDatenordnerNotRemote.actPfad

        Catch ex As Exception
            showError(ex)

        End Try
    End Function

    ''' <summary>
    ''' Returns the chosen licence, or Nothing when the user or download yields none, or when an
    ''' exception is shown. Online mode seeds the dialog or download with command-line values. Those
    ''' values may be completed from a licence already present in programmOrdner.
    ''' </summary>
    Function getLizenz(ByVal setupDatabase As ClassDatenbank, _
                       ByVal sourceOrdner As String, _
                       ByVal isInternetLizenz As Boolean, _
                       ByVal autoStart As Boolean, _
                       ByVal downloadOrdner As String, _
                       ByVal proxy As Net.IWebProxy, _
                       ByVal programmOrdner As String) As ClassLizenz

        Dim originalSeriennummer As String = ""
        Dim originalKundennummer As String = ""
        Dim originalEmail = ""
        Dim demoDatenOrdner As typDatenordnerpfad = Nothing

        Dim demoIDApplikation As String
        Dim originalLizenzDatei As String

        Dim actLizenzDialog As ClassLizenz
        Dim actLizenzProgrammOrdner As ClassLizenz

        getLizenz = Nothing

        Try

            originalLizenzDatei = ""

            Dim demoLandestelefonvorwahl As String = dalteVio.ModulTelefon.landesVorwahlBestimmen()
            If demoLandestelefonvorwahl = "0043" Then
                demoIDApplikation = "16"
            ElseIf demoLandestelefonvorwahl = "0041" Then
                demoIDApplikation = "600"
            Else
                demoIDApplikation = "15"
            End If

            If isInternetLizenz Then

                ' Online
                originalSeriennummer = getOption(Environment.CommandLine, "seriennummer")
                originalKundennummer = getOption(Environment.CommandLine, "kundennummer")
                ' A customer number of "0" is treated the same as no customer number.
                If originalKundennummer = "0" Then originalKundennummer = ""
                originalEmail = getOption(Environment.CommandLine, "DemoMail")
                demoDatenOrdner = CIntX(getOption(Environment.CommandLine, "DatenordnerTyp"))
                ' Comparing an enum with Nothing tests for its zero value, so a missing or zero
                ' DatenordnerTyp switch falls back to demoRemote.
                If demoDatenOrdner = Nothing Then demoDatenOrdner = typDatenordnerpfad.demoRemote

                ' Only when neither a customer number nor a demo e-mail came from the command line
                ' is the existing licence in the program folder consulted.
                If originalKundennummer = "" And
                   originalEmail = "" And
                   programmOrdner <> "" Then

                    actLizenzProgrammOrdner = ModulLizenz.getFirstLizenz(programmOrdner)

                    If Not actLizenzProgrammOrdner Is Nothing Then
                        If originalKundennummer = "" Then
                            originalKundennummer = actLizenzProgrammOrdner.actKundennummer
                            originalSeriennummer = actLizenzProgrammOrdner.actSeriennummer
                        End If
                        ' Only non-original licences contribute an e-mail and a data-folder type;
                        ' addresses starting with the mustermann placeholder are discarded. An
                        ' only-remote licence maps to demoRemote; any other maps to
                        ' datenpfadLokal.
                        If Not actLizenzProgrammOrdner.actOriginal Then
                            originalEmail = actLizenzProgrammOrdner.acteMail
                            If originalEmail.StartsWith("mustermann@mustermann") Then originalEmail = ""
                            If actLizenzProgrammOrdner.actOnlyRemote Then
                                demoDatenOrdner = typDatenordnerpfad.demoRemote
                            Else
                                demoDatenOrdner = typDatenordnerpfad.datenpfadLokal
                            End If
                        End If
                        demoIDApplikation = actLizenzProgrammOrdner.actIDApplikation
                    End If
                End If
                ' Repeated because values copied from an existing licence may themselves be "0".
                If originalKundennummer = "0" Then originalKundennummer = ""
                If originalSeriennummer = "0" Then originalSeriennummer = ""

            Else
                originalLizenzDatei = getOption(Environment.CommandLine, "licence_path")
                ' Offline mode looks for the licence_path switch, then aBLicence.liz in the
                ' install location. A missing file resets the name to "", which makes
                ' downloadLizenz fall back to the source's lizenzen folder.
                If originalLizenzDatei = "" Then originalLizenzDatei = InstallPfad() & "\aBLicence.liz"
                If Not existDatei(originalLizenzDatei) Then originalLizenzDatei = ""
            End If

            If autoStart Then
                ' In autostart mode the licence is fetched without any dialog and without a
                ' progress object.
                actLizenzDialog = downloadLizenz(proxy,
                                                 sourceOrdner,
                                                 demoIDApplikation,
                                                 demoDatenOrdner = typDatenordnerpfad.demoRemote,
                                                 setupDatabase,
                                                 isInternetLizenz,
                                                 originalKundennummer,
                                                 originalSeriennummer,
                                                 originalLizenzDatei,
                                                 Nothing)

            Else
                Dim formularLizenz As New FormularLizenz(proxy,
                                                         sourceOrdner,
                                                         setupDatabase,
                                                         originalKundennummer,
                                                         originalSeriennummer,
                                                         originalLizenzDatei,
                                                         demoIDApplikation,
                                                         isInternetLizenz,
                                                         originalEmail,
                                                         demoDatenOrdner = typDatenordnerpfad.demoRemote)
                openForm(formularLizenz)

                ' In interactive mode the result is whatever licence the form holds after openForm
                ' returns; this may be Nothing.
                actLizenzDialog = formularLizenz.actLizenz
            End If

            getLizenz = actLizenzDialog

        Catch ex As Exception
            showError(ex)

        End Try

    End Function

    ''' <summary>
    ''' Builds the demo licence file name, loads the licence from the web server or from disk, then
    ''' validates it. Every failed step exits the Try and returns Nothing. On success the loaded
    ''' licence is returned.
    ''' </summary>
    Function downloadLizenz(ByVal proxy As Net.IWebProxy,
                            ByVal sourceOrdner As String,
                            ByVal demoIDApplikation As String,
                            ByVal demoOnline As Boolean,
                            ByVal setupDatabase As ClassDatenbank,
                            ByVal isInternetLizenz As Boolean,
                            ByVal internetOriginalKundennummer As String,
                            ByVal internetOriginalSeriennummer As String,
                            ByVal cdOriginalLizenzDatei As String,
                            ByVal fortschritt As ClassFortschritt) As ClassLizenz

        Dim actLizenzFileName As String
        Dim demoLizenzFile As Object = Nothing
        Dim demoLizenzPfad As String
        Dim lizenz As ClassLizenz
        Dim tempOrdner As String

        downloadLizenz = Nothing

        Try

            If Not setupDatabase.dLookup("Applications", "demo_licence_file", demoIDApplikation, demoLizenzFile, Nothing, "ID") Then Exit Try
            ' Example: a demo_licence_file of "demo.liz" becomes "demo_online.liz" when demoOnline
            ' is True, otherwise "demo_offline.liz".
            actLizenzFileName = cutExtension(nzStr(demoLizenzFile))
            ' licence_file
            If demoOnline Then
                actLizenzFileName = actLizenzFileName & "_online"
            Else
                actLizenzFileName = actLizenzFileName & "_offline"
            End If
            actLizenzFileName = actLizenzFileName & ".liz"

            ' Lizenz laden
            tempOrdner = getTempSetupOrdner()

            If isInternetLizenz Then

                demoLizenzPfad = ModulLizenz.lizenzVomWebServerLaden(proxy,
                                                                     tempOrdner,
                                                                     internetOriginalKundennummer,
                                                                     internetOriginalSeriennummer,
                                                                     fortschritt,,
                                                                     actLizenzFileName)

                ' An empty path from the web server means no licence file was delivered, so the
                ' download counts as failed.
                If demoLizenzPfad <> "" Then

                    ' ist_vorhanden
                Else

                    ' ist_nicht_vorhanden
                    Exit Try
                End If

            Else
                If cdOriginalLizenzDatei = "" Then
                    ' Without an explicit licence file, the file is expected in the lizenzen
                    ' subfolder of the source.
                    demoLizenzPfad = sourceOrdner & "\lizenzen\" & actLizenzFileName
                Else
                    demoLizenzPfad = cdOriginalLizenzDatei
                End If

            End If

            lizenz = ModulLizenz.loadLizenz(demoLizenzPfad)
            If lizenz Is Nothing Then Exit Try

            ' When a customer number was supplied online, both the customer number and the serial
            ' number of the downloaded licence must match it. Under Option Compare Text the
            ' comparison ignores case.
            If isInternetLizenz AndAlso
               internetOriginalKundennummer <> "" AndAlso
               (lizenz.actKundennummer <> internetOriginalKundennummer _
               Or
               lizenz.actSeriennummer <> internetOriginalSeriennummer) Then

                aBMsgBox("Ungültige Kunden- oder Seriennummer")

                Exit Try
            End If

            If isInternetLizenz _
               Or
               Not lizenz.actOriginal Then

                ' Internet licences and non-original licences go through webLizenzAnpassen, and a
                ' False result rejects the licence. Original licences from disk instead must carry
                ' a non-empty actKopiertAm.
                If Not ModulLizenz.webLizenzAnpassen(lizenz) Then Exit Try

            Else
                If lizenz.actKopiertAm = "" Then

                    aBMsgBox("Ungültiges Lizenzdatei-Datum.")

                    Exit Try
                End If
            End If

            downloadLizenz = lizenz

        Catch ex As Exception
            showError(ex)

        End Try

    End Function

    ''' <summary>
    ''' Autostart runs the installation modelessly and returns its result. Interactive mode shows
    ''' the form modally and always returns True afterwards, leaving the outcome to actErrorCode. An
    ''' exception returns False.
    ''' </summary>
    Function hauptInstallationStarten(ByVal proxy As Net.IWebProxy,
                                      ByVal setupDatabase As ClassDatenbank,
                                      ByVal lizenz As ClassLizenz,
                                      ByVal programmOrdner As String,
                                      ByVal datenOrdner As String,
                                      ByVal sourceOrdner As String,
                                      ByVal autoStart As Boolean) As Boolean

        Dim frmSetup As FormularMain

        hauptInstallationStarten = False

        Try

            frmSetup = New FormularMain(proxy, setupDatabase, lizenz, programmOrdner, datenOrdner, sourceOrdner)

            If autoStart Then

                frmSetup.Show()
                ' The True argument makes the run non-interactive; the form is closed right after,
                ' whatever the result.
                hauptInstallationStarten = frmSetup.installationStarten(True)
                frmSetup.Close()

            Else

                frmSetup.ShowDialog()

                hauptInstallationStarten = True

            End If

        Catch ex As Exception
            showError(ex)

        End Try

    End Function

    Function getAutostartEintrag(ByVal programmordner As String,
                                 ByVal datenordner As String,
                                 ByVal kundennummer As String,
                                 ByVal seriennummer As String) As String

        getAutostartEintrag = ""

        Try

            ' The program path, data path, customer number and serial number are appended
            ' unquoted. program_path, kundennummer and seriennummer are the same switches that
            ' Main and getLizenz read back through getOption.
            getAutostartEintrag = """" & InstallPfad() & "\miviRex.exe"" /program_path=" & programmordner & " /data_path=" & datenordner & " /kundennummer=" & kundennummer & " /seriennummer=" & seriennummer

        Catch ex As Exception
            showError(ex)

        End Try
    End Function

End Module
