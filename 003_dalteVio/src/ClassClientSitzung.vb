' Keeps one server session for the client: the constructor stores the module login data, login
' obtains a session ID from the server, and loginBenutzer logs a user into that session and
' remembers the user data. Each server call wrapper sends the current session ID. When the call
' throws, it asks reOpen to rebuild the connection and replay both logins before trying again, and
' if reOpen returns False the wrapper gives up and returns its default. close logs the session out
' and can also close the connection. Option Compare Text makes the string comparisons here
' case-insensitive, including the session ID checks in reOpen.
Option Compare Text

Imports System.Windows
Imports elteTra

Public Class ClassClientSitzung
    Public actVerbindung As ClassClientVerbindung
    ''' <summary>
    ''' Empty means no session is open; close and reOpen clear it, and every wrapper sends whatever
    ''' value it holds at the time of the call.
    ''' </summary>
    Public actIDSitzung As String = ""
    Private actModulKennwort As String
    Private actDatenpfad As String
    Private actArbeitsplatzID As String
    Private actProgrammID As String = ""
    ''' <summary>
    ''' User data from the last loginBenutzer call, kept together with the fields below so reOpen
    ''' can log the same user in again after a reconnect.
    ''' </summary>
    Private actBenutzerName As String = ""
    Private actKennwort As String = ""
    Private actKundennummer As String = ""
    Private actSeriennummer As String = ""
    Private actLizenzReadOnly As Boolean = False
    Private actSpezialOption As String = ""

    Sub New(ByVal verbindung As ClassClientVerbindung, _
            ByVal modulKennwort As String, _
            ByVal datenpfad As String, _
            ByVal arbeitsplatzID As String)

        Try
            actVerbindung = verbindung
            actModulKennwort = modulKennwort
            actDatenpfad = datenpfad
            actArbeitsplatzID = arbeitsplatzID
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    ''' <summary>
    ''' Logs out only when a session ID exists, then clears it, so a later wrapper that reaches
    ''' reOpen gets False instead of a reconnect; with inclVerbindung True the channel is closed as
    ''' well.
    ''' </summary>
    Public Sub close(Optional ByVal inclVerbindung As Boolean = False)
        Try
            If actIDSitzung <> "" Then
                actVerbindung.actInterface.logout(actIDSitzung)
                actIDSitzung = ""
            End If
            If inclVerbindung Then
                actVerbindung.close()
            End If
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    Public ReadOnly Property actServerInterface() As IServerInterfaceWebEx
        Get
            ' Read afresh on every access, so once reOpen has replaced the channel the wrappers
            ' use the new interface without further changes.
            actServerInterface = actVerbindung.actInterface
        End Get
    End Property

    ''' <summary>
    ''' Called from the wrappers with the caught exception's message; True means a new session
    ''' exists and the failed call may be retried, False tells the caller to stop.
    ''' </summary>
    Public Function reOpen(ByVal err As String) As Boolean
        reOpen = False
        Try
            ' Taken before the lock: if another thread reconnected while this one waited, the ID
            ' differs once the lock is held and the call returns True without a second reconnect.
            ' Example: threads A and B both fail with ID X; A reconnects and gets Y; B then enters
            ' the lock, sees Y differs from X and simply retries.
            Dim altIDSitzung As String = actIDSitzung
            SyncLock Me
                ' No session to restore, for instance after close; the error is shown and False
                ' ends the caller's retry loop.
                If actIDSitzung = "" Then
                    Call aBMsgBox(err, "", "", "", False, MessageBoxImage.None, False)
                    Exit Function
                End If
                If actIDSitzung <> altIDSitzung Then
                    reOpen = True
                    Exit Function
                End If
                Call aBMsgBox(err, "", "", "", False, MessageBoxImage.None, False)
                ' Each pass drops the channel and session, then asks the user, and Cancel returns
                ' False. AndAlso stops at the first step that fails, so login runs only on an open
                ' channel and loginBenutzer only with a fresh session ID; any failure repeats the
                ' question.
                Do
                    actVerbindung.close()
                    actIDSitzung = ""
                    If aBMsgBoxX("Die Verbindung wurde unterbrochen! Verbindung wird neu aufgebaut.", MessageBoxButton.OKCancel, MessageBoxResult.Cancel, "", "", "", "", False, MessageBoxImage.None, False) = MessageBoxResult.Cancel Then Exit Function
                Loop Until actVerbindung.open(startUpdateTyp.keinUpdate, "", True) _
                        AndAlso Me.login _
                        AndAlso Me.loginBenutzer(getProgrammInstallID("", ""), actBenutzerName, actKennwort, actKundennummer, actSeriennummer, actLizenzReadOnly, actSpezialOption)
                reOpen = True
            End SyncLock
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Function

    ''' <summary>
    ''' The server answers loginEx with an empty string on failure, with '#' plus a message text
    ''' when it refuses, and otherwise with the session ID that every later call sends.
    ''' </summary>
    Public Function login() As Boolean
        login = False
        Try
            Dim antwortLogin As String = actVerbindung.actInterface.loginEx(actModulKennwort, _
                                                                  actDatenpfad, _
                                                                  actArbeitsplatzID, _
                                                                  False)
            If antwortLogin = "" Then Exit Function
            If Left(antwortLogin, 1) = "#" Then
                Call aBMsgBox(Mid(antwortLogin, 2), "", "", "", False, MessageBoxImage.None, False)
                Exit Function
            End If
            actIDSitzung = antwortLogin
            login = True
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Function

    ''' <summary>
    ''' The user data is stored before the server call, even if that call fails, so reOpen replays
    ''' exactly these values; the result is the server's answer, or False when the call throws.
    ''' </summary>
    Public Function loginBenutzer(ByVal programmID As String, ByVal benutzer As String, ByVal kennwort As String, ByVal kundennummer As String, ByVal seriennummer As String, ByVal lizenzReadOnly As Boolean, ByVal spezialOption As String) As Boolean
        loginBenutzer = False
        Try
            actProgrammID = programmID
            actBenutzerName = benutzer
            actKennwort = kennwort
            actKundennummer = kundennummer
            actSeriennummer = seriennummer
            actLizenzReadOnly = lizenzReadOnly
            actSpezialOption = spezialOption
            loginBenutzer = actServerInterface.loginBenutzer(actIDSitzung, _
                                                             programmID, _
                                                             benutzer, _
                                                             kennwort, _
                                                             kundennummer, _
                                                             seriennummer, _
                                                             lizenzReadOnly, _
                                                             spezialOption)
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Function

    Public Function getApplikationInfo() As ClassDbRecord
        getApplikationInfo = Nothing
        ' Pattern shared by every wrapper below: the loop reads actIDSitzung anew on each pass, so
        ' after reOpen succeeds the same request goes out with the new session ID; when reOpen
        ' returns False the loop ends and the default set before it is returned.
        Do
            Try
                getApplikationInfo = actServerInterface.getApplikationInfo(actIDSitzung)
                Exit Do
            Catch ex As Exception : If Not reOpen(ex.Message) Then Exit Do
            End Try
        Loop
    End Function

    Public Function getDbOption(ByVal key As String, ByVal typ As ModulDatentypen.dbFeldTyp, ByVal standard As Object) As Object
        ' After a refused reconnect the caller gets its own standard value back rather than
        ' Nothing.
        getDbOption = standard
        Do
            Try
                getDbOption = actServerInterface.getDbOption(actIDSitzung, key, CInt(typ), standard)
                Exit Do
            Catch ex As Exception : If Not reOpen(ex.Message) Then Exit Do
            End Try
        Loop
    End Function

    Public Function setDbOption(ByVal key As String, ByVal typ As ModulDatentypen.dbFeldTyp, ByVal daten As Object) As Boolean
        ' False both when the server reports failure and when the call cannot be completed.
        setDbOption = False
        Do
            Try
                setDbOption = actServerInterface.setDbOption(actIDSitzung, key, CInt(typ), daten)
                Exit Do
            Catch ex As Exception : If Not reOpen(ex.Message) Then Exit Do
            End Try
        Loop
    End Function

    ''' <summary>
    ''' The server sends the field rights as records; col gets them as ClassEigenschaftRecht keyed
    ''' by field. False when the server returns no list.
    ''' </summary>
    Public Function getEigenschaftenRechte(ByVal IDBenutzerGruppe As String, ByVal IDObjekt As String, ByRef col As Collection) As Boolean
        ' col is left unchanged whenever False is returned, including after a refused reconnect.
        getEigenschaftenRechte = False
        Do
            Try
                Dim liste As ClassDbRecordList = actServerInterface.getEigenschaftenRechte(actIDSitzung, IDBenutzerGruppe, IDObjekt)
                If liste Is Nothing Then Exit Do
                ' The conversion runs inside the Try, so an exception from it also triggers a
                ' reconnect and a retry.
                col = eigenschaftRechteRecordsToListe(liste)
                getEigenschaftenRechte = True
                Exit Do
            Catch ex As Exception : If Not reOpen(ex.Message) Then Exit Do
            End Try
        Loop
    End Function

    Public Function delDbOption(ByVal key As String) As Boolean
        delDbOption = False
        Do
            Try
                delDbOption = actServerInterface.delDbOption(actIDSitzung, key)
                Exit Do
            Catch ex As Exception : If Not reOpen(ex.Message) Then Exit Do
            End Try
        Loop
    End Function

    Public Function getAuswahlliste(ByVal IDListe As String) As ClassDbRecord
        getAuswahlliste = Nothing
        Do
            Try
                getAuswahlliste = actServerInterface.getAuswahlliste(actIDSitzung, IDListe)
                Exit Do
            Catch ex As Exception : If Not reOpen(ex.Message) Then Exit Do
            End Try
        Loop
    End Function

    Public Function getAuswahllisteWerte(ByVal liste As ClassAuswahlliste, _
                                         ByVal selektion As String) As ClassDbRecordList
        getAuswahllisteWerte = Nothing
        Do
            Try
                getAuswahllisteWerte = actServerInterface.getAuswahllisteWerte(actIDSitzung, _
                                                             liste.actIDListe, _
                                                             0)
                Exit Do
            Catch ex As Exception : If Not reOpen(ex.Message) Then Exit Do
            End Try
        Loop
    End Function

    Public Function getObjektDefinitionRecord(ByVal IDObjekt As String) As ClassDbRecord
        getObjektDefinitionRecord = Nothing
        Do
            Try
                getObjektDefinitionRecord = actServerInterface.getObjectInfo(actIDSitzung, IDObjekt)
                Exit Do
            Catch ex As Exception : If Not reOpen(ex.Message) Then Exit Do
            End Try
        Loop
    End Function

    Public Function getEigenschaften(ByVal IDObjekt As String) As ClassDbRecordList
        getEigenschaften = Nothing
        Do
            Try
                getEigenschaften = actServerInterface.getEigenschaften(actIDSitzung, IDObjekt)
                Exit Do
            Catch ex As Exception : If Not reOpen(ex.Message) Then Exit Do
            End Try
        Loop
    End Function

    Public Function getAbleitungen(ByVal IDObjekt As String) As Collection
        getAbleitungen = Nothing
        Dim liste As String
        Do
            Try
                ' A refused reconnect leaves the function with Nothing via Exit Function, so
                ' listeToCollection only ever sees a string the server returned.
                liste = actServerInterface.getSubObjects(actIDSitzung, _
                                                         IDObjekt, _
                                                         False)
                Exit Do
            Catch ex As Exception : If Not reOpen(ex.Message) Then Exit Function
            End Try
        Loop
        ' The server answer is a ';'-separated string that is turned into a Collection of text
        ' values.
        getAbleitungen = listeToCollection(liste, _
                                           ";", _
                                           False, _
                                           dbFeldTyp.typText, _
                                           True)
    End Function

    Public Function loadRecordsKurzinfo(ByVal IDObjekt As String, _
                                        ByVal gruppenFeld As String, _
                                        ByVal selektion As String, _
                                        ByVal sortierung As String, _
                                        Optional ByVal maxRecords As Integer = 0, _
                                        Optional ByVal inclKlartext As Boolean = False, _
                                        Optional ByVal delAuswahl As deleteAuswahl = deleteAuswahl.nurAktive) As ClassDbRecordList
        loadRecordsKurzinfo = Nothing
        Do
            Try
                ' The optional arguments are passed through unchanged, so their defaults (0,
                ' False, nurAktive) also reach the server.
                loadRecordsKurzinfo = actServerInterface.loadRecordsKurzinfo(actIDSitzung, _
                                                                             IDObjekt, _
                                                                             gruppenFeld, _
                                                                             selektion, _
                                                                             sortierung, _
                                                                             maxRecords, _
                                                                             inclKlartext, _
                                                                             delAuswahl)
                Exit Do
            Catch ex As Exception : If Not reOpen(ex.Message) Then Exit Do
            End Try
        Loop
    End Function

    Public Function startDownload(ByVal vonServer As String, _
                                  ByVal nachLokal As String) As RemoteCopyFile
        Dim wunschDownload As New DownloadRequest
        startDownload = Nothing
        Do
            Try
                ' The request object is created once, but its fields are set on every pass, so a
                ' retry after reOpen carries the new session ID.
                wunschDownload.actIDSitzung = actIDSitzung
                wunschDownload.actVonServer = vonServer
                wunschDownload.actNachLokal = nachLokal
                startDownload = actServerInterface.startDownload(wunschDownload)
                ' A reply with an empty target file name is treated as no download and returned as
                ' Nothing.
                If startDownload.actNachDatei = "" Then startDownload = Nothing
                Exit Do
            Catch ex As Exception : If Not reOpen(ex.Message) Then Exit Do
            End Try
        Loop
    End Function

End Class
