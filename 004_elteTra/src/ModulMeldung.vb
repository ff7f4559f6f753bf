' Shared error and message reporting built on one ClassMeldungEx instance, actMeldung. showError
' turns an exception, or the current Err object when none is passed, into text and optionally
' appends a stack trace. It sets actErrorCode to fehler and always passes flagLog to actMeldung.
' aBMsgBox and aBMsgBoxX build their texts with getBezeichnungPara and hand them to actMeldung.
' Settings made on actMeldung, such as setLogFile or actEventLog, therefore apply to all of these
' calls.
Option Compare Text
Imports System.Management
Imports System.Windows
Imports Microsoft.Win32

Public Module ModulMeldung

    Public prgTitle As String = "valraNor! fx"
    Public actMeldung As New ClassMeldungEx
    Public Enum errorCode
        ok = 0
        fehler = 1
        warnung = 2
        unknown = 3
    End Enum
    ' Fehlernummer, die ModulString an showError übergibt (0: keine Nummer in der Meldung)
    Public Enum ModulError
        showError = 0
    End Enum
    Public actErrorCode As errorCode

    Public Sub showError(ByVal ex As Exception, Optional ByVal fehlerNummer As Integer = 0, Optional ByVal zusatzInfo As String = "")
        Dim info As String
        Dim trace As String = ""
        Dim regOptions As New ClassRegistrierungOptions("valranor14\Options")

        actErrorCode = errorCode.fehler
        Try

            Dim regKey As RegistryKey = Registry.LocalMachine.OpenSubKey("Software\valraNor\brimeVex fx\System", False)
            Dim flagTrace As Boolean
            If regKey Is Nothing Then
                flagTrace = False
            Else
                flagTrace = nzStr(regKey.GetValue("StackTrace")) = "1"
                regKey.Close()
            End If

            ' A trace is added when Control is held on the UI thread, when the per-user option
            ' System/StackTrace is 1, or when the machine-wide StackTrace value is "1".
            If (isUiThread() AndAlso System.Windows.Input.Keyboard.Modifiers = System.Windows.Input.ModifierKeys.Control) OrElse _
                nzInt(regOptions.getOption("System", "StackTrace", dbFeldTyp.typGanzeZahl, 0)) = 1 OrElse flagTrace Then

                ' Without an exception, the current call stack is used; with an inner exception,
                ' the inner trace replaces the outer one.
                If ex Is Nothing Then
                    trace = Environment.StackTrace
                ElseIf ex.InnerException Is Nothing Then
                    trace = ex.StackTrace
                Else
                    trace = ex.InnerException.StackTrace
                End If
            End If


            If ex Is Nothing Then
                info = "Error " & Err.Number & ": " & Err.Description
            Else
                info = ex.Message
            End If
            If fehlerNummer <> 0 Then info = info & vbNewLine & "FehlerNummer: " & fehlerNummer
            If zusatzInfo <> "" Then info = info & vbNewLine & vbNewLine & zusatzInfo
            If trace <> "" Then info = info & vbNewLine & vbNewLine & "Stack-Trace:" & vbNewLine & trace & vbNewLine & vbNewLine
            ' With no event log set, the text goes to the log file even when boxes are switched
            ' off.
            actMeldung.showMeldung(info, , , , True, , EventLogEntryType.Error, MessageBoxImage.Error)
        Catch exx As Exception
            ' Reached when reading the settings fails; showMeldung catches its own failures.
            MessageBox.Show(exx.Message, prgTitle, MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    Public Sub aBMsgBox(ByVal bezeichnung As String, Optional ByVal info1 As String = "", Optional ByVal info2 As String = "", Optional ByVal info3 As String = "", Optional ByVal flagShowBoxAlways As Boolean = False, Optional ByVal msgBoxImage As System.Windows.MessageBoxImage = Nothing, Optional flagLog As Boolean = False)
        Try
            Dim msg As String = getBezeichnungPara(bezeichnung, info1, info2, info3)
            ' flagShowBoxAlways maps to flagBox and shows the box even when actShowBox is False.
            actMeldung.showMeldung(msg, , , , flagLog, flagShowBoxAlways, EventLogEntryType.Information, msgBoxImage)
        Catch ex As Exception
            showError(ex, 0)
        End Try
    End Sub
    Public Function aBMsgBoxX(ByVal bezeichnung As String, buttons As MessageBoxButton, ByVal logDefaultErg As MessageBoxResult, Optional ByVal title As String = "", Optional ByVal info1 As String = "", Optional ByVal info2 As String = "", Optional ByVal info3 As String = "", Optional ByVal flagShowBoxAlways As Boolean = False, Optional ByVal msgBoxImage As System.Windows.MessageBoxImage = Nothing, Optional flagLog As Boolean = False) As MessageBoxResult
        ' logDefaultErg is the answer when no box is shown, for example when boxes are off or an
        ' event log is set, and also when building the text fails.
        Dim erg As MessageBoxResult = logDefaultErg
        Try
            Dim msg As String = getBezeichnungPara(bezeichnung, info1, info2, info3)
            erg = actMeldung.showMeldung(msg, title, logDefaultErg, buttons, flagLog, flagShowBoxAlways, EventLogEntryType.Information, msgBoxImage)
        Catch ex As Exception
            showError(ex, 0)
        End Try
        Return erg
    End Function

End Module
