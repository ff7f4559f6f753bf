Option Compare Text

Imports elteTra
Imports dalteVio
Imports System.ServiceProcess
Imports Microsoft.Win32
Imports Microsoft.VisualBasic.FileIO.FileSystem
Imports System.IO
Imports System.Windows

''' <summary>
''' Auswahl zur Installation der Software-Voraussetzungen.
''' </summary>
''' <remarks></remarks>
Public Class FormularSystemKomponenten

#Region "properties"

    ''' <summary>
    ''' Source folder given to the constructor. Every install helper receives it, and unless
    ''' isInternetDownload reports it as a download source it is also the base for
    ''' actDrittanbieterOrdnerCD.
    ''' </summary>
    Private actSourceOrdner As String
    ''' <summary>
    ''' Proxy given to the SQL Server, Windows Installer, ZIP download, client installer and client
    ''' help handlers; the management studio and reader handlers pass Nothing instead, and the Jet
    ''' handler passes no proxy.
    ''' </summary>
    Private actProxy As System.Net.IWebProxy
    ''' <summary>
    ''' Help file name, joined to InstallPfad(True) with a backslash when the help button is
    ''' clicked.
    ''' </summary>
    Private actHilfedatei As String
    ''' <summary>
    ''' Folder of third-party setups on the installation medium, or an empty string when the source
    ''' is a download; btnJet_Click hands it to openServicePack.
    ''' </summary>
    Private actDrittanbieterOrdnerCD As String
    ''' <summary>
    ''' Operating system data read once in the constructor; btnJet_Click chooses its package from
    ''' Platform, Version.Major and Version.Minor.
    ''' </summary>
    Private actOS As OperatingSystem
    ''' <summary>
    ''' Filled ByRef by getOSInfos in the constructor, together with actIs64Bit.
    ''' </summary>
    Private actLanguage As osLanguage
    Private actIs64Bit As Boolean
    ''' <summary>
    ''' Target folder into which btnbrimeVex14Dateien_Click copies the extracted files.
    ''' </summary>
    Private actInstallProgrammOrdner As String

