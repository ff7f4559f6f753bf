Option Compare Text
Imports System.Windows
Imports Microsoft.Win32
Imports elteTra
Imports dalteVio.ModulRegistrierung
Imports dalteVio.ModulSystemEx
Imports elteTra.ModulMeldung
Imports elteTra.ModulDialoge
Imports elteTra.ModulHTTP
Imports elteTra.ModulDatei
Imports elteTra.ModulWindowsService
Imports elteTra.ModulDatentypenSystem
Imports elteTra.ModulSystem
Imports elteTra.ModulDatenbank

''' <summary>
''' Checks for the database prerequisites of the setup and installs them when missing: a named SQL
''' Server instance, its Management Studio and the Windows Installer version that SQL Server setup
''' needs. checkSqlInstallation is the entry point; it probes instance names through
''' isSQLServerInstalled, and only if none is running does it ask the user, bring Windows Installer
''' up to 4.5 and then call installSQLServer. installSQLServer and installManagementStudio work the
''' same way: getSQLInstallDatei supplies the setup folder and file, a settings.ini is written to
''' the temp setup folder, the setup is started with it and waited on, and then the ini is deleted.
''' Every function catches its own exceptions, reports them through showError and returns False.
''' </summary>
Module ModulSystemVoraussetzungen
    'Microsoft SQL Server
    '################################################################################ Internal

    ''' <summary>
    ''' erkennt, ob der SQL-Server installiert ist, ansonsten wird dieser Installiert (Dauer: ca. 5 Minuten)
    ''' </summary>
    ''' <param name="vaterFrm">Objekt des Parent-Windows</param>
    ''' <param name="proxy"></param>
    ''' <param name="sourceOrdner">Ordner der Setup-bezogenen CD bzw. des Quell-Verzeichnis</param>
    ''' <param name="lizenz">Lizenz-Objekt</param>
    ''' <param name="fortschritt">Fortschritt-Objekt</param>
    ''' <param name="sqlInstanz">optional - bereits installierte valranor-Instanz oder neue zu installierende Instanz</param>
    ''' <param name="sqlKennwort">optional - Kennwort des Benutzer 'sa'</param>
    ''' <param name="sqlSetupErfolgreich">bei einer Neuinstallation wird mit "True" zurückgemeldet, wenn das Setup erfolgreich war</param>
    Friend Function checkSqlInstallation(vaterFrm As Windows.Window, _
                                         proxy As Net.IWebProxy, _
                                         sourceOrdner As String, _
                                         lizenz As ClassLizenz, _
                                         fortschritt As ClassFortschritt, _
                                         ByRef sqlInstanz As String, _
                                         ByRef sqlKennwort As String, _
                                         ByRef sqlSetupErfolgreich As Boolean) As Boolean
        Dim sql As ClassMSSqlServer
        Dim meldung As String
        Dim ergebnis As Boolean

        Try
            ' The result stays False until the very end, so every Exit Function below returns
            ' False. Exit Function returns the function's own implicit return value, which is
            ' never assigned and is False by default, so an early exit never returns ergebnis.
            ergebnis = False
            ' Reset first so a caller never sees True left over from an earlier call; only the
            ' full new-install path sets it to True.
            sqlSetupErfolgreich = False

            'SQL-Server instanzen suchen
            If isSQLServerInstalled("valranor2014") Then sqlInstanz = "valranor2014"
            ' The names are probed from newest to oldest and the first running one wins. Only the
            ' 2014 probe is unconditional, so a non-empty sqlInstanz passed in by the caller is
            ' kept unless that instance runs. Each probe can show a dialog if the service exists
            ' but is stopped.
            If sqlInstanz = "" Then
                If isSQLServerInstalled("valranor2012") Then sqlInstanz = "valranor2012"
            End If
            If sqlInstanz = "" Then
                If isSQLServerInstalled("valranor2008") Then sqlInstanz = "valranor2008"
            End If
            If sqlInstanz = "" Then
                If isSQLServerInstalled("valranor2005") Then sqlInstanz = "valranor2005"
            End If

            'sqlServer installieren
            If sqlInstanz = "" Then
                ' If a restart is pending, the function stops before asking anything and returns
                ' False.
                If checkNeustartNotwendig() Then
                    aBMsgBox("Damit die SQL-Server-Installation korrekt funktioniert, müssen Sie Ihr System neu starten. Sollte das Setup nach dem Neustart nicht automatisch gestartet werden, rufen Sie dieses bitte erneut auf.")
                    Exit Function
                End If

                meldung = "Der SQL-Server 2008 wird benötigt. Soll dieser nun unter dem Instanz-Namen 'valranor2008' installiert werden?" & vbCrLf
                If isInternetDownload(sourceOrdner) Then meldung &= "Die erforderlichen Dateien werden aus dem Internet geladen. "
                meldung &= "Dies kann einige Minuten dauern ..."
                ' The three answers lead to different results. No skips the install and still
                ' returns True with sqlInstanz empty, Yes installs, and Cancel returns False.
                Select Case aBMsgBoxX(meldung, MessageBoxButton.YesNoCancel, MessageBoxResult.Yes)
                    Case MessageBoxResult.No
                    Case MessageBoxResult.Yes
                        'Windows-Installer V4.5 überprüfen, evt. installieren
                        If Not isWindowsInstallerInstalled(4, 5) Then
                            meldung = "Für die Installation von SQL-Server 2008 wird der Windows-Installer 4.5 benötigt." & vbCrLf
                            If isInternetDownload(sourceOrdner) Then meldung &= "Die erforderlichen Dateien werden aus dem Internet geladen." & vbCrLf
                            meldung &= "Die Installation wird automatisch gestartet. Starten Sie nach einem eventuellen Rechner-Neustart die Installation von brimeVex erneut."
                            aBMsgBox(meldung)
                            ' No proxy is passed here. The return value is ignored; the restart
                            ' check that follows is the only gate.
                            installWindowsInstaller(Nothing, sourceOrdner, fortschritt)
                            If checkNeustartNotwendig() Then Exit Function
                        End If

                        ' sqlKennwort is passed ByRef, so after this call it holds the sa password
                        ' that was actually used for the install. The connection below depends on
                        ' that.
                        If Not installSQLServer(vaterFrm, proxy, sourceOrdner, "valranor2008", sqlKennwort, typSqlInstallation.sql2008, fortschritt) Then Exit Function
                        ' The exit code of setup is never read. Whether the install worked is
                        ' judged only by probing the new instance's service again.
                        If Not isSQLServerInstalled("valranor2008") Then
                            openMailSetupFehlgeschlagen("SQL-Server-Installation fehlgeschlagen!", lizenz, "")
                            Exit Function
                        End If
                        sqlInstanz = "valranor2008"

                        ' The server name is built as machine name plus "\valranor2008", for
                        ' example "PC01\valranor2008", and the connection logs in as sa. This
                        ' works only because the settings file set SECURITYMODE=SQL.
                        sql = New ClassMSSqlServer(getTimeoutSec(), getPcName() & "\valranor2008", "sa", sqlKennwort)
                        ' If the connection fails, the server is already installed and sqlInstanz
                        ' is already set, but sqlSetupErfolgreich stays False and the function
                        ' returns False.
                        If Not sql.open Then Exit Function
                        fortschritt.update(0, "CLR-Option einschalten ...")
                        ' The CLR option has to be switched on while the connection is open, so it
                        ' comes between open and close.
                        sql.enableClrEnabled(True, fortschritt)
                        sql.close()

                        sqlSetupErfolgreich = True
                    Case MessageBoxResult.Cancel
                        Exit Function
                End Select
            End If

            ' This point is reached when a running instance was found, when the user declined the
            ' install, or when the install and CLR setup succeeded.
            ergebnis = True
        Catch ex As Exception
            showError(ex, Nothing, "")
            Exit Function
        End Try

        Return ergebnis
    End Function

    ''' <summary>
    ''' installiert den Microsoft SQL Server
    ''' </summary>
    ''' <param name="vaterFrm">Objekt des Parent-Windows</param>
    ''' <param name="proxy"></param>
    ''' <param name="sourceOrdner">Ordner der Setup-bezogenen CD bzw. des Quell-Verzeichnis</param>
    ''' <param name="instanz">Name der zu istallierenden instanz</param>
    ''' <param name="sqlKennwort">bei "" wird nach dem Kennwort gefragt, nach der Installation wird das verwendete Kennwort zurückgemeldet</param>
    ''' <param name="sqlInstallation">Typ des zu installierenden SQL-Server</param>
    ''' <param name="fortschritt">Fortschritt-Objekt</param>
    Friend Function installSQLServer(vaterFrm As Windows.Window, _
                                     proxy As Net.IWebProxy, _
                                     sourceOrdner As String, _
                                     instanz As String, _
                                     ByRef sqlKennwort As String, _
                                     sqlInstallation As typSqlInstallation, _
                                     fortschritt As ClassFortschritt) As Boolean
        Dim iniPfad, sqlServiceAccount, installAccepted As String
        Dim iniInhalt As String = "", setupOrdner As String = "", setupDatei As String = "", commandLineIni As String = ""
        Dim sprache As osLanguage = osLanguage.undefiniert

        Try
            ' The return value is set to False first, so every early exit below reports failure.
            ' It becomes True only after setup has run.
            installSQLServer = False

            ' The colon makes both statements part of the single-line If. The message and the exit
            ' happen only for a 2012 install on an OS with a major version below 6.
            If sqlInstallation = ModulSetup.typSqlInstallation.sql2012 And Environment.OSVersion.Version.Major < 6 Then aBMsgBox("Die Installation dieser SQL-Server Version wird auf diesem Betriebssystem nicht unterstützt!") : Exit Function

            'Kennwort erfragen
            If Not getSQLKennwort(vaterFrm, sqlKennwort) Then Exit Function

            'Setup-Dateien ins Verzeichnis kopieren
            If Not getSQLInstallDatei(proxy, sqlInstallation, sourceOrdner, setupOrdner, setupDatei, sprache, fortschritt) Then Exit Function

            'SQL-Server installieren
            If sprache = osLanguage.english Then sqlServiceAccount = "NT AUTHORITY\SYSTEM" Else sqlServiceAccount = "NT-AUTORITÄT\SYSTEM"
            ' The SYSTEM account is given under its English or German localized name, depending on
            ' the detected OS language. Only sql2008 and sql2012 get a settings body. For any
            ' other type iniInhalt stays empty and setup is later started with no arguments.
            If sqlInstallation = typSqlInstallation.sql2008 Or sqlInstallation = typSqlInstallation.sql2012 Then

                ' The two versions differ only in the section header and in how the license
                ' acceptance is written: "1" for 2008 and "True" for 2012.
                If sqlInstallation = typSqlInstallation.sql2008 Then
                    iniInhalt = "[SQLSERVER2008]" & vbCrLf & vbCrLf
                    installAccepted = "1"
                Else
                    iniInhalt = "[OPTIONS]" & vbCrLf & vbCrLf
                    installAccepted = "True"
                End If

                iniInhalt &= "ACTION=Install" & vbCrLf
                iniInhalt &= "FEATURES=SQLENGINE" & vbCrLf
                iniInhalt &= "ADDCURRENTUSERASSQLADMIN=1" & vbCrLf
                iniInhalt &= "BROWSERSVCSTARTUPTYPE=Automatic" & vbCrLf
                iniInhalt &= "INSTANCENAME=" & instanz & vbCrLf
                iniInhalt &= "QUIETSIMPLE=1" & vbCrLf
                ' The password entered in the dialog goes into the temporary ini file as plain
                ' text. This is why the file is deleted after setup.
                iniInhalt &= "SAPWD=" & sqlKennwort & vbCrLf
                iniInhalt &= "SECURITYMODE=SQL" & vbCrLf
                iniInhalt &= "SQLSVCACCOUNT=" & sqlServiceAccount & vbCrLf
                iniInhalt &= "SQLSVCSTARTUPTYPE=Automatic" & vbCrLf
                iniInhalt &= "TCPENABLED=1" & vbCrLf
                iniInhalt &= "NPENABLED=1" & vbCrLf
                ' This last key has no trailing line break, so any key added after it must start
                ' with vbCrLf.
                iniInhalt &= "IACCEPTSQLSERVERLICENSETERMS=" & installAccepted

                If sqlInstallation = typSqlInstallation.sql2012 Then
                    ' Setup is allowed to fetch updates only when the files come from the
                    ' internet, so installs from local media do not try to go online.
                    iniInhalt &= vbCrLf & "UpdateEnabled=" & nzStr(isInternetDownload(sourceOrdner))
                End If
            End If

            iniPfad = getTempSetupOrdner() & "\settings.ini"
            ' Any old settings.ini in the temp folder is removed first. This stops a file left by
            ' an aborted run from being reused.
            If existDatei(iniPfad) Then deleteFile(iniPfad, True)
            saveText(iniPfad, iniInhalt)

            If sqlInstallation = typSqlInstallation.sql2008 Or sqlInstallation = typSqlInstallation.sql2012 Then
                ' The path is quoted so that spaces in the temp folder do not split the argument.
                commandLineIni = "/CONFIGURATIONFILE=" & Chr(34) & iniPfad & Chr(34)
            End If

            fortschritt.update(0, "Der SQL-Server wird installiert (dies kann einige Minuten dauern) ...")
            ' The setup path is quoted as well. WaitForExit blocks the calling thread until setup
            ' ends, and this can take several minutes.
            Process.Start(Chr(34) & setupOrdner & "\" & setupDatei & Chr(34), commandLineIni).WaitForExit()

            ' The ini is deleted after setup regardless of its outcome. If an exception happens
            ' earlier, the file stays in the temp folder.
            deleteFile(iniPfad, True)
            installSQLServer = True

        Catch ex As Exception
            showError(ex, Nothing, "")
            Exit Function
        End Try
    End Function

    ''' <summary>
    ''' stellt die notwendigen Installations-Dateien bereit
    ''' </summary>
    ''' <param name="proxy"></param>
    ''' <param name="sqlInstallation">Typ des zu istallierenden SQL-Server</param>
    ''' <param name="sourceOrdner">Ordner der Setup-bezogenen CD bzw. des Quell-Verzeichnis</param>
    ''' <param name="fortschritt">Fortschritt-Objekt</param>
    ''' <param name="language">Sprachversion des Betriebssystem</param>
    ''' <param name="ordner">zurückgemeldeter Verzeichnis-Name der SQL-Server-Setup-Datei</param>
    ''' <param name="sqlDatei">zurückgemeldeter Name der SQL-Server-Setup-Datei</param>
    Private Function getSQLInstallDatei(proxy As Net.IWebProxy, _
                                        sqlInstallation As typSqlInstallation, _
                                        sourceOrdner As String, _
                                        ByRef ordner As String, _
                                        ByRef sqlDatei As String, _
                                        ByRef language As osLanguage, _
                                        fortschritt As ClassFortschritt) As Boolean

        Dim is64bit, internetDownload As Boolean
        Dim webPfad As String = ""
        Dim softwarename As String = ""

        Try
            ' The result is True only once ordner and sqlDatei are both set. A download failure or
            ' an exception returns False.
            getSQLInstallDatei = False

            ' One call fills both the OS language (returned to the caller through language) and
            ' the bitness that picks the x64 or x86 package.
            getOSInfos("", language, is64bit, "")
            internetDownload = isInternetDownload(sourceOrdner)

            ' The file name depends on the type, the bitness and the source. Some examples:
            ' sql2012 from the internet on 64-bit gives SQLEXPR_x64_DEU.exe; ssms2012 from the
            ' internet on 32-bit gives SQLManagementStudio_x86_DEU.exe; and from local media,
            ' sql2012 and ssms2012 both use the same SQLEXPRWT package. A type with no case leaves
            ' webPfad, softwarename and sqlDatei empty.
            Select Case sqlInstallation
                Case typSqlInstallation.sql2012, typSqlInstallation.ssms2012
                    webPfad = "https://download.microsoft.com/download/1/A/8/1A8770A8-C504-461D-BF4E-5E4EFAA6CB72/"
                    softwarename = "SQL-Server 2012"
                    If internetDownload Then
                        If sqlInstallation = typSqlInstallation.sql2012 Then
                            If is64bit Then sqlDatei = "SQLEXPR_x64_DEU.exe" Else sqlDatei = "SQLEXPR_x86_DEU.exe"
                        Else
                            If is64bit Then sqlDatei = "SQLManagementStudio_x64_DEU.exe" Else sqlDatei = "SQLManagementStudio_x86_DEU.exe"
                        End If
                    Else
                        If is64bit Then sqlDatei = "SQLEXPRWT_x64_DEU.exe" Else sqlDatei = "SQLEXPRWT_x86_DEU.exe"
                    End If
                ' For 2008 the local and the downloaded file names are the same; only the folder
                ' differs.
                Case typSqlInstallation.sql2008
                    webPfad = "https://download.microsoft.com/download/0/8/6/08624CD2-4282-42B4-8E48-43AB3981569B/"
                    softwarename = "SQL-Server 2008"
                    If is64bit Then
                        sqlDatei = "SQLEXPR_x64_DEU.exe"
                    Else
                        sqlDatei = "SQLEXPR_x86_DEU.exe"
                    End If
            End Select

            'Die SQL-Server Setup-Dateien aus dem Internet laden
            If internetDownload Then
                fortschritt.update(0, "Die Installations-Datei wird aus dem Internet geladen ...")
                ' A downloaded file ends up in the temp setup folder, which is the same folder the
                ' settings.ini is written to.
                ordner = getTempSetupOrdner()
                If Not downloadFile(webPfad, proxy, sqlDatei, ordner, fortschritt, 0, True, True) Then
                    aBMsgBox("Der Download der Installations-Datei konnte nicht erfolgreich beendet werden. Bitte starten Sie den Vorgang erneut.")
                    Exit Function
                End If
            Else
                ' Files from local media are expected in a subfolder named after the software. For
                ' example, with sql2008 this is sourceOrdner\Drittanbieter-Komponenten\SQL-Server
                ' 2008.
                ordner = sourceOrdner & "\Drittanbieter-Komponenten\" & softwarename
            End If

            getSQLInstallDatei = True
        Catch ex As Exception
            showError(ex, Nothing, "")
            Exit Function
        End Try
    End Function

    ''' <summary>
    ''' 获取SQL密码
    ''' </summary>
    ''' <param name="vaterFrm">Parent-Window</param>
    ''' <param name="sqlKennwort">Feld befüllen</param>
    Private Function getSQLKennwort(vaterFrm As Windows.Window, ByRef sqlKennwort As String) As Boolean
        Try
            getSQLKennwort = False

            Dim frm As FormularSQLKennwort
            frm = New FormularSQLKennwort()
            ' The form is opened and waited on before its results are read, so actErg and
            ' actKennwort are already set when the lines below run.
            openForm(frm, vaterFrm, True)

            ' If the dialog reports no confirmed result, the function returns False and the
            ' caller's password is left unchanged.
            If Not frm.actErg Then Exit Function
            sqlKennwort = frm.actKennwort

            getSQLKennwort = True
        Catch ex As Exception
            showError(ex, Nothing, "")
            Exit Function
        End Try
    End Function

    ''' <summary>
    ''' installiert das Management-Studio - auch nachinstallation möglich
    ''' </summary>
    ''' <param name="vaterFrm">Parent-Window</param>
    ''' <param name="proxy"></param>
    ''' <param name="sourceOrdner">Ordner der Setup-bezogenen CD bzw. des Quell-Verzeichnis</param>
    ''' <param name="fortschritt">Fortschritt-Objekt</param>
    Friend Function installManagementStudio(vaterFrm As Windows.Window, proxy As Net.WebProxy, sourceOrdner As String, fortschritt As ClassFortschritt) As Boolean
        Dim iniPfad As String
        Dim iniInhalt As String = "", setupOrdner As String = "", setupDatei As String = "", commandLineIni As String = ""

        Try
            installManagementStudio = False

            ' The same OS check is used as for the 2012 server: Windows major version 6 or later.
            If Environment.OSVersion.Version.Major < 6 Then aBMsgBox("Die Installation dieser Managementstudio-Version wird auf diesem Betriebssystem nicht unterstützt!") : Exit Function
            'Setup-Dateien ins Verzeichnis kopieren
            If Not getSQLInstallDatei(proxy, _
                                      typSqlInstallation.ssms2012, _
                                      sourceOrdner, _
                                      setupOrdner, _
                                      setupDatei, _
                                      osLanguage.undefiniert, _
                                      fortschritt) Then Exit Function

            ' No instance name, password or service account is set here, so this install adds only
            ' the management tools (SSMS, ADV_SSMS) and can be run after the server already
            ' exists.
            iniInhalt &= "[OPTIONS]" & vbCrLf & vbCrLf
            iniInhalt &= "ACTION=Install" & vbCrLf
            iniInhalt &= "FEATURES=SSMS,ADV_SSMS" & vbCrLf
            iniInhalt &= "ADDCURRENTUSERASSQLADMIN=1" & vbCrLf
            iniInhalt &= "QUIETSIMPLE=1" & vbCrLf
            iniInhalt &= "UpdateEnabled=" & nzStr(isInternetDownload(sourceOrdner)) & vbCrLf
            iniInhalt &= "IACCEPTSQLSERVERLICENSETERMS=1"


            ' The same temp path as in installSQLServer is used. The two installs must not run at
            ' the same time, or they would overwrite each other's settings.ini.
            iniPfad = getTempSetupOrdner() & "\settings.ini"
            If existDatei(iniPfad) Then deleteFile(iniPfad, True)
            saveText(iniPfad, iniInhalt)

            commandLineIni = "/CONFIGURATIONFILE=" & Chr(34) & iniPfad & Chr(34)

            fortschritt.update(0, "Das Management-Studio wird installiert (dies kann einige Minuten dauern) ...")
            ' The setup's exit code is not checked. True means only that setup was started and has
            ' ended.
            Process.Start(Chr(34) & setupOrdner & "\" & setupDatei & Chr(34), commandLineIni).WaitForExit()

            deleteFile(iniPfad, True)
            installManagementStudio = True
        Catch ex As Exception
            showError(ex, Nothing, "")
            Exit Function
        End Try
    End Function

    ''' <summary>
    ''' prüft, ob die Datenbank-Instanz installiert und gestartet ist
    ''' </summary>
    ''' <param name="instanz">Name der Datenbank-Instanz</param>
    ''' <returns></returns>
    Public Function isSQLServerInstalled(instanz As String) As Boolean
        ' This function does more than look the instance up: it may involve the user in starting
        ' the service. It returns True only when the service exists and is running.
        Dim sqlService As ServiceProcess.ServiceController = Nothing

        Try
            isSQLServerInstalled = False

            ' SQL Server names the service of a named instance "MSSQL$" plus the instance name.
            ' For example, valranor2008 becomes MSSQL$valranor2008.
            If Not getService(getPcName(), "MSSQL$" & instanz, sqlService) Then Exit Function
            If sqlService Is Nothing Then Exit Function
            If sqlService.Status <> ServiceProcess.ServiceControllerStatus.Running Then
                ' If the service is stopped, the user can start it by hand and confirm with OK, or
                ' choose Cancel, which counts as not installed. The same dialog can appear once
                ' for each probed name.
                If aBMsgBoxX("Die Instanz '{Info1}' des Microsoft SQL-Servers ist zwar installiert, aber nicht gestartet. Wenn diese dennoch verwendet werden soll, starten Sie den Dienst und klicken danach auf 'OK'. Andererseits klicken Sie auf 'Abbrechen'", MessageBoxButton.OKCancel, MessageBoxResult.Cancel, "", instanz) = MessageBoxResult.Cancel Then Exit Function
                ' Refresh is needed because ServiceController caches Status. Without it, the check
                ' below would still see the state from before the user's action.
                sqlService.Refresh()

                If sqlService.Status <> ServiceProcess.ServiceControllerStatus.Running Then
                    aBMsgBox("Die Instanz '{Info1}' des Microsoft SQL-Servers ist nicht korrekt gestartet", instanz)
                    Exit Function
                End If
            End If

            isSQLServerInstalled = True
        Catch ex As Exception
            showError(ex, Nothing, "")
            Exit Function
        End Try
    End Function

    ''' <summary>
    ''' pruft, ob SQL Server 2012 installiert ist. fur SSMS Installation
    ''' </summary>
    Public Function isSqlServer2012Installed() As Boolean
        Try
            isSqlServer2012Installed = False

            Dim regKey As RegistryKey
            Dim version As String

            ' The key is opened read-only. If it is missing, the result is False and no message is
            ' shown.
            regKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Microsoft SQL Server\110\SQLServer2012\CurrentVersion", False)
            If regKey Is Nothing Then
                '未安装
                Exit Function
            End If
            version = nzStr(regKey.GetValue("Version"))
            regKey.Close()
            ' Only a Version value beginning with "11." counts as SQL Server 2012. Any other
            ' value, including an empty one, gives False.
            isSqlServer2012Installed = version.StartsWith("11.")
        Catch ex As Exception
            showError(ex, Nothing, "")
            Exit Function
        End Try
    End Function

    '################################################################################ Internal

    ''' <summary>
    ''' prüft, ob Windows Installer minimale Version gegeben ist
    ''' </summary>
    ''' <param name="minMajorPart">Major</param>
    ''' <param name="minMinorPart">Minor</param>
    Friend Function isWindowsInstallerInstalled(minMajorPart As Integer, minMinorPart As Integer) As Boolean
        Dim pfad As String

        Try
            isWindowsInstallerInstalled = False

            ' If the Installer key is missing, OpenSubKey returns Nothing and GetValue throws. The
            ' catch then shows the error and the result stays False.
            pfad = nzStr(Registry.LocalMachine.OpenSubKey("Software\Microsoft\Windows\CurrentVersion\Installer", False).GetValue("InstallerLocation"))
            If pfad <> "" Then
                Dim versionsinfo As FileVersionInfo
                versionsinfo = FileVersionInfo.GetVersionInfo(pfad & "\msi.dll")
                ' The version is compared as major first, then minor. With a minimum of 4.5:
                ' msi.dll 5.0 passes because 5 > 4; 4.5 passes because 4 = 4 and 5 >= 5; 4.0 and
                ' 3.1 fail.
                If versionsinfo.ProductMajorPart > minMajorPart OrElse _
                    (versionsinfo.ProductMajorPart = minMajorPart And versionsinfo.ProductMinorPart >= minMinorPart) Then
                    isWindowsInstallerInstalled = True
                End If
            End If
        Catch ex As Exception
            showError(ex, Nothing, "")
            Exit Function
        End Try
    End Function

    ''' <summary>
    ''' installiert den Windows-Installer auf der Basis des Betriebssystems
    ''' </summary>
    ''' <param name="proxy"></param>
    ''' <param name="sourceOrdner">Ordner der Setup-bezogenen CD bzw. des Quell-Verzeichnis</param>
    ''' <param name="fortschritt">Fortschritt-Objekt</param>
    Friend Function installWindowsInstaller(proxy As Net.IWebProxy, sourceOrdner As String, fortschritt As ClassFortschritt) As Boolean
        Dim webPfad As String = ""
        Dim setupOrdner As String = ""
        Dim setupDatei As String = ""
        Dim os As OperatingSystem
        Dim language As osLanguage = osLanguage.undefiniert
        Dim is64bit As Boolean = False

        Try
            installWindowsInstaller = False

            'Betriebssystem ermitteln
            os = Environment.OSVersion
            ' Only the bitness is used from this call; it picks the x64 or x86 package for version
            ' 6.0.
            getOSInfos("", language, is64bit, "")
            If os.Platform = PlatformID.Win32NT Then
                ' The package is chosen by NT version number. 3.x, 4.x and 5.0 are refused; 5.1
                ' and 5.2 get the KB942288 executables; 6.0 gets the .msu for its bitness; 6.1
                ' returns True right away without installing anything.
                Select Case os.Version.Major
                    Case 3, 4
                        aBMsgBox("Dieses Betriebssystem wird von brimeVex nicht mehr unterstützt!")
                        Exit Function
                    Case 5
                        Select Case os.Version.Minor
                            Case 0
                                aBMsgBox("Dieses Betriebssystem wird von brimeVex nicht mehr unterstützt!")
                                Exit Function
                            Case 1
                                If is64bit Then
                                    setupDatei = "WindowsServer2003-KB942288-v4-x86.exe"
                                    webPfad = "https://download.microsoft.com/download/2/6/1/261fca42-22c0-4f91-9451-0e0f2e08356d"
                                Else
                                    setupDatei = "WindowsXP-KB942288-v3-x86.exe"
                                    webPfad = "https://download.microsoft.com/download/2/6/1/261fca42-22c0-4f91-9451-0e0f2e08356d"
                                End If
                            Case 2
                                setupDatei = "WindowsServer2003-KB942288-v4-x86.exe"
                                webPfad = "https://download.microsoft.com/download/2/6/1/261fca42-22c0-4f91-9451-0e0f2e08356d"
                        End Select
                    Case 6
                        Select Case os.Version.Minor
                            Case 0
                                If is64bit Then setupDatei = "Windows6.0-KB942288-v2-x64.msu" Else setupDatei = "Windows6.0-KB942288-v2-x86.msu"
                                webPfad = "https://download.microsoft.com/download/2/6/1/261fca42-22c0-4f91-9451-0e0f2e08356d"
                            Case 1
                                installWindowsInstaller = True
                                Exit Function
                        End Select
                End Select
            ElseIf os.Platform = PlatformID.Win32Windows Then
                aBMsgBox("Dieses Betriebssystem wird von brimeVex nicht mehr unterstützt!")
                Exit Function
            End If

            'Die Setup-Dateien des Windows-Installer laden
            setupOrdner = getTempSetupOrdner()
            If isInternetDownload(sourceOrdner) Then
                fortschritt.update(0, "Die Windows-Installer Setup-Datei wird aus dem Internet geladen ...")
                If Not downloadFile(webPfad, proxy, setupDatei, setupOrdner, fortschritt, 0, True) Then
                    aBMsgBox("Der Download der SQL-Server-Setup-Dateien konnte nicht erfolgreich beendet werden. Bitte starten Sie das Setup erneut.")
                    Exit Function
                End If
                ' An opening quote is put in front of the folder here, and the closing quote is
                ' added after the file name below. Together they quote the full path once for both
                ' sources.
                setupOrdner = Chr(34) & setupOrdner
            Else
                setupOrdner = Chr(34) & sourceOrdner & "\Drittanbieter-Komponenten"
            End If
            setupDatei = setupOrdner & "\" & setupDatei & Chr(34)

            'Windows-Installer 4.5 installieren
            fortschritt.update(0, "Der Windows-Installer 4.5 wird installiert (dies kann einige Minuten dauern) ...")
            ' Process.Start is given the quoted path alone and waited on. The installer's exit
            ' code is not checked, so True only means it ran; checkSqlInstallation then checks
            ' whether a restart is needed.
            Process.Start(setupDatei).WaitForExit()

            installWindowsInstaller = True
        Catch ex As Exception
            showError(ex, Nothing, "")
            Exit Function
        End Try
    End Function

End Module
