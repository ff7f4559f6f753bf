#If CLIENT = 0 Then

Imports System
Imports System.IO
Imports System.ServiceModel
Imports System.ServiceModel.Activation
Imports System.ServiceModel.Web
Imports elteTra.ModulObjTypConst
Imports elteTra.ModulKonstanten
Imports elteTra.ModulDatentypen
Imports elteTra.ModulDatentypenSystem

''' <summary>
''' Fix, HTML, Json
''' </summary>
''' <remarks></remarks>
<ServiceContract()> _
Public Interface IServerInterfaceHtml

    ''' <summary>
    ''' The five Provide operations split GET paths by depth. The empty path matches here, and the
    ''' templates below take one to four segments, with the last bound to datei and the earlier ones
    ''' to the folder parameters. A path with five or more segments matches none of them. Each
    ''' returns a Stream, which WCF writes out as the raw response body.
    ''' </summary>
    <OperationContract()> _
    <WebGet(UriTemplate:="")> _
    Function ProvideEbene0() As IO.Stream

    ''' <summary>
    ''' One segment: a request for index.html at the root binds datei to "index.html".
    ''' </summary>
    <OperationContract()> _
    <WebGet(UriTemplate:="{datei}")> _
    Function ProvideEbene1(ByVal datei As String) As IO.Stream

    ''' <summary>
    ''' Two segments: css/site.css binds ordner to "css" and datei to "site.css".
    ''' </summary>
    <OperationContract()> _
    <WebGet(UriTemplate:="{ordner}/{datei}")> _
    Function ProvideEbene2(ByVal ordner As String, ByVal datei As String) As IO.Stream

    ''' <summary>
    ''' Three segments, bound in order to ordner1, ordner2 and datei.
    ''' </summary>
    <OperationContract()> _
    <WebGet(UriTemplate:="{ordner1}/{ordner2}/{datei}")> _
    Function ProvideEbene3(ByVal ordner1 As String, ByVal ordner2 As String, ByVal datei As String) As IO.Stream

    ''' <summary>
    ''' Four segments, the deepest path any of the Provide templates map.
    ''' </summary>
    <OperationContract()> _
    <WebGet(UriTemplate:="{ordner1}/{ordner2}/{ordner3}/{datei}")> _
    Function ProvideEbene4(ByVal ordner1 As String, ByVal ordner2 As String, ByVal ordner3 As String, ByVal datei As String) As IO.Stream

End Interface

#Region "Web-Service"

''' <summary>
''' This contract's namespace is an empty string instead of the WCF default. Its WebGet operations
''' give no UriTemplate, so WCF's default applies: the operation name is the path and each parameter
''' is read from the query string under its own name, for example logout?IDSitzung=... plus the
''' session ID. Long text parameters such as changes, rtf or html therefore travel in the URL and
''' have to be URL-encoded by the client. Records and record lists are serialized as JSON because of
''' ResponseFormat.
''' </summary>
<ServiceContract(Namespace:="")> _
Public Interface IServerInterfaceWeb

    ' CSS-Datei
    <OperationContract()> _
    <WebGet(ResponseFormat:=WebMessageFormat.Json)> _
    <CorsEnabled()> _
    Function getCSS() As IO.Stream

#Region "Benutzer"

    ' ServiceInfo
    <OperationContract()> _
    <WebGet(ResponseFormat:=WebMessageFormat.Json)> _
    <CorsEnabled()> _
    Function getServiceInfo() As classDbRecord

    ' user-login
    <OperationContract()> _
    <WebGet(ResponseFormat:=WebMessageFormat.Json)> _
    <CorsEnabled()> _
    Function loginUser(ByVal datenordnerName As String, ByVal benutzer As String, ByVal kennwort As String, ByVal modulKennwort As String, ByVal IDDevice As String, ByVal emlAlsHtml As Boolean) As String

    ' portal-user-login
    <OperationContract()> _
    <WebGet(ResponseFormat:=WebMessageFormat.Json)> _
    <CorsEnabled()> _
    Function loginPortalUser(ByVal eMail As String, ByVal kennwort As String, ByVal IDDevice As String, ByVal emlAlsHtml As Boolean) As String

    ' user-logout
    <OperationContract()> _
    <WebGet(ResponseFormat:=WebMessageFormat.Json)> _
    <CorsEnabled()> _
    Function logout(ByVal IDSitzung As String) As Boolean

    ' sessioninfo
    <OperationContract()> _
    <WebGet(ResponseFormat:=WebMessageFormat.Json)> _
    <CorsEnabled()> _
    Function getApplikationInfo(ByVal IDSitzung As String) As classDbRecord

