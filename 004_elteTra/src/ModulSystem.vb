Option Compare Text

Imports System.Security.AccessControl
Imports System.Security.Principal
Imports System.Management
Imports System.ComponentModel
Imports System.IO
Imports System.Reflection
Imports System.Net
Imports System.Net.Sockets
Imports System.Runtime.InteropServices

''' <summary>
''' Allgemeine Sachen zum System-Handling
''' </summary>
Public Module ModulSystem

    Public Const actRegisterName As String = "artbase14"
    ''' <summary>
    ''' The options object is created from the key "artbase14\Options", so changing
    ''' actRegisterName changes that key as well.
    ''' </summary>
    Public actOptionsAllgemein As New ClassRegistrierungOptions(actRegisterName & "\Options")

    ''' <summary>
    ''' Returns a new Global Unique Identieifier as String-Value
    ''' </summary>
    ''' <returns>a new UID as String-Value</returns>
    Function newGUID() As String
        newGUID = ""
        Try
            newGUID = System.Guid.NewGuid.ToString()
        Catch err As Exception
            showError(err, 0, "")
        End Try
    End Function

    ''' <summary>
    ''' Gibt PC-Namen als String zurück
    ''' </summary>
    ''' <returns>PC-Name als String</returns>
    Function getPcName() As String
        getPcName = ""
        Try
            getPcName = Environment.MachineName
        Catch err As Exception
            showError(err, 0, "")
        End Try

    End Function
    ''' <summary>
    ''' Gibt CommandLine als String zurück
    ''' </summary>
    ''' <returns>aktuelle Commandline als String zurück</returns>
    Function getCmdLine() As String
        getCmdLine = ""
        Try
            getCmdLine = Environment.CommandLine
        Catch err As Exception
            showError(err, 0, "")
        End Try

    End Function

    ''' <summary>
    ''' Ermittelt aus dem Startpfad den Installations-Pfad
    ''' </summary>
    ''' <returns>String des Installationspfades</returns>
    Function InstallPfad(Optional ByVal not_cmdLine As Boolean = False) As String
        InstallPfad = ""
        Try
            ' A program_path option on the command line takes precedence unless not_cmdLine is
            ' True. An empty result falls back to the executable's folder.
            If not_cmdLine = False Then InstallPfad = getOption(getCmdLine(), "program_path")
            If InstallPfad = "" Then
                InstallPfad = Path.GetDirectoryName(System.Diagnostics.Process.GetCurrentProcess.MainModule.FileName)
                ' The trailing backslash is trimmed so callers can append "\name". A root
                ' install such as "C:\app.exe" gives "C:\", which becomes "C:".
                If Right(InstallPfad, 1) = "\" Then
                    InstallPfad = Left(InstallPfad, InstallPfad.Length - 1)
                End If
            End If

        Catch err As Exception
            showError(err, 0, "")
        End Try

    End Function
    ''' <summary>
    ''' Gibt das Währungssymbol in Abhängigkeit von den akt. Spracheinstellungen als String zurück
    ''' </summary>
    Function getWährung() As String
        getWährung = ""
        Try
            getWährung = System.Globalization.NumberFormatInfo.CurrentInfo.CurrencySymbol
        Catch err As Exception
            showError(err, 0, "")
        End Try
    End Function
    ''' <summary>
    ''' Gibt das Dezimalzeichen in Abhängigkeit vom akt. Landes als String zurück
    ''' </summary>
    ''' <returns>String des Dezimalzeichen</returns>
    Function getDezimalKommaZeichen() As String
        getDezimalKommaZeichen = ""
        Try
            getDezimalKommaZeichen = System.Globalization.NumberFormatInfo.CurrentInfo.NumberDecimalSeparator
        Catch err As Exception
            showError(err, 0, "")
        End Try
    End Function
    Function isUiThread() As Boolean
        isUiThread = False
        Try
            ' Any STA thread counts as a UI thread here, including STA threads that own no
            ' window.
            isUiThread = System.Threading.Thread.CurrentThread.GetApartmentState = System.Threading.ApartmentState.STA
        Catch err As Exception
            showError(err, 0, "")
        End Try
    End Function

    Sub getAppVersion(ByVal datei As String, ByRef versShort As Double, ByRef versLong As String)
        Try
            Dim versinfo As FileVersionInfo = FileVersionInfo.GetVersionInfo(datei)
            ' versShort is built from major.minor only, e.g. "5.2". versLong adds the build,
            ' e.g. "5.2.1234". The revision part is ignored. On failure, both ByRef values
            ' keep what the caller passed in.
            Dim c As String = versinfo.FileMajorPart & "." & versinfo.FileMinorPart
            versShort = versionToDbl(c)
            versLong = c & "." & versinfo.FileBuildPart
        Catch err As Exception
            showError(err, 0, "")
        End Try
    End Sub


    Function openDokumentShell(ByVal Datei As String, Optional WindowStyle As AppWinStyle = AppWinStyle.NormalFocus, Optional parameters As String = "") As Boolean

        openDokumentShell = False
        Try
            If Datei = "" Then Exit Function
            ' Process.Start returns Nothing when no new process is started, so this can return
            ' False even though the document was opened.
            openDokumentShell = Process.Start(Datei, parameters) IsNot Nothing

        Catch win32err As Win32Exception
            ' The file name is passed to showError only for this one error code.
            showError(win32err, 0, If(win32err.ErrorCode = -2147467259, Datei, ""))
        Catch err As Exception
            showError(err, 0, err.GetType.ToString)
        End Try
    End Function

    Function getTempOrdnerSystem() As String
        getTempOrdnerSystem = ""
        Try
            getTempOrdnerSystem = System.IO.Path.GetTempPath

            ' GetTempPath ends with a backslash, which is trimmed to match InstallPfad.
            If Right(getTempOrdnerSystem, 1) = "\" Then
                getTempOrdnerSystem = Left(getTempOrdnerSystem, getTempOrdnerSystem.Length - 1)
            End If
        Catch err As Exception
            showError(err, 0, "")
        End Try
    End Function


    ''' <summary>
    '''     Quelle: http://support.microsoft.com/kb/317109/de
    ''' 
    '''     COM-Objekt ordentlich freigeben.
    ''' 
    '''     Eine weitere "Hilfestellung" auf die vorige Methode ist ein Call ByRef, das sämtliche übrigen
    '''     Interface-Referenzen gleich beseitigt, nachdem das Objekt freigegeben wurde. Das ist praktischer,
    '''     als auf die Rückgabe der Methodenreferenz zu warten und die einzelnen Referenzvariablen auf Nothing
    '''     zu setzen.
    ''' </summary>
    ''' <param name="obj">Das Objekt, das freigegeben werden soll</param>
    Sub releaseComObjectBasis(ByRef obj As Object)
        Try
            If obj Is Nothing Then Exit Sub
            ' The object's variable in the caller is cleared via ByRef. A full GC.Collect runs
            ' on every call, so avoid calling this in loops.
            Marshal.ReleaseComObject(obj)
            obj = Nothing
            GC.Collect()
        Catch err As Exception
            showError(err, 0, "")
        End Try
    End Sub

    Function getWindowsKonto(ByVal konto As WellKnownSidType) As NTAccount
        getWindowsKonto = Nothing
        Try
            ' A Nothing domain SID only works for well-known types that need no domain. Other
            ' types, or a failed Translate, return Nothing.
            Dim r As New SecurityIdentifier(konto, Nothing)
            getWindowsKonto = r.Translate(GetType(NTAccount))

        Catch err As Exception
            showError(err, 0, "")
        End Try
    End Function

    ''' <summary>
    ''' Fügt einer Datei eine Berechtigung für einen bestimmten Benutzer hinzu
    ''' </summary>
    ''' <param name="datei">Datei, der das Recht hinzugefügt werden muss</param>
    ''' <param name="konto">Konto für das das Recht gelten soll</param>
    ''' <param name="rechte">Derechte, die hinzugefügt werden</param>
    ''' <param name="zugriff">erlauben oder verbieten</param>
    ''' <returns>true, wenn recht hinzugefügt werden konnte, sonst false</returns>
    Function dateiBerechtigungSetzen(ByVal datei As String, ByVal konto As NTAccount, ByVal rechte As FileSystemRights, ByVal zugriff As AccessControlType) As Boolean
        dateiBerechtigungSetzen = False
        Try
            ' A missing file returns False without reporting an error.
            If File.Exists(datei) = False Then Exit Function
            Dim sec As FileSecurity = File.GetAccessControl(datei)
            If sec Is Nothing Then Exit Function

            ' Rules are keyed by the account's "DOMAIN\name" string. A Nothing account throws
            ' and returns False.
            Dim hinzuFügenderACL As New System.Security.AccessControl.FileSystemAccessRule(konto.ToString, rechte, zugriff)
            sec.AddAccessRule(hinzuFügenderACL)
            ' If the caller may not change the ACL, the UnauthorizedAccessException is
            ' swallowed and False is returned without showError.
            File.SetAccessControl(datei, sec)
            dateiBerechtigungSetzen = True

        Catch nichtBerechtigt As UnauthorizedAccessException
        Catch err As Exception
            showError(err, 0, "")
        End Try
    End Function

    ''' <summary>
    ''' ermittelt aus einer Server-Datei-Angabe den Rechnernamen
    ''' </summary>
    ''' <param name="pfad">Pfad, dessen Rechnername ermittelt werden soll</param>
    ''' <returns>e.g. rechnername14</returns>
    Function getRechnerNameFromPfad(ByVal pfad As String) As String
        getRechnerNameFromPfad = ""
        Try
            Dim newPfad As String = localPathToUNCPath(pfad)
            ' A path that does not map to a network drive belongs to the local machine.
            If newPfad.StartsWith("\\") = False Then
                getRechnerNameFromPfad = getPcName()
                Exit Function
            End If
            ' "\\srv14\share\x" becomes "srv14\share\x"; the backslash is at 6, giving
            ' "srv14". "\\srv14" alone gives "srv14".
            newPfad = Mid(newPfad, 3)
            Dim i As Integer = InStr(newPfad, "\")

            If i = 0 Then
                getRechnerNameFromPfad = newPfad
                Exit Function
            End If

            getRechnerNameFromPfad = Left(newPfad, i - 1)
        Catch err As Exception
            showError(err, 0, "")
        End Try
    End Function


    ''' <summary>
    ''' gibt die IP-Adresse zu einem SERVER-Namen zurück
    ''' </summary>
    ''' <param name="rechnerName">Name des Rechners, von dem die IP-Adresse zurückgegeben werden soll</param>
    ''' <returns>die IP-Adresse</returns>
    Function getIPAdresseZuRechnername(ByVal rechnerName As String) As String
        Dim ipAdresse0 As String = "", Erg As String = ""
        Try
            Dim IPHost As System.Net.IPHostEntry = System.Net.Dns.GetHostEntry(rechnerName)
            If IPHost Is Nothing Then Return Erg
            Dim Addr As IPAddress
            ' An IPv4 address is preferred. The first address of another family is kept only
            ' as a fallback. An empty list returns "".
            For Each Addr In IPHost.AddressList
                If Addr.AddressFamily = AddressFamily.InterNetwork Then
                    ipAdresse0 = Addr.ToString
                    Exit For
                ElseIf ipAdresse0 = "" Then
                    ipAdresse0 = Addr.ToString
                End If
            Next
            Erg = ipAdresse0
        Catch err As Exception
            showError(err, 0, "")
        End Try

        Return Erg
    End Function
    ''' <summary>
    ''' wandelt einen lokalen in einen UNC Pfad um
    ''' </summary>
    ''' <param name="pfad">der zu wandelnde Pfad</param>
    ''' <returns>Beispiel: c:\temp => \\xyz\temp</returns>
    Function localPathToUNCPath(ByVal pfad As String) As String
        localPathToUNCPath = pfad

        Try
            ' Empty and UNC paths are returned unchanged.
            If pfad = "" OrElse pfad.StartsWith("\\") Then Exit Function
            Using mc As New System.Management.ManagementClass("Win32_NetworkConnection")
                Using instances As ManagementObjectCollection = mc.GetInstances()
                    For Each instance As ManagementObject In instances
                        Using instance
                            Dim localname As String = nzStr(instance.GetPropertyValue("LocalName"))
                            ' Only the first character, the drive letter, is compared, case-insensitively
                            ' under Option Compare Text. The first matching connection wins; with no match
                            ' the path stays unchanged. "Z:\daten\a.txt" with LocalName "Z:" and
                            ' RemotePath "\\srv\share" gives "\\srv\share\daten\a.txt".
                            If Left(localname, 1) = Left(pfad, 1) Then
                                localPathToUNCPath = Replace(pfad, localname, nzStr(instance.GetPropertyValue("RemotePath")))
                                Exit Function
                            End If
                        End Using
                    Next
                End Using
            End Using

        Catch err As Exception
            showError(err, 0, "")
        End Try
    End Function
    Function getMemoryStream(ByVal stream As Stream) As MemoryStream
        ' The 32768-byte buffer is read until Read returns 0. The source stream is neither
        ' closed nor rewound.
        Dim bytes(32767) As Byte
        Dim ms As New System.IO.MemoryStream
        getMemoryStream = Nothing
        Try
            Do
                Dim NumBytesRead As Integer
                NumBytesRead = stream.Read(bytes, 0, bytes.Length)
                If NumBytesRead <= 0 Then
                    ' Rewound so the caller reads from the start. On an exception Nothing is
                    ' returned and the partial copy is dropped.
                    ms.Position = 0
                    getMemoryStream = ms
                    Exit Function
                End If
                ms.Write(bytes, 0, NumBytesRead)
            Loop
        Catch err As Exception
            showError(err, 0, "")
        End Try
    End Function

    Function getMemoryStream(ByVal text As String) As MemoryStream
        getMemoryStream = Nothing
        Try
            Dim byteArray() As Byte = stringToBytes(text)
            ' The stream is read-only over the converted bytes.
            getMemoryStream = New MemoryStream(byteArray, False)
        Catch err As Exception
            showError(err, 0, "")
        End Try
    End Function


End Module
