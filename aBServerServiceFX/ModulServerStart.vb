''' <summary>
''' Start des Servers aBServerServiceFX: öffnet die Dienste von elteTra/dalteVio (Dateiserver und Webservice je
''' HTTP-Port, net.tcp) als Windows-Dienst oder, von einer Konsole gestartet (bzw. mit /console), bis Enter gedrückt wird.
''' Einstellungen aus aBServerServiceFX.ini im Programmordner (/program_path=).
''' </summary>
Public Module ModulServerStart

    ''' <summary>
    ''' Die geöffneten WCF-Hosts
    ''' </summary>
    Public actServerKanäle As New Collection

    Public Sub Main(ByVal args() As String)
        Try
            ' Meldungen ins Log, keine Boxen (nur dann erhalten die Web-Clients die Fehlertexte)
            actMeldung.setLogFile("aBServerServiceFX.log", False, True)

            Dim einstellungen As New ClassServiceEinstellungen
            einstellungen.loadServerSicherheit()

            If Environment.UserInteractive Or args.Contains("/console", StringComparer.OrdinalIgnoreCase) Then
                If startServer(einstellungen) Then
                    Console.WriteLine(einstellungen.actServiceName & " läuft. Beenden mit Enter.")
                    Console.ReadLine()
                Else
                    Console.WriteLine(einstellungen.actServiceName & " konnte nicht gestartet werden (siehe " & actMeldung.actLogFile & ").")
                    Environment.ExitCode = 1
                End If
                stopServer()
            Else
                ServiceBase.Run(New ClassServerService(einstellungen))
            End If
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Öffnet Programm-Datenbank, Service und alle Hosts; liefert False, sobald ein Schritt fehlschlägt
    ''' </summary>
    Public Function startServer(ByVal einstellungen As ClassServiceEinstellungen) As Boolean
        Dim erg As Boolean = False
        Dim kanal As ServiceHost
        Try
            actProgrammDatenbank = New ClassProgrammDatenbank(InstallPfad(False))
            If actProgrammDatenbank.open() = False Then Exit Try

            actServiceGlobal = New ClassService
            If Not actServiceGlobal.initInterface(einstellungen) Then Exit Try

            For Each port As String In einstellungen.actPortsHTTP
                ' Dateien des Web-Ordners im Stamm, der Webservice unter /ClassServerInterfaceWeb
                kanal = startWebServer(CInt(port), einstellungen.actSSL, GetType(ClassServerInterfaceHtml), GetType(IServerInterfaceHtml), "", False, False)
                If kanal Is Nothing Then Exit Try
                actServerKanäle.Add(kanal)

                kanal = startWebServer(CInt(port), einstellungen.actSSL, GetType(ClassServerInterfaceWebEx), GetType(IServerInterfaceWeb), "ClassServerInterfaceWeb", False, einstellungen.actCors)
                If kanal Is Nothing Then Exit Try
                actServerKanäle.Add(kanal)
            Next

            If Not einstellungen.actNurWebService Then
                kanal = startObjektServerTcp(einstellungen.actPortTCP, einstellungen.actAnzahlVerbindungen)
                If kanal Is Nothing Then Exit Try
                actServerKanäle.Add(kanal)
            End If

            erg = True
        Catch ex As Exception
            showError(ex)
        End Try
        Return erg
    End Function

    ''' <summary>
    ''' Schließt alle Hosts, Sitzungen und Datenordner und die Programm-Datenbank
    ''' </summary>
    Public Sub stopServer()
        Try
            endVerbindungen(actServerKanäle)
            actServerKanäle.Clear()

            If actServiceGlobal IsNot Nothing Then actServiceGlobal.closeInterface()
            If actProgrammDatenbank IsNot Nothing Then actProgrammDatenbank.close()
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

End Module
