Imports System.ServiceModel
Imports System.ServiceModel.Web
Imports elteTra

''' <summary>
''' Declares a session-bound WCF service contract that extends IServerInterfaceWeb. It adds
''' operations for login and user rights, record queries and deletion, system tables, server folders
''' and files, object properties and database options, file transfer, record saving and syncing,
''' new-database setup and demo users. WebGet maps every operation to HTTP GET with JSON replies,
''' and most of them also carry CorsEnabled. Most operations take an IDSitzung string first, so each
''' call depends on a session value the caller already holds. The exceptions are loginEx, the three
''' transfer calls that take request objects, and every operation in the last region.
''' SessionMode.Required limits the contract to session-capable bindings, and CallbackContract names
''' IServerInterfaceWebCallbacks as the interface the service uses to call the client.
''' </summary>
<ServiceContract([Namespace]:="", SessionMode:=SessionMode.Required, CallbackContract:=GetType(IServerInterfaceWebCallbacks))>
Public Interface IServerInterfaceWebEx
    Inherits IServerInterfaceWeb

#Region "Auth"
    ''' <summary>
    ''' Takes no IDSitzung, so it can be called before the caller holds any session value. The
    ''' caller identifies itself only through serverModulKennwort, datenordner and arbeitsplatzID.
    ''' </summary>
    <OperationContract()> <WebGet(ResponseFormat:=WebMessageFormat.Json)> <CorsEnabled()>
    Function loginEx(serverModulKennwort As String, datenordner As String, arbeitsplatzID As String, Optional wartungErforderlich As Boolean = True) As String

    ''' <summary>
    ''' Returns only a Boolean, so the reply tells success or failure and nothing else. Any state
    ''' this call sets up has to stay on the server under the IDSitzung passed in.
    ''' </summary>
    <OperationContract()> <WebGet(ResponseFormat:=WebMessageFormat.Json)> <CorsEnabled()>
    Function loginBenutzer(IDSitzung As String, programmID As String, benutzer As String, kennwort As String, kundennummer As String, seriennummer As String, lizenzReadOnly As Boolean, Optional spezialOption As String = "") As Boolean

    <OperationContract()> <WebGet(ResponseFormat:=WebMessageFormat.Json)> <CorsEnabled()>
    Function getEigenschaftenRechte(IDSitzung As String, IDBenutzerGruppe As String, IDObjekt As String) As ClassDbRecordList

    <OperationContract()> <WebGet(ResponseFormat:=WebMessageFormat.Json)> <CorsEnabled()>
    Function benutzerVorhanden(IDSitzung As String) As Boolean

    <OperationContract()> <WebGet(ResponseFormat:=WebMessageFormat.Json)> <CorsEnabled()>
    Function getBenutzerListe(IDSitzung As String) As ClassDbRecordList

    <OperationContract()> <WebGet(ResponseFormat:=WebMessageFormat.Json)> <CorsEnabled()>
    Function benutzerEinfuegen(IDSitzung As String, benutzerName As String, kennwort As String, isAdmin As Boolean, kundennummer As String) As String

    <OperationContract()> <WebGet(ResponseFormat:=WebMessageFormat.Json)> <CorsEnabled()>
    Function getDefRechtAbwBenutzer(IDSitzung As String, IDObjekt As String, IDBenutzer As String) As ClassDbRecord

    <OperationContract()> <WebGet(ResponseFormat:=WebMessageFormat.Json)> <CorsEnabled()>
    Function getModulRecht(IDSitzung As String, IDModul As Integer) As Boolean
#End Region

#Region "Db"
    <OperationContract()> <WebGet(ResponseFormat:=WebMessageFormat.Json)> <CorsEnabled()>
    Function getRecordIDObjekt(IDSitzung As String, IDObjekt As String, IDInstanz As String) As String

    ''' <summary>
    ''' Returns one ClassDbRecord, unlike the list-returning loaders after it. felder, selektion and
    ''' sortierung are plain strings, so this contract does not fix their syntax. The Optional
    ''' values (empty sortierung, inclKlartext False, delAuswahl 1, checkExist False) are
    ''' compile-time defaults that apply when a VB caller of the interface leaves those arguments
    ''' out.
    ''' </summary>
    <OperationContract()> <WebGet(ResponseFormat:=WebMessageFormat.Json)> <CorsEnabled()>
    Function loadRecordSel(IDSitzung As String, IDObjekt As String, felder As String, selektion As String, Optional sortierung As String = "", Optional inclKlartext As Boolean = False, Optional delAuswahl As Integer = 1, Optional checkExist As Boolean = False) As ClassDbRecord

    ''' <summary>
    ''' Shares the delAuswahl default of 1 and the maxRecords default of 0 with the other loaders in
    ''' this region. A caller that needs other values must pass them explicitly on each call.
    ''' </summary>
    <OperationContract()> <WebGet(ResponseFormat:=WebMessageFormat.Json)> <CorsEnabled()>
    Function loadRecordsKurzinfo(IDSitzung As String, IDObjekt As String, gruppenFeld As String, selektion As String, sortierung As String, Optional maxRecords As Integer = 0, Optional inclKlartext As Boolean = False, Optional delAuswahl As Integer = 1) As ClassDbRecordList

    <OperationContract()> <WebGet(ResponseFormat:=WebMessageFormat.Json)> <CorsEnabled()>
    Function loadKurzinfos(IDSitzung As String, IDObjekt As String, selektion As String, Optional maxRecords As Integer = 0, Optional inclListenSpalten As Boolean = False, Optional delAuswahl As Integer = 1) As ClassDbRecordList

    <OperationContract()> <WebGet(ResponseFormat:=WebMessageFormat.Json)> <CorsEnabled()>
    Function loadRecordsVolltextSuche(IDSitzung As String, suchWerte As String, IDObjekt As String, felder As String, selektion As String, sortierung As String, Optional maxRecords As Integer = 0, Optional inclKlartext As Boolean = False, Optional delAuswahl As Integer = 1) As ClassDbRecordList

    ''' <summary>
    ''' The count comes back as Integer, so a result above Integer.MaxValue (2,147,483,647) cannot
    ''' be represented in the reply.
    ''' </summary>
    <OperationContract()> <WebGet(ResponseFormat:=WebMessageFormat.Json)> <CorsEnabled()>
    Function getCount(IDSitzung As String, IDObjekt As String, selektion As String, Optional delAuswahl As Integer = 1, Optional countFeld As String = "") As Integer

    ''' <summary>
    ''' Returns Double even where the summed field holds whole numbers, so callers that need an
    ''' integer must convert the result themselves.
    ''' </summary>
    <OperationContract()> <WebGet(ResponseFormat:=WebMessageFormat.Json)> <CorsEnabled()>
    Function getSumme(IDSitzung As String, IDObjekt As String, gebundenAn As String, selektion As String, Optional delAuswahl As Integer = 1) As Double

    <OperationContract()> <WebGet(ResponseFormat:=WebMessageFormat.Json)> <CorsEnabled()>
    Function datenVorhanden(IDSitzung As String, IDObjekt As String, selektion As String, Optional delAuswahl As Integer = 1) As Boolean

    ''' <summary>
    ''' abDatum is typed Object, not Date or Date?, so the signature does not restrict it to a date.
    ''' Its runtime type must be one the serializer can carry.
    ''' </summary>
    <OperationContract()> <WebGet(ResponseFormat:=WebMessageFormat.Json)> <CorsEnabled()>
    Function getAuswanderer(IDSitzung As String, IDObjekt As String, abDatum As Object) As ClassDbRecordList

    ''' <summary>
    ''' Takes a selektion string rather than an instance ID, so one call is not limited to a single
    ''' record. The reply is only a Boolean and carries no count of affected records.
    ''' </summary>
    <OperationContract()> <WebGet(ResponseFormat:=WebMessageFormat.Json)> <CorsEnabled()>
    Function deleteRecordsX(IDSitzung As String, IDObjekt As String, selektion As String, Optional nichtInPapierkorb As Boolean = False, Optional maxDatensätze As Integer = 0) As Boolean

    <OperationContract()> <WebGet(ResponseFormat:=WebMessageFormat.Json)> <CorsEnabled()>
    Function copyRecord(IDSitzung As String, IDObjekt As String, IDInstanz As String, inclRelationen As Boolean) As String

    <OperationContract()> <WebGet(ResponseFormat:=WebMessageFormat.Json)> <CorsEnabled()>
    Function getFreieDbFelder(IDSitzung As String, IDObjekt As String, inklNotUserDefineableFields As Boolean) As ClassDbRecordList

    <OperationContract()> <WebGet(ResponseFormat:=WebMessageFormat.Json)> <CorsEnabled()>
    Function datenSicherung(IDSitzung As String) As Boolean

    <OperationContract()> <WebGet(ResponseFormat:=WebMessageFormat.Json)> <CorsEnabled()>
    Function initAbgleichFelder(IDSitzung As String) As Boolean

    ''' <summary>
    ''' bisDatum is a non-nullable Date, so callers must always supply a concrete date. Compare
    ''' syncRecord, whose abDatum is Date? and may be Nothing.
    ''' </summary>
    <OperationContract()> <WebGet(ResponseFormat:=WebMessageFormat.Json)> <CorsEnabled()>
    Function papierkorbLoeschen(IDSitzung As String, bisDatum As Date) As Boolean


    <OperationContract()> <WebGet(ResponseFormat:=WebMessageFormat.Json)> <CorsEnabled()>
    Function datensatzSperrungenAufheben(IDSitzung As String) As Boolean

    <OperationContract()> <WebGet(ResponseFormat:=WebMessageFormat.Json)> <CorsEnabled()>
    Function archivKomprimieren(IDSitzung As String) As Boolean
