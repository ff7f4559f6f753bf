' Owns the connection to the server: it keeps the address and credentials, builds a duplex TCP
' channel through ModulClient.openRemoteClientTcp with a fresh callback object, and exposes the
' resulting interface that ClassClientSitzung calls. close drops the interface and closes the
' channel factory, and a fault on the factory is reported to the user in a message box.
Imports System.ServiceModel
Imports System.Windows
Imports elteTra

Public Class ClassClientVerbindung
    Public actIP As String
    Public actInterface As IServerInterfaceWebEx = Nothing
    ''' <summary>
    ''' Declared WithEvents so actCf_Faulted follows whichever factory is assigned here; setting it
    ''' to Nothing in close detaches the handler.
    ''' </summary>
    Private WithEvents actCf As DuplexChannelFactory(Of IServerInterfaceWebEx) = Nothing
    Public actCb As ClassServerInterfaceWebCallbacks
    Private actServerIP As String
    Private actServerPort As Integer
    Private actServerUser As String
    Private actServerPassword As String
    Private actServerDomain As String

    Public Sub New(ByVal serverIP As String, _
                   ByVal serverPort As Integer, _
                   ByVal serverUser As String, _
                   ByVal serverPassword As String, _
                   ByVal serverDomain As String)
        Try
            actIP = serverIP
            actServerIP = serverIP
            actServerPort = serverPort
            actServerUser = serverUser
            actServerPassword = serverPassword
            actServerDomain = serverDomain
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    Public Function open(ByRef startUpdate As startUpdateTyp, ByRef updateInfo As String, Optional ByVal inklMeldung As Boolean = True) As Boolean
        open = False
        Try
            ' A new callback object for each open, so a reopened channel does not reuse the
            ' previous one.
            actCb = New ClassServerInterfaceWebCallbacks
            actInterface = ModulClient.openRemoteClientTcp(actServerIP,
                                                           actServerPort,
                                                           actServerUser,
                                                           actServerPassword,
                                                           actServerDomain,
                                                           actCb,
                                                           actCf,
                                                           startUpdate,
                                                           updateInfo,
                                                           inklMeldung)
            ' Success is judged only by whether an interface came back; exceptions are shown and
            ' yield False.
            open = Not (actInterface Is Nothing)
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Function

    Public Sub close()
        Try
            ' The interface reference is only dropped; the factory that created it is closed next.
            If Not actInterface Is Nothing Then
                actInterface = Nothing
            End If
            If Not actCf Is Nothing Then
                actCf.Close()
                actCf = Nothing
            End If
            actCb = Nothing
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    Private Sub actCf_Faulted(sender As Object, e As EventArgs) Handles actCf.Faulted
        Try
            aBMsgBox("Verbindungs-Fehler", "", "", "", False, MessageBoxImage.None, False)
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

End Class