#End Region

#Region "Desktop"
    ' dynauser-sessioninfo
    <OperationContract()> _
    <WebGet(ResponseFormat:=WebMessageFormat.Json)> _
    <CorsEnabled()> _
    Function getUserInfo(ByVal IDSitzung As String) As classDbRecord

#End Region

#Region "Records"

    'dynausessioninfo > Liste
    <OperationContract()> _
    <WebGet(ResponseFormat:=WebMessageFormat.Json)> _
    <CorsEnabled()> _
    Function loadRecords(ByVal IDSitzung As String, ByVal IDObjekt As String, ByVal felder As String, ByVal selektion As String, ByVal sortierung As String, _
                             Optional ByVal maxRecords As Integer = 0, Optional ByVal inclKlartext As Boolean = False, Optional ByVal delAuswahl As Integer = 1, Optional ByVal loadAllIfNoUserFilter As Boolean = False) As classDbRecordList

    ' Anzahl der Records zählen
    <OperationContract()> _
    <WebGet(ResponseFormat:=WebMessageFormat.Json)> _
    <CorsEnabled()> _
    Function countRecords(ByVal IDSitzung As String, ByVal IDObjekt As String, ByVal selektion As String, _
                             Optional ByVal delAuswahl As Integer = 1) As Integer

    ' Records löschen / endgültig löschen
    <OperationContract()> _
    <WebGet(ResponseFormat:=WebMessageFormat.Json)> _
    <CorsEnabled()> _
    Function deleteRecords(ByVal IDSitzung As String, ByVal IDObjekt As String, ByVal sel As String, ByVal flagRestore As Boolean) As Integer

    ' dynausessioninfo > Einzeldatensatz
    <OperationContract()> _
    <WebGet(ResponseFormat:=WebMessageFormat.Json)> _
    <CorsEnabled()> _
    Function loadRecord(ByVal IDSitzung As String, ByVal IDObjekt As String, ByVal IDInstanz As String, _
                            ByVal felder As String, Optional ByVal inclKlartext As Boolean = False, Optional ByVal delAuswahl As Integer = 1) As classDbRecord

    ' dynausessioninfo > Beziehungen
    <OperationContract()> _
    <WebGet(ResponseFormat:=WebMessageFormat.Json)> _
    <CorsEnabled()> _
    Function getRelations(ByVal IDSitzung As String, ByVal IDObjekt As String, ByVal IDInstanz As String, Optional ByVal delAuswahl As Integer = 1) As classDbRecordList

    ' dynausessioninfo > Protokoll
    <OperationContract()> _
    <WebGet(ResponseFormat:=WebMessageFormat.Json)> _
    <CorsEnabled()> _
    Function loadProtokoll(ByVal IDSitzung As String, ByVal IDObjekt As String, ByVal IDInstanz As String, ByVal maxHistorie As Integer, Optional ByVal nurFeld As String = "") As classDbRecordList


    ' dynausessioninfo > Speichern
    <OperationContract()> _
    <WebGet(ResponseFormat:=WebMessageFormat.Json)> _
    <CorsEnabled()> _
    Function saveChanges(ByVal IDSitzung As String, ByVal IDObjekt As String, ByVal IDInstanz As String, ByVal changes As String) As String

    ' neuen Datensatz erstellen
    <OperationContract()> _
    <WebGet(ResponseFormat:=WebMessageFormat.Json)> _
    <CorsEnabled()> _
    Function insertRecord(ByVal IDSitzung As String, ByVal IDObjekt As String, ByVal changes As String) As String

    ' Sperre anlegen
    <OperationContract()> _
    <WebGet(ResponseFormat:=WebMessageFormat.Json)> _
    <CorsEnabled()> _
    Function lockRecord(ByVal IDSitzung As String, ByVal IDObjekt As String, ByVal IDInstanz As String, ByVal lockID As String) As classDbRecord


    ' Sperre löschen
    <OperationContract()> _
    <WebGet(ResponseFormat:=WebMessageFormat.Json)> _
    <CorsEnabled()> _
    Function unlockRecord(ByVal IDSitzung As String, ByVal IDObjekt As String, ByVal IDInstanz As String) As Boolean

