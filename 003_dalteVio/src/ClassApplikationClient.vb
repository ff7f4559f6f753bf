' Acts as the client side of the application. It reaches the data folder through a remote server
' connection and a session instead of a local database, and forwards almost every data, file and
' administration operation to the server interface. open must run first: it builds the connection
' and session through openVerbindung, checks versions, loads the licence and sets up the data
' folder user. benutzerLogin then logs a user into that session. The connection, session, licence
' numbers and special option are shared state that later calls read. Most forwarding methods retry
' through reOpen when a server call throws, and return a default value once reOpen gives up.
Option Compare Text
Imports elteTra.ModulMeldung
Imports elteTra
Imports System.ServiceModel

Public Class ClassApplikationClient
  Inherits ClassApplikation

#Region "Attribute"
  ''' <summary>
  ''' Kept from open and handed to the session on each benutzerLogin.
  ''' </summary>
  Private actSpezialOption As String = ""
  ''' <summary>
  ''' Set by openVerbindung for the remote data folder types and cleared by closeVerbindung. Its
  ''' interface backs actServerInterface, and its callback object backs setFortschritt.
  ''' </summary>
  Private actVerbindung As ClassClientVerbindung
  ''' <summary>
  ''' Created after the connection in openVerbindung. It supplies the session ID sent with every
  ''' server call and performs the reconnect in reOpen.
  ''' </summary>
  Private actSitzung As ClassClientSitzung
  ''' <summary>
  ''' Copied from the licence when open succeeds. benutzerLogin sends both numbers to the server, so
  ''' they stay empty until open has run.
  ''' </summary>
  Public actKundennummer As String = ""
  Public actSeriennummer As String = ""
#End Region

#Region "Properties"
  ''' <summary>
  ''' Reads through actVerbindung, so before open or after closeVerbindung this throws a
  ''' NullReferenceException. Inside the retry loops that exception is caught like any other server
  ''' failure and passed to reOpen.
  ''' </summary>
  Public ReadOnly Property actServerInterface() As IServerInterfaceWebEx
    Get
      Return actVerbindung.actInterface
    End Get
  End Property
  ''' <summary>
  ''' Read from actSitzung on each access, so a retry after reOpen sends whatever ID the session
  ''' then holds. It has the same dependency on the session being set.
  ''' </summary>
  Public ReadOnly Property actIDSitzung() As String
    Get
      Return actSitzung.actIDSitzung
    End Get
  End Property
#End Region

#Region "Const"
  ''' <summary>
  ''' The base class gets only the data folder path; the two other constructor arguments are passed
  ''' as Nothing.
  ''' </summary>
  Public Sub New(ByVal datenordnerPfad As ClassDatenOrdnerPfad)
    MyBase.New(datenordnerPfad, Nothing, Nothing)
  End Sub
#End Region

