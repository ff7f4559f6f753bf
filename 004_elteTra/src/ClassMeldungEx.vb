' Routes messages either to a Windows event log or to a log file and a WPF message box, and raises
' eventMeldung for each message handled. When actEventLog is set, only the event-log entry is
' written. Otherwise flagLog or actLogAll enables the file entry through insertLog, and flagBox or
' actShowBox enables the box. setLogFile changes the file and both switches together. resetLogFile
' restores the field defaults, including actShowBox = True, whatever the constructor argument was.
Option Compare Text
Imports System.Windows

''' <summary>
''' Klasse zum Anzeigen von Meldungen
''' </summary>
Public Class ClassMeldungEx
    Inherits ClassMeldung

    Public actLogFile As String = "error.log"
    Public actShowBox As Boolean = True
    Public actLogAll As Boolean = False
    Public actEventLog As EventLog

    Public Event eventMeldung(info As String)

    Sub New(Optional showBox As Boolean = True)
        actShowBox = showBox
    End Sub

    ''' <summary>
    ''' Meldung anzeigen oder ins Log-File schreiben
    ''' </summary>
    ''' <param name="info">Meldungstext</param>
    ''' <param name="flagLog">True - Meldung ins Log schreiben</param>
    ''' <param name="flagBox">True - Meldung unabhängig von Konfiguration (actShowBox) anzeigen</param>
    Overrides Function showMeldung(info As String, Optional titel As String = "", Optional defaultErg As System.Windows.MessageBoxResult = MessageBoxResult.OK, Optional ByVal buttons As MessageBoxButton = MessageBoxButton.OK, Optional ByVal flagLog As Boolean = False, Optional flagBox As Boolean = False, Optional eventLogTyp As EventLogEntryType = EventLogEntryType.Information, Optional msgBoxImage As MessageBoxImage = Nothing) As MessageBoxResult
        ' Returned unchanged when no box is shown or showing fails, so callers that only log still
        ' get a defined answer.
        Dim erg As MessageBoxResult = defaultErg
        Try
            If actEventLog Is Nothing Then
                If flagLog Or actLogAll Then insertLog(info, actLogFile)

                If flagBox Or actShowBox Then
                    If titel = "" Then titel = prgTitle
                    erg = MessageBox.Show(info, titel, buttons, msgBoxImage)
                End If
            Else
                actEventLog.WriteEntry(info, eventLogTyp)
            End If
            ' Not raised if writing the log, the box or the event entry throws.
            RaiseEvent eventMeldung(info)
        Catch ex As Exception
            ' Shown directly rather than through showError, whose own output goes back through
            ' showMeldung.
            MessageBox.Show(ex.Message, prgTitle, MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
        Return erg
    End Function

    Public Sub setLogFile(ByVal file As String, showBox As Boolean, logAll As Boolean)
        Try
            actLogFile = file
            actShowBox = showBox
            actLogAll = logAll
        Catch ex As Exception
            showError(ex, 0)
        End Try
    End Sub

    Public Sub resetLogFile()
        Try
            actLogFile = "error.log"
            actShowBox = True
            actLogAll = False
        Catch ex As Exception
            showError(ex, 0)
        End Try
    End Sub

End Class