#End Region

#Region "System Tabellen"
    <OperationContract()> <WebGet(ResponseFormat:=WebMessageFormat.Json)> <CorsEnabled()>
    Function loadSystemRecords(IDSitzung As String, tabelle As String, felder As String, selektion As String, sortierung As String, Optional maxRecords As Integer = 0) As ClassDbRecordList

    ''' <summary>
    ''' datentypDb is passed as a raw Integer, not an enum, and the result is always a String
    ''' whatever that data type is. Callers must convert the returned value themselves.
    ''' </summary>
    <OperationContract()> <WebGet(ResponseFormat:=WebMessageFormat.Json)> <CorsEnabled()>
    Function getNextAutoValue(IDSitzung As String, IDObjekt As String, IDAutoValue As String, gebundenAn As String, datentypDb As Integer) As String

#End Region

#Region "Dateiordner und Dateien"
    <OperationContract()> <WebGet(ResponseFormat:=WebMessageFormat.Json)> <CorsEnabled()>
    Function existOrdner(IDSitzung As String, ordner As String) As Boolean

    <OperationContract()> <WebGet(ResponseFormat:=WebMessageFormat.Json)> <CorsEnabled()>
    Function createOrdner(IDSitzung As String, ordner As String, Optional inclVäter As Boolean = False) As Boolean

    <OperationContract()> <WebGet(ResponseFormat:=WebMessageFormat.Json)> <CorsEnabled()>
    Function deleteOrdner(IDSitzung As String, ordner As String, Optional inclMeldung As Boolean = True) As Boolean

    ''' <summary>
    ''' The directory listing comes back as one String, not a list type. This contract does not
    ''' define how the entries are packed into it, and getDateiList returns its listing the same
    ''' way.
    ''' </summary>
    <OperationContract()> <WebGet(ResponseFormat:=WebMessageFormat.Json)> <CorsEnabled()>
    Function getSubdirList(IDSitzung As String, verzeichnis As String, Optional ausschlussDateiEndungen As String = "") As String

    <OperationContract()> <WebGet(ResponseFormat:=WebMessageFormat.Json)> <CorsEnabled()>
    Function getDateiList(IDSitzung As String, suchPfad As String, Optional ausschlussDateiEndungen As String = "") As String

    <OperationContract()> <WebGet(ResponseFormat:=WebMessageFormat.Json)> <CorsEnabled()>
    Function setSchreibschutz(IDSitzung As String, datei As String, schreibschutz As Boolean) As Boolean

    <OperationContract()> <WebGet(ResponseFormat:=WebMessageFormat.Json)> <CorsEnabled()>
    Function renameFile(IDSitzung As String, von As String, nach As String, Optional inclMeldung As Boolean = True) As Boolean

    <OperationContract()> <WebGet(ResponseFormat:=WebMessageFormat.Json)> <CorsEnabled()>
    Function copyFile(IDSitzung As String, von As String, nach As String, überschreiben As Boolean) As Boolean

    <OperationContract()> <WebGet(ResponseFormat:=WebMessageFormat.Json)> <CorsEnabled()>
    Function deleteFile(IDSitzung As String, datei As String, Optional inclMeldung As Boolean = True, Optional inclSchreibschutz As Boolean = False) As Boolean

    ''' <summary>
    ''' loadText takes dekodieren and saveText takes kodieren, both defaulting to False. A caller
    ''' omitting them gets the same flag value for reading and for writing.
    ''' </summary>
    <OperationContract()> <WebGet(ResponseFormat:=WebMessageFormat.Json)> <CorsEnabled()>
    Function loadText(IDSitzung As String, datei As String, Optional dekodieren As Boolean = False) As String

    <OperationContract()> <WebGet(ResponseFormat:=WebMessageFormat.Json)> <CorsEnabled()>
    Function saveText(IDSitzung As String, datei As String, text As String, Optional kodieren As Boolean = False) As Boolean

    <OperationContract()> <WebGet(ResponseFormat:=WebMessageFormat.Json)> <CorsEnabled()>
    Function sollBuchungenAnlegen(IDSitzung As String, vertragsfilter As String, von As Date, bis As Date, isDemo As Boolean, isLimited As Boolean) As Boolean
#End Region

#Region "Objekt Eigenschaften"
    <OperationContract()> <WebGet(ResponseFormat:=WebMessageFormat.Json)> <CorsEnabled()>
    Function getEigenschaften(IDSitzung As String, IDObjekt As String) As ClassDbRecordList

    <OperationContract()> <WebGet(ResponseFormat:=WebMessageFormat.Json)> <CorsEnabled()>
    Function getAuswahlliste(IDSitzung As String, IDListe As String) As ClassDbRecord

    <OperationContract()> <WebGet(ResponseFormat:=WebMessageFormat.Json)> <CorsEnabled()>
    Function getAuswahllisteWerte(IDSitzung As String, IDListe As String, Optional maxValues As Integer = 0) As ClassDbRecordList

    ''' <summary>
    ''' Both the default (standard) and the result are Object, and datentyp is an Integer. The
    ''' runtime type of what comes back therefore depends on the implementation, not on this
    ''' signature.
    ''' </summary>
    <OperationContract()> <WebGet(ResponseFormat:=WebMessageFormat.Json)> <CorsEnabled()>
    Function getDbOption(IDSitzung As String, key As String, datentyp As Integer, standard As Object) As Object

    <OperationContract()> <WebGet(ResponseFormat:=WebMessageFormat.Json)> <CorsEnabled()>
    Function setDbOption(IDSitzung As String, key As String, datentyp As Integer, daten As Object) As Boolean

    <OperationContract()> <WebGet(ResponseFormat:=WebMessageFormat.Json)> <CorsEnabled()>
    Function delDbOption(IDSitzung As String, key As String) As Boolean