#Region "Funktionen"
  ''' <summary>
  ''' Used by the retry loops: True lets a loop repeat the failed server call, and False ends it.
  ''' The message of the caught exception is passed on to the session.
  ''' </summary>
  Public Function reOpen(ByVal err As String) As Boolean
    Return actSitzung.reOpen(err)
  End Function

  ''' <summary>
  ''' Hangs the progress object on the connection's callback object, where server-side progress can
  ''' reach it. Callers set it before a long server call and reset it to Nothing afterwards. Any
  ''' error, including a missing connection, is shown instead of thrown.
  ''' </summary>
  Private Sub setFortschritt(ByVal fortschritt As ClassFortschritt)
    Try
      actVerbindung.actCb.actFortschrittClient = fortschritt
    Catch ex As Exception
      showError(ex)
    End Try
  End Sub

  ''' <summary>
  ''' Opens the connection and session, reads the application info from the server, checks versions,
  ''' then loads the application definition and licence. Every failure closes the session and the
  ''' connection, then runs close. Only the full success path leaves through Exit Try and skips that close.
  ''' </summary>
  Public Function open(ByRef startUpdate As ModulObjTypConst.startUpdateTyp, ByRef updateInfo As String, Optional ByVal spezialOption As String = "", Optional ByVal IDApplikation As String = "", Optional ByVal lizenzDatei As String = "", Optional ByVal checkIDApplikation As Boolean = True, Optional ByVal apIDZusatz As String = "") As Boolean
    Dim result As Boolean = False
    Try
      Dim ApplicationDef As New ClassApplDef
      Dim anm As New ClassAnmeldung
      ' Reset before anything else, so the ByRef outputs carry only what openVerbindung and the
      ' licence load report in this call.
      startUpdate = ModulObjTypConst.startUpdateTyp.keinUpdate
      updateInfo = ""
      actSpezialOption = spezialOption
      If openVerbindung(startUpdate, updateInfo, apIDZusatz) Then
        Dim IDData As String
        Dim masterBestand As Boolean
        Dim objektVersion As Date
        Dim dbVersion As Date
        Dim sqlAssemblyVersion As Date
        Dim IDDataMasterBestand As String
        ' All server-side settings come from this one record. If the server returns none, the
        ' method falls through to the closing steps and returns False.
        Dim dbRec As ClassDbRecord = actSitzung.getApplikationInfo
        If dbRec IsNot Nothing Then
          IDData = dbRec.getValue("actIDData")
          masterBestand = dbRec.getValue("actMasterBestand")
          objektVersion = dbRec.getValue("actObjectVersion")
          dbVersion = dbRec.getValue("actDbVersion")
          sqlAssemblyVersion = dbRec.getValue("actSqlAssemblyVersion")
          IDDataMasterBestand = dbRec.getValue("actIDDataMasterbestand")
          ' The application ID is chosen in this order: the parameter, then the IDApplication
          ' option from the command line, then the value stored on the server. For example, an
          ' empty parameter with that option on the command line uses the command-line value and
          ' never reads applIDApplikation.
          If IDApplikation = "" Then
            IDApplikation = getOption(getCmdLine, "IDApplication")
            If IDApplikation = "" Then
              IDApplikation = dbRec.getValue("applIDApplikation")
            End If
          End If
          ' The database login data comes from the server record, not from local settings, and is
          ' later handed to the data folder access object.
          anm.actDatenPfadServer = dbRec.getValue("anmeldungDatenPfadServer")
          anm.actBackupPfadServer = dbRec.getValue("anmeldungBackupPfadServer")
          anm.actDatenbank = dbRec.getValue("anmeldungDatenbank")
          anm.actServer = dbRec.getValue("anmeldungServer")
          anm.actBenutzer = dbRec.getValue("anmeldungBenutzer")
          anm.actKennwort = dbRec.getValue("anmeldungKennwort")
          anm.actAuthentifizierung = dbRec.getValue("anmeldungAuthentifizierung")
          ' Versions are compared before the application definition is loaded, so a mismatch stops
          ' the open without touching the program database.
          If checkVersion(dbVersion, sqlAssemblyVersion, actDatenordnerPfad.getInfo) Then
            If ApplicationDef.load(IDApplikation, actProgrammDatenbank.actPrgDbInterface) Then
              ' Uses the ID held by the loaded definition. The licence load may also set
              ' startUpdate and updateInfo for the caller.
              actLizenz = ModulLizenz.loadLizenzEx(ApplicationDef.actIDApplikation, startUpdate, updateInfo,, lizenzDatei, checkIDApplikation)
              If Not (actLizenz Is Nothing) Then
                ' Both objects receive the same session object. The user object also takes the
                ' licence's read-only flag, which benutzerLogin later passes back to the server.
                Dim datenordnerZugriffClient As New ClassDatenordnerZugriffClient(actSitzung, actDatenordnerPfad.actPfad, ApplicationDef, anm, IDData, masterBestand, objektVersion, dbVersion, sqlAssemblyVersion, IDDataMasterBestand)
                actDatenordnerBenutzer = New ClassDatenordnerBenutzerClient(actSitzung, datenordnerZugriffClient, actLizenz.actReadOnly)
                actKundennummer = actLizenz.actKundennummer
                actSeriennummer = actLizenz.actSeriennummer
                result = True
                Exit Try
              End If
            End If
          End If
        End If
      End If
      Me.closeVerbindung()
      Me.close()
    Catch ex As Exception
      showError(ex)
    End Try
    Return result
  End Function

  ''' <summary>
  ''' Builds the connection for the two remote data folder types, then a session, and logs it in; a
  ''' local data folder is refused. Returns the session's login result, or False when the connection
  ''' cannot be opened or anything throws.
  ''' </summary>
  Public Function openVerbindung(ByRef startUpdate As ModulObjTypConst.startUpdateTyp, ByRef updateInfo As String, Optional ByVal apIDZusatz As String = "") As Boolean
    Dim result As Boolean = False
    Try
      Dim APID As String
      Dim computer As String
      Dim port As Integer
      Dim clientDomain As String
      Dim clientBenutzer As String
      Dim clientKennwort As String
      Dim modulKennwort As String = ""

      Select Case actDatenordnerPfad.actTyp
        Case ModulDatenordnerPfad.typDatenordnerpfad.vollversionRemote, ModulDatenordnerPfad.typDatenordnerpfad.demoRemote
          ' A full remote folder takes server, port, Windows credentials and module password from
          ' the data folder path. The demo type uses fixed built-in values instead.
          If actDatenordnerPfad.actTyp = ModulDatenordnerPfad.typDatenordnerpfad.vollversionRemote Then
            computer = actDatenordnerPfad.actServerAddress
            port = actDatenordnerPfad.actServerPort
            clientDomain = actDatenordnerPfad.actWindowsDomäne
            clientBenutzer = actDatenordnerPfad.actWindowsBenutzer
            clientKennwort = actDatenordnerPfad.actWindowsKennwort
            modulKennwort = actDatenordnerPfad.actModulKennwort
          Else
            computer = "service.example"
            port = 50002
            clientDomain = ""
            clientBenutzer = "demo"
            clientKennwort = "<password>"
            modulKennwort = "<module-password>"
          End If

          ' If the connection fails to open, result stays False and no session is created.
          actVerbindung = New ClassClientVerbindung(computer, port, clientBenutzer, clientKennwort, clientDomain)
          If Not actVerbindung.open(startUpdate, updateInfo, True) Then
            Exit Try
          End If
        ' A local path is refused here with a message and returns False.
        Case ModulDatenordnerPfad.typDatenordnerpfad.datenpfadLokal
          aBMsgBox("Erwarte Remote-Datenordner")
          Exit Try
      End Select

      ' The caller's suffix is appended to the workstation ID, e.g. an ID of W1 with suffix _2
      ' becomes W1_2, so one workstation can appear under several IDs.
      APID = ModulDatenordnerAllgemein.getArbeitsplatzID() & apIDZusatz
      ' The module password stays empty unless one of the remote branches set it.
      actSitzung = New ClassClientSitzung(actVerbindung, modulKennwort, actDatenordnerPfad.actPfad, APID)
      result = actSitzung.login()
    Catch ex As Exception
      showError(ex)
    End Try
    Return result
  End Function

  ''' <summary>
  ''' Closes the session before the connection it uses. Each is set to Nothing, so a second call
  ''' skips them.
  ''' </summary>
  Public Sub closeVerbindung()
    Try
      If actSitzung IsNot Nothing Then
        actSitzung.close()
        actSitzung = Nothing
      End If
      If actVerbindung IsNot Nothing Then
        actVerbindung.close()
        actVerbindung = Nothing
      End If
    Catch ex As Exception
      showError(ex)
    End Try
  End Sub

  ''' <summary>
  ''' Requires a successful open, because the installation ID, licence numbers, read-only flag and
  ''' special option all go to the session login. A user object is built and set on the data folder
  ''' user only when the server accepts the login and returns a user record; otherwise the result is
  ''' False.
  ''' </summary>
  Public Overrides Function benutzerLogin(ByVal benutzerName As String, ByVal kennwort As String) As Boolean
    Dim result As Boolean = False
    Try
      Dim InstallID As String = ModulDatenordnerAllgemein.getProgrammInstallID

      If actSitzung.loginBenutzer(InstallID, benutzerName, kennwort, actKundennummer, actSeriennummer, actDatenordnerBenutzer.actLizenzReadOnly, actSpezialOption) Then
        Dim dbb As ClassDbRecord = Me.getUserInfo()
        If dbb IsNot Nothing Then
          ' The user is keyed by the record's system_ID field and then filled from the same
          ' record.
          Dim benutzer As New ClassBenutzer(Me.actDatenordnerZugriff(), nzStr(dbb.getValue("system_ID")), dbb)
          benutzer.update(dbb)
          actDatenordnerBenutzer.actBenutzer = benutzer
          result = True
        End If
      End If
    Catch ex As Exception
      showError(ex)
    End Try
    Return result
  End Function

  ''' <summary>
  ''' Follows the retry pattern used by most methods below. It calls the server with the current
  ''' session ID and leaves the loop on success. On any exception it asks reOpen to restore the
  ''' session: if that succeeds the call is repeated, otherwise the loop ends and the default value,
  ''' here Nothing, is returned without showing an error.
  ''' </summary>
  Public Overrides Function loadProtokoll(ByVal IDObjekt As String, ByVal IDInstanz As String, ByVal maxHistorie As Integer, Optional ByVal nurFeld As String = "") As ClassDbRecordList
    Dim result As ClassDbRecordList = Nothing
    Do
      Try
        result = actServerInterface.loadProtokoll(actIDSitzung, IDObjekt, IDInstanz, maxHistorie, nurFeld)
        Exit Do
      Catch ex As Exception
        If Not reOpen(ex.Message) Then
          Exit Do
        End If
      End Try
    Loop
    Return result
  End Function

  Public Overrides Function lockRecord(ByVal IDObjekt As String, ByVal IDInstanz As String, ByVal lockID As String, ByRef lockInfo As String) As ModulObjTypConst.typEditStatus
    ' Starts as verboten, which is returned when the server sends no record or reOpen fails; only
    ' a server record replaces it.
    Dim result As ModulObjTypConst.typEditStatus = ModulObjTypConst.typEditStatus.verboten
    lockInfo = ""
    Dim dbb As ClassDbRecord
    Do
      Try
        dbb = actServerInterface.lockRecord(actIDSitzung, IDObjekt, IDInstanz, lockID)
        If dbb Is Nothing Then
          Return result
        End If
        Exit Do
      Catch ex As Exception
        If Not reOpen(ex.Message) Then
          Return result
        End If
      End Try
    Loop
    Try
      ' The status comes straight from the record. lockInfo joins info and lockID with a slash,
      ' e.g. info x and lockID 7 give x/7.
      result = dbb.getValue("status")
      lockInfo = nzStr(dbb.getValue("info")) & "/" & nzStr(dbb.getValue("lockID"))
    Catch ex As Exception
      showError(ex)
    End Try
    Return result
  End Function

  ''' <summary>
  ''' Returns False when reOpen gives up.
  ''' </summary>
  Public Overrides Function unlockRecord(ByVal IDObjekt As String, ByVal IDInstanz As String) As Boolean
    Dim result As Boolean = False
    Do
      Try
        result = actServerInterface.unlockRecord(actIDSitzung, IDObjekt, IDInstanz)
        Exit Do
      Catch ex As Exception
        If Not reOpen(ex.Message) Then
          Exit Do
        End If
      End Try
    Loop
    Return result
  End Function

  ''' <summary>
  ''' Returns the local path of the file, or an empty string on any failure. An empty name returns
  ''' empty. For a non-remote data folder the given path is returned unchanged and nothing is
  ''' copied.
  ''' </summary>
  Public Overrides Function downloadFileSync(ByVal vonServer As String, Optional ByVal fortschritt As ClassFortschritt = Nothing, Optional ByVal nurFallsNeuer As Boolean = True) As String
    Dim result As String = ""
    Try
      If vonServer = "" Then
        Exit Try
      End If
      If Not actDatenordnerPfad.isRemote Then
        result = vonServer
        Exit Try
      End If
      ' A file missing on the server also leads to an empty result.
      If existDateiServer(vonServer) Then
        'Wenn Datei sich nicht geändert hat, wird diese nicht erneut heruntergeladen
        Dim lokalDatei = serverToLocalPfad(vonServer)
        ' With nurFallsNeuer and an existing local copy, the change dates decide. A local copy
        ' changed at 10:05 against a server file at 10:00 is kept, while a server file at 10:10 is
        ' downloaded again. If the server reports no file info, the method returns empty.
        If nurFallsNeuer AndAlso existDatei(lokalDatei) Then
          Dim fileInfo As ClassFileInfo = getFileInfoServer(vonServer)
          If fileInfo Is Nothing Then Exit Try
          If getFileInfo(lokalDatei).actÄnderungsDatum >= fileInfo.actÄnderungsDatum Then
            result = lokalDatei
            Exit Try
          End If
        End If
        ' The session starts the transfer, then saveRemoteFileInfo is called with the transfer
        ' info and progress. The local path is returned only if both succeed.
        Dim copyInfo As RemoteCopyFile = actSitzung.startDownload(vonServer, lokalDatei)
        If copyInfo Is Nothing Then Exit Try
        If saveRemoteFileInfo(copyInfo, fortschritt) = False Then Exit Try
        result = lokalDatei
      End If
    Catch ex As Exception
      showError(ex)
    End Try
    Return result
  End Function
  ''' <summary>
  ''' Mirrors downloadFileSync in the other direction. It returns the server path, the unchanged
  ''' local path for a non-remote folder, or empty on failure. The upload goes through
  ''' ClassUploadSync with the connection's interface and the session ID, with no reOpen loop here.
  ''' </summary>
  Public Overrides Function uploadFileSync(ByVal vonLokal As String, Optional ByVal fortschritt As ClassFortschritt = Nothing, Optional ByVal nurFallsNeuer As Boolean = True) As String
    Dim result As String = ""
    Dim uploadSync As New ClassUploadSync
    Try
      If vonLokal = "" Then
        Exit Try
      End If
      If Not actDatenordnerPfad.isRemote Then
        result = vonLokal
        Exit Try
      End If
      Dim remoteDatei = localToServerPfad(vonLokal)
      ' The date check runs only when the server already has the file. A server copy dated the
      ' same as or after the local file is kept, and its path is returned without an upload.
      If nurFallsNeuer AndAlso existDateiServer(remoteDatei) Then
        'Wenn Datei sich nicht geändert hat, wird diese nicht erneut hochgeladen
        Dim localFileInfo As ClassFileInfo = getFileInfo(vonLokal)
        If localFileInfo Is Nothing Then Exit Try
        If getFileInfoServer(remoteDatei).actÄnderungsDatum >= localFileInfo.actÄnderungsDatum Then
          result = remoteDatei
          Exit Try
        End If
      End If
      If uploadSync.uploadFileSync(actVerbindung.actInterface, actIDSitzung, vonLokal, remoteDatei, fortschritt) = False Then Exit Try
      result = remoteDatei
    Catch ex As Exception
      showError(ex)
    End Try
    Return result
  End Function

  ''' <summary>
  ''' False both when the file is absent and when reOpen gives up, so callers such as
  ''' downloadFileSync cannot tell the two apart.
  ''' </summary>
  Public Overrides Function existDateiServer(ByVal datei As String) As Boolean
    Dim result As Boolean = False
    Do
      Try
        result = actServerInterface.existDatei(actIDSitzung, datei)
        Exit Do
      Catch ex As Exception
        If Not reOpen(ex.Message) Then
          Exit Do
        End If
      End Try
    Loop
    Return result
  End Function

  ''' <summary>
  ''' Returns Nothing when the server sends no record or reOpen fails. Otherwise the record's change
  ''' date, length, write protection and version are copied into a new ClassFileInfo. The change
  ''' date is what both sync methods compare.
  ''' </summary>
  Public Overrides Function getFileInfoServer(ByVal datei As String) As ClassFileInfo
    Dim result As ClassFileInfo = Nothing
    Dim dbb As ClassDbRecord
    Do
      Try
        dbb = actServerInterface.getFileInfo(actIDSitzung, datei)
        If dbb Is Nothing Then Return result
        Exit Do
      Catch ex As Exception
        If Not reOpen(ex.Message) Then Return result
      End Try
    Loop
    result = New ClassFileInfo
    result.actÄnderungsDatum = dbb.getValue("actAenderungsDatum")
    result.actLänge = nzLng(dbb.getValue("actLaenge"))
    result.actSchreibschutz = dbb.getValue("actSchreibschutz")
    result.actVersion = nzStr(dbb.getValue("actVersion"))
    Return result
  End Function

  ''' <summary>
  ''' Every argument goes to the server unchanged; Nothing is returned if reOpen gives up.
  ''' </summary>
  Public Overrides Function loadRecordSel(ByVal IDObjekt As String, ByVal felder As String, ByVal sel As String, Optional ByVal sortierung As String = "", Optional ByVal klartext As Boolean = False, Optional ByVal delAuswahl As ModulObjTypConst.deleteAuswahl = ModulObjTypConst.deleteAuswahl.nurAktive, Optional ByVal checkExist As Boolean = False) As ClassDbRecord
    Dim result As ClassDbRecord = Nothing
    Do
      Try
        result = actServerInterface.loadRecordSel(actIDSitzung, IDObjekt, felder, sel, sortierung, klartext, delAuswahl, checkExist)
        Exit Do
      Catch ex As Exception
        If Not reOpen(ex.Message) Then
          Exit Do
        End If
      End Try
    Loop
    Return result
  End Function

  ''' <summary>
  ''' A failed reconnect also yields False.
  ''' </summary>
  Public Overrides Function benutzerVorhanden() As Boolean
    Dim result As Boolean = False
    Do
      Try
        result = actServerInterface.benutzerVorhanden(actIDSitzung)
        Exit Do
      Catch ex As Exception
        If Not reOpen(ex.Message) Then
          Exit Do
        End If
      End Try
    Loop
    Return result
  End Function

  ''' <summary>
  ''' Returns an empty string when reOpen gives up; on success the server's value is returned
  ''' unchanged.
  ''' </summary>
  Public Overrides Function benutzerEinfügen(ByVal benutzerName As String, ByVal kennwort As String, ByVal isAdmin As Boolean, ByVal kundennummer As String) As String
    Dim result As String = ""
    Do
      Try
        result = actServerInterface.benutzerEinfuegen(actIDSitzung, benutzerName, kennwort, isAdmin, kundennummer)
        Exit Do
      Catch ex As Exception
        If Not reOpen(ex.Message) Then
          Exit Do
        End If
      End Try
    Loop
    Return result
  End Function

  Public Overrides Function getBenutzerListe() As ClassDbRecordList
    Dim result As ClassDbRecordList = Nothing
    Do
      Try
        result = actServerInterface.getBenutzerListe(actIDSitzung)
        Exit Do
      Catch ex As Exception
        If Not reOpen(ex.Message) Then
          Exit Do
        End If
      End Try
    Loop
    Return result
  End Function

  ''' <summary>
  ''' Forwarded to the server's deleteRecordsX with maxDatensätze as given, 0 by default; False when
  ''' reOpen gives up.
  ''' </summary>
  Public Overrides Function deleteRecords(ByVal IDObjekt As String, ByVal sel As String, Optional ByVal nichtInPapierkorb As Boolean = False, Optional ByVal maxDatensätze As Integer = 0) As Boolean
    Dim result As Boolean = False
    Do
      Try
        result = actServerInterface.deleteRecordsX(actIDSitzung, IDObjekt, sel, nichtInPapierkorb, maxDatensätze)
        Exit Do
      Catch ex As Exception
        If Not reOpen(ex.Message) Then
          Exit Do
        End If
      End Try
    Loop
    Return result
  End Function

  ''' <summary>
  ''' maxRecords is passed to the server as given, including the default 0; Nothing is returned when
  ''' reOpen gives up.
  ''' </summary>
  Public Overrides Function loadKurzinfos(ByVal IDObjekt As String, ByVal selektion As String, Optional ByVal maxRecords As Integer = 0, Optional ByVal inclListenSpalten As Boolean = False, Optional ByVal delAuswahl As ModulObjTypConst.deleteAuswahl = ModulObjTypConst.deleteAuswahl.nurAktive) As ClassDbRecordList
    Dim result As ClassDbRecordList = Nothing
    Do
      Try
        result = actServerInterface.loadKurzinfos(actIDSitzung, IDObjekt, selektion, maxRecords, inclListenSpalten, delAuswahl)
        Exit Do
      Catch ex As Exception
        If Not reOpen(ex.Message) Then
          Exit Do
        End If
      End Try
    Loop
    Return result
  End Function

  ''' <summary>
  ''' abDatum is typed Object and is sent to the server unchanged.
  ''' </summary>
  Public Overrides Function getAuswanderer(ByVal IDObjekt As String, ByVal abDatum As Object) As ClassDbRecordList
    Dim result As ClassDbRecordList = Nothing
    Do
      Try
        result = actServerInterface.getAuswanderer(actIDSitzung, IDObjekt, abDatum)
        Exit Do
      Catch ex As Exception
        If Not reOpen(ex.Message) Then
          Exit Do
        End If
      End Try
    Loop
    Return result
  End Function

  Public Overrides Function getRecordIDObjekt(ByVal IDObjekt As String, ByVal IDInstanz As String) As String
    Dim result As String = ""
    Do
      Try
        result = actServerInterface.getRecordIDObjekt(actIDSitzung, IDObjekt, IDInstanz)
        Exit Do
      Catch ex As Exception
        If Not reOpen(ex.Message) Then
          Exit Do
        End If
      End Try
    Loop
    Return result
  End Function
  ''' <summary>
  ''' Returns an empty string if reOpen gives up.
  ''' </summary>
  Public Overrides Function copyRecord(ByVal IDObjekt As String, ByVal IDInstanz As String, ByVal inclRelationen As Boolean) As String
    Dim result As String = ""
    Do
      Try
        result = actServerInterface.copyRecord(actIDSitzung, IDObjekt, IDInstanz, inclRelationen)
        Exit Do
      Catch ex As Exception
        If Not reOpen(ex.Message) Then
          Exit Do
        End If
      End Try
    Loop
    Return result
  End Function

  ''' <summary>
  ''' The record object and both flags go to the server as given; False when reOpen gives up.
  ''' </summary>
  Public Overrides Function saveRecord(ByVal record As ClassDbRecord, ByVal IDObjekt As String, Optional ByVal updateChangeBenutzer As Boolean = True, Optional ByVal updateLernfähigeListen As Boolean = False) As Boolean
    Dim result As Boolean = False
    Do
      Try
        result = actServerInterface.saveRecord(actIDSitzung, record, IDObjekt, updateChangeBenutzer, updateLernfähigeListen)
        Exit Do
      Catch ex As Exception
        If Not reOpen(ex.Message) Then
          Exit Do
        End If
      End Try
    Loop
    Return result
  End Function

  ''' <summary>
  ''' abDatum is nullable and may be Nothing; the result is Nothing on a failed reconnect.
  ''' </summary>
  Public Overrides Function syncRecord(ByVal record As ClassDbRecord, ByVal IDObjekt As String, ByVal löschungÜbertragen As Boolean, ByVal änderungsDatumBeibehalten As Boolean, ByVal newIDAbgleich As String, ByVal returnChangedRecord As Boolean, ByVal abDatum As Nullable(Of DateTime), ByVal recordVollständig As Boolean) As ClassDbRecord
    Dim result As ClassDbRecord = Nothing
    Do
      Try
        result = actServerInterface.syncRecord(actIDSitzung, record, IDObjekt, löschungÜbertragen, änderungsDatumBeibehalten, newIDAbgleich, returnChangedRecord, abDatum, recordVollständig)
        Exit Do
      Catch ex As Exception
        If Not reOpen(ex.Message) Then
          Exit Do
        End If
      End Try
    Loop
    Return result
  End Function

  ''' <summary>
  ''' 0 is returned when reOpen gives up, which looks the same as a count of zero.
  ''' </summary>
  Public Overrides Function getCount(ByVal IDObjekt As String, ByVal selektion As String, Optional ByVal delAuswahl As ModulObjTypConst.deleteAuswahl = ModulObjTypConst.deleteAuswahl.nurAktive, Optional ByVal countFeld As String = "") As Integer
    Dim result As Integer = 0
    Do
      Try
        result = actServerInterface.getCount(actIDSitzung, IDObjekt, selektion, delAuswahl, countFeld)
        Exit Do
      Catch ex As Exception
        If Not reOpen(ex.Message) Then
          Exit Do
        End If
      End Try
    Loop
    Return result
  End Function

  ''' <summary>
  ''' Passes gebundenAn ahead of selektion, the reverse of this method's own parameter order. 0 is
  ''' returned when reOpen gives up.
  ''' </summary>
  Public Overrides Function getSumme(ByVal IDObjekt As String, ByVal selektion As String, ByVal gebundenAn As String, Optional ByVal delAuswahl As ModulObjTypConst.deleteAuswahl = ModulObjTypConst.deleteAuswahl.nurAktive) As Double
    Dim result As Double = 0
    Do
      Try
        result = actServerInterface.getSumme(actIDSitzung, IDObjekt, gebundenAn, selektion, delAuswahl)
        Exit Do
      Catch ex As Exception
        If Not reOpen(ex.Message) Then
          Exit Do
        End If
      End Try
    Loop
    Return result
  End Function

  Public Overrides Function datenVorhanden(ByVal IDObjekt As String, ByVal selektion As String, Optional ByVal delAuswahl As ModulObjTypConst.deleteAuswahl = ModulObjTypConst.deleteAuswahl.nurAktive) As Boolean
    Dim result As Boolean = False
    Do
      Try
        result = actServerInterface.datenVorhanden(actIDSitzung, IDObjekt, selektion, delAuswahl)
        Exit Do
      Catch ex As Exception
        If Not reOpen(ex.Message) Then
          Exit Do
        End If
      End Try
    Loop
    Return result
  End Function

  ''' <summary>
  ''' Returns an empty string when reOpen gives up.
  ''' </summary>
  Public Overrides Function getNextAutoValue(ByVal IDObjekt As String, ByVal IDAutoValue As String, ByVal gebundenAn As String, ByVal datentypDb As dbFeldTyp) As String
    Dim result As String = ""
    Do
      Try
        result = actServerInterface.getNextAutoValue(actIDSitzung, IDObjekt, IDAutoValue, gebundenAn, datentypDb)
        Exit Do
      Catch ex As Exception
        If Not reOpen(ex.Message) Then
          Exit Do
        End If
      End Try
    Loop
    Return result
  End Function
  Public Overrides Function existOrdnerServer(ByVal ordner As String) As Boolean
    Dim result As Boolean = False
    Do
      Try
        result = actServerInterface.existOrdner(actIDSitzung, ordner)
        Exit Do
      Catch ex As Exception
        If Not reOpen(ex.Message) Then
          Exit Do
        End If
      End Try
    Loop
    Return result
  End Function

  ''' <summary>
  ''' inclVäter is passed as given; False when reOpen gives up.
  ''' </summary>
  Public Overrides Function createOrdnerServer(ByVal ordner As String, Optional ByVal inclVäter As Boolean = False) As Boolean
    Dim result As Boolean = False
    Do
      Try
        result = actServerInterface.createOrdner(actIDSitzung, ordner, inclVäter)
        Exit Do
      Catch ex As Exception
        If Not reOpen(ex.Message) Then
          Exit Do
        End If
      End Try
    Loop
    Return result
  End Function

  Public Overrides Function deleteOrdnerServer(ByVal ordner As String, Optional ByVal inclMeldung As Boolean = True) As Boolean
    Dim result As Boolean = False
    Do
      Try
        result = actServerInterface.deleteOrdner(actIDSitzung, ordner, inclMeldung)
        Exit Do
      Catch ex As Exception
        If Not reOpen(ex.Message) Then
          Exit Do
        End If
      End Try
    Loop
    Return result
  End Function

  ''' <summary>
  ''' The server returns one string, which is split on | into a Collection. When reOpen gives up,
  ''' the method returns Nothing before any splitting.
  ''' </summary>
  Public Overrides Function getSubdirListServerX(ByVal verzeichnis As String, Optional ByVal ausschlussDateiEndungen As String = "") As Collection
    Dim result As Collection = Nothing
    Dim l As String
    Do
      Try
        l = actServerInterface.getSubdirList(actIDSitzung, verzeichnis, ausschlussDateiEndungen)
        Exit Do
      Catch ex As Exception
        If Not reOpen(ex.Message) Then
          Return result
        End If
      End Try
    Loop
    result = listeToCollection(l, "|", , , True)
    Return result
  End Function

  ''' <summary>
  ''' Same splitting on | as getSubdirListServerX, with Nothing returned if reOpen gives up.
  ''' </summary>
  Public Overrides Function getDateiListServer(ByVal suchPfad As String, Optional ByVal ausschlussDateiEndungen As String = "") As Collection
    Dim result As Collection = Nothing
    Dim l As String
    Do
      Try
        l = actServerInterface.getDateiList(actIDSitzung, suchPfad, ausschlussDateiEndungen)
        Exit Do
      Catch ex As Exception
        If Not reOpen(ex.Message) Then
          Return result
        End If
      End Try
    Loop
    result = listeToCollection(l, "|", , , True)
    Return result
  End Function

  Public Overrides Function setSchreibschutzServer(ByVal datei As String, ByVal schreibschutz As Boolean) As Boolean
    Dim result As Boolean = False
    Do
      Try
        result = actServerInterface.setSchreibschutz(actIDSitzung, datei, schreibschutz)
        Exit Do
      Catch ex As Exception
        If Not reOpen(ex.Message) Then
          Exit Do
        End If
      End Try
    Loop
    Return result
  End Function

  Public Overrides Function renameFileServer(ByVal von As String, ByVal nach As String, Optional ByVal inclMeldung As Boolean = True) As Boolean
    Dim result As Boolean = False
    Do
      Try
        result = actServerInterface.renameFile(actIDSitzung, von, nach, inclMeldung)
        Exit Do
      Catch ex As Exception
        If Not reOpen(ex.Message) Then
          Exit Do
        End If
      End Try
    Loop
    Return result
  End Function

  Public Overrides Function deleteFileServer(ByVal datei As String, Optional ByVal inclMeldung As Boolean = True, Optional ByVal inclSchreibschutz As Boolean = False) As Boolean
    Dim result As Boolean = False
    Do
      Try
        result = actServerInterface.deleteFile(actIDSitzung, datei, inclMeldung, inclSchreibschutz)
        Exit Do
      Catch ex As Exception
        If Not reOpen(ex.Message) Then
          Exit Do
        End If
      End Try
    Loop
    Return result
  End Function

  ''' <summary>
  ''' kodieren is sent to the server; loadTextServer takes the matching dekodieren flag.
  ''' </summary>
  Public Overrides Function saveTextServer(ByVal datei As String, ByVal text As String, Optional ByVal kodieren As Boolean = False) As Boolean
    Dim result As Boolean = False
    Do
      Try
        result = actServerInterface.saveText(actIDSitzung, datei, text, kodieren)
        Exit Do
      Catch ex As Exception
        If Not reOpen(ex.Message) Then
          Exit Do
        End If
      End Try
    Loop
    Return result
  End Function

  Public Overrides Function copyFileServer(ByVal von As String, ByVal nach As String, ByVal überschreiben As Boolean) As Boolean
    Dim result As Boolean = False
    Do
      Try
        result = actServerInterface.copyFile(actIDSitzung, von, nach, überschreiben)
        Exit Do
      Catch ex As Exception
        If Not reOpen(ex.Message) Then
          Exit Do
        End If
      End Try
    Loop
    Return result
  End Function

  ''' <summary>
  ''' Returns an empty string when reOpen gives up.
  ''' </summary>
  Public Overrides Function loadTextServer(ByVal datei As String, Optional ByVal dekodieren As Boolean = False) As String
    Dim result As String = ""
    Do
      Try
        result = actServerInterface.loadText(actIDSitzung, datei, dekodieren)
        Exit Do
      Catch ex As Exception
        If Not reOpen(ex.Message) Then
          Exit Do
        End If
      End Try
    Loop
    Return result
  End Function

  Public Overrides Function getFreieDbFelder(ByVal IDObjekt As String, ByVal inklNotUserDefineableFields As Boolean) As ClassDbRecordList
    Dim result As ClassDbRecordList = Nothing
    Do
      Try
        result = actServerInterface.getFreieDbFelder(actIDSitzung, IDObjekt, inklNotUserDefineableFields)
        Exit Do
      Catch ex As Exception
        If Not reOpen(ex.Message) Then
          Exit Do
        End If
      End Try
    Loop
    Return result
  End Function

  ''' <summary>
  ''' Shares the long-operation pattern used below. The progress object is attached to the
  ''' connection callback before the retried server call and detached in Finally, so it is released
  ''' even if the call throws. copyObjects is turned into a single list string by collectionToListe
  ''' before sending.
  ''' </summary>
  Public Overrides Function initNewDatabase(ByVal newDatenbankZusatz As String, ByVal unterOrdner As String, ByVal saveAnmeldung As Boolean, ByVal resetBackup As Boolean, ByVal zielOrdnerLöschen As Boolean, ByVal fortschritt As ClassFortschritt, ByVal inklMasken As Boolean, Optional ByVal copyObjects As Collection = Nothing) As Boolean
    Dim result As Boolean = False
    setFortschritt(fortschritt)
    Try
      Do
        Try
          result = actServerInterface.initNewDatabase(actIDSitzung, newDatenbankZusatz, unterOrdner, saveAnmeldung, resetBackup, zielOrdnerLöschen, inklMasken, collectionToListe(copyObjects))
          Exit Do
        Catch ex As Exception
          If Not reOpen(ex.Message) Then
            Exit Do
          End If
        End Try
      Loop
    Finally
      setFortschritt(Nothing)
    End Try
    Return result
  End Function

  ''' <summary>
  ''' Same progress handling as initNewDatabase; only the session ID is sent.
  ''' </summary>
  Public Overrides Function datensatzSperrungenAufheben(ByVal fortschritt As ClassFortschritt) As Boolean
    Dim result As Boolean = False
    setFortschritt(fortschritt)
    Try
      Do
        Try
          result = actServerInterface.datensatzSperrungenAufheben(actIDSitzung)
          Exit Do
        Catch ex As Exception
          If Not reOpen(ex.Message) Then
            Exit Do
          End If
        End Try
      Loop
    Finally
      setFortschritt(Nothing)
    End Try
    Return result
  End Function

  ''' <summary>
  ''' Same progress handling as initNewDatabase, with bisDatum passed to the server.
  ''' </summary>
  Public Overrides Function papierkorbLöschen(ByVal bisDatum As Date, ByVal fortschritt As ClassFortschritt) As Boolean
    Dim result As Boolean = False
    setFortschritt(fortschritt)
    Try
      Do
        Try
          result = actServerInterface.papierkorbLoeschen(actIDSitzung, bisDatum)
          Exit Do
        Catch ex As Exception
          If Not reOpen(ex.Message) Then
            Exit Do
          End If
        End Try
      Loop
    Finally
      setFortschritt(Nothing)
    End Try
    Return result
  End Function

  Public Overrides Function archivKomprimieren(ByVal fortschritt As ClassFortschritt) As Boolean
    Dim result As Boolean = False
    setFortschritt(fortschritt)
    Try
      Do
        Try
          result = actServerInterface.archivKomprimieren(actIDSitzung)
          Exit Do
        Catch ex As Exception
          If Not reOpen(ex.Message) Then
            Exit Do
          End If
        End Try
      Loop
    Finally
      setFortschritt(Nothing)
    End Try
    Return result
  End Function

  ''' <summary>
  ''' Without a local program database, the system records come from the server with retries. With
  ''' one, they are read locally in a single attempt; any error is shown and Nothing is returned.
  ''' </summary>
  Public Overrides Function loadSystemRecords(ByVal tabelle As String, ByVal felder As String, ByVal selektion As String, ByVal sortierung As String, Optional ByVal maxRecords As Integer = 0) As ClassDbRecordList
    Dim result As ClassDbRecordList = Nothing
    If actProgrammDatenbank Is Nothing Then
      Do
        Try
          result = actServerInterface.loadSystemRecords(actIDSitzung, tabelle, felder, selektion, sortierung, maxRecords)
          Exit Do
        Catch ex As Exception
          If Not reOpen(ex.Message) Then
            Exit Do
          End If
        End Try
      Loop
    Else
      Try
        ' The local interface takes selektion before felder, unlike the server call above.
        result = actProgrammDatenbank.actPrgDbInterface.loadRecords(tabelle, selektion, felder, sortierung, maxRecords)
      Catch ex As Exception
        showError(ex)
      End Try
    End If
    Return result
  End Function

  Public Overrides Function insertDokument(ByVal initDokuZeile As ClassDbRecord, ByVal endung As String, ByVal kennwort As String) As String
    Dim result As String = ""
    Do
      Try
        result = actServerInterface.insertDokument(actIDSitzung, initDokuZeile, endung, kennwort)
        Exit Do
      Catch ex As Exception
        If Not reOpen(ex.Message) Then
          Exit Do
        End If
      End Try
    Loop
    Return result
  End Function

  ''' <summary>
  ''' Only an administrator may ask. For anyone else a message is shown and Nothing is returned
  ''' without a server call.
  ''' </summary>
  Public Overrides Function getDefRechtAbwBenutzer(ByVal IDObjekt As String, ByVal IDBenutzer As String) As ClassDbRecord
    Dim result As ClassDbRecord = Nothing
    If Not actBenutzer.actIsAdmin Then
      aBMsgBox("Erwarte Administrator")
      Exit Function
    End If
    Do
      Try
        result = actServerInterface.getDefRechtAbwBenutzer(actIDSitzung, IDObjekt, IDBenutzer)
        Exit Do
      Catch ex As Exception
        If Not reOpen(ex.Message) Then
          Exit Do
        End If
      End Try
    Loop
    Return result
  End Function

  Public Overrides Function getModulRecht(ByVal IDModul As Integer) As Boolean
    Dim result As Boolean = False
    Do
      Try
        result = actServerInterface.getModulRecht(actIDSitzung, IDModul)
        Exit Do
      Catch ex As Exception
        If Not reOpen(ex.Message) Then
          Exit Do
        End If
      End Try
    Loop
    Return result
  End Function


  ''' <summary>
  ''' Same progress handling as initNewDatabase; every argument except fortschritt goes to the
  ''' server.
  ''' </summary>
  Public Overrides Function sollBuchungenAnlegen(ByVal vertragsfilter As String, ByVal von As Date, ByVal bis As Date, ByVal isDemo As Boolean, ByVal isLimited As Boolean, ByVal fortschritt As ClassFortschritt) As Boolean
    Dim result As Boolean = False
    setFortschritt(fortschritt)
    Try
      Do
        Try
          result = actServerInterface.sollBuchungenAnlegen(actIDSitzung, vertragsfilter, von, bis, isDemo, isLimited)
          Exit Do
        Catch ex As Exception
          If Not reOpen(ex.Message) Then
            Exit Do
          End If
        End Try
      Loop
    Finally
      setFortschritt(Nothing)
    End Try
    Return result
  End Function

  ''' <summary>
  ''' Same progress handling as initNewDatabase.
  ''' </summary>
  Public Overrides Function datenSicherung(ByVal backupPfad As String, ByVal fortschritt As ClassFortschritt) As Boolean
    Dim result As Boolean = False
    setFortschritt(fortschritt)
    Try
      Do
        Try
          result = actServerInterface.datenSicherung(actIDSitzung)
          Exit Do
        Catch ex As Exception
          If Not reOpen(ex.Message) Then
            Exit Do
          End If
        End Try
      Loop
    Finally
      setFortschritt(Nothing)
    End Try
    Return result
  End Function

  Public Overrides Function initAbgleichFelder() As Boolean
    Dim result As Boolean = False
    Do
      Try
        result = actServerInterface.initAbgleichFelder(actIDSitzung)
        Exit Do
      Catch ex As Exception
        If Not reOpen(ex.Message) Then
          Exit Do
        End If
      End Try
    Loop
    Return result
  End Function

  ''' <summary>
  ''' Copies a file from the server's program folder into the local installation folder under the
  ''' same name, e.g. a.txt goes to InstallPfad\a.txt. There is no reOpen retry. The result is True
  ''' only when the server starts the copy and saveRemoteFileInfo succeeds.
  ''' </summary>
  Public Overrides Function downloadAusProgrammOrdner(ByVal dateiName As String) As Boolean
    Dim result As Boolean = False
    Dim fob As New DownloadRequest
    Try
      fob.actIDSitzung = actIDSitzung
      fob.actVonServer = dateiName
      fob.actNachLokal = InstallPfad & "\" & dateiName
      Dim copyInfo As RemoteCopyFile = actServerInterface.startDownloadAusProgrammOrdner(fob)
      If copyInfo Is Nothing Then Exit Try
      If saveRemoteFileInfo(copyInfo, Nothing) = False Then Exit Try
      Return True
    Catch ex As Exception
      showError(ex)
    End Try
    Return result
  End Function

  Public Overrides Function setIDMasterbestand(ByVal IDMasterBestand As String) As Boolean
    ' Defaults to False, which is returned when reOpen gives up.
    Dim result As Boolean
    Do
      Try
        result = actServerInterface.setIDMasterbestand(actIDSitzung, IDMasterBestand)
        Exit Do
      Catch ex As Exception
        If Not reOpen(ex.Message) Then
          Exit Do
        End If
      End Try
    Loop
    Return result
  End Function
  Public Overrides Function getRecordOhneRechtePrüfung(ByVal IDObjekt As String, ByVal IDInstanz As String) As ClassDbRecord
    Dim result As ClassDbRecord = Nothing
    Do
      Try
        result = actServerInterface.getRecordOhneRechtePrüfung(actIDSitzung, IDObjekt, IDInstanz)
        Exit Do
      Catch ex As Exception
        If Not reOpen(ex.Message) Then
          Exit Do
        End If
      End Try
    Loop
    Return result
  End Function
  ''' <summary>
  ''' Called by benutzerLogin right after the session login to fetch the user record; Nothing when
  ''' reOpen gives up.
  ''' </summary>
  Public Overrides Function getUserInfo() As ClassDbRecord
    Dim result As ClassDbRecord = Nothing
    Do
      Try
        result = actServerInterface.getUserInfo(actIDSitzung)
        Exit Do
      Catch ex As Exception
        If Not reOpen(ex.Message) Then
          Exit Do
        End If
      End Try
    Loop
    Return result
  End Function
  ''' <summary>
  ''' Goes through the session object instead of the server interface and has no reOpen retry; on an
  ''' error it is shown and Nothing is returned.
  ''' </summary>
  Public Overrides Function loadRecordsKurzinfo(ByVal IDObjekt As String, ByVal gruppenFeld As String, ByVal selektion As String, ByVal sortierung As String, Optional ByVal maxRecords As Integer = 0, Optional ByVal inclKlartext As Boolean = False, Optional ByVal delAuswahl As ModulObjTypConst.deleteAuswahl = ModulObjTypConst.deleteAuswahl.nurAktive) As ClassDbRecordList
    Dim result As ClassDbRecordList = Nothing
    Try
      result = actSitzung.loadRecordsKurzinfo(IDObjekt, gruppenFeld, selektion, sortierung, maxRecords, inclKlartext, delAuswahl)
      Exit Try
    Catch ex As Exception
      showError(ex)
    End Try
    Return result
  End Function
  ''' <summary>
  ''' Sends only the server's resetDesigner request; unlike resetDesigner, it leaves the local mask
  ''' cache alone.
  ''' </summary>
  Public Overrides Sub resetBenutzer()
    Do
      Try
        actServerInterface.resetDesigner(actIDSitzung)
        Exit Do
      Catch ex As Exception
        If Not reOpen(ex.Message) Then
          Exit Do
        End If
      End Try
    Loop
  End Sub

  ''' <summary>
  ''' Nothing is returned when reOpen gives up.
  ''' </summary>
  Public Overrides Function loadRecords(ByVal IDObjekt As String, ByVal felder As String, ByVal selektion As String, ByVal sortierung As String, Optional ByVal maxRecords As Integer = 0, Optional ByVal inclKlartext As Boolean = False, Optional ByVal delAuswahl As ModulObjTypConst.deleteAuswahl = ModulObjTypConst.deleteAuswahl.nurAktive) As ClassDbRecordList
    Dim result As ClassDbRecordList = Nothing
    Do
      Try
        result = actServerInterface.loadRecords(actIDSitzung, IDObjekt, felder, selektion, sortierung, maxRecords, inclKlartext, delAuswahl)
        Exit Do
      Catch ex As Exception
        If Not reOpen(ex.Message) Then
          Exit Do
        End If
      End Try
    Loop
    Return result
  End Function
  ''' <summary>
  ''' The search terms go to the server as one ";"-separated list.
  ''' </summary>
  Public Overrides Function loadRecordsVolltextSuche(ByVal IDObjekt As String, ByVal suchWerte As Collection, ByVal felder As String, ByVal selektion As String, ByVal sortierung As String, Optional ByVal maxRecords As Integer = 0, Optional ByVal inclKlartext As Boolean = False, Optional ByVal delAuswahl As ModulObjTypConst.deleteAuswahl = ModulObjTypConst.deleteAuswahl.nurAktive, Optional ByVal fortschritt As ClassFortschritt = Nothing) As ClassDbRecordList
    ' Same progress handling as initNewDatabase; for example, the terms a and b are sent as a;b.
    Dim result As ClassDbRecordList = Nothing
    setFortschritt(fortschritt)
    Try
      Do
        Try
          result = actServerInterface.loadRecordsVolltextSuche(actIDSitzung, collectionToListe(suchWerte, ";"), IDObjekt, felder, selektion, sortierung, maxRecords, inclKlartext, delAuswahl)
          Exit Do
        Catch ex As Exception
          If Not reOpen(ex.Message) Then
            Exit Do
          End If
        End Try
      Loop
    Finally
      setFortschritt(Nothing)
    End Try
    Return result
  End Function
  ''' <summary>
  ''' Clears the local mask cache and the server's.
  ''' </summary>
  Public Overrides Sub resetDesigner()
    ' The local cache is cleared first, even if the server call later fails.
    actDatenordnerZugriff().actMasken.reset()
    Do
      Try
        actServerInterface.resetDesigner(actIDSitzung)
        Exit Do
      Catch ex As Exception
        If Not reOpen(ex.Message) Then
          Exit Do
        End If
      End Try
    Loop
  End Sub
#End Region

End Class
