Option Compare Text

Imports elteTra
Imports elteTra.ModulObjTypConst

''' <summary>
''' Module-level helpers that act on a data folder user (ClassDatenordnerBenutzerServer) or a
''' database interface: backup, record copy and sync, auto numbers, rights lookup, sums, creation of
''' a new database, document insertion, short-info lists, full-text search, and user and group
''' setup. Each function and sub wraps its body in Try/Catch and hands exceptions to showError.
''' Callers therefore learn of a failure only from the value the result held at that point (False,
''' "", 0, Nothing, or a partly filled list), never from an exception.
''' </summary>
Public Module ModulDatenordnerBenutzerEx
  ''' <summary>
  ''' Database name that getSpezialDb uses when it opens the update-log database.
  ''' </summary>
  Public Const sqlLoggingDbName As String = "aBLogging"

  ''' <summary>
  ''' Selects which fixed database getSpezialDb opens. demoDb is 1, so updateLogDb is 2, and a zero
  ''' value matches no case in getSpezialDb and yields Nothing.
  ''' </summary>
  Public Enum typSpezialDb
    demoDb = 1
    updateLogDb
  End Enum

  ''' <summary>
  ''' Backs up the server data to backupPfad, then copies the program installation folder into its
  ''' "Programm-Ordner" subfolder. Three options of the Backup section steer the server step, and
  ''' OnlyChanges also makes the program copy incremental. Returns True only when the path check,
  ''' both copy steps and the timestamp write all ran without an early exit or exception.
  ''' </summary>
  Public Function datenSicherungEx(ByVal datenordnerBenutzer As ClassDatenordnerBenutzerServer, _
                                              ByVal backupPfad As String, _
                                              ByVal fortschritt As ClassFortschritt) As Boolean
    Dim sektion As String = "Backup"
    Dim lastBackupAt As Date?
    Dim onlyChanges, onlyNewDocuments As Boolean

    datenSicherungEx = False
    Try

      If Not checkBackupPfad(backupPfad) Then Exit Function

      ' LastBackupAt is Nothing until a first successful run has stored it, and is passed to the
      ' server backup as it is. Both flags default to True when they are not set.
      lastBackupAt = datenordnerBenutzer.getGlobalDbOption(sektion, "LastBackupAt", dbFeldTyp.typDatumUhrzeit, Nothing, False)
      onlyChanges = datenordnerBenutzer.getGlobalDbOption(sektion, "OnlyChanges", dbFeldTyp.typJaNein, True, False)
      onlyNewDocuments = datenordnerBenutzer.getGlobalDbOption(sektion, "OnlyNewDocuments", dbFeldTyp.typJaNein, True, False)

      If Not serverDatenSicherung(datenordnerBenutzer.actDatenordnerZugriff.actSqlAnmeldung, _
                                  datenordnerBenutzer.actDbInterface, _
                                  datenordnerBenutzer.actDatenordnerZugriff.actDatenOrdner, _
                                  datenordnerBenutzer.actDatenordnerZugriff.getArchivOrdnerx(), _
                                  backupPfad, _
                                  lastBackupAt, _
                                  onlyChanges, _
                                  onlyNewDocuments, _
                                  fortschritt) Then Exit Function

      If Not verzeichnisCopy(InstallPfad(False) & "\*.*", backupPfad & "\Programm-Ordner", onlyChanges, True, True, fortschritt, "", False, True, Nothing, "") Then Exit Function

      ' The timestamp is written only after both copy steps succeeded. A failed run therefore
      ' leaves the previous LastBackupAt in place, and the next incremental run starts again from
      ' that earlier point.
      datenordnerBenutzer.setGlobalDbOption(sektion, "LastBackupAt", dbFeldTyp.typDatumUhrzeit, Now)

      datenSicherungEx = True
    Catch ex As Exception
      showError(ex, 0, "")
    End Try

  End Function

  'Sollbuchungen anlegen
  Public Function sollBuchungenAnlegenEx(ByVal datenordnerBenutzer As ClassDatenordnerBenutzerServer, _
                                        ByVal vertragsfilter As String, _
                                        ByVal von As Date, _
                                        ByVal bis As Date, _
                                        ByVal isDemo As Boolean, _
                                        ByVal isLimited As Boolean, _
                                        ByVal fortschritt As ClassFortschritt) _
                                        As Boolean
    Dim applikation As ClassApplikationServer
    Dim ok As Boolean = False

    Try
      ' Builds a server application on this data folder user and hands a ClassProvisionsabrechnung
      ' with the demo and limited flags to provSollBuchungenAnlegen, together with vertragsfilter
      ' and the period von to bis. If construction throws, ok stays False.
      applikation = New ClassApplikationServer(datenordnerBenutzer, Nothing)

      ok = provSollBuchungenAnlegen(New ClassProvisionsabrechnung(applikation, isDemo, isLimited), vertragsfilter, fortschritt, von, bis)

    Catch ex As Exception
      showError(ex, 0, "")
    End Try

    Return ok

  End Function

  ''' <summary>
  ''' Copies one record of object IDObjekt, optionally with its relations, and returns the new
  ''' record's system_ID. The result is "" when the instance ID is empty, the definition is unknown,
  ''' the source row cannot be loaded, the copy returns Nothing, or an exception occurs.
  ''' </summary>
  Public Function copyRecordEx(ByVal datenordnerBenutzer As ClassDatenordnerBenutzerServer, _
                               ByVal IDObjekt As String, _
                               ByVal IDInstanz As String, _
                               ByVal inclRelationen As Boolean) As String
    Dim recordNew As ClassDbRecord
    Dim copyRecord As ClassDbRecord = Nothing
    Dim def As ClassObjektDefinition

    copyRecordEx = ""

    Try
      If IDInstanz = "" Then Exit Function

      def = datenordnerBenutzer.getObjektDefinition(IDObjekt, True)
      If def Is Nothing Then Exit Function

      Dim cop As New ClassCopyRecord(datenordnerBenutzer)
      ' The source row is loaded by system_ID with the definition's full field list; loadRecord
      ' fills copyRecord by reference.
      If Not datenordnerBenutzer.actDbInterface.loadRecord(copyRecord, def.actTableName, IDInstanz, getFeldListe(def, Nothing, False), "system_ID", dbFeldTyp.typText, False) Then Exit Function
      recordNew = cop.copyDatensatz(datenordnerBenutzer, def, copyRecord, inclRelationen, "Kopie")
      If recordNew Is Nothing Then Exit Function
      ' updateObjectFields runs only after copyDatensatz returned a record, and on the same
      ' ClassCopyRecord instance that performed the copy.
      cop.updateObjectFields()


      copyRecordEx = nzStr(recordNew.getValue("system_ID", True))

    Catch ex As Exception
      showError(ex, 0, "")

    End Try

  End Function

  ''' <summary>
  ''' Returns True when getWert yields a non-empty system_ID for selektion within the chosen delete
  ''' scope, which is active rows only by default. An unknown object gives False.
  ''' </summary>
  Public Function datenVorhandenEx(ByVal datenordnerBenutzer As ClassDatenordnerBenutzerServer, _
                                    ByVal IDObjekt As String, _
                                    ByVal selektion As String, _
                                    Optional ByVal delAuswahl As deleteAuswahl = deleteAuswahl.nurAktive) As Boolean
    Dim def As ClassObjektDefinition

    datenVorhandenEx = False

    Try
      def = datenordnerBenutzer.getObjektDefinition(IDObjekt, True)
      If def Is Nothing Then Exit Function

      datenVorhandenEx = nzStr(datenordnerBenutzer.getWert(def, selektion, "system_ID", delAuswahl)) <> ""


    Catch ex As Exception
      showError(ex, 0, "")

    End Try

  End Function

  ''' <summary>
  ''' Merges an uploaded record into the local table by system_ID, using the change protocols held
  ''' in system_changes. The result is an empty ClassDbRecord(True) when no local row existed,
  ''' whether the upload was inserted or skipped. When the merge changed something and
  ''' returnChangedRecord is set, the result holds the changed fields. When nothing changed or no
  ''' changes were requested, it is an empty ClassDbRecord(False). It is Nothing on any failure.
  ''' </summary>
  Public Function syncRecordEx(ByVal datenordnerBenutzer As ClassDatenordnerBenutzerServer, _
                              ByVal vonRecord As ClassDbRecord, _
                              ByVal IDObjekt As String, _
                              ByVal löschungÜbertragen As Boolean, _
                              ByVal änderungsDatumBeibehalten As Boolean, _
                              ByVal newIDAbgleich As String, _
                              ByVal returnChangedRecord As Boolean, _
                              ByVal abDatum As Date?, _
                              ByVal recordVollständig As Boolean) As ClassDbRecord
    Dim IDVon, felder, changesVon, changesNach As String
    Dim protokollVon, protokollNach As ClassProtokollDatensatz
    Dim recordNach, recordNeu As ClassDbRecord
    Dim def As ClassObjektDefinition
    Dim changeAt As Date?
    Dim istGelöscht As Boolean
    Dim maxHistorie As Integer

    recordNach = Nothing
    syncRecordEx = Nothing

    Try
      'Def einlesen
      def = datenordnerBenutzer.getObjektDefinition(IDObjekt, True)
      If def Is Nothing Then Exit Function

      'ID einlesen
      IDVon = nzStr(vonRecord.getValue("system_ID", True))

      'Datum der letzen Änderung holen
      changeAt = vonRecord.getValue("system_last_change_at", True)

      'Hochgeladener Record mit system_changes
      istGelöscht = (vonRecord.getValue("system_delete_at", True) IsNot Nothing)
      ' A source counts as deleted whenever system_delete_at holds any value. Its protocol text is
      ' parsed into protokollVon for both the insert path and the merge path.
      changesVon = nzStr(vonRecord.getValue("system_changes", True))
      protokollVon = New ClassProtokollDatensatz(def.actTableName, changesVon)

      '1. Bestehenden Record in DB in RecordNACH suchen (mit gleicher ID)
      felder = "system_idObject, system_ID, system_changes"
      ' Only the object ID, the ID and the protocol are needed from the local row. A missing row
      ' is signalled by recordNach staying Nothing rather than by a False return, which the next
      ' branch relies on.
      If Not datenordnerBenutzer.actDbInterface.loadRecord(recordNach, def.actTableName, IDVon, felder, "system_ID", dbFeldTyp.typText, True) Then Exit Function

      '2. Wenn keinen gefunden
      If recordNach Is Nothing Then
        '---> falls recordVon gelöscht ist und wenn Löschung nicht übertragen werden soll: nix machen
        If (Not istGelöscht) Or löschungÜbertragen Then
          '---> recordVon einfügen
          If recordVollständig Then
            ' A complete upload is inserted as received. Otherwise a record is rebuilt from the
            ' uploaded protocol alone, and the ID and raw protocol text are set back on it.
            recordNeu = vonRecord
          Else
            recordNeu = ModulProtokoll.getChangeRecord(datenordnerBenutzer, def, protokollVon, Nothing, False)
            recordNeu.setValue("system_ID", IDVon, False)
            recordNeu.setValue("system_changes", changesVon, False)
          End If
          recordNeu.actIstNeu = True

          ' With änderungsDatumBeibehalten True and a source timestamp present, the inserted row
          ' keeps that timestamp; in every other case it is stamped Now.
          If änderungsDatumBeibehalten And changeAt IsNot Nothing Then
            recordNeu.setValue("system_last_change_at", changeAt, False)
          Else
            recordNeu.setValue("system_last_change_at", Now, False)
          End If
          If Not saveDatensatz(datenordnerBenutzer, def, recordNeu, newIDAbgleich) Then Exit Function
        End If

        '---> Protokoll von Vorlage zurückgeben (in Result.record)
        syncRecordEx = New ClassDbRecord(True)

      Else
        '3. Wenn einen gefunden: Protokolle mischen
        changesNach = nzStr(recordNach.getValue("system_changes", True))
        protokollNach = New ClassProtokollDatensatz(def.actTableName, changesNach)
        ' The uploaded protocol is merged into protokollNach, whose changed state
        ' protokollGeändert tests next. Without changes the local row is not saved at all.
        Call mischeProtokoll(protokollNach, protokollVon, def)

        '4. Falls Änderungen
        If protokollGeändert(protokollNach) Then
          '---> Record in DB anpassen auf 'protokollNach' (Protokolle wieder zusammensetzen)
          '---> Record dabei entsprechend aller individuellen Protokollzeiten korrigieren
          maxHistorie = nzInt(datenordnerBenutzer.getGlobalDbOption("System", "MaxHistorie", dbFeldTyp.typGanzeZahl, 4, False))

          ' MaxHistorie comes from the System options and defaults to 4. It is handed to
          ' updateDatensatz together with the merged protocol and the original upload.
          If Not updateDatensatz(def, recordNach, protokollNach, maxHistorie, vonRecord) Then Exit Function

          If änderungsDatumBeibehalten Then
            ' When requested, the source's change time is copied to the merged row; otherwise the
            ' row is stamped Now.
            recordNach.setValue("system_last_change_at", changeAt, False)
          Else
            recordNach.setValue("system_last_change_at", Now, False)
          End If
          If Not saveDatensatz(datenordnerBenutzer, def, recordNach, newIDAbgleich) Then Exit Function

          '---> Änderungen ermitteln und als changes zurückgeben
          If returnChangedRecord Then
            ' Changes after abDatum are taken from the merged protocol. Only when at least one
            ' field results are the ID and the protocol text added, and that text is read back
            ' from recordNach after the save.
            syncRecordEx = ModulProtokoll.getChangeRecord(datenordnerBenutzer, def, protokollNach, abDatum, True)
            If syncRecordEx.actFelder.Count > 0 Then
              changesNach = nzStr(recordNach.getValue("system_changes", True))
              syncRecordEx.setValue("system_ID", IDVon, False)
              syncRecordEx.setValue("system_changes", changesNach, False)
            End If
            ' Leaving here keeps the change record as the result instead of falling through to the
            ' empty record below.
            Exit Function
          End If
        Else
          '4b. ------> Falls keine Änderungen: nix machen
        End If

        syncRecordEx = New ClassDbRecord(False)
      End If


    Catch ex As Exception
      showError(ex, 0, "")
    End Try

  End Function

  'Nächste auto_value holen
  Public Function getNextAutoValueEx(ByVal datenordnerBenutzer As ClassDatenordnerBenutzerServer, _
                                      ByVal IDObjekt As String, _
                                      ByVal IDAutoValue As String, _
                                      ByVal gebundenAn As String, _
                                      ByVal datentypDb As dbFeldTyp) As String
    ' Returns the next free auto value for IDAutoValue in the object's table, prefixed with the
    ' System option prefixAutoValues, which defaults to empty. getNextFreeAutoValue chooses the
    ' number and stores the counter. An unknown object gives "".
    Dim def As ClassObjektDefinition
    Dim neueNr, prefix As String

    getNextAutoValueEx = ""

    Try
      def = datenordnerBenutzer.getObjektDefinition(IDObjekt, True)
      If def Is Nothing Then Exit Function

      prefix = nzStr(datenordnerBenutzer.getGlobalDbOption("System", "prefixAutoValues", dbFeldTyp.typText, "", False))

      neueNr = getNextFreeAutoValue(datenordnerBenutzer.actDbInterface, IDAutoValue, def.actTableName, gebundenAn, datentypDb, prefix)

      getNextAutoValueEx = neueNr


    Catch ex As Exception
      showError(ex, 0, "")
    End Try

  End Function

  'Abweichende Rechte für einen Benutzer holen
  Public Function doGetDefRechtAbwBenutzer(ByVal datenordnerBenutzer As ClassDatenordnerBenutzerServer, _
                                           ByVal IDObjekt As String, _
                                           ByVal IDBenutzer As String) As ClassRechte
    ' Only administrators may read another user's rights; anyone else gets a message and Nothing.
    ' Otherwise the result is the rights that user holds for the definition, or Nothing if either
    ' the user or the definition is unknown.
    Dim def As ClassObjektDefinition
    Dim benutzer As ClassBenutzer

    doGetDefRechtAbwBenutzer = Nothing

    Try
      If Not datenordnerBenutzer.actBenutzer.actIsAdmin Then
        aBMsgBox("Erwarte Administrator", "", "", "", False, System.Windows.MessageBoxImage.None, False)
        Exit Function
      End If

      benutzer = datenordnerBenutzer.actDatenordnerZugriffServer.getBenutzer(IDBenutzer)
      If benutzer Is Nothing Then Exit Function
      def = datenordnerBenutzer.getObjektDefinition(IDObjekt, True)
      If def Is Nothing Then Exit Function

      doGetDefRechtAbwBenutzer = benutzer.getRecht(def)

    Catch ex As Exception
      showError(ex, 0, "")
    End Try

  End Function

  'Default-Recht-Abweichung Benutzer-Kombination holen
  Public Function getDefRechtAbwBenutzerEx(ByVal datenordnerBenutzer As ClassDatenordnerBenutzerServer, _
                                          ByVal IDObjekt As String, _
                                          ByVal IDBenutzer As String) As ClassDbRecord
    ' Flattens the default right of a user for an object into one record. Its keys are actID,
    ' actRechtUserSelektion, the four rights as integers, and the master user and object IDs. If
    ' doGetDefRechtAbwBenutzer returns Nothing, the call on rechte throws, showError reports it,
    ' and the result stays Nothing.
    Dim rechte As ClassRechte
    Dim recht As ClassRecht
    Dim defRecht As ClassRechtInclSel

    getDefRechtAbwBenutzerEx = Nothing

    Try
      rechte = doGetDefRechtAbwBenutzer(datenordnerBenutzer, IDObjekt, IDBenutzer)

      '.--- ClassDbRecord mit Rechten bilden
      defRecht = rechte.getDefRecht(True)
      If defRecht Is Nothing Then
        ' When no default right exists, a placeholder with all four rights unknown and an empty ID
        ' is reported instead.
        recht = New ClassRecht(typRecht.unbekannt, typRecht.unbekannt, typRecht.unbekannt, typRecht.unbekannt)
        defRecht = New ClassRechtInclSel("", recht, "")
      End If

      'Defaults lesen und als Record zurückgeben
      getDefRechtAbwBenutzerEx = New ClassDbRecord(False)
      getDefRechtAbwBenutzerEx.Add("actID", defRecht.actID)
      getDefRechtAbwBenutzerEx.Add("actRechtUserSelektion", defRecht.getRechtUserSelektion(datenordnerBenutzer))
      getDefRechtAbwBenutzerEx.Add("rechtÖffnen", CInt(defRecht.actRecht.actOpen))
      getDefRechtAbwBenutzerEx.Add("rechtÄndern", CInt(defRecht.actRecht.actChange))
      getDefRechtAbwBenutzerEx.Add("rechtEinfügen", CInt(defRecht.actRecht.actInsert))
      getDefRechtAbwBenutzerEx.Add("rechtLöschen", CInt(defRecht.actRecht.actDelete))

      getDefRechtAbwBenutzerEx.Add("actMasterIDBenutzer", rechte.actBenutzer.actID)
      getDefRechtAbwBenutzerEx.Add("actMasterIDObjekt", rechte.actDef.actIDObjekt)

    Catch ex As Exception
      showError(ex, 0, "")
    End Try

  End Function

  'Summe auf einem feld aus der DB holen
  Public Function getSummeEx(ByVal datenordnerBenutzer As ClassDatenordnerBenutzerServer, _
                                      ByVal IDObjekt As String, _
                                      ByVal gebundenAn As String, _
                                      ByVal selektion As String, _
                                      Optional ByVal delAuswahl As deleteAuswahl = deleteAuswahl.nurAktive) As Double
    ' Sums one column over the rows matching selektion through getWert. A gebundenAn starting with
    ' "=" is used as a raw SQL expression without a property check or quoting, so "=Menge*Preis"
    ' gives Sum(Menge*Preis). Any other name must be a property of the object. It is quoted and,
    ' for text-typed columns, first converted with sqlDezimalFormat. The result is 0 for an
    ' unknown object, an unknown field or an error.
    Dim def As ClassObjektDefinition
    Dim summenFeld As String
    Dim eig As ClassObjektEigenschaft = Nothing
    Dim quoteStart As String = ""
    Dim quoteEnde As String = ""
    Dim feld As String

    getSummeEx = 0

    Try
      def = datenordnerBenutzer.getObjektDefinition(IDObjekt, True)
      If def Is Nothing Then Exit Function

      If gebundenAn.StartsWith("=") Then
        gebundenAn = Mid(gebundenAn, 2)
      Else
        eig = def.findEigenschaft(gebundenAn, True)
        If eig Is Nothing Then
          aBMsgBox("Ungültiges Datenfeld für Summen-Bestimmung", "", "", "", False, System.Windows.MessageBoxImage.None, False)
          Exit Function
        End If
        Call getQuote(quoteStart, quoteEnde)
      End If

      feld = quoteStart & gebundenAn & quoteEnde
      ' eig stays Nothing for raw expressions, so they are never run through the decimal
      ' conversion.
      If eig IsNot Nothing AndAlso eig.actDatentypDb = dbFeldTyp.typText Then
        summenFeld = sqlDezimalFormat(feld, True)
      Else
        summenFeld = feld
      End If
      summenFeld = "Sum(" & summenFeld & ")"

      getSummeEx = nzDbl(datenordnerBenutzer.getWert(def, selektion, summenFeld, delAuswahl))

    Catch ex As Exception
      showError(ex, 0, "")
    End Try

  End Function

  'Neue Datenbank initialisieren
  Public Function initNewDatabaseEx(ByVal datenordnerBenutzer As ClassDatenordnerBenutzerServer, _
                                    ByVal newDatenbankZusatz As String, _
                                    ByVal unterOrdner As String, _
                                    ByVal saveAnmeldung As Boolean, _
                                    ByVal resetBackup As Boolean, _
                                    ByVal zielOrdnerLöschen As Boolean, _
                                    ByVal fortschritt As ClassFortschritt, _
                                    ByVal inklMasken As Boolean, _
                                    Optional ByVal copyObjects As Collection = Nothing) _
                                    As Boolean
    ' Creates a database named after the current one plus "_" and newDatenbankZusatz in subfolder
    ' unterOrdner, opens it as a data folder, and copies data into it. For example, current
    ' database Main with suffix Test gives Main_Test. Each phase first reports progress, and a
    ' False from fortschritt.update aborts with False.
    Dim dao As ClassDatenordnerZugriffServer = Nothing
    Dim newDatenbank As String
    Dim datenordnerZugriff As ClassDatenordnerZugriffServer

    initNewDatabaseEx = False

    Try
      If Not fortschritt.update(0, "Neue Datenbank in '" & unterOrdner & "' anlegen ...", 0) Then Exit Function

      'Neue Datenbank anlegen
      datenordnerZugriff = datenordnerBenutzer.actDatenordnerZugriffServer
      With datenordnerZugriff
        newDatenbank = .actSqlAnmeldung.actDatenbank & "_" & newDatenbankZusatz
        If Not connectNewTempDatabase(.actSqlAnmeldung, .actDatenOrdner, _
                                           datenordnerZugriff.actDbInterface, .actApplDef.actIDApplikation, .actIDData, _
                                           newDatenbank, unterOrdner, saveAnmeldung, _
                                           zielOrdnerLöschen, fortschritt) Then Exit Function

        'Neuen Datenordner öffnen
        If Not fortschritt.update(0, "Neuen Daten-Ordner öffnen ...", 0) Then Exit Function
        dao = openDatenordnerServer(.actDatenOrdner & "\" & unterOrdner, Nothing, "")
        If dao Is Nothing Then Exit Function

        'Daten kopieren
        If Not fortschritt.update(0, "Daten übernehmen ...", 0) Then Exit Function
        If Not copyData(datenordnerBenutzer, dao, datenordnerBenutzer.actBenutzer, resetBackup, copyObjects, fortschritt, inklMasken) Then Exit Function

        initNewDatabaseEx = True
      End With
    Catch ex As Exception
      showError(ex, 0, "")
    Finally
      ' The opened data folder is closed on every path, including failures in copyData after it
      ' was opened.
      If dao IsNot Nothing Then dao.close()
    End Try

  End Function

  'Neue Datenbank anbinden an den Server und in Datenbank anmelden
  Public Function connectNewTempDatabase(ByVal anmeldung As ClassAnmeldung, ByVal datenPfad As String, _
                                         ByVal dbInterface As ClassDatenbank, _
                                         ByVal IDApplikation As String, _
                                         ByVal IDData As String, _
                                         ByVal newDatenbank As String, _
                                         ByVal unterOrdner As String, _
                                         ByVal flagSaveAnmeldung As Boolean, _
                                         ByVal zielOrdnerLöschen As Boolean, _
                                         ByVal fortschritt As ClassFortschritt) As Boolean
    Dim db As ClassMSSQLDatenbank = Nothing
    ' Base names of the copied files in the target folder. They receive a GUID suffix when the old
    ' folder could not be cleared.
    Dim databaseFile As String = "aBDatabase"
    Dim assemblyFile As String = "aBSqlServer"
    Dim sqlDataName As String
    Dim zielVerzeichnis As String
    Dim zielServerVerzeichnis As String
    Dim neueGUID As String

    connectNewTempDatabase = False

    Try
      'Templatedatenbank und dll-Datei-Quelle aus SQL-Server-Pfad von Serveranmeldung
      'Info der Applikation : Ziel = newDatenbank und newAnmeldung.datenPfadServer
      zielVerzeichnis = datenPfad & "\" & unterOrdner
      ' The same target folder is addressed in two forms: zielVerzeichnis for file operations done
      ' here, and zielServerVerzeichnis, built from actDatenPfadServer, for the path the database
      ' server uses.
      zielServerVerzeichnis = anmeldung.actDatenPfadServer & "\" & unterOrdner
      If fortschritt IsNot Nothing Then fortschritt.setCount(8)

      'Eventuell alte Datenbank trennen
      If isConnectDatabase(dbInterface, newDatenbank) Then
        If fortschritt IsNot Nothing Then fortschritt.update(1, "Datenbank trennen ...", 0)
        ' An attached database of the same name is removed before its files are replaced; if that
        ' fails, nothing is copied.
        If Not deleteDatabase(dbInterface, newDatenbank) Then Exit Function
      End If

      'Falls gewünscht: Neuen Zielordner löschen, und sicherstellen, dass sich die Datenbankfiles nicht überschreiben lassen
      If zielOrdnerLöschen AndAlso existOrdner(zielVerzeichnis) AndAlso Not verzeichnisDel(zielVerzeichnis & "\*.*", True, True, Nothing, "") Then
        ' When clearing the folder fails, fresh GUID-suffixed names keep the new mdf, ldf and dll
        ' from colliding with files left in the folder.
        neueGUID = newGUID()
        databaseFile = databaseFile & "_" & neueGUID
        assemblyFile = assemblyFile & "_" & neueGUID
      End If

      If fortschritt IsNot Nothing Then fortschritt.update(2, "Ordner anlegen ...", 0)
      createOrdner(zielVerzeichnis & "\Styles", False)

      'Datenbank und Assembly kopieren
      If fortschritt IsNot Nothing Then fortschritt.update(3, "Datenbank-Dateien kopieren ...", 0)
      If Not sqlDateienKopieren(datenPfad & "\abdatabaseinit.mdf", zielVerzeichnis & "\" & databaseFile & ".mdf", Not zielOrdnerLöschen) Then Exit Function
      If Not sqlDateienKopieren(datenPfad & "\abdatabaseinit.ldf", zielVerzeichnis & "\" & databaseFile & ".ldf", Not zielOrdnerLöschen) Then Exit Function
      If Not sqlDateienKopieren(datenPfad & "\aBSqlServer.dll", zielVerzeichnis & "\" & assemblyFile & ".dll", Not zielOrdnerLöschen) Then Exit Function
      If Not verzeichnisCopy(datenPfad & "\Styles\*.*", zielVerzeichnis & "\Styles", True, False, True, Nothing, "", False, True, Nothing, "") Then Exit Function

      'Neue Datenbank anbinden
      If fortschritt IsNot Nothing Then fortschritt.update(4, "Datenbank anbinden ...", 0)
      ' Attaching uses the server-side folder and the possibly suffixed database file name, so it
      ' must follow the copy steps.
      If Not connectDatabase(dbInterface, zielServerVerzeichnis, databaseFile, newDatenbank, True, "", "") Then Exit Function

      'Ggf Anmeldung einer anderen DB speichern
      If flagSaveAnmeldung Then
        Dim newAnmeldung As New ClassAnmeldung()
        ' The saved login copies server and credentials from the current login but points to the
        ' new database and server data path, with an empty backup path. It is written as
        ' aBOptions.ini into the target folder.
        With newAnmeldung
          .actServer = anmeldung.actServer
          .actBenutzer = anmeldung.actBenutzer
          .actKennwort = anmeldung.actKennwort
          .actDatenbank = newDatenbank
          .actBackupPfadServer = ""
          .actDatenPfadServer = zielServerVerzeichnis
          If Not .saveAnmeldung(zielVerzeichnis, "aBOptions.ini") Then Exit Function
        End With
      End If

      'neue Datenbank aufmachen
      If fortschritt IsNot Nothing Then fortschritt.update(5, "Datenbank öffnen ...", 0)
      db = New ClassMSSQLDatenbank(getTimeoutSec(), anmeldung.actServer, newDatenbank, anmeldung.actBenutzer, anmeldung.actKennwort, typAuthentifizierung.windows)
      If Not db.open() Then Exit Function
      If fortschritt IsNot Nothing Then fortschritt.update(6, "Assembly anpassen ...", 0)
      ' Receives both forms of the folder, the assembly name aBSqlServer, and the actual, possibly
      ' suffixed, dll file name.
      If Not sqlAssemblyAnpassen(db, zielVerzeichnis, zielServerVerzeichnis, "aBSqlServer", assemblyFile & ".dll") Then Exit Function

      'Daten in der Application eintragen
      If fortschritt IsNot Nothing Then fortschritt.update(7, "Applikation eintragen ...", 0)
      ' Single quotes in both IDs are doubled so they stay inside the SQL literals. The UPDATE has
      ' no WHERE, so every Info row is marked master_database=0 and tagged with the application
      ' and data IDs.
      sqlDataName = "UPDATE Info SET master_database=0, IDApplication='" & Replace(IDApplikation, "'", "''") & "', id_data='" & Replace(IDData, "'", "''") & "'"
      If Not db.execute(sqlDataName, True, "", True) Then Exit Function

      'neue Datenbank schliessen
      If fortschritt IsNot Nothing Then fortschritt.update(8, "Datenbank schließen ...", 0)
      db.close()
      ' Clearing db after the explicit close keeps Finally from closing it again; Finally closes
      ' only after an early exit or an exception.
      db = Nothing

      If fortschritt IsNot Nothing Then fortschritt.reset()
      connectNewTempDatabase = True


    Catch ex As Exception
      showError(ex, 0, "")

    Finally
      If db IsNot Nothing Then db.close()

    End Try

  End Function

  'Dokument in aBTests_Dokumente eintragen und Datenfeld zurückgeben
  Public Function insertDokumentEx(ByVal datenordnerBenutzer As ClassDatenordnerBenutzerServer, ByVal dokuZeile As ClassDbRecord, ByVal orgEndung As String, ByVal zipKennwort As String) As String
    ' Registers a new document row in the documents object and returns its system_ID, or "" on
    ' failure. The stored file name is a fresh GUID in the archive folder for the row's Datum, or
    ' for today when Datum is empty. Its extension is ZIP whenever a zip password is given,
    ' otherwise orgEndung; for example, a password with orgEndung pdf still yields .ZIP.
    Dim enddung, relDateiname As String
    Dim def As ClassObjektDefinition
    Dim objektFeld As String

    insertDokumentEx = ""

    Try
      'Objekt-Definition einlesen
      def = datenordnerBenutzer.getObjektDefinition(ModulObjTypConst.IDObjektDokumente, True)
      If def Is Nothing Then Exit Function

      ' Only records marked new are accepted, so an existing document row is never given a new
      ' file path here.
      If Not dokuZeile.actIstNeu Then
        aBMsgBox("Erwarte neuen Dokumenten-Datensatz", "", "", "", False, System.Windows.MessageBoxImage.None, False)
        Exit Function
      End If

      If zipKennwort <> "" Then
        enddung = "ZIP"
      Else
        enddung = orgEndung
      End If

      'RelDateipfad feststellen
      Dim datum As Date? = dokuZeile.getValue("Datum", True)
      If datum Is Nothing Then datum = Today
      relDateiname = getArchivOrdner(datum.Value) & "\" & newGUID() & "." & enddung

      'Objektfeld in dokuZeile füllen
      objektFeld = nzStr(dokuZeile.getValue("system_ID", True))
      If objektFeld = "" Then
        objektFeld = newGUID()
        ' An existing system_ID is kept; only an empty one is replaced by a new GUID, which is
        ' also the return value.
        dokuZeile.setValue("system_ID", objektFeld, True)
      End If

      'Infofelder in dokuZeile eintragen
      dokuZeile.setValue("password", konvertString(zipKennwort), True)
      ' The relative path goes into Dateninfo next to the converted password. The caller gets back
      ' only the ID, not this path.
      dokuZeile.setValue("Dateninfo", relDateiname, True)
      dokuZeile.setValue("StatusDatum", Now, True)

      'Den dokuZeile in aBTest_Dokumente eintragen
      If Not datenordnerBenutzer.saveRecordEx(dokuZeile, def.actIDObjekt, True, False, False, True) Then Exit Function
      insertDokumentEx = objektFeld


    Catch ex As Exception
      showError(ex, 0, "")
    End Try

  End Function

  Public Function loadKurzinfosEx(ByVal datenordnerBenutzer As ClassDatenordnerBenutzerServer, _
                                  ByVal IDObjekt As String, _
                                  ByVal selektion As String, _
                                  Optional ByVal maxRecords As Integer = 0, _
                                  Optional ByVal inclListenSpalten As Boolean = False, _
                                  Optional ByVal delAuswahl As deleteAuswahl = deleteAuswahl.nurAktive) As ClassDbRecordList
    ' Builds short-info rows for an object. When inclListenSpalten is set, a header row with
    ' column captions comes first. Then there is one row per record with object ID, icon, ID,
    ' group text and short-info text, plus the list column texts when requested. The group field
    ' is put at the front of the sort order so that rows of one group stay together.
    Dim records As New ClassDbRecordList()
    Dim rs As ClassDbRecordList
    Dim def As ClassObjektDefinition
    Dim resultRecord, sourceRecord As ClassDbRecord
    Dim feldListe As String = ""
    Dim sortierung As String
    Dim singleFeld As String
    Dim listeEigenschaften As Collection = Nothing
    Dim eigenschaft, feldIDAbsender As ClassObjektEigenschaft
    Dim v, gruppe, gruppeText As String
    Dim quoteStart As String = ""
    Dim quoteEnde As String = ""
    Dim iEig As Integer
    Dim wert As Object
    Dim klartext As String
    Dim iEigenschaften As New Collection
    Dim sorteigWerte As Collection
    Dim kurzinfo As String

    loadKurzinfosEx = Nothing

    Try
      def = datenordnerBenutzer.getObjektDefinition(IDObjekt, True)
      If def Is Nothing Then Exit Function

      'Gruppenfeld feststellen
      gruppe = def.actGruppeFeld
      ' An object without a group field groups by system_idObject, so gruppe is never empty
      ' afterwards. The group property is then looked up, and if it is missing the function
      ' returns Nothing.
      If gruppe = "" Then gruppe = "system_idObject"
      If gruppe = "" Then
        feldIDAbsender = Nothing
      Else
        feldIDAbsender = def.findEigenschaft(gruppe, True)
        If feldIDAbsender Is Nothing Then Exit Function
      End If

      'Quote-Zeichen holen
      Call getQuote(quoteStart, quoteEnde)

      'In Feldliste die Datenfelder aufnehmen
      iEigenschaften.Add("system_ID", "system_ID")                     'ID
      ' Keys equal values in this Collection, so Contains on the field name prevents duplicate
      ' adds, which a keyed Collection would otherwise reject with an error.
      iEigenschaften.Add("system_idObject", "system_idObject")         'ID_Objekt
      iEigenschaften.Add("system_delete_at", "system_delete_at")       'System_delete_at

      'Gruppenfeld eintragen, falls vorhanden
      If gruppe <> "system_ID" And gruppe <> "system_idObject" Then iEigenschaften.Add(gruppe, gruppe)

      'Eigenschaften übernehmen
      sorteigWerte = def.actEigenschaften.getKurzinfoEigenschaften()
      For Each eigenschaft In sorteigWerte
        If Not iEigenschaften.Contains(eigenschaft.actGebundenAn) Then iEigenschaften.Add(eigenschaft.actGebundenAn, eigenschaft.actGebundenAn)
      Next

      If inclListenSpalten Then
        listeEigenschaften = def.actEigenschaften.getListeEigenschaften()
        For Each eigenschaft In listeEigenschaften
          If Not iEigenschaften.Contains(eigenschaft.actGebundenAn) Then iEigenschaften.Add(eigenschaft.actGebundenAn, eigenschaft.actGebundenAn)
        Next
      End If

      For Each singleFeld In iEigenschaften
        'In feldliste aufnehmen
        If feldListe <> "" Then feldListe = feldListe & ","
        ' Fields are joined in insertion order, each in the database's quote characters: the three
        ' system fields, the group field, then short-info fields and list fields.
        feldListe = feldListe & quoteStart & singleFeld & quoteEnde
      Next

      'Mindestens die feldListe und sortierung anpassen
      sortierung = def.actSortierung
      ' InStr with text comparison treats the group as present if its name appears anywhere in the
      ' sort string, including inside a longer field name. Example: sort Name with group Ort
      ' becomes Ort,Name.
      If InStr(sortierung, gruppe, CompareMethod.Text) = 0 Then
        'Gruppe fehlt noch in sortierung
        If sortierung = "" Then
          sortierung = gruppe
        Else
          sortierung = gruppe & "," & sortierung
        End If
      End If

      sortierung = getFullSortierungServer(def, sortierung)
      ' Rows are read with rights checked and filtered (checkAndFilter). A Nothing recordset gives
      ' a Nothing result, not an empty list.
      rs = datenordnerBenutzer.openRecordset(def, selektion, sortierung, feldListe, maxRecords, False, delAuswahl, typCheckRecht.checkAndFilter)
      If rs Is Nothing Then Exit Function

      'Fügt sofern gewünscht die Spaltenbezeichnungen ein
      If inclListenSpalten Then
        'ersten Datensatz eintragen mit Spaltenbezeichnungen
        resultRecord = New ClassDbRecord(False)
        resultRecord.Add("system_idObject", IDObjekt)
        resultRecord.Add("icon", def.actBildIndex)
        resultRecord.Add("system_ID", "")
        resultRecord.Add("gruppe", "")
        resultRecord.Add("kurzinfo", def.actBezeichnung)
        ' listeEigenschaften is set only when inclListenSpalten is True, and the same flag guards
        ' every use of it.
        resultRecord.Add("anzahlSpalten", listeEigenschaften.Count)
        iEig = 1
        For Each eigenschaft In listeEigenschaften
          resultRecord.Add("spalte" & CStr(iEig), eigenschaft.actBezeichnung)
          resultRecord.Add("hervorgehoben" & CStr(iEig), eigenschaft.actDatenHervorgehoben)
          resultRecord.Add("gebundenAn" & CStr(iEig), eigenschaft.actGebundenAn)
          iEig = iEig + 1
        Next
        records.Add(resultRecord)
      End If

      'Jeden Datensatz verarbeiten
      For Each sourceRecord In rs
        ' IDObjekt and def are overwritten per row from its system_idObject. Rows whose object
        ' definition can no longer be found are skipped.
        IDObjekt = nzStr(sourceRecord.getValue("system_idObject", True))

        def = datenordnerBenutzer.getObjektDefinition(IDObjekt, True)
        If def Is Nothing Then Continue For   'Falls Objekt nicht mehr vorhanden

        'Gruppenfeld als Text rausholen
        If feldIDAbsender Is Nothing Then
          gruppeText = ""
        Else
          ' The group value is converted to display text through the group property found on the
          ' originally requested object.
          gruppeText = datenordnerBenutzer.actDatenordnerZugriffServer.eigenschaftToString(feldIDAbsender, sourceRecord.getValue(gruppe, True), True, False, Nothing)
        End If

        'Record aufbereiten
        v = nzStr(sourceRecord.getValue("system_ID", True))
        kurzinfo = datenordnerBenutzer.actDatenordnerZugriffServer.recordToKurzinfo(def, v, sourceRecord, True)
        resultRecord = New ClassDbRecord(False)
        resultRecord.Add("system_idObject", IDObjekt)
        resultRecord.Add("icon", def.actBildIndex)
        resultRecord.Add("system_ID", v)
        resultRecord.Add("gruppe", gruppeText)
        resultRecord.Add("kurzinfo", kurzinfo)
        If inclListenSpalten Then
          resultRecord.Add("anzahlSpalten", listeEigenschaften.Count)
          iEig = 1
          For Each eigenschaft In listeEigenschaften
            ' Each list column is read by its property's bound field and converted to display
            ' text; the texts are numbered spalte1, spalte2 and so on, matching the header row.
            wert = sourceRecord.getValue(eigenschaft.actGebundenAn, True)
            klartext = datenordnerBenutzer.actDatenordnerZugriffServer.eigenschaftToString(eigenschaft, wert, True, False, Nothing)
            resultRecord.Add("spalte" & CStr(iEig), klartext)
            iEig = iEig + 1
          Next
        End If
        records.Add(resultRecord)

      Next

      loadKurzinfosEx = records


    Catch ex As Exception
      showError(ex, 0, "")
    End Try

  End Function

  'Volltextsuche
  'Falls Text bezeichnung enthält => setze selektion zurück
  'DB absuchen nach IDListe aller DS des Objektes
  'In Result eintragen als Records
  Public Function loadRecordsVolltextSucheEx(ByVal datenordnerBenutzer As ClassDatenordnerBenutzerServer, _
                                              ByVal suchWerte As Collection, _
                                              ByVal IDObjekt As String, _
                                              ByVal felder As String, _
                                              ByVal selektion As String, _
                                              ByVal sortierung As String, _
                                              Optional ByVal maxRecords As Integer = 0, _
                                              Optional ByVal inclKlartext As Boolean = False, _
                                              Optional ByVal delAuswahl As deleteAuswahl = deleteAuswahl.nurAktive, _
                                              Optional ByVal fortschritt As ClassFortschritt = Nothing) _
                                              As ClassDbRecordList
    ' Runs the full-text search for suchWerte, then loads the object's records restricted to the
    ' IDs it found, using the given fields, sort order, limit and delete scope. A Nothing ID
    ' collection returns Nothing. An empty one loads with selection 1=0, which matches no row.
    Dim def As ClassObjektDefinition
    Dim volltextSuche As ClassVolltextsuche
    Dim thread As System.Threading.Thread
    Dim IDListe As String

    loadRecordsVolltextSucheEx = Nothing

    Try
      def = datenordnerBenutzer.getObjektDefinition(IDObjekt, True)
      If def Is Nothing Then Exit Function

      'Hier Server-Version von ClassVolltextsuche aufrufen (Parallel-Thread erzeugen)
      volltextSuche = New ClassVolltextsuche(suchWerte, datenordnerBenutzer, def, selektion, delAuswahl, fortschritt)
      thread = New System.Threading.Thread(AddressOf volltextSuche.volltextsuche)
      ' The search runs on its own single-threaded-apartment thread. Join blocks until it
      ' finishes, so the call stays synchronous for the caller.
      thread.SetApartmentState(System.Threading.ApartmentState.STA)
      thread.Start()
      thread.Join()
      If volltextSuche.actIDs Is Nothing Then Exit Function

      'Selektion auf die gefundenen ID's einschränken
      If volltextSuche.actIDs.Count = 0 Then
        selektion = "1=0"
      Else
        'In 'selektion' Selektion einbauen, die DS-Liste auf die ID-Liste einschränkt
        IDListe = collectionToListeSQL(volltextSuche.actIDs, ",", dbFeldTyp.typText)
        ' The found IDs are joined into an SQL list for system_ID IN (...) and combined with the
        ' caller's selection by AND.
        selektion = appendBedingung(selektion, "system_ID IN (" & IDListe & ")", "AND")
      End If

      loadRecordsVolltextSucheEx = datenordnerBenutzer.openRecordsetEx(def, felder, selektion, sortierung, maxRecords, inclKlartext, delAuswahl)


    Catch ex As Exception
      showError(ex, 0, "")

    End Try

  End Function

  'Alle Objekte eines Typs laden und prüfen, ob User-Selektion die angegebene Instanz nicht umfasst
  Public Function getAuswandererEx(ByVal datenordnerBenutzer As ClassDatenordnerBenutzerServer, _
                                   ByVal IDObjekt As String, _
                                   ByVal abDatum As Object) As ClassDbRecordList
    ' Returns records that hold only IDInstanz for rows of the object, within the user's
    ' open-right selection and optionally changed after abDatum. A row qualifies when an owner
    ' entry in its system_changes history matches the user's filter, or is empty while records
    ' without owner are shown. Objects without a user filter, unknown objects and errors give an
    ' empty or partly filled list, never Nothing.
    Dim records As ClassDbRecordList
    Dim def As ClassObjektDefinition
    Dim selektion, feldliste As String
    Dim IDInstanz As String
    Dim protokollChanges As String
    Dim feld As ClassProtokollFeld
    Dim change As ClassProtokollChange
    Dim record As ClassDbRecord
    Dim auswandererRecord As ClassDbRecord


    'Die Instanzen des Objektes laden mit leerer Benutzer-Selektion ("true")
    'Jede Instanz eins nach dem anderen mit checkRecordRecht einlesen, Instanz der Infoliste hinzufügen, falls user verfügt
    getAuswandererEx = New ClassDbRecordList()

    Try
      def = datenordnerBenutzer.getObjektDefinition(IDObjekt, True)
      If def Is Nothing OrElse def.actNoUserFilter Then Exit Function

      feldliste = "system_ID, system_idObject, system_changes"
      selektion = datenordnerBenutzer.getObjektSelektionx(def, deleteAuswahl.nurAktive, typRechtAktion.öffnen, typCheckRecht.checkAndFilter, True)
      If abDatum IsNot Nothing Then
        Dim sqlAbDatum As String
        ' When abDatum is given, rows whose change time is null are excluded, as are rows changed
        ' at or before abDatum.
        sqlAbDatum = "not system_last_change_at is null" _
                                 & " AND system_last_change_at>" & sqlDateTime(CDate(abDatum), True)
        selektion = appendBedingung(selektion, sqlAbDatum, "AND")
      End If

      records = datenordnerBenutzer.actDbInterface.loadRecords(def.actTableName, selektion, feldliste, "", 0)
      If records Is Nothing Then Exit Function

      'Alle Datensätze verarbeiten
      For Each record In records
        IDInstanz = nzStr(record.getValue("system_ID", True))
        protokollChanges = nzStr(record.getValue("system_changes", True))

        'Userfeld finden und oberste Userzeit rauspicken
        feld = New ClassProtokollDatensatz(def.actTableName, protokollChanges).findFeld("system_IDUserGroupOwner")
        If feld IsNot Nothing Then
          For Each change In feld.actÄnderungen
            Dim IDUser As String = nzStr(change.actText)
            ' An owner entry qualifies if it intersects the user's filter, or if it is empty and
            ' the filter shows records without owner.
            If ((datenordnerBenutzer.actBenutzerServer.actUserFilter.hatSchnittmenge(IDUser) _
                  Or (datenordnerBenutzer.actBenutzerServer.actUserFilter.actShowRecordsOhneUser And IDUser = ""))) Then
              auswandererRecord = New ClassDbRecord(True)
              auswandererRecord.setValue("IDInstanz", IDInstanz, True)
              getAuswandererEx.Add(auswandererRecord)
              ' One qualifying entry is enough, so each instance is added at most once.
              Exit For
            End If
            ' Scanning of a row's history stops at the first entry saved at or before abDatum.
            ' Because this test comes after the owner test, that entry itself can still qualify.
            If abDatum IsNot Nothing AndAlso change.actSave.actDatum <= CDate(abDatum) Then Exit For
          Next
        End If

      Next

    Catch ex As Exception
      showError(ex, 0, "")
    End Try

  End Function

  ''' <summary>
  ''' Fills syncField of Data_Verträge from Vertragsnummer, cleaned in the database and stripped of
  ''' leading zeros. It covers only rows changed since the last run, or all rows when
  ''' LastInitSyncFields is empty, and then stores the run time in that System option.
  ''' </summary>
  Public Function initAbgleichFelderEx(ByVal datenordnerBenutzer As ClassDatenordnerBenutzerServer) As Boolean
    Dim feld, sql As String
    Dim selektion As String = ""
    Dim lastInit As Date?
    Dim kürzeZahlen, führendeNullErsetzen As Boolean

    initAbgleichFelderEx = Nothing

    ' With both flags set to True here, the expression used is aBFunctionTelNrBereinigen with
    ' leading zeros removed.
    kürzeZahlen = True
    führendeNullErsetzen = True

    Try
      lastInit = datenordnerBenutzer.getGlobalDbOption("System", "LastInitSyncFields", dbFeldTyp.typDatumUhrzeit, Nothing, False)
      If kürzeZahlen Then
        feld = "dbo.aBFunctionTelNrBereinigen(Vertragsnummer,0,0)"
      Else
        feld = "dbo.aBCutSonderzeichen(Vertragsnummer)"
      End If
      If führendeNullErsetzen Then
        ' Zeros become spaces, leading spaces are trimmed, and the spaces become zeros again. For
        ' example, 01020 becomes " 1 2 ", then "1 2 ", then 1020.
        feld = "REPLACE(LTRIM(REPLACE(" & feld & ", '0', ' ')),' ','0')"
      End If

      If lastInit IsNot Nothing Then selektion = "system_last_change_at>" & objToSqlConst(lastInit, dbFeldTyp.typDatumUhrzeit, True, "'")
      ' Assigning system_last_change_at to itself leaves the row timestamps as they were, so this
      ' update does not make rows look newer than lastInit.
      sql = "UPDATE Data_Verträge SET system_last_change_at=system_last_change_at, syncField=" & feld
      If selektion <> "" Then sql = sql & " WHERE " & selektion
      ' The run time is captured before the update and stored only if it succeeds. Rows changed
      ' later then fall inside the next run's selection.
      lastInit = Now
      If Not executeSqlDirekt(datenordnerBenutzer, sql) Then Exit Function

      datenordnerBenutzer.setGlobalDbOption("System", "LastInitSyncFields", dbFeldTyp.typDatumUhrzeit, lastInit)

      initAbgleichFelderEx = True


    Catch ex As Exception
      showError(ex, 0, "")
    End Try

  End Function

  ''' <summary>
  ''' Clearing LastInitSyncFields makes the next initAbgleichFelderEx run update every row of
  ''' Data_Verträge.
  ''' </summary>
  Private Sub resetLastSyncFieldZeitpunkt(ByVal datenordnerBenutzer As ClassDatenordnerBenutzer)
    Try
      datenordnerBenutzer.setGlobalDbOption("System", "LastInitSyncFields", dbFeldTyp.typDatumUhrzeit, Nothing)

    Catch ex As Exception
      showError(ex, 0, "")
    End Try

  End Sub

  ''' <summary>
  ''' Executes an SQL statement directly on the user's database interface and returns its success.
  ''' initAbgleichFelderEx and setIDMasterbestandEx use it.
  ''' </summary>
  Public Function executeSqlDirekt(ByVal datenordnerBenutzer As ClassDatenordnerBenutzerServer, ByVal sql As String) As Boolean
    executeSqlDirekt = False

    Try
      executeSqlDirekt = datenordnerBenutzer.actDbInterface.execute(sql, True, "", True)

    Catch ex As Exception
      showError(ex, 0, "")
    End Try

  End Function

  'Liste der properties mit Filter abholen
  Public Function getEigenschaftenEx(ByVal datenordnerBenutzer As ClassDatenordnerBenutzerServer, _
                                      ByVal IDObjekt As String) As ClassDbRecordList
    ' Returns the records of an object's default properties. "0" selects the system properties
    ' with def Nothing. Only properties whose actDefHauptgruppe is the very same definition
    ' instance (an Is comparison) are kept. For "0", that means only properties without a main
    ' group.
    Dim def As ClassObjektDefinition
    Dim eigs As Collection
    Dim iEig As ClassObjektEigenschaft

    getEigenschaftenEx = Nothing

    Try
      'Falls System-Objekt gewünscht
      If IDObjekt = "0" Then
        def = Nothing
        eigs = datenordnerBenutzer.actDatenordnerZugriff.actMasken.getSystemEigenschaften()
      Else
        def = datenordnerBenutzer.getObjektDefinition(IDObjekt, True)
        If def Is Nothing Then Exit Function

        eigs = def.getDefaultEigenschaften()
      End If
      If eigs Is Nothing Then Exit Function

      getEigenschaftenEx = New ClassDbRecordList()
      For Each iEig In eigs
        If iEig.actDefHauptgruppe Is def Then
          getEigenschaftenEx.Add(iEig.actRecord)
        End If
      Next

    Catch ex As Exception
      showError(ex, 0, "")
    End Try

  End Function

  'Auswahlliste Definition holen
  Public Function getAuswahllisteRecordEx(ByVal datenordnerBenutzer As ClassDatenordnerBenutzerServer, _
                                          ByVal IDListe As String) As ClassDbRecord
    ' Returns the auto-insert flag, the data type as an integer, the coded flag and the name of a
    ' selection list, or Nothing for an unknown list.
    Dim liste As ClassAuswahlliste

    getAuswahllisteRecordEx = Nothing

    Try
      liste = datenordnerBenutzer.actDatenordnerZugriffServer.actMasken.getAuswahlliste(IDListe)
      If liste Is Nothing Then Exit Function

      getAuswahllisteRecordEx = New ClassDbRecord(False)
      getAuswahllisteRecordEx.Add("actAutoInsert", liste.actAutoInsert)
      getAuswahllisteRecordEx.Add("actDatentyp", CInt(liste.actDatentyp))
      getAuswahllisteRecordEx.Add("actKodiert", liste.actKodiert)
      getAuswahllisteRecordEx.Add("actName", liste.actName)


    Catch ex As Exception
      showError(ex, 0, "")
    End Try

  End Function


  'auswahlliste Items holen
  Public Function getAuswahllisteWerteEx(ByVal datenordnerBenutzer As ClassDatenordnerBenutzerServer, _
                                         ByVal IDListe As String) As ClassDbRecordList
    ' Returns the items of a selection list as getListe delivers them, or Nothing for an unknown
    ' list.
    Dim liste As ClassAuswahlliste

    getAuswahllisteWerteEx = Nothing

    Try
      liste = datenordnerBenutzer.actDatenordnerZugriff.actMasken.getAuswahlliste(IDListe)
      If liste Is Nothing Then Exit Function

      getAuswahllisteWerteEx = liste.getListe()


    Catch ex As Exception
      showError(ex, 0, "")
    End Try

  End Function

  'Zum FilterBasis selektion die Einschraenkung auf Objekt und Elternobjekte hinzufügen
  Public Function getObjektFilterBasis(ByVal def As ClassObjektDefinition, ByVal feld As String, Optional ByVal inklSystemObjekt As Boolean = False) As String
    ' Builds "feld IN (...)" from the object's ID and the IDs of every ancestor along
    ' actAbleitungVater, optionally followed by '0'. Example: object B derived from A, with
    ' inklSystemObjekt, gives IDobject IN ('B', 'A', '0'). A Nothing def with the flag off yields
    ' "feld IN ()".
    Dim pflicht As String = ""

    'Alle obejkte durchlaufen
    getObjektFilterBasis = ""
    Try
      Do While Not def Is Nothing
        'IDObjekt einsetzen in die pflichtBedingung
        If pflicht <> "" Then pflicht = pflicht & ", "
        pflicht = pflicht & "'" & def.actIDObjekt & "'"
        def = def.actAbleitungVater
      Loop

      If inklSystemObjekt Then
        If pflicht <> "" Then pflicht = pflicht & ", "
        pflicht = pflicht & "'0'"
      End If

      getObjektFilterBasis = feld & " IN (" & pflicht & ")"

    Catch ex As Exception
      showError(ex, 0, "")
    End Try

  End Function

  ''' <summary>
  ''' Sets IDMasterbestand on every row of table info, with quotes in the ID doubled so the literal
  ''' stays intact.
  ''' </summary>
  Public Function setIDMasterbestandEx(ByVal datenordnerBenutzer As ClassDatenordnerBenutzerServer, ByVal IDMasterBestand As String) As Boolean
    Dim sql As String

    setIDMasterbestandEx = False

    Try
      sql = "UPDATE info SET IDMasterbestand = '" & Replace(IDMasterBestand, "'", "''") & "'"
      setIDMasterbestandEx = executeSqlDirekt(datenordnerBenutzer, sql)

    Catch ex As Exception
      showError(ex, 0, "")
    End Try

  End Function


  ''' <summary>
  ''' Stamps system_id_replication with newIDAbgleich, then saves through saveRecordEx. Every record
  ''' written by syncRecordEx therefore carries the caller's replication ID. On failure a message
  ''' naming the record's ID is shown and False is returned.
  ''' </summary>
  Public Function saveDatensatz(ByVal datenordnerBenutzer As ClassDatenordnerBenutzerServer, ByVal def As ClassObjektDefinition, ByVal record As ClassDbRecord, ByVal newIDAbgleich As String) As Boolean
    Dim ID As String

    saveDatensatz = False

    Try
      'Datenbankfelder abfüllen
      record.setValue("system_id_replication", newIDAbgleich, False)
      If Not datenordnerBenutzer.saveRecordEx(record, def.actIDObjekt, False, False, False, False) Then
        ID = nzStr(record.getValue("system_ID", True))
        aBMsgBox("Der Datensatz mit der ID '{Info1}' konnte nicht gespeichert werden!", ID, "", "", False, System.Windows.MessageBoxImage.None, False)
        Exit Function
      End If
      saveDatensatz = True

    Catch ex As Exception
      showError(ex, 0, "")
    End Try

  End Function


  ''' <summary>
  ''' Loads the name column of the non-deleted Users_Groups rows of one fixed system_idObject,
  ''' sorted by name.
  ''' </summary>
  Public Function doGetBenutzerListe(ByVal dbInterface As ClassDatenbank) As ClassDbRecordList
    Dim sql As String

    doGetBenutzerListe = Nothing

    Try
      'Benutzerliste holen nach Root
      sql = "system_delete_at IS NULL AND system_idObject='43957381'"
      doGetBenutzerListe = dbInterface.loadRecords("Users_Groups", sql, "[name]", "[name]", 0)

    Catch ex As Exception
      showError(ex, 0, "")

    End Try

  End Function


  ''' <summary>
  ''' True when dLookupSel finds a non-empty system_ID in Users_Groups for that same fixed object
  ''' ID. No delete filter is applied, so deleted rows count too.
  ''' </summary>
  Public Function istBenutzerVorhanden(ByVal dbInterface As ClassDatenbank) As Boolean
    Dim sql As String
    Dim result As Object = Nothing
    Dim IDBenutzer As String

    istBenutzerVorhanden = False

    Try
      'IDBenutzer holen
      sql = "system_idObject='43957381'"
      If Not dbInterface.dLookupSel("Users_Groups", "system_ID", sql, result, "", "") Then Exit Function
      IDBenutzer = nzStr(result)

      istBenutzerVorhanden = IDBenutzer <> ""


    Catch ex As Exception
      showError(ex, 0, "")

    End Try

  End Function


  ''' <summary>
  ''' Loads the counter row from auto_values, or creates one in memory starting at 1. It forms
  ''' candidates from the mask and counter and tests each against feld in the target table. It then
  ''' stores next_number one past the chosen value. Returns "" for an empty ID or on failure.
  ''' </summary>
  Public Function getNextFreeAutoValue(ByVal dbInterface As ClassDatenbank, ByVal IDAutoValue As String, ByVal tabelle As String, ByVal feld As String, _
                                       ByVal datentypDb As dbFeldTyp, ByVal vorsatz As String) As String
    Dim recAutoValue, recPrüfen As ClassDbRecord
    Dim autoValueMask, sql As String
    Dim nextNumber As Integer

    recAutoValue = Nothing
    recPrüfen = Nothing
    getNextFreeAutoValue = ""

    Try
      If IDAutoValue = "" Then Exit Function
      'AutoValue-Wert einlesen
      If Not dbInterface.loadRecord(recAutoValue, "auto_values", IDAutoValue, "system_ID,mask,next_number", "system_ID", dbFeldTyp.typText, True) Then Exit Function
      Dim noRecord As Boolean = recAutoValue Is Nothing
      If noRecord Then
        'Fall AutoValue-Wert nicht vorhanden
        recAutoValue = createNewDbRecord("system_ID", IDAutoValue)
        If recAutoValue Is Nothing Then Exit Function
        recAutoValue.setValue("system_idObject", ModulObjTypConst.IDObjektAutoValues, True)
        recAutoValue.setValue("mask", Nothing, True)
        recAutoValue.setValue("next_number", 1, True)
      End If

      autoValueMask = nzStr(recAutoValue.getValue("mask", True))
      nextNumber = nzInt(recAutoValue.getValue("next_number", True))

      'Falls keine Maske vorhanden: Wert zurückgeben
      If autoValueMask <> "" And InStr(autoValueMask, "#") = 0 Then
        'Fall keine Maske
        getNextFreeAutoValue = autoValueMask
        If noRecord Then GoTo Ende
        Exit Function
      End If

      Do
        'Maske vorhanden: Neuen AutoValue-Zähler einsetzen
        If autoValueMask = "" Then
          getNextFreeAutoValue = CStr(nextNumber)
        Else
          ' Example: mask R-#, counter 7 and prefix X give XR-7, and an empty mask gives X7. If
          ' XR-7 is already used, the loop tries XR-8.
          getNextFreeAutoValue = textErsetzen(autoValueMask, "#", CStr(nextNumber), CompareMethod.Text)
        End If
        getNextFreeAutoValue = vorsatz & getNextFreeAutoValue

        'Checken, ob Nummer schon verwendet
        sql = getFeldSelektion(feld, datentypDb, getNextFreeAutoValue, False, dbFeldTyp.typUnbekannt, "", "", True)
        ' A False from loadRecordSel counts as unused and ends the search; a found row moves on to
        ' the next number.
        If Not dbInterface.loadRecordSel(recPrüfen, tabelle, sql, "system_ID", False, "") Then
          'Nummer nicht verwendet
          Exit Do

        Else
          'Fall Nummer schon verwendet: Nächste Zahl testen
          nextNumber = nextNumber + 1

        End If
      Loop

      'Nummer nicht verwendet : Next Number hochsetzen
      recAutoValue.setValue("next_number", nextNumber + 1, True)

Ende:
      ' Writes the counter row by system_ID. For the fixed-value case this is reached only when
      ' the row was newly created.
      dbInterface.update("auto_values", "system_ID", recAutoValue, dbFeldTyp.typText, False)


    Catch ex As Exception
      showError(ex, 0, "")

    End Try

  End Function

  'Benutzer anlegen
  Public Function doBenutzerEinfügen(ByVal dbInterface As ClassDatenbank, _
                                     ByVal benutzerName As String, ByVal kennwort As String, _
                                     ByVal isAdmin As Boolean, ByVal kundennummer As String, _
                                     ByVal applListe As String) _
                                     As String
    ' Ensures the four standard groups exist, keeping existing ones. It then creates a user with a
    ' GUID ID, the converted password, parent group admins or users depending on isAdmin, and an
    ' options string with ModulFilter set to noFilter. Returns the new ID, or "" if any step
    ' fails.
    Dim IDBenutzer As String
    Dim newUser As ClassDbRecord
    Dim parameter As ClassParameter

    doBenutzerEinfügen = ""

    Try
      If Not insertStandardGruppen(dbInterface, False) Then Exit Function

      'Benutzer anlegen
      IDBenutzer = newGUID()
      newUser = createNewDbRecord("system_ID", IDBenutzer)
      If newUser Is Nothing Then Exit Function

      'Option: User-Filterung
      parameter = New ClassParameter("", "")
      parameter.setPara("Module", "ModulFilter", dbFeldTyp.typGanzeZahl, optionUserFilter.noFilter)

      newUser.setValue("system_idObject", ModulObjTypConst.IDObjektBenutzer, True)
      newUser.setValue("name", benutzerName, True)
      newUser.setValue("password", konvertString(kennwort), True)
      newUser.setValue("idparent_user_group", If(isAdmin, "admins", "users"), True)
      newUser.setValue("optionFilter", 1, True)
      newUser.setValue("options", parameter.getParaString, True)
      If Not dbInterface.update("Users_Groups", "system_ID", newUser, dbFeldTyp.typText, False) Then Exit Function
      doBenutzerEinfügen = IDBenutzer

    Catch ex As Exception
      showError(ex, 0, "")
    End Try

  End Function

  'Standard-Gruppen aufsetzen
  Public Function insertStandardGruppen(ByVal dbInterface As ClassDatenbank, Optional ByVal überschreiben As Boolean = False) As Boolean
    Dim recht As ClassRecht
    Dim datensatzRecht As ClassDatensatzRecht
    Dim dataRechtText As String

    insertStandardGruppen = False

    Try
      'Berechtigung für Administratoren anpassen
      recht = New ClassRecht(typRecht.unbekannt, typRecht.erben, typRecht.erben, typRecht.erben)
      datensatzRecht = New ClassDatensatzRecht("root", recht)
      dataRechtText = datensatzRecht.toText()

      If Not gruppeAnlegen(dbInterface, "standard", "Standard", optionUserFilter.groupFilter, dataRechtText, "", überschreiben) Then Exit Function
      If Not gruppeAnlegen(dbInterface, "kundenportal", "Kundenportal", optionUserFilter.groupFilter, dataRechtText, "", überschreiben) Then Exit Function
      ' admins and users get standard as parent group; standard and kundenportal get an empty
      ' parent. The groups are created in order, and the first failure stops the rest.
      If Not gruppeAnlegen(dbInterface, "admins", "Administratoren", optionUserFilter.groupFilter, dataRechtText, "standard", überschreiben) Then Exit Function
      If Not gruppeAnlegen(dbInterface, "users", "Benutzer", optionUserFilter.groupFilter, dataRechtText, "standard", überschreiben) Then Exit Function
      insertStandardGruppen = True

    Catch ex As Exception
      showError(ex, 0, "")
    End Try

  End Function

  'Standard-Gruppe anlegen
  Private Function gruppeAnlegen(ByVal dbInterface As ClassDatenbank, ByVal id As String, ByVal name As String, ByVal optionFilter As optionUserFilter, ByVal systemRights As String, ByVal parentGroup As String, _
                                 ByVal überschreiben As Boolean) _
                                 As Boolean
    ' An existing group is left untouched and reported as success unless überschreiben is set. A
    ' new group is created with the groups object ID. Name, filter option, rights and parent are
    ' then written.
    Dim userGroup As ClassDbRecord = Nothing

    gruppeAnlegen = False

    Try
      'Existieren schon Gruppen?
      If Not dbInterface.loadRecord(userGroup, "Users_Groups", id, "*", "system_ID", dbFeldTyp.typText, True) Then Exit Function
      If userGroup Is Nothing Then
        userGroup = createNewDbRecord("system_ID", id)
        userGroup.setValue("system_idObject", ModulObjTypConst.IDObjektGruppen, True)
      Else
        If Not überschreiben Then
          gruppeAnlegen = True
          Exit Function
        End If
      End If

      userGroup.setValue("name", name, True)
      userGroup.setValue("optionFilter", optionFilter, True)
      userGroup.setValue("systemRights", systemRights, True)
      userGroup.setValue("idparent_user_group", parentGroup, True)
      gruppeAnlegen = dbInterface.update("Users_Groups", "system_ID", userGroup, dbFeldTyp.typText, False)

    Catch ex As Exception
      showError(ex, 0, "")
    End Try

  End Function


  Public Function loadRecordsKurzinfoEx(ByVal datenordnerBenutzer As ClassDatenordnerBenutzerServer, ByVal IDObjekt As String, ByVal gruppenFeld As String, _
                             ByVal selektion As String, ByVal sortierung As String, Optional ByVal maxRecords As Integer = 0, _
                             Optional ByVal inclKlartext As Boolean = False, Optional ByVal delAuswahl As deleteAuswahl = deleteAuswahl.nurAktive) _
                             As ClassDbRecordList
    Dim def As ClassObjektDefinition
    Dim feldListe As String

    loadRecordsKurzinfoEx = Nothing

    Try
      def = datenordnerBenutzer.getObjektDefinition(IDObjekt, True)
      If def Is Nothing Then Exit Function
      ' The full server sort order is built only when clear text is requested; otherwise
      ' sortierung is passed as given.
      If inclKlartext Then
        sortierung = getFullSortierungServer(def, sortierung)
      End If
      feldListe = getKurzinfoFeldListe(def, gruppenFeld, True)

      'Recordliste holen
      loadRecordsKurzinfoEx = datenordnerBenutzer.openRecordset(def, selektion, sortierung, feldListe, maxRecords, inclKlartext, delAuswahl, typCheckRecht.checkAndFilter)


    Catch ex As Exception
      showError(ex, 0, "")
    End Try

  End Function

  '(Kurzinfo ist mit der KopfGruppe verbunden)
  Public Function getKurzinfoFeldListe(ByVal def As ClassObjektDefinition, ByVal gruppenFeld As String, ByVal inclSystem As Boolean) As String
    ' Starts from the short-info properties of the main group, then adds the group field and, with
    ' inclSystem, system_ID, system_idObject and system_delete_at, unless they are already
    ' present. Returns "" when there are no short-info properties.
    Dim feldListe As String = ""
    Dim eigenschaften As Collection

    Try
      eigenschaften = def.actHauptGruppe.actEigenschaften.getKurzinfoEigenschaften()
      If eigenschaften Is Nothing Then Return feldListe
      feldListe = eigenschaftenToFelder(eigenschaften, True)

      'Gruppen-Feld aufnehmen
      If gruppenFeld <> "" Then Call insertFeld(feldListe, eigenschaften, gruppenFeld, "")

      'allgemeine Felder anfügen
      If inclSystem Then
        ' Passing gruppenFeld as the skip name keeps a system field from being added twice when it
        ' is also the group field.
        Call insertFeld(feldListe, eigenschaften, "system_ID", gruppenFeld)
        Call insertFeld(feldListe, eigenschaften, "system_idObject", gruppenFeld)
        Call insertFeld(feldListe, eigenschaften, "system_delete_at", gruppenFeld)
      End If


    Catch ex As Exception
      showError(ex, 0, "")
    End Try

    Return feldListe

  End Function

  Private Sub insertFeld(ByRef felder As String, ByVal eigenschaften As Collection, ByVal feld As String, Optional ByVal gruppenfeld As String = "")
    Dim myQS, myQE As String

    myQS = ""
    myQE = ""

    Try
      ' The field is skipped when eigenschaften holds it as a key, or when it equals the group
      ' field ignoring case. For example, System_ID is skipped when the group field is system_ID.
      If eigenschaften.Contains(feld) OrElse feld.ToLower = gruppenfeld.ToLower Then Exit Sub 'schon vorhanden
      getQuote(myQS, myQE) 'Quote-Zeichen gemäss Datenbank holen

      If felder <> "" Then felder = felder & ","
      felder = felder & myQS & feld & myQE


    Catch ex As Exception
      showError(ex, 0, "")
    End Try

  End Sub

  ''' <summary>
  ''' Returns the file's change date, length, write protection and version under ASCII-spelled keys,
  ''' or Nothing when getFileInfo finds no file info.
  ''' </summary>
  Public Function getFileInfoEx(ByVal datei As String) As ClassDbRecord
    Dim info As ClassFileInfo

    getFileInfoEx = Nothing

    Try
      info = getFileInfo(datei)
      If info Is Nothing Then Exit Function

      getFileInfoEx = New ClassDbRecord(False)
      getFileInfoEx.Add("actAenderungsDatum", info.actÄnderungsDatum)
      getFileInfoEx.Add("actLaenge", info.actLänge)
      getFileInfoEx.Add("actSchreibschutz", info.actSchreibschutz)
      getFileInfoEx.Add("actVersion", info.actVersion)

    Catch ex As Exception
      showError(ex, 0, "")

    End Try
  End Function

  Public Function getRecordOhneRechtePrüfungEx(ByVal datenordnerBenutzer As ClassDatenordnerBenutzerServer, ByVal IDObjekt As String, ByVal IDInstanz As String) As ClassDbRecord
    Dim records As ClassDbRecordList
    Dim feldliste As String
    Dim def As ClassObjektDefinition

    getRecordOhneRechtePrüfungEx = Nothing

    Try
      If IDInstanz = "" Then Exit Function
      def = datenordnerBenutzer.getObjektDefinition(IDObjekt, True)
      If def Is Nothing Then Exit Function

      'openRecordSet aufrufen mit selektion "ID='IDInstanz'"
      'Einen Datensatz rausnehmen und als ClassDbRecord in Result eintragen
      feldliste = getFeldListe(def, datenordnerBenutzer, False)
      ' Reads one active record by ID with noCheckAndNoFilter, so neither rights nor user filter
      ' apply. Quotes in the ID are doubled, and the first record of the list (index 1) is
      ' returned.
      records = datenordnerBenutzer.openRecordset(def, "system_ID='" & Replace(IDInstanz, "'", "''") & "'", "", feldliste, 0, False, deleteAuswahl.nurAktive, typCheckRecht.noCheckAndNoFilter)
      If records Is Nothing OrElse records.Count = 0 Then Exit Function
      getRecordOhneRechtePrüfungEx = records.getRecord(1)

    Catch ex As Exception
      showError(ex, 0, "")

    End Try


  End Function

  'db-felder suchen, welche für das objekt frei sind
  Public Function getFreieDbFelderEx(ByVal datenordnerBenutzer As ClassDatenordnerBenutzerServer, ByVal IDObjekt As String, _
                                     ByVal inklNotUserDefineableFields As Boolean) As ClassDbRecordList
    ' Lists the columns of the object's table that no property of the object is bound to. A column
    ' is offered only when its matching deleted property record is neither a system property nor
    ' marked overwrite. It must also not be a standard system property, not be defined in derived
    ' objects, and be user-definable unless inklNotUserDefineableFields is set.
    Dim tabFelder, result As ClassDbRecordList
    Dim defTabFelder As ClassObjektDefinition
    Dim feld As ClassDbRecord
    Dim feldname, selektion As String
    Dim proplookup As ClassDbRecord = Nothing

    getFreieDbFelderEx = Nothing

    Try
      result = New ClassDbRecordList
      ' The result is assigned before any check, so an unknown object or an aborted lookup returns
      ' an empty or partial list rather than Nothing.
      getFreieDbFelderEx = result
      defTabFelder = datenordnerBenutzer.getObjektDefinition(IDObjekt, True)
      If defTabFelder Is Nothing Then Exit Function

      tabFelder = datenordnerBenutzer.actDbInterface.getTabellenFelder(defTabFelder.actTableName)

      For Each feld In tabFelder

        feldname = nzStr(feld.getValue("COLUMN_NAME", True))

        If defTabFelder.findEigenschaft(feldname, False) Is Nothing Then  'Eigenschaft nicht am Objekt festgemacht
          ' The lookup matches deleted property records bound to this column, for no application
          ' or one in the current list, and for this object or any of its ancestors.
          selektion = "NOT system_delete_at IS NULL" _
                        & " AND (IDApplication IS NULL OR IDApplication IN (" & datenordnerBenutzer.actDatenordnerZugriff.actApplDef.actApplListe & "))" _
                        & "  AND bound_on='" & Replace(feldname, "'", "''") & "'" _
                        & " AND " & getObjektFilterBasis(defTabFelder, "IDobject", False)
          If Not datenordnerBenutzer.actDbInterface.loadRecordSel(proplookup, "Properties", selektion, "is_system_property,overwrite,vonVersion", True, "") Then Exit Function
          Dim istSystem, overwrite As Boolean
          If proplookup Is Nothing Then
            istSystem = False
            overwrite = False
          Else
            istSystem = CBool(proplookup.getValue("is_system_property", True))
            overwrite = CBool(proplookup.getValue("overwrite", True))
          End If

          ' Because And binds tighter than Or, a developer user gets every unbound column,
          ' whatever the other conditions.
          If Not istSystem And Not overwrite _
            And Not isStandardSystemProperty(feldname, True) _
            And Not eigenschaftInAbleitungenDefiniert(defTabFelder, feldname) _
            And (isUserDefinableField(datenordnerBenutzer.actDbInterface, defTabFelder.actIDObjekt, feldname) Or inklNotUserDefineableFields) _
            Or datenordnerBenutzer.actBenutzer.actIsEntwickler Then
            result.Add(feld)
          End If

        End If
      Next


    Catch ex As Exception
      showError(ex, 0, "")

    End Try

  End Function


  ''' <summary>
  ''' Opens the fixed database chosen by typ and returns it already open. The caller owns the
  ''' connection and must close it.
  ''' </summary>
  Public Function getSpezialDb(ByVal typ As typSpezialDb) As ClassDatenbank
    Dim db As ClassDatenbank = Nothing

    getSpezialDb = Nothing

    Try
      Select Case typ
        Case typSpezialDb.demoDb
          db = New ClassOleDbDatenbank(getTimeoutSec(), "D:\aB-Dorbenex Interessenten\aBDemoUsers.mdb", "", "", kennwortAnpassen("{database-password}"), "", oleTyp.oleAccess, False, False, "")

        Case typSpezialDb.updateLogDb
          db = New ClassMSSQLDatenbank(getTimeoutSec(), "sqlhost.example\LOGS", sqlLoggingDbName, "sa", kennwortAnpassen("{database-password}"), typAuthentifizierung.windows)
      End Select
      ' Enum values without a case leave db Nothing, so the result is Nothing.
      If db Is Nothing Then Exit Function

      If Not db.open() Then Exit Function
      getSpezialDb = db


    Catch ex As Exception
      showError(ex, 0, "")

    End Try

  End Function


  'DemoUser anlegen
  Public Function checkExistDemoUserOrdnerEx(ByVal demoMailadresse As String, ByVal datenordner As String, ByVal setLogin As Boolean, ByRef kontaktRecord As ClassDbRecord, Optional ByVal nurOnlineDemo As Boolean = False) As Boolean
    ' Looks up demoMailadresse in DemoUsers. An unknown address gives False, with kontaktRecord
    ' prepared as a new record holding EMail and every table column. A known address gives True;
    ' with nurOnlineDemo, it gives True only when onlineDemo is set and datenordner exists. On
    ' True with setLogin, lastLogin is updated.
    Dim db As ClassDatenbank = Nothing
    Dim onlineDemo As Boolean

    checkExistDemoUserOrdnerEx = False

    Try
      kontaktRecord = Nothing
      db = getSpezialDb(typSpezialDb.demoDb)
      If db Is Nothing Then Exit Function

      'DemoUsers in einer speziellen Datenbank prüfen, Datensatz öffnen
      If Not db.loadRecord(kontaktRecord, "DemoUsers", demoMailadresse, "*", "ID", dbFeldTyp.typText, True) Then Exit Function
      If kontaktRecord Is Nothing Then
        'Falls kein Eintrag vorhanden: neuen Eintrag vorbereiten
        kontaktRecord = New ClassDbRecord(True)
        kontaktRecord.setValue("EMail", demoMailadresse, True)
        updateKontaktRecordFelder(db, kontaktRecord)

      Else
        onlineDemo = CBool(kontaktRecord.getValue("onlineDemo", True))

        'Ordner als demoUser freigegeben, aber nicht für dich vorhanden?
        If nurOnlineDemo Then
          checkExistDemoUserOrdnerEx = onlineDemo AndAlso existOrdner(datenordner)
        Else
          checkExistDemoUserOrdnerEx = True
        End If

        If checkExistDemoUserOrdnerEx Then
          'Update lastLogin
          If setLogin Then
            kontaktRecord.setValue("lastLogin", Now, True)
            db.update("DemoUsers", "ID", kontaktRecord, dbFeldTyp.typText, False)
          End If
        End If

      End If


    Catch ex As Exception
      showError(ex, 0, "")
    Finally
      ' The demo database opened by getSpezialDb is closed on every path.
      If db IsNot Nothing Then db.close()

    End Try

  End Function


  ''' <summary>
  ''' Reads the DemoUsers columns through the OLE DB COLUMNS schema, restricted by table name. Each
  ''' column missing from kontaktRecord is added with a Nothing value, so the record carries every
  ''' column of the table.
  ''' </summary>
  Private Sub updateKontaktRecordFelder(ByVal db As ClassDatenbank, ByVal kontaktRecord As ClassDbRecord)
    Dim feldname As String
    Dim felderList As ClassDbRecordList
    Dim felderEintrag As ClassDbRecord

    Try
      felderList = db.getSchemaTable("COLUMNS", New String() {Nothing, Nothing, "DemoUsers", Nothing}, _
                                     "", "")
      For Each felderEintrag In felderList
        feldname = nzStr(felderEintrag.getValue("COLUMN_NAME", True))
        If Not kontaktRecord.existFeld(feldname) Then
          kontaktRecord.Add(feldname, Nothing)
        End If
      Next
      felderList = Nothing

    Catch ex As Exception
      showError(ex, 0, "")

    End Try

  End Sub


  'Definition der Auswahlliste zu einer Eigenschaft holen
  Public Function getAuswahllisteDef(ByVal applikation As ClassApplikation, ByVal eigenschaft As ClassObjektEigenschaft) As ClassAuswahllisteDef
    ' Chooses the list source in a fixed order: object-typed properties first, then property-typed
    ' ones, then a system table, then a list ID. A property matching none of these, or a list ID
    ' that resolves to no list, gives Nothing.
    Dim auswahlliste As ClassAuswahlliste
    Dim systemListe As ClassAuswahllisteSystem
    Dim filterListe As String

    getAuswahllisteDef = Nothing

    Try
      If eigenschaft.actTyp = eigenschaftTyp.Objekt Then
        getAuswahllisteDef = New ClassAuswahllisteDef(eigenschaft.actIDUnterobjekt, eigenschaft.actObjektFeld, eigenschaft.actSelektion, eigenschaft.actDefHauptgruppe, "", eigenschaftTyp.Objekt, Nothing)
      ElseIf eigenschaft.actTyp = eigenschaftTyp.Eigenschaft Then
        filterListe = getFilterEigenschaftenListe(applikation, eigenschaft, "")
        getAuswahllisteDef = New ClassAuswahllisteDef(ModulObjTypConst.IDObjektEigenschaften, "", filterListe, eigenschaft.actDefHauptgruppe, "bound_on", eigenschaftTyp.Eigenschaft, eigenschaft.getUnterObjektDefinition(Nothing))
      ElseIf eigenschaft.actAuswahlSystemTabelle <> "" Then
        systemListe = New ClassAuswahllisteSystem(eigenschaft.actMasken, eigenschaft.actAuswahlSystemTabelle, eigenschaft.actDatentypUser, eigenschaft.actAuswahlSystemInfoFeld, eigenschaft.actAuswahlSystemCodeFeld, eigenschaft.actAuswahlSystemDistinctSelection, eigenschaft.actAuswahlSystemSortierung, eigenschaft.actSelektion)
        getAuswahllisteDef = New ClassAuswahllisteDef(systemListe)
      ElseIf eigenschaft.actIDListe <> "" Then
        auswahlliste = eigenschaft.getAuswahlliste()
        If auswahlliste Is Nothing Then Exit Function
        getAuswahllisteDef = New ClassAuswahllisteDef(auswahlliste)
      End If

    Catch ex As Exception
      showError(ex, 0, "")
    End Try

  End Function

  'Selektion der Filter-Eigenschaften holen
  Public Function getFilterEigenschaftenListe(ByVal applikation As ClassApplikation, ByVal eigenschaft As ClassObjektEigenschaft, Optional ByVal IDUnterobjekt As String = "") As String
    ' Returns the property's selection with placeholders resolved against the sub-object
    ' definition. IDUnterobjekt defaults to the property's own sub-object. A Nothing property or
    ' an unknown sub-object gives 1=0, which matches no row.
    Dim def As ClassObjektDefinition

    getFilterEigenschaftenListe = ""

    Try
      If eigenschaft Is Nothing Then
        getFilterEigenschaftenListe = "1=0"
        Exit Function
      End If

      If IDUnterobjekt = "" Then IDUnterobjekt = eigenschaft.actIDUnterobjekt
      def = applikation.getObjektDefinition(IDUnterobjekt, True)
      If def Is Nothing Then
        getFilterEigenschaftenListe = "1=0"
        Exit Function
      End If

      getFilterEigenschaftenListe = checkSelektionPlatzhalter(applikation, Nothing, eigenschaft.actSelektion, def, Nothing)

    Catch ex As Exception
      showError(ex, 0, "")
    End Try

  End Function

End Module