#End Region

    ''' <summary>
    ''' Aufruf des Formulars.
    ''' </summary>
    ''' <param name="proxy"></param>
    ''' <param name="sourceOrdner"></param>
    ''' <param name="installProgrammOrdner"></param>
    ''' <param name="hilfedatei"></param>
    ''' <remarks></remarks>
    Public Sub New(ByVal proxy As System.Net.IWebProxy, ByVal sourceOrdner As String,
                   ByVal installProgrammOrdner As String, ByVal hilfedatei As String)

        ' Starts empty and is filled ByRef by getOSInfos; the label shows the final text.
        Dim version As String = ""
        Dim servicePack As String = ""

        ' An exception anywhere here is only shown by showError, so the form still opens, and
        ' every field assigned after the failing step keeps its default value.
        Try
            Call InitializeComponent()
            ' Called with the key "SetupSystemComponents" and True here, and with the same key and
            ' False in the Closed handler, so opening and closing are paired on one key.
            Call checkWindowSize(Me, "SetupSystemComponents", True, False)

            actOS = Environment.OSVersion
            ' Returns the version text, language, 64-bit flag and service pack text through its
            ' ByRef arguments.
            Call getOSInfos(version, actLanguage, actIs64Bit, servicePack)
            ' The service pack text is appended after a space once textErsetzen has been applied
            ' with "Service Pack " and "SP". When servicePack is empty, the version text stays as
            ' it is.
            If servicePack <> "" Then version &= " " & textErsetzen(servicePack, "Service Pack ", "SP")
            txtWindowsVersion.Content = version

            actProxy = proxy
            actSourceOrdner = sourceOrdner
            actHilfedatei = hilfedatei
            actInstallProgrammOrdner = installProgrammOrdner

            ' A download source has no local medium, so the third-party folder is set to an empty
            ' string.
            If isInternetDownload(actSourceOrdner) Then
                actDrittanbieterOrdnerCD = ""
            Else
                ' For example, a source folder "D:" gives "D:\Drittanbieter-Komponenten".
                actDrittanbieterOrdnerCD = actSourceOrdner & "\Drittanbieter-Komponenten"
            End If
        Catch ex As Exception
            Call showError(ex, 0, "")
        End Try
    End Sub

    ''' <summary>
    ''' Wird aufgerufen wenn das Formular geschlossen wird.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub FormularSystemKomponenten_Closed(sender As Object, e As EventArgs) Handles Me.Closed
        Try
            Call checkWindowSize(Me, "SetupSystemComponents", False, False)
        Catch ex As Exception
            Call showError(ex, 0, "")
        End Try
    End Sub

    ''' <summary>
    ''' Installation der SQL-Server-Datenbank, Express Edition mit Management Studio.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub btnSqlServer2008_Click(sender As Object, e As Windows.RoutedEventArgs) Handles btnSqlServer2008.Click
        Try
            ' Passes only the version choice; all prerequisite checks and the install itself
            ' happen in sqlServerInstallation.
            Call sqlServerInstallation(typSqlInstallation.sql2008)
        Catch ex As Exception
            Call showError(ex, 0, "")
        End Try
    End Sub

    ''' <summary>
    ''' Installation der SQL-Server-Datenbank, Express Edition mit Management Studio.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub btnSqlServer2012_Click(sender As Object, e As Windows.RoutedEventArgs) Handles btnSqlServer2012.Click
        Try
            ' Same path as the 2008 button, but with the 2012 choice, which also adds the check
            ' for an existing 2008 instance.
            Call sqlServerInstallation(typSqlInstallation.sql2012)
        Catch ex As Exception
            Call showError(ex, 0, "")
        End Try
    End Sub

    ''' <summary>
    ''' Download und Installation des Management Studios Express
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub btnSSMSE2012_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles btnSSMSE2012.Click
        ' Declared outside the Try so the Finally block can stop it, even when it is still Nothing
        ' because construction failed.
        Dim fortschritt As ClassFortschritt = Nothing

        Try
            ' The progress object drives this window's status label and progress bar.
            fortschritt = New ClassFortschrittEx(actStatusLabel, actProgressBar, Me)
            ' A False result leaves the handler without the success message; the Finally block
            ' still stops the progress.
            If Not installManagementStudio(Me, Nothing, actSourceOrdner, fortschritt) Then Exit Sub

            Call aBMsgBox("Die Installation des SQL Server Management Studios wurde erfolgreich durchgeführt.")

        Catch ex As Exception
            Call showError(ex, 0, "")
        Finally
            Call stopFortschritt(fortschritt)
        End Try
    End Sub

    ''' <summary>
    ''' Download und Installation des Adobe Readers
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub btnAdobeReader_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles btnAdobeReader.Click
        Dim fortschritt As ClassFortschritt = Nothing

        Try
            fortschritt = New ClassFortschrittEx(actStatusLabel, actProgressBar, Me)
            ' The return value is not checked, and this handler shows no success message of its
            ' own.
            installAdobeReader(Nothing, actSourceOrdner, fortschritt)

        Catch ex As Exception
            Call showError(ex, 0, "")
        Finally
            Call stopFortschritt(fortschritt)
        End Try
    End Sub

    ''' <summary>
    ''' Download und Installation der Jet-Datenbank
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub btnJet_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles btnJet.Click
        Dim packageName As String = ""
        Dim path As String = ""

        Try
            ' Worked example: Platform Win32NT with Major 5 and Minor 1 selects the XP package and
            ' its download page. Major 6, or any major not listed, such as 10, leaves both strings
            ' empty and ends at the message further down.
            If actOS.Platform = PlatformID.Win32NT Then
                Select Case actOS.Version.Major
                    ' Majors 3, 4 and 6 deliberately assign nothing. There is no Case Else, so any
                    ' other major falls through in the same way.
                    Case 3, 4, 6
                        'setup is not available
                        '(Win Server 2008: Windows Server 6.0 )
                        '(Windows Vista: Windows NT 6.0)

                    Case 5
                        ' Only minors 0, 1 and 2 of major 5 have a package; any other minor leaves
                        ' the strings empty.
                        Select Case actOS.Version.Minor
                            Case 0                  'Windows Server 2000 or Windows Server 2000 Advanced
                                packageName = "Windows2000-KB829558-x86-DEU.exe"
                                path = "http://www.microsoft.com/downloads/details.aspx?FamilyID=1e268b39-533e-48b0-b8d7-1781befde1f8&DisplayLang=de"
                            Case 1
                                packageName = "WindowsXP-KB829558-x86-DEU.exe"
                                path = "http://www.microsoft.com/downloads/details.aspx?FamilyID=2deddec4-350e-4cd0-a12a-d7f70a153156&DisplayLang=de"
                            Case 2
                                packageName = "WindowsServer2003-KB829558-x86-DEU.exe"
                                path = "http://www.microsoft.com/downloads/details.aspx?FamilyID=97bc8126-5c60-44bc-a2ce-1e40c7fe2b34&DisplayLang=de"

                            Case Else
                                'setup is not available
                        End Select
                End Select
            End If
            ' Neither case in this branch assigns anything, so on Win32Windows the handler always
            ' ends at the "no service pack" message.
            If actOS.Platform = PlatformID.Win32Windows Then
                Select Case actOS.Version.Minor
                    Case 0, 10
                        'setup is not available
                        '(Windows Me: Windows 4.90)
                        '(Windows 98: Windows 4.10)

                    Case Else
                        'setup is not available
                End Select
            End If

            ' Both the package name and the path must be set. The message inserts the version text
            ' from the label as {Info1}.
            If packageName = "" Or path = "" Then
                Call aBMsgBox("Für '{Info1}' liegt kein JET-Service Pack vor.", nzStr(txtWindowsVersion.Content))
                Exit Sub
            End If

            'open the service pack setup
            Call openServicePack(actDrittanbieterOrdnerCD, packageName, path)

        Catch ex As Exception
            Call showError(ex, 0, "")
        End Try
    End Sub

    ''' <summary>
    ''' Download und Installation des Windows-Installers.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub btnInstaller_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles btnInstaller.Click
        Try
            ' The version check runs before any progress object is created, so returning here
            ' leaves nothing to stop.
            If isWindowsInstallerInstalled(4, 5) Then
                Call aBMsgBox("Der Windows Installer ist bereits in der Version 4.5 oder höher vorhanden. Eine erneute Installation ist nicht notwendig.")
                Return
            End If

            ' The progress object is created only after the version check and is stopped once the
            ' installer call has returned.
            Dim fortschritt As ClassFortschritt = New ClassFortschrittEx(actStatusLabel, actProgressBar, Me)
            Call installWindowsInstaller(actProxy, actSourceOrdner, fortschritt)

            Call stopFortschritt(fortschritt)

        Catch ex As Exception
            Call showError(ex, 0, "")
        End Try
    End Sub

    ''' <summary>
    ''' Download und Installation der SQL-Server-Datenbank, Express Edition mit Management Studio.
    ''' </summary>
    ''' <param name="sqlInstallation"></param>
    ''' <remarks></remarks>
    Private Sub sqlServerInstallation(ByVal sqlInstallation As ModulSetup.typSqlInstallation)
        ' Stays empty if the enum value matches neither case, and installSQLServer is then called
        ' with an empty instance name.
        Dim instanceName As String = ""
        Dim fortschritt As ClassFortschritt = Nothing

        Try
            'Get the wanted instancename
            Select Case sqlInstallation
                ' For each version, an existing instance is checked first and the Windows
                ' Installer 4.5 prerequisite second, so an installed instance never leads to the
                ' installer message.
                Case ModulSetup.typSqlInstallation.sql2008
                    'SQL Server Express 2008 R2
                    instanceName = "valranor2008"

                    'determine if the software is already installed
                    If isSQLServerInstalled(instanceName) Then
                        Call aBMsgBox("Es ist bereits eine korrekte SQL-Server-Instanz vorhanden. Eine erneute Installation ist nicht notwendig.")
                        Exit Sub
                    End If
                    'checking if the windows installer is available
                    If Not isWindowsInstallerInstalled(4, 5) Then
                        Call aBMsgBox("Für die Installation von SQL-Server 2008 installieren Sie bitte zuerst den Windows-Installer 4.5.")
                        Exit Sub
                    End If

                Case ModulSetup.typSqlInstallation.sql2012
                    'SQL Server Express 2012
                    instanceName = "valranor2012"

                    'determine if the software is already installed
                    If isSQLServerInstalled(instanceName) Then
                        Call aBMsgBox("Es ist bereits eine korrekte SQL-Server-Instanz vorhanden. Eine erneute Installation ist nicht notwendig.")
                        Exit Sub
                    End If
                    ' Only for 2012: an existing "valranor2008" instance triggers a Yes/No
                    ' question that defaults to No, and answering No cancels before any install.
                    If isSQLServerInstalled("valranor2008") Then
                        If aBMsgBoxX("Es ist bereits eine korrekte SQL-Server 2008-Instanz vorhanden. Wollen Sie wirklich eine neue 2012-Instanz installieren?", MessageBoxButton.YesNo, MessageBoxResult.No) = MessageBoxResult.No Then Exit Sub
                    End If

                    'checking if the windows installer is available
                    If Not isWindowsInstallerInstalled(4, 5) Then
                        Call aBMsgBox("Für die Installation von SQL-Server 2012 installieren Sie bitte zuerst die aktuelle Version des Windows-Installer.")
                        Exit Sub
                    End If

            End Select

            ' Created only after all checks have passed, so every early Exit Sub reaches the
            ' Finally block with Nothing.
            fortschritt = New ClassFortschrittEx(actStatusLabel, actProgressBar, Me)
            ' The fifth argument is passed as an empty string. A False result skips the success
            ' message.
            If Not installSQLServer(Me, actProxy, actSourceOrdner, instanceName, "", sqlInstallation, fortschritt) Then Exit Sub

            Call aBMsgBox("Die SQL-Server-Installation wurde erfolgreich durchgeführt.")

        Catch ex As Exception
            Call showError(ex, 0, "")
        Finally
            Call stopFortschritt(fortschritt)
        End Try
    End Sub

    ''' <summary>
    ''' Schließt das Formular.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub btnExit_Click(sender As Object, e As Windows.RoutedEventArgs) Handles btnExit.Click
        Try
            ' Closing raises the Closed event, whose handler saves the window size with
            ' checkWindowSize.
            Call Me.Close()
        Catch ex As Exception
            Call showError(ex, 0, "")
        End Try
    End Sub

    ''' <summary>
    ''' Öffnet die Hilfedatei.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub btnHilfe_Click(sender As Object, e As Windows.RoutedEventArgs) Handles btnHilfe.Click
        Try
            ' The path is InstallPfad(True), a backslash and the file name; for example, "C:\Prog"
            ' and "hilfe.chm" give "C:\Prog\hilfe.chm".
            Call openHelp(InstallPfad(True) & "\" & actHilfedatei, "")
        Catch ex As Exception
            Call showError(ex, 0, "")
        End Try
    End Sub

    ''' <summary>
    ''' Installieren der Dateien für das Übernahme-Modul aus "brimeVex".
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub btnbrimeVex14Dateien_Click(sender As Object, e As Windows.RoutedEventArgs) Handles btnbrimeVex14Dateien.Click
        ' Name of the ZIP file that is fetched and also used as its file name in the temp folder.
        Dim name As String = "brimeVexUebernahme12_2006.zip"
        Dim tempOrdner As String
        Dim tempProgramFiles14Ordner As String
        Dim fortschritt As ClassFortschritt = Nothing

        Try
            ' The ZIP is saved directly in the temp setup folder and extracted into its subfolder
            ' "Program Files 14", whose content is then copied.
            tempOrdner = getTempSetupOrdner()
            tempProgramFiles14Ordner = tempOrdner & "\Program Files 14"

            'Herunterladen der ZIP-Datei
            Dim internetOrdner As String = "http://www.setup-download.example/download"

            fortschritt = New ClassFortschrittEx(actStatusLabel, actProgressBar, Me)
            Call fortschritt.update(0, "Programm-Dateien Übernahme-Modul laden ...", 0)
            ' The download, unzip and copy steps each return False on failure, and Exit Sub then
            ' skips the remaining steps, while Finally still stops the progress.
            If Not downloadFile(internetOrdner, actProxy, name, tempOrdner, fortschritt) Then Exit Sub

            'Extrahieren der ZIP-Datei
            If Not unzipAll(tempOrdner & "\" & name, tempProgramFiles14Ordner, "") Then Exit Sub

            'Kopieren der Dateien
            If Not verzeichnisCopy(tempProgramFiles14Ordner & "\*.*", actInstallProgrammOrdner, True, True, True, fortschritt) Then Exit Sub

            ' Stops the progress before the success message is shown; the Finally block calls
            ' stopFortschritt again afterwards.
            Call stopFortschritt(fortschritt)
            Call aBMsgBox("Die Programm-Dateien für das Übernahme-Modul wurden erfolgreich installiert.")
            Exit Sub

        Catch ex As Exception
            Call showError(ex, 0, "")
        Finally
            Call stopFortschritt(fortschritt)
        End Try
    End Sub

    ''' <summary>
    ''' Download und Installation des BiPRO-Clients.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub btnBiproClient_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles btnBiproClient.Click
        Dim fortschritt As ClassFortschritt = Nothing

        Try
            fortschritt = New ClassFortschrittEx(actStatusLabel, actProgressBar, Me)
            ' A False result ends the handler without the reset or the success message.
            If Not installBiproClient(actProxy, actSourceOrdner, fortschritt) Then Exit Sub

            'Ende der Installation
            Call fortschritt.reset()
            Call aBMsgBox("Bipro-Client erfolgreich installiert!")
            Exit Sub

        Catch ex As Exception
            Call showError(ex, 0, "")
        Finally
            Call stopFortschritt(fortschritt)
        End Try
    End Sub

    ''' <summary>
    ''' Öffnen der BiPRO-Installationshilfe.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub btnBiproClientInstallationsHilfe_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles btnBiproClientInstallationsHilfe.Click
        Dim fortschritt As ClassFortschritt = Nothing

        Try
            ' A progress object is created here as well, because the helper receives it together
            ' with the proxy and the source folder.
            fortschritt = New ClassFortschrittEx(actStatusLabel, actProgressBar, Me)
            Call biproClientInstallationshilfeÖffnen(actProxy, actSourceOrdner, fortschritt)
            ' Reset is reached only if opening the help returned without an exception; the Finally
            ' block then stops the progress.
            Call fortschritt.reset()

        Catch ex As Exception
            Call showError(ex, 0, "")
        Finally
            Call stopFortschritt(fortschritt)
        End Try
    End Sub

End Class