#End Region

#Region "Dokument"

    ' Download von Dateien aus dem Archiv
    <OperationContract()> _
    <WebGet(ResponseFormat:=WebMessageFormat.Json)> _
    <CorsEnabled()> _
    Function getArchivDatei(ByVal IDSitzung As String, ByVal IDDokument As String) As IO.Stream

    ''' <summary>
    ''' Like getArchivDatei it returns a Stream, which WCF sends as the raw body. The Json response
    ''' format therefore does not wrap the file content. The session ID and the file name arrive as
    ''' query parameters.
    ''' </summary>
    <OperationContract()> _
    <WebGet(ResponseFormat:=WebMessageFormat.Json)> _
    <CorsEnabled()> _
    Function getDateiStreamMobile(ByVal IDSitzung As String, ByVal datei As String) As IO.Stream

    ' Upload von Dateien
    <OperationContract()> _
    <CorsEnabled()> _
    Function uploadFileStream(ByVal fileByteStream As IO.Stream) As String

    ' Upload von Text
    <OperationContract()> _
    <WebInvoke(ResponseFormat:=WebMessageFormat.Json)> _
    <CorsEnabled()> _
    Function uploadText(ByVal fileByteStream As IO.Stream) As String

    ' setDocumentRead
    <OperationContract()> _
    <WebGet(ResponseFormat:=WebMessageFormat.Json)> _
    <CorsEnabled()> _
    Function setDocumentRead(ByVal IDSitzung As String, ByVal IDDokument As String) As String


#End Region

#Region "Datei"

    ''' <summary>
    ''' The answer is a single String rather than a record list, so the client has to parse its
    ''' content itself. Here verzeichnis and, below, suchPfad arrive as query-string text.
    ''' </summary>
    <OperationContract()> _
    <WebGet(ResponseFormat:=WebMessageFormat.Json)> _
    <CorsEnabled()> _
    Function getSubdirListMobile(ByVal IDSitzung As String, ByVal verzeichnis As String) As String

    ' Liste von Dateien
    <OperationContract()> _
    <WebGet(ResponseFormat:=WebMessageFormat.Json)> _
    <CorsEnabled()> _
    Function getDateiListMobile(ByVal IDSitzung As String, ByVal suchPfad As String) As String

#End Region

#Region "Portal"
    ''' <summary>
    ''' A single classDbRecord comes back as one JSON object, while getSubObjects below returns a
    ''' plain String and loadProperties a record list.
    ''' </summary>
    <OperationContract()> _
    <WebGet(ResponseFormat:=WebMessageFormat.Json)> _
    <CorsEnabled()> _
    Function getObjectInfo(ByVal IDSitzung As String, ByVal IDObjekt As String) As classDbRecord

    ''' <summary>
    ''' ohneArchiv is a Boolean query parameter, so the client sends it as true or false in the URL.
    ''' </summary>
    <OperationContract()> _
    <WebGet(ResponseFormat:=WebMessageFormat.Json)> _
    <CorsEnabled()> _
    Function getSubObjects(ByVal IDSitzung As String, ByVal IDObjekt As String, ByVal ohneArchiv As Boolean) As String

    ''' <summary>
    ''' auswahl is declared Optional with 0 as its default. Like every parameter of this contract,
    ''' it is read from the query string.
    ''' </summary>
    <OperationContract()> _
    <WebGet(ResponseFormat:=WebMessageFormat.Json)> _
    <CorsEnabled()> _
    Function loadProperties(ByVal IDSitzung As String, ByVal IDObjekt As String, Optional ByVal auswahl As Integer = 0) As classDbRecordList


#End Region

#Region "aBS"

    ''' <summary>
    ''' Takes only the session ID and returns a Boolean, which the Json format writes as true or
    ''' false.
    ''' </summary>
    <OperationContract()> _
    <WebGet(ResponseFormat:=WebMessageFormat.Json)> _
    <CorsEnabled()> _
    Function resetDesigner(ByVal IDSitzung As String) As Boolean

