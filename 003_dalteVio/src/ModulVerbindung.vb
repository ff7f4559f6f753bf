' Starts a WCF service host for ClassServerInterfaceWebEx on a local net.tcp endpoint, with the
' binding set up by ModulClient.initTcpBinding. The channel is opened through
' ModulRemote.openKanal. The host is returned only if that call succeeds; otherwise the result is
' Nothing, and an exception is passed to showError and also yields Nothing.
Imports System.ServiceModel
Imports System.ServiceModel.Description
Imports elteTra

Public Module ModulVerbindung

    Public Function startObjektServerTcp(ByVal serverPort As Integer, ByVal anzahlVerbindungen As Integer) As ServiceHost
        Dim adresse As String
        Dim tcpBinding As NetTcpBinding
        Dim host As ServiceHost = Nothing

        startObjektServerTcp = Nothing
        Try
            adresse = "net.tcp://localhost:" & serverPort & "/ClassServerInterfaceWebEx"
            tcpBinding = New NetTcpBinding
            ModulClient.initTcpBinding(tcpBinding)

            host = New ServiceHost(GetType(ClassServerInterfaceWebEx))

            Dim throttling As New ServiceThrottlingBehavior
            ' One value caps calls, instances and sessions alike; for example, 10 allows at most
            ' ten of each at once.
            throttling.MaxConcurrentCalls = anzahlVerbindungen
            throttling.MaxConcurrentInstances = anzahlVerbindungen
            throttling.MaxConcurrentSessions = anzahlVerbindungen
            host.Description.Behaviors.Add(throttling)

            host.AddServiceEndpoint(GetType(IServerInterfaceWebEx), tcpBinding, adresse)

            If Not ModulRemote.openKanal(host, "net.tcp", serverPort, "ClassServerInterfaceWebEx", True) Then Exit Function

            startObjektServerTcp = host
        Catch ex As Exception
            showError(ex)
        End Try
    End Function

End Module
