' Represents one client session of the service, from creation through open to close. Creation
' fixes the ID, workplace, type and, when asked, the WCF callback channel of the current call, and
' attaches a message catcher. open first closes any earlier session of the same workplace on the
' same data path, then opens data folder access, applies the touch licence checks, and registers
' the session in actService.actSitzungen under actID. close reverses that registration, can close
' the data folder, and drops the catcher and callbacks. The login methods and the selection
' handler work through the data folder that open set.
Option Compare Text

Imports System.ServiceModel


Public Class ClassSitzung

    Public Enum typSitzung
        remoteZugriff = 1
        touch = 3
        kundenPortal = 4
    End Enum

    ''' <summary>
    ''' This is raised last in close, after the session is unregistered and its references are
    ''' cleared.
    ''' </summary>
    Event eventClose()

    Public actService As ClassService
    Public actID As String
    Public actLastZugriff As Date
    Public actAnmeldeZeitpunkt As Date
    Private actClientIPAdresse As String
    Public actKundennummer As String = ""
    Public actSeriennummer As String = ""
    Public actProgrammID As String = "" 'wird als Remotehost in ServerSession eingetragen
    Public actArbeitsplatzID As String
    Public actEmlAlsHtml As Boolean 'soll die eml-Datei als html interpretiert werden 
    Public actDatenordner As ClassServiceDatenordner = Nothing
    Public WithEvents actDatenordnerBenutzer As ClassDatenordnerBenutzerServer = Nothing
    Public WithEvents actMeldungsCatcher As ClassMeldungsCatcher = Nothing 'speichert COM-Fehlermeldungen und andere Infos des interne Datenordner-Objektes und gibt diese zurück

    Public actCallbacks As IServerInterfaceWebCallbacks
    Public actTyp As typSitzung 'typ der sitzung remote oder touch 
    Public actReadOnly As Boolean = False 'Datenordner konnte nicht im Vollzugriff geöffnet werden
    Public actLizenzenVerbraucht As Boolean = False 'serviceverträge der lizenzen ist abgelaufen

    ''' <summary>
    ''' This reads through actDatenordner, so it throws while open has not succeeded or after close
    ''' has cleared it.
    ''' </summary>
    Public ReadOnly Property actDatenordnerZugriff As ClassDatenordnerZugriffServer
        Get
            actDatenordnerZugriff = actDatenordner.actDatenordnerZugriff
        End Get
    End Property

    Public Sub New(service As ClassService, arbeitsplatzID As String, useCallbacks As Boolean, IPAddress As String,
                   typ As typSitzung, Optional IDSitzung As String = "", Optional emlAlsHtml As Boolean = False)
        Dim sitzungsID As String
        Try
            ' An empty IDSitzung yields a new GUID; a given ID is used as it is and becomes the
            ' key in actSitzungen.
            If IDSitzung = "" Then
                sitzungsID = newGUID()
            Else
                sitzungsID = IDSitzung
            End If

            actService = service
            actID = sitzungsID
            actArbeitsplatzID = arbeitsplatzID
            actAnmeldeZeitpunkt = Now
            actLastZugriff = actAnmeldeZeitpunkt
            actClientIPAdresse = IPAddress
            actTyp = typ
            actEmlAlsHtml = emlAlsHtml

            If Not useCallbacks Then
                actCallbacks = Nothing
            Else
                ' OperationContext.Current exists only while a WCF operation is running, so a
                ' session with callbacks must be created inside a service call, and it gets that
                ' caller's channel.
                actCallbacks = OperationContext.Current.GetCallbackChannel(Of IServerInterfaceWebCallbacks)()
            End If
            ' The catcher gets the same channel, or Nothing, so error messages reach the client on
            ' the same path as progress.
            actMeldungsCatcher = New ClassMeldungsCatcher(actCallbacks)

        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    Public Function newFortschritt() As ClassFortschrittServer
        ' Each call gives a new progress object bound to this session, which reads actCallbacks at
        ' every report.
        newFortschritt = New ClassFortschrittServer(Me)
    End Function

    Public Function open(datenpfad As String, anmeldung As ClassAnmeldung, wartungErforderlich As Boolean) As Boolean
        Dim datenordner As ClassServiceDatenordner
        Dim sitzung As ClassSitzung

        open = False

        Try
            ' The lookup is by workplace ID and data path. The older session is closed with False,
            ' so it only leaves the list, and the folder is opened again below.
            sitzung = actService.findSitzungArbeitsplatzID(actArbeitsplatzID, datenpfad)
            If Not sitzung Is Nothing Then 'wurde der Datenordner mit der selben Arbeitsplatz-id schon mal geöffnet? Datenordner in jedem Fall exlizit öffnen (lesezugriff oder nicht)
                sitzung.close(False)
            End If

            ' Nothing means access was not granted; open returns False and the session is not
            ' registered.
            datenordner = actService.openDatenordnerZugriff(datenpfad, anmeldung)
            If datenordner Is Nothing Then Exit Function
            If actTyp = ClassSitzung.typSitzung.touch Then 'wer Touchzugriff anfordert, benötigt zwingend eine Lizenz, wenn gerade keine frei ist, dann aussteigen
                ' Without active maintenance, the folder just opened is closed again before the
                ' session is registered.
                If Not datenordner.actLizenzService.hatAktiveWartung() Then
                    datenordner.close(True)
                    ModulMeldung.aBMsgBox("Erwarte Lizenz mit aktivem Servicevertrag")
                    Exit Function
                End If

                'soll es die spezielle Lizenzprüfung beachtet werden (löschz 20m Minuten nach dem alle Anwender abgemeldet werden)
                actLizenzenVerbraucht = False 'hier nicht mehr, lizenzen werden in meinem touch verbraucht, nicht in der Session

                ' The value -2 makes this session read-only.
                If datenordner.actLizenzService.actArbeitsplätzeTouch = -2 Then 'Datenordner gerade im ReadOnly geöffnet? dann nur Lesezugriff auf DB
                    actReadOnly = True
                End If
            End If

            actDatenordner = datenordner

            ' The lock guards the shared list against concurrent adds and removes. Collection.Add
            ' throws for a key already present, which lands in the Catch and leaves open False.
            SyncLock actService.actSitzungen
                actService.actSitzungen.Add(Me, actID)
                ' This is raised inside the lock, so listeners see the count that includes this
                ' session.
                datenordner.raiseCountSitzungenChanged()
            End SyncLock

            open = True
        Catch ex As Exception
            ModulMeldung.showError(ex)
        Finally
            ' A session that fails to open is not registered and so never closed; its catcher
            ' stops here, after collecting the messages the caller reads.
            If Not open And Not actMeldungsCatcher Is Nothing Then actMeldungsCatcher.close()
        End Try
    End Function

    Public Sub close(Optional inclDatenordner As Boolean = True)
        Try
            ' A local copy is kept because actDatenordner is set to Nothing below, while the
            ' folder still has to raise its changed event.
            Dim datenordner As ClassServiceDatenordner = actDatenordner

            SyncLock actService.actSitzungen
                ' If actID was never added, as after a failed open, Collection.Remove throws and
                ' the rest of close goes to showError.
                actService.actSitzungen.Remove(actID)
            End SyncLock

            ' When close(False) is called from open for a replaced session, the shared folder
            ' stays open.
            If inclDatenordner Then actDatenordner.close(True)
            actDatenordnerBenutzer = Nothing
            actDatenordner = Nothing
            If Not actMeldungsCatcher Is Nothing Then actMeldungsCatcher.close()
            actMeldungsCatcher = Nothing
            actCallbacks = Nothing

            ' This uses the local copy, and it fires after Remove, so the count no longer includes
            ' this session.
            datenordner.raiseCountSitzungenChanged()
            RaiseEvent eventClose()
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    Public Sub initZugriff()    '##### zur Identifikation von Sitzunge, die inaktiv sind.
        Try
            actLastZugriff = Now
            ' The catcher records only messages raised on actInterfaceThread, so each call rebinds
            ' it to the thread serving that call. After close the catcher is Nothing and this
            ' reaches showError.
            actMeldungsCatcher.actInterfaceThread = Threading.Thread.CurrentThread
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    Public Function loginUser(benutzerName As String, kennwort As String, lizenzLimitedReadOnly As Boolean, spezialOption As String, isWebApp As Boolean) As Boolean
        Dim benutzer As ClassBenutzerServer

        loginUser = False

        Try
            ' The arguments False and "" select the plain user login; loginPortalUser passes True
            ' and an access code.
            benutzer = actDatenordnerZugriff.benutzerLogin(benutzerName, kennwort, False, "")
            If benutzer Is Nothing Then Exit Function
            ' Assigning the WithEvents field moves the checkObjSelektion handler to the new user
            ' object.
            actDatenordnerBenutzer = New ClassDatenordnerBenutzerServer(actDatenordnerZugriff, lizenzLimitedReadOnly, spezialOption, isWebApp, benutzer)
            loginUser = True
        Catch ex As Exception
            ModulMeldung.showError(ex)
        End Try
    End Function

    Public Function loginPortalUser(eMail As String, kennwort As String) As Boolean
        Dim benutzer As ClassBenutzerServer
        Dim accessCode As String = ""

        loginPortalUser = False

        Try
            benutzer = actDatenordnerZugriff.benutzerLogin(eMail, kennwort, True, accessCode)
            If benutzer Is Nothing Then Exit Function
            ' A portal user is never licence-limited read-only, has no special option, and is
            ' always flagged as a web app.
            actDatenordnerBenutzer = New ClassDatenordnerBenutzerServer(actDatenordnerZugriff, False, "", True, benutzer, accessCode)
            loginPortalUser = True
        Catch ex As Exception
            ModulMeldung.showError(ex)
        End Try
    End Function

    Public Function getInfoRecord() As ClassDbRecord
        Dim ret As ClassDbRecord = Nothing

        Try

            ret = New ClassDbRecord(True)
            ret.setValueEx("IDSitzung", actID)
            ret.setValueEx("kundennummer", actKundennummer)
            ret.setValueEx("seriennummer", actSeriennummer)
            ret.setValueEx("IPAdresse", actClientIPAdresse)
            ' Both times are rendered by Date.ToString, so the text follows the current culture.
            ret.setValueEx("angemeldetSeit", actAnmeldeZeitpunkt.ToString)
            ret.setValueEx("letzterZugriff", actLastZugriff.ToString)
        Catch ex As Exception
            showError(ex)
        End Try

        getInfoRecord = ret
    End Function

    Private Sub actDatenordnerBenutzer_checkObjSelektion(def As ClassObjektDefinition, ByRef sel As String) Handles actDatenordnerBenutzer.checkObjSelektion
        Try
            ' The selection passed in is replaced by checkServerAccess's result, built from the
            ' service's access rules, the user's database path, the table, the serial number and
            ' the workplace ID.
            sel = checkServerAccess(actService.actServerAccess, getDbPfad(actDatenordnerBenutzer), def.actTableName, sel, actSeriennummer, actArbeitsplatzID)
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

End Class
