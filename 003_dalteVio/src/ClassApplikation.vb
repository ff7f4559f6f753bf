' Base class for the application object. It declares the storage, rights, login and server-file
' operations that a derived class must implement, and on top of them builds a layer that takes
' object definitions, selection objects and queries instead of plain IDs and selection strings.
' Most wrappers turn a ClassObjektDefinition into def.actIDObjekt and a ClassSelektion into a
' string via getSelektion, check rights through the data-folder user object, call the abstract
' member, and catch exceptions with showError, returning the value preset at their top. Shared
' state is the data-folder user, path and license passed to the constructor, the login ID kept
' alive by a one-minute timer between systemLogIn and systemLogOut, and a locked per-object macro
' cache. Option Compare Text makes the = and Select Case string comparisons in this class
' case-insensitive, so extension checks such as "ZIP" or "abm" match any casing.
Option Compare Text

Imports elteTra
Imports System.Timers
Imports System.Windows

''' <summary>
''' Derived classes supply the data and file access. The non-abstract members read state from the
''' constructor arguments, call module-level helpers, or funnel into the MustOverride members, so a
''' subclass changes storage behaviour only by overriding those.
''' </summary>
Public MustInherit Class ClassApplikation
    Public actDatenordnerBenutzer As ClassDatenordnerBenutzer
    Public actDatenordnerPfad As ClassDatenOrdnerPfad
    ''' <summary>
    ''' Field initializers run before the constructor body assigns the three references below, so
    ''' actDatenordnerBenutzer, actDatenordnerPfad and actLizenz are still Nothing when
    ''' ClassDokumentenVerwaltung receives Me here.
    ''' </summary>
    Public actDokumentenVerwaltung As New ClassDokumentenVerwaltung(Me)
    Public actLizenz As ClassLizenz
    ''' <summary>
    ''' An empty string means no active login. systemLogIn, the refresh handler, systemLogOut and
    ''' isClosed all decide on this value alone.
    ''' </summary>
    Private actLogInID As String = ""

    ''' <summary>
    ''' Declared WithEvents so that the Handles clause on actRefreshLoginTimer_Elapsed follows
    ''' whatever timer is assigned here; assigning Nothing unhooks it.
    ''' </summary>
    Private WithEvents actRefreshLoginTimer As Timers.Timer = Nothing

    ''' <summary>
    ''' Macro cache keyed by object ID ("" when no definition is given). Each item is a Collection
    ''' of macro paths. Only getMakros adds entries and nothing removes them, and the collection
    ''' itself serves as the SyncLock object.
    ''' </summary>
    Private actMakros As New Collection

    '+++++++++++++ ds müssen von bg implementiert werden, da von lb gebraucht
    Public MustOverride Function loadRecordSel(ByVal IDObjekt As String, ByVal felder As String, ByVal sel As String, Optional ByVal sortierung As String = "", Optional ByVal klartext As Boolean = False, Optional ByVal delAuswahl As ModulObjTypConst.deleteAuswahl = ModulObjTypConst.deleteAuswahl.nurAktive, Optional ByVal checkExist As Boolean = False) As ClassDbRecord
    Public MustOverride Function getRecordIDObjekt(ByVal IDObjekt As String, ByVal IDInstanz As String) As String
    ''' <summary>
    ''' The def-based lockRecord passes lockInfo through by reference, so whatever text the
    ''' implementation writes there reaches that wrapper's caller.
    ''' </summary>
    Public MustOverride Function lockRecord(ByVal IDObjekt As String, ByVal IDInstanz As String, ByVal lockID As String, ByRef lockInfo As String) As typEditStatus
    Public MustOverride Function unlockRecord(ByVal IDObjekt As String, ByVal IDInstanz As String) As Boolean
    Public MustOverride Function loadProtokoll(ByVal IDObjekt As String, ByVal IDInstanz As String, ByVal maxHistorie As Integer, Optional ByVal nurFeld As String = "") As ClassDbRecordList
    Public MustOverride Function getRecordOhneRechtePrüfung(ByVal IDObjekt As String, ByVal IDInstanz As String) As ClassDbRecord
    Public MustOverride Function copyRecord(ByVal IDObjekt As String, ByVal IDInstanz As String, ByVal inclRelationen As Boolean) As String
    Public MustOverride Function saveRecord(ByVal record As ClassDbRecord, ByVal IDObjekt As String, Optional ByVal updateChangeBenutzer As Boolean = True, Optional ByVal updateLernfähigeListen As Boolean = False) As Boolean
    Public MustOverride Function syncRecord(ByVal record As ClassDbRecord, ByVal IDObjekt As String, ByVal löschungÜbertragen As Boolean, ByVal änderungsDatumBeibehalten As Boolean, ByVal newIDAbgleich As String, ByVal returnChangedRecord As Boolean, ByVal abDatum As Date?, ByVal recordVollständig As Boolean) As ClassDbRecord
    ''' <summary>
    ''' The def-based loadRecords overloads call this when no search values are given. They default
    ''' inclKlartext to True, whereas this declaration defaults it to False.
    ''' </summary>
    Public MustOverride Function loadRecords(ByVal IDObjekt As String, ByVal felder As String, ByVal selektion As String, ByVal sortierung As String, Optional ByVal maxRecords As Integer = 0, Optional ByVal inclKlartext As Boolean = False, Optional ByVal delAuswahl As ModulObjTypConst.deleteAuswahl = ModulObjTypConst.deleteAuswahl.nurAktive) As ClassDbRecordList
    Public MustOverride Function loadRecordsKurzinfo(ByVal IDObjekt As String, ByVal gruppenFeld As String, ByVal selektion As String, ByVal sortierung As String, Optional ByVal maxRecords As Integer = 0, Optional ByVal inclKlartext As Boolean = False, Optional ByVal delAuswahl As ModulObjTypConst.deleteAuswahl = ModulObjTypConst.deleteAuswahl.nurAktive) As ClassDbRecordList
    ''' <summary>
    ''' Chosen by the def-based loadRecords whenever suchWerte is not Nothing; fortschritt is the
    ''' progress object handed through from there.
    ''' </summary>
    Public MustOverride Function loadRecordsVolltextSuche(ByVal IDObjekt As String, ByVal suchWerte As Collection, ByVal felder As String, ByVal selektion As String, ByVal sortierung As String, Optional ByVal maxRecords As Integer = 0, Optional ByVal inclKlartext As Boolean = False, Optional ByVal delAuswahl As ModulObjTypConst.deleteAuswahl = ModulObjTypConst.deleteAuswahl.nurAktive, Optional ByVal fortschritt As ClassFortschritt = Nothing) As ClassDbRecordList
    Public MustOverride Function loadKurzinfos(ByVal IDObjekt As String, ByVal selektion As String, Optional ByVal maxRecords As Integer = 0, Optional ByVal inclListenSpalten As Boolean = False, Optional ByVal delAuswahl As ModulObjTypConst.deleteAuswahl = ModulObjTypConst.deleteAuswahl.nurAktive) As ClassDbRecordList
    Public MustOverride Function deleteRecords(ByVal IDObjekt As String, ByVal selektion As String, Optional ByVal nichtInPapierkorb As Boolean = False, Optional ByVal maxDatensätze As Integer = 0) As Boolean
    Public MustOverride Function getAuswanderer(ByVal IDObjekt As String, ByVal abDatum As Object) As ClassDbRecordList
    ''' <summary>
    ''' getCount(def, "") in checkLimitInsert relies on this with an empty selection and the default
    ''' delete filter.
    ''' </summary>
    Public MustOverride Function getCount(ByVal IDObjekt As String, ByVal selektion As String, Optional ByVal delAuswahl As ModulObjTypConst.deleteAuswahl = ModulObjTypConst.deleteAuswahl.nurAktive, Optional ByVal countFeld As String = "") As Integer
    Public MustOverride Function getSumme(ByVal IDObjekt As String, ByVal selektion As String, ByVal gebundenAn As String, Optional ByVal delAuswahl As ModulObjTypConst.deleteAuswahl = ModulObjTypConst.deleteAuswahl.nurAktive) As Double
    Public MustOverride Function datenVorhanden(ByVal IDObjekt As String, ByVal selektion As String, Optional ByVal delAuswahl As ModulObjTypConst.deleteAuswahl = ModulObjTypConst.deleteAuswahl.nurAktive) As Boolean
    Public MustOverride Function benutzerLogin(ByVal benutzerName As String, ByVal kennwort As String) As Boolean
    Public MustOverride Function getUserInfo() As ClassDbRecord
    Public MustOverride Function benutzerVorhanden() As Boolean
    Public MustOverride Function benutzerEinfügen(ByVal benutzerName As String, ByVal kennwort As String, ByVal isAdmin As Boolean, ByVal kundennummer As String) As String
    Public MustOverride Function getBenutzerListe() As ClassDbRecordList
    Public MustOverride Function getModulRecht(ByVal IDModul As Integer) As Boolean
    Public MustOverride Function getDefRechtAbwBenutzer(ByVal IDObjekt As String, ByVal IDBenutzer As String) As ClassDbRecord
    Public MustOverride Function getFreieDbFelder(ByVal IDObjekt As String, ByVal inklNotUserDefineableFields As Boolean) As ClassDbRecordList
    Public MustOverride Function initNewDatabase(ByVal newDatenbankZusatz As String, ByVal unterOrdner As String, ByVal saveAnmeldung As Boolean, ByVal resetBackup As Boolean, ByVal zielOrdnerLöschen As Boolean, ByVal fortschritt As ClassFortschritt, ByVal inklMasken As Boolean, Optional ByVal copyObjects As Collection = Nothing) As Boolean
    Public MustOverride Function datensatzSperrungenAufheben(ByVal fortschritt As ClassFortschritt) As Boolean
    Public MustOverride Function papierkorbLöschen(ByVal bisDatum As Date, ByVal fortschritt As ClassFortschritt) As Boolean
    Public MustOverride Function archivKomprimieren(ByVal fortschritt As ClassFortschritt) As Boolean
    Public MustOverride Function getNextAutoValue(ByVal IDObjekt As String, ByVal IDAutoValue As String, ByVal gebundenAn As String, ByVal datentypDb As dbFeldTyp) As String
    ''' <summary>
    ''' loadSystemRecord calls this with maxRecords 1 and reads the first entry with getRecord(1),
    ''' so the list is read starting at index 1.
    ''' </summary>
    Public MustOverride Function loadSystemRecords(ByVal tabelle As String, ByVal felder As String, ByVal selektion As String, ByVal sortierung As String, Optional ByVal maxRecords As Integer = 0) As ClassDbRecordList
    Public MustOverride Function datenSicherung(ByVal backupPfad As String, ByVal fortschritt As ClassFortschritt) As Boolean
    Public MustOverride Function setIDMasterbestand(ByVal IDMasterBestand As String) As Boolean
    ''' <summary>
    ''' insertUpdateArchivDokument treats an empty result as failure and otherwise uses it as the
    ''' new document's IDInstanz. The kennwort passed here is the same one later used to zip the
    ''' file.
    ''' </summary>
    Public MustOverride Function insertDokument(ByVal initDokuZeile As ClassDbRecord, ByVal endung As String, ByVal kennwort As String) As String
    ''' <summary>
    ''' Callers in this class treat an empty result as failure and otherwise use it as the local
    ''' file path; getArchivDokument passes nurFallsNeuer True.
    ''' </summary>
    Public MustOverride Function downloadFileSync(ByVal vonServer As String, Optional ByVal fortschritt As ClassFortschritt = Nothing, Optional ByVal nurFallsNeuer As Boolean = True) As String
    ''' <summary>
    ''' insertUpdateArchivDokument passes nurFallsNeuer False and counts any non-empty result as a
    ''' successful upload.
    ''' </summary>
    Public MustOverride Function uploadFileSync(ByVal vonLokal As String, Optional ByVal fortschritt As ClassFortschritt = Nothing, Optional ByVal nurFallsNeuer As Boolean = True) As String
    Public MustOverride Function getFileInfoServer(ByVal datei As String) As ClassFileInfo
    Public MustOverride Function existDateiServer(ByVal datei As String) As Boolean
    Public MustOverride Function setSchreibschutzServer(ByVal datei As String, ByVal schreibschutz As Boolean) As Boolean
    Public MustOverride Function renameFileServer(ByVal von As String, ByVal nach As String, Optional ByVal inclMeldung As Boolean = True) As Boolean
    Public MustOverride Function deleteFileServer(ByVal datei As String, Optional ByVal inclMeldung As Boolean = True, Optional ByVal inclSchreibschutz As Boolean = False) As Boolean
    Public MustOverride Function copyFileServer(ByVal von As String, ByVal nach As String, ByVal überschreiben As Boolean) As Boolean
    ''' <summary>
    ''' loadAbfrageServer reads with dekodieren True and saveAbfrageServer writes with kodieren
    ''' True, so query files go through the same flag pair in both directions.
    ''' </summary>
    Public MustOverride Function loadTextServer(ByVal datei As String, Optional ByVal dekodieren As Boolean = False) As String
    Public MustOverride Function saveTextServer(ByVal datei As String, ByVal text As String, Optional ByVal kodieren As Boolean = False) As Boolean
    Public MustOverride Function existOrdnerServer(ByVal ordner As String) As Boolean
    ''' <summary>
    ''' Each folder helper below passes inclVäter True when its folder is missing.
    ''' </summary>
    Public MustOverride Function createOrdnerServer(ByVal ordner As String, Optional ByVal inclVäter As Boolean = False) As Boolean
    Public MustOverride Function deleteOrdnerServer(ByVal ordner As String, Optional ByVal inclMeldung As Boolean = True) As Boolean
    Public MustOverride Function getSubdirListServerX(ByVal verzeichnis As String, Optional ByVal ausschlussDateiEndungen As String = "") As Collection
    ''' <summary>
    ''' getMakros treats each entry as a bare file name and prefixes it with the folder it listed.
    ''' </summary>
    Public MustOverride Function getDateiListServer(ByVal suchPfad As String, Optional ByVal ausschlussDateiEndungen As String = "") As Collection
    Public MustOverride Function sollBuchungenAnlegen(ByVal vertragsfilter As String, ByVal von As Date, ByVal bis As Date, ByVal isDemo As Boolean, ByVal isLimited As Boolean, ByVal fortschritt As ClassFortschritt) As Boolean
    Public MustOverride Sub resetDesigner()
    Public MustOverride Sub resetBenutzer()
    Public MustOverride Function initAbgleichFelder() As Boolean
    Public MustOverride Function downloadAusProgrammOrdner(ByVal dateiName As String) As Boolean

    ''' <summary>
    ''' The three references are stored as given and none is checked for Nothing, while most members
    ''' dereference actDatenordnerBenutzer, actLizenz or actDatenordnerPfad directly.
    ''' </summary>
    Public Sub New(ByVal datenordnerPfad As ClassDatenOrdnerPfad, datenordnerBenutzer As ClassDatenordnerBenutzer, ByVal lizenz As ClassLizenz)
        actDatenordnerBenutzer = datenordnerBenutzer
        actDatenordnerPfad = datenordnerPfad
        actLizenz = lizenz
    End Sub


    ''' <summary>
    ''' Only the user reference is cleared, so afterwards any member that goes through
    ''' actDatenordnerBenutzer throws: actBenutzer, actDatenordnerZugriff, options and rights. The
    ''' login and its refresh timer are not touched here; only systemLogOut ends them.
    ''' </summary>
    Public Sub close()
        Try
            actDatenordnerBenutzer = Nothing
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    ''' <summary>
    ''' Called without parentheses throughout the class. It and actDatenordnerZugriff re-read the
    ''' current object from the data-folder user on each call instead of keeping a copy.
    ''' </summary>
    Public Function actBenutzer() As ClassBenutzer
        Return actDatenordnerBenutzer.actBenutzer
    End Function

    Public Function actDatenordnerZugriff() As ClassDatenordnerZugriff
        Return actDatenordnerBenutzer.actDatenordnerZugriff
    End Function

    ''' <summary>
    ''' Eine Objekt-Definition anhand name laden
    ''' </summary>
    ''' <param name="IDObjekt">Wenn Nothing, erstes Objekt</param>
    ''' <returns>Das Objekt bzw. Warnung/Error bei Fehler</returns>
    Public Function getObjektDefinition(ByVal IDObjekt As String, Optional ByVal mitMeldung As Boolean = True) As ClassObjektDefinition
        Return actDatenordnerBenutzer.getObjektDefinition(IDObjekt, mitMeldung)
    End Function

    ''' <summary>
    ''' Pfad zum Hauptordner der anzuzeigenden Zugriffs-Art laden
    ''' </summary>
    Public Function getZugriffHauptordner() As String
        getZugriffHauptordner = actDatenordnerBenutzer.getZugriffHauptordner
    End Function

    ''' <summary>
    ''' Field-level rights come from the data-folder user object; feldAnzeigen and objektAnzeigen
    ''' use getRechtÖffnen of the result.
    ''' </summary>
    Public Function getEigenschaftRecht(def As ClassObjektDefinition, eigenschaft As ClassObjektEigenschaft) As ClassEigenschaftRecht
        Return actDatenordnerBenutzer.getEigenschaftRecht(def, eigenschaft)
    End Function


    ''' <summary>
    ''' Global DB options and global user options sit on separate option objects of the data-folder
    ''' user, while local options go through its own methods. getRechnungsnummer is the only caller
    ''' here that sets immerNeuLaden.
    ''' </summary>
    Public Function getGlobalDbOption(ByVal abschnitt As String, ByVal feld As String, ByVal datentyp As dbFeldTyp, ByVal standard As Object, Optional ByVal immerNeuLaden As Boolean = False) As Object
        Return actDatenordnerBenutzer.actGlobalDbOptions.getOption(abschnitt, feld, datentyp, standard, immerNeuLaden)
    End Function

    ''' <summary>
    ''' Speichern einer GlobalDbOption 
    ''' </summary>
    Public Function setGlobalDbOption(ByVal abschnitt As String, ByVal feld As String, ByVal datentyp As dbFeldTyp, ByVal wert As Object) As Boolean
        Return actDatenordnerBenutzer.actGlobalDbOptions.setOption(abschnitt, feld, datentyp, wert)
    End Function

    ''' <summary>
    ''' abrufen einer GlobalUserOption 
    ''' </summary>
    Public Function getGlobalUserOption(ByVal abschnitt As String, ByVal feld As String, ByVal datentyp As dbFeldTyp, ByVal standard As Object, Optional ByVal immerNeuLaden As Boolean = False) As Object
        Return actDatenordnerBenutzer.actGlobalUserOptions.getOption(abschnitt, feld, datentyp, standard, immerNeuLaden)
    End Function

    ''' <summary>
    ''' Speichern einer GlobalUserOption 
    ''' </summary>
    Public Function setGlobalUserOption(ByVal abschnitt As String, ByVal feld As String, ByVal datentyp As dbFeldTyp, ByVal wert As Object) As Boolean
        Return actDatenordnerBenutzer.actGlobalUserOptions.setOption(abschnitt, feld, datentyp, wert)
    End Function

    ''' <summary>
    ''' abrufen einer LokalOption 
    ''' </summary>
    Public Function getLokalOption(ByVal abschnitt As String, ByVal feld As String, ByVal datentyp As dbFeldTyp, ByVal standard As Object, Optional ByVal immerNeuLaden As Boolean = False) As Object
        getLokalOption = actDatenordnerBenutzer.getLokalOption(abschnitt, feld, datentyp, standard, immerNeuLaden)
    End Function

    ''' <summary>
    ''' Speichern einer LokalOption 
    ''' </summary>
    Public Function setLokalOption(ByVal abschnitt As String, ByVal feld As String, ByVal datentyp As dbFeldTyp, ByVal wert As Object) As Boolean
        setLokalOption = actDatenordnerBenutzer.setLokalOption(abschnitt, feld, datentyp, wert)
    End Function

    ''' <summary>
    ''' Object-level rights. loadRecords and loadRecordSel use only getRechtÖffnen and skip it for
    ''' group definitions.
    ''' </summary>
    Public Function getRechtEinfügen(ByVal def As ClassObjektDefinition) As Boolean
        Return actDatenordnerBenutzer.getRechtEinfügen(def)
    End Function

    Public Function getRechtÖffnen(ByVal def As ClassObjektDefinition) As Boolean
        Return actDatenordnerBenutzer.getRechtÖffnen(def)
    End Function

    Public Function getRechtLöschen(ByVal def As ClassObjektDefinition) As Boolean
        Return actDatenordnerBenutzer.getRechtLöschen(def)
    End Function

    Public Function getRechtÄndern(ByVal def As ClassObjektDefinition) As Boolean
        Return actDatenordnerBenutzer.getRechtÄndern(def)
    End Function

    ''' <summary>
    ''' These three read from actBenutzer, so they throw once close has cleared the user reference,
    ''' and unlike most members they have no Try block.
    ''' </summary>
    Public Function actIDBenutzer() As String
        Return actBenutzer.actID
    End Function

    Public Function actIDMitarbeiter() As String
        Return actBenutzer.actIDMitarbeiter
    End Function

    Public Function actBenutzerIsEntwickler() As Boolean
        Return actBenutzer.actIsEntwickler
    End Function

    ''' <summary>
    ''' Pfad zum Archiv-Hauptordner laden
    ''' </summary>
    Public Function getArchivHauptordner() As String
        ' Returns "" when the access object throws. localToServerPfad uses this folder to map
        ' "Archiv\" paths back to the server.
        getArchivHauptordner = ""
        Try
            getArchivHauptordner = actDatenordnerZugriff.getArchivOrdnerx()
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Function

    ''' <summary>
    ''' Pfad zum abweichenden Archiv-Hauptordner laden
    ''' </summary>
    Public Function getAbweichendenArchivHauptordnerx() As String
        ' The deviating archive folder is the global DB option Archiv/ArchivOrdner, with nzStr
        ' turning a missing value into "". serverToLocalPfad treats "" as no deviating folder.
        getAbweichendenArchivHauptordnerx = ""
        Try
            getAbweichendenArchivHauptordnerx = nzStr(getGlobalDbOption("Archiv", "ArchivOrdner", dbFeldTyp.typText, ""))
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Function

    ''' <summary>
    ''' Komplettes Einloggen (Sperrung anderen Anmeldungen) - true= Erfolg
    ''' </summary>
    Public Function systemLogIn() As Boolean
        ' Seat-limited login. An existing login ID returns True at once, so repeated calls neither
        ' count again nor start a second timer. Otherwise removeOldLogins runs before counting,
        ' the count for this application, PC and user is compared with the licensed seats, and a
        ' login ID is registered before the refresh timer starts.
        systemLogIn = False
        Try
            If actLogInID <> "" Then
                systemLogIn = True
                Exit Function
            End If
            ' The PC name and the Windows user name go with the application ID into the count, the
            ' info text and the registration.
            Dim pc As String = getPcName()
            Dim anz As Integer
            Dim benutzer As String = Environment.UserName

            actProgrammDatenbank.removeOldLogins()
            anz = actProgrammDatenbank.getAnzahlEinloggungen(actDatenordnerZugriff.actApplDef.actIDApplikation, pc, benutzer)

            ' -1 is the count failure signal; the login fails without a message.
            If anz = -1 Then Exit Function

            ' Example: with actArbeitsplätze 3, a count of 2 lets the login proceed and a count of
            ' 3 stops it, so the limit is checked against logins that exist before this one.
            If anz >= actLizenz.actArbeitsplätze Then
                Dim meldung As String = actProgrammDatenbank.getAnmeldeInfos(actDatenordnerZugriff.actApplDef.actIDApplikation, pc, benutzer)
                ' {Info1} is filled with anz, and the listing from getAnmeldeInfos follows after a
                ' blank line.
                aBMsgBox("Es sind bereits {Info1} Arbeitsplätze eingeloggt!" & vbNewLine & vbNewLine & meldung, anz, "", "", False, MessageBoxImage.None, False)
                Exit Function
            End If

            actLogInID = actProgrammDatenbank.systemLogIn(actDatenordnerZugriff.actApplDef.actIDApplikation, pc, benutzer)

            ' An empty ID means the registration failed. actLogInID stays "", so isClosed keeps
            ' returning True and no timer is created.
            If actLogInID = "" Then Exit Function

            ' System.Timers.Timer raises Elapsed on a thread-pool thread. Because the field is
            ' WithEvents, this assignment connects actRefreshLoginTimer_Elapsed without an
            ' explicit AddHandler.
            actRefreshLoginTimer = New Timers.Timer
            actRefreshLoginTimer.Interval = 60000 '60 sekunden
            actRefreshLoginTimer.Start()

            systemLogIn = True
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Function

    ''' <summary>
    ''' Refresh tick. The timer is stopped first so that a slow systemRefreshLogIn cannot overlap
    ''' with the next tick, and it is restarted only after the refresh. That gives about 60 seconds
    ''' from the end of one refresh to the next.
    ''' </summary>
    Private Sub actRefreshLoginTimer_Elapsed(sender As Object, e As ElapsedEventArgs) Handles actRefreshLoginTimer.Elapsed
        Try
            actRefreshLoginTimer.Stop()
            ' With no login ID the refresh is skipped and the timer is not restarted.
            If actLogInID = "" Then Exit Sub
            actProgrammDatenbank.systemRefreshLogIn(actLogInID)
            ' Once the program database reports actShutDown, the timer stays stopped and no
            ' further refreshes are sent.
            If actProgrammDatenbank.actShutDown Then Exit Sub
            actRefreshLoginTimer.Start()
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub


    ''' <summary>
    ''' eigene Logout - wenn sperrungen lokal
    ''' </summary>
    Public Sub systemLogOut()
        ' Ends a login in this order: stop and drop the timer, empty the session temp folder, sign
        ' off in the program database, then clear actLogInID. With no login ID it does nothing.
        Dim ordner As String
        Dim skipFolder As String = ""
        Try
            If actLogInID = "" Then Exit Sub

            If Not actRefreshLoginTimer Is Nothing Then
                actRefreshLoginTimer.Stop()
                ' Setting the WithEvents field to Nothing also unhooks the Elapsed handler.
                actRefreshLoginTimer = Nothing
            End If

            ordner = getTempApplOrdner()
            If existOrdner(ordner) Then
                ' Semicolon-separated subfolder names that verzeichnisDel skips. Archiv is the
                ' subfolder that serverToLocalPfad fills with local copies of archive files,
                ' because it uses the same getTempOrdnerEx folder.
                skipFolder = "Abfragen;Archiv;Briefe;Makros;Provisionsformeln;Serienbriefe;Styles"
                verzeichnisDel(ordner & "\*.*", False, True, Nothing, skipFolder) 'hier soll aber nicht rekursiv gelöscht werden!!
            End If

            ' If anything above throws, showError runs and actLogInID keeps its value, so the
            ' login stays registered and isClosed returns False.
            actProgrammDatenbank.systemLogOut(actLogInID)
            actLogInID = ""
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    ''' <summary>
    ''' abfragen, ob Applikation geschlossen ist
    ''' </summary>
    Public Function isClosed() As Boolean
        ' True before a successful systemLogIn and after systemLogOut. It reads only actLogInID
        ' and does not ask the program database.
        Try
            isClosed = (actLogInID = "")
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Function

    Public Function actMasterBestand() As Boolean
        Return actDatenordnerZugriff.actMasterBestand
    End Function

    Public Function actIDData() As String
        Return actDatenordnerZugriff.actIDData
    End Function

    Public Function actObjectVersion() As DateTime
        Return actDatenordnerZugriff.actObjectVersion
    End Function

    Public Function getAuswahlliste(ByVal IDListe As String) As ClassAuswahlliste
        Return actDatenordnerZugriff.actMasken.getAuswahlliste(IDListe)
    End Function

    ''' <summary>
    ''' ApplTempOrdner - Sessionbezogener Temp-Ordner
    ''' </summary>
    Public Function getTempApplOrdner() As String
        ' Session temp folder. serverToLocalPfad and localToServerPfad use the same
        ' getTempOrdnerEx folder as the root of their local mirror, and systemLogOut empties it.
        Return actDatenordnerZugriff.getTempOrdnerEx()
    End Function

    Public Function actIDDataMasterbestand() As String
        Return actDatenordnerZugriff.actIDDataMasterbestand
    End Function

    Public Function actAnmeldungDatenPfadServer() As String
        Return actDatenordnerZugriff.actSqlAnmeldung.actDatenPfadServer
    End Function

    Public Function actAnmeldungBackupPfadServer() As String
        Return actDatenordnerZugriff.actSqlAnmeldung.actBackupPfadServer
    End Function

    Public Function actApplBezeichnung() As String
        Return actDatenordnerZugriff.actApplDef.actBezeichnung
    End Function

    Public Function actApplHilfeDatei() As String
        Return actDatenordnerZugriff.actApplDef.actHilfeDatei
    End Function

    Public Function actApplQuickManualFile() As String
        Return actDatenordnerZugriff.actApplDef.actQuickManualFile
    End Function

    Public Function actApplListe() As String
        Return actDatenordnerZugriff.actApplDef.actApplListe
    End Function

    Public Function actApplIDApplikation() As String
        Return actDatenordnerZugriff.actApplDef.actIDApplikation
    End Function

    ''' <summary>
    ''' The license getters below pass straight through to actLizenz and read its current values on
    ''' each call.
    ''' </summary>
    Public Function actLizenzKundennummer() As String
        Return actLizenz.actKundennummer
    End Function
    Public Function actLizenzSeriennummer() As String
        Return actLizenz.actSeriennummer
    End Function
    Public Function actLizenzNehmer() As String
        Return actLizenz.getLizenzInfo()
    End Function
    Public Function actLizenzAnrede() As String
        Return actLizenz.actAnrede
    End Function
    Public Function actLizenzName() As String
        Return actLizenz.actName
    End Function
    Public Function actLizenzVorname() As String
        Return actLizenz.actVorname
    End Function
    Public Function actLizenzZusatz1() As String
        Return actLizenz.actZusatz1
    End Function
    Public Function actLizenzStraße() As String
        Return actLizenz.actStraße
    End Function
    Public Function actLizenzPLZ() As String
        Return actLizenz.actPLZ
    End Function
    Public Function actLizenzOrt() As String
        Return actLizenz.actOrt
    End Function
    Public Function actLizenzEMail() As String
        Return actLizenz.acteMail
    End Function
    Public Function actLizenzTelefon() As String
        Return actLizenz.actTelefon
    End Function
    Public Function actLizenzTelefax() As String
        Return actLizenz.actTelefax
    End Function
    Public Function actLizenzWartung() As Boolean
        Return actLizenz.hatAktiveWartung
    End Function
    Public Function actLizenzOriginal() As Boolean
        Return actLizenz.actOriginal
    End Function
    ''' <summary>
    ''' Declared without an As clause, so it returns Object.
    ''' </summary>
    Public Function actLizenzAblauf()
        Return actLizenz.actAblauf
    End Function
    Public Function actLizenzArbeitsplätze() As Integer
        Return actLizenz.actArbeitsplätze
    End Function
    Public Function actLizenzArbeitsplätzeTouch() As Integer
        Return actLizenz.actArbeitsplätzeTouch
    End Function
    Public Function actLizenzMiete() As Boolean
        Return actLizenz.istMietLizenz
    End Function
    Public Function actLizenzLimitedCount() As Integer
        Return actLizenz.actLimitedCount
    End Function
    Public Function actLizenzLimitedObject() As String
        Return actLizenz.actLimitedObject
    End Function
    Public Function actLizenzResttageNeuaktivierung() As Integer
        Return actLizenz.actResttageNeuaktivierung
    End Function
    ''' <summary>
    ''' Support contact data comes from the application definition, not from the license.
    ''' </summary>
    Public Function actSupportFirma() As String
        Return actDatenordnerZugriff.actApplDef.actSupport.actFirma
    End Function
    Public Function actSupportInternet() As String
        Return actDatenordnerZugriff.actApplDef.actSupport.actInternet
    End Function
    Public Function actSupportEMail() As String
        Return actDatenordnerZugriff.actApplDef.actSupport.actEMail
    End Function
    Public Function actSupportTelefon() As String
        Return actDatenordnerZugriff.actApplDef.actSupport.actTelefon
    End Function
    Public Function actSupportTelefax() As String
        Return actDatenordnerZugriff.actApplDef.actSupport.actTelefax
    End Function

    ''' <summary>
    ''' übergibt, ob action laut Lizenz ausgeführt werden darf. (Lizenzeinschränkungen, Modullizenz usw)
    ''' Falls Ausführung nicht möglich, wird eine Meldung ausgegeben
    ''' </summary>
    Public Overloads Function checkFreigeschaltet(ByVal lizenzfeld As String, Optional mitMeldung As Boolean = True, Optional ByVal meldung As String = "", Optional ByRef limited As Boolean = False) As Boolean
        ' Developers always pass. Otherwise the license must be an original and the module must
        ' exist. Because AndAlso skips existiertModul for a non-original license, limited is then
        ' left as the caller passed it. Example: a demo license with lizenzfeld "" gives False, an
        ' original license with lizenzfeld "" gives True.
        checkFreigeschaltet = False
        Try
            If actBenutzerIsEntwickler Then
                checkFreigeschaltet = True
                Exit Function
            End If

            'Original + Modul existiert
            checkFreigeschaltet = actLizenzOriginal() AndAlso existiertModul(lizenzfeld, limited)

            ' Without a meldung the default text is used for every refusal, whether the cause is a
            ' demo license or a missing module.
            If Not checkFreigeschaltet And mitMeldung Then 'mit Meldung
                If meldung = "" Then
                    meldung = "Diese Funktion ist in der Demo-Version nicht möglich!"
                End If
                aBMsgBox(meldung, "", "", "", False, MessageBoxImage.None, False)
            End If
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Function

    ''' <summary>
    ''' Liste aller modullizenzseriennummern laden, die aktiv sind
    ''' </summary>
    Public Function getModulList() As ClassDbRecordList
        ' Returns Nothing when the module list cannot be loaded.
        getModulList = Nothing
        Try
            getModulList = ModulLizenz.getlizenzmodullist(actProgrammDatenbank.actPrgDbInterface, actLizenz, actApplListe)
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Function


    ''' <summary>
    ''' An empty lizenzFeld counts as an existing module without asking the license. Otherwise the
    ''' license answers and may set limited.
    ''' </summary>
    Public Function existiertModul(ByVal lizenzFeld As String, Optional ByRef limited As Boolean = False) As Boolean
        existiertModul = False
        Try
            If lizenzFeld = "" Then
                existiertModul = True
            Else
                existiertModul = actLizenz.existiertModul(lizenzFeld, limited)
            End If
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Function

    ''' <summary>
    ''' Pattern shared by the folder helpers below. Take the access main folder plus a fixed
    ''' subfolder, optionally add a per-user subfolder from a global user option cleaned by
    ''' checkPfadOrdnername, then create the folder with its parents on the server if it is missing.
    ''' Example: main folder X and option value Team1 give X\Briefe\Team1; an empty option gives
    ''' X\Briefe.
    ''' </summary>
    Public Function getVorlagenPfad(ByVal inclBenutzerUnterordner As Boolean) As String
        getVorlagenPfad = ""
        Try

            getVorlagenPfad = getZugriffHauptordner() & "\Briefe"
            If inclBenutzerUnterordner Then
                Dim ord As String = checkPfadOrdnername(nzStr(getGlobalUserOption("Vorlagen", "EinzelBriefe", dbFeldTyp.typText, "")))
                If ord <> "" Then
                    getVorlagenPfad &= "\" & ord
                End If
            End If

            ' The path is returned whether or not createOrdnerServer succeeds. If that call
            ' throws, the path already assigned is still returned.
            If Not existOrdnerServer(getVorlagenPfad) Then
                createOrdnerServer(getVorlagenPfad, True)
            End If
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Function

    ''' <summary>
    ''' Same pattern as getVorlagenPfad, with subfolder Serienbriefe and option
    ''' Vorlagen/Serienbriefe.
    ''' </summary>
    Public Function getSerienbriefPfad(ByVal inclBenutzerUnterordner As Boolean) As String
        getSerienbriefPfad = ""
        Try

            getSerienbriefPfad = getZugriffHauptordner() & "\Serienbriefe"
            If inclBenutzerUnterordner Then
                Dim ord As String = checkPfadOrdnername(nzStr(getGlobalUserOption("Vorlagen", "Serienbriefe", dbFeldTyp.typText, "")))
                If ord <> "" Then
                    getSerienbriefPfad &= "\" & ord
                End If
            End If

            If Not existOrdnerServer(getSerienbriefPfad) Then
                createOrdnerServer(getSerienbriefPfad, True)
            End If
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Function

    ''' <summary>
    ''' Same pattern, with subfolder Abfragen and option Abfragen/Unterordner.
    ''' </summary>
    Public Function getAbfragenPfad(ByVal inclBenutzerUnterordner As Boolean) As String
        getAbfragenPfad = ""
        Try
            getAbfragenPfad = getZugriffHauptordner() & "\Abfragen"
            If inclBenutzerUnterordner Then
                Dim ord As String = checkPfadOrdnername(nzStr(getGlobalUserOption("Abfragen", "Unterordner", dbFeldTyp.typText, "")))
                If ord <> "" Then
                    getAbfragenPfad &= "\" & ord
                End If
            End If

            If Not existOrdnerServer(getAbfragenPfad) Then
                createOrdnerServer(getAbfragenPfad, True)
            End If
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Function

    ''' <summary>
    ''' Same pattern, with subfolder Notiz-Texte and option Notizen/Unterordner.
    ''' </summary>
    Public Function getNotizenPfad(ByVal inclBenutzerUnterordner As Boolean) As String
        getNotizenPfad = ""
        Try
            getNotizenPfad = getZugriffHauptordner() & "\Notiz-Texte"
            If inclBenutzerUnterordner Then
                Dim ord As String = checkPfadOrdnername(nzStr(getGlobalUserOption("Notizen", "Unterordner", dbFeldTyp.typText, "")))
                If ord <> "" Then
                    getNotizenPfad &= "\" & ord
                End If
            End If

            If Not existOrdnerServer(getNotizenPfad) Then
                createOrdnerServer(getNotizenPfad, True)
            End If
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Function


    ''' <summary>
    ''' No per-user subfolder; the folder is only created on the server if it is missing.
    ''' </summary>
    Public Function getProvFormelnPfad() As String
        getProvFormelnPfad = ""
        Try
            getProvFormelnPfad = getZugriffHauptordner() & "\Provisionsformeln"

            If Not existOrdnerServer(getProvFormelnPfad) Then
                createOrdnerServer(getProvFormelnPfad, True)
            End If
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Function

    ''' <summary>
    ''' Same as getProvFormelnPfad, with subfolder Provisions-Aufteilungen.
    ''' </summary>
    Public Function getProvAufteilungPfad() As String
        getProvAufteilungPfad = ""
        Try
            getProvAufteilungPfad = getZugriffHauptordner() & "\Provisions-Aufteilungen"

            If Not existOrdnerServer(getProvAufteilungPfad) Then
                createOrdnerServer(getProvAufteilungPfad, True)
            End If
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Function


    ''' <summary>
    ''' speichern einer lokalen datei in doku-besondere
    ''' Alle Attribute in initDokuZeile außer system_ID übergeben !!!
    ''' Bei neuer Zeile kann "" für vorhandene Zeile Nothing übergeben werden
    ''' </summary>
    ''' <param name="dokuZeile">Eigenschaften des hinzuz fügenden neuen Dokus</param>
    ''' <param name="lokaleDatei">Ganzer Pfad</param>
    ''' <returns>Success</returns>
    Public Function insertUpdateArchivDokument(ByVal dokuZeile As ClassObjektRecord, ByVal lokaleDatei As String, Optional fortschritt As ClassFortschritt = Nothing, Optional protokollInfo As String = "", Optional internalFileName As String = "") As Boolean
        ' New documents get a database row first (with a password when compression is on);
        ' existing ones are updated. The server path is then derived from the record, and the
        ' local file is zipped with the password or copied to that path's local form before being
        ' uploaded. Any failing step returns False. Steps already done, such as the database
        ' insert, stay in place.
        Dim extension As String, password As String = Nothing, IDDoku As String, serverCopyPfad As String, destDatei As String
        insertUpdateArchivDokument = False
        Try
            'Infos laden
            extension = getExtension(lokaleDatei)
            'dateien anlegen
            If dokuZeile.isNew Then
                ' Compression is on unless the System/CompressionActiv option is set to no. A new
                ' GUID then serves as the zip password and goes into insertDokument together with
                ' the record.
                If getGlobalDbOption("System", "CompressionActiv", dbFeldTyp.typJaNein, True) Then
                    password = newGUID()
                Else
                    password = ""
                End If
                'Einfügen in datenbank
                Dim rec As ClassDbRecord = dokuZeile.actRecord.getUpdateRecord(protokollInfo)

                ' A Nothing from getUpdateRecord aborts before anything is written to the
                ' database.
                If rec Is Nothing Then
                    Exit Function
                End If
                IDDoku = insertDokument(rec, extension, password)
                If IDDoku = "" Then
                    Exit Function
                Else
                    ' The new ID is set, and the record is marked as no longer new and reloaded,
                    ' before getDokuPfadServer below derives the server path from it.
                    dokuZeile.actIDInstanz = IDDoku
                    dokuZeile.actRecord.actRecord.actIstNeu = False
                    dokuZeile.reload(False)
                End If
            Else ' update
                ' Existing documents keep the password stored in their password field, passed
                ' through konvertString as getArchivDokument does. An empty value means the file
                ' is copied instead of zipped.
                password = konvertString(nzStr(dokuZeile.getValue("password")))
                dokuZeile.setValue("StatusDatum", Now, True)
                ' If the update fails, the file is not touched.
                If Not dokuZeile.update(protokollInfo, True, False, False, False) Then
                    Exit Function
                End If
            End If

            'datei in dokuordner kopieren (und packen)

            serverCopyPfad = getDokuPfadServer(dokuZeile)

            ' In local mode this is the server path itself, so the zip or copy writes straight to
            ' the target. In remote mode it is the file's place under the session temp folder, and
            ' the upload below moves it to the server.
            destDatei = serverToLocalPfad(serverCopyPfad)

            If password <> "" Then
                'packen
                If Not zipDatei(lokaleDatei, destDatei, password, internalFileName) Then
                    Exit Function
                End If
            Else
                'kopieren
                If Not copyFile(lokaleDatei, destDatei, True) Then
                    Exit Function
                End If
            End If

            ' nurFallsNeuer False forces the upload; success means uploadFileSync returned a
            ' non-empty path.
            insertUpdateArchivDokument = (uploadFileSync(destDatei, fortschritt, False) <> "")
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Function

    ''' <summary>
    ''' Laden einer Ordner-Archiv-Zeile in doku-besondere ins client-download-verzeichnis
    ''' </summary>
    ''' <returns>lokalen Pfad zur archiv-datei
    ''' </returns>
    Public Function getArchivDokument(ByVal dokuZeile As ClassObjektRecord, Optional ByVal fortschritt As ClassFortschritt = Nothing) As String
        ' Reverse of insertUpdateArchivDokument. It downloads the server file (only if newer),
        ' then either unzips it with the stored password or copies it into a temp folder named
        ' after IDInstanz. The result is marked read-only and its local path returned; every
        ' failure returns "".
        getArchivDokument = ""
        Dim zipDatei As String = "", quellDatei As String = ""
        Try
            Dim password As String
            Dim serverCopyPfad, clientCopy As String

            'datei in client-downloadordner kopieren (und entpacken)
            serverCopyPfad = getDokuPfadServer(dokuZeile)

            clientCopy = actDokumentenVerwaltung.actApplikation.downloadFileSync(serverCopyPfad, fortschritt, True)

            If clientCopy = "" Then Exit Function

            password = nzStr(dokuZeile.getValue("password"))
            ' One folder per document ID, so repeated calls for the same document reuse it and
            ' overwrite the copy.
            quellDatei = getTempApplOrdner() & "\" & dokuZeile.actIDInstanz

            If Not createOrdner(quellDatei, False) Then Exit Function

            ' Unzipping needs both a stored password and a .zip download; under Option Compare
            ' Text, zip or Zip also match. Example: password "" with a .zip download copies the
            ' zip file unchanged.
            If password <> "" And getExtension(clientCopy) = "ZIP" Then
                'entpacken in
                If Not unzipDatei(clientCopy, quellDatei, konvertString(password), zipDatei, "", True) Then Exit Function
                quellDatei &= "\" & zipDatei
            Else
                quellDatei &= "\" & getName(clientCopy, "\")
                If Not copyFile(clientCopy, quellDatei, True) Then Exit Function
            End If

            setSchreibschutz(quellDatei, True)

            getArchivDokument = quellDatei
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Function

    ''' <summary>
    ''' ObjektRecordSet kann zusätzlich zu appl/system-Feldern nur felder aus GruppenFeld enthalten
    ''' ObjektRecordset auf Basis einer Gruppe bzw. individuellen Feldern
    ''' </summary>
    Public Function loadObjektRecordset(ByVal abfrage As ClassAbfrage, ByVal felder As String, Optional ByVal maxRecords As Integer = 0) As ClassObjektRecordset
        ' getAbfrageDef resolves the definition the query targets, and a missing definition
        ' returns Nothing. Otherwise the query's selection and its full sort order go to
        ' loadRecords.
        loadObjektRecordset = Nothing
        Try
            Dim gruppeDef As ClassObjektDefinition = getAbfrageDef(Me, abfrage)
            If gruppeDef Is Nothing Then Exit Function

            'Loadrecordset
            loadObjektRecordset = loadRecords(gruppeDef, felder, abfrage.actSelektion, abfrage.getFullSortierung(), maxRecords)

        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Function

    ''' <summary>
    ''' Pfad zur Abfrage-Datei wird vom Server gelesen, so dass Schreibschutz bestehen muß
    ''' </summary>
    ''' <param name="datei">Ganzer Pfad(vom server)</param>
    Public Function loadAbfrageServer(ByVal datei As String, Optional ByVal versionMeldung As Boolean = True) As ClassAbfrage
        ' Returns Nothing with a message if the file is missing, and silently if the text is empty
        ' or cannot be parsed. A parsed query then has its selection conditions checked against
        ' its object by checkSelektionEigenschaften.
        loadAbfrageServer = Nothing
        Try
            If Not existDateiServer(datei) Then
                aBMsgBox("Abfrage-Datei {Info1} nicht gefunden", datei, "", "", False, MessageBoxImage.None, False)
                Exit Function
            End If
            Dim para As String = loadTextServer(datei, True)
            If para = "" Then Exit Function
            loadAbfrageServer = loadAbfragePara(actDatenordnerZugriff(), para, datei, versionMeldung)
            If loadAbfrageServer Is Nothing Then Exit Function
            checkSelektionEigenschaften(Me, loadAbfrageServer.actIDObjekt, loadAbfrageServer.actSelektion.actBedingungen)
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Function

    ''' <summary>
    ''' saveAbfragePara fills para by reference. The text is written with kodieren True, matching
    ''' the dekodieren flag used by loadAbfrageServer.
    ''' </summary>
    Public Function saveAbfrageServer(ByVal abfrage As ClassAbfrage, ByVal datei As String) As Boolean
        Dim para As ClassParameter = Nothing
        saveAbfrageServer = False
        Try
            If Not saveAbfragePara(abfrage, para) Then Exit Function
            If Not saveTextServer(datei, para.getParaString, True) Then Exit Function
            saveAbfrageServer = True
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Function

    ''' <summary>
    ''' übergibt, ob neue dokumente als Entwurf angelegt werden sollen
    ''' </summary>
    Public Function getStandardEntwurfStatus() As Boolean
        ' Reads the System/DocumentState option, default no.
        getStandardEntwurfStatus = False
        Try
            getStandardEntwurfStatus = getGlobalDbOption("System", "DocumentState", dbFeldTyp.typJaNein, False)
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Function

    ''' <summary>
    ''' Laden eines SystemDbRecord
    ''' </summary>
    ''' <param name="record">Leeres Record, welches dann geladen wird</param>
    ''' <param name="felder">Felder</param>
    ''' <param name="fortfahrenFallsNichtVorhanden">wenn kein Datensatz gefunden wird, ist true zurückgegeben und record bleibt nothing (wirkung bei success)</param>
    Public Function loadSystemRecord(ByRef record As ClassDbRecord, ByVal tabelle As String, ByVal felder As String, ByVal selektion As String, Optional ByVal sortierung As String = "", Optional ByVal fortfahrenFallsNichtVorhanden As Boolean = False) As Boolean
        ' record is reset to Nothing first, so every failure path leaves it Nothing, and only one
        ' row is requested. Example: with fortfahrenFallsNichtVorhanden True and no matching row
        ' the result is True and record is Nothing; with the default False the same case returns
        ' False.
        loadSystemRecord = False
        Try
            record = Nothing
            Dim recl As ClassDbRecordList = loadSystemRecords(tabelle, felder, selektion, sortierung, 1)
            If recl Is Nothing Then Exit Function
            If recl.Count = 0 Then
                loadSystemRecord = fortfahrenFallsNichtVorhanden
                Exit Function
            End If
            record = recl.getRecord(1)
            loadSystemRecord = True
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Function

    ''' <summary>
    ''' The field expression is aliased to Ergebnis so the value can be read under one fixed name
    ''' whatever the expression is. erg is set to defaultValue first, and loadSystemRecord is told
    ''' to continue when no row is found, so no match returns True with the default in erg.
    ''' </summary>
    Public Function dlookupSelSystem(ByVal tabelle As String, ByVal feld As String, ByVal sel As String, ByRef erg As Object, ByVal defaultValue As Object, Optional ByVal sortierung As String = "") As Boolean
        Dim rec As ClassDbRecord = Nothing
        dlookupSelSystem = False
        Try
            erg = defaultValue
            If Not loadSystemRecord(rec, tabelle, feld & " AS Ergebnis", sel, sortierung, True) Then Exit Function
            If Not rec Is Nothing Then erg = rec.getValue("Ergebnis", True)
            dlookupSelSystem = True
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Function

    ''' <summary>
    ''' Bestimmt, ob ein Feld anzuzeigen ist (zB in Listen bzw. Formular-start)
    ''' Kriterien:
    ''' - Lesender Zugriff ist vorhanden
    ''' - Feld ist nicht Relation auf ein Objekt
    ''' - bedingung.actAnzeigen
    ''' - eigenschaft ist nicht gruppenfeld
    ''' - Feld ist nicht versteckt
    ''' </summary>
    ''' <param name="hideSystemFelder">wenn true, werden zusätzlich noch die CreationDate- bzw change-date und creator bzw changer nicht angezeigt</param>
    Public Function feldAnzeigen(ByVal def As ClassObjektDefinition, ByVal eigenschaft As ClassObjektEigenschaft, ByVal bedingung As ClassBedingung, Optional ByVal gruppenfeld As String = "", Optional ByVal hideSystemFelder As Boolean = False) As Boolean
        ' The read right on the property is checked first. The remaining criteria use
        ' non-short-circuit And, so every term is evaluated and bedingung must not be Nothing.
        ' Example: a non-relation field with actAnzeigen True and actGebundenAn different from
        ' gruppenfeld is shown when hideSystemFelder is False. With hideSystemFelder True it is
        ' hidden only if it is a standard system field.
        feldAnzeigen = False
        Try
            If Not getEigenschaftRecht(def, eigenschaft).getRechtÖffnen Then Exit Function

            feldAnzeigen = Not eigenschaft.actTyp = eigenschaftTyp.Relation _
                    And bedingung.actAnzeigen _
                    And eigenschaft.actGebundenAn <> gruppenfeld _
                    And (Not hideSystemFelder Or Not eigenschaft.actIsStandardSystemFeld)

        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Function

    ''' <summary>
    ''' Bestimmt, ob für ein Relations- und Subcategoriesfeld ein Objekt anzuzeigen ist (zB in Listen bzw. Formular-start)
    ''' </summary>
    Public Function objektAnzeigen(ByVal def As ClassObjektDefinition, ByVal eigenschaft As ClassObjektEigenschaft, bedingung As ClassBedingung) As Boolean
        ' Counterpart of feldAnzeigen for relation properties. The property must be a relation
        ' with a sub-selection and be readable, and its target definition must grant the open
        ' right. A target definition of Nothing returns False.
        Dim unterDef As ClassObjektDefinition
        objektAnzeigen = False
        Try
            If eigenschaft.actTyp <> eigenschaftTyp.Relation Then Exit Function
            If bedingung.actUnterselektion Is Nothing Then Exit Function

            If Not getEigenschaftRecht(def, eigenschaft).getRechtÖffnen Then Exit Function

            unterDef = eigenschaft.getUnterObjektDefinition(Nothing)
            If unterDef Is Nothing Then Exit Function
            objektAnzeigen = getRechtÖffnen(unterDef)
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Function

    ''' <summary>
    ''' Takes the object ID of the main group, the auto-value ID, the bound field and the database
    ''' type from the property, and calls the abstract overload. On an exception the preset value
    ''' False is returned.
    ''' </summary>
    Public Function getNextAutoValue(ByVal eigenschaft As ClassObjektEigenschaft) As Object
        getNextAutoValue = False
        Try
            getNextAutoValue = getNextAutoValue(eigenschaft.actDefHauptgruppe.actIDObjekt, eigenschaft.actIDAutoValue, eigenschaft.actGebundenAn, eigenschaft.actDatentypDb)
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Function

    ''' <summary>
    ''' umwandeln einer collection in liste ();() - klammer als worttrennzeichnen ! Auswertung mittels ModulString.ArrayaufteilenEx möglich
    ''' </summary>
    ''' <param name="col">collection</param>
    Public Function collectionToListeEx(ByVal eigenschaft As ClassObjektEigenschaft, col As Collection, ByVal trennzeichen As String) As String
        ' Each value is formatted for this property by the data-folder access, and the separator
        ' goes only between items. Example: two values formatted as A and B with separator ; give
        ' A;B. A Nothing or empty collection gives "".
        collectionToListeEx = ""
        Try
            If col Is Nothing Then Exit Function
            For Each wert As Object In col
                Dim txt As String = actDatenordnerZugriff.eigenschaftToString(eigenschaft, wert, True, False, Nothing)
                If collectionToListeEx <> "" Then collectionToListeEx &= trennzeichen
                collectionToListeEx &= txt
            Next
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Function

    ''' <summary>
    ''' finden einer temporären Kopie einer Datei im TempbenutzerOrdner
    ''' </summary>
    ''' <param name="datei">Server oder lokaler Pfad</param>
    Public Function getTempEditDatei(ByVal datei As String) As String
        ' Builds only a path. A new GUID-named folder is created under the session temp folder and
        ' the file name from datei is appended, so two edits of files with the same name never
        ' share a folder. The file itself is not copied here.
        getTempEditDatei = ""
        Try
            'lokaler temporärer Ordner
            Dim tmp As String = getTempApplOrdner() & "\" & newGUID()
            'Ordner anlegen
            If Not createOrdner(tmp, False) Then Exit Function

            getTempEditDatei = tmp & "\" & getName(datei, "\")
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Function


    ''' <summary>
    ''' The counter is the global DB option system/counterbill, default 1, read with immerNeuLaden
    ''' True; 0 is returned on an exception.
    ''' </summary>
    Public Function getRechnungsnummer() As Integer
        getRechnungsnummer = 0
        Try
            getRechnungsnummer = nzInt(getGlobalDbOption("system", "counterbill", dbFeldTyp.typGanzeZahl, 1, True))
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Function

    ''' <summary>
    ''' Stores the number after the one passed. Example: getRechnungsnummer returns 7, the caller
    ''' uses 7 and then calls setRechnungsnummer(7), which stores 8.
    ''' </summary>
    Public Sub setRechnungsnummer(ByVal alteRechnungsnummer As Integer)
        Try
            setGlobalDbOption("system", "counterbill", dbFeldTyp.typGanzeZahl, alteRechnungsnummer + 1)
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub


    ''' <summary>
    ''' In local mode the path is returned unchanged. In remote mode the path is made relative,
    ''' either to the deviating archive folder (renamed to Archiv) or to the server data path, and
    ''' then placed under the session temp folder. Paths outside both give a message and "".
    ''' </summary>
    Public Function serverToLocalPfad(datei As String) As String
        serverToLocalPfad = ""
        Try
            If Not actDatenordnerPfad.isRemote Then
                serverToLocalPfad = datei
                Exit Function
            End If
            'server-pfad ist lokal
            Dim archOrdner As String = getAbweichendenArchivHauptordnerx()

            ' String.StartsWith is not affected by Option Compare Text and compares
            ' case-sensitively, so the archive prefix must match in case. Example: archOrdner
            ' D:\Arch (7 characters) and datei D:\Arch\a\b.pdf take Mid from 8, \a\b.pdf, so datei
            ' becomes Archiv\a\b.pdf.
            If archOrdner <> "" AndAlso datei.StartsWith(archOrdner & "\") Then
                datei = "Archiv" & Mid(datei, archOrdner.Length + 1)
            Else
                'nur zulässig, wenn unter datei beginnt
                If Not istUnterordner(datei, actDatenordnerPfad.actPfad) Then
                    aBMsgBox("Die Datei muß sich im Server-Datenordner befinden", "", "", "", False, MessageBoxImage.None, False)
                    Exit Function
                End If

                'kürzen
                datei = Right(datei, Len(datei) - Len(actDatenordnerPfad.actPfad) - 1)
            End If

            ' The mirrored path keeps the relative folder structure below the session temp folder.
            serverToLocalPfad = actDatenordnerZugriff().getTempOrdnerEx() & "\" & datei

        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Function

    ''' <summary>
    ''' Inverse of serverToLocalPfad in remote mode. The path must lie below the session temp
    ''' folder, and the relative rest is re-rooted under the archive folder from
    ''' getArchivHauptordner when it starts with Archiv\, otherwise under the server data path. The
    ''' archive root here comes from the access object, while serverToLocalPfad recognises archive
    ''' files by the Archiv/ArchivOrdner option.
    ''' </summary>
    Public Function localToServerPfad(datei As String) As String
        localToServerPfad = ""
        Try
            If Not actDatenordnerPfad.isRemote Then
                localToServerPfad = datei
                Exit Function
            End If

            Dim tmpOrdner As String = actDatenordnerZugriff().getTempOrdnerEx()

            If Not istUnterordner(datei, tmpOrdner) Then
                aBMsgBox("Die Datei muß sich im lokalen Datenordner befinden", "", "", "", False, MessageBoxImage.None, False)
                Exit Function
            End If

            ' Same cut as in serverToLocalPfad: the length of the temp folder plus one for the
            ' backslash.
            datei = Right(datei, Len(datei) - Len(tmpOrdner) - 1)

            ' Example: Archiv\a\b.pdf takes Mid from 7, \a\b.pdf, which is appended to the archive
            ' main folder. StartsWith is case-sensitive here too.
            If datei.StartsWith("Archiv\") Then
                localToServerPfad = getArchivHauptordner() & Mid(datei, "Archiv".Length + 1)
            Else
                localToServerPfad = actDatenordnerPfad.actPfad & "\" & datei
            End If

        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Function

    ''' <summary>
    ''' Count-Abfrage auf ein Object    
    ''' </summary>
    Public Function getCount(ByVal def As ClassObjektDefinition, ByVal selektion As String, Optional ByVal delAuswahl As ModulObjTypConst.deleteAuswahl = ModulObjTypConst.deleteAuswahl.nurAktive, Optional ByVal countFeld As String = "") As Integer
        ' Inside the function, getCount followed by arguments is a call to an overload, not the
        ' return variable. This one passes def.actIDObjekt to the abstract member.
        getCount = 0
        Try
            getCount = getCount(def.actIDObjekt, selektion, delAuswahl, countFeld)
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Function

    ''' <summary>
    ''' Count-Abfrage auf ein Objekt mittels Object    
    ''' </summary>
    Public Function getCount(ByVal def As ClassObjektDefinition, ByVal selektion As ClassSelektion, Optional ByVal countFeld As String = "") As Integer
        ' getSelektion writes the selection string into sel by reference, and the deletion filter
        ' comes from the selection object rather than a parameter. A failed conversion returns 0.
        Dim sel As String = ""
        getCount = 0
        Try
            If Not getSelektion(Me, def, selektion, sel) Then Exit Function
            getCount = getCount(def, sel, selektion.actDelAuswahl, countFeld)
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Function


    ''' <summary>
    ''' Summierung eines feldes eines Objektes    
    ''' </summary>
    Public Function getSumme(ByVal def As ClassObjektDefinition, ByVal selektion As String, ByVal gebundenAn As String, Optional ByVal delAuswahl As ModulObjTypConst.deleteAuswahl = ModulObjTypConst.deleteAuswahl.nurAktive) As Double
        ' Forwards to the abstract getSumme with def.actIDObjekt; 0 on an exception.
        getSumme = 0
        Try
            getSumme = getSumme(def.actIDObjekt, selektion, gebundenAn, delAuswahl)
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Function

    ''' <summary>
    '''    Summe-Abfrage auf eine Eigenschaft eines Objektes mittels selektion-object    
    ''' </summary>
    Public Function getSumme(ByVal def As ClassObjektDefinition, ByVal selektion As ClassSelektion, ByVal gebundenAn As String) As Double
        ' Same conversion as the ClassSelektion overload of getCount, then the abstract getSumme
        ' with the selection's deletion filter.
        Dim sel As String = ""
        getSumme = 0
        Try
            If Not getSelektion(Me, def, selektion, sel) Then Exit Function
            getSumme = getSumme(def.actIDObjekt, sel, gebundenAn, selektion.actDelAuswahl)
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Function

    ''' <summary>
    ''' Forwards with def.actIDObjekt; False on an exception.
    ''' </summary>
    Public Function datenVorhanden(ByVal def As ClassObjektDefinition, ByVal selektion As String, Optional ByVal delAuswahl As ModulObjTypConst.deleteAuswahl = ModulObjTypConst.deleteAuswahl.nurAktive) As Boolean
        datenVorhanden = False
        Try
            datenVorhanden = datenVorhanden(def.actIDObjekt, selektion, delAuswahl)
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Function

    ''' <summary>
    ''' Forwards to the abstract deleteRecords with def.actIDObjekt.
    ''' </summary>
    Public Function deleteRecordsx(ByVal def As ClassObjektDefinition, ByVal selektion As String, Optional ByVal nichtInPapierkorb As Boolean = False, Optional ByVal maxDatensätze As Integer = 0) As Boolean
        deleteRecordsx = False
        Try
            deleteRecordsx = deleteRecords(def.actIDObjekt, selektion, nichtInPapierkorb, maxDatensätze)
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Function

    ''' <summary>
    ''' Converts the selection object to a string and passes its deletion filter and the search
    ''' values on to the string overload below.
    ''' </summary>
    Public Function loadRecords(def As ClassObjektDefinition, felder As String, selektion As ClassSelektion, Optional sortierung As String = "", Optional maxRecords As Integer = 0, Optional inclKlartext As Boolean = True, Optional suchWerte As Collection = Nothing) As ClassObjektRecordset
        Dim sel As String = ""
        loadRecords = Nothing
        Try
            If Not getSelektion(Me, def, selektion, sel) Then Exit Function
            loadRecords = loadRecords(def, felder, sel, sortierung, maxRecords, inclKlartext, selektion.actDelAuswahl, suchWerte)
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Function


    ''' <summary>
    ''' ObjektRecordSet laden auf Basis einer Gruppe bzw. individuellen Feldern
    ''' Bei NurLesen sind Felder unbeachtlich
    ''' </summary>
    Public Function loadRecords(def As ClassObjektDefinition, felder As String, selektion As String, Optional sortierung As String = "", Optional maxRecords As Integer = 0, Optional inclKlartext As Boolean = True, Optional delAuswahl As ModulObjTypConst.deleteAuswahl = ModulObjTypConst.deleteAuswahl.nurAktive, Optional suchWerte As Collection = Nothing, Optional fortschrittVolltextsuche As ClassFortschritt = Nothing) As ClassObjektRecordset
        loadRecords = Nothing
        Try
            ' An empty field list is refused with a message and Nothing.
            If felder = "" Then aBMsgBox("Erwarte Feldliste", "", "", "", False, MessageBoxImage.None, False) : Exit Function

            'Rechte prüfen
            If Not def.actIsGroup AndAlso Not getRechtÖffnen(def) Then
                loadRecords = New ClassObjektRecordset(Me, def, New ClassDbRecordList)
                Exit Function
            End If

            'Sortierung
            If sortierung = "" Then
                sortierung = def.actSortierung
                If def.actGruppeFeld <> "" Then
                    If sortierung <> "" Then sortierung = "," & sortierung
                    sortierung = def.actGruppeFeld & sortierung
                End If
            End If

            Dim rdl As ClassDbRecordList
            ' Without search values the plain abstract loadRecords is used. With them the
            ' full-text variant is used, which also receives the progress object.
            If suchWerte Is Nothing Then
                rdl = loadRecords(def.actIDObjekt, felder, selektion, sortierung, maxRecords, inclKlartext, delAuswahl)
            Else
                rdl = loadRecordsVolltextSuche(def.actIDObjekt, suchWerte, felder, selektion, sortierung, maxRecords, inclKlartext, delAuswahl, fortschrittVolltextsuche)
            End If

            ' A Nothing list from the implementation is passed on as Nothing.
            If rdl Is Nothing Then Exit Function
            loadRecords = New ClassObjektRecordset(Me, def, rdl)
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Function

    ''' <summary>
    ''' Objekekte als Kurzinfo laden
    ''' </summary>
    Public Function loadKurzinfos(ByVal def As ClassObjektDefinition, ByVal selektion As String, Optional ByVal maxRecords As Integer = 0, Optional ByVal delAuswahl As ModulObjTypConst.deleteAuswahl = ModulObjTypConst.deleteAuswahl.nurAktive) As ClassDbRecordList
        ' Always requests without list columns.
        loadKurzinfos = Nothing
        Try
            loadKurzinfos = loadKurzinfos(def.actIDObjekt, selektion, maxRecords, False, delAuswahl)
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Function


    ''' <summary>
    ''' Laden eines Datensatzes 
    ''' </summary>
    ''' <param name="IDInstanz">Wenn ungleich Nothing, IDinstanz </param>
    Public Function loadRecord(ByRef record As ClassObjektRecord, def As ClassObjektDefinition, felder As String, IDInstanz As String, Optional klartext As Boolean = False, Optional ByVal delAuswahl As ModulObjTypConst.deleteAuswahl = ModulObjTypConst.deleteAuswahl.nurAktive) As Boolean
        ' The ID becomes a system_ID equality condition with single quotes doubled, so a'b becomes
        ' system_ID='a''b', and an empty ID returns False. A True result can still leave record
        ' Nothing when the loaded row is flagged as new.
        Dim sel As String
        loadRecord = False
        Try
            If IDInstanz = "" Then Exit Function

            sel = "system_ID='" & IDInstanz.Replace("'", "''") & "'"

            If Not loadRecordSel(record, def, felder, sel, "", klartext, delAuswahl, False) Then Exit Function

            loadRecord = True
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Function

    ''' <summary>
    ''' unabhängig von onlyInListe 
    ''' Laden eines Datensatzes bei onlyInListe - dies bedeutet, dass (bei Auswahlen von Dokuvorlagen, User, Mitarbeiter....) gesperrte rekords nciht geladen werden können
    ''' </summary>
    ''' <param name="checkExist">Bleibt record nothing, ist aber liEndOfLoad bei success</param>
    ''' <param name="IDInstanz">Rückgabe bei Error nothing</param>
    Public Function loadRecordSel(ByRef record As ClassObjektRecord, ByVal def As ClassObjektDefinition, ByVal felder As String, ByVal sel As String, Optional ByVal sortierung As String = "", Optional ByVal klartext As Boolean = False, Optional ByVal delAuswahl As ModulObjTypConst.deleteAuswahl = ModulObjTypConst.deleteAuswahl.nurAktive, Optional checkExist As Boolean = False, Optional ByRef IDInstanz As String = "") As Boolean
        ' Wraps the abstract loadRecordSel. It checks the open right, loads the raw record, and
        ' rebuilds a ClassObjektRecord with the definition named in the row itself. record is
        ' reset to Nothing first so every failure path leaves it Nothing.
        Dim recDelegate As ClassDbRecord
        Dim idObjekt As String
        loadRecordSel = False
        Try
            record = Nothing

            ' With checkExist the open right is not checked, so an existence check works even for
            ' objects the user may not open.
            If Not checkExist Then
                If Not def.actIsGroup AndAlso Not getRechtÖffnen(def) Then Exit Function
            End If

            recDelegate = loadRecordSel(def.actIDObjekt, felder, sel, sortierung, klartext, delAuswahl, checkExist)
            If recDelegate Is Nothing Then Exit Function

            'IDInstanz
            IDInstanz = nzStr(recDelegate.getValue("system_ID", False))

            ' IDInstanz has already been read from the raw record when this branch runs. A raw
            ' record flagged new means no matching row; record stays Nothing and the call still
            ' succeeds.
            If recDelegate.actIstNeu Then
                record = Nothing
            Else
                'aus "schlechter realisation" rauskriegen def
                idObjekt = nzStr(recDelegate.getValue("system_idObject", True))
                ' The definition is re-read from the row's system_idObject, so the returned record
                ' carries the definition of the stored object, which can differ from the def
                ' passed in. An unknown object ID fails with record Nothing.
                def = getObjektDefinition(idObjekt)
                If def Is Nothing Then Exit Function
                'def muß lesbar sein (-> aktueller zugriff)
                record = New ClassObjektRecord(Me, def, IDInstanz, recDelegate)
            End If
            loadRecordSel = True
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Function


    ''' <summary>
    ''' DLookup Funktion für Server-Objekte auf Basis der Selektion
    ''' </summary>
    Public Function dlookupSel(ByVal def As ClassObjektDefinition, ByVal gebundenAn As String, ByVal selektion As ClassSelektion, ByRef ergValue As Object, Optional ByRef ergText As Object = Nothing, Optional ByVal sortierung As String = "") As Boolean
        ' Converts the selection object to a string and forwards it with the selection's deletion
        ' filter.
        Dim sel As String = ""
        dlookupSel = False
        Try
            If Not getSelektion(Me, def, selektion, sel) Then Exit Function
            dlookupSel = dlookupSel(def, gebundenAn, sel, ergValue, ergText, sortierung, selektion.actDelAuswahl)
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Function


    ''' <summary>
    ''' DLookup Funktion für Server-Objekte
    ''' </summary>
    Public Function dlookupSel(ByVal def As ClassObjektDefinition, ByVal gebundenAn As String, ByVal selektion As String, ByRef ergValue As Object, Optional ByRef ergText As Object = Nothing, Optional ByVal sortierung As String = "", Optional ByVal delAuswahl As ModulObjTypConst.deleteAuswahl = ModulObjTypConst.deleteAuswahl.nurAktive) As Boolean
        ' Looks up one property value, and optionally its display text, from the first row
        ' matching the selection. An unknown gebundenAn returns False without touching the output
        ' arguments.
        Dim rec As ClassObjektRecord = Nothing
        dlookupSel = False
        Try
            '             randnotiz: immer Records auslesen
            '                       möglichst wenig Felder - wenn mögl. nur Text-feld!

            'eigenschaft laden
            Dim eigenschaft As ClassObjektEigenschaft = def.findEigenschaft(gebundenAn, True)

            If eigenschaft Is Nothing Then Exit Function

            ' Whether text is fetched depends on what the caller passed for ergText: an omitted
            ' argument is Nothing and gets no text, while any non-Nothing object requests it.
            ' ergText is then overwritten with "" and ergValue with initData of the user datatype;
            ' both remain when no row matches, and the function still returns True.
            Dim inclKlartext As Boolean = Not ergText Is Nothing
            ergValue = initData(eigenschaft.actDatentypUser)
            ergText = ""
            ' Only the looked-up field is requested.
            If Not loadRecordSel(rec, def, gebundenAn, selektion, sortierung, inclKlartext, delAuswahl) Then Exit Function

            If Not rec Is Nothing Then
                ergValue = rec.getValue(gebundenAn)
                If inclKlartext Then ergText = rec.getText(gebundenAn, False)
            End If

            dlookupSel = True
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Function


    Public Function dlookup(ByVal def As ClassObjektDefinition, ByVal gebundenAn As String, ByVal IDInstanz As String, ByRef ergValue As Object, ByRef ergText As Object) As Boolean
        Dim sel As String = ""
        dlookup = False
        Try
            ' An empty ID counts as success without touching ergValue or ergText, so they keep
            ' whatever the caller put there.
            If IDInstanz = "" Then dlookup = True : Exit Function
            sel = "system_ID='" & IDInstanz.Replace("'", "''") & "'"
            dlookup = dlookupSel(def, gebundenAn, sel, ergValue, ergText)
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Function

    ''' <summary>
    ''' sperrung von datensätzen
    ''' </summary>
    Public Function lockRecord(ByVal def As ClassObjektDefinition, ByVal IDInstanz As String, lockID As String, ByRef lockInfo As String) As typEditStatus
        ' Forwards with def.actIDObjekt; lockInfo is passed on by reference.
        lockRecord = False
        Try
            lockRecord = lockRecord(def.actIDObjekt, IDInstanz, lockID, lockInfo)
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Function

    ''' <summary>
    ''' sperrung von datensätzen
    ''' </summary>
    Public Function unlockRecord(ByVal def As ClassObjektDefinition, ByVal IDInstanz As String) As Boolean
        ' Forwards with def.actIDObjekt; False on an exception.
        unlockRecord = False
        Try
            unlockRecord = unlockRecord(def.actIDObjekt, IDInstanz)
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Function

    ''' <summary>
    ''' bestimmung der selektion - feldliste, die anzuzeigen sind (zB in Listen bzw. Formular-start)
    ''' </summary>
    ''' <param name="gruppenfeld">feld nicht anzeigen</param>
    Public Function getSelektionFelder(ByVal def As ClassObjektDefinition, ByVal selektion As ClassBedingungen, ByVal gruppenFeld As String) As String
        ' Walks the condition collection from index 1 and joins with commas the bound field of
        ' each condition whose property resolves and passes feldAnzeigen with hideSystemFelder
        ' off. Example: conditions on A, B and C where B is not shown give A,C.
        getSelektionFelder = ""
        Try
            Dim bedingung As ClassBedingung
            Dim eigenschaft As ClassObjektEigenschaft
            For i As Integer = 1 To selektion.actBedingungen.Count
                bedingung = selektion.actBedingungen(i)
                eigenschaft = getBedingungEigenschaft(def, bedingung)
                If Not eigenschaft Is Nothing AndAlso feldAnzeigen(def, eigenschaft, bedingung, gruppenFeld) Then
                    If getSelektionFelder <> "" Then getSelektionFelder &= ","
                    getSelektionFelder &= bedingung.actGebundenAn
                End If
            Next
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Function

    ''' <summary>
    ''' Prüfen, ob weitere einfügen gestattet sind (Limitformular, Demo-Version) - um eine Objektart wird geprüft
    ''' </summary>
    Public Function checkLimitInsert(ByVal checkDef As ClassObjektDefinition) As Boolean
        ' Decides whether one more insert is allowed. An original license without a limited object
        ' always allows it. An original license with a limited object counts rows of that object,
        ' but only for definitions derived from it. A demo license counts rows of the inserted
        ' object's main group. Both limited modes compare against actLimitedCount.
        Dim count As Integer, limitDef As ClassObjektDefinition, limit As Integer, bezeichnung As String, checkObjekt As ClassObjektDefinition
        checkLimitInsert = False
        Try
            limit = actLizenzLimitedCount() 'actLizenz.actLimitedCount
            If actLizenzOriginal() Then
                'Limited-Version
                If actLizenzLimitedObject() = "" Then
                    checkLimitInsert = True
                    Exit Function
                Else
                    limitDef = getObjektDefinition(actLizenzLimitedObject(), True)

                    ' An unknown limit object refuses the insert, and getObjektDefinition is asked
                    ' to report it.
                    If limitDef Is Nothing Then Exit Function
                    'Prüfung kann nur angestoßen durch Kontaktobjekt erfolgen (oder deren Abkömmlingen)
                    If Not checkDef.istAbleitung(limitDef) Then
                        checkLimitInsert = True
                        Exit Function
                    End If

                    bezeichnung = "Limited-Version"
                    checkObjekt = limitDef
                End If
            Else
                'DemoVersion
                bezeichnung = "Demo-Version"
                ' In demo mode the count is taken on the main group of the object being inserted.
                checkObjekt = checkDef.actHauptGruppe
            End If

            ' Empty selection and the default delete filter nurAktive.
            count = getCount(checkObjekt, "")

            ' Example: limit 50 with 49 rows allows the insert; 50 rows refuses it and shows the
            ' message with bezeichnung, the limit and the object's name.
            checkLimitInsert = (limit > count)

            If Not checkLimitInsert Then
                aBMsgBox("Einfügen nicht möglich. In der {Info1} sind nur {Info2} {Info3} erlaubt.", bezeichnung, nzStr(limit), checkObjekt.actBezeichnung, False, MessageBoxImage.None, False)
            End If
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Function

    ''' <summary>
    ''' Erstellen neuer Abfrage mit Eigenschafts-Definition
    ''' </summary>
    Public Function newAbfrage(ByVal def As ClassObjektDefinition, ByVal typ As ClassAbfrage.abfrageTyp, ByVal auswahl As ClassAbfrage.abfrageAuswahl, Optional ByVal userEigenschaften As Collection = Nothing, Optional ByVal grundSelektion As String = "", Optional delAuswahl As ModulObjTypConst.deleteAuswahl = ModulObjTypConst.deleteAuswahl.nurAktive) As ClassAbfrage
        ' Creates a query for the definition and adds one displayed condition per chosen property.
        ' The definition's sort becomes the query sort only if it is valid, otherwise it is kept
        ' as verdichtung.
        Dim eigenschaften As Collection = Nothing, hE As Collection
        newAbfrage = Nothing
        Try
            Dim bedingung As ClassBedingung, sortierung As String, verdichtung As String
            Dim abfrage As ClassAbfrage
            ' If the definition's sort names a field that does not exist, the sort string is kept
            ' as verdichtung with an empty sort. Otherwise it becomes the sort and verdichtung
            ' stays empty.
            If Not checkSortierung(def) Then
                sortierung = ""
                verdichtung = def.actSortierung
            Else
                sortierung = def.actSortierung
                verdichtung = ""
            End If

            'abfrage anlegen inkl sortierung übernehmen
            abfrage = New ClassAbfrage(def.actIDObjekt, def.actGruppeFeld, sortierung, def.actBezeichnung, typ, grundSelektion, delAuswahl, verdichtung)

            'selektion auf basis auswahl anlegen
            Select Case auswahl
                ' The property list depends on auswahl: the caller's collection, the form
                ' properties or the list properties. A Nothing list returns Nothing.
                Case ClassAbfrage.abfrageAuswahl.NurListe, _
                    ClassAbfrage.abfrageAuswahl.NurFormular, _
                    ClassAbfrage.abfrageAuswahl.UserDefiniert
                    Select Case auswahl
                        Case ClassAbfrage.abfrageAuswahl.UserDefiniert
                            eigenschaften = userEigenschaften
                        Case ClassAbfrage.abfrageAuswahl.NurFormular
                            eigenschaften = def.getFormularEigenschaften
                        Case ClassAbfrage.abfrageAuswahl.NurListe
                            eigenschaften = def.getListeEigenschaften
                    End Select

                    If eigenschaften Is Nothing Then Exit Function

                    For Each eigenschaft As ClassObjektEigenschaft In eigenschaften
                        bedingung = New ClassBedingung(eigenschaft.actGebundenAn)
                        bedingung.actAnzeigen = True
                        abfrage.actSelektion.actBedingungen.addBedingung(bedingung, 0)
                    Next


                ' From the default properties, relations are skipped. Alle takes the rest,
                ' NurKurzinfo only those with actFlagKurzinfo. An auswahl value outside the
                ' handled cases yields the query with no conditions.
                Case ClassAbfrage.abfrageAuswahl.NurKurzinfo, _
                        ClassAbfrage.abfrageAuswahl.Alle
                    hE = def.getDefaultEigenschaften
                    If hE Is Nothing Then Exit Function

                    For Each eigenschaft As ClassObjektEigenschaft In hE
                        If eigenschaft.actTyp <> eigenschaftTyp.Relation AndAlso _
                            (auswahl = ClassAbfrage.abfrageAuswahl.Alle Or eigenschaft.actFlagKurzinfo) Then
                            bedingung = New ClassBedingung(eigenschaft.actGebundenAn)
                            bedingung.actAnzeigen = True
                            abfrage.actSelektion.actBedingungen.addBedingung(bedingung, 0)
                        End If
                    Next
            End Select

            newAbfrage = abfrage
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Function


    ''' <summary>
    ''' Grundwert: true
    ''' prüfen, ob sortierung nur farbänderungen der objektliste ist, gültige eigenschaften aufweist bzw ob überhaupt sortierung angegeben ist:
    ''' Kriterien für nicht true:
    ''' - eigenschaft nicht vorhanden
    ''' </summary>
    Private Function checkSortierung(ByVal def As ClassObjektDefinition) As Boolean
        ' Splits the sort string and returns True only if every field in it exists on the
        ' definition. A missing field or any exception returns False. Example: Name,Ort where Ort
        ' does not exist gives False.
        checkSortierung = False
        Try
            'sortierung zerlegen
            Dim col As Collection = stringToSortList(def.actSortierung)

            For Each feld As ClassOrderByFeld In col
                If Not def.existFeld(feld.actFeld) Then Exit Function
            Next

            checkSortierung = True
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Function


    ''' <summary>
    ''' Returns the macro files for an object, or for the Makros root when def is Nothing. The list
    ''' is built from the server listing on the first call per object ID and then served from
    ''' actMakros.
    ''' </summary>
    Public Function getMakros(ByVal def As ClassObjektDefinition) As Collection
        getMakros = Nothing
        Try
            'freigeschaltete Makros laden zu dieser Abfrage
            Dim newMakro As String
            Dim fullPath As String
            ' The lock makes concurrent callers build the list for a key only once; the check in
            ' findMakros and the Add below happen under the same lock.
            SyncLock actMakros
                Dim IDObj As String
                Dim hauptOrdner As String
                Dim makros As Collection
                If def Is Nothing Then IDObj = "" Else IDObj = def.actIDObjekt
                makros = findMakros(IDObj)
                If makros Is Nothing Then
                    makros = New Collection
                    ' Macros live under the access data folder, not under the access main folder
                    ' that the path helpers use.
                    hauptOrdner = actDatenordnerZugriff.actDatenOrdner & "\Makros"
                    If IDObj <> "" Then
                        hauptOrdner &= "\" & IDObj
                    End If
                    fullPath = hauptOrdner & "\*.*"
                    Dim col As Collection = getDateiListServer(fullPath)
                    If col IsNot Nothing Then
                        For Each datei As String In col
                            newMakro = hauptOrdner & "\" & datei
                            ' Select Case follows Option Compare Text, so ABM and ABS match too.
                            ' An .abm file is listed only when no .abs with the same base name
                            ' exists, and an .abs file always. Example: x.abm, x.abs and y.abm
                            ' give x.abs and y.abm.
                            Select Case getExtension(datei)
                                Case "abm"
                                    'Makro nur anzeigen, wenn schon gespeichert (Makro-Var-Datei existiert)
                                    If Not existDateiServer(cutExtension(newMakro) & ".abs") Then
                                        makros.Add(newMakro)
                                    End If
                                Case "abs"
                                    makros.Add(newMakro)
                            End Select
                        Next
                    End If
                    ' The collection is cached even when it is empty or the listing returned
                    ' Nothing, so this instance does not see files added later. Each call for the
                    ' key returns the same Collection object.
                    actMakros.Add(makros, IDObj)
                End If
                getMakros = makros
            End SyncLock
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Function

    ''' <summary>
    ''' Cache lookup by object ID, returning Nothing when the key is absent; getMakros calls it
    ''' inside its SyncLock.
    ''' </summary>
    Private Function findMakros(IDObjekt As String) As Collection
        findMakros = Nothing
        Try
            If actMakros.Contains(IDObjekt) Then findMakros = actMakros.Item(IDObjekt)
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Function

End Class