#End Region

#Region "Datei Down/Up-load"
    <OperationContract()> <WebGet(ResponseFormat:=WebMessageFormat.Json)> <CorsEnabled()>
    Function getFileInfo(IDSitzung As String, datei As String) As ClassDbRecord

    <OperationContract()> <WebGet(ResponseFormat:=WebMessageFormat.Json)> <CorsEnabled()>
    Function existDatei(IDSitzung As String, datei As String) As Boolean

    ''' <summary>
    ''' Takes no IDSitzung parameter. Whatever identifies the caller has to travel inside the
    ''' DownloadRequest, and startDownloadAusProgrammOrdner follows the same shape.
    ''' </summary>
    <OperationContract()> <WebGet(ResponseFormat:=WebMessageFormat.Json)> <CorsEnabled()>
    Function startDownload(downloadFileInfo As DownloadRequest) As RemoteCopyFile

    ''' <summary>
    ''' Declared as Sub with no IsOneWay setting, so it stays a request-reply operation. The client
    ''' still waits for the service's empty reply before continuing.
    ''' </summary>
    <OperationContract()> <WebGet(ResponseFormat:=WebMessageFormat.Json)> <CorsEnabled()>
    Sub uploadFileEx(copyFileInfo As RemoteCopyFile)

    <OperationContract()> <WebGet(ResponseFormat:=WebMessageFormat.Json)> <CorsEnabled()>
    Function startDownloadAusProgrammOrdner(downloadFileInfo As DownloadRequest) As RemoteCopyFile
