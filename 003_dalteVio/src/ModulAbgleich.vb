' Synchronises two applications in both their database contents and their file folders.
' makeDatenabgleich first transfers the structure tables (objects, properties, lists, list
' entries), then optionally the rights tables, then the data of each replicated object. For each
' object it goes through abgleichObjektDaten and exportObjektDaten, which stream changed records
' from the source and apply them with syncRecord or syncRecordEx. dateienAbgleich handles the file
' side: it copies template, query, formula and macro folders through ordnerAbgleichen and the
' recursive doVerzeichnisAbgleich, and the document archive through archivKopierenEx. All of these
' share one ClassFortschritt, and a False from its update ends the current step. Every public
' entry point catches its own exceptions, shows them with showError and returns False.
Option Compare Text
Option Explicit On
Option Strict On
Imports System.Windows
Imports elteTra

Public Module ModulAbgleich
#Region "Abgleich interne DB-Daten"
    ''' <summary>
    ''' Returns True only if every step finishes. Any abgleichObjektDaten returning False, a
    ''' cancelled progress update or an exception leaves ergebnis False, and steps already done are
    ''' not rolled back. The order is fixed: structure tables first, then the object version and
    ''' designer reset, then rights, then object data. The object data come last because the
    ''' per-object loop reads each object's definition from abgleichApplikation. applikationLokal is
    ''' always the local side, and richtung is seen from it: Export writes into abgleichApplikation
    ''' and Import writes into applikationLokal.
    ''' </summary>
    Public Function makeDatenabgleich(ByVal applikationLokal As ClassApplikationServer, ByVal abgleichApplikation As ClassApplikation, ByVal importDatum As DateTime?, ByVal exportDatum As DateTime?,
                                      ByVal richtung As abgleichRichtung,
                                      ByVal alleDatenVorherGelöscht As Boolean,
                                      ByVal inclRechte As Boolean,
                                      ByVal nurMasken As Boolean,
                                      ByVal lastIDAbgleich As String,
                                      ByVal newIDAbgleich As String,
                                      ByVal änderungsDatumBeibehalten As Boolean,
                                      ByVal löschungÜbertragen As Boolean,
                                      ByVal fortschritt As ClassFortschritt,
                                      Optional ByVal inklNoReplication As Boolean = False) As Boolean
        '--- synchronisiert Daten zwischen zwei Applikationen inkl. deren Lokalen Applikation der DB
        Dim ergebnis As Boolean
        Dim selektion As String
        Dim records As ClassDbRecordList = Nothing
        Dim aktRecord As ClassDbRecord = Nothing
        Dim IDInstanz As String
        Dim exportIndex As Integer
        Dim aktDef As ClassObjektDefinition

        Try
            ergebnis = False

            ' Objects rows belong to the sync when their IDApplication is in the local application
            ' list or is the literal ID 4. For example, with actApplListe "7, 9" the filter reads
            ' "IDApplication IN (7, 9, 4)".
            selektion = "IDApplication IN (" & applikationLokal.actApplListe & ", 4)"
            If abgleichObjektDaten(ModulObjTypConst.IDObjektObjekte, applikationLokal, abgleichApplikation, importDatum, exportDatum, richtung, alleDatenVorherGelöscht, lastIDAbgleich, newIDAbgleich, fortschritt, änderungsDatumBeibehalten, löschungÜbertragen, selektion) = False Then Exit Try

            ' Properties have no application column, so the subselect takes the owning object's
            ' IDApplication. Rows with IDobject='0' are always included, because no Objects row
            ' matches them.
            selektion = "(SELECT Objects.IDApplication FROM Objects WHERE Objects.system_ID=Properties.IDObject) IN (" & applikationLokal.actApplListe & ", 4) OR IDobject='0'"
            If abgleichObjektDaten(ModulObjTypConst.IDObjektEigenschaften, applikationLokal, abgleichApplikation, importDatum, exportDatum, richtung, alleDatenVorherGelöscht, lastIDAbgleich, newIDAbgleich, fortschritt, änderungsDatumBeibehalten, löschungÜbertragen, selektion) = False Then Exit Try
            selektion = "IDApplication IN (" & applikationLokal.actApplListe & ", 4)"
            If abgleichObjektDaten(ModulObjTypConst.IDObjektListen, applikationLokal, abgleichApplikation, importDatum, exportDatum, richtung, alleDatenVorherGelöscht, lastIDAbgleich, newIDAbgleich, fortschritt, änderungsDatumBeibehalten, löschungÜbertragen, selektion) = False Then Exit Try
            ' List_Values rows are filtered by the IDApplication of their parent Lists row, the
            ' same way Properties are filtered through Objects.
            selektion = "(SELECT Lists.IDApplication FROM Lists WHERE Lists.system_ID=List_Values.IDList) IN (" & applikationLokal.actApplListe & ", 4)"
            If abgleichObjektDaten(ModulObjTypConst.IDObjektListenEinträge, applikationLokal, abgleichApplikation, importDatum, exportDatum, richtung, alleDatenVorherGelöscht, lastIDAbgleich, newIDAbgleich, fortschritt, änderungsDatumBeibehalten, löschungÜbertragen, selektion) = False Then Exit Try

            '--- die höchste Versionsnummer ist ausschlaggebend
            setObjectVersion(applikationLokal, abgleichApplikation)

            ' The designer is reset on each side that received structure data in this direction,
            ' after the structure tables and the object version have been written.
            Select Case richtung
                Case abgleichRichtung.Export
                    abgleichApplikation.resetDesigner()
                Case abgleichRichtung.Import
                    applikationLokal.resetDesigner()
                Case abgleichRichtung.BeideRichtungen
                    applikationLokal.resetDesigner()
                    abgleichApplikation.resetDesigner()
            End Select

            ' The rights-related tables are passed an empty zusatzSelektion, so only the date and
            ' replication-ID filters from getAbgleichSelektion limit them.
            If inclRechte Then
                If abgleichObjektDaten(ModulObjTypConst.IDObjektGruppen, applikationLokal, abgleichApplikation, importDatum, exportDatum, richtung, alleDatenVorherGelöscht, lastIDAbgleich, newIDAbgleich, fortschritt, änderungsDatumBeibehalten, löschungÜbertragen, "") = False Then Exit Try
                If abgleichObjektDaten(ModulObjTypConst.IDObjektBenutzer, applikationLokal, abgleichApplikation, importDatum, exportDatum, richtung, alleDatenVorherGelöscht, lastIDAbgleich, newIDAbgleich, fortschritt, änderungsDatumBeibehalten, löschungÜbertragen, "") = False Then Exit Try
                If abgleichObjektDaten(ModulObjTypConst.IDObjektRechte, applikationLokal, abgleichApplikation, importDatum, exportDatum, richtung, alleDatenVorherGelöscht, lastIDAbgleich, newIDAbgleich, fortschritt, änderungsDatumBeibehalten, löschungÜbertragen, "") = False Then Exit Try
                If abgleichObjektDaten(ModulObjTypConst.IDObjektFeldRechte, applikationLokal, abgleichApplikation, importDatum, exportDatum, richtung, alleDatenVorherGelöscht, lastIDAbgleich, newIDAbgleich, fortschritt, änderungsDatumBeibehalten, löschungÜbertragen, "") = False Then Exit Try
                If abgleichObjektDaten(ModulObjTypConst.IDObjektFavoriten, applikationLokal, abgleichApplikation, importDatum, exportDatum, richtung, alleDatenVorherGelöscht, lastIDAbgleich, newIDAbgleich, fortschritt, änderungsDatumBeibehalten, löschungÜbertragen, "") = False Then Exit Try
            End If

            ' The object list comes from the local database (active, not a group, not internal,
            ' not deactivated, and in the application list). The definition used for each object
            ' is then looked up in abgleichApplikation.
            If nurMasken = False Then
                selektion = getAbgleichObjektFilter(applikationLokal, inklNoReplication)
                records = applikationLokal.loadRecords(ModulObjTypConst.IDObjektObjekte, "system_ID", selektion, "name", 0, False, deleteAuswahl.nurAktive)
                If records Is Nothing Then Exit Try
                ' The same fortschritt object is reused by abgleichObjektDaten, which sets its own
                ' count and resets it per object. The outer count set here is overwritten while an
                ' object runs, and the next update call shows the outer index again.
                fortschritt.setCount(records.Count)
                exportIndex = 1
                For Each aktRecord In records
                    ' A False from update stops the whole sync with a False result.
                    If Not fortschritt.update(exportIndex, "", 0) Then Exit Try
                    exportIndex += 1
                    IDInstanz = nzStr(aktRecord.getValue("system_ID", True))
                    aktDef = abgleichApplikation.getObjektDefinition(IDInstanz, True)
                    ' An object is skipped silently when abgleichApplikation has no definition for
                    ' it, or when that definition is flagged no-replication and inklNoReplication
                    ' is False. A skipped object does not count as a failure.
                    If aktDef IsNot Nothing AndAlso ((inklNoReplication) Or (aktDef.actNoReplication = False)) Then
                        If abgleichObjektDaten(IDInstanz, applikationLokal, abgleichApplikation, importDatum, exportDatum, richtung, alleDatenVorherGelöscht, lastIDAbgleich, newIDAbgleich, fortschritt, änderungsDatumBeibehalten, löschungÜbertragen, "", inklNoReplication) = False Then Exit Try
                    Else
                        aktDef = Nothing
                    End If
                Next
            End If

            ' The progress display is cleared only on success. Every early exit leaves it as it
            ' was.
            fortschritt.reset()
            ergebnis = True
        Catch ex As Exception
            showError(ex, 0, "")
        End Try

        Return ergebnis
    End Function

    ''' <summary>
    ''' Copies the object version from abgleichApplikation into the local Info table, so that
    ''' afterwards the local side holds the higher of the two versions.
    ''' </summary>
    Private Sub setObjectVersion(ByVal applikationLokal As ClassApplikationServer, ByVal abgleichApplikation As ClassApplikation)
        Dim sql As String
        Dim db As ClassDatenbank

        Try
            ' The write happens only when all three conditions hold: the local side is not the
            ' master, the remote side is the master, and the local version is lower. In every
            ' other combination, for example when both sides are masters, the method returns
            ' without writing.
            If (applikationLokal.actMasterBestand = True) Or (abgleichApplikation.actMasterBestand = False) Or (applikationLokal.actObjectVersion >= abgleichApplikation.actObjectVersion) Then Exit Sub

            db = applikationLokal.getDbDirekt
            If db Is Nothing Then Exit Sub
            ' The version is formatted with sqlDateKonst, using db.isSql to pick the database
            ' dialect. The UPDATE has no WHERE, so every row of Info receives the value.
            sql = "UPDATE Info SET object_version=" & sqlDateKonst(abgleichApplikation.actObjectVersion, db.isSql)
            db.execute(sql, True, "", True)
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    ''' <summary>
    ''' Chooses the source, target and date for one object or table according to richtung, and
    ''' returns False as soon as one transfer or the emigrant cleanup fails. An IDObjekt unknown to
    ''' the source or target counts as success, because exportObjektDaten returns True for it.
    ''' </summary>
    Private Function abgleichObjektDaten(ByVal IDObjekt As String,
                                         ByVal applikationLokal As ClassApplikationServer,
                                         ByVal abgleichApplikation As ClassApplikation,
                                         ByVal importDatum As DateTime?,
                                         ByVal exportDatum As DateTime?,
                                         ByVal richtung As abgleichRichtung,
                                         ByVal alleDatenVorherGelöscht As Boolean,
                                         ByVal lastIDAbgleich As String,
                                         ByVal newIDAbgleich As String,
                                         ByVal fortschritt As ClassFortschritt,
                                         ByVal änderungsDatumBeibehalten As Boolean,
                                         ByVal löschungÜbertragen As Boolean,
                                         Optional ByVal zusatzSelektion As String = "",
                                         Optional ByVal inklNoReplication As Boolean = False) As Boolean
        Dim ergebnis As Boolean

        Try
            ergebnis = False

            Select Case richtung
                Case abgleichRichtung.Export
                    ' On Export, local records changed after exportDatum go to
                    ' abgleichApplikation. nachIstActApp is False, so the target receives the
                    ' records through its own syncRecord.
                    If Not exportObjektDaten("Export", IDObjekt, applikationLokal, abgleichApplikation, False, exportDatum, False, Nothing, False, lastIDAbgleich, newIDAbgleich, fortschritt, änderungsDatumBeibehalten, löschungÜbertragen, zusatzSelektion, inklNoReplication) Then Exit Try
                Case abgleichRichtung.Import
                    ' On Import, the sides are swapped and nachIstActApp is True, so records are
                    ' written through the local server folder with syncRecordEx.
                    ' alleDatenVorherGelöscht is passed as datensatzKomplettÜbertragen: after
                    ' lokaleDatenLöschen has emptied the local database, whole rows are sent
                    ' instead of change records.
                    If Not exportObjektDaten("Import", IDObjekt, abgleichApplikation, applikationLokal, True, importDatum, False, Nothing, alleDatenVorherGelöscht, lastIDAbgleich, newIDAbgleich, fortschritt, änderungsDatumBeibehalten, löschungÜbertragen, zusatzSelektion, inklNoReplication) Then Exit Try
                    ' After a full wipe there are no local records left to move away, so the
                    ' emigrant cleanup is only needed for an incremental import.
                    If alleDatenVorherGelöscht = False Then
                        '--- Auswanderer löschen
                        If Not löscheAuswanderer(IDObjekt, applikationLokal, abgleichApplikation, importDatum, fortschritt) Then Exit Try
                    End If
                Case abgleichRichtung.BeideRichtungen
                    ' On BeideRichtungen the export runs first with bidirektional True, so any
                    ' counter-changes the remote side returns are saved back locally. exportDatum
                    ' is also passed as the importDatum argument of that call.
                    If Not exportObjektDaten("Export", IDObjekt, applikationLokal, abgleichApplikation, False, exportDatum, True, exportDatum, False, lastIDAbgleich, newIDAbgleich, fortschritt, änderungsDatumBeibehalten, löschungÜbertragen, zusatzSelektion, inklNoReplication) Then Exit Try
                    ' The import half then pulls remote changes after importDatum without the
                    ' bidirectional write-back. The emigrant cleanup runs in this direction on
                    ' every BeideRichtungen call.
                    If Not exportObjektDaten("Import", IDObjekt, abgleichApplikation, applikationLokal, True, importDatum, False, Nothing, False, lastIDAbgleich, newIDAbgleich, fortschritt, änderungsDatumBeibehalten, löschungÜbertragen, zusatzSelektion, inklNoReplication) Then Exit Try
                    '--- Auswanderer löschen
                    If Not löscheAuswanderer(IDObjekt, applikationLokal, abgleichApplikation, importDatum, fortschritt) Then Exit Try
            End Select

            ergebnis = True
        Catch ex As Exception
            showError(ex, 0, "")
        End Try

        Return ergebnis
    End Function

    ''' <summary>
    ''' Deletes local records that abgleichApplikation reports through getAuswanderer for this
    ''' object since importDatum. An object without a local definition counts as done.
    ''' </summary>
    Private Function löscheAuswanderer(ByVal IDObjekt As String, ByVal applikationLokal As ClassApplikationServer, ByVal abgleichApplikation As ClassApplikation, ByVal importDatum As DateTime?, ByVal fortschritt As ClassFortschritt) As Boolean
        Dim ergebnis As Boolean
        Dim zähler As Integer = 0
        Dim aktDef As ClassObjektDefinition
        Dim auswandererRecords As ClassDbRecordList
        Dim aktRecord As ClassDbRecord
        Dim IDInstanz As String
        Dim selektion As String

        Try
            ergebnis = False

            aktDef = applikationLokal.getObjektDefinition(IDObjekt, True)
            If aktDef Is Nothing Then
                ergebnis = True
                Exit Try
            End If

            If Not fortschritt.update(0, aktDef.actBezeichnung & ": Umgelegte Datensätze bestimmen ...", 0) Then Exit Try

            '--- Records aus abgleichApplikation (= auszutauschender Datenbestand) laden,
            '--- die noch nicht (wieder) in der selbigen sind
            auswandererRecords = abgleichApplikation.getAuswanderer(IDObjekt, importDatum)
            ' A Nothing list from getAuswanderer is treated as a failure. An empty list simply
            ' deletes nothing and succeeds.
            If auswandererRecords Is Nothing Then Exit Try

            Dim total As Integer = auswandererRecords.Count
            fortschritt.setCount(total)
            For Each aktRecord In auswandererRecords
                zähler += 1
                If Not fortschritt.update(zähler, "Umgelegte Datensätze (" & aktDef.actBezeichnung & ") entfernen: " & zähler & "/" & total, 0) Then Exit Try
                ' The emigrant list carries the instance ID in a field named IDInstanz, while the
                ' local record is matched through its system_ID.
                IDInstanz = nzStr(aktRecord.getValue("IDInstanz", True))
                ' Single quotes are doubled so that the ID stays inside the SQL string literal.
                ' For example, O'Brien becomes 'O''Brien'.
                selektion = "system_ID='" & IDInstanz.Replace("'", "''") & "'"
                ' The delete runs with typCheckRecht.noCheckAndNoFilter, and its return value is
                ' not checked, so a failed delete does not stop the loop.
                applikationLokal.actDatenordnerBenutzerServer.deleteRecordsEx2(IDObjekt, selektion, True, False, 0, typCheckRecht.noCheckAndNoFilter)
            Next

            ergebnis = True
        Catch ex As Exception
            showError(ex, 0, "")
        End Try

        Return ergebnis
    End Function

    ''' <summary>
    ''' Streams the records of one object from vonApplikation and applies each one to
    ''' nachApplikation. Several early exits return True without transferring anything: no source
    ''' definition, no target definition, a no-replication target, or a missing open right. An
    ''' actual failure returns False: a streamer error, a cancelled progress update, or a failed
    ''' load, save or sync.
    ''' </summary>
    Private Function exportObjektDaten(ByVal info As String, ByVal IDObjekt As String,
                                       ByVal vonApplikation As ClassApplikation,
                                       ByVal nachApplikation As ClassApplikation,
                                       ByVal nachIstActApp As Boolean,
                                       ByVal exportDatum As DateTime?,
                                       ByVal bidirektional As Boolean,
                                       ByVal importDatum As DateTime?,
                                       ByVal datensatzKomplettÜbertragen As Boolean,
                                       ByVal lastIDAbgleich As String,
                                       ByVal newIDAbgleich As String,
                                       ByVal fortschritt As ClassFortschritt,
                                       ByVal änderungsDatumBeibehalten As Boolean,
                                       ByVal löschungÜbertragen As Boolean,
                                       Optional ByVal zusatzSelektion As String = "",
                                       Optional ByVal inklNoReplication As Boolean = False) As Boolean
        Dim ergebnis As Boolean
        Dim aktDef As ClassObjektDefinition
        Dim reStreamer As ClassObjektRecordStreamerDb
        Dim aktRecord As ClassDbRecord = Nothing
        Dim protokoll As ClassProtokollDatensatz
        Dim exportRecord As ClassDbRecord = Nothing
        Dim ergRecord As ClassDbRecord = Nothing
        Dim IDInstanz As String
        Dim changes As String
        Dim selektion As String
        Dim feldliste As String
        Dim meldung As String
        Dim total As Integer
        Dim nummer As Integer

        Try
            ergebnis = False

            aktDef = vonApplikation.getObjektDefinition(IDObjekt, True)
            If aktDef Is Nothing Then
                ergebnis = True
                Exit Try
            Else
                ' For a group definition, only the main group itself is accepted, meaning its
                ' actIDHauptGruppe equals its own actIDObjekt. Any other group member stops with a
                ' message and a False result.
                If aktDef.actIsGroup And (aktDef.actIDHauptGruppe <> aktDef.actIDObjekt) Then
                    aBMsgBox("Erwarte Hauptgruppe oder Ableitung.", "", "", "", False, MessageBoxImage.None, False)
                    Exit Try
                End If
            End If

            Dim nachAktDef As ClassObjektDefinition = nachApplikation.getObjektDefinition(IDObjekt, True)
            ' An object the target does not know, or excludes from replication (unless
            ' inklNoReplication), counts as successfully done.
            If (nachAktDef Is Nothing) OrElse (nachAktDef.actNoReplication = True And Not inklNoReplication) Then
                ergebnis = True
                Exit Try
            End If

            ' maxHistorie is read from the source's global option System/MaxHistorie, with 4 as
            ' the default. It limits the change history written back by the auto-correction
            ' further down.
            Dim maxHistorie As Integer = nzInt(vonApplikation.getGlobalDbOption("System", "MaxHistorie", dbFeldTyp.typGanzeZahl, 4, False))
            ' For a non-system object, the step is skipped as a success when the current user may
            ' not open the object, the object has user filtering, and it does not belong to
            ' application ID 4. A system object always passes this check.
            If aktDef.actIsSystemObjekt = False AndAlso (vonApplikation.getRechtÖffnen(aktDef) = False And aktDef.actNoUserFilter = False And aktDef.actIDApplikation <> "4") Then
                ergebnis = True
                Exit Try
            End If

            meldung = aktDef.actBezeichnung
            meldung &= " - Daten laden ..."
            fortschritt.update(0, meldung, 0)

            ' A full transfer streams every column. A delta transfer streams only the ID, the
            ' deletion and change timestamps and the change log, and the changed values are
            ' rebuilt from that log below.
            If datensatzKomplettÜbertragen Then
                feldliste = "*, system_changes"
            Else
                feldliste = "system_ID, system_delete_at, system_last_change_at, system_changes"
            End If

            ' The date and replication-ID filter from getAbgleichSelektion is combined with the
            ' caller's table filter. deleteAuswahl.alle also streams records marked as deleted, so
            ' their system_delete_at reaches the target.
            selektion = getAbgleichSelektion(exportDatum, lastIDAbgleich, newIDAbgleich, "")
            selektion = appendBedingung(selektion, zusatzSelektion, "AND")
            reStreamer = New ClassObjektRecordStreamerDb(vonApplikation, aktDef, selektion, feldliste, 500, deleteAuswahl.alle)
            ' The total is counted before streaming and is used for the progress bar and the
            ' "n/total" text.
            total = reStreamer.count(False)
            fortschritt.setCount(total)

            Do While True
                ' The streamer fills aktRecord by reference. Any result other than EOF or an error
                ' is treated as a delivered record.
                Select Case reStreamer.nextRecord(aktRecord)
                    Case ClassRecordStreamer.ergNext.ergEof
                        Exit Do
                    Case ClassRecordStreamer.ergNext.ergError
                        ' ergError from the streamer ends the object, and with it the whole
                        ' sync, with False.
                        Exit Try
                    Case Else
                        nummer += 1
                        meldung = aktDef.actBezeichnung & ": " & nummer & "/" & total
                        If info <> "" Then meldung = info & " - " & meldung
                        If fortschritt.update(nummer, meldung, 0) = False Then
                            Exit Try
                        Else
                            IDInstanz = nzStr(aktRecord.getValue("system_ID", True))
                            ' In full mode, the streamed row, which already holds every column, is
                            ' sent unchanged.
                            If datensatzKomplettÜbertragen = True Then
                                exportRecord = aktRecord
                            Else
                                changes = nzStr(aktRecord.getValue("system_changes", True))
                                ' A record without a change log cannot yield a change record. It
                                ' is therefore reloaded in full and run through checkProtokoll to
                                ' build a log, and the log is saved back into the source. The next
                                ' sync then finds a filled system_changes field.
                                If changes = "" Then
                                    feldliste = "*,system_changes"
                                    selektion = "system_ID='" & IDInstanz.Replace("'", "''") & "'"
                                    aktRecord = vonApplikation.loadRecordSel(aktDef.actIDObjekt, feldliste, selektion, "", False, deleteAuswahl.alle, False)
                                    ' If the reload, the log creation or the save fails, the whole
                                    ' object stops with False, and the sync stops with it.
                                    If aktRecord Is Nothing Then Exit Try
                                    '--- Feld Changes fortschreiben (Beginn des Replikationsprozesses dieses Datensatzes)
                                    protokoll = checkProtokoll(vonApplikation.actIDBenutzer, aktRecord, aktDef, "Abgleich-Autokorrektur", False)
                                    If protokoll Is Nothing Then Exit Try
                                    changes = protokoll.getChangeList(maxHistorie)
                                    aktRecord.setValue("system_changes", changes, True)
                                    If Not vonApplikation.saveRecord(aktRecord, aktDef.actIDObjekt, True, False) Then Exit Try
                                Else
                                    ' When a change log exists, it is parsed directly into a
                                    ' protocol for the object's table without touching the source
                                    ' record.
                                    protokoll = New ClassProtokollDatensatz(aktDef.actTableName, changes)
                                End If
                                ' getChangeRecord builds a record from the protocol for the
                                ' changes after exportDatum. The four system columns are then
                                ' copied in from the streamed row, because the target matches the
                                ' record by system_ID and needs the deletion and change markers.
                                exportRecord = getChangeRecord(vonApplikation.actDatenordnerBenutzer, aktDef, protokoll, exportDatum, False)
                                ' If getChangeRecord returns Nothing, exportRecord stays Nothing,
                                ' and the record is skipped without counting as an error.
                                If exportRecord IsNot Nothing Then
                                    exportRecord.setValue("system_ID", IDInstanz, False)
                                    exportRecord.setValue("system_delete_at", aktRecord.getValue("system_delete_at", True), False)
                                    exportRecord.setValue("system_last_change_at", aktRecord.getValue("system_last_change_at", True), False)
                                    exportRecord.setValue("system_changes", changes, False)
                                End If
                            End If
                            If exportRecord IsNot Nothing Then
                                ' nachIstActApp is True only on the import calls, where
                                ' nachApplikation is the ClassApplikationServer passed as
                                ' applikationLokal, so the DirectCast holds there.
                                If nachIstActApp Then
                                    ergRecord = syncRecordEx(DirectCast(nachApplikation, ClassApplikationServer).actDatenordnerBenutzerServer, exportRecord, IDObjekt, löschungÜbertragen, änderungsDatumBeibehalten, newIDAbgleich, bidirektional, importDatum, datensatzKomplettÜbertragen)
                                Else
                                    ergRecord = nachApplikation.syncRecord(exportRecord, IDObjekt, löschungÜbertragen, änderungsDatumBeibehalten, newIDAbgleich, bidirektional, importDatum, datensatzKomplettÜbertragen)
                                End If
                                ' A Nothing result from the target's sync aborts the object. An
                                ' empty record is a valid result and only means there is nothing
                                ' to write back.
                                If ergRecord Is Nothing Then Exit Try
                                ' bidirektional is True only in the BeideRichtungen export call.
                                ' There vonApplikation is the local ClassApplikationServer, which
                                ' makes the DirectCast below valid, and any fields in ergRecord
                                ' are the target's values to store back into the source.
                                If bidirektional And ergRecord.actFelder.Count > 0 Then
                                    ' If the returned record has a system_idObject field, the
                                    ' write-back uses the definition of that object ID instead of
                                    ' the streamed object's definition. aktDef remains the
                                    ' fallback.
                                    Dim dbFeld As ClassDbFeld = ergRecord.findFeldx("system_idObject")
                                    Dim vonAktObjektdef As ClassObjektDefinition
                                    If dbFeld IsNot Nothing Then
                                        vonAktObjektdef = vonApplikation.getObjektDefinition(nzStr(dbFeld.actWert), True)
                                    Else
                                        vonAktObjektdef = aktDef
                                    End If
                                    ' The returned record is forced onto the streamed record's ID
                                    ' before saving, so the write-back hits the same source
                                    ' record. newIDAbgleich is passed on to saveDatensatz.
                                    ergRecord.setValue("system_ID", IDInstanz, False)
                                    If saveDatensatz(DirectCast(vonApplikation, ClassApplikationServer).actDatenordnerBenutzerServer, vonAktObjektdef, ergRecord, newIDAbgleich) = False Then Exit Try
                                End If
                            End If
                        End If
                End Select
            Loop

            fortschritt.reset()
            ergebnis = True
        Catch ex As Exception
            showError(ex, 0, "")
        End Try

        Return ergebnis
    End Function
#End Region
#Region "Lokale DB-Daten löschen"
    ''' <summary>
    ''' Empties the local database before a full import. It first deletes the data of each
    ''' replicable object, then the structure tables of the local application list, then all rights
    ''' tables. It returns False at the first failure and leaves whatever was deleted up to that
    ''' point deleted.
    ''' </summary>
    Public Function lokaleDatenLöschen(ByVal applikationLokal As ClassApplikation, ByVal fortschritt As ClassFortschritt) As Boolean
        '--- löscht alle Daten, Protokoll und Recherche der lokalen Datenbank, um diese mit Daten einer anderen
        '--- Applikation zu füllen
        Dim ergebnis As Boolean
        Dim selektion As String
        Dim records As ClassDbRecordList
        Dim aktRecord As ClassDbRecord
        Dim IDInstanz As String
        Dim exportIndex As Integer = 0
        Dim aktDef As ClassObjektDefinition
        Dim applikationServer As ClassApplikationServer

        Try
            ergebnis = False

            ' A remote data folder is refused with a message before anything is deleted.
            If applikationLokal.actDatenordnerPfad.isRemote = True Then
                aBMsgBox("Neu-Import über eine Remote-Verbindung ist nicht erlaubt!", "", "", "", False, MessageBoxImage.None, False)
                Exit Try
            End If

            applikationServer = DirectCast(applikationLokal, ClassApplikationServer)

            '--- alle Daten löschen, die durch den Import ersetzt werden sollen
            fortschritt.update(0, "Objekte laden ...", 0)
            ' inklNoReplication is True here, so objects flagged no-replication lose their data
            ' too, unlike the per-object loop in makeDatenabgleich.
            selektion = getAbgleichObjektFilter(applikationServer, True)
            records = applikationServer.loadRecords(ModulObjTypConst.IDObjektObjekte, "system_ID", selektion, "name", 0, False, deleteAuswahl.nurAktive)
            '--- Aktion bei Fehler: Abbruch
            If records Is Nothing Then Exit Try
            fortschritt.setCount(records.Count)
            For Each aktRecord In records
                IDInstanz = nzStr(aktRecord.getValue("system_ID", True))
                aktDef = applikationServer.getObjektDefinition(IDInstanz, True)
                ' A missing definition for any listed object stops the whole deletion. No data of
                ' the later objects or of the structure tables is deleted after that point.
                If aktDef Is Nothing Then Exit Try
                exportIndex += 1
                If Not fortschritt.update(exportIndex, aktDef.actBezeichnung & "-Daten löschen ...", 0) Then Exit Try
                If objektDatenLöschen(applikationServer, IDInstanz, "") = False Then Exit Try
            Next

            '--- danach die Applikations-Daten selbst:
            fortschritt.update(0, "System-Objekte löschen ...", 0)

            ' Unlike the sync filters, these filters do not add application ID 4, so shared rows
            ' of ID 4 are left in place. Properties are deleted before Objects and List_Values
            ' before Lists, because the subselects find the child rows through the parent tables
            ' and would match nothing once the parents were gone.
            selektion = "(SELECT Objects.IDApplication FROM Objects WHERE Objects.system_ID=Properties.IDObject) IN (" & applikationLokal.actApplListe & ")"
            If objektDatenLöschen(applikationServer, ModulObjTypConst.IDObjektEigenschaften, selektion) = False Then Exit Try
            selektion = "IDApplication IN (" & applikationLokal.actApplListe & ")"
            If objektDatenLöschen(applikationServer, ModulObjTypConst.IDObjektObjekte, selektion) = False Then Exit Try
            selektion = "(SELECT Lists.IDApplication FROM Lists WHERE Lists.system_ID=List_Values.IDList) IN (" & applikationLokal.actApplListe & ")"
            If objektDatenLöschen(applikationServer, ModulObjTypConst.IDObjektListenEinträge, selektion) = False Then Exit Try
            selektion = "IDApplication IN (" & applikationLokal.actApplListe & ")"
            If objektDatenLöschen(applikationServer, ModulObjTypConst.IDObjektListen, selektion) = False Then Exit Try

            '--- Rechte werden auch zunächst komplett gelöscht
            fortschritt.update(0, "Zugriffsrechte löschen ...", 0)

            ' The rights tables are passed an empty selection, with no application filter.
            If objektDatenLöschen(applikationServer, ModulObjTypConst.IDObjektGruppen, "") = False Then Exit Try
            If objektDatenLöschen(applikationServer, ModulObjTypConst.IDObjektBenutzer, "") = False Then Exit Try
            If objektDatenLöschen(applikationServer, ModulObjTypConst.IDObjektRechte, "") = False Then Exit Try
            If objektDatenLöschen(applikationServer, ModulObjTypConst.IDObjektFeldRechte, "") = False Then Exit Try
            If objektDatenLöschen(applikationServer, ModulObjTypConst.IDObjektFavoriten, "") = False Then Exit Try

            ergebnis = True
        Catch ex As Exception
            showError(ex, 0, "")
        End Try

        Return ergebnis
    End Function

    ''' <summary>
    ''' Deletes the records of one object or table without a rights check or user filter, and
    ''' returns the result of deleteRecordsEx2. An exception is shown and returns False.
    ''' </summary>
    Private Function objektDatenLöschen(ByVal applikationLokal As ClassApplikationServer, ByVal IDObjekt As String, ByVal sel As String) As Boolean
        Dim ergebnis As Boolean = False

        Try
            '--- Datensätze löschen
            ergebnis = applikationLokal.actDatenordnerBenutzerServer.deleteRecordsEx2(IDObjekt, sel, True, False, 0, typCheckRecht.noCheckAndNoFilter)
        Catch ex As Exception
            showError(ex, 0, "")
        End Try

        Return ergebnis
    End Function
#End Region
#Region "Lokale Applikationsdaten abgleichen"
    ''' <summary>
    ''' Builds the WHERE text that selects the objects whose data are replicated. For example, with
    ''' actApplListe "7, 9" and inklNoReplication False, the result is "is_group=0 AND deactivated=0
    ''' AND internal_object=0 AND IDapplication IN (7, 9) AND no_replication=0".
    ''' </summary>
    Public Function getAbgleichObjektFilter(ByVal applikation As ClassApplikation, ByVal inklNoReplication As Boolean) As String
        Dim selektion As String

        selektion = ""
        Try
            '--- Suchbedingung selbst bilden
            selektion = "is_group=0 AND deactivated=0 AND internal_object=0 AND IDapplication IN (" & applikation.actApplListe & ")"
            If inklNoReplication = False Then selektion &= " AND no_replication=0"
        Catch ex As Exception
            showError(ex, 0, "")
        End Try

        Return selektion
    End Function

    ''' <summary>
    ''' Combines up to three conditions with AND through appendBedingung. Each part is added only
    ''' when its input is set, so with no date and two empty IDs the result is an empty string.
    ''' </summary>
    Public Function getAbgleichSelektion(ByVal abDatum As DateTime?, ByVal lastIDAbgleich As String, ByVal newIDAbgleich As String, Optional ByVal feldÄnderungsdatum As String = "") As String
        Dim selektion As String
        Dim sel As String

        selektion = ""
        Try
            '--- Suchbedingung selbst bilden
            If abDatum.HasValue Then
                If feldÄnderungsdatum = "" Then feldÄnderungsdatum = "system_last_change_at"
                selektion = "not " & feldÄnderungsdatum & " is null AND " & feldÄnderungsdatum & ">" & sqlDateTime(abDatum.Value, True)
            End If
            ' The two replication-ID conditions exclude records already stamped with the last or
            ' the new sync ID. Records that never had a replication ID still pass through the "is
            ' null" branch.
            If lastIDAbgleich <> "" Then
                sel = "system_id_replication is null OR system_id_replication<>'" & lastIDAbgleich.Replace("'", "''") & "'"
                selektion = appendBedingung(selektion, sel, "AND")
            End If
            If newIDAbgleich <> "" Then
                sel = "system_id_replication is null OR system_id_replication<>'" & newIDAbgleich.Replace("'", "''") & "'"
                selektion = appendBedingung(selektion, sel, "AND")
            End If
        Catch ex As Exception
            showError(ex, 0, "")
        End Try

        Return selektion
    End Function

