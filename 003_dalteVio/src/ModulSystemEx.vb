' Reports facts about the running Windows system and its user. getOSInfos fills name, service
' pack, 64-bit flag and UI language through ByRef parameters. aktuellerBenutzerIstAdmin checks
' whether the current user belongs to the built-in Administrators group on the machine or in the
' domain. Both report exceptions through showError and then return the negative result.
Option Compare Text

Imports elteTra
Imports System.Management
Imports Microsoft.VisualBasic.Devices
Imports System.DirectoryServices.AccountManagement
Public Module ModulSystemEx

#Region "Datentypen"
    ''' <summary>
    ''' Sprache des aktuellen Betriebssystems
    ''' </summary>
    ''' <remarks></remarks>
    Public Enum osLanguage
        undefiniert = 0
        german = 1
        english = 2
        other = 3
    End Enum
#End Region

    ''' <summary>
    ''' Returns True only when every step has run. The ByRef values are filled along the way, so
    ''' after a False result name and servicePack may already be set while the others keep their old
    ''' values.
    ''' </summary>
    Public Function getOSInfos(ByRef name As String, ByRef installedLanguage As osLanguage _
                             , ByRef is64bit As Boolean, ByRef servicePack As String) As Boolean
        Dim winInfo As New ComputerInfo
        Dim os As System.OperatingSystem
        Dim language As String = ""
        Dim abgeschlossen As Boolean = False
        Try
            os = Environment.OSVersion

            'Name
            name = winInfo.OSFullName
            'Service-Pack
            servicePack = os.ServicePack

            ' On Win32Windows platforms a message is shown and the function returns False before
            ' the language is read.
            If os.Platform = PlatformID.Win32Windows Then
                aBMsgBox("Dieses Betriebssystem wird nicht mehr unterstützt!", "", "", "", False, System.Windows.MessageBoxImage.None, False)
                Exit Function
            ElseIf os.Version.Major < 6 Then
                '--------- XP -----------
                'hier wird das nur zur absicherung gemacht, da xp sowie so als auf deutsch läuft
                'deutsch / englisch
                language = winInfo.InstalledUICulture.TwoLetterISOLanguageName
            Else
                ' From OS major version 6 onward the language comes from WMI as a numeric code,
                ' and the first non-empty OSLanguage among the returned objects is used.
                Dim oswmi As New ManagementObjectSearcher("SELECT OSArchitecture, OSLanguage FROM Win32_OperatingSystem")
                Dim ManagementObjectCollection As ManagementObjectCollection = oswmi.Get

                For Each moc As ManagementObject In ManagementObjectCollection
                    'Sprache
                    If language = "" Then
                        language = nzStr(moc.GetPropertyValue("OSLanguage"))
                    End If
                Next
            End If

            is64bit = Environment.Is64BitOperatingSystem

            'sprache auswerten
            Select Case language
                ' Maps both the two-letter names from the older path and the numeric WMI codes.
                ' Any value not listed, including an empty string, counts as other.
                Case "de", "3079", "1031", "5127", "4103", "2055"
                    installedLanguage = osLanguage.german
                Case "en", "9", "1033", "2057", "3081", "4105", "5129", "6153", "7177", "8201", "10249", "11273"
                    '1033 = United States
                    '2057 = Britain
                    '3081 = Australien
                    '4105 = Canada
                    '5129 = New Zealand
                    '6153 = Ireland
                    '7177 = South Africa
                    '8201 = Jamaica
                    '10249 = Belize
                    '11273 = Trinidad
                    installedLanguage = osLanguage.english
                Case Else
                    installedLanguage = osLanguage.other
            End Select

            abgeschlossen = True
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
        getOSInfos = abgeschlossen
    End Function

    ''' <summary>
    ''' Stellt fest, ob der aktuell angemeldete User Mitglied in der Administratorengruppe ist.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function aktuellerBenutzerIstAdmin() As Boolean
        Dim istadmin As Boolean = False
        Try
            ' The current user principal and its context are disposed together when the check
            ' ends.
            Using upCurrent As UserPrincipal = UserPrincipal.Current, ctxCurrent As PrincipalContext = upCurrent.Context

                'Die Administratoren dienen blauäugig als Attendant
                Dim adminSid As String = New System.Security.Principal.SecurityIdentifier(System.Security.Principal.WellKnownSidType.BuiltinAdministratorsSid, Nothing).Value
                Using ctxMachine As New PrincipalContext(ContextType.Machine, Nothing), adminGroup As GroupPrincipal = GroupPrincipal.FindByIdentity(ctxMachine, IdentityType.Sid, adminSid)
                    istadmin = upCurrent.IsMemberOf(adminGroup)
                End Using
                ' The domain group is checked only when the local group does not contain the user.
                ' Any exception from that lookup is reported, and the result stays False.
                If Not istadmin Then
                    Using ctxDomain As New PrincipalContext(ContextType.Domain, Nothing), adminGroupDomain As GroupPrincipal = GroupPrincipal.FindByIdentity(ctxDomain, IdentityType.Sid, adminSid)
                        istadmin = upCurrent.IsMemberOf(adminGroupDomain)
                    End Using
                End If
            End Using
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
        Return istadmin
    End Function
End Module
