' Reads and writes Windows registry values: a general value reader, a helper that adds or removes
' a value under the CurrentVersion branch (for example autostart entries), a pending-reboot check,
' and a setting that picks the Internet Explorer engine for an executable's embedded browser
' control. Each routine opens and closes its own key. None of them throws; each reports exceptions
' through showError. On failure callers get Nothing, False or no change.
Option Compare Text

Imports Microsoft.Win32

Imports elteTra
Public Module ModulRegistrierung

#Region "Konstanten"
#End Region

#Region "Registry"
    ''' <summary>
    ''' Opens the subkey read-only under the given hive and returns the raw value. It returns
    ''' Nothing when the key or the value does not exist, or after an exception has been reported.
    ''' </summary>
    Public Function getRegistryValue(ByVal gruppe As RegistryKey, ByVal schlüsselPfad As String, ByVal feld As String) As Object
        Dim wert As Object = Nothing
        Try
            Using schlüssel As RegistryKey = gruppe.OpenSubKey(schlüsselPfad, False)
                If schlüssel Is Nothing Then Exit Function
                wert = schlüssel.GetValue(feld)
            End Using
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
        Return wert
    End Function


    'setzt einen spezifischen programmnamen in die regestry key autostart
    Public Sub setRegkeyAutostart(ByVal gruppe As RegistryKey, ByVal schlüssel As String, ByVal feldname As String, Optional ByVal daten As String = "", Optional ByVal löschen As Boolean = False)
        Try
            Dim regkey As RegistryKey
            ' The path always starts at Software\Microsoft\Windows\CurrentVersion, so schlüssel is
            ' a relative name such as Run. The key is opened writable, and if it is missing the
            ' call ends silently.
            regkey = gruppe.OpenSubKey("Software\Microsoft\Windows\CurrentVersion\" & schlüssel, True)
            If regkey Is Nothing Then Exit Sub

            If löschen Then
                ' Passing False makes deleting a value that does not exist a no-op instead of an
                ' exception.
                regkey.DeleteValue(feldname, False)
            Else
                regkey.SetValue(feldname, daten)
            End If

            regkey.Close()
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub
#End Region

#Region "Windows"
    Public Function checkNeustartNotwendig() As Boolean
        Dim neustartNötig As Boolean = False
        Try
            Dim regkey As RegistryKey = Registry.LocalMachine.OpenSubKey("System\CurrentControlSet\Control\Session Manager", False)
            If regkey Is Nothing Then Exit Function


            Dim pendingFileRenameOperations As String()
            ' PendingFileRenameOperations is a multi-string value, and a missing value casts to
            ' Nothing.
            pendingFileRenameOperations = CType(regkey.GetValue("PendingFileRenameOperations"), String())
            regkey.Close()

            ' A reboot counts as pending only when the list exists and has at least one entry.
            neustartNötig = (Not pendingFileRenameOperations Is Nothing) AndAlso pendingFileRenameOperations.Length > 0
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
        Return neustartNötig
    End Function


    ''' <summary>
    ''' Setzt in der Registry die Version der aBMainFX-Anwendung
    ''' auf die installierte IE-Version:
    ''' Win 7: IE 8
    ''' Win 8: IE 10
    ''' Win 8.1: IE 10
    ''' Win 10: Edge
    ''' </summary>
    Public Sub checkIEEngine(Optional ByVal exeName As String = "")
        Dim regkey As RegistryKey = Nothing
        Dim svcVersion As Object = Nothing
        Dim versionStrg As String
        Dim versionZahl As Integer
        Try

            regkey = Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Internet Explorer", False)
            If Not regkey Is Nothing Then
                svcVersion = regkey.GetValue("svcVersion")
                If isNullObj(svcVersion) Then svcVersion = regkey.GetValue("Version")
                regkey.Close()
            End If

            ' With no readable version the emulation value defaults to 8000. Otherwise the major
            ' part is scaled by 1000, so svcVersion 11.0.9600 gives 11000. A numeric string
            ' without a dot is used as is, and anything else leaves 0.
            If isNullObj(svcVersion) Then
                versionZahl = 8000
            Else
                versionStrg = nzStr(svcVersion)
                If versionStrg.Contains(".") Then
                    versionZahl = nzInt(versionStrg.Substring(0, versionStrg.IndexOf("."c))) * 1000
                ElseIf IsNumeric(versionStrg) Then
                    versionZahl = nzInt(versionStrg)
                End If
            End If


            ' Writes a DWORD, named after the executable, under the current user's
            ' FEATURE_BROWSER_EMULATION key. This makes the WebBrowser control in that process
            ' render as that IE version. If the key is missing, nothing is written.
            regkey = Registry.CurrentUser.OpenSubKey("SOFTWARE\Microsoft\Internet Explorer\Main\FeatureControl\FEATURE_BROWSER_EMULATION", True)
            If regkey Is Nothing Then Exit Sub

            If exeName = "" Then exeName = "aBMainFX.exe"
            regkey.SetValue(exeName, versionZahl, RegistryValueKind.DWord)
        Catch ex As Exception
            showError(ex, 0, "")
        Finally
            ' Closes whichever key regkey points to last; the read-only key was already closed
            ' before regkey was reassigned.
            If Not regkey Is Nothing Then regkey.Close()
        End Try
    End Sub

#End Region

End Module