#End Region
#Region "Abgleich externe Daten"
    ''' <summary>
    ''' Copies the file-based parts of an application between the two data folders. Each group is
    ''' controlled by a Replication option, and the direction is taken from
    ''' getAbfragenVorlagenRichtung. The document archive is handled last. The first failing folder
    ''' or archive copy ends the method with False.
    ''' </summary>
    Public Function dateienAbgleich(ByVal actApplikation As ClassApplikation, ByVal abgleichApplikation As ClassApplikation, ByVal richtung As abgleichRichtung, ByVal importDatum As DateTime?, ByVal exportDatum As DateTime?, ByVal lastIDAbgleich As String, ByVal fortschritt As ClassFortschritt) As Boolean
        Dim ok As Boolean
        Dim vlRichtung As abgleichRichtung
        Dim bDB As Boolean
        Dim bEP As Boolean
        Dim sectionName As String = "Replication"

        ok = False
        Try
            Dim actDatenordner As String = actApplikation.actDatenordnerPfad.actPfad
            Dim abgleichDatenordner As String = abgleichApplikation.actDatenordnerPfad.actPfad

            '--- Vorlagenverzeichnis
            If getAbfragenVorlagenRichtung(actApplikation, abgleichApplikation, "CopyMasterDocuments", True, richtung, vlRichtung) Then
                If Not ordnerAbgleichen(vlRichtung, actApplikation, actApplikation.getVorlagenPfad(False), abgleichApplikation, abgleichApplikation.getVorlagenPfad(False), fortschritt) Then Exit Try
                If Not ordnerAbgleichen(vlRichtung, actApplikation, actApplikation.getSerienbriefPfad(False), abgleichApplikation, abgleichApplikation.getSerienbriefPfad(False), fortschritt) Then Exit Try
                If Not ordnerAbgleichen(vlRichtung, actApplikation, actApplikation.getNotizenPfad(False), abgleichApplikation, abgleichApplikation.getNotizenPfad(False), fortschritt) Then Exit Try
            End If

            '--- Abfragen
            If getAbfragenVorlagenRichtung(actApplikation, abgleichApplikation, "CopyLists", True, richtung, vlRichtung) Then
                If Not ordnerAbgleichen(vlRichtung, actApplikation, actApplikation.getAbfragenPfad(False), abgleichApplikation, abgleichApplikation.getAbfragenPfad(False), fortschritt) Then Exit Try
            End If

            '--- Provisionsformeln
            If getAbfragenVorlagenRichtung(actApplikation, abgleichApplikation, "CopyProvDocuments", True, richtung, vlRichtung) Then
                If Not ordnerAbgleichen(vlRichtung, actApplikation, actApplikation.getProvFormelnPfad, abgleichApplikation, abgleichApplikation.getProvFormelnPfad, fortschritt) Then Exit Try
                If Not ordnerAbgleichen(vlRichtung, actApplikation, actApplikation.getProvAufteilungPfad, abgleichApplikation, abgleichApplikation.getProvAufteilungPfad, fortschritt) Then Exit Try
            End If

            '--- Makros
            If getAbfragenVorlagenRichtung(actApplikation, abgleichApplikation, "CopyMakros", True, richtung, vlRichtung) Then
                ' The macro folder is the Makros subfolder of each data folder, not a folder
                ' returned by the application.
                If Not ordnerAbgleichen(vlRichtung, actApplikation, actDatenordner & "\Makros", abgleichApplikation, abgleichDatenordner & "\Makros", fortschritt) Then Exit Try
            End If

            ' Both archive options are read only from the local application's global options, and
            ' each defaults to True.
            With actApplikation.actDatenordnerBenutzer.actGlobalDbOptions
                bDB = CBool(.getOption(sectionName, "CopyArchives", dbFeldTyp.typJaNein, True, False))
                bEP = CBool(.getOption(sectionName, "CopyOnlyNewDocuments", dbFeldTyp.typJaNein, True, False))
            End With

            '--- Archiv kopieren
            If bDB Then
                Dim aktDatum As DateTime? = Nothing

                ' With CopyOnlyNewDocuments set, the cutoff date follows the direction. On
                ' BeideRichtungen the earlier of the two dates is used, so no document newer than
                ' either date is missed. If either date is missing, aktDatum stays Nothing and
                ' every document is checked.
                If bEP Then
                    Select Case richtung
                        Case abgleichRichtung.Import
                            aktDatum = importDatum
                        Case abgleichRichtung.Export
                            aktDatum = exportDatum
                        Case abgleichRichtung.BeideRichtungen
                            If importDatum.HasValue And exportDatum.HasValue Then
                                '--- es wird der ältere Wert der Replikationsdaten selektiert
                                If importDatum.Value < exportDatum.Value Then
                                    aktDatum = importDatum
                                Else
                                    aktDatum = exportDatum
                                End If
                            End If
                    End Select
                End If
                ' archivKopierenEx is called with abgleichen True, so each document is matched by
                ' newest timestamp in both folders regardless of richtung.
                If Not archivKopierenEx(actApplikation, abgleichApplikation, aktDatum, lastIDAbgleich, True, True, fortschritt, True) Then Exit Try
            End If

            fortschritt.reset()
            ok = True
        Catch ex As Exception
            showError(ex, 0, "")
        End Try

        Return ok
    End Function

    ''' <summary>
    ''' Decides whether a file group is copied and in which direction. The return value says whether
    ''' to copy, and dokuVorlagenRichtung gives the direction. The option is read from both
    ''' applications with standardWert as the default, and on an exception the return value stays
    ''' standardWert.
    ''' </summary>
    Private Function getAbfragenVorlagenRichtung(ByVal actApplikation As ClassApplikation, ByVal abgleichApplikation As ClassApplikation, ByVal optionsFeld As String, ByVal standardWert As Boolean, ByVal hauptrichtung As abgleichRichtung, ByRef dokuVorlagenRichtung As abgleichRichtung) As Boolean
        Dim vorherigeApp As Boolean, abgleichApp As Boolean
        Dim sectionName As String = "Replication"

        getAbfragenVorlagenRichtung = standardWert
        Try
            vorherigeApp = CBool(actApplikation.getGlobalDbOption(sectionName, optionsFeld, dbFeldTyp.typJaNein, standardWert, True))
            abgleichApp = CBool(abgleichApplikation.getGlobalDbOption(sectionName, optionsFeld, dbFeldTyp.typJaNein, standardWert, True))

            ' For a one-way sync, only the receiving side's option counts: the local option on
            ' Import and the remote option on Export.
            Select Case hauptrichtung
                Case abgleichRichtung.Import
                    getAbfragenVorlagenRichtung = vorherigeApp
                    dokuVorlagenRichtung = abgleichRichtung.Import
                Case abgleichRichtung.Export
                    getAbfragenVorlagenRichtung = abgleichApp
                    dokuVorlagenRichtung = abgleichRichtung.Export
                ' On BeideRichtungen, each flag says whether that side receives files. Both set
                ' keeps BeideRichtungen, only the local flag gives Import, only the remote flag
                ' gives Export, and neither gives keine with a False result.
                Case abgleichRichtung.BeideRichtungen
                    dokuVorlagenRichtung = hauptrichtung
                    If vorherigeApp Then
                        If abgleichApp = False Then dokuVorlagenRichtung = abgleichRichtung.Import
                    Else
                        If abgleichApp Then
                            dokuVorlagenRichtung = abgleichRichtung.Export
                        Else
                            dokuVorlagenRichtung = abgleichRichtung.keine
                            getAbfragenVorlagenRichtung = False
                        End If
                    End If
            End Select
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Function

    ''' <summary>
    ''' Syncs one folder pair. The export pass copies from actPfad into abgleichPfad and records
    ''' each target path it handled. On BeideRichtungen, the import pass then receives that list and
    ''' skips those paths. Two remote data folders are refused.
    ''' </summary>
    Public Function ordnerAbgleichen(ByVal richtung As abgleichRichtung, ByVal actApplikation As ClassApplikation, ByRef actPfad As String, ByVal abgleichApplikation As ClassApplikation, ByRef abgleichPfad As String, ByVal fortschritt As ClassFortschritt) As Boolean
        Dim geprüfteDateien As New Collection

        ordnerAbgleichen = False
        Try
            If actApplikation.actDatenordnerPfad.isRemote And abgleichApplikation.actDatenordnerPfad.isRemote Then
                aBMsgBox("Zwei Remote-Datenordner können nicht abgeglichen werden!", "", "", "", False, MessageBoxImage.None, False)
                Exit Try
            End If

            If richtung = abgleichRichtung.BeideRichtungen Or richtung = abgleichRichtung.Export Then
                ' On BeideRichtungen the export pass runs with bidirektional True. Each file then
                ' goes through dateiAbgleichenEx, which copies in whichever direction holds the
                ' newer file instead of only outward.
                If Not verzeichnisAbgleich(actApplikation, abgleichApplikation, actPfad & "\*.*", abgleichPfad, True, True, True, fortschritt, "Export", geprüfteDateien, "", richtung = abgleichRichtung.BeideRichtungen, Nothing) Then Exit Try
            End If
            If richtung = abgleichRichtung.BeideRichtungen Or richtung = abgleichRichtung.Import Then
                ' The import pass runs one-way with dateiKopierenEx. Its nurFallsNeuer is True, so
                ' a local file is replaced only by a newer remote copy.
                If Not verzeichnisAbgleich(abgleichApplikation, actApplikation, abgleichPfad & "\*.*", actPfad, True, True, True, fortschritt, "Import", Nothing, "", False, geprüfteDateien) Then Exit Try
            End If

            ordnerAbgleichen = True
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Function

    ''' <summary>
    ''' Wraps the recursive doVerzeichnisAbgleich so that an exception from it is shown once and
    ''' turned into a False result.
    ''' </summary>
    Private Function verzeichnisAbgleich(ByVal vonApplikation As ClassApplikation, ByVal nachApplikation As ClassApplikation, ByVal vonAuswahl As String, ByVal nach As String,
                                         ByVal nurFallsNeuer As Boolean, ByVal Backup As Boolean, ByVal ohneBaks As Boolean,
                                         ByVal fortschritt As ClassFortschritt, ByVal info As String,
                                         ByVal geprüfteDateien As Collection,
                                         ByVal ausnahmeEndungen As String,
                                         ByVal bidirektional As Boolean,
                                         ByVal bereitsGeprüft As Collection) As Boolean
        Dim ergebnis As Boolean

        ergebnis = False
        Try
            ergebnis = doVerzeichnisAbgleich(vonApplikation, nachApplikation, vonAuswahl, nach, nurFallsNeuer, Backup, ohneBaks, fortschritt, info, geprüfteDateien, ausnahmeEndungen, bidirektional, bereitsGeprüft)
        Catch ex As Exception
            showError(ex, 0, "")
        End Try

        Return ergebnis
    End Function

    ''' <summary>
    ''' Recursively copies every file that matches the wildcard in vonAuswahl into nach, then does
    ''' the same for each subfolder. It keeps the same pattern at every level and carries the
    ''' checked-files collections down the recursion.
    ''' </summary>
    Private Function doVerzeichnisAbgleich(ByVal vonApplikation As ClassApplikation, ByVal nachApplikation As ClassApplikation, ByVal vonAuswahl As String, ByVal nach As String,
                                           ByVal nurFallsNeuer As Boolean, ByVal Backup As Boolean, ByVal ohneBaks As Boolean,
                                           ByVal fortschritt As ClassFortschritt, ByVal info As String,
                                           ByVal geprüfteDateien As Collection,
                                           ByVal ausnahmeEndungen As String,
                                           ByVal bidirektional As Boolean,
                                           ByVal bereitsGeprüft As Collection) As Boolean
        Dim ergebnis As Boolean
        Dim iA As Integer
        Dim vonDatei As String
        Dim nachDatei As String
        Dim nachVerzeichnis As String
        Dim vName As String
        Dim dateienListe As Collection
        Dim unterVerzeichnisse As Collection
        Dim aktDatei As String
        Dim aktName As String
        Dim meldung As String

        ergebnis = False
        Try
            ' vonAuswahl is a folder plus a file pattern. For example, "D:\Daten\Vorlagen\*.*"
            ' gives vName "D:\Daten\Vorlagen" and aktName "*.*".
            vName = cutName(vonAuswahl, "\")
            aktName = getName(vonAuswahl, "\")
            If Not nachApplikation.existOrdnerServer(nach) Then
                ' If the target folder cannot be created, the user decides whether to continue.
                ' Yes returns True, so the caller goes on with the next folder, but this folder
                ' and its subfolders are skipped.
                If Not nachApplikation.createOrdnerServer(nach, False) Then
                    '--- Ordner kann nicht angelegt werden! Fortfahren?
                    ergebnis = (aBMsgBoxX("Der Ordner '{Info1}' kann nicht angelegt werden! Fortfahren?", MessageBoxButton.YesNo, MessageBoxResult.Yes, "", nach, "", "", False, MessageBoxImage.None, False) = MessageBoxResult.Yes)
                    Exit Try
                End If
                ' In a folder that has just been created, nothing can be older or need a backup,
                ' so both checks are turned off. Since they are passed into the recursion, they
                ' also stay off for every subfolder below it.
                nurFallsNeuer = False
                Backup = False
            End If

            dateienListe = vonApplikation.getDateiListServer(vonAuswahl, ausnahmeEndungen)
            ' The progress count is reset for each folder level, and iA starts again at zero on
            ' each recursive call. The bar therefore shows progress within the current folder
            ' only.
            If fortschritt IsNot Nothing Then fortschritt.setCount(dateienListe.Count)
            For Each aktDatei In dateienListe
                vonDatei = vName & "\" & aktDatei
                nachDatei = nach & "\" & aktDatei

                ' A file is skipped when its target path is already a key in bereitsGeprüft, which
                ' is the list collected by the export pass.
                If (bereitsGeprüft Is Nothing) OrElse (bereitsGeprüft.Contains(nachDatei) = False) Then
                    If fortschritt IsNot Nothing Then
                        iA += 1
                        meldung = "Prüfe/Kopiere"
                        If info <> "" Then meldung = meldung & " (" & info & ")"
                        meldung = meldung & ": "
                        If fortschritt.update(iA, meldung & getName(vonDatei, "\"), 0) = False Then
                            Exit Try
                        End If
                    End If

                    ' With Option Compare Text in effect, the "bak" check ignores case, so ".BAK"
                    ' files are left out too when ohneBaks is True.
                    If ohneBaks = False Or getExtension(aktDatei) <> "bak" Then
                        ' A target path over 260 characters is not copied. The user can continue
                        ' with the next file or stop the whole folder sync.
                        If nachDatei.Length > 260 Then
                            If aBMsgBoxX("Die Datei kann nicht nach '{Info1}' kopiert werden, da der Pfad zu lang ist! Fortfahren?", MessageBoxButton.YesNo, MessageBoxResult.Yes, "", nachDatei, "", "", False, MessageBoxImage.None, False) = MessageBoxResult.No Then Exit Try
                        Else
                            Dim dateiErg As Boolean
                            If bidirektional Then
                                ' In bidirectional mode, the newer of the two files wins. In
                                ' one-way mode, the file goes from source to target, only if newer
                                ' when nurFallsNeuer is set.
                                dateiErg = dateiAbgleichenEx(vonApplikation, nachApplikation, vonDatei, nachDatei, Backup)
                            Else
                                dateiErg = dateiKopierenEx(vonApplikation, nachApplikation, vonDatei, nachDatei, nurFallsNeuer, Backup)
                            End If
                            If dateiErg = False Then
                                If aBMsgBoxX("Die Datei '{Info1}' konnte nicht kopiert werden! Fortfahren?", MessageBoxButton.YesNo, MessageBoxResult.Yes, "", vonDatei, "", "", False, MessageBoxImage.None, False) = MessageBoxResult.No Then Exit Try
                            End If
                        End If

                        ' The target path is added as its own key. Because Collection.Add throws
                        ' on a duplicate key, the same path must not be added twice into one
                        ' collection.
                        If geprüfteDateien IsNot Nothing Then geprüfteDateien.Add(nachDatei, nachDatei)
                    End If
                End If
            Next
            unterVerzeichnisse = vonApplikation.getSubdirListServerX(vonAuswahl, ausnahmeEndungen)
            ' Each subfolder keeps the original file pattern. For example, "Briefe" under
            ' "D:\Daten\Vorlagen" becomes "D:\Daten\Vorlagen\Briefe\*.*", with target nach\Briefe.
            For Each aktDatei In unterVerzeichnisse
                vonDatei = vName & "\" & aktDatei & "\" & aktName
                nachVerzeichnis = nach & "\" & aktDatei
                ' A False from any subfolder, whether from a cancel or a No answer, ends this
                ' level with False as well.
                If Not doVerzeichnisAbgleich(vonApplikation, nachApplikation, vonDatei, nachVerzeichnis, nurFallsNeuer, Backup, ohneBaks, fortschritt, info, geprüfteDateien, ausnahmeEndungen, bidirektional, bereitsGeprüft) Then Exit Try
            Next

            ergebnis = True
        Catch ex As Exception
            showError(ex, 0, "")
        End Try

        Return ergebnis
    End Function

    ''' <summary>
    ''' Copies one file between two data folders, optionally only if the source is newer, and
    ''' optionally renames an existing target to .bak first. It returns True also when the source
    ''' does not exist or when the copy was skipped as not newer.
    ''' </summary>
    Public Function dateiKopierenEx(ByVal vonApplikation As ClassApplikation, ByVal nachApplikation As ClassApplikation, ByVal vonDatei As String, ByVal nachDatei As String, ByVal nurFallsNeuer As Boolean, ByVal Backup As Boolean) As Boolean
        Dim nachDateiBackup As String
        Dim nachDateiCopy As String
        Dim copyDatei As Boolean

        dateiKopierenEx = False
        Try
            If vonApplikation.actDatenordnerPfad.isRemote And nachApplikation.actDatenordnerPfad.isRemote Then
                aBMsgBox("Datei kann nicht innerhalb von zwei Remote-Datenordnern kopiert werden!", "", "", "", False, MessageBoxImage.None, False)
                Exit Try
            End If

            ' A missing source file is not an error. Nothing is copied, and the method still
            ' returns True.
            If vonApplikation.existDateiServer(vonDatei) Then
                copyDatei = True
                If nurFallsNeuer Then
                    If nachApplikation.existDateiServer(nachDatei) Then
                        Dim vonInfo As ClassFileInfo = vonApplikation.getFileInfoServer(vonDatei)
                        Dim nachInfo As ClassFileInfo = nachApplikation.getFileInfoServer(nachDatei)
                        ' Times are compared without milliseconds, and the copy is skipped unless
                        ' the source is strictly newer. For example, a source at 10:00:05.900 and
                        ' a target at 10:00:05.100 compare as equal, so nothing is copied.
                        If compareDatumOhneMilliSekunden(vonInfo.actÄnderungsDatum, nachInfo.actÄnderungsDatum) <= 0 Then copyDatei = False
                    End If
                End If

                If copyDatei Then
                    '--- gleichnamige Backupdatei löschen und gleichnamige Datei in Backupdatei umbenennen
                    If Backup Then
                        If nachApplikation.existDateiServer(nachDatei) Then
                            ' The backup name replaces the extension with .bak, or appends .bak
                            ' when there is none. For example, "brief.docx" becomes "brief.bak"
                            ' and "LIESMICH" becomes "LIESMICH.bak".
                            nachDateiBackup = If(getExtension(nachDatei) = "", nachDatei, cutExtension(nachDatei)) & ".bak"
                            ' When the target is itself a .bak file, the backup name equals the
                            ' target, so it is neither deleted nor renamed. With Option Compare
                            ' Text, this comparison ignores case.
                            If nachDateiBackup <> nachDatei Then
                                If nachApplikation.existDateiServer(nachDateiBackup) Then nachApplikation.deleteFileServer(nachDateiBackup, True, True)
                                nachApplikation.renameFileServer(nachDatei, nachDateiBackup, True)
                            End If
                        End If
                    End If

                    '--- die neue Datei kopieren
                    If vonApplikation.actDatenordnerPfad.isRemote = False And nachApplikation.actDatenordnerPfad.isRemote = False Then
                        '--- last but not least: Masterdatei kopieren
                        If copyFile(vonDatei, nachDatei, True) = False Then Exit Try
                        ' An empty nachDateiCopy means no temporary copy was made, so the cleanup
                        ' below deletes nothing.
                        nachDateiCopy = ""
                    Else
                        If vonApplikation.actDatenordnerPfad.isRemote = False Then
                            '--- via Server auf Remote-Wechselmedium kopieren
                            nachDateiCopy = nachApplikation.serverToLocalPfad(nachDatei)
                            If copyFile(vonDatei, nachDateiCopy, True) = False Then Exit Try
                            If nachApplikation.uploadFileSync(nachDateiCopy, Nothing, True) = "" Then Exit Try
                        Else
                            '--- via Server auf ClientWechselmedium kopieren
                            nachDateiCopy = vonApplikation.downloadFileSync(vonDatei, Nothing, True)
                            If nachDateiCopy = "" Then Exit Try
                            If copyFile(nachDateiCopy, nachDatei, True) = False Then Exit Try
                        End If
                    End If
                    '--- temporäre Datei löschen
                    If nachDateiCopy <> "" Then deleteFile(nachDateiCopy, False, True)
                End If
            End If

            dateiKopierenEx = True
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Function

    ''' <summary>
    ''' Makes two files equal by copying the newer one over the older one. A file present on only
    ''' one side is copied to the other, and neither copy needs to exist. When both exist with times
    ''' equal to the second, or neither exists, nothing is copied and the result is True.
    ''' </summary>
    Public Function dateiAbgleichenEx(ByVal applikation1 As ClassApplikation, ByVal applikation2 As ClassApplikation, ByVal datei1 As String, ByVal datei2 As String, ByVal Backup As Boolean) As Boolean
        Dim infoDatei1 As ClassFileInfo
        Dim infoDatei2 As ClassFileInfo
        Dim vonDatei As String
        Dim vonApplikation As ClassApplikation
        Dim nachDatei As String
        Dim nachApplikation As ClassApplikation
        Dim datei1Existiert As Boolean, datei2Existiert As Boolean
        Dim datei2FromDatei1 As Boolean = False

        dateiAbgleichenEx = False
        Try
            datei1Existiert = applikation1.existDateiServer(datei1)
            datei2Existiert = applikation2.existDateiServer(datei2)
            vonDatei = ""
            nachDatei = ""
            If datei1Existiert And datei2Existiert = False Then
                vonDatei = datei1
                nachDatei = datei2
            ElseIf datei1Existiert = False And datei2Existiert Then
                vonDatei = datei2
                nachDatei = datei1
                datei2FromDatei1 = True
            ElseIf datei1Existiert And datei2Existiert Then
                infoDatei1 = applikation1.getFileInfoServer(datei1)
                infoDatei2 = applikation2.getFileInfoServer(datei2)
                ' A negative comparison means file 1 is older, so file 2 is copied over it. Zero
                ' leaves vonDatei empty, and the copy step below is skipped.
                Select Case compareDatumOhneMilliSekunden(infoDatei1.actÄnderungsDatum, infoDatei2.actÄnderungsDatum)
                    Case Is < 0
                        vonDatei = datei2
                        nachDatei = datei1
                        datei2FromDatei1 = True
                    Case Is > 0
                        vonDatei = datei1
                        nachDatei = datei2
                End Select
            End If
            If vonDatei <> "" And nachDatei <> "" Then
                ' The applications are swapped together with the file names, so that each path is
                ' checked and copied through the application that owns its data folder.
                If datei2FromDatei1 Then
                    vonApplikation = applikation2
                    nachApplikation = applikation1
                Else
                    vonApplikation = applikation1
                    nachApplikation = applikation2
                End If
                ' nurFallsNeuer is False here, because the newer side was already chosen above.
                If dateiKopierenEx(vonApplikation, nachApplikation, vonDatei, nachDatei, False, Backup) = False Then Exit Try
            End If

            dateiAbgleichenEx = True
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Function

    ''' <summary>
    ''' Streams the document records changed since abDatum and copies each referenced archive file
    ''' between the two archive main folders. It makes the folders it needs first, and on a failed
    ''' copy it asks the user whether to continue. It returns False on a streamer error, a cancel or
    ''' a No answer.
    ''' </summary>
    Public Function archivKopierenEx(ByVal actApplikation As ClassApplikation, ByVal abgleichApplikation As ClassApplikation, ByVal abDatum As DateTime?, ByVal lastIDAbgleich As String, ByVal nurÄnderungen As Boolean, ByVal backup As Boolean, ByVal fortschritt As ClassFortschritt, Optional ByVal abgleichen As Boolean = False) As Boolean
        Dim copyAboDef As ClassObjektDefinition
        Dim aboRecord As ClassDbRecord = Nothing
        Dim archivZähler As Integer = 0
        Dim actPath As String
        Dim abgleichPath As String
        Dim lokalPath As String
        Dim änderungsDatum As DateTime?
        Dim copyRv As Boolean
        Dim selektion As String
        Dim feldliste As String
        Dim dateiname As String = ""

        archivKopierenEx = False
        Try
            '--- verfügbare Dokumente prüfen
            fortschritt.update(0, "Dokumente laden ...", 0)

            Dim actHauptOrdner As String = actApplikation.getArchivHauptordner
            Dim abgleichHauptOrdner As String = abgleichApplikation.getArchivHauptordner
            ' The local archive folder is created only in abgleichen mode, because only then can
            ' files be written locally. The remote main folder is always ensured, since it is the
            ' copy target in either mode.
            If abgleichen Then
                If Not actApplikation.existOrdnerServer(actHauptOrdner) Then actApplikation.createOrdnerServer(actHauptOrdner, False)
            End If
            If Not abgleichApplikation.existOrdnerServer(abgleichHauptOrdner) Then abgleichApplikation.createOrdnerServer(abgleichHauptOrdner, False)

            copyAboDef = actApplikation.getObjektDefinition(ModulObjTypConst.IDObjektDokumente, True)
            If copyAboDef Is Nothing Then Exit Try
            feldliste = "Dateninfo,StatusDatum"
            ' Documents are filtered by change date and by the last replication ID, and deleted
            ' documents are left out because of deleteAuswahl.nurAktive.
            selektion = getAbgleichSelektion(abDatum, lastIDAbgleich, "", "system_last_change_at")
            Dim copyRST As New ClassObjektRecordStreamerDb(actApplikation, copyAboDef, selektion, feldliste, 500, deleteAuswahl.nurAktive)
            fortschritt.setCount(copyRST.count(False))
            Do While True
                Select Case copyRST.nextRecord(aboRecord)
                    Case ClassRecordStreamer.ergNext.ergEof
                        Exit Do
                    Case ClassRecordStreamer.ergNext.ergError
                        Exit Try
                    Case Else
                        dateiname = nzStr(aboRecord.getValue("Dateninfo", True))
                        ' Dateninfo holds the file's path relative to the archive main folder. A
                        ' record with an empty Dateninfo is skipped without being counted.
                        If dateiname <> "" Then
                            actPath = actHauptOrdner & "\" & dateiname
                            abgleichPath = abgleichHauptOrdner & "\" & dateiname
                            If abgleichen Then
                                ' cutName gives the parent folder of the file. The folder is
                                ' created on each side that may receive the file before the copy
                                ' is attempted.
                                lokalPath = cutName(actPath, "\")
                                If Not actApplikation.existOrdnerServer(lokalPath) Then
                                    actApplikation.createOrdnerServer(lokalPath, True)
                                End If
                            End If
                            lokalPath = cutName(abgleichPath, "\")
                            If abgleichApplikation.existOrdnerServer(lokalPath) = False Then
                                abgleichApplikation.createOrdnerServer(lokalPath, True)
                            End If
                            archivZähler += 1
                            If fortschritt.update(archivZähler, "Dokument " & archivZähler & "/" & copyRST.count(False) & ": " & getName(dateiname, "\"), 0) = False Then
                                Exit Try
                            Else
                                änderungsDatum = DirectCast(aboRecord.getValue("StatusDatum", True), DateTime?)
                                ' A document file is copied when it has no status date, when no
                                ' cutoff is given, when its status date is after the cutoff, or
                                ' when the file is missing from the local archive. The last case
                                ' lets abgleichen mode fetch the file from the other side.
                                If Not änderungsDatum.HasValue OrElse Not abDatum.HasValue OrElse änderungsDatum.Value > abDatum.Value OrElse actApplikation.existDateiServer(actPath) = False Then
                                    If abgleichen Then
                                        ' In abgleichen mode, the newer file wins in either
                                        ' direction. Otherwise the file goes from local to remote,
                                        ' only if newer when nurÄnderungen is set.
                                        copyRv = dateiAbgleichenEx(actApplikation, abgleichApplikation, actPath, abgleichPath, backup)
                                    Else
                                        copyRv = dateiKopierenEx(actApplikation, abgleichApplikation, actPath, abgleichPath, nurÄnderungen, backup)
                                    End If
                                    If copyRv = False Then
                                        '--- Die Datei '{Info1}' kann nicht kopiert werden! Evtl. wird diese z.Zt. bearbeitet. Fortfahren?
                                        If aBMsgBoxX("Die Datei '{Info1}' kann nicht kopiert werden! Evtl. wird diese z.Zt. bearbeitet. Fortfahren?", MessageBoxButton.YesNo, MessageBoxResult.Yes, "", actPath, "", "", False, MessageBoxImage.None, False) = MessageBoxResult.No Then Exit Try
                                    End If
                                End If
                            End If
                        End If
                End Select
            Loop

            fortschritt.reset()
            archivKopierenEx = True
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Function
#End Region
    ''' <summary>
    ''' keine is produced by getAbfragenVorlagenRichtung when neither side accepts a file group.
    ''' dateienAbgleich then skips that group.
    ''' </summary>
    Public Enum abgleichRichtung
        BeideRichtungen = 0
        Import = 1
        Export = 2
        keine = 3
    End Enum
    Public Enum abgleichUmfang
        alleDaten = 0
        nurÄnderungen = 1
        nurMasken = 2
    End Enum
End Module
