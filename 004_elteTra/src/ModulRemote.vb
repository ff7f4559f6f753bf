Imports System.ServiceModel
Imports System.ServiceModel.Description
Public Module ModulRemote

    ''' <summary>
    ''' Der Standard Name des WCF Dienstes
    ''' </summary>
    Public Const actDefaultServerServiceName As String = "zennoNia"

    ''' <summary>
    ''' Öffnen eines Rahmenkanals
    ''' des WCF Dienstes.
    ''' </summary>
    ''' <param name="kanal">Der Kanal.</param>
    ''' <param name="ProtokollInfo">Die Info über das verwendete Protokoll.</param>
    ''' <param name="serverPort">Der Serverport.</param>
    ''' <returns>Bei Erfolg liefert die Funktion den Wert TRUE.</returns>
    Public Function openKanal(ByVal kanal As ServiceHost, ByVal ProtokollInfo As String, ByVal serverPort As Integer, ByVal klasse As String, Optional ByVal inklMeldung As Boolean = True) As Boolean

        openKanal = False

        Try

            ' Endpoints must be configured before Open; once the host is open, changes to its
            ' description are not applied.
            For Each ep As System.ServiceModel.Description.ServiceEndpoint In kanal.Description.Endpoints

                initEndPoint(ep)

            Next

            ' If Open fails, the error is shown and the function returns False.
            kanal.Open()

            ' With inklMeldung False the host opens without a status message.
            If inklMeldung Then aBMsgBox(klasse & " geöffnet (Protokoll: " & ProtokollInfo & ", Port: " & serverPort & ")", "", "", "", False, System.Windows.MessageBoxImage.None, False)
            openKanal = True
        Catch ex As Exception

            showError(ex, 0, "")
        End Try

    End Function

    ''' <summary>
    ''' Eine einzelne Verbindung schließen.
    ''' </summary>
    ''' <param name="kanal">Der Kanal welcher geschlossen werden soll.</param>
    Public Sub endVerbindung(ByVal kanal As ServiceHost)
        Try
            ' A Nothing entry is skipped without a message.
            If kanal Is Nothing Then
                Exit Sub
            End If

            kanal.Close()
            kanal = Nothing
            aBMsgBox("Verbindung geschlossen", "", "", "", False, System.Windows.MessageBoxImage.None, False)

        Catch ex As Exception

            showError(ex, 0, "")
        End Try
    End Sub

    ''' <summary>
    ''' Alle Verbindungen schließen.
    ''' </summary>
    ''' <param name="channels">Channels.</param>
    Public Sub endVerbindungen(ByVal channels As Collection)
        Try
            ' endVerbindung catches its own errors, so one failed Close does not stop the
            ' loop; an item that is not a ServiceHost ends it through the Catch.
            For Each channel As ServiceHost In channels
                endVerbindung(channel)
            Next

        Catch ex As Exception

            showError(ex, 0, "")
        End Try
    End Sub


    ''' <summary>
    ''' Initialisierung eines Rahmenkanals
    ''' Festsetzung einer erhöhten maximalen Objektanzahl
    '''   für die serialisierung.
    ''' .Net sieht default als max. Wert die Zahl 65536 für die rekursive Objektanzahl beim
    ''' Serialisieren vor. Dies beschränkt das vollständige Versenden aller
    ''' Daten, wenn viele verflochtene (zirkulare) Objekte versendet werden.
    ''' Ein Timeout genügt nicht zum Abfangen dieses Problems,
    ''' i.d.R. wird der App-Pool recyclet wenn dieser Abbruch (error 500) auftritt.
    ''' </summary>
    ''' <param name="ep">Der Rahmenkanal.</param>
    Public Sub initEndPoint(ByVal ep As ServiceEndpoint)
        Try
            Dim dcsob As DataContractSerializerOperationBehavior

            For Each op As OperationDescription In ep.Contract.Operations
                ' Only operations that use the DataContractSerializer carry this behavior; the
                ' others are left unchanged.
                dcsob = op.Behaviors.Find(Of DataContractSerializerOperationBehavior)()
                If dcsob IsNot Nothing Then
                    ' Int32.MaxValue is the largest value this property accepts, so it
                    ' effectively removes the limit.
                    dcsob.MaxItemsInObjectGraph = Int32.MaxValue
                End If
            Next
        Catch ex As Exception

            showError(ex, 0, "")
        End Try
    End Sub

End Module