#End Region

#Region "Dok-Viewer"
    ''' <summary>
    ''' record is an input-only message parameter, so changes the service makes to it are not sent
    ''' back. Only the Boolean result returns, whereas syncRecord returns a ClassDbRecord.
    ''' </summary>
    <OperationContract()> <WebGet(ResponseFormat:=WebMessageFormat.Json)> <CorsEnabled()>
    Function saveRecord(IDSitzung As String, record As ClassDbRecord, IDObjekt As String, Optional updateChangeBenutzer As Boolean = True, Optional updateLernfähigeListen As Boolean = False) As Boolean

    ''' <summary>
    ''' abDatum is Date?, so Nothing is a valid argument here. returnChangedRecord is passed
    ''' alongside the record, and the operation returns a ClassDbRecord.
    ''' </summary>
    <OperationContract()> <WebGet(ResponseFormat:=WebMessageFormat.Json)> <CorsEnabled()>
    Function syncRecord(IDSitzung As String, record As ClassDbRecord, IDObjekt As String, löschungÜbertragen As Boolean, änderungsDatumBeibehalten As Boolean, newIDAbgleich As String, returnChangedRecord As Boolean, abDatum As Date?, recordVollständig As Boolean) As ClassDbRecord

    ''' <summary>
    ''' Unlike most operations in this contract, this one sets RequestFormat to Json and has no
    ''' CorsEnabled attribute. initNewDatabase, setIDMasterbestand and getRecordOhneRechtePrüfung
    ''' are declared the same way, so whatever CorsEnabled adds does not apply to any of the four.
    ''' </summary>
    <OperationContract()> <WebGet(ResponseFormat:=WebMessageFormat.Json, RequestFormat:=WebMessageFormat.Json)>
    Function insertDokument(IDSitzung As String, dokuZeile As ClassDbRecord, orgEndung As String, zipKennwort As String) As String
#End Region

#Region "Neue Datenbank anlegen: uNewDbInit"
    ''' <summary>
    ''' Six required flags precede the one Optional parameter, copyObjectsData. Every caller must
    ''' set each flag explicitly, and only copyObjectsData can be left out.
    ''' </summary>
    <OperationContract()> <WebGet(ResponseFormat:=WebMessageFormat.Json, RequestFormat:=WebMessageFormat.Json)>
    Function initNewDatabase(IDSitzung As String, newDatenbankZusatz As String, unterOrdner As String, saveAnmeldung As Boolean, resetBackup As Boolean, zielOrdnerLöschen As Boolean, inklMasken As Boolean, Optional copyObjectsData As String = "") As Boolean

    <OperationContract()> <WebGet(ResponseFormat:=WebMessageFormat.Json, RequestFormat:=WebMessageFormat.Json)>
    Function setIDMasterbestand(IDSitzung As String, IDMasterBestand As String) As Boolean
#End Region

#Region "weitere"
    <OperationContract()> <WebGet(ResponseFormat:=WebMessageFormat.Json, RequestFormat:=WebMessageFormat.Json)>
    Function getRecordOhneRechtePrüfung(IDSitzung As String, IDObjekt As String, IDInstanz As String) As ClassDbRecord
#End Region

#Region "Djobi"
    ''' <summary>
    ''' kontaktRecord is ByRef, which WCF treats as an in/out parameter. Its value after the service
    ''' runs comes back in the reply next to the Boolean result, so callers should read both.
    ''' </summary>
    <OperationContract()> <WebGet(ResponseFormat:=WebMessageFormat.Json)> <CorsEnabled()>
    Function checkExistDemoUserOrdner(demoMailadresse As String, datenordner As String, setLogin As Boolean, ByRef kontaktRecord As ClassDbRecord, Optional nurOnlineDemo As Boolean = False) As Boolean

    ''' <summary>
    ''' Takes the contact record alone, with no session or password parameter, and reports its
    ''' result as an Integer rather than a Boolean.
    ''' </summary>
    <OperationContract()> <WebGet(ResponseFormat:=WebMessageFormat.Json)> <CorsEnabled()>
    Function registerDemoUser(kontaktRecord As ClassDbRecord) As Integer

    <OperationContract()> <WebGet(ResponseFormat:=WebMessageFormat.Json)> <CorsEnabled()>
    Function initDemoUserOrdner(demoMailadresse As String, datenordner As String, IDApplikation As String, freischaltcode As String) As Boolean

    <OperationContract()> <WebGet(ResponseFormat:=WebMessageFormat.Json)> <CorsEnabled()>
    Function saveUpdateLog(kundennummer As String, seriennummer As String, IDApplikation As String, produktArt As Integer, programmRechner As String) As Boolean

    ''' <summary>
    ''' Like loginEx, this uses serverModulKennwort instead of IDSitzung, so it can be called
    ''' without holding a session. aktiveAnmeldungenSchließen is guarded by the same parameter.
    ''' </summary>
    <OperationContract()> <WebGet(ResponseFormat:=WebMessageFormat.Json)> <CorsEnabled()>
    Function getAktiveAnmeldungen(serverModulKennwort As String) As ClassDbRecordList

    ''' <summary>
    ''' nurIDSitzung is Optional, so a VB caller can close sessions without naming a specific one.
    ''' The reply is only a Boolean.
    ''' </summary>
    <OperationContract()> <WebGet(ResponseFormat:=WebMessageFormat.Json)> <CorsEnabled()>
    Function aktiveAnmeldungenSchließen(serverModulKennwort As String, Optional nurIDSitzung As String = "") As Boolean

#End Region

End Interface
