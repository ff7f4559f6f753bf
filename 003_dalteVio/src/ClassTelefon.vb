' Wraps a TAPI telephony line for the application. initTapi stores the settings, tears down any
' earlier session, starts the driver and hooks its call events. It then opens the line chosen by
' permanent ID or by name and reads the own area code from the options. telefonNummerWählen dials
' through that open line. The driver's incoming, outgoing, connect and info events become this
' class's events, carrying German status text and the caller's or called number. Option Compare
' Text makes every = and <> on strings here case-insensitive, including the line-name and
' dial-address lookups.
Option Compare Text

Imports Traysoft.AddTapi
Imports elteTra
Imports dalteVio.ModulTelefon

Public Class ClassTelefon
    ' Ereignisprozedur, die beim wählen einer Nummer aufgerufen wird
    Public Event nummerWählen(ByVal telNumer As String)
    ''' <summary>
    ''' ausgehend is True only for outbound calls; telNumerÜbertragen is True when the driver
    ''' delivered a non-empty number.
    ''' </summary>
    Public Event anrufEinAusgang(ByVal ausgehend As Boolean, ByVal telNumerÜbertragen As Boolean)
    Public Event nummerAnzeigen(ByVal telNummer As String)
    Public Event statusAnzeigen(ByVal status As String)

    ' Enthält die Telefon-API Line
    Public actAktiviert As Boolean
    ''' <summary>
    ''' Passed as the first argument of TapiLine.Open, both when the line is set up and when it is
    ''' reset.
    ''' </summary>
    Private actAnruferkennung As Boolean
    ''' <summary>
    ''' Nothing until a matching line is found; telefonNummerWählen and resetTapiLine do nothing
    ''' while it is Nothing.
    ''' </summary>
    Private actTapiLine As TapiLine
    ''' <summary>
    ''' Optional dial address on the open line; when Nothing, calls are dialled without an address
    ''' argument.
    ''' </summary>
    Private actTapiAddress As TapiAddress
    ''' <summary>
    ''' Put in front of every dialled number when not empty, e.g. prefix "0" turns "301234" into
    ''' "0301234".
    ''' </summary>
    Private actPrefix As String
    ''' <summary>
    ''' Own area code, read from option TAPI/AreaCode on each successful initTapi, whether or not
    ''' telephony is enabled.
    ''' </summary>
    Public actEigeneVorwahl As String

    ''' <summary>
    ''' Set only by the constructor; decides whether debugMeldung writes to TAPI.log.
    ''' </summary>
    Private actDebug As Boolean

    Public Sub New(Optional ByVal debug As Boolean = False)
        actDebug = debug
    End Sub

    ''' <summary>
    ''' Selects the line by its permanent ID. Returns False if the driver cannot be started, and
    ''' shuts the driver down again if the line setup throws. With aktiviert False it only frees the
    ''' previous session and reads the area code. Any exception is shown and the result stays False.
    ''' </summary>
    Public Function initTapi(ByVal aktiviert As Boolean, _
ByVal deviceID As Long, _
ByVal anrufErkennung As Boolean, _
ByVal prefix As String, _
ByVal wählAdresse As String) As Boolean

        initTapi = False
        Try
            If Not doInit(aktiviert, anrufErkennung, prefix) Then Exit Function
            ' Prüfen ob Telefonfunktion aktiviert ist
            If aktiviert Then
                ' Telefonlinie anhand der ID suchen und initialisieren
                If Not initTapiLine(deviceID, "", wählAdresse) Then
                    ' Undoes the driver start from doInit so no handlers stay registered when the
                    ' line could not be set up.
                    freeTapiTreiber()
                    Exit Function
                End If
            End If

            ' Eigene Vorwahl auslesen
            Me.actEigeneVorwahl = _
                telefonNummerBereinigen(nzStr(actOptionsAllgemein.getOption("TAPI", "AreaCode", dbFeldTyp.typText, "")), True, True)

            initTapi = True

        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")
        End Try
    End Function


    Public Function initTapi(ByVal aktiviert As Boolean, _
ByVal deviceName As String, _
ByVal anrufErkennung As Boolean, _
ByVal prefix As String, _
ByVal wählAdresse As String) As Boolean
        initTapi = False
        Try
            If Not doInit(aktiviert, anrufErkennung, prefix) Then Exit Function
            If aktiviert Then
                ' Telefonlinie anhand des Namens suchen und initialisieren
                If Not initTapiLine(-1, deviceName, wählAdresse) Then
                    freeTapiTreiber()
                    Exit Function
                End If
            End If

            ' Eigene Vorwahl auslesen
            Me.actEigeneVorwahl = _
                telefonNummerBereinigen(nzStr(actOptionsAllgemein.getOption("TAPI", "AreaCode", dbFeldTyp.typText, "")), True, True)

            initTapi = True

        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")
        End Try

    End Function


    ''' <summary>
    ''' Common first half of both initTapi overloads. It must run before initTapiLine because it
    ''' starts the driver whose Lines collection the lookup searches. It frees any previous line and
    ''' driver first, so calling initTapi again does not register the event handlers a second time,
    ''' and disabling telephony tears down an active session.
    ''' </summary>
    Private Function doInit(ByVal aktiviert As Boolean, _
ByVal anrufErkennung As Boolean, _
ByVal prefix As String) As Boolean
        doInit = False
        Try
            ' Telefonie seriennummer setzen
            debugMeldung("TAPI-Seriennummer setzen")
            setTapiSerial()

            ' Übergab der externen Parameter in die interne Variablen
            actAktiviert = aktiviert
            actAnruferkennung = anrufErkennung
            actPrefix = prefix

            ' Kontrolle ob ein Teilnehmer existiert
            freeTapi()

            ' Prüfen ob Telefonfunktion aktiviert ist
            If aktiviert Then
                ' Telefonapplikation initialisieren
                If Not initTapiTreiber() Then Exit Function
            End If

            doInit = True
        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")
        End Try
    End Function

    ''' <summary>
    ''' Closes the line before shutting the driver down; doInit also calls it to clear a previous
    ''' session.
    ''' </summary>
    Public Sub freeTapi()
        Try

            ' Telefonlinie
            freeTapiLine()

            ' Telefonapplikation
            freeTapiTreiber()

        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")
        End Try
    End Sub

    ''' <summary>
    ''' Initializes the driver under prgTitle and registers five handlers. Connect and disconnect
    ''' both go to handleCallDisConnected, and incoming and outgoing calls share one handler.
    ''' </summary>
    Private Function initTapiTreiber() As Boolean
        ' Initialisierung der TAPI Oberfläche
        initTapiTreiber = False
        Try

            debugMeldung("TAPI-Treiber initialisieren")
            TapiApp.Initialize(prgTitle)

            ' Die Ereignishandler hinzufügen: '
            AddHandler TapiApp.IncomingCall, AddressOf handleIncomingOutgoingCall
            AddHandler TapiApp.OutgoingCall, AddressOf handleIncomingOutgoingCall
            AddHandler TapiApp.CallConnected, AddressOf handleCallDisConnected
            AddHandler TapiApp.CallDisconnected, AddressOf handleCallDisConnected
            AddHandler TapiApp.CallInfo, AddressOf handleCallInfo

            initTapiTreiber = True

        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")
        End Try

    End Function

    ''' <summary>
    ''' Removes the same five handlers added in initTapiTreiber and shuts the driver down. Removing
    ''' a handler that was never added has no effect in VB, so the removals are harmless before any
    ''' init.
    ''' </summary>
    Private Sub freeTapiTreiber()
        ' Telefonapplikation deinitialisieren
        Try
            debugMeldung("Shutdown TAPI")
            RemoveHandler TapiApp.IncomingCall, AddressOf handleIncomingOutgoingCall
            RemoveHandler TapiApp.OutgoingCall, AddressOf handleIncomingOutgoingCall
            RemoveHandler TapiApp.CallConnected, AddressOf handleCallDisConnected
            RemoveHandler TapiApp.CallDisconnected, AddressOf handleCallDisConnected
            RemoveHandler TapiApp.CallInfo, AddressOf handleCallInfo
            TapiApp.Shutdown()

        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")
        End Try
    End Sub

    ''' <summary>
    ''' Returns the first line whose name matches, case-insensitively under Option Compare Text.
    ''' Returns Nothing when none matches or the driver throws.
    ''' </summary>
    Public Function getTapiLine(ByVal deviceName As String) As TapiLine
        getTapiLine = Nothing
        Try
            debugMeldung("TAPI-Line anhand Name '" & deviceName & "' bestimmen")
            Dim lineZwischen As TapiLine
            For Each lineZwischen In TapiApp.Lines
                If lineZwischen.Name = deviceName Then
                    getTapiLine = lineZwischen
                    Exit Function
                End If
            Next

        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")
        End Try

    End Function


    ''' <summary>
    ''' Same search by PermanentID; returns Nothing when no line has that ID.
    ''' </summary>
    Private Function getTapiLine(ByVal deviceID As Long) As TapiLine
        ' Gesamme Telefonie-Returnlinie suchen
        getTapiLine = Nothing
        Try

            debugMeldung("TAPI-Line anhand ID '" & deviceID & "' bestimmen")
            Dim lineZwischen As TapiLine
            For Each lineZwischen In TapiApp.Lines
                If lineZwischen.PermanentID = deviceID Then
                    getTapiLine = lineZwischen
                    Exit Function
                End If
            Next

        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")
        End Try

    End Function

    ''' <summary>
    ''' A deviceID of -1 selects the name lookup, any other value the ID lookup. When no line
    ''' matches, actTapiLine stays Nothing and the function still returns True; only an exception
    ''' yields False.
    ''' </summary>
    Private Function initTapiLine(ByVal deviceID As Long, _
ByVal deviceName As String, _
ByVal wählAdresse As String) As Boolean
        ' Initialisierung der TAPI Line und Adresse
        initTapiLine = False
        ' Cleared first so an address from an earlier line is never used with a new one.
        actTapiAddress = Nothing
        Try
            If deviceID <> -1 Then
                actTapiLine = getTapiLine(deviceID)
            Else
                actTapiLine = getTapiLine(deviceName)
            End If

            If Not actTapiLine Is Nothing Then
                debugMeldung("TAPI-Line gefunden. Werte setzen")
                ' Standardklingelanzahl bis zur Weitervermittlung
                actTapiLine.RingsToAnswer = 0
                actTapiLine.WaitForCallerID = False

                ' Telefonlinie öffnen
                actTapiLine.Open(actAnruferkennung, Nothing, TapiMediaMode.Data)

                ' Prüfen ob eine eigene Adresse verwendet werden soll
                If wählAdresse <> "" Then
                    ' Compares against each address of the opened line; the first match wins. No
                    ' match leaves actTapiAddress Nothing, so dialling then goes out without an
                    ' address.
                    Dim addZwischen As TapiAddress
                    debugMeldung("Wähladresse '" & wählAdresse & "' bestimmen")
                    For Each addZwischen In actTapiLine.Addresses
                        If addZwischen.Address = wählAdresse Then
                            actTapiAddress = addZwischen
                            Exit For
                        End If
                    Next
                End If
            End If

            initTapiLine = True

        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")
        End Try

    End Function

    ''' <summary>
    ''' Closes and reopens the line with the stored actAnruferkennung. The reopen passes no media
    ''' mode, unlike initTapiLine, which opens with TapiMediaMode.Data.
    ''' </summary>
    Private Sub resetTapiLine()
        ' TAPI-Line zurücksetzen bsp. digitalisierung
        Try
            If actTapiLine Is Nothing Then Exit Sub

            debugMeldung("TAPI-Line zurücksetzen")
            actTapiLine.Close()
            actTapiLine.Open(actAnruferkennung, Nothing)

        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")
        End Try
    End Sub

    ''' <summary>
    ''' Closes only a line that is still open, but always drops the reference, so a later
    ''' initTapiLine starts from Nothing.
    ''' </summary>
    Private Sub freeTapiLine()
        ' Telefonlinie schließen
        Try
            debugMeldung("TAPI-Line schließen")
            If Not actTapiLine Is Nothing Then
                If actTapiLine.IsOpen Then actTapiLine.Close()
            End If
            actTapiLine = Nothing

        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")
        End Try
    End Sub


    ''' <summary>
    ''' Does nothing when no line was found. The number is cleaned only when sonderzeichenLöschen is
    ''' set, then prefixed, announced through nummerWählen and dialled with or without the chosen
    ''' address.
    ''' </summary>
    Public Sub telefonNummerWählen(ByVal nummer As String, _
ByVal sonderzeichenLöschen As Boolean, _
ByVal eigeneLandesVorwahlAbschneiden As Boolean)

        Try
            If actTapiLine Is Nothing Then Exit Sub
            Dim nummerZwischen As String

            ' Sonderzeichen entfernen
            If sonderzeichenLöschen Then
                ' The second argument is False here and True for the area code in initTapi;
                ' eigeneLandesVorwahlAbschneiden is passed through unchanged.
                nummerZwischen = telefonNummerBereinigen(nummer, False, eigeneLandesVorwahlAbschneiden)
            Else
                nummerZwischen = nummer
            End If

            ' Prfix anfügen
            If actPrefix <> "" Then nummerZwischen = actPrefix & nummerZwischen

            ' Ereignissmeldung abschicken
            RaiseEvent nummerWählen(nummerZwischen)

            ' Telefonieren
            If actTapiAddress Is Nothing Then
                debugMeldung("Telefonnummer wählen ohne Wähladresse")
                ' The event has already been raised at this point, so listeners see the number
                ' even if Dial throws.
                actTapiLine.Dial(nummerZwischen, False)
            Else
                debugMeldung("Telefonnummer wählen mit Wähladresse")
                actTapiLine.Dial(nummerZwischen, False, TapiMediaMode.Unknown, actTapiAddress)
            End If

        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")
        End Try
    End Sub

    ''' <summary>
    ''' Maps the driver state to German text for statusAnzeigen. Any state not listed produces an
    ''' empty string, and the event still fires.
    ''' </summary>
    Private Sub updateStatusTelefonFormular(ByVal status As Traysoft.AddTapi.TapiCallState)
        ' Aktualisierung Status
        Try
            Dim statusZwischen As String
            Select Case status
                Case TapiCallState.Idle
                    statusZwischen = "Leerlauf"
                Case TapiCallState.Busy
                    statusZwischen = "beschäftigt"
                Case TapiCallState.Connected
                    statusZwischen = "verbunden"
                Case TapiCallState.NotConnected
                    statusZwischen = "nicht verbunden"
                Case TapiCallState.Offering
                    statusZwischen = "eingehender Anruf"
                Case TapiCallState.OnHold
                    statusZwischen = "Gespräch wird gehalten"
                Case TapiCallState.Queued
                    statusZwischen = "in Warteschlange"
                Case Else
                    statusZwischen = ""
            End Select
            RaiseEvent statusAnzeigen(statusZwischen)

        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")
        End Try
    End Sub

    ''' <summary>
    ''' Used for both connect and disconnect events; it only forwards the call's current state as
    ''' status text.
    ''' </summary>
    Private Sub handleCallDisConnected(ByVal sender As Object, _
ByVal args As TapiEventArgs)
        ' Die Ereignishandler-Methode aufrufen
        Try
            debugMeldung("Gespräch getrennt")
            updateStatusTelefonFormular(args.Call.State)

        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")
        End Try
    End Sub

    ''' <summary>
    ''' Shared by incoming and outgoing calls. An unknown direction is treated like inbound, so
    ''' CallerID is used, while outbound uses CalledID. Example: an outbound call with CalledID
    ''' "301234" raises anrufEinAusgang(True, True) and then nummerAnzeigen("301234"). An inbound
    ''' call without caller ID raises anrufEinAusgang(False, False) and shows no number.
    ''' </summary>
    Private Sub handleIncomingOutgoingCall(ByVal sender As Object, _
ByVal args As TapiEventArgs)
        ' Die Ereignishandler-Methode aufrufen
        Dim telZwischen As String
        telZwischen = ""

        Try
            debugMeldung("Ein-/ausgehendes Gespräch")
            updateStatusTelefonFormular(args.Call.State)
            Select Case args.Call.Direction
                Case TapiCallDirection.Unknown, TapiCallDirection.Inbound
                    telZwischen = args.Call.CallerID
                Case TapiCallDirection.Outbound
                    telZwischen = args.Call.CalledID
            End Select

            ' Ereignissmeldung abschicken
            RaiseEvent anrufEinAusgang(args.Call.Direction = TapiCallDirection.Outbound, telZwischen <> "")
            ' Nummern anzeigen
            If telZwischen <> "" Then
                RaiseEvent nummerAnzeigen(telZwischen)
            End If

        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")
        End Try

    End Sub

    ''' <summary>
    ''' Reacts only to inbound calls whose state is not NotConnected. It prefers ConnectedID when
    ''' that is numeric, else CallerID; e.g. an empty ConnectedID fails IsNumeric, so CallerID is
    ''' shown. Unlike the call handler, it raises nummerAnzeigen even with an empty number.
    ''' </summary>
    Private Sub handleCallInfo(ByVal sender As Object, ByVal args As TapiCallInfoEventArgs)

        Dim telZwischen As String = ""

        Try
            debugMeldung("Neuer Status: " & args.Call.State.ToString & "(" & args.Call.Direction.ToString & ")")

            ' Nichts tun wenn telefonielinie nicht mehr verbunden
            If args.Call.State = TapiCallState.NotConnected Then Exit Sub

            If args.Call.Direction <> TapiCallDirection.Inbound Then Exit Sub

            updateStatusTelefonFormular(args.Call.State)

            If IsNumeric(args.Call.ConnectedID) Then
                telZwischen = args.Call.ConnectedID
            Else
                telZwischen = args.Call.CallerID
            End If

            ' Nummern anzeigen
            RaiseEvent nummerAnzeigen(telZwischen)

        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")
        End Try

    End Sub

    ''' <summary>
    ''' Writes through insertLog to TAPI.log only when the instance was created with debug True;
    ''' otherwise every call returns at once.
    ''' </summary>
    Private Sub debugMeldung(ByVal meldung As String)
        Try
            If Not actDebug Then Exit Sub
            insertLog(meldung, "TAPI.log")
        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")
        End Try
    End Sub
End Class
