''' <summary>
''' Der Windows-Dienst (Name aus aBServerServiceFX.ini, serviceName)
''' </summary>
Public Class ClassServerService
    Inherits ServiceBase

    Private actEinstellungen As ClassServiceEinstellungen

    Public Sub New(ByVal einstellungen As ClassServiceEinstellungen)
        actEinstellungen = einstellungen
        ' ServiceBase.Run expects ServiceName to be set, so the constructor takes it from the
        ' settings.
        ServiceName = einstellungen.actServiceName
    End Sub

    Protected Overrides Sub OnStart(ByVal args() As String)
        If Not startServer(actEinstellungen) Then
            ' startServer can fail partway, after the database or some hosts are already open;
            ' stopServer closes whatever is open before the exception reports the failed start.
            stopServer()
            ' Der Dienststeuerung den Fehlschlag melden
            Throw New InvalidOperationException(ServiceName & " konnte nicht gestartet werden (siehe " & actMeldung.actLogFile & ").")
        End If
    End Sub

    Protected Overrides Sub OnStop()
        stopServer()
    End Sub

End Class
