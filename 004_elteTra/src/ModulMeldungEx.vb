' Appends a tab-separated line with the time, computer name, calling program and text to a log
' file. Relative file names are resolved under the install path.
Option Compare Text

Public Module ModulMeldungEx

    ''' <summary>
    ''' Schreibt einen Eintrag mit Systemdatum ins Log-File
    ''' </summary>
    ''' <param name="Info">Eintrag</param>
    ''' <param name="logDatei">Log-File</param>
    Public Function insertLog(ByRef Info As String, ByVal logDatei As String) As Boolean
        Dim flagErg As Boolean = False
        Try
            ' An empty file name disables logging and still counts as success.
            If logDatei = "" Then
                flagErg = True
                Exit Try
            End If

            Dim file As String
            ' Names starting with \\ or with a drive colon are used as given.
            If Left(logDatei, 2) <> "\\" And Mid(logDatei, 2, 1) <> ":" Then
                file = InstallPfad(False)
                If file = "" Then Exit Try
                file = file & "\" & logDatei
            Else
                file = logDatei
            End If

            Dim log As String

            Dim Programm As String = getName(System.Reflection.Assembly.GetCallingAssembly.Location, "\")
            log = Now & vbTab & getPcName() & vbTab & Programm & vbTab & Info

            Dim fileSystemMeldung As System.IO.StreamWriter
            fileSystemMeldung = Microsoft.VisualBasic.FileIO.FileSystem.OpenTextFileWriter(file, True)
            fileSystemMeldung.WriteLine(log)
            fileSystemMeldung.Close()
            flagErg = True

        Catch ex As Exception
            ' Reported with MsgBox, since showError would log through insertLog again.
            MsgBox(ex.Message, , prgTitle)
        End Try
        Return flagErg
    End Function

End Module
