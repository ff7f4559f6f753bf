' Implements the application's data, file and user operations by direct local calls instead of any
' transfer, so each override forwards to one of three kinds of target: a file helper of the same
' name without the Server suffix, an Ex helper that receives the current
' ClassDatenordnerBenutzerServer as its first argument, or a routine working on the database
' interface of the data-folder access object. The constructor must run first, because it hands the
' user object and licence to the base class, and every later call reads them back through
' actDatenordnerBenutzerServer and getDatenordnerZugriffServer. The file transfer methods move
' nothing: a download only checks that the path exists and returns it, and an upload returns its
' input. Login replaces the user stored on the user object, and getUserInfo reads it from there.
Imports elteTra

Public Class ClassApplikationServer
    Inherits ClassApplikation

    ''' <summary>
    ''' Builds the base-class data folder path from the data folder currently open on the user's
    ''' access object, so the path and the user's access object point at the same folder from the
    ''' start.
    ''' </summary>
    Sub New(datenordnerBenutzer As ClassDatenordnerBenutzerServer, lizenz As ClassLizenz)
        MyBase.New(New ClassDatenOrdnerPfad(datenordnerBenutzer.actDatenordnerZugriff.actDatenOrdner), datenordnerBenutzer, lizenz)
    End Sub

    ''' <summary>
    ''' Depends on the access object held by the base class being a ClassDatenordnerZugriffServer;
    ''' the implicit conversion on return throws InvalidCastException at run time if it is some
    ''' other type.
    ''' </summary>
    Function getDatenordnerZugriffServer() As ClassDatenordnerZugriffServer
        Return actDatenordnerZugriff()
    End Function
    ''' <summary>
    ''' Hands back the user object given to the constructor, typed for server use; almost every Ex
    ''' helper below receives it as its first argument.
    ''' </summary>
    Function actDatenordnerBenutzerServer() As ClassDatenordnerBenutzerServer
        Return actDatenordnerBenutzer
    End Function
    ''' <summary>
    ''' Gives the raw database interface of the access object, the same one that user, lock and
    ''' archive routines in this class are called with.
    ''' </summary>
    Function getDbDirekt() As ClassDatenbank
        Return getDatenordnerZugriffServer().actDbInterface
    End Function
    Overrides Function existDateiServer(datei As String) As Boolean
        Return existDatei(datei)
    End Function
    Overrides Function getFileInfoServer(datei As String) As ClassFileInfo
        Return getFileInfo(datei)
    End Function
    ''' <summary>
    ''' Both optional values pass through unchanged, so an omitted maxRecords arrives at the helper
    ''' as 0 and delAuswahl as nurAktive.
    ''' </summary>
    Overrides Function loadRecordsKurzinfo(IDObjekt As String, gruppenFeld As String, selektion As String, sortierung As String,
                                           Optional maxRecords As Integer = 0, Optional inclKlartext As Boolean = False,
                                  Optional delAuswahl As deleteAuswahl = deleteAuswahl.nurAktive) As ClassDbRecordList
        Return loadRecordsKurzinfoEx(actDatenordnerBenutzerServer(), IDObjekt, gruppenFeld, selektion, sortierung, maxRecords, inclKlartext, delAuswahl)
    End Function
    Overrides Function datenSicherung(backupPfad As String, fortschritt As ClassFortschritt) As Boolean
        Return datenSicherungEx(actDatenordnerBenutzerServer(), backupPfad, fortschritt)
    End Function
    ''' <summary>
    ''' Takes the database interface and archive folder from the same access object so compression
    ''' works on one consistent data folder; the three Nothing arguments are passed as they stand.
    ''' </summary>
    Overrides Function archivKomprimieren(fortschritt As ClassFortschritt) As Boolean
        With getDatenordnerZugriffServer()
            Return serverArchivKomprimieren(.actDbInterface, .getArchivOrdnerx(), Nothing, Nothing, Nothing, fortschritt)
        End With
    End Function
    Overrides Function copyFileServer(von As String, nach As String, überschreiben As Boolean) As Boolean
        Return copyFile(von, nach, überschreiben)
    End Function
    Overrides Function copyRecord(IDObjekt As String, IDInstanz As String, inclRelationen As Boolean) As String
        Return copyRecordEx(actDatenordnerBenutzerServer(), IDObjekt, IDInstanz, inclRelationen)
    End Function
    Overrides Function createOrdnerServer(ordner As String, Optional inclVäter As Boolean = False) As Boolean
        Return createOrdner(ordner, inclVäter)
    End Function
    ''' <summary>
    ''' Works on the whole database interface rather than on the user object, so it is not tied to
    ''' the records of the logged-in user.
    ''' </summary>
    Overrides Function datensatzSperrungenAufheben(fortschritt As ClassFortschritt) As Boolean
        Return serverDatensatzSperrungenAufheben(getDatenordnerZugriffServer().actDbInterface, fortschritt)
    End Function
    Overrides Function datenVorhanden(IDObjekt As String, selektion As String, Optional delAuswahl As deleteAuswahl = deleteAuswahl.nurAktive) As Boolean
        Return datenVorhandenEx(actDatenordnerBenutzerServer(), IDObjekt, selektion, delAuswahl)
    End Function
    Overrides Function deleteFileServer(datei As String, Optional inclMeldung As Boolean = True, Optional inclSchreibschutz As Boolean = False) As Boolean
        Return deleteFile(datei, inclMeldung, inclSchreibschutz)
    End Function
    Overrides Function deleteOrdnerServer(ordner As String, Optional inclMeldung As Boolean = True) As Boolean
        Return deleteOrdner(ordner, inclMeldung)
    End Function
    ''' <summary>
    ''' An Integer default of Nothing is 0 in Visual Basic, so an omitted maxDatensätze arrives at
    ''' deleteRecordsEx2 as 0; the two False arguments are fixed and cannot be chosen by callers.
    ''' </summary>
    Overrides Function deleteRecords(IDObjekt As String, selektion As String, Optional nichtInPapierkorb As Boolean = False, Optional maxDatensätze As Integer = Nothing) As Boolean
        Return actDatenordnerBenutzerServer().deleteRecordsEx2(IDObjekt, selektion, nichtInPapierkorb, False, maxDatensätze, False)
    End Function
    ''' <summary>
    ''' Nothing is copied and fortschritt and nurFallsNeuer are ignored: the result is the same path
    ''' when the file exists, and an empty string when it is missing or when the existence check
    ''' throws, in which case the error is shown first.
    ''' </summary>
    Overrides Function downloadFileSync(vonServer As String, Optional fortschritt As ClassFortschritt = Nothing, Optional nurFallsNeuer As Boolean = True) As String
        Dim datei As String = ""
        Try
            If existDatei(vonServer) Then datei = vonServer
        Catch ex As Exception
            showError(ex)
        End Try

        Return datei
    End Function
    ''' <summary>
    ''' Only checks that the file is present in the install folder, joined with a backslash; for
    ''' example an install path of C:\Prog and the name a.txt are checked as C:\Prog\a.txt.
    ''' </summary>
    Overrides Function downloadAusProgrammOrdner(dateiName As String) As Boolean
        Return existDatei(installPfad() & "\" & dateiName)
    End Function
    Overrides Function existOrdnerServer(ordner As String) As Boolean
        Return existOrdner(ordner)
    End Function
    Overrides Function getCount(IDObjekt As String, selektion As String, Optional delAuswahl As deleteAuswahl = deleteAuswahl.nurAktive, Optional countFeld As String = "") As Integer
        Return actDatenordnerBenutzerServer().getCountEx(IDObjekt, selektion, delAuswahl, countFeld)
    End Function
    Overrides Function getDateiListServer(suchPfad As String, Optional ausschlussDateiEndungen As String = "") As Collection
        Return getDateiList(suchPfad, ausschlussDateiEndungen)
    End Function
    Overrides Function getFreieDbFelder(IDObjekt As String, inklNotUserDefineableFields As Boolean) As ClassDbRecordList
        Return getFreieDbFelderEx(actDatenordnerBenutzerServer(), IDObjekt, inklNotUserDefineableFields)
    End Function
    ''' <summary>
    ''' Rights are looked up in the data folder's database for the base class's current user, so the
    ''' answer depends on who is logged in.
    ''' </summary>
    Overrides Function getModulRecht(IDModul As Integer) As Boolean
        Return doGetModulRecht(getDatenordnerZugriffServer().actDbInterface, actBenutzer(), IDModul)
    End Function
    Overrides Function getNextAutoValue(IDObjekt As String, IDAutoValue As String, gebundenAn As String, datentypDb As ModulDatentypen.dbFeldTyp) As String
        Return getNextAutoValueEx(actDatenordnerBenutzerServer(), IDObjekt, IDAutoValue, gebundenAn, datentypDb)
    End Function
    Overrides Function getDefRechtAbwBenutzer(IDObjekt As String, IDBenutzer As String) As ClassDbRecord
        Return getDefRechtAbwBenutzerEx(actDatenordnerBenutzerServer(), IDObjekt, IDBenutzer)
    End Function

    Overrides Function getSubdirListServerX(verzeichnis As String, Optional ausschlussDateiEndungen As String = "") As Collection
        Return getSubdirListX(verzeichnis, ausschlussDateiEndungen)
    End Function
    ''' <summary>
    ''' The helper expects gebundenAn before selektion, so the two are swapped relative to this
    ''' signature; keep that order if either side changes.
    ''' </summary>
    Overrides Function getSumme(IDObjekt As String, selektion As String, gebundenAn As String, Optional delAuswahl As deleteAuswahl = deleteAuswahl.nurAktive) As Double
        Return getSummeEx(actDatenordnerBenutzerServer(), IDObjekt, gebundenAn, selektion, delAuswahl)
    End Function
    Overrides Function initNewDatabase(newDatenbankZusatz As String, unterOrdner As String, saveAnmeldung As Boolean, resetBackup As Boolean, zielOrdnerLöschen As Boolean, fortschritt As ClassFortschritt, inklMasken As Boolean, Optional copyObjects As Collection = Nothing) As Boolean
        Return initNewDatabaseEx(actDatenordnerBenutzerServer(), newDatenbankZusatz, unterOrdner, saveAnmeldung, resetBackup, zielOrdnerLöschen, fortschritt, inklMasken, copyObjects)
    End Function
    Overrides Function insertDokument(initDokuZeile As ClassDbRecord, endung As String, kennwort As String) As String
        Return insertDokumentEx(actDatenordnerBenutzerServer(), initDokuZeile, endung, kennwort)
    End Function
    Overrides Function loadKurzinfos(IDObjekt As String, selektion As String, Optional maxRecords As Integer = 0, Optional inclListenSpalten As Boolean = False, Optional delAuswahl As deleteAuswahl = deleteAuswahl.nurAktive) As ClassDbRecordList
        Return loadKurzinfosEx(actDatenordnerBenutzerServer(), IDObjekt, selektion, maxRecords, inclListenSpalten, delAuswahl)
    End Function
    ''' <summary>
    ''' The helper takes suchWerte before IDObjekt, the reverse of this signature's order.
    ''' </summary>
    Overrides Function loadRecordsVolltextSuche(IDObjekt As String, suchWerte As Collection, felder As String, selektion As String, sortierung As String, Optional maxRecords As Integer = 0, Optional inclKlartext As Boolean = False, Optional delAuswahl As deleteAuswahl = deleteAuswahl.nurAktive, Optional fortschritt As ClassFortschritt = Nothing) As ClassDbRecordList
        Return loadRecordsVolltextSucheEx(actDatenordnerBenutzerServer(), suchWerte, IDObjekt, felder, selektion, sortierung, maxRecords, inclKlartext, delAuswahl, fortschritt)
    End Function

    ''' <summary>
    ''' Reads from the program database instead of the data folder, and its loadRecords takes
    ''' selektion before felder, so those two swap places here.
    ''' </summary>
    Overrides Function loadSystemRecords(tabelle As String, felder As String, selektion As String, sortierung As String, Optional maxRecords As Integer = 0) As ClassDbRecordList
        Return actProgrammDatenbank.actPrgDbInterface.loadRecords(tabelle, selektion, felder, sortierung, maxRecords)
    End Function
    Overrides Function loadTextServer(datei As String, Optional dekodieren As Boolean = False) As String
        Return loadText(datei, dekodieren)
    End Function
    ''' <summary>
    ''' The trash is emptied across the database, the application list and the archive folder of one
    ''' access object, up to bisDatum.
    ''' </summary>
    Overrides Function papierkorbLöschen(bisDatum As Date, fortschritt As ClassFortschritt) As Boolean
        Dim res As Boolean
        With getDatenordnerZugriffServer()
            res = serverPapierkorbLoeschen(.actDbInterface, .actApplDef.actApplListe, .getArchivOrdnerx(), bisDatum, fortschritt)
        End With
        Return res
    End Function
    Overrides Function renameFileServer(von As String, nach As String, Optional inclMeldung As Boolean = True) As Boolean
        Return renameFile(von, nach, inclMeldung)
    End Function
    ''' <summary>
    ''' The last two arguments to saveRecordEx are fixed as False and True, so callers can set only
    ''' the change-user and learning-list options.
    ''' </summary>
    Overrides Function saveRecord(record As ClassDbRecord, IDObjekt As String, Optional updateChangeBenutzer As Boolean = True, Optional updateLernfähigeListen As Boolean = False) As Boolean
        Return actDatenordnerBenutzerServer().saveRecordEx(record, IDObjekt, updateChangeBenutzer, updateLernfähigeListen, False, True)
    End Function
    Overrides Function saveTextServer(datei As String, text As String, Optional kodieren As Boolean = False) As Boolean
        Return saveText(datei, text, kodieren)
    End Function
    Overrides Function setSchreibschutzServer(datei As String, schreibschutz As Boolean) As Boolean
        Return setSchreibschutz(datei, schreibschutz)
    End Function
    Overrides Function syncRecord(record As ClassDbRecord, IDObjekt As String, löschungÜbertragen As Boolean,
                                  änderungsDatumBeibehalten As Boolean, newIDAbgleich As String, returnChangedRecord As Boolean,
                                  abDatum As Date?, recordVollständig As Boolean) As ClassDbRecord
        Return syncRecordEx(actDatenordnerBenutzerServer(), record, IDObjekt, löschungÜbertragen, änderungsDatumBeibehalten, newIDAbgleich, returnChangedRecord, abDatum, recordVollständig)
    End Function
    ''' <summary>
    ''' Returns the local path unchanged because the file already sits where the data lives;
    ''' fortschritt and nurFallsNeuer have no effect.
    ''' </summary>
    Overrides Function uploadFileSync(vonLokal As String, Optional fortschritt As ClassFortschritt = Nothing, Optional nurFallsNeuer As Boolean = True) As String
        Return vonLokal
    End Function

    Overrides Function benutzerVorhanden() As Boolean
        Return istBenutzerVorhanden(getDatenordnerZugriffServer().actDbInterface)
    End Function

    ''' <summary>
    ''' Passes the base class's application list along with the database interface, so the new user
    ''' is created against the same applications the data folder was opened with.
    ''' </summary>
    Overrides Function benutzerEinfügen(benutzerName As String, kennwort As String, isAdmin As Boolean, kundennummer As String) As String
        Return doBenutzerEinfügen(getDatenordnerZugriffServer().actDbInterface, benutzerName, kennwort, isAdmin, kundennummer, actApplListe)
    End Function
    Overrides Function getBenutzerListe() As ClassDbRecordList
        Return doGetBenutzerListe(getDatenordnerZugriffServer().actDbInterface)
    End Function
    Overrides Function sollBuchungenAnlegen(vertragsfilter As String, von As Date, bis As Date,
                                            isDemo As Boolean, isLimited As Boolean, fortschritt As ClassFortschritt) As Boolean
        Return sollBuchungenAnlegenEx(actDatenordnerBenutzerServer(), vertragsfilter, von, bis, isDemo, isLimited, fortschritt)
    End Function
    Overrides Function getAuswanderer(IDObjekt As String, abDatum As Object) As ClassDbRecordList
        Return getAuswandererEx(actDatenordnerBenutzerServer(), IDObjekt, abDatum)
    End Function


    Overrides Function initAbgleichFelder() As Boolean
        Return initAbgleichFelderEx(actDatenordnerBenutzerServer())
    End Function
    Overrides Function setIDMasterbestand(IDMasterBestand As String) As Boolean
        Return setIDMasterbestandEx(actDatenordnerBenutzerServer(), IDMasterBestand)
    End Function

    Overrides Function loadRecordSel(IDObjekt As String, felder As String, sel As String, Optional sortierung As String = "", Optional klartext As Boolean = False, Optional delAuswahl As deleteAuswahl = deleteAuswahl.nurAktive, Optional checkExist As Boolean = False) As ClassDbRecord
        Return actDatenordnerBenutzerServer().loadRecordSel(IDObjekt, felder, sel, sortierung, klartext, delAuswahl, checkExist)
    End Function
    Overrides Function getRecordIDObjekt(IDObjekt As String, IDInstanz As String) As String
        Return actDatenordnerBenutzerServer().actDatenordnerZugriffServer.getRecordIDObjekt(IDObjekt, IDInstanz)
    End Function
    ''' <summary>
    ''' lockInfo is ByRef and is passed on to the user object's lockRecord, so whatever that method
    ''' writes into it reaches the caller.
    ''' </summary>
    Overrides Function lockRecord(IDObjekt As String, IDInstanz As String, lockID As String, ByRef lockInfo As String) As typEditStatus
        Return actDatenordnerBenutzerServer().lockRecord(IDObjekt, IDInstanz, lockID, lockInfo)
    End Function
    Overrides Function unlockRecord(IDObjekt As String, IDInstanz As String) As Boolean
        Return actDatenordnerBenutzerServer().unlockRecord(IDObjekt, IDInstanz)
    End Function
    Overrides Function loadProtokoll(IDObjekt As String, IDInstanz As String, maxHistorie As Integer, Optional nurFeld As String = "") As ClassDbRecordList
        Return actDatenordnerBenutzerServer().loadProtokoll(IDObjekt, IDInstanz, maxHistorie, nurFeld)
    End Function
    ''' <summary>
    ''' Goes through the user object like the other record helpers, but the fetch is named and
    ''' intended to skip the rights check, so the result may include records the user could not
    ''' otherwise open.
    ''' </summary>
    Overrides Function getRecordOhneRechtePrüfung(IDObjekt As String, IDInstanz As String) As ClassDbRecord
        Return getRecordOhneRechtePrüfungEx(actDatenordnerBenutzerServer(), IDObjekt, IDInstanz)
    End Function
    Overrides Function loadRecords(IDObjekt As String, felder As String, selektion As String, sortierung As String, Optional maxRecords As Integer = 0, _
                                                      Optional inclKlartext As Boolean = False, Optional delAuswahl As deleteAuswahl = deleteAuswahl.nurAktive) As ClassDbRecordList
        Return actDatenordnerBenutzerServer().loadRecords(IDObjekt, felder, selektion, sortierung, maxRecords, inclKlartext, delAuswahl)
    End Function
    ''' <summary>
    ''' The result stays False both when the access object returns Nothing (Exit Try skips the
    ''' assignment) and when it throws; only a returned user is stored on the user object and yields
    ''' True.
    ''' </summary>
    Overrides Function benutzerLogin(benutzerName As String, kennwort As String) As Boolean
        Dim ok As Boolean = False
        Try
            Dim userDb As ClassBenutzerServer = getDatenordnerZugriffServer().benutzerLogin(benutzerName, kennwort, False, "")
            If userDb Is Nothing Then Exit Try
            actDatenordnerBenutzerServer().actBenutzer = userDb
            ok = True
        Catch ex As Exception
            showError(ex)
        End Try
        Return ok
    End Function
    ''' <summary>
    ''' Reads the user stored on the user object, such as the one set by benutzerLogin; if no user
    ''' has been set, actBenutzer is Nothing and this throws.
    ''' </summary>
    Overrides Function getUserInfo() As ClassDbRecord
        Return actDatenordnerBenutzerServer().actBenutzer.actRecord
    End Function
    ''' <summary>
    ''' Resets the masks held by the base class's access object.
    ''' </summary>
    Overrides Sub resetDesigner()
        actDatenordnerZugriff().actMasken.reset()
    End Sub

    ''' <summary>
    ''' Resets the user on the access object reached through the user object, not through
    ''' getDatenordnerZugriffServer, so both paths must lead to the same access object for the reset
    ''' to affect the rest of this class.
    ''' </summary>
    Overrides Sub resetBenutzer()
        actDatenordnerBenutzerServer().actDatenordnerZugriffServer.resetBenutzer()
    End Sub
End Class
