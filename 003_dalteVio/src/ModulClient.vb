' Sets up the encrypted WCF duplex TCP connection to the server interface and checks that the
' server's interface version matches the client. openRemoteClientTcp builds the address,
' configures the binding through initTcpBinding, opens the channel factory with Windows
' credentials and returns the proxy only after checkInterfaceVersion accepts it. The factory goes
' back to the caller by reference, and the caller closes it.
Imports System.Net
Imports System.Net.Security
Imports System.ServiceModel
Imports System.ServiceModel.Channels
Imports System.ServiceModel.Description

Public Module ModulClient


    Public Function openRemoteClientTcp(serverAddress As String, serverPort As Integer, _
                                        serverUser As String, serverPassword As String, serverDomain As String, _
                                     Callbacks As elteTra.IServerInterfaceWebCallbacks, _
                                     ByRef cf As DuplexChannelFactory(Of IServerInterfaceWebEx), _
                                     ByRef startUpdate As elteTra.ModulObjTypConst.startUpdateTyp, _
                                     ByRef updateInfo As String, _
                                     Optional inklMeldung As Boolean = True) As IServerInterfaceWebEx

        Dim funcAnswer As IServerInterfaceWebEx = Nothing

        Try

            Dim strVerbindung As String = "net.tcp://" & serverAddress & ":" & serverPort & "/ClassServerInterfaceWebEx"

            Dim binding As NetTcpBinding = New NetTcpBinding

            initTcpBinding(binding)

            Dim send_address As EndpointAddress = New EndpointAddress(strVerbindung)

            ' The Callbacks object receives the server's calls to the client. The factory is
            ' handed back through ByRef cf, and closing it is up to the caller.
            cf = New DuplexChannelFactory(Of IServerInterfaceWebEx)(Callbacks, binding, send_address)

            elteTra.ModulRemote.initEndPoint(cf.Endpoint)

            ' Windows credentials, to match the Windows client credential type set in
            ' initTcpBinding.
            cf.Credentials.Windows.ClientCredential.UserName = serverUser
            cf.Credentials.Windows.ClientCredential.Password = serverPassword
            cf.Credentials.Windows.ClientCredential.Domain = serverDomain

            cf.Open()
            Dim duplexProxy = cf.CreateChannel()


            If Not duplexProxy Is Nothing Then

                Dim checkInterfaceVersionX As Boolean = checkInterfaceVersion(duplexProxy, startUpdate, updateInfo, inklMeldung)
                ' On a version mismatch the factory is closed here and cf is set to Nothing, so
                ' the caller's own cleanup finds nothing left to close.
                If checkInterfaceVersionX = False Then
                    cf.Close()
                    cf = Nothing
                    Exit Try
                End If

                funcAnswer = duplexProxy

            End If
        Catch ex As Exception

            ' With inklMeldung False, a connection error produces no message and the result is
            ' simply Nothing.
            If inklMeldung Then
                elteTra.ModulMeldung.showError(ex)
            End If
        End Try

        Return funcAnswer
    End Function

    '02.10.2014
    Public Function checkInterfaceVersion(serverInterface As IServerInterfaceWebEx, _
                                          ByRef startUpdate As elteTra.ModulObjTypConst.startUpdateTyp, _
                                          ByRef updateInfo As String, _
                                          Optional inklMeldung As Boolean = True) As Boolean
        ' Reads the server's "version" value as a date and compares it with a fixed date in this
        ' client. A newer server means the client needs an update, an older server only produces a
        ' message, and only an exact match returns True.
        Dim funcAnswer As Boolean = False

        Try
            ' Outputs are reset so a successful check leaves no stale update request behind.
            startUpdate = elteTra.ModulObjTypConst.startUpdateTyp.keinUpdate
            updateInfo = ""

            Dim serverInterfaceVersion As Date = ModulDateTimeEx.checkDate(serverInterface.getServiceInfo.getValue("version"), Nothing, Nothing, Nothing, "").Value

            If serverInterfaceVersion > #5/27/2015# Then
                updateInfo = "Der Remote-Zugriff auf den Server funktioniert nicht, da lokal nicht die aktuelle Programm-Version installiert ist."
                startUpdate = elteTra.ModulObjTypConst.startUpdateTyp.updateErforderlich
            ElseIf serverInterfaceVersion < #5/27/2015# Then
                If inklMeldung Then elteTra.ModulMeldung.aBMsgBox("Der Remote-Zugriff auf den Server funktioniert nicht, da auf dem Server nicht die aktuelle Programm-Version installiert ist. Starten Sie das Online-Update auf dem Server.")
            Else
                'keep going
                funcAnswer = True
            End If
        Catch ex0002 As ActionNotSupportedException
            ' WCF raises this when the server does not support the called operation, which is
            ' treated here as a version difference that needs an update.
            updateInfo = "Der Remote-Zugriff auf den Server funktioniert evtl. aufgrund von Versions-Unterschieden nicht."
            startUpdate = elteTra.ModulObjTypConst.startUpdateTyp.updateErforderlich
        Catch ex As Exception
            If inklMeldung Then elteTra.ModulMeldung.showError(ex)
        End Try

        Return funcAnswer
    End Function

    Public Sub initTcpBinding(binding As NetTcpBinding)

        Try

            ' 2147483647 is Int32.MaxValue. This effectively removes message and buffer size
            ' limits, and the 7-day timeouts allow very long operations.
            binding.MaxReceivedMessageSize = 2147483647
            binding.MaxBufferSize = 2147483647
            binding.MaxBufferPoolSize = 2147483647
            binding.ReceiveTimeout = New TimeSpan(7, 0, 0, 0)
            binding.SendTimeout = New TimeSpan(7, 0, 0, 0)

            binding.ReaderQuotas = System.Xml.XmlDictionaryReaderQuotas.Max

            ' Transport security with encryption and signing, authenticating the client with
            ' Windows credentials.
            binding.Security.Mode = SecurityMode.Transport
            binding.Security.Transport.ProtectionLevel = ProtectionLevel.EncryptAndSign


            'Client-auth. By Default windows
            binding.Security.Transport.ClientCredentialType = TcpClientCredentialType.Windows

        Catch ex As Exception
            elteTra.ModulMeldung.showError(ex)
        End Try
    End Sub
End Module