#End Region

#Region "Felder"

    ''' <summary>
    ''' The whole RTF text is a query parameter, so it travels URL-encoded in the request line. The
    ''' converted HTML comes back as a JSON string.
    ''' </summary>
    <OperationContract()> _
    <WebGet(ResponseFormat:=WebMessageFormat.Json)> _
    <CorsEnabled()> _
    Function convertRTFToHTML(ByVal IDSitzung As String, ByVal rtf As String) As String

    ''' <summary>
    ''' The reverse of convertRTFToHTML, with the HTML as a query parameter and the RTF returned as
    ''' a JSON string.
    ''' </summary>
    <OperationContract()> _
    <WebGet(ResponseFormat:=WebMessageFormat.Json)> _
    <CorsEnabled()> _
    Function convertHTMLToRTF(ByVal IDSitzung As String, ByVal html As String) As String

#End Region

#Region "Scripts"

    ''' <summary>
    ''' felder, sel and sortierung are passed as text. sortierung is Optional with an empty default,
    ''' and the matching scripts come back as a record list.
    ''' </summary>
    <OperationContract()> _
    <WebGet(ResponseFormat:=WebMessageFormat.Json)> _
    <CorsEnabled()> _
    Function loadScripts(ByVal IDSitzung As String, ByVal felder As String, ByVal sel As String, Optional ByVal sortierung As String = "") As classDbRecordList

#End Region

#Region "System"

    ' Versendet eMail
    <OperationContract()> _
    <WebGet(ResponseFormat:=WebMessageFormat.Json)> _
    <CorsEnabled()> _
    Function sendEMail(ByVal IDSitzung As String, ByVal bezugIDObjekt As String, ByVal bezugIDInstanz As String, ByVal empfaenger As String, ByVal cc As String, ByVal bcc As String, ByVal betreff As String, ByVal htmltext As String, ByVal plaintext As String) As String


#End Region

#Region "Portal"
    ' portalRegisterUser
    <OperationContract()> _
    <WebGet(ResponseFormat:=WebMessageFormat.Json)> _
    <CorsEnabled()> _
    Function registerPortalUser(ByVal eMail As String, ByVal kennwort As String) As String

    ' registerConfirmationPortalUser
    <OperationContract()> _
    <WebGet(ResponseFormat:=WebMessageFormat.Json)> _
    <CorsEnabled()> _
    Function registerConfirmationPortalUser(ByVal IDAdresse As String, ByVal key As String) As String

    ' portalUserForgotPassword
    <OperationContract()> _
    <WebGet(ResponseFormat:=WebMessageFormat.Json)> _
    <CorsEnabled()> _
    Function portalUserForgotPassword(ByVal eMail As String) As String

    ' portalChangePassword
    <OperationContract()> _
    <WebGet(ResponseFormat:=WebMessageFormat.Json)> _
    <CorsEnabled()> _
    Function portalUserChangePassword(ByVal IDAdresse As String, ByVal kennwort As String, ByVal key As String) As String


#End Region

End Interface


''' <summary>
''' Callback contract, also with an empty namespace. callbackError is one-way, so the sender does
''' not wait for any reply. fortschritt is request-reply, so the sender waits for its Boolean after
''' each progress step, which gives the receiver a way to answer every step.
''' </summary>
<ServiceContract(Namespace:="")> _
Public Interface IServerInterfaceWebCallbacks

    ''' <summary>
    ''' As a one-way operation, it has no response message, so errors raised on the receiving side
    ''' are not reported back to the sender.
    ''' </summary>
    <OperationContract(IsOneWay:=True)> _
    <WebGet(ResponseFormat:=WebMessageFormat.Json)> _
    <CorsEnabled()> _
    Sub callbackError(ByVal meldung As String)

    ' Liste von Dateien mit Fortschritt
    <OperationContract(IsOneWay:=False)> _
    <WebGet(ResponseFormat:=WebMessageFormat.Json)> _
    <CorsEnabled()> _
    Function fortschritt(ByVal nr As Double, ByVal gesamt As Double, ByVal info As String) As Boolean


End Interface


#End Region
#End If
