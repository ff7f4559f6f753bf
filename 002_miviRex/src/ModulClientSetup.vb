Option Compare Text

Imports elteTra
Imports dalteVio

Module ModulClientSetup
    ''' <summary>
    ''' Creates the desktop icon and the start-menu entries one by one. The first verknüpfungAnlegen
    ''' that returns False ends the run with False, and any shortcuts already made are left in
    ''' place. For example, if the documentation link fails, the desktop, main start-menu and
    ''' uninstall entries stay, but no later entries are made.
    ''' </summary>
    Public Function installLinks(allUser As Boolean, programmPfad As String, datenPfad As String, applDef As ClassApplDef, _
                                 Optional inclDeinstallation As Boolean = True, Optional mainIconBezeichnung As String = "") As Boolean
        Dim result As Boolean = False
        Dim typeOrdnerStartMenu As typOrdner
        Dim typeOrdnerDesktopIcon As typOrdner
        Dim exePath As String
        Dim exeParam As String

        Try
            ' allUser chooses the all-users folders; otherwise the current user's program and
            ' desktop folders are used.
            If allUser Then
                typeOrdnerStartMenu = typOrdner.ordnerAllUsersProgramm
                typeOrdnerDesktopIcon = typOrdner.ordnerAllUsersDesktop
            Else
                typeOrdnerStartMenu = typOrdner.ordnerCurrentUsersProgramm
                typeOrdnerDesktopIcon = typOrdner.ordnerCurrentUsersDesktop
            End If

            ' A backslash is always appended, so programmPfad is expected without a trailing
            ' separator; "C:\App\" would give "C:\App\\aBMainFX.exe".
            exePath = programmPfad + "\aBMainFX.exe"
            exeParam = ""
            ' The default "" makes the icon take the application's actBezeichnung, and the same
            ' name is used for the desktop icon and the start-menu entry.
            If mainIconBezeichnung = "" Then mainIconBezeichnung = applDef.actBezeichnung
            If Not verknüpfungAnlegen(typeOrdnerDesktopIcon, mainIconBezeichnung, exePath, exeParam, "") Then Exit Try
            ' The entry goes into a start-menu subfolder, e.g. actStartMenuName "Prog" and name
            ' "Main" give "Prog\Main".
            If Not verknüpfungAnlegen(typeOrdnerStartMenu, applDef.actStartMenuName + "\" + mainIconBezeichnung, exePath, exeParam, "") Then Exit Try

            ' Uninstall is on by default, so only an explicit False leaves this entry out.
            If inclDeinstallation Then
                exePath = programmPfad + "\aBStartUninstFX.exe"
                If Not verknüpfungAnlegen(typeOrdnerStartMenu, applDef.actStartMenuName + "\Deinstallation", exePath, "", "") Then Exit Try
            End If

            ' This link points at the help file named in applDef, not at an executable.
            exePath = programmPfad + "\" + applDef.actHilfeDatei
            If Not verknüpfungAnlegen(typeOrdnerStartMenu, applDef.actStartMenuName + "\Dokumentation", exePath, "", "") Then Exit Try
            exePath = programmPfad + "\aBCompressRepairFX.exe"
            If Not verknüpfungAnlegen(typeOrdnerStartMenu, applDef.actStartMenuName + "\Komprimierung-Reparatur", exePath, "", "") Then Exit Try
            exePath = programmPfad + "\aBStartSetupFX.exe"
            If Not verknüpfungAnlegen(typeOrdnerStartMenu, applDef.actStartMenuName + "\Online-Update", exePath, "", "") Then Exit Try
            exePath = programmPfad + "\pcvisit_Support_10_Gast.exe"
            If Not verknüpfungAnlegen(typeOrdnerStartMenu, applDef.actStartMenuName + "\pcvisit (Online-Support)", exePath, "", "") Then Exit Try

            ' Reached only when every requested shortcut was made.
            result = True
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Shell runs with Wait False, so this returns as soon as regsvr32 has started. True means the
    ''' command was launched, not that registration worked; /s suppresses regsvr32's dialogs, so
    ''' failures are not reported.
    ''' </summary>
    Public Function wiaDllRegistrieren(programmPfad As String) As Boolean
        Dim result As Boolean = False

        Try
            ' The quotes around the DLL path keep program folders containing spaces as one
            ' argument.
            Interaction.Shell("regsvr32.exe """ & programmPfad & "\wiaaut.dll"" /s", AppWinStyle.MinimizedFocus, False, -1)
            result = True
        Catch ex As Exception
            showError(ex, 0, "")
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Grants authenticated users read and write access to the Jet Excel engine key, so code
    ''' without admin rights can later change it. Nothing happens if the key does not exist.
    ''' </summary>
    Public Sub checkBerechtigungJetEngineExcel()
        Try
            ' Opening the key writable under HKLM needs elevated rights; without them a
            ' SecurityException is swallowed by the empty handler below.
            Dim RegistryKey As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry. _
            LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Jet\4.0\Engines\Excel", True)

            ' Prüfen, ob der Key existiert
            If RegistryKey Is Nothing Then
                Exit Sub
            End If

            Dim AccessRule As System.Security.AccessControl.RegistryAccessRule
            Dim AccessControl As System.Security.AccessControl.RegistrySecurity
            'Gruppe Alle Benutzer (angemeldete)
            Dim NTAcct As System.Security.Principal.NTAccount = New System.Security. _
            Principal.SecurityIdentifier(System.Security.Principal.WellKnownSidType. _
            AuthenticatedUserSid, Nothing).Translate(GetType( _
            System.Security.Principal.NTAccount))
            ' The ACL is read, extended and written back, so existing entries on the key are kept.
            AccessControl = RegistryKey.GetAccessControl()

            ' Nur Lesen/Schreiben dieses Keys (ohne Unterschlüssel): der Client öffnet ihn beschreibbar
            ' und setzt TypeGuessRows beim Excel-Import (changeJetExcelRegistry).
            AccessRule = New System.Security.AccessControl.RegistryAccessRule(NTAcct.ToString, System.Security. _
            AccessControl.RegistryRights.ReadKey Or System.Security.AccessControl.RegistryRights.WriteKey, _
            System.Security.AccessControl.InheritanceFlags.None, System.Security.AccessControl. _
            PropagationFlags.None, System.Security.AccessControl.AccessControlType.Allow)

            AccessControl.AddAccessRule(AccessRule)
            RegistryKey.SetAccessControl(AccessControl)
            RegistryKey.Close()
        Catch ex As System.Security.SecurityException

        Catch ex As Exception
            ' Only exceptions other than SecurityException are reported here.
            showError(ex, 0, "")
        End Try
    End Sub

End Module
