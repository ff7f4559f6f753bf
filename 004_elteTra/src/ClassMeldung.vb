Imports System.Windows

''' <summary>
''' Abstract message sink. showMeldung returns the button pressed, or defaultErg when no box is
''' shown; each subclass decides whether to show, log or both.
''' </summary>
Public MustInherit Class ClassMeldung

    ''' <summary>
    ''' Meldung anzeigen
    ''' </summary>
    ''' <param name="info">Meldungstext</param>
    ''' <param name="flagLog">ignorieren - das Log-File hat keine aB-Block-Struktur</param>
    ''' <param name="flagBox">True - Meldung unabhängig von Konfiguration (actShowBox) anzeigen - irrelevant, die Meldung ist immer angezeigt</param>
    ''' <param name="eventLogTyp">irrelevant</param>
    Public MustOverride _
        Function showMeldung(ByVal info As String, _
                             Optional ByVal titel As String = "", _
                             Optional ByVal defaultErg As MessageBoxResult = MessageBoxResult.OK, _
                             Optional ByVal buttons As MessageBoxButton = MessageBoxButton.OK, _
                             Optional ByVal flagLog As Boolean = False, _
                             Optional ByVal flagBox As Boolean = False, _
                             Optional eventLogTyp As System.Diagnostics.EventLogEntryType = EventLogEntryType.Information, _
                             Optional ByVal msgBoxImage As MessageBoxImage = MessageBoxImage.None) _
       As MessageBoxResult

End Class
