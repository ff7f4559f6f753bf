Option Compare Text
Imports System.Web
Imports ServiceInterfaceFX

''' <summary>
''' UseSynchronizationContext False keeps WCF from posting operations onto the synchronization
''' context of the thread that opened the host. Calls therefore run on service worker threads and
''' can overlap. Every operation reaches the shared actServiceGlobal object and the sessions it
''' holds.
''' </summary>
<ServiceModel.ServiceBehavior(UseSynchronizationContext:=False)>
Public Class ClassServerInterfaceWeb
    Implements IServerInterfaceWeb
    ''' <summary>
    ''' Needs no session, so a client can call it before logging in. It returns a record with the
    ''' keys "version" (a fixed Date literal) and "firma" (the configured company from the service
    ''' settings).
    ''' </summary>
    Public Function getServiceInfo() As ClassDbRecord Implements IServerInterfaceWeb.getServiceInfo
        Dim record As ClassDbRecord = New ClassDbRecord(True)
        Try
            record.add("version", #2015-05-27#)
            record.add("firma", actServiceGlobal.actServiceEinstellungen.actFirma)
        Catch ex As Exception
            ' Exceptions never reach the client from these operations. showError receives them,
            ' and the method returns whatever its result already held, here the record with any
            ' keys added before the failure.
            showError(ex)
        End Try
        Return record
    End Function
    ''' <summary>
    ''' The result is either a session ID, or a string that starts with "#" followed by a message.
    ''' The checks run in this order: data folder access, module password, loading the login data,
    ''' opening the session, then user login. The first failure decides the message.
    ''' </summary>
    Public Function loginUser(
                              datenordnerName As String,
                              benutzer As String,
                              kennwort As String,
                              modulKennwort As String,
                              IDDevice As String,
                              emlAlsHtml As Boolean) As String Implements IServerInterfaceWeb.loginUser
        Dim anm As New ClassAnmeldung
        ' A "" result means an exception was caught. Clients can tell it apart from the
        ' "#"-prefixed failures below, which are reported deliberately.
        loginUser = ""
        Try
            ' The folder is validated first. An unknown or inaccessible folder name is reported
            ' with the folder name embedded, for example "#Pfad 'X' nicht vorhanden oder Zugriff
            ' verweigert", before any password is looked at.
            If checkDatenordnerZugriff(actServiceGlobal.actServiceEinstellungen, datenordnerName) = False Then
                loginUser = "#Pfad '" & datenordnerName & "' nicht vorhanden oder Zugriff verweigert"
                Exit Function
            End If
            ' Option Compare Text at the top of the file makes this comparison case-insensitive. A
            ' module password sent as "abc" therefore matches a configured "ABC".
            If modulKennwort <> actServiceGlobal.actServiceEinstellungen.actServerModulKennwort Then
                loginUser = "#Ungültiges Modul-Kennwort"
                Exit Function
            End If
            ' Login data is read for the requested folder, keyed additionally by this machine's
            ' name (getPcName) and an ini file name. A Nothing result stops the login with a fixed
            ' message.
            anm = ModulAnmeldung.loadAnmeldung(datenordnerName, getPcName, "aBOptions.ini", True)
            If anm Is Nothing Then
                loginUser = "#Fehler beim Laden der Anmeldedaten"
                Exit Function
            End If
            ' The session is built with the caller's device ID, the caller's remote IP from
            ' getIPAddress, and the touch session type. The emlAlsHtml flag is stored here and
            ' later read as actEmlAlsHtml by getArchivDatei.
            Dim sitzung As New ClassSitzung(actServiceGlobal, IDDevice, False, Me.getIPAddress(), ClassSitzung.typSitzung.touch, "", emlAlsHtml)
            If sitzung.open(datenordnerName, anm, False) = False Then
                ' The failure text comes from the session's own message catcher, so it reflects
                ' whatever open reported internally.
                loginUser = "#" & sitzung.actMeldungsCatcher.actErrMsg
                Exit Function
            End If
            If sitzung.loginUser(benutzer, kennwort, False, "", True) = False Then
                loginUser = "#" & sitzung.actMeldungsCatcher.actErrMsg
                Exit Function
            Else
                ' This session ID is the kind of value the session-bound operations below take as
                ' IDSitzung and resolve through beginProcX and findSitzungID.
                loginUser = sitzung.actID
            End If
        Catch ex As Exception
            showError(ex)
        End Try
    End Function
    ''' <summary>
    ''' Same flow as loginUser, with three differences. The data folder comes from the service
    ''' settings (actKundenportalDatenordner) instead of from the caller. No module password is
    ''' checked. The user is authenticated by e-mail through sitzung.loginPortalUser.
    ''' </summary>
    Public Function loginPortalUser(
            eMail As String,
            kennwort As String,
            IDDevice As String,
            emlAlsHtml As Boolean) As String Implements IServerInterfaceWeb.loginPortalUser
        Dim anm As New ClassAnmeldung
        loginPortalUser = ""
        Try
            ' An empty portal folder setting means the portal is switched off. Every portal login
            ' then ends here with a "#" message, without loading anything.
            If actServiceGlobal.actServiceEinstellungen.actKundenportalDatenordner = "" Then
                loginPortalUser = "#Kein Kundenportal vorhanden"
                Exit Function
            End If
            anm = ModulAnmeldung.loadAnmeldung(actServiceGlobal.actServiceEinstellungen.actKundenportalDatenordner, getPcName, "aBOptions.ini", True)
            If anm Is Nothing Then
                loginPortalUser = "#Fehler beim Laden der Anmeldedaten"
                Exit Function
            End If
            Dim sitzung As New ClassSitzung(actServiceGlobal, IDDevice, False, Me.getIPAddress(), ClassSitzung.typSitzung.touch, "", emlAlsHtml)
            ' The session is opened on the configured portal folder. A client therefore cannot
            ' pick another folder through this entry point.
            If sitzung.open(actServiceGlobal.actServiceEinstellungen.actKundenportalDatenordner, anm, False) = False Then
                loginPortalUser = "#" & sitzung.actMeldungsCatcher.actErrMsg
                Exit Function
            End If
            If sitzung.loginPortalUser(eMail, kennwort) = False Then
                loginPortalUser = "#" & sitzung.actMeldungsCatcher.actErrMsg
                Exit Function
            Else
                loginPortalUser = sitzung.actID
            End If
        Catch ex As Exception
            showError(ex)
        End Try
    End Function
    ''' <summary>
    ''' Reads the caller's address from the RemoteEndpointMessageProperty of the current WCF
    ''' request. It returns "" when there is no OperationContext, which happens when called outside
    ''' a service operation. Any exception while reading the property goes to showError and also
    ''' leaves "".
    ''' </summary>
    Protected Function getIPAddress() As String
        Dim endpoint As ServiceModel.Channels.RemoteEndpointMessageProperty
        getIPAddress = ""
        Try
            Dim oc As ServiceModel.OperationContext = ServiceModel.OperationContext.Current
            If oc Is Nothing Then
                Exit Function
            End If
            endpoint = oc.IncomingMessageProperties(ServiceModel.Channels.RemoteEndpointMessageProperty.Name)
            getIPAddress = endpoint.Address
        Catch ex As Exception
            showError(ex)
        End Try
    End Function
    ''' <summary>
    ''' Uses beginProcX rather than beginProc. A session is found here even if it has no user data
    ''' folder yet, for example after open succeeded but the user login did not. It returns True
    ''' only when close(True) completed without an exception.
    ''' </summary>
    Public Function logout(IDSitzung As String) As Boolean Implements IServerInterfaceWeb.logout
        Dim sitzung As ClassSitzung = Nothing
        logout = False
        Try
            sitzung = beginProcX(IDSitzung)
            If sitzung Is Nothing Then
                Exit Function
            End If
            sitzung.close(True)
            logout = True
        Catch ex As Exception
            showError(ex)
        Finally
            ' endProc runs in Finally on every path, including after close, so the message
            ' catcher's thread reference is cleared even when close throws.
            endProc(sitzung)
        End Try
    End Function
    ''' <summary>
    ''' Like logout, this goes through beginProcX, so the user data folder is not required. The
    ''' record from getApplikationInfoEx is extended with the session's read-only flag and its count
    ''' of consumed licences.
    ''' </summary>
    Public Function getApplikationInfo(IDSitzung As String) As ClassDbRecord Implements IServerInterfaceWeb.getApplikationInfo
        Dim sitzung As ClassSitzung = Nothing
        getApplikationInfo = Nothing
        Try
            sitzung = beginProcX(IDSitzung)
            If sitzung Is Nothing Then
                Exit Function
            End If
            getApplikationInfo = getApplikationInfoEx(sitzung.actDatenordnerZugriff, sitzung.actDatenordner.actLizenzService)
            getApplikationInfo.add("readonly", sitzung.actReadOnly)
            getApplikationInfo.add("lizenzenverbraucht", sitzung.actLizenzenVerbraucht)
        Catch ex As Exception
            showError(ex)
        Finally
            endProc(sitzung)
        End Try
    End Function
    ''' <summary>
    ''' Returns a record describing the logged-in user. When the user has no stored record, one is
    ''' assembled with a fixed set of keys. Otherwise the method works on actRecord.copy, not on
    ''' actRecord itself. The portal and filter fields are then appended.
    ''' </summary>
    Public Function getUserInfo(IDSitzung As String) As ClassDbRecord Implements IServerInterfaceWeb.getUserInfo
        Dim ds_benutzer As ClassDatenordnerBenutzerServer
        Dim benutzer As ClassBenutzerServer
        Dim sitzung As ClassSitzung = Nothing
        Dim userListe As String
        Dim record As ClassDbRecord
        getUserInfo = Nothing
        Try
            sitzung = beginProc("getUserInfo", IDSitzung)
            If sitzung Is Nothing Then
                Exit Function
            End If
            ds_benutzer = sitzung.actDatenordnerBenutzer
            benutzer = ds_benutzer.actBenutzerServer
            ' Users without a database record, such as users defined only in the server settings,
            ' get "IDMitarbeiter", "StandardNeuBesitzer" and "options" filled with "". The
            ' remaining values come from the user object.
            If benutzer.actRecord Is Nothing Then
                record = New ClassDbRecord(True)
                record.setValue("system_ID", benutzer.actID, True)
                record.setValue("name", benutzer.actBenutzerName, True)
                record.setValue("IDMitarbeiter", "", True)
                record.setValue("StandardNeuBesitzer", "", True)
                record.setValue("exportLimit", benutzer.actExportLimit, True)
                record.setValue("idparent_user_group", benutzer.actIDGruppe, True)
                record.setValue("options", "", True)
            Else
                record = benutzer.actRecord.copy
            End If
            getUserInfo = record
            ' The password is blanked in both branches before the record leaves the service, so
            ' the stored password value is never part of the response.
            getUserInfo.setValue("password", "", True)
            ' The user filter's user list is returned as one comma-joined string alongside the
            ' flag saying whether the filter is active.
            userListe = collectionToListe(benutzer.actUserFilter.actUserListe, ",")
            getUserInfo.add("UseUserFilter", benutzer.actUserFilter.actUseFilter)
            getUserInfo.add("UserListe", userListe)
            getUserInfo.add("IDAdressePortalUser", ds_benutzer.actIDAdressePortalUser)
            getUserInfo.setValueEx("is_admin", benutzer.actIsAdmin)
        Catch ex As Exception
            showError(ex)
        Finally
            endProc(sitzung)
        End Try
    End Function
    ''' <summary>
    ''' Thin wrapper over the user data folder's loadRecords. maxRecords, inclKlartext and
    ''' delAuswahl are passed through with their defaults of 0, False and 1. It returns Nothing when
    ''' the session is unknown or an exception occurs.
    ''' </summary>
    Public Function loadRecords(
                                ByVal IDSitzung As String,
                                ByVal IDObjekt As String,
                                ByVal felder As String,
                                ByVal selektion As String,
                                ByVal sortierung As String,
                                Optional ByVal maxRecords As Integer = 0,
                                Optional ByVal inclKlartext As Boolean = False,
                                Optional ByVal delAuswahl As Integer = 1,
                                Optional ByVal loadAllIfNoUserFilter As Boolean = False) As ClassDbRecordList Implements IServerInterfaceWeb.loadRecords
        Dim sitzung As ClassSitzung = Nothing
        loadRecords = Nothing
        Try
            sitzung = beginProc("loadRecords", IDSitzung)
            If sitzung Is Nothing Then
                Exit Function
            End If
            loadRecords = sitzung.actDatenordnerBenutzer.loadRecords(IDObjekt, felder, selektion, sortierung, maxRecords, inclKlartext, delAuswahl)
        Catch ex As Exception
            showError(ex)
        Finally
            endProc(sitzung)
        End Try
    End Function
    ''' <summary>
    ''' Returns 0 both for an unknown session or exception and for a genuinely empty result. The
    ''' count comes from getCountEx with the same selection and delAuswahl semantics as loadRecords.
    ''' </summary>
    Public Function countRecords(
                                 IDSitzung As String,
                                 IDObjekt As String,
                                 selektion As String,
                                 Optional delAuswahl As Integer = 1) As Integer Implements IServerInterfaceWeb.countRecords
        Dim sitzung As ClassSitzung = Nothing
        countRecords = 0
        Try
            sitzung = beginProc("countRecords", IDSitzung)
            If sitzung Is Nothing Then
                Exit Function
            End If
            countRecords = sitzung.actDatenordnerBenutzer.getCountEx(IDObjekt, selektion, delAuswahl)
        Catch ex As Exception
            showError(ex)
        Finally
            endProc(sitzung)
        End Try
    End Function
    ''' <summary>
    ''' The result is 1 on success, -1 when deleteRecordsEx2 reports failure, and 0 when the session
    ''' is missing, the session is read-only, or an exception occurred. flagRestore is handed
    ''' through unchanged.
    ''' </summary>
    Public Function deleteRecords(IDSitzung As String, IDObjekt As String, sel As String, flagRestore As Boolean) As Integer Implements IServerInterfaceWeb.deleteRecords
        Dim sitzung As ClassSitzung = Nothing
        deleteRecords = 0
        Try
            ' The fifth argument (checkLeseModus) is True. beginProcX rejects read-only sessions
            ' with a message, so they end up with 0 here.
            sitzung = beginProc("deleteRecords", IDSitzung, , , True)
            If sitzung Is Nothing Then
                Exit Function
            End If
            ' checkAndFilter is passed as the rights mode, so deleteRecordsEx2 does the rights
            ' checking for the selection.
            If sitzung.actDatenordnerBenutzer.deleteRecordsEx2(IDObjekt, sel, False, flagRestore, , ModulObjTypConst.typCheckRecht.checkAndFilter) = False Then
                deleteRecords = -1
                Exit Function
            End If
            deleteRecords = 1
            Exit Function
        Catch ex As Exception
            showError(ex)
        Finally
            endProc(sitzung)
        End Try
    End Function
    ''' <summary>
    ''' Loads a single record by system_ID through the same loadRecords call that the list operation
    ''' uses. It returns Nothing on load failure, an empty new record when nothing matched, and
    ''' otherwise the record at index 1 of the result.
    ''' </summary>
    Public Function loadRecord(
                                ByVal IDSitzung As String,
                                ByVal IDObjekt As String,
                                ByVal IDInstanz As String,
                                ByVal felder As String,
                                Optional ByVal inclKlartext As Boolean = False,
                                Optional ByVal delAuswahl As Integer = 1) As ClassDbRecord Implements IServerInterfaceWeb.loadRecord
        Dim sitzung As ClassSitzung = Nothing
        Dim records As ClassDbRecordList
        Dim selektion As String
        loadRecord = Nothing
        Try
            sitzung = beginProc("loadRecord", IDSitzung)
            If sitzung Is Nothing Then
                Exit Function
            End If
            With sitzung.actDatenordnerBenutzer
                ' Single quotes in the ID are doubled before being embedded in the selection. For
                ' example, an ID of a'b becomes system_ID='a''b'.
                selektion = "system_ID='" & Replace(IDInstanz, "'", "''") & "'"
                ' No sort order is given and maxRecords is left at the callee's default. Any
                ' further matches beyond the record taken below are ignored.
                records = .loadRecords(IDObjekt, felder, selektion, "",, inclKlartext, delAuswahl)
                If records Is Nothing Then
                    Exit Function
                End If
                If records.Count = 0 Then
                    ' An empty record instead of Nothing lets the client tell "not found" apart
                    ' from "load failed".
                    loadRecord = New ClassDbRecord(True)
                    Exit Function
                Else
                    loadRecord = records.getRecord(1)
                End If
            End With
        Catch ex As Exception
            showError(ex)
        Finally
            endProc(sitzung)
        End Try
    End Function
    ''' <summary>
    ''' Thin wrapper returning the related records of one instance from loadRecordRelationsEx,
    ''' filtered by delAuswahl (default 1).
    ''' </summary>
    Public Function getRelations(
                                    ByVal IDSitzung As String,
                                    ByVal IDObjekt As String,
                                    ByVal IDInstanz As String,
                                    Optional ByVal delAuswahl As Integer = 1) As ClassDbRecordList Implements IServerInterfaceWeb.getRelations
        Dim sitzung As ClassSitzung = Nothing
        getRelations = Nothing
        Try
            sitzung = beginProc("getRelations", IDSitzung)
            If sitzung Is Nothing Then
                Exit Function
            End If
            getRelations = sitzung.actDatenordnerBenutzer.loadRecordRelationsEx(IDObjekt, IDInstanz, delAuswahl)
        Catch ex As Exception
            showError(ex)
        Finally
            endProc(sitzung)
        End Try
    End Function
    ''' <summary>
    ''' Returns the change history of one instance from the user data folder's loadProtokoll. It is
    ''' limited by maxHistorie and, when nurFeld is not empty, restricted to that field as
    ''' interpreted by the callee.
    ''' </summary>
    Public Function loadProtokoll(
                                    ByVal IDSitzung As String,
                                    ByVal IDObjekt As String,
                                    ByVal IDInstanz As String,
                                    ByVal maxHistorie As Integer,
                                    Optional ByVal nurFeld As String = "") As ClassDbRecordList Implements IServerInterfaceWeb.loadProtokoll
        Dim sitzung As ClassSitzung = Nothing
        loadProtokoll = Nothing
        Try
            sitzung = beginProc("loadProtokoll", IDSitzung)
            If sitzung Is Nothing Then
                Exit Function
            End If
            loadProtokoll = sitzung.actDatenordnerBenutzer.loadProtokoll(IDObjekt, IDInstanz, maxHistorie, nurFeld)
        Catch ex As Exception
            showError(ex)
        Finally
            endProc(sitzung)
        End Try
    End Function
    ''' <summary>
    ''' Applies a JSON change set to an existing record. The result is "error" when the session is
    ''' missing or read-only, the object is unknown, or the JSON cannot be converted. It is the
    ''' message catcher's text when saving fails, and "ok" otherwise.
    ''' </summary>
    Public Function saveChanges(
                                ByVal IDSitzung As String,
                                ByVal IDObjekt As String,
                                ByVal IDInstanz As String,
                                ByVal changes As String) As String Implements IServerInterfaceWeb.saveChanges
        Dim record As ClassDbRecord
        Dim objDef As ClassObjektDefinition
        Dim sitzung As ClassSitzung = Nothing
        Dim ds_benutzer As ClassDatenordnerBenutzerServer
        saveChanges = "error"
        Try
            sitzung = beginProc("saveChanges", IDSitzung, , , True)
            If sitzung Is Nothing Then
                Exit Function
            End If
            ' An empty change set skips all work but still returns "ok". Session and read-only
            ' checks have already run by this point.
            If changes <> "" Then
                ds_benutzer = sitzung.actDatenordnerBenutzer
                objDef = ds_benutzer.getObjektDefinition(IDObjekt)
                If objDef Is Nothing Then
                    Exit Function
                End If
                ' The JSON is converted against the object definition, so the field types come
                ' from objDef. The third argument is False here but True in insertRecord.
                record = jsonToRecord(objDef, changes, False)
                If record Is Nothing Then
                    Exit Function
                End If
                ' system_ID is set from the IDInstanz argument after parsing. Whatever ID the JSON
                ' carries, the save targets the instance named in the call.
                record.setValue("system_ID", IDInstanz, False)
                If ds_benutzer.saveRecordEx(record, IDObjekt, True, False, True) = False Then
                    saveChanges = sitzung.actMeldungsCatcher.actErrMsg
                    Exit Function
                End If
            End If
            saveChanges = "ok"
        Catch ex As Exception
            showError(ex)
        Finally
            endProc(sitzung)
        End Try
    End Function
    ''' <summary>
    ''' Creates a record from JSON and returns its system_ID, or "" on any failure. A read-only
    ''' session fails in beginProc, an unknown object or unparsable JSON fails below, and so does a
    ''' failed save.
    ''' </summary>
    Public Function insertRecord(
                                    ByVal IDSitzung As String,
                                    ByVal IDObjekt As String,
                                    ByVal changes As String) As String Implements IServerInterfaceWeb.insertRecord
        Dim record As ClassDbRecord
        Dim objDef As ClassObjektDefinition
        Dim sitzung As ClassSitzung = Nothing
        Dim ds_benutzer As ClassDatenordnerBenutzerServer
        Dim IDInstanz As String
        insertRecord = ""
        Try
            sitzung = beginProc("insertRecord", IDSitzung, , , True)
            If sitzung Is Nothing Then
                Exit Function
            End If
            ds_benutzer = sitzung.actDatenordnerBenutzer
            objDef = ds_benutzer.getObjektDefinition(IDObjekt)
            If objDef Is Nothing Then
                Exit Function
            End If
            record = jsonToRecord(objDef, changes, True)
            If record Is Nothing Then
                Exit Function
            End If
            ' A system_ID supplied in the JSON is kept. Only when it is empty is a fresh GUID
            ' generated and written into the record, so the returned value is always the ID that
            ' was saved.
            IDInstanz = nzStr(record.getValue("system_ID"))
            If IDInstanz = "" Then
                IDInstanz = newGUID()
                record.setValue("system_ID", IDInstanz)
            End If
            ' Unlike saveChanges, a failed save returns "" rather than the error message.
            If ds_benutzer.saveRecordEx(record, IDObjekt, True, False) = False Then
                Exit Function
            End If
            insertRecord = IDInstanz
        Catch ex As Exception
            showError(ex)
        Finally
            endProc(sitzung)
        End Try
    End Function
    ''' <summary>
    ''' Tries to lock a record for editing and always answers with a record of "status", "info" and
    ''' "lockID" unless the session is missing or an exception occurs. This uses beginProc without
    ''' the read-only check, so read-only sessions still get an answer, with status verboten.
    ''' </summary>
    Public Function lockRecord(ByVal IDSitzung As String, ByVal IDObjekt As String, ByVal IDInstanz As String, ByVal lockID As String) As ClassDbRecord Implements IServerInterfaceWeb.lockRecord
        Dim sitzung As ClassSitzung = Nothing
        Dim ds_benutzer As ClassDatenordnerBenutzerServer
        Dim meldung As String = ""
        Dim editStatus As ModulObjTypConst.typEditStatus
        lockRecord = Nothing
        Try
            sitzung = beginProc("lockRecord", IDSitzung)
            If sitzung Is Nothing Then
                Exit Function
            End If
            ds_benutzer = sitzung.actDatenordnerBenutzer
            ' An empty lockID is replaced by the session's workstation ID. The value actually used
            ' is echoed back in "lockID", so the client learns which ID holds the lock.
            If lockID = "" Then lockID = sitzung.actArbeitsplatzID
            ' Read-only sessions never call lockRecord on the data folder, so no lock is taken for
            ' them.
            If sitzung.actReadOnly = True Then
                editStatus = ModulObjTypConst.typEditStatus.verboten
            Else
                editStatus = ds_benutzer.lockRecord(IDObjekt, IDInstanz, lockID, meldung)
            End If
            lockRecord = New ClassDbRecord(False)
            ' The enum is sent as its integer value, so clients compare against numbers rather
            ' than names.
            lockRecord.add("status", CInt(editStatus))
            lockRecord.add("info", meldung)
            lockRecord.add("lockID", lockID)
        Catch ex As Exception
            showError(ex)
        Finally
            endProc(sitzung)
        End Try
    End Function
    ''' <summary>
    ''' Read-only sessions are rejected by beginProcX because checkLeseModus is True, so they get
    ''' False here. Otherwise it returns unlockRecord's own result.
    ''' </summary>
    Public Function unlockRecord(ByVal IDSitzung As String, ByVal IDObjekt As String, ByVal IDInstanz As String) As Boolean Implements IServerInterfaceWeb.unlockRecord
        Dim sitzung As ClassSitzung = Nothing
        unlockRecord = False
        Try
            sitzung = beginProc("unlockRecord", IDSitzung, , , True)
            If sitzung Is Nothing Then
                Exit Function
            End If
            unlockRecord = sitzung.actDatenordnerBenutzer.unlockRecord(IDObjekt, IDInstanz)
        Catch ex As Exception
            showError(ex)
        Finally
            endProc(sitzung)
        End Try
    End Function
    ''' <summary>
    ''' Streams an archived document. The document object's definition is loaded and open rights are
    ''' checked. The row is read by system_ID, then one of three streams is picked: stored e-mail
    ''' text as HTML, an unzipped password-protected archive, or the plain file. The MIME type is
    ''' derived from the chosen name and the stream length.
    ''' </summary>
    Public Function getArchivDatei(IDSitzung As String, IDDokument As String) As IO.Stream Implements IServerInterfaceWeb.getArchivDatei
        Dim archDaten As ClassDbRecord = Nothing
        Dim dateiPfad As String
        Dim dateiPasswort As String
        Dim sitzung As ClassSitzung = Nothing
        getArchivDatei = Nothing
        Try
            sitzung = beginProc("getArchivDatei", IDSitzung)
            If sitzung Is Nothing Then
                Exit Function
            End If
            Dim ds_benutzer As ClassDatenordnerBenutzerServer = sitzung.actDatenordnerBenutzer
            Dim objDef As ClassObjektDefinition = ds_benutzer.getObjektDefinition(IDObjektDokumente)
            If objDef Is Nothing Then
                Exit Function
            End If
            ' Without open rights on the document object the method returns Nothing, before any
            ' row is read.
            If ds_benutzer.getRechtÖffnen(objDef) = False Then
                Exit Function
            End If
            ' All fields of the row are loaded ("*"). Both "daten" and "password" are read from it
            ' below, and so is whatever getDokuPfad needs.
            If ds_benutzer.actDbInterface.loadRecord(archDaten,
                                                     objDef.actTableName,
                                                     IDDokument,
                                                     "*",
                                                     "system_ID",
                                                     ModulDatentypen.dbFeldTyp.typText) = False Then
                Exit Function
            End If
            Dim orgFilename As String
            orgFilename = nzStr(archDaten.getValue("orgFileName"))
            Dim stream As String
            stream = nzStr(archDaten.getValue("daten"))
            ' This branch is taken only if the session asked for e-mails as HTML, the original
            ' name has extension eml, and the "daten" field is not empty. Option Compare Text
            ' makes the extension test case-insensitive. When "daten" is empty, the file on disk
            ' is served instead.
            If sitzung.actEmlAlsHtml = True AndAlso getExtension(orgFilename) = "eml" AndAlso stream <> "" Then
                getArchivDatei = getMemoryStream(stream)
                ' Only the name used for the MIME type changes: ".html" is appended to
                ' cutExtension's result. The stream content is the "daten" text unchanged.
                orgFilename = cutExtension(orgFilename) & ".html"
            Else
                dateiPfad = ds_benutzer.actDatenordnerZugriff.getDokuPfad(archDaten)
                ' An empty document path returns Nothing, so no stream is opened.
                If dateiPfad = "" Then
                    Exit Function
                End If
                dateiPasswort = nzStr(archDaten.getValue("password"))
                ' A ZIP file with a stored password is extracted into a stream using the converted
                ' password. Without a password, or with another extension, the file is opened
                ' read-only as it is. And evaluates both operands here.
                If dateiPasswort <> "" And getExtension(dateiPfad) = "ZIP" Then
                    getArchivDatei = unzipToStream(dateiPfad, konvertString(dateiPasswort))
                Else
                    getArchivDatei = New IO.FileStream(dateiPfad, IO.FileMode.Open, IO.FileAccess.Read)
                End If
            End If
            ' The Length of whichever stream was chosen is passed to setMimeType together with the
            ' original or renamed file name.
            setMimeType(orgFilename, getArchivDatei.Length)
        Catch ex As Exception
            showError(ex)
        Finally
            endProc(sitzung)
        End Try
    End Function
    ''' <summary>
    ''' Serves a file located below the session's web data folder. The name is checked with
    ''' checkDateiPfad before the session is looked up, so a rejected name returns Nothing without
    ''' touching the session.
    ''' </summary>
    Public Function getDateiStreamMobile(IDSitzung As String, datei As String) As IO.Stream Implements IServerInterfaceWeb.getDateiStreamMobile
        Dim sitzung As ClassSitzung = Nothing
        getDateiStreamMobile = Nothing
        Try
            If datei = "" Then Exit Function
            If checkDateiPfad(datei) = False Then
                Exit Function
            End If
            sitzung = beginProc("getDateiStreamMobile", IDSitzung)
            If sitzung Is Nothing Then
                Exit Function
            End If
            ' The relative name is appended to the web data folder with a backslash. For example,
            ' "bilder\logo.png" becomes "<web data folder>\bilder\logo.png".
            datei = sitzung.actDatenordnerBenutzer.actDatenordnerZugriff.getWebDataOrdner & "\" & datei
            getDateiStreamMobile = New IO.FileStream(datei, IO.FileMode.Open, IO.FileAccess.Read)
            setMimeType(datei, getDateiStreamMobile.Length)
        Catch ex As Exception
            showError(ex)
        Finally
            endProc(sitzung)
        End Try
    End Function
    ''' <summary>
    ''' The request body is buffered into a MemoryStream first. All other upload details, including
    ''' the session, come from HTTP headers read in doUploadStream. It returns "" when buffering
    ''' fails.
    ''' </summary>
    Public Function uploadFileStream(ByVal fileByteStream As IO.Stream) As String Implements IServerInterfaceWeb.uploadFileStream
        Dim stream As IO.MemoryStream
        uploadFileStream = ""
        Try
            stream = getMemoryStream(fileByteStream)
            If stream Is Nothing Then
                Exit Function
            End If
            uploadFileStream = doUploadStream(stream)
        Catch ex As Exception
            showError(ex)
        End Try
    End Function
    ''' <summary>
    ''' Same as uploadFileStream except for one step. The body is decoded as UTF-8 text and turned
    ''' back into bytes by stringToBytes, so the stored content is that helper's encoding of the
    ''' text rather than the raw bytes. It returns Nothing, not "", when buffering fails.
    ''' </summary>
    Public Function uploadText(ByVal fileByteStream As IO.Stream) As String Implements IServerInterfaceWeb.uploadText
        Dim data() As Byte
        Dim stream As IO.MemoryStream
        uploadText = Nothing
        Try
            stream = getMemoryStream(fileByteStream)
            If stream Is Nothing Then
                Exit Function
            End If
            data = stream.ToArray
            data = stringToBytes(System.Text.Encoding.UTF8.GetString(data))
            stream = New IO.MemoryStream(data)
            uploadText = doUploadStream(stream)
        Catch ex As Exception
            showError(ex)
        End Try
    End Function
    ''' <summary>
    ''' Stores a buffered upload as a document. The session ID and all metadata are read from HTTP
    ''' headers of the current WCF request, because the body carries only the file. It returns the
    ''' new document's system_ID, or "" on any failure.
    ''' </summary>
    Public Function doUploadStream(stream As IO.MemoryStream) As String
        Dim IDSitzung As String
        Dim sitzung As ClassSitzung = Nothing
        Dim IDAdresse As String
        Dim bezugIDObjekt As String
        Dim bezugIDInstanz As String
        Dim fileName As String
        Dim changeDate As Date
        Dim info As String
        Dim httpContext As Object = Nothing
        Dim dokument As ClassDbRecord
        doUploadStream = ""
        Try
            ' "httpRequest" is the key under which WCF stores the HttpRequestMessageProperty.
            ' Without an HTTP transport the property is absent, httpContext stays Nothing, and the
            ' method returns "".
            ServiceModel.OperationContext.Current.RequestContext.RequestMessage.Properties.TryGetValue("httpRequest", httpContext)
            If httpContext Is Nothing Then Exit Function
            Dim request As ServiceModel.Channels.HttpRequestMessageProperty = httpContext
            IDAdresse = request.Headers("IDAdresse")
            bezugIDObjekt = request.Headers("bezugIDObjekt")
            bezugIDInstanz = request.Headers("bezugIDInstanz")
            IDSitzung = request.Headers("IDSitzung")
            ' The header string is converted to Date by late binding. A missing or unparsable
            ' changeDate header throws, and the exception handler leaves "" as the result.
            changeDate = request.Headers("changeDate")
            ' info and Filename are URL-decoded, so clients can send characters that are not
            ' allowed raw in headers. For example, "Angebot%20%C3%84nderung.pdf" becomes "Angebot
            ' Änderung.pdf".
            info = HttpUtility.UrlDecode(request.Headers("info"))
            fileName = HttpUtility.UrlDecode(request.Headers("Filename"))
            ' The session is resolved only after the body has been buffered. It is looked up under
            ' the "uploadFileStream" label for both upload entry points, and read-only sessions
            ' are rejected.
            sitzung = beginProc("uploadFileStream", IDSitzung, , , True)
            If sitzung Is Nothing Then
                Exit Function
            End If
            dokument = sitzung.actDatenordnerBenutzer.insertDokumentStream _
                (IDAdresse, bezugIDObjekt, bezugIDInstanz, fileName, changeDate, stream, info)
            If dokument Is Nothing Then Exit Function
            doUploadStream = nzStr(dokument.getValue("system_ID"))
        Catch ex As Exception
            showError(ex)
        Finally
            endProc(sitzung)
        End Try
    End Function
    ''' <summary>
    ''' Marks a document as read in the portal by writing the current time into
    ''' kundenportalGelesenAm. The result is "ok", or the message catcher's text when loading or
    ''' updating fails. Read-only sessions are not rejected here.
    ''' </summary>
    Public Function setDocumentRead(ByVal IDSitzung As String, ByVal IDDokument As String) As String Implements IServerInterfaceWeb.setDocumentRead
        Dim sitzung As ClassSitzung = Nothing
        Dim ds_benutzer As ClassDatenordnerBenutzerServer
        Dim Felder As String
        Dim dokument As ClassDbRecord = Nothing
        setDocumentRead = "error"
        Try
            sitzung = beginProc("setDocumentRead", IDSitzung)
            If sitzung Is Nothing Then
                Exit Function
            End If
            ds_benutzer = sitzung.actDatenordnerBenutzer
            Felder = "system_ID,kundenportalGelesenAm"
            ' Only two fields are loaded, so the update below writes back just the key and the
            ' timestamp. The table is addressed by its literal name through actDbInterface rather
            ' than through an object definition.
            If ds_benutzer.actDbInterface.loadRecord(dokument, "data_dokumente", IDDokument, Felder, "system_ID", dbFeldTyp.typText) = False Then
                setDocumentRead = sitzung.actMeldungsCatcher.actErrMsg
                Exit Function
            End If
            ' The timestamp is written only when the field is empty. Repeated calls keep the first
            ' read time and still return "ok".
            If dokument.getValue("kundenportalGelesenAm") Is Nothing Then
                dokument.setValue("kundenportalGelesenAm", Now)
                If ds_benutzer.actDbInterface.update("data_dokumente", "system_ID", dokument, dbFeldTyp.typText) = False Then
                    setDocumentRead = sitzung.actMeldungsCatcher.actErrMsg
                    Exit Function
                End If
            End If
            setDocumentRead = "ok"
        Catch ex As Exception
            showError(ex)
        Finally
            endProc(sitzung)
        End Try
    End Function
    ''' <summary>
    ''' Lists subdirectories below the session's web data folder as one "|"-joined string. It
    ''' returns Nothing when the path check fails, the session is missing, or an exception occurs.
    ''' </summary>
    Public Function getSubdirListMobile(IDSitzung As String, verzeichnis As String) As String Implements IServerInterfaceWeb.getSubdirListMobile
        Dim pfad As String
        Dim sitzung As ClassSitzung = Nothing
        getSubdirListMobile = Nothing
        Try
            If checkDateiPfad(verzeichnis) = False Then Exit Function
            sitzung = beginProc("getSubdirListMobile", IDSitzung)
            If sitzung Is Nothing Then
                Exit Function
            End If
            pfad = sitzung.actDatenordnerBenutzer.actDatenordnerZugriff.getWebDataOrdner
            ' An empty request lists the web data folder itself through the "\*.*" pattern.
            ' Otherwise the relative directory is appended, for example "bilder" becomes "<web
            ' data folder>\bilder".
            If verzeichnis = "" Then
                verzeichnis = pfad & "\*.*"
            Else
                verzeichnis = pfad & "\" & verzeichnis
            End If
            getSubdirListMobile = collectionToListe(getSubdirListX(verzeichnis), "|")
        Catch ex As Exception
            showError(ex)
        Finally
            endProc(sitzung)
        End Try
    End Function
    ''' <summary>
    ''' Lists files matching a relative search path below the web data folder as a "|"-joined
    ''' string. It returns Nothing when the path check fails, the session is missing, or an
    ''' exception occurs.
    ''' </summary>
    Public Function getDateiListMobile(IDSitzung As String, suchPfad As String) As String Implements IServerInterfaceWeb.getDateiListMobile
        Dim pfad As String
        Dim verzeichnis As String
        Dim sitzung As ClassSitzung = Nothing
        getDateiListMobile = Nothing
        Try
            If checkDateiPfad(suchPfad) = False Then Exit Function
            sitzung = beginProc("getDateiListMobile", IDSitzung)
            If sitzung Is Nothing Then
                Exit Function
            End If
            pfad = sitzung.actDatenordnerBenutzer.actDatenordnerZugriff.getWebDataOrdner
            ' The path is split into what cutName and getName return. For example, if cutName
            ' yields "bilder" and getName yields "*.jpg", the search path becomes "<web data
            ' folder>\bilder\*.jpg". An empty cutName result searches the web data folder itself.
            verzeichnis = cutName(suchPfad)
            If verzeichnis = "" Then
                verzeichnis = pfad
            Else
                verzeichnis = pfad & "\" & verzeichnis
            End If
            suchPfad = verzeichnis & "\" & getName(suchPfad)
            ' The semicolon-separated pattern list and the False flag are interpreted inside
            ' getDateiList. The resulting collection is joined with "|".
            getDateiListMobile = collectionToListe(getDateiList(suchPfad, "*.exe;*.dll;*.bat;*.bak;*.db", False), "|")
        Catch ex As Exception
            showError(ex)
        Finally
            endProc(sitzung)
        End Try
    End Function
    ''' <summary>
    ''' Returns the object definition of IDObjekt as a record built by getObjektDefinitionRecordEx
    ''' for the session's user data folder.
    ''' </summary>
    Public Function getObjectInfo(IDSitzung As String, IDObjekt As String) As ClassDbRecord Implements IServerInterfaceWeb.getObjectInfo
        Dim sitzung As ClassSitzung = Nothing
        getObjectInfo = Nothing
        Try
            sitzung = beginProc("getObjectInfo", IDSitzung)
            If sitzung Is Nothing Then
                Exit Function
            End If
            getObjectInfo = getObjektDefinitionRecordEx(sitzung.actDatenordnerBenutzer, IDObjekt)
        Catch ex As Exception
            showError(ex)
        Finally
            endProc(sitzung)
        End Try
    End Function
    ''' <summary>
    ''' Returns the object IDs derived from IDObjekt as one ";"-joined string, optionally without
    ''' archive objects. The result is "" on a missing session or exception.
    ''' </summary>
    Public Function getSubObjects(IDSitzung As String, IDObjekt As String, ohneArchiv As Boolean) As String Implements IServerInterfaceWeb.getSubObjects
        Dim sitzung As ClassSitzung = Nothing
        getSubObjects = ""
        Try
            sitzung = beginProc("getSubObjects", IDSitzung)
            If sitzung Is Nothing Then
                Exit Function
            End If
            getSubObjects = collectionToListe(getAbleitungenEx(sitzung.actDatenordnerBenutzer, IDObjekt, ohneArchiv), ";")
        Catch ex As Exception
            showError(ex)
        Finally
            endProc(sitzung)
        End Try
    End Function
    ''' <summary>
    ''' Thin wrapper returning loadPropertiesEx's property list for IDObjekt. auswahl defaults to 0
    ''' and is interpreted by the callee.
    ''' </summary>
    Public Function loadProperties(IDSitzung As String, IDObjekt As String, Optional auswahl As Integer = 0) As ClassDbRecordList Implements IServerInterfaceWeb.loadProperties
        Dim sitzung As ClassSitzung = Nothing
        loadProperties = Nothing
        Try
            sitzung = beginProc("loadProperties", IDSitzung)
            If sitzung Is Nothing Then
                Exit Function
            End If
            loadProperties = sitzung.actDatenordnerBenutzer.loadPropertiesEx(IDObjekt, auswahl)
        Catch ex As Exception
            showError(ex)
        Finally
            endProc(sitzung)
        End Try
    End Function
    ''' <summary>
    ''' Resets the mask data on the folder access object and the user data on the server folder
    ''' access object reachable from this session. It returns True only if both calls finish without
    ''' an exception. Read-only sessions are allowed.
    ''' </summary>
    Public Function resetDesigner(IDSitzung As String) As Boolean Implements IServerInterfaceWeb.resetDesigner
        Dim sitzung As ClassSitzung = Nothing
        resetDesigner = False
        Try
            sitzung = beginProc("resetDesigner", IDSitzung)
            If sitzung Is Nothing Then
                Exit Function
            End If
            Dim db As ClassDatenordnerBenutzerServer = sitzung.actDatenordnerBenutzer
            db.actDatenordnerZugriff.actMasken.reset()
            db.actDatenordnerZugriffServer.resetBenutzer()
            resetDesigner = True
        Catch ex As Exception
            showError(ex)
        Finally
            endProc(sitzung)
        End Try
    End Function
    ''' <summary>
    ''' The session is required only as an access gate, because the conversion itself does not use
    ''' it. Returning from inside Try still runs the Finally block, so endProc is called.
    ''' </summary>
    Public Function convertHTMLToRTF(ByVal IDSitzung As String, ByVal html As String) As String Implements IServerInterfaceWeb.convertHTMLToRTF
        Dim sitzung As ClassSitzung = Nothing
        convertHTMLToRTF = ""
        Try
            sitzung = beginProc("convertHTMLToRTF", IDSitzung)
            If sitzung Is Nothing Then
                Exit Function
            End If
            Return htmlToRtf(html)
        Catch ex As Exception
            showError(ex)
        Finally
            endProc(sitzung)
        End Try
    End Function
    ''' <summary>
    ''' Mirror of convertHTMLToRTF. A valid session is required, the conversion ignores it, and ""
    ''' is returned on a missing session or exception.
    ''' </summary>
    Public Function convertRTFToHTML(ByVal IDSitzung As String, ByVal rtf As String) As String Implements IServerInterfaceWeb.convertRTFToHTML
        Dim sitzung As ClassSitzung = Nothing
        convertRTFToHTML = ""
        Try
            sitzung = beginProc("convertRTFToHTML", IDSitzung)
            If sitzung Is Nothing Then
                Exit Function
            End If
            Return rtfToHtml(rtf)
        Catch ex As Exception
            showError(ex)
        Finally
            endProc(sitzung)
        End Try
    End Function

    ''' <summary>
    ''' Loads scripts from the program database's "touchScripts" table, not from the user data
    ''' folder. The caller's selection is narrowed by the user's open rights and by a status
    ''' condition before the query runs.
    ''' </summary>
    Public Function loadScripts(IDSitzung As String, felder As String, sel As String, Optional sortierung As String = "") As ClassDbRecordList Implements IServerInterfaceWeb.loadScripts
        Dim sitzung As ClassSitzung = Nothing
        loadScripts = Nothing
        Try
            sitzung = beginProc("loadScripts", IDSitzung)
            If sitzung Is Nothing Then
                Exit Function
            End If
            With sitzung.actDatenordnerBenutzer
                ' The user's selection for the open action on the "systemRights" field is joined
                ' to the caller's selection with AND, so scripts the user may not open are
                ' filtered out at query level.
                sel = appendBedingung(sel, .actBenutzerServer.getSelektion(ModulObjTypConst.typRechtAktion.öffnen, "systemRights"), "AND")
                sel = appendBedingung(sel, "systemStatus is null OR system_id='#86'", "AND")
                ' Argument order here is table, selection, fields, sort. That differs from the
                ' user data folder's loadRecords, which takes the fields before the selection.
                loadScripts = actProgrammDatenbank.actPrgDbInterface.loadRecords("touchScripts", sel, felder, sortierung)
            End With
        Catch ex As Exception
            showError(ex)
        Finally
            endProc(sitzung)
        End Try
    End Function
    ''' <summary>
    ''' Needs no session. It opens a fixed stylesheet from the web folder read-only and sets the
    ''' MIME type from its name and length. It returns Nothing if the file cannot be opened.
    ''' </summary>
    Public Function getCSS() As IO.Stream Implements IServerInterfaceWeb.getCSS
        Dim datei As String
        getCSS = Nothing
        Try
            datei = getWebOrdner() & "\aBMain.css"
            getCSS = New IO.FileStream(datei, IO.FileMode.Open, IO.FileAccess.Read)
            setMimeType(datei, getCSS.Length)
        Catch ex As Exception
            showError(ex)
        End Try
    End Function
    ''' <summary>
    ''' Sends an e-mail through the SMTP settings of the service and optionally files it as a
    ''' document on a related record. The result is "ok", a German status text for partial or
    ''' configuration failures, or the exception message. Read-only sessions are rejected.
    ''' </summary>
    Public Function sendEMail(ByVal IDSitzung As String, ByVal bezugIDObjekt As String, ByVal bezugIDInstanz As String, ByVal empfaenger As String, cc As String, bcc As String, betreff As String, htmltext As String, plaintext As String) As String Implements IServerInterfaceWeb.sendEMail
        Dim sitzung As ClassSitzung = Nothing
        Dim ds_benutzer As ClassDatenordnerBenutzerServer
        Dim fileName As String = ""
        Dim objFileInfo As IO.FileInfo = Nothing
        Dim IDAdresse As String
        Dim mitarbeiter As ClassDbRecord = Nothing
        Dim vorname As String
        Dim eMailAdresse As String
        Dim sel As String
        Dim nachname As String
        Dim anzeigeName As String
        Dim SMTPHost As String
        Dim SMTPBenutzer As String
        Dim SMTPKennwort As String
        sendEMail = "error"
        Try
            sitzung = beginProc("sendEMail", IDSitzung, , , True)
            If sitzung Is Nothing Then
                Exit Function
            End If
            ds_benutzer = sitzung.actDatenordnerBenutzer
            anzeigeName = sitzung.actService.actServiceEinstellungen.actEMailAbsender
            SMTPHost = sitzung.actService.actServiceEinstellungen.actSMTPHost
            SMTPBenutzer = sitzung.actService.actServiceEinstellungen.actSMTPBenutzer
            SMTPKennwort = sitzung.actService.actServiceEinstellungen.actSMTPKennwort
            ' Without an SMTP host the call stops before any lookup or send, and the configuration
            ' message is returned.
            If SMTPHost = "" Then
                sendEMail = "Der aB-Dorbenex Service wurde nicht für das Versenden von E-Mails konfiguriert."
                Exit Function
            End If
            ' Absender-Adresse ersetzen durch angemeldeten Benutzer:
            IDAdresse = ds_benutzer.actBenutzer.actIDMitarbeiter
            ' If the logged-in user is linked to an employee record, the sender is taken from that
            ' record. When a name and address are found, the configured sender only remains as the
            ' fallback.
            If IDAdresse <> "" Then
                sel = "system_ID='" & IDAdresse & "'"
                mitarbeiter = ds_benutzer.loadRecordSel(IDObjektMitarbeiterVermittler, "vorname,name,email,EMailFirma", sel)
                If mitarbeiter Is Nothing = False Then
                    ' The personal address wins, and the company address is used only when the
                    ' personal one is empty. With no address at all, the configured sender from
                    ' the settings is kept.
                    eMailAdresse = nzStr(mitarbeiter.getValue("email"))
                    If eMailAdresse = "" Then
                        eMailAdresse = nzStr(mitarbeiter.getValue("EMailFirma"))
                    End If
                    vorname = nzStr(mitarbeiter.getValue("vorname"))
                    nachname = nzStr(mitarbeiter.getValue("name"))
                    If eMailAdresse <> "" Then
                        ' With both names present the sender becomes "V N <E>" for first name V,
                        ' last name N and address E. With either name missing, the sender is just
                        ' the address.
                        If vorname <> "" AndAlso nachname <> "" Then
                            anzeigeName = vorname & " " & nachname & " <" & eMailAdresse & ">"
                        Else
                            anzeigeName = eMailAdresse
                        End If
                    End If
                End If
            End If

            ' fileName starts empty, is handed to sendMail, and afterwards serves as the file
            ' argument of insertDokumentText. What it holds after sending is decided by sendMail.
            If sendMail(anzeigeName, empfaenger, cc, bcc, betreff, htmltext, plaintext, SMTPHost, SMTPBenutzer, SMTPKennwort, fileName) = False Then
                sendEMail = "E-Mail konnte nicht gesendet werden."
                Exit Function
            End If
            ' E-Mail als Dokument ablegen:
            If bezugIDInstanz <> "" And bezugIDObjekt <> "" Then
                If ds_benutzer.insertDokumentText("", bezugIDObjekt, bezugIDInstanz, checkFileName(betreff & ".eml"), Now, fileName, betreff) Is Nothing Then
                    ' This outcome means the mail did go out. Callers must not treat this text as
                    ' a send failure.
                    sendEMail = "E-Mail wurde erfolgreich versendet, konnte jedoch nicht als Dokument abgelegt werden."
                    Exit Function
                End If
            End If
            sendEMail = "ok"
        Catch ex As Exception
            ' Unlike the other operations, an exception here returns the exception's message text
            ' rather than the initial "error".
            sendEMail = ex.Message
            showError(ex)
        Finally
            If objFileInfo Is Nothing = False Then objFileInfo.Directory.Delete(True)
            endProc(sitzung)
        End Try
    End Function
    ''' <summary>
    ''' Needs no session. Registration runs against the service settings. On failure the text of a
    ''' message catcher created locally for this call is returned, and "ok" on success. The catcher
    ''' is closed in Finally on every path.
    ''' </summary>
    Public Function registerPortalUser(ByVal eMail As String, ByVal kennwort As String) As String Implements IServerInterfaceWeb.registerPortalUser
        Dim meldung As New ClassMeldungsCatcher(Nothing)
        registerPortalUser = "error"
        Try
            If registerPortalUserEx(actServiceGlobal.actServiceEinstellungen, eMail, kennwort) = False Then
                registerPortalUser = meldung.actErrMsg
                Exit Function
            End If
            registerPortalUser = "ok"
        Catch ex As Exception
            showError(ex)
        Finally
            meldung.close()
        End Try
    End Function
    ''' <summary>
    ''' Same pattern as registerPortalUser, confirming a registration for an address ID with the
    ''' given key.
    ''' </summary>
    Public Function registerConfirmationPortalUser(IDAdresse As String, key As String) As String Implements IServerInterfaceWeb.registerConfirmationPortalUser
        Dim meldung As New ClassMeldungsCatcher(Nothing)
        registerConfirmationPortalUser = "error"
        Try
            If registerConfirmationPortalUserEx(actServiceGlobal.actServiceEinstellungen, IDAdresse, key) = False Then
                registerConfirmationPortalUser = meldung.actErrMsg
                Exit Function
            End If
            registerConfirmationPortalUser = "ok"
        Catch ex As Exception
            showError(ex)
        Finally
            meldung.close()
        End Try
    End Function
    ''' <summary>
    ''' Same pattern as registerPortalUser, starting the forgotten-password process for an e-mail
    ''' address.
    ''' </summary>
    Public Function portalUserForgotPassword(eMail As String) As String Implements IServerInterfaceWeb.portalUserForgotPassword
        Dim meldung As New ClassMeldungsCatcher(Nothing)
        portalUserForgotPassword = "error"
        Try
            If portalUserForgotPasswordEx(actServiceGlobal.actServiceEinstellungen, eMail) = False Then
                portalUserForgotPassword = meldung.actErrMsg
                Exit Function
            End If
            portalUserForgotPassword = "ok"
        Catch ex As Exception
            showError(ex)
        Finally
            meldung.close()
        End Try
    End Function
    ''' <summary>
    ''' Same pattern as registerPortalUser, setting a new password for an address ID when the given
    ''' key is accepted by portalUserChangePasswordEx.
    ''' </summary>
    Public Function portalUserChangePassword(IDAdresse As String, kennwort As String, key As String) As String Implements IServerInterfaceWeb.portalUserChangePassword
        Dim meldung As New ClassMeldungsCatcher(Nothing)
        portalUserChangePassword = "error"
        Try
            If portalUserChangePasswordEx(actServiceGlobal.actServiceEinstellungen, IDAdresse, kennwort, key) = False Then
                portalUserChangePassword = meldung.actErrMsg
                Exit Function
            End If
            portalUserChangePassword = "ok"
        Catch ex As Exception
            showError(ex)
        Finally
            meldung.close()
        End Try
    End Function
    '-----------------------------------------HELPER-----------------------------------------

    Public Function beginProc(ByVal info As String, ByVal IDSitzung As String, Optional ByRef datei1 As String = "", Optional ByRef datei2 As String = "", Optional checkLeseModus As Boolean = False) As ClassSitzung
        ' beginProc adds one requirement to beginProcX: the session must have a user data folder,
        ' which means a completed user login. Most operations call it first and pair it with
        ' endProc in Finally. Returning Nothing tells them to stop.
        Dim sitzung As ClassSitzung = Nothing
        beginProc = Nothing
        Try
            sitzung = beginProcX(IDSitzung, datei1, datei2, checkLeseModus)
            If sitzung Is Nothing Then Exit Function
            ' A session that exists but has no user data folder gets the message "Erwarte
            ' Anmeldung". The caller then receives its default result.
            If sitzung.actDatenordnerBenutzer Is Nothing Then
                aBMsgBox("Erwarte Anmeldung")
                Exit Function
            End If
            Return sitzung
        Catch ex As Exception
            showError(ex)
        End Try
    End Function
    ''' <summary>
    ''' Resolves a session ID to its session and prepares it for the current request. The optional
    ''' checks follow in order: read-only mode when checkLeseModus is set, then file access for
    ''' datei1 and datei2. Any failed step returns Nothing.
    ''' </summary>
    Public Function beginProcX(ByVal IDSitzung As String, Optional ByRef datei1 As String = "", Optional ByRef datei2 As String = "", Optional checkLeseModus As Boolean = False) As ClassSitzung
        Dim sitzung As ClassSitzung = Nothing
        beginProcX = Nothing
        Try
            ' Unknown or expired IDs end here with Nothing and no message, so the calling
            ' operation simply returns its default value.
            sitzung = actServiceGlobal.findSitzungID(IDSitzung)
            If sitzung Is Nothing Then Exit Function
            ' initZugriff runs on every request before any check, so even calls later rejected for
            ' read-only mode have initialised the session's access.
            sitzung.initZugriff()
            ' Read-only sessions are blocked only when the caller passes checkLeseModus True.
            ' Writing operations such as saveChanges, insertRecord and deleteRecords do so, and
            ' reading operations do not.
            If checkLeseModus And sitzung.actReadOnly = True Then
                aBMsgBox("Diese Funktion ist im Nur-Lesen-Modus nicht erlaubt!")
                Exit Function
            End If
            ' Both file checks also run with the default empty names. Every shown caller leaves
            ' them empty, so the outcome for "" depends on checkDateiZugriff.
            If checkDateiZugriff(sitzung, datei1) = False Then Exit Function
            If checkDateiZugriff(sitzung, datei2) = False Then Exit Function
            Return sitzung
        Catch ex As Exception
            showError(ex)
        End Try
    End Function
    ''' <summary>
    ''' Counterpart of beginProc and beginProcX, called in Finally by every session-bound operation.
    ''' It accepts Nothing, because the lookup may have failed. It clears the interface thread
    ''' reference on the session's message catcher once the request is done.
    ''' </summary>
    Public Sub endProc(ByVal sitzung As ClassSitzung)
        Try
            If sitzung Is Nothing Then Exit Sub
            If Not sitzung.actMeldungsCatcher Is Nothing Then
                sitzung.actMeldungsCatcher.actInterfaceThread = Nothing
            End If
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub
End Class
