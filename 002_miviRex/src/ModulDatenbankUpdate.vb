Option Compare Text

Imports System.Windows
Imports elteTra
Imports dalteVio

''' <summary>
''' Brings a user database up to the object version of a freshly built master ("_Init") database.
''' Every migration here is keyed on the version the user database had before the run. A failed run
''' leaves the old version stamped, so on the next run every date-keyed step may run a second time
''' and has to tolerate that.
''' </summary>
Public Module ModulDatenbankUpdate
    ''' <summary>
    ''' Written into system_last_change_info, or passed to the form helpers, so that rows touched by
    ''' this update can be told apart from user edits.
    ''' </summary>
    Public Const PROTOKOLL_INFO As String = "Online-Update"
    Const IDObjektAbschlussProvision As String = "356783761"
    Const IDObjektLaufendeCourtage As String = "356783759"
    Const IDObjektBuchungenAlt As String = "356783760"
    Const IDObjektAgenturIstBuchungen As String = "05862626-e4bb-41e2-9cfb-8bdd62a6744f"

    ''' <summary>
    ''' Writes licence data into the single Info row. It returns False when the row can't be loaded,
    ''' doesn't exist or can't be saved. Exceptions are shown and also give False.
    ''' </summary>
    Public Function updateLicenceInformation(ByVal dbInterface As ClassDatenbank, ByVal lizenz As ClassLizenz) As Boolean
        ' Starts as Nothing so that loadRecordSel can fill it. After a successful load it stays
        ' Nothing only when the Info table has no row, which the check below turns into False.
        Dim record As ClassDbRecord = Nothing

        ' Every early Exit Function leaves with this False. Only a run that reaches the final
        ' update and gets True from it returns True, so the caller cannot tell a missing row from
        ' a failed load or write.
        updateLicenceInformation = False
        Try
            ' An empty filter takes the Info row as it comes; the table is treated as holding one
            ' row.
            If dbInterface.loadRecordSel(record, "Info", "", "*", True, "") = False Then
                Exit Function
            End If

            ' A database without an Info row is not repaired here; the caller just gets False.
            If record Is Nothing Then
                Exit Function
            End If

            ' IDApplication and master_database are overwritten on every call, so the Info row
            ' always follows the licence passed in, even when it held other values before.
            record.setValue("IDApplication", lizenz.actIDApplikation, True)
            record.setValue("master_database", lizenz.actMasterBestand, True)

            ' The current id_data is read before anything else decides about it. An existing
            ' identity is kept, and only an empty value leads to a new GUID below.
            Dim IDMasterBestand As String = nzStr(record.getValue("id_data", True))
            ' id_data is created once and kept afterwards, so the database keeps the same identity
            ' across later updates.
            If IDMasterBestand = "" Then
                ' A fresh GUID is made only when id_data is empty. It is held in the record and
                ' reaches the database only with the update at the end, so a failed update leaves
                ' the old empty value in place.
                IDMasterBestand = newGUID()
                record.setValue("id_data", IDMasterBestand, True)
            End If

            ' Only a master database copies its id_data into IDMasterBestand. In other databases
            ' the column keeps whatever it held.
            If lizenz.actMasterBestand Then
                ' IDMasterBestand receives the id_data value read or created above. For a master
                ' database that has just been given an id_data, both columns therefore get the
                ' same new GUID.
                record.setValue("IDMasterBestand", IDMasterBestand, True)
            End If

            ' The row is written back keyed on its ID column and carries every value set above. A
            ' False from the write is passed on as False with nothing retried.
            If dbInterface.update("Info", "ID", record, dbFeldTyp.typText, False) = False Then
                Exit Function
            End If
            Return True
        Catch ex As Exception
            ' showError reports the exception, and the function then ends with the False set at
            ' the start, because a Catch does not touch the return value.
            showError(ex, 0, "")
        End Try
    End Function

    ''' <summary>
    ''' Points the bank-code and postal-code lookups of application '15' properties at the Swiss
    ''' tables. Licences for other countries, and application '600', return True with nothing
    ''' changed.
    ''' </summary>
    Public Function updateFelderSchweiz(ByVal dbInterface As ClassDatenbank, ByVal lizenz As ClassLizenz) As Boolean
        ' Stays False unless every pass below completes. A licence for another country or
        ' application '600' goes straight to the final Return True.
        updateFelderSchweiz = False
        Try
            ' Both conditions must hold. Under Option Compare Text the country comparison ignores
            ' case, so "Schweiz" or "schweiz" also matches "SCHWEIZ".
            If lizenz.actLand = "SCHWEIZ" AndAlso lizenz.actIDApplikation <> "600" Then
                Dim recordList As ClassDbRecordList
                Dim record As ClassDbRecord
                ' All three passes are limited to properties of application '15'.
                Dim whereCond As String = "IDapplication='15'"
                record = Nothing

                ' First pass: properties of object '-7' bound to BLZ. The application condition is
                ' appended so that only application '15' rows are touched.
                Dim selectStr As String = "IDobject='-7' AND bound_on='BLZ' AND " & whereCond
                ' Each row is written as soon as it is changed. A failure in a later pass leaves
                ' earlier rows already updated, and the function returns False.
                recordList = dbInterface.loadRecords("Properties", selectStr, "system_ID, IDsub_object, bisVersion, listsystem_table, listsystem_distinctSelection", "", 0)
                ' A failed load returns False before any row of this pass has been changed. Rows
                ' written in an earlier pass stay written.
                If recordList Is Nothing Then Exit Function
                For Each record In recordList
                    Dim bisVersion As Double = nzDbl(record.getValue("bisVersion", True))
                    ' bisVersion 0 counts the same as 17 or later, and such properties get the
                    ' Swiss lookup table. Example: bisVersion 0 or 18 sets listsystem_table;
                    ' bisVersion 16 only replaces IDsub_object.
                    If bisVersion = 0 OrElse bisVersion >= 17 Then
                        record.setValue("listsystem_table", "Bank_Codes_Switzerland_WPF", True)
                        ' Bank codes are listed without distinct selection, while the PLZ and Ort
                        ' passes below turn it on.
                        record.setValue("listsystem_distinctSelection", False, True)
                        ' Each row is written keyed on system_ID as soon as it is changed. The
                        ' first failing write ends the function with False, and the remaining rows
                        ' of this pass and the later passes are skipped.
                        If dbInterface.update("Properties", "system_ID", record, dbFeldTyp.typText, False) = False Then Exit Function
                    ElseIf bisVersion < 17 Then
                        ' Older properties keep their listsystem_table and are instead pointed at
                        ' a different sub-object ID. Example: bisVersion 16 gets IDsub_object
                        ' '-356346435' and nothing else.
                        record.setValue("IDsub_object", "-356346435", True)
                        If dbInterface.update("Properties", "system_ID", record, dbFeldTyp.typText, False) = False Then Exit Function
                    End If
                Next

                ' Second pass: postal-code properties of object '523458883' bound to PLZ. The
                ' bisVersion split is the same as in the bank-code pass.
                selectStr = "IDobject='523458883' AND bound_on='PLZ' AND " & whereCond
                recordList = dbInterface.loadRecords("Properties", selectStr, "system_ID, IDsub_object, bisVersion, listsystem_table, listsystem_distinctSelection", "", 0)
                If recordList Is Nothing Then Exit Function
                For Each record In recordList
                    Dim bisVersion As Double = nzDbl(record.getValue("bisVersion", True))
                    ' Example: bisVersion 17 gets Postal_Codes_Switzerland_WPF with distinct
                    ' selection on, while bisVersion 12 only gets sub-object '-213458758'.
                    If bisVersion = 0 OrElse bisVersion >= 17 Then
                        record.setValue("listsystem_table", "Postal_Codes_Switzerland_WPF", True)
                        record.setValue("listsystem_distinctSelection", True, True)
                        If dbInterface.update("Properties", "system_ID", record, dbFeldTyp.typText, False) = False Then Exit Function
                    ElseIf bisVersion < 17 Then
                        ' The sub-object ID here differs from the one in the bank-code pass and
                        ' from the one in the Ort pass below, so each of the three bindings gets
                        ' its own older lookup.
                        record.setValue("IDsub_object", "-213458758", True)
                        If dbInterface.update("Properties", "system_ID", record, dbFeldTyp.typText, False) = False Then Exit Function
                    End If
                Next

                ' Third pass: the same object, now bound to Ort. New versions use the same
                ' postal-code table as the PLZ pass, while older versions get their own sub-object
                ' ID.
                selectStr = "IDobject='523458883' AND bound_on='Ort' AND " & whereCond
                recordList = dbInterface.loadRecords("Properties", selectStr, "system_ID, IDsub_object, bisVersion, listsystem_table, listsystem_distinctSelection", "", 0)
                If recordList Is Nothing Then Exit Function
                For Each record In recordList
                    Dim bisVersion As Double = nzDbl(record.getValue("bisVersion", True))
                    If bisVersion = 0 OrElse bisVersion >= 17 Then
                        record.setValue("listsystem_table", "Postal_Codes_Switzerland_WPF", True)
                        record.setValue("listsystem_distinctSelection", True, True)
                        If dbInterface.update("Properties", "system_ID", record, dbFeldTyp.typText, False) = False Then Exit Function
                    ElseIf bisVersion < 17 Then
                        ' Only this ID separates the Ort pass from the PLZ pass for properties
                        ' below version 17.
                        record.setValue("IDsub_object", "-213458759", True)
                        If dbInterface.update("Properties", "system_ID", record, dbFeldTyp.typText, False) = False Then Exit Function
                    End If
                Next
            End If
            ' Reached for non-Swiss licences, for application '600', and after all three passes
            ' have completed without a failed load or write.
            Return True
        Catch ex As Exception
            ' Any exception is shown, and the function returns the False set at its start. Rows
            ' already written by an earlier pass stay changed.
            showError(ex, 0, "")
        End Try
    End Function

    ''' <summary>
    ''' Main entry of the update. Order: build and open the master copy, adapt the structure, run
    ''' the pre-copy migrations, and copy template objects, properties, lists and forms if the
    ''' master is newer. Then run the date-keyed migrations, indexes and risk cleanup, copy Tables,
    ''' and only then stamp the new object_version. Returns False on the first failing step. The
    ''' temporary master database and its setup folder are removed in every case.
    ''' </summary>
    Public Function updateDatabase(ByVal zugriffUser As ClassDatenordnerZugriffServer,
    ByVal fortschritt As ClassFortschritt,
    ByVal lizenz As ClassLizenz,
    ByVal sourceOrdner As String,
    ByVal programmOrdner As String) As Boolean

        ' Created only after the temporary master database exists. Finally closes it before the
        ' database is dropped, because the drop goes through the user connection.
        Dim dbMaster As ClassMSSQLDatenbank = Nothing
        ' Stays Nothing until it is read from zugriffUser. Finally checks it before trying to drop
        ' the temporary master database.
        Dim dbInterface As ClassMSSQLDatenbank = Nothing
        Dim sqlString As String
        Dim objektVersion As DateTime
        ' Receives the master's object_version from dLookupSel as an untyped value, which CDate
        ' converts below.
        Dim aktObjektVersion As Object = Nothing
        Dim updateFilter As String
        ' Filled right after the first progress message. Finally uses the same name to drop the
        ' temporary database.
        Dim initDatenbank As String = ""
        ' Setup files for the master copy go into this subfolder of the data folder; the Finally
        ' block empties it.
        Dim tempOrdner As String = "Temp Setup"
        ' Holds the Update\RisksMustBeDeleted option, which can force the risk cleanup even for
        ' databases newer than its cutoff.
        Dim removeUnuseableFields As Boolean
        Dim anmeldung As ClassAnmeldung
        Dim applDef As ClassApplDef
        Dim datenOrdner As String = ""

        ' Every Exit Function below leaves with this False, and Finally still cleans up. Only the
        ' path past the version stamp returns True.
        updateDatabase = False
        Try
            ' The progress count is reset before the first step. Later helpers set their own
            ' counts.
            fortschritt.setCount(0)
            ' The connection, login, application definition and data folder are read once from
            ' zugriffUser and used for the rest of the run.
            dbInterface = zugriffUser.actDbInterface
            anmeldung = zugriffUser.actSqlAnmeldung
            applDef = zugriffUser.actApplDef
            datenOrdner = zugriffUser.actDatenOrdner
            ' Captured before anything runs, so every version check in this run compares against
            ' the version the database had on entry.
            Dim aktObjektVersionOrg As DateTime = zugriffUser.actObjectVersion

            ' Shown before the temporary master is built, which is usually the longest wait before
            ' the copy steps.
            Call fortschritt.update(0, "Master-Datenbank verbinden ...", 0)
            ' The temporary master gets the user database's name plus "_Init"; the same name is
            ' dropped again in Finally.
            initDatenbank = anmeldung.actDatenbank & "_Init"
            ' Builds the temporary master database named initDatenbank from setup files placed in
            ' tempOrdner. It uses the user's login, data folder, connection, application and data
            ' ID. A False ends the run, and Finally still tries to drop the temporary database and
            ' empty the folder.
            If connectNewTempDatabase(zugriffUser.actSqlAnmeldung,
            zugriffUser.actDatenOrdner,
            zugriffUser.actDbInterface,
            zugriffUser.actApplDef.actIDApplikation,
            zugriffUser.actIDData,
            initDatenbank, tempOrdner, True, True, fortschritt) = False Then Exit Function

            ' The master copy is opened on the same server with the same SQL login as the user
            ' database.
            dbMaster = New ClassMSSQLDatenbank(getTimeoutSec(), anmeldung.actServer, initDatenbank, anmeldung.actBenutzer, anmeldung.actKennwort, typAuthentifizierung.SqlServer)
            ' If the master copy cannot be opened, the run ends here. Finally closes dbMaster,
            ' which was created but not opened, and drops the temporary database.
            If dbMaster.open() = False Then Exit Function

            ' Structure changes come before any version comparison, so the copy steps below work
            ' on the current table layout.
            If datenbankStrukturAnpassen(dbInterface, fortschritt) = False Then Exit Function
            ' A second structure step that runs right after the first. Both come before the
            ' assembly step and before any row is read from the master.
            If strukturUpdateOhneAnpassungDbVersion(dbInterface) = False Then Exit Function
            ' alterAssembly gets both connections, the local data folder, the server-side data
            ' path from the login and the fixed name "aBSqlServer".
            If alterAssembly(dbMaster, dbInterface, datenOrdner, zugriffUser.actSqlAnmeldung.actDatenPfadServer, "aBSqlServer") = False Then Exit Function

            ' A missing or non-date object_version in the master makes CDate throw. The catch
            ' turns that into False before anything is copied.
            If dbMaster.dLookupSel("Info", "object_version", "", aktObjektVersion, Nothing, "") = False Then Exit Function
            ' objektVersion is the master's version. It is compared with the entry version below
            ' and is the value stamped into Info at the end.
            objektVersion = CDate(aktObjektVersion)

            ' These migrations run before the copy. Rows they delete, rename or re-key are already
            ' in their new state when updateProperties matches by system_ID and bound_on.
            If objektSpezialAnpassungenVorher(dbMaster, dbInterface, aktObjektVersionOrg, zugriffUser.actMasterBestand, fortschritt) = False Then Exit Function

            ' With an equal or newer user version the copy is skipped. The special migrations,
            ' indexes, Tables copy and version stamp still run.
            If aktObjektVersionOrg < objektVersion Then

                ' applListe is pasted raw into SQL IN lists, so it has to be a comma-separated
                ' list of quoted IDs. '4' is added so that objects and properties of application
                ' '4' are copied as well.
                updateFilter = applDef.actApplListe & ", '4'"

                ' Properties with IDObject '0' are handled here, outside updateObjects. Passing
                ' True replaces them in full from the master.
                If (updateProperties(dbMaster, dbInterface, IDObjektSystem, True, updateFilter)) = False Then Exit Function
                ' Visits every active master object of these applications in name order. Each
                ' object's properties are merged right after the object row, so an object and its
                ' properties are done before the next object starts.
                If (updateObjects(dbMaster, dbInterface, updateFilter, fortschritt)) = False Then Exit Function
                ' Lists are copied without the application filter. Values follow for encoded lists
                ' and for lists that are new in the user database.
                If (updateLists(dbMaster, dbInterface, fortschritt)) = False Then Exit Function
                ' Forms and queries come last in the copy. A False from any of the four steps
                ' leaves the steps before it written and the version unstamped.
                If (updateFormulareAbfragen(dbMaster, dbInterface, fortschritt)) = False Then Exit Function
            End If

            ' The version stamp has not been written yet, so the date checks in here also see the
            ' version from before the run.
            If objektSpezialAnpassungen(dbMaster, zugriffUser, lizenz, sourceOrdner, programmOrdner, fortschritt) = False Then Exit Function
            ' Gets aktObjektVersionOrg, the version captured on entry. Its result does not stop
            ' the run.
            updateIndizes(dbInterface, aktObjektVersionOrg, fortschritt)

            ' Risk cleanup only applies with the GDV or OMDS module. It runs for databases older
            ' than the cutoff, or whenever the option Update\RisksMustBeDeleted is set.
            If lizenz.existiertModul("GDV", False) Or lizenz.existiertModul("OMDS", False) Then
                ' Read as a yes/no option with False as default, so a database without the option
                ' is cleaned only by the date check.
                removeUnuseableFields = CBool(zugriffUser.doGetOption("Update\RisksMustBeDeleted", dbFeldTyp.typJaNein, False))
                If aktObjektVersionOrg < #8/22/2011# Or removeUnuseableFields Then
                    ' deleteRisks gets the whole zugriffUser, and its result does not stop the
                    ' run.
                    deleteRisks(zugriffUser, fortschritt)
                End If
            End If

            ' The Tables table is copied on every run, whether or not the master is newer.
            If copyTabelle("Tables", dbMaster, zugriffUser.actDbInterface, "Tables", "ID", dbFeldTyp.typText, False, True, "", fortschritt, False, False) = False Then Exit Function
            ' The version stamp is the last write. Any earlier False leaves the old version in
            ' place, so the next run repeats every date-keyed step.
            sqlString = "UPDATE Info SET object_version=" & sqlDateKonst(objektVersion, dbInterface.isSql())
            ' A failed stamp returns False even though every step before it succeeded. The next
            ' run then repeats the date-keyed steps against the old version.
            If (dbInterface.execute(sqlString, True, "", True)) = False Then Exit Function

            ' Only this path returns True. Finally still runs afterwards and removes the temporary
            ' master.
            Return True
        Catch ex As Exception
            ' An exception from any step, including CDate on a bad master version, is shown here.
            ' The function then returns the initial False.
            showError(ex, 0, "")
        Finally
            ' Runs on every exit, including the many Exit Function paths, so the temporary master
            ' does not outlive the run.
            Call fortschritt.update(0, "Master-Datenbank löschen ...", 0)
            ' dbMaster is Nothing when the run failed before the master object was created. After
            ' a failed open it exists but is not open.
            If dbMaster IsNot Nothing Then
                dbMaster.close()
            End If
            ' dbInterface is set at the very start of the Try, so it is Nothing only if reading
            ' zugriffUser itself failed.
            If dbInterface IsNot Nothing Then
                ' The temporary database is dropped through the user connection; dbMaster is
                ' already closed at this point.
                deleteDatabase(dbInterface, initDatenbank)
            End If
            ' The pattern takes every file in the setup folder below the data folder. The flags
            ' are passed through to verzeichnisDel.
            verzeichnisDel(datenOrdner & "\" & tempOrdner & "\*.*", True, True, fortschritt, "")
        End Try
    End Function

    ''' <summary>
    ''' Migrations that change the user database before the template copy. dbOrg is the master copy
    ''' and dbUser the database being updated. Each block runs when the database's version is older
    ''' than its cutoff.
    ''' </summary>
    Private Function objektSpezialAnpassungenVorher(ByVal dbOrg As ClassDatenbank, ByVal dbUser As ClassDatenbank, ByVal alteObjektVersion As DateTime, ByVal isMasterBestand As Boolean, ByVal fortschritt As ClassFortschritt) As Boolean
        ' Each block below either completes or exits with this False. There is no rollback, so
        ' statements that ran before the failure stay applied.
        objektSpezialAnpassungenVorher = False
        Try
            ' Only a master database gets the property copy. Other databases skip this block,
            ' whatever their version.
            If alteObjektVersion < #5/20/2010# Then
                If isMasterBestand Then
                    ' Only properties missing by system_ID in the user database are inserted;
                    ' existing rows stay as they are.
                    Call eigenschaftenKopieren(dbOrg, dbUser, "vonVersion=15 or bisVersion=14", fortschritt)
                End If
            End If

            Dim sqlString As String
            Dim feldLänge As Object

            ' Deletes two properties by fixed system_ID in every database. A repeated run finds
            ' nothing left to delete.
            If alteObjektVersion < #2/14/2011# Then
                sqlString = "DELETE Properties WHERE system_ID IN ('d5e21865-859d-42ff-a431-d26570a309b1','b0098cd6-81cd-4a1f-80b5-cca77b9b7935')"
                If dbUser.execute(sqlString, True, "", True) = False Then Exit Function
            End If

            ' These deletions run for every database, master or not. Properties go first, then
            ' objects.
            If alteObjektVersion < #5/31/2012# Then
                sqlString = "DELETE Properties WHERE system_ID IN ('7dce2bdf-6b04-4e3e-ab21-1f5d2661cf64','bddf55a2-0aa3-4f1e-8e87-234b468d60cb')"
                If dbUser.execute(sqlString, True, "", True) = False Then Exit Function

                ' Objects are removed by system_ID only. This statement leaves any properties of
                ' these objects in place.
                sqlString = "DELETE Objects WHERE system_ID IN ('fb36fe3a-f643-402b-b28c-f10efdc76aeb','c6603b4d-ee91-48fd-9c04-700c8a2b4151','db6bf091-51cd-4f42-a823-a6fdf8a92129','05862626-e4bb-41e2-9cfb-8bdd62a6744f','7c00eadb-250f-419d-914d-22d0fb82bdd2','dfaadbbf-831b-4f97-895d-ba381453a753','21a0bba5-ebb5-4f99-a197-d3f216a6d3a0')"
                If dbUser.execute(sqlString, True, "", True) = False Then Exit Function
            End If

            If alteObjektVersion < #8/24/2012# Then
                If isMasterBestand Then
                    ' Changes the binding of one property in a master database. A row that already
                    ' has the new bound_on is written with the same value.
                    sqlString = "UPDATE Properties SET bound_on='ProvAblauf' WHERE system_ID='02c4d804-fa5f-4515-9293-99a3a05407ca'"
                    If dbUser.execute(sqlString, True, "", True) = False Then Exit Function
                End If
            End If

            If alteObjektVersion < #11/20/2014# Then
                If isMasterBestand Then
                    ' getDefaultChangeInfo supplies further SET assignments, which is why it
                    ' follows a comma inside the SET list. The two renames use it, and the
                    ' notInRegister update below does not.
                    sqlString = "UPDATE Properties SET bound_on='ChatStatus', " & getDefaultChangeInfo() & " WHERE system_ID='d1ca30d0-4bd6-4019-b4fc-47672e7a4fd6'"
                    If dbUser.execute(sqlString, True, "", True) = False Then Exit Function
                    '
                    sqlString = "UPDATE Properties SET bound_on='ChatStatusDatum', " & getDefaultChangeInfo() & " WHERE system_ID='54ea0ff5-f59b-4605-9125-e3569ed502a3'"
                    If dbUser.execute(sqlString, True, "", True) = False Then Exit Function
                End If
            End If

            If alteObjektVersion < #12/5/2014# Then
                If isMasterBestand Then
                    ' Sets notInRegister on one property, and only in a master database. The
                    ' column-length step below runs for every database.
                    sqlString = "UPDATE Properties SET notInRegister=1 WHERE system_ID='f584b621-3895-488a-9192-eefb655a636b'"
                    If dbUser.execute(sqlString, True, "", True) = False Then Exit Function
                End If

                ' Cleared so that the lookup's output starts from Nothing. The lookup is given 0
                ' as its default.
                feldLänge = Nothing
                ' Reads the stored length of any column named comparestring. The ALTER below runs
                ' only while that length isn't 1000, which keeps the step repeatable.
                If (dbUser.dLookupSel("syscolumns", "prec", "name='comparestring'", feldLänge, 0, "")) = False Then Exit Function
                ' Example: a stored length of 500 runs the ALTER, while 1000 skips it, so a
                ' repeated run does not alter the column again.
                If nzInt(feldLänge) <> 1000 Then
                    sqlString = "ALTER TABLE Data_ImportZuordnungen ALTER COLUMN comparestring nvarchar(1000)"
                    If dbUser.execute(sqlString, True, "", True) = False Then Exit Function
                End If
            End If

            ' Nine properties are removed in one statement, in every database.
            If alteObjektVersion < #4/28/2015# Then
                sqlString = "DELETE Properties WHERE system_ID IN ('838e9446-3a1d-4343-93dc-864903cb7c1a','0420ba3e-3dd8-49c5-9aa2-f96cdb1f034d','8cfdd6c0-4095-425d-bc3e-5e1db793dad7','beb8b18e-5c9e-4c9b-b28d-4d09e31dcd91','619a820f-45bb-496d-92c4-73ac27fa562a','eabe0612-f492-4ce4-bae4-25a8086c7035','9d42c185-340a-4d8d-956b-9e66e0f50a56','1f13c66f-960a-4689-b837-66df5c82df57','b1c0c60a-e06c-49dc-9fb7-f3d694536f08')"
                If dbUser.execute(sqlString, True, "", True) = False Then Exit Function
            End If

            If alteObjektVersion < #5/27/2015# Then
                ' The list is emptied and refilled from the master. If the refill fails, the
                ' version stays old and the next run repeats both steps.
                sqlString = "DELETE List_Values WHERE IDList='56df53cc-93aa-4fc5-94ff-3913d9a214cf'"
                ' A failed delete stops the block before the refill. The version stays old, so the
                ' next run tries both again.
                If dbUser.execute(sqlString, True, "", True) = False Then Exit Function
                ' With kodiert False and all rows gone, every master value is inserted as new.
                If updateListValues(dbOrg, dbUser, "56df53cc-93aa-4fc5-94ff-3913d9a214cf", False) = False Then Exit Function
            End If

            If alteObjektVersion < #5/19/2016# Then
                ' Progress text for the user and group changes that follow.
                fortschritt.update(0, "Benutzer/Gruppen-Objekte anpassen ...", 0)

                '*** Alte Abfrage-Maske löschen
                sqlString = "UPDATE Properties SET system_delete_at=getDate(), " & getDefaultChangeInfo() & " WHERE system_ID='1337682100'"
                ' The old query mask is marked deleted through system_delete_at instead of being
                ' removed, and it carries the module's change info.
                If dbUser.execute(sqlString, True, "", True) = False Then Exit Function

                ' Runs after the mask is marked. A False here ends the function before the group
                ' step below.
                If benutzerAnpassen(dbUser, fortschritt) = False Then Exit Function
            End If

            If alteObjektVersion < #5/23/2016# Then
                ' Standard groups are added in every database older than this cutoff. The call's
                ' result does not change the return value.
                insertStandardGruppen(dbUser, True)
            End If

            ' Reached only when every applicable block completed.
            objektSpezialAnpassungenVorher = True
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Function

    ''' <summary>
    ''' Deletes outdated letter templates and patches one auto-start query in the data folder.
    ''' Missing files are ignored, and the function returns False only on an exception.
    ''' </summary>
    Public Function updateVorlagen(ByVal zugriff As ClassDatenordnerZugriffServer, ByVal fortschritt As ClassFortschritt, ByVal objectVersion As DateTime) As Boolean
        Dim path As String
        Dim filter As String
        ' p receives the query's parameters when it is saved. Its parameter string becomes the new
        ' file content.
        Dim p As New ClassParameter("", "")

        ' Missing files are handled by the helpers, so only an exception leaves this False.
        updateVorlagen = False
        Try
            ' Every path below is built from the data folder of this access object.
            Dim datenOrdner As String = zugriff.actDatenOrdner
            '
            If objectVersion < #1/21/2011# Then
                Call fortschritt.update(0, "Alte Brief-Vorlagen löschen ...", 0)

                Dim vertragPfad As String = datenOrdner & "\Briefe\Vertrag"
                doDeleteFileLocal(vertragPfad & "\Brief an Gesellschaft.msg")
                doDeleteFileLocal(vertragPfad & "\Brief an Kunden.msg")
                doDeleteFileLocal(vertragPfad & "\Brief Kunde an Gesellschaft.msg")

                ' Claim letters live in their own folder below Briefe, in .msg and .doc versions.
                Dim schadenPfad As String = datenOrdner & "\Briefe\Schaden"
                doDeleteFileLocal(schadenPfad & "\Schaden-Brief an Gesellschaft.msg")
                doDeleteFileLocal(schadenPfad & "\Schaden-Brief an Kunden.msg")
                doDeleteFileLocal(schadenPfad & "\Schaden-Brief Kunde an Gesellschaft.msg")
                doDeleteFileLocal(schadenPfad & "\Schaden-Zahlungsaufforderung.msg")
                doDeleteFileLocal(schadenPfad & "\Schaden-Brief an Gesellschaft.doc")
                doDeleteFileLocal(schadenPfad & "\Schaden-Brief an Kunden.doc")
                doDeleteFileLocal(schadenPfad & "\Schaden-Brief Kunde an Gesellschaft.doc")
                doDeleteFileLocal(schadenPfad & "\Schaden-Zahlungsaufforderung.doc")
                doDeleteFileLocal(schadenPfad & "\Schaden-Fax an Gesellschaft.doc")
                doDeleteFileLocal(schadenPfad & "\Schaden-Fax an Kunden.doc")
            End If

            ' Only one query file is patched, and only if it exists.
            If objectVersion < #2/14/2013# Then
                Call fortschritt.update(0, "Auto-Start Abfrage anpassen ...", 0)
                path = datenOrdner & "\Abfragen\AutoStart\Abläufe aktiver Bestandsverträge.abf"
                If existDatei(path) Then
                    ' The file is read as text. Its content is the parameter string that
                    ' loadAbfragePara turns into a query object.
                    filter = loadText(path, True)
                    ' An empty query file is left untouched.
                    If filter <> "" Then
                        ' The path is passed too, so the query object knows where it was loaded
                        ' from.
                        Dim abfrage As ClassAbfrage = loadAbfragePara(zugriff, filter, path, True)
                        ' Adds the condition Fremdvertrag = nein to the loaded query; it is then
                        ' written back to the same path.
                        abfrage.actSelektion.actBedingungen.addBedingung("Fremdvertrag", 0).actArt = ClassBedingung.selektionsArt.nein
                        ' Serialises the changed query into p. The next call writes p's parameter
                        ' string over the old file.
                        Call saveAbfragePara(abfrage, p)
                        ' The file is rewritten in place. A repeated run would add the condition
                        ' again, so the version check above is what limits it to one run.
                        Call saveText(path, p.getParaString, True)
                    End If
                End If
            End If

            ' Reached even when the query file was missing or empty.
            Return True
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Function

    ''' <summary>
    ''' Returns True when the file doesn't exist, otherwise what deleteFile reports. Any runtime
    ''' error jumps to err_ and leaves the False set at the start.
    ''' </summary>
    Public Function doDeleteFileLocal(ByVal [file] As String) As Boolean
        ' Any runtime error below jumps to err_, which ends the function with the False set next.
        On Error GoTo err_
        '
        doDeleteFileLocal = False
        '
        If existDatei([file]) = False Then
            ' A missing file counts as already deleted, so callers get True.
            doDeleteFileLocal = True
            Exit Function
        End If

        ' deleteFile's result is returned as is, with both flags passed through.
        doDeleteFileLocal = deleteFile([file], True, True)
        Exit Function
err_:
    End Function


#Region "Update Stammdaten"

    ''' <summary>
    ''' Copies template objects of the given applications into the user database, then their
    ''' properties. Objects of application '4' are replaced whole. Others only get the
    ''' template-owned columns listed below, so user columns such as name and the form and list
    ''' orders survive.
    ''' </summary>
    Private Function updateObjects(ByVal dbInterfaceOrg As ClassDatenbank, ByVal dbInterfaceUser As ClassDatenbank, ByVal applListe As String, ByVal fortschritt As ClassFortschritt) As Boolean
        Dim recordListOrg As ClassDbRecordList
        Dim recordOrg As ClassDbRecord
        Dim recordUser As ClassDbRecord
        Dim recordEx As ClassDbRecordEx
        Dim IDObject, name, filter As String
        Dim isDerivationOMDS As Boolean
        Dim count As Integer = 0

        updateObjects = False
        Try
            ' Objects deactivated in the master are not visited, so neither they nor their
            ' properties are copied.
            filter = "deactivated=0 AND IDApplication IN (" & applListe & ")"
            ' Loaded in name order, which is also the order the progress text shows. Every column
            ' is read so that a new row can be inserted from it.
            recordListOrg = dbInterfaceOrg.loadRecords("Objects", filter, "*", "Name", 0)
            ' A failed load returns False before any object has been written.
            If recordListOrg Is Nothing Then Exit Function

            ' The progress bar counts one step per master object.
            fortschritt.setCount(recordListOrg.Count)
            For Each recordOrg In recordListOrg
                ' Cancelling returns False; objects handled earlier stay updated.
                If fortschritt.actAbbruch Then Exit Function
                ' system_ID is both the lookup key in the user database and the object passed to
                ' updateProperties below.
                IDObject = nzStr(recordOrg.getValue("system_ID", True))
                name = nzStr(recordOrg.getValue("name", True))
                ' Application '4' marks objects that are replaced whole. Their properties are then
                ' merged as system-object rows, because the flag is passed on as isSystemObject.
                isDerivationOMDS = (nzStr(recordOrg.getValue("IDapplication", True)) = "4")
                count = count + 1
                fortschritt.update(count, "Objekte aktualisieren: " & count & "/" & recordListOrg.Count & ", " & name, 0)

                ' Cleared before each load, so a row from the previous object cannot be taken as a
                ' hit.
                recordUser = Nothing
                ' A False return means the load failed. A missing row returns True and leaves
                ' recordUser Nothing.
                If dbInterfaceUser.loadRecord(recordUser, "Objects", IDObject, "*", "system_ID", dbFeldTyp.typText, True) = False Then Exit Function
                If recordUser Is Nothing Then
                    ' A new row copies every master column and is marked for insert, so the check
                    ' below always writes it.
                    recordEx = New ClassDbRecordEx(recordOrg)
                    recordEx.actRecord.actIstNeu = True
                Else
                    If isDerivationOMDS Then
                        '*** Ableitungs-Objekte immer komplett ersetzen, da sonst Eigenschaften aus Basis-Objekt 
                        '*** nicht mehr übertragen werden können
                        recordEx = New ClassDbRecordEx(recordOrg)
                        '
                        recordEx.actChangedAll = True
                    Else
                        ' Columns not listed here keep the user's values.
                        recordEx = New ClassDbRecordEx(recordUser)
                        recordEx.copyValueFrom(recordOrg, "help_theme")
                        recordEx.copyValueFrom(recordOrg, "address_field")
                        recordEx.copyValueFrom(recordOrg, "IDapplication")
                        recordEx.copyValueFrom(recordOrg, "internal_name")
                        recordEx.copyValueFrom(recordOrg, "sub_menu_field")
                        recordEx.copyValueFrom(recordOrg, "gramma_field")
                        recordEx.copyValueFrom(recordOrg, "image_index")
                        recordEx.copyValueFrom(recordOrg, "deactivated")
                        recordEx.copyValueFrom(recordOrg, "hidden")
                        recordEx.copyValueFrom(recordOrg, "write_protection")
                        recordEx.copyValueFrom(recordOrg, "can_be_deleted")
                        recordEx.copyValueFrom(recordOrg, "auto_open")
                        recordEx.copyValueFrom(recordOrg, "importable")
                        recordEx.copyValueFrom(recordOrg, "show_in_menu")
                        recordEx.copyValueFrom(recordOrg, "no_brief_info")
                        recordEx.copyValueFrom(recordOrg, "default_right")
                        recordEx.copyValueFrom(recordOrg, "default_forbidden")
                        recordEx.copyValueFrom(recordOrg, "is_group")
                        recordEx.copyValueFrom(recordOrg, "internal_object")
                        recordEx.copyValueFrom(recordOrg, "table_name")
                        recordEx.copyValueFrom(recordOrg, "IDMain_group")
                        recordEx.copyValueFrom(recordOrg, "key_field")
                        recordEx.copyValueFrom(recordOrg, "new_derivations_allowed")
                        recordEx.copyValueFrom(recordOrg, "not_userdefineable_fields")
                        recordEx.copyValueFrom(recordOrg, "import_replStatus")
                        recordEx.copyValueFrom(recordOrg, "import_order")
                        recordEx.copyValueFrom(recordOrg, "archiv")
                        recordEx.copyValueFrom(recordOrg, "orderOwnerDetermination")
                        recordEx.copyValueFrom(recordOrg, "vonVersion")
                        recordEx.copyValueFrom(recordOrg, "bisVersion")
                        recordEx.copyValueFrom(recordOrg, "syncField")
                    End If
                End If

                ' Only new rows, and rows where a copied value actually differed, are written.
                If (recordEx.istNeu() Or recordEx.istChanged()) Then
                    ' Written keyed on system_ID. A False stops the loop, and objects already
                    ' handled stay updated.
                    If (dbInterfaceUser.update("Objects", "system_ID", recordEx.getUpdateRecord(""), dbFeldTyp.typText, False)) = False Then Exit Function
                End If

                '*** Properties aktualisieren
                If updateProperties(dbInterfaceOrg, dbInterfaceUser, IDObject, isDerivationOMDS, applListe) = False Then Exit Function
            Next
            ' Set only after every object and its properties have been processed.
            updateObjects = True
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Function

    ''' <summary>
    ''' Merges the master properties of one object into the user database. A row is matched by
    ''' system_ID first. Failing that, it is matched by object, bound_on and version range, and the
    ''' user row is then given the master's system_ID before it is written.
    ''' </summary>
    Private Function updateProperties(ByVal dbInterfaceOrg As ClassDatenbank, ByVal dbInterfaceUser As ClassDatenbank, ByVal IDObjekt As String, ByVal isSystemObject As Boolean, ByVal applListe As String) As Boolean
        ' Any failed load or write ends the loop with this False. Rows written before stay
        ' written.
        updateProperties = False
        Try
            Dim recordListOrg As ClassDbRecordList
            Dim recordOrg As ClassDbRecord
            Dim recordUser As ClassDbRecord
            Dim recordEx As ClassDbRecordEx
            Dim boundOn As String
            Dim boundOnUser As String
            Dim isSystemProperty As Boolean
            Dim filter As String
            Dim IDProperty As String

            ' Properties without IDApplication apply to every application.
            Dim applFilter As String = "(IDApplication is null OR IDApplication IN (" & applListe & "))"
            ' Example: IDObjekt '-7' with applListe "'15', '4'" gives IDObject='-7' AND
            ' (IDApplication is null OR IDApplication IN ('15', '4')).
            filter = "IDObject='" & IDObjekt & "' AND " & applFilter
            ' Every column is loaded, because new rows and system-object rows are written from the
            ' master row as a whole.
            recordListOrg = dbInterfaceOrg.loadRecords("Properties", filter, "*", "", 0)
            If recordListOrg Is Nothing Then Exit Function
            For Each recordOrg In recordListOrg
                IDProperty = nzStr(recordOrg.getValue("system_ID", True))
                boundOn = nzStr(recordOrg.getValue("bound_on", True))
                ' Read once per master row. It decides below whether a missing property may be
                ' inserted and which extra columns are copied.
                isSystemProperty = CBool(recordOrg.getValue("is_system_property", True))
                Dim changeableFormula As Boolean = CBool(recordOrg.getValue("changeable_formula", True))
                ' The property type decides below whether a user's IDlist is kept.
                Dim typ As eigenschaftTyp = CType(recordOrg.getValue("type", True), eigenschaftTyp)
                ' The version bounds only matter when there is no match by system_ID. A value of 0
                ' then leaves that bound out of the fallback filter.
                Dim vonVersion As Double = nzDbl(recordOrg.getValue("vonVersion", True))
                Dim bisVersion As Double = nzDbl(recordOrg.getValue("bisVersion", True))

                ' First match: the exact system_ID. Only if that fails is the property looked up
                ' by its binding.
                filter = "system_ID='" & IDProperty & "'"
                recordUser = Nothing
                ' A False means the load failed. A missing row returns True with recordUser still
                ' Nothing.
                If (dbInterfaceUser.loadRecordSel(recordUser, "Properties", filter, "*", True, "")) = False Then Exit Function
                If recordUser IsNot Nothing Then
                    '*** Eintrag gefunden
                    boundOnUser = nzStr(recordUser.getValue("bound_on", True))
                    ' An empty bound_on marks a row that still has to be converted; the master row
                    ' overwrites it entirely.
                    If boundOnUser = "" Then
                        '*** Eigenschaften-Konvertierung
                        recordEx = New ClassDbRecordEx(recordOrg)
                        recordEx.actChangedAll = True
                        ' Jumps past the column merge straight to the write, because the master
                        ' row replaces the row in full.
                        GoTo continue_
                    ElseIf boundOnUser <> boundOn Then
                        ' Example: 'plz' and 'PLZ' count as the same binding, because Option
                        ' Compare Text makes the comparison above ignore case. A truly different
                        ' binding is reported and left unchanged, and the loop goes on.
                        aBMsgBox("Eigenschaft '{Info1}' kann nicht aktualisiert werden", boundOn, "", "", False, MessageBoxImage.None, False)
                        Continue For
                    Else
                        '*** IDObject kann leer sein bei Eigenschafts-Konvertierung
                        If nzStr(recordUser.getValue("system_idObject", True)) = "" Then
                            ' system_idObject is filled from the master only when the user row has
                            ' none. A set value stays.
                            Call copyFeld(recordOrg, recordUser, "system_idObject")
                        End If
                    End If
                Else
                    '*** Eintrag nicht gefunden
                    filter = "IDObject='" & IDObjekt & "' AND bound_on='" & Replace(boundOn, "'", "''") & "' AND " & applFilter
                    ' A version bound of 0 in the master is left out of the filter, so it matches
                    ' a user row with any value in that column.
                    If vonVersion <> 0 Then
                        ' objToSqlConst formats the version as a decimal constant for the filter.
                        filter = filter & " AND vonVersion=" & objToSqlConst(vonVersion, dbFeldTyp.typDezimalzahl, True, "'")
                    End If
                    If bisVersion <> 0 Then
                        filter = filter & " AND bisVersion=" & objToSqlConst(bisVersion, dbFeldTyp.typDezimalzahl, True, "'")
                    End If
                    ' recordUser is still Nothing from the ID lookup, so this call either fills it
                    ' or leaves it Nothing.
                    If (dbInterfaceUser.loadRecordSel(recordUser, "Properties", filter, "*", True, "")) = False Then Exit Function
                    If recordUser Is Nothing Then
                        ' A missing ordinary property of an ordinary object is not re-created.
                        ' Only system objects and system properties are inserted.
                        If isSystemObject = False And isSystemProperty = False Then
                            ' Example: a missing ordinary property on an ordinary object is
                            ' skipped, while the same property with is_system_property set is
                            ' inserted.
                            Continue For
                        Else
                            '*** neu einfügen
                            recordEx = New ClassDbRecordEx(recordOrg)
                            ' Inserted as the master has it, including its system_ID.
                            recordEx.actRecord.actIstNeu = True
                        End If
                        ' New rows skip the merge and are written as they come from the master.
                        GoTo continue_
                    End If
                    '*** ID übernehmen!
                    Call copyFeld(recordOrg, recordUser, "system_ID")
                End If

                ' Rows of system objects are replaced by the master row in full, and user changes
                ' on them are lost.
                If isSystemObject Then
                    ' Example: a user who renamed a property of an application '4' object or of
                    ' the system object gets the master name back.
                    recordEx = New ClassDbRecordEx(recordOrg)
                    recordEx.actChangedAll = True
                Else
                    ' Non-system rows start from the user row. Columns not copied below, such as
                    ' default_value or segment, keep the user's values.
                    recordEx = New ClassDbRecordEx(recordUser)
                    recordEx.copyValueFrom(recordOrg, "IDobject")
                    recordEx.copyValueFrom(recordOrg, "IDsub_object")
                    recordEx.copyValueFrom(recordOrg, "IDapplication")
                    recordEx.copyValueFrom(recordOrg, "selection")
                    recordEx.copyValueFrom(recordOrg, "is_system_property")
                    recordEx.copyValueFrom(recordOrg, "write_protection")
                    recordEx.copyValueFrom(recordOrg, "bound_on")
                    recordEx.copyValueFrom(recordOrg, "coded")
                    recordEx.copyValueFrom(recordOrg, "datatype_database")
                    recordEx.copyValueFrom(recordOrg, "field_size")
                    recordEx.copyValueFrom(recordOrg, "image_index")
                    recordEx.copyValueFrom(recordOrg, "is_compare_field")
                    recordEx.copyValueFrom(recordOrg, "overwrite")
                    recordEx.copyValueFrom(recordOrg, "relation_field")
                    recordEx.copyValueFrom(recordOrg, "relation_name")
                    recordEx.copyValueFrom(recordOrg, "relation_selection")
                    recordEx.copyValueFrom(recordOrg, "relation_archiv")
                    recordEx.copyValueFrom(recordOrg, "relation_derivation_info")
                    recordEx.copyValueFrom(recordOrg, "show_as_relation")
                    recordEx.copyValueFrom(recordOrg, "show_derivation")
                    recordEx.copyValueFrom(recordOrg, "substitution_symbol")
                    recordEx.copyValueFrom(recordOrg, "hidden")
                    recordEx.copyValueFrom(recordOrg, "changeable_formula")
                    ' vonVersion and bisVersion come from the master. Example: a user row with
                    ' bisVersion 15, found through a master bound of 0, ends up with bisVersion 0.
                    recordEx.copyValueFrom(recordOrg, "vonVersion")
                    recordEx.copyValueFrom(recordOrg, "bisVersion")
                    recordEx.copyValueFrom(recordOrg, "listsystem_table")
                    recordEx.copyValueFrom(recordOrg, "listsystem_orderBy")
                    recordEx.copyValueFrom(recordOrg, "listsystem_infofield")
                    recordEx.copyValueFrom(recordOrg, "listsystem_distinctSelection")
                    recordEx.copyValueFrom(recordOrg, "not_is_rtf_memo")

                    ' System properties also take the name, types, command and deletion mark from
                    ' the master.
                    If isSystemProperty Then
                        ' system_delete_at is copied too, so a deletion mark set in the master
                        ' reaches the user database, and a user-set mark is cleared when the
                        ' master has none.
                        recordEx.copyValueFrom(recordOrg, "system_delete_at")
                        recordEx.copyValueFrom(recordOrg, "name")
                        recordEx.copyValueFrom(recordOrg, "datatype_user")
                        recordEx.copyValueFrom(recordOrg, "id_auto_value")
                        recordEx.copyValueFrom(recordOrg, "IDcommand")
                        recordEx.copyValueFrom(recordOrg, "type")
                        ' IDlist is overwritten for list properties, or when the user row has
                        ' none. Other properties keep a list the user assigned.
                        If typ = eigenschaftTyp.Kodierung Or nzStr(recordEx.getValue("IDlist", True)) = "" Then
                            recordEx.copyValueFrom(recordOrg, "IDlist")
                        End If
                        ' A formula that the master marks as changeable stays as the user set it.
                        If Not changeableFormula Then
                            ' Example: with changeable_formula False in the master, a user formula
                            ' is replaced. With True it stays, even if it is empty.
                            recordEx.copyValueFrom(recordOrg, "formula")
                        End If
                    End If

                End If

' Reached from every branch that sets recordEx; the Continue For paths bypass it.
continue_:
                ' istNeu covers inserts. istChanged covers merged rows where a copied column
                ' differed, and rows marked with actChangedAll.
                If (recordEx.istNeu() Or recordEx.istChanged()) Then
                    ' The row is written keyed on system_ID. A failed write ends the function
                    ' before the remaining properties of this object.
                    If (dbInterfaceUser.update("Properties", "system_ID", recordEx.getUpdateRecord(""), dbFeldTyp.typText, False)) = False Then
                        Exit Function
                    End If
                End If
            Next
            '
            updateProperties = True
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Function

    ''' <summary>
    ''' Copies all master lists without an application filter. Existing lists only get encoded,
    ''' datatype and IDapplication from the master. Their values are refreshed only for encoded
    ''' lists or for lists created in this run.
    ''' </summary>
    Private Function updateLists(ByVal dbInterfaceOrg As ClassDatenbank, ByVal dbInterfaceUser As ClassDatenbank, ByVal fortschritt As ClassFortschritt) As Boolean
        Dim recordListOrg As ClassDbRecordList
        Dim recordOrg As ClassDbRecord
        Dim recordUser As ClassDbRecord
        Dim recordEx As ClassDbRecordEx
        Dim IDList As String
        Dim name As String
        Dim kodiert As Boolean
        Dim datenbankTyp As dbFeldTyp
        Dim count As Integer = 0

        updateLists = False
        Try
            ' The empty filter reads lists of every application, in name order.
            recordListOrg = dbInterfaceOrg.loadRecords("Lists", "", "*", "Name", 0)

            ' One progress step per master list.
            fortschritt.setCount(recordListOrg.Count)
            For Each recordOrg In recordListOrg
                ' Cancelling returns False, and lists already handled stay written.
                If fortschritt.actAbbruch Then Exit Function
                IDList = nzStr(recordOrg.getValue("system_ID", True))
                name = nzStr(recordOrg.getValue("name", True))
                ' encoded decides both which columns are refreshed and how values are matched
                ' below.
                kodiert = CBool(recordOrg.getValue("encoded", True))
                datenbankTyp = CType(recordOrg.getValue("datatype", True), dbFeldTyp)
                Dim IDApplication As String = nzStr(recordOrg.getValue("IDapplication", True))

                count = count + 1
                fortschritt.update(count, "Liste aktualisieren: " & count & "/" & recordListOrg.Count & ", " & name, 0)

                recordUser = Nothing
                ' Looked up by system_ID only. Lists are not matched by name.
                If (dbInterfaceUser.loadRecord(recordUser, "Lists", IDList, "*", "system_ID", dbFeldTyp.typText, True)) = False Then Exit Function
                If recordUser Is Nothing Then
                    ' A new list is inserted as the master has it, and its values are then copied
                    ' because istNeu is True.
                    recordEx = New ClassDbRecordEx(recordOrg)
                    recordEx.actRecord.actIstNeu = True
                Else
                    ' On an existing list only these three columns are set. Its name and other
                    ' columns stay as they are in the user database.
                    recordEx = New ClassDbRecordEx(recordUser)
                    recordEx.setValue("encoded", kodiert, True)
                    recordEx.setValue("datatype", datenbankTyp, True)
                    recordEx.setValue("IDapplication", IDApplication, True)
                End If

                ' An existing list is written only when one of the three values differed.
                If (recordEx.istNeu() Or recordEx.istChanged()) Then
                    If dbInterfaceUser.update("Lists", "system_ID", recordEx.getUpdateRecord(""), dbFeldTyp.typText, False) = False Then Exit Function
                End If

                '*** Listenwerte aktualisieren
                If kodiert Or recordEx.istNeu() Then
                    ' kodiert is passed on, so values are matched by value for encoded lists and
                    ' by name for plain ones.
                    If updateListValues(dbInterfaceOrg, dbInterfaceUser, IDList, kodiert) = False Then Exit Function
                End If
            Next
            updateLists = True
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Function

    ''' <summary>
    ''' Copies the values of one list. Matching goes by system_ID first, then by value (encoded
    ''' lists) or name (plain lists) within the same list. A match by value or name leaves the user
    ''' row untouched; only unmatched master values are inserted.
    ''' </summary>
    Private Function updateListValues(ByVal dbInterfaceOrg As ClassDatenbank, ByVal dbInterfaceUser As ClassDatenbank, ByVal IDList As String, ByVal kodiert As Boolean) As Boolean
        ' A failed load or write ends the loop with this False. Values written before stay
        ' written.
        updateListValues = False
        Try
            Dim recordListVorg As ClassDbRecordList
            Dim recordVorg As ClassDbRecord
            Dim recordUser As ClassDbRecord
            Dim recordEx As ClassDbRecordEx
            Dim name As String
            Dim filter As String
            Dim IDListValue As String

            ' All values of this list in the master, in no set order. The list ID is put between
            ' quotes without doubling.
            recordListVorg = dbInterfaceOrg.loadRecords("List_Values", "IDList='" & IDList & "'", "*", "", 0)
            If recordListVorg Is Nothing Then Exit Function

            For Each recordVorg In recordListVorg
                IDListValue = nzStr(recordVorg.getValue("system_ID", True))
                recordUser = Nothing
                ' The first lookup is by system_ID across the whole table.
                If (dbInterfaceUser.loadRecord(recordUser, "List_Values", IDListValue, "*", "system_ID", dbFeldTyp.typText, True)) = False Then Exit Function
                ' Cleared for each value. It stays Nothing when no write is needed.
                recordEx = Nothing
                If recordUser Is Nothing Then
                    ' The fallback match stays inside the same list.
                    filter = "IDList='" & IDList & "'"
                    If kodiert Then
                        ' Quotes are doubled before the text goes into the SQL filter.
                        name = textErsetzen(nzStr(recordVorg.getValue("value", True)), "'", "''", CompareMethod.Text)
                        ' Example: a value D'Or becomes value='D''Or' in the filter.
                        filter = filter & " AND value='" & name & "'"
                    Else
                        name = textErsetzen(nzStr(recordVorg.getValue("name", True)), "'", "''", CompareMethod.Text)
                        filter = filter & " AND name='" & name & "'"
                    End If
                    ' This second lookup only decides between insert and skip. A row found here is
                    ' never changed.
                    If (dbInterfaceUser.loadRecordSel(recordUser, "List_Values", filter, "*", True, "")) = False Then Exit Function
                    If recordUser Is Nothing Then
                        recordEx = New ClassDbRecordEx(recordVorg)
                        ' Inserted with the master's system_ID and columns.
                        recordEx.actRecord.actIstNeu = True
                    End If
                ElseIf kodiert Then
                    '*** Zur Sicherheit: bei kodierten Listen immer aktualisieren
                    recordEx = New ClassDbRecordEx(recordVorg)
                    recordEx.actChangedAll = True
                End If

                ' Nothing means the user row was found by value or name, or by ID in a plain list,
                ' so nothing is written.
                If (recordEx IsNot Nothing) Then
                    If (recordEx.istNeu() Or recordEx.istChanged()) Then
                        If (dbInterfaceUser.update("List_Values", "system_ID", recordEx.getUpdateRecord(""), dbFeldTyp.typText, False)) = False Then Exit Function
                    End If
                End If
            Next
            updateListValues = True
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Function

    ''' <summary>
    ''' Copies stored forms and queries by system_ID. Existing rows get IDObjekt, info, Daten and
    ''' schreibschutz from the master, so user edits to these four columns are replaced.
    ''' </summary>
    Private Function updateFormulareAbfragen(ByVal dbOrg As ClassDatenbank, ByVal dbUser As ClassDatenbank, ByVal fortschritt As ClassFortschritt) As Boolean
        Dim recordListOrg As ClassDbRecordList
        Dim recordOrg As ClassDbRecord
        Dim recordUser As ClassDbRecord
        Dim recordEx As ClassDbRecordEx
        Dim IDFormularAbfrage As String
        Dim info As String
        Dim daten As String
        Dim schreibschutz As Boolean
        Dim count As Integer = 0

        updateFormulareAbfragen = False
        Try
            ' All stored forms and queries, ordered by info, which is also the name shown in the
            ' progress text.
            recordListOrg = dbOrg.loadRecords("Data_FormulareAbfragen", "", "*", "Info", 0)
            ' A failed load returns False before anything is written.
            If recordListOrg Is Nothing Then Exit Function

            ' One progress step per master row.
            fortschritt.setCount(recordListOrg.Count)
            For Each recordOrg In recordListOrg
                ' The row's system_ID is the copy key.
                IDFormularAbfrage = nzStr(recordOrg.getValue("system_ID", True))
                Call nzStr(recordOrg.getValue("IDObjekt", True))
                info = nzStr(recordOrg.getValue("info", True))
                daten = nzStr(recordOrg.getValue("Daten", True))
                schreibschutz = nzBool(recordOrg.getValue("schreibschutz", True))

                count = count + 1
                ' A False from the progress update ends the copy with False; rows copied so far
                ' stay written.
                If fortschritt.update(count, "Formulare/Abfragen aktualisieren: " & count & "/" & recordListOrg.Count & ", " & info, 0) = False Then Exit Function

                recordUser = Nothing
                ' Looked up by system_ID in the user database. A missing row leads to an insert.
                If (dbUser.loadRecord(recordUser, "Data_FormulareAbfragen", IDFormularAbfrage, "*", "system_ID", dbFeldTyp.typText, True)) = False Then Exit Function
                If recordUser Is Nothing Then
                    recordEx = New ClassDbRecordEx(recordOrg)
                    ' Inserted with every master column.
                    recordEx.actRecord.actIstNeu = True
                Else
                    recordEx = New ClassDbRecordEx(recordUser)
                    recordEx.copyValueFrom(recordOrg, "IDObjekt")
                    recordEx.copyValueFrom(recordOrg, "info")
                    recordEx.copyValueFrom(recordOrg, "Daten")
                    recordEx.copyValueFrom(recordOrg, "schreibschutz")
                End If

                ' Existing rows are written only when one of the four copied columns differed.
                If recordEx.istNeu() Or recordEx.istChanged() Then
                    If (dbUser.update("Data_FormulareAbfragen", "system_ID", recordEx.getUpdateRecord(""), dbFeldTyp.typText, False)) = False Then Exit Function
                End If
            Next
            Return True
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Function

#End Region

#Region "spezielle Objekt-Anpassungen"

    ''' <summary>
    ''' Date-keyed migrations that run after the template copy. The historical part runs first, and
    ''' the blocks below are ordered by cutoff, so each block can rely on every older one having
    ''' run. Most blocks apply only to a master database, and some only to application '15' or '16'.
    ''' </summary>
    Public Function objektSpezialAnpassungen(ByVal dbOrg As ClassMSSQLDatenbank, ByVal zugriffUser As ClassDatenordnerZugriffServer, ByVal lizenz As ClassLizenz, ByVal sourceOrdner As String, ByVal programmOrdner As String, ByVal fortschritt As ClassFortschritt) As Boolean
        Dim pListe As Collection
        Dim objektVersion As DateTime
        Dim sql As String
        Dim record As ClassDbRecord
        Dim recordList As ClassDbRecordList
        Dim tableName As String
        Dim p As ClassParameter
        ' Stays Nothing until the last block opens it, so Finally only closes a program database
        ' that was actually created.
        Dim dbPrg As ClassProgrammDatenbank = Nothing

        ' Any block that fails exits with this False. Earlier blocks stay applied, and Finally
        ' still runs.
        objektSpezialAnpassungen = False
        Try
            ' Still the version from before the run; updateDatabase stamps the new one only after
            ' this returns.
            objektVersion = zugriffUser.actObjectVersion

            ' Older migrations run first, so the cutoffs below always see their results.
            If objektSpezialAnpassungHistorisch(dbOrg, zugriffUser, objektVersion, zugriffUser.actApplDef, zugriffUser.actDatenOrdner, lizenz, sourceOrdner, zugriffUser.actMasterBestand, fortschritt) = False Then Exit Function

            ' Runs only for a master database of application '15'. The result of
            ' provisionsArtenProdukteAnpassen does not stop the function.
            If objektVersion < #1/8/2014# Then
                If zugriffUser.actMasterBestand Then
                    ' The progress text appears for every master database, although only
                    ' application '15' does the work.
                    fortschritt.update(0, "Provisions-Arten für Produkte einfügen ...", 0)
                    If zugriffUser.actApplDef.actIDApplikation = "15" Then
                        Call provisionsArtenProdukteAnpassen(zugriffUser.actDbInterface, sourceOrdner, zugriffUser.actApplDef.actIDApplikation, fortschritt)
                    End If
                End If
            End If

            ' A master database of any application gets these two fields on the documents form.
            If objektVersion < #3/18/2014# Then
                If zugriffUser.actMasterBestand Then
                    fortschritt.update(0, "Dokumenten-Maske anpassen ...", 0)
                    ' Adds BezugIDObjekt after IDAufgabeTermin. The next call then places
                    ' BezugIDInstanz after BezugIDObjekt, so the two calls have to stay in this
                    ' order.
                    If insertFormField(zugriffUser.actDbInterface, IDObjektDokumente, "BezugIDObjekt", "IDAufgabeTermin", Nothing, False, True, PROTOKOLL_INFO) = False Then Exit Function
                    If insertFormField(zugriffUser.actDbInterface, IDObjektDokumente, "BezugIDInstanz", "BezugIDObjekt", Nothing, False, True, PROTOKOLL_INFO) = False Then Exit Function
                End If
            End If

            If objektVersion < #3/20/2014# Then
                ' Application '16' master databases only.
                If zugriffUser.actMasterBestand AndAlso zugriffUser.actApplDef.actIDApplikation = "16" Then
                    fortschritt.update(0, "KFZ-Maske anpassen ...", 0)
                    ' The field list is built first. A Nothing result ends the function with False
                    ' before anything is copied.
                    pListe = checkCopyKFZFelderÖsterreich(zugriffUser.actDbInterface, "")
                    If pListe Is Nothing Then Exit Function
                    ' The same list drives the copy and then the move, so both steps work on the
                    ' same fields.
                    If kfzFelderÖsterreichKopieren(zugriffUser.actDbInterface, pListe, programmOrdner, fortschritt) = False Then Exit Function
                    fortschritt.update(0, "Felder auf KFZ-Maske einfügen/verschieben ...", 0)
                    ' Runs only after the copy succeeded, so the moved fields exist.
                    If kfzFelderÖsterreichVerschieben(zugriffUser.actDbInterface, pListe) = False Then Exit Function
                End If
            End If

            If objektVersion < #3/31/2014# Then
                If zugriffUser.actMasterBestand AndAlso zugriffUser.actApplDef.actIDApplikation = "16" Then
                    fortschritt.update(0, "OMDS-Masken anpassen ...", 0)
                    ' Three fields on two objects: Daten20 after Daten8 and Daten5 after Daten18
                    ' on the first object, and Daten5 after Daten3 on the second.
                    If insertFormField(zugriffUser.actDbInterface, "6754e55a-8658-4017-80b7-f6c36615132e", "Daten20", "Daten8", Nothing, False, True, PROTOKOLL_INFO) = False Then Exit Function
                    If insertFormField(zugriffUser.actDbInterface, "6754e55a-8658-4017-80b7-f6c36615132e", "Daten5", "Daten18", Nothing, False, True, PROTOKOLL_INFO) = False Then Exit Function
                    If insertFormField(zugriffUser.actDbInterface, "3515a707-979e-455b-9512-9ddf2993e58e", "Daten5", "Daten3", Nothing, False, True, PROTOKOLL_INFO) = False Then Exit Function
                End If
            End If

            If objektVersion < #4/2/2014# Then
                If zugriffUser.actMasterBestand Then
                    If zugriffUser.actApplDef.actIDApplikation = "16" Then
                        fortschritt.update(0, "Vertrags-Maske anpassen ...", 0)
                        ' Application '16' only. The auto_values update below runs for every
                        ' master database.
                        If insertÖsterreichVertragsFelder(zugriffUser.actDbInterface) = False Then Exit Function
                    End If
                    ' There is no WHERE clause, so every auto_values row gets this
                    ' system_idObject.
                    sql = "UPDATE auto_values SET system_idObject='-342432733'"
                    If (zugriffUser.actDbInterface.execute(sql, True, "", True)) = False Then Exit Function
                End If
            End If

            If objektVersion < #4/8/2014# Then
                If zugriffUser.actMasterBestand AndAlso zugriffUser.actApplDef.actIDApplikation = "16" Then
                    fortschritt.update(0, "Auswahllisten auf KFZ-Maske anpassen ...", 0)
                    ' Two properties get new list IDs. Both statements are keyed by system_ID and
                    ' can run again without changing the result.
                    sql = "UPDATE Properties SET IDList='5F1B64A9-80F1-4DB8-95F0-C0BC9859E0E3' WHERE system_ID='0F5DED7F-51DA-4D06-A747-88F85471623C'"
                    If (zugriffUser.actDbInterface.execute(sql, True, "", True)) = False Then Exit Function
                    sql = "UPDATE Properties SET IDList='1D9355FF-770B-4D3B-A7BD-952D7B8B71A6' WHERE system_ID='F677ADC8-B9D6-4D61-837F-62C0A7EFD679'"
                    If (zugriffUser.actDbInterface.execute(sql, True, "", True)) = False Then Exit Function
                End If
            End If

            If objektVersion < #4/28/2014# Then
                If zugriffUser.actMasterBestand AndAlso zugriffUser.actApplDef.actIDApplikation = "16" Then
                    fortschritt.update(0, "Auswahllisten auf KFZ-Maske anpassen ...", 0)
                    ' Pattern used below: load a list value by fixed system_ID and build it when
                    ' missing. Its name and change info are then always rewritten, so a repeated
                    ' run ends in the same state.
                    record = Nothing
                    ' loadRecord by system_ID leaves record Nothing when the value does not exist.
                    If (zugriffUser.actDbInterface.loadRecord(record, "List_Values", "8D7F8521-57B2-4DE5-8F1B-378E99753B31", "*", "system_ID", dbFeldTyp.typText, True)) = False Then Exit Function
                    If record Is Nothing Then
                        ' A missing value is built with its fixed ID, object and list. An existing
                        ' value keeps those columns as they are.
                        record = New ClassDbRecord(True)
                        record.setValue("system_ID", "8D7F8521-57B2-4DE5-8F1B-378E99753B31", True)
                        record.setValue("system_idObject", IDObjektListenEinträge, True)
                        record.setValue("IDList", "1D9355FF-770B-4D3B-A7BD-952D7B8B71A6", True)
                    End If
                    record.setValue("name", "LKW bis 3,5t", True)
                    record.setValue("system_last_change_info", PROTOKOLL_INFO, True)
                    ' The change is logged under PROTOKOLL_INFO with no user set.
                    record.setValue("system_last_change_IDUser", Nothing, True)
                    ' The same call writes both new and existing rows keyed on system_ID.
                    If (zugriffUser.actDbInterface.update("List_Values", "system_ID", record, dbFeldTyp.typText, False)) = False Then Exit Function
                    '
                    record = Nothing
                    ' Second value of the same list, handled with the same load, build and rewrite
                    ' steps.
                    If (zugriffUser.actDbInterface.loadRecord(record, "List_Values", "8FD7C81D-6E12-411E-91E7-FB521E3016FF", "*", "system_ID", dbFeldTyp.typText, True)) = False Then Exit Function
                    If record Is Nothing Then
                        record = New ClassDbRecord(True)
                        record.setValue("system_ID", "8FD7C81D-6E12-411E-91E7-FB521E3016FF", True)
                        record.setValue("system_idObject", IDObjektListenEinträge, True)
                        record.setValue("IDList", "1D9355FF-770B-4D3B-A7BD-952D7B8B71A6", True)
                    End If
                    record.setValue("name", "LKW über 3,5t", True)
                    record.setValue("system_last_change_info", PROTOKOLL_INFO, True)
                    record.setValue("system_last_change_IDUser", Nothing, True)
                    If (zugriffUser.actDbInterface.update("List_Values", "system_ID", record, dbFeldTyp.typText, False)) = False Then Exit Function
                    '
                    record = Nothing
                    ' Third value of the same list. Its name is rewritten even when the row
                    ' already exists.
                    If (zugriffUser.actDbInterface.loadRecord(record, "List_Values", "ab0ddbeb-8fa6-409b-8543-a40e7160415a", "*", "system_ID", dbFeldTyp.typText, True)) = False Then Exit Function
                    If record Is Nothing Then
                        record = New ClassDbRecord(True)
                        record.setValue("system_ID", "ab0ddbeb-8fa6-409b-8543-a40e7160415a", True)
                        record.setValue("system_idObject", IDObjektListenEinträge, True)
                        record.setValue("IDList", "1D9355FF-770B-4D3B-A7BD-952D7B8B71A6", True)
                    End If
                    record.setValue("name", "Wohnwagen", True)
                    record.setValue("system_last_change_info", PROTOKOLL_INFO, True)
                    record.setValue("system_last_change_IDUser", Nothing, True)
                    If (zugriffUser.actDbInterface.update("List_Values", "system_ID", record, dbFeldTyp.typText, False)) = False Then Exit Function
                End If
            End If

            If objektVersion < #5/21/2014# Then
                If zugriffUser.actMasterBestand AndAlso zugriffUser.actApplDef.actIDApplikation = "16" Then
                    fortschritt.update(0, "Spezielle Vertragsdaten KFZ anpassen ...", 0)
                    ' Five form fields on three objects, each placed after the field named in the
                    ' fourth argument.
                    If insertFormField(zugriffUser.actDbInterface, "1000138", "Daten78", "Daten15", Nothing, False, True, PROTOKOLL_INFO) = False Then Exit Function
                    If insertFormField(zugriffUser.actDbInterface, "1000138", "Daten79", "Daten37", Nothing, False, True, PROTOKOLL_INFO) = False Then Exit Function
                    If insertFormField(zugriffUser.actDbInterface, "1000138", "Daten80", "Daten57", Nothing, False, True, PROTOKOLL_INFO) = False Then Exit Function
                    If insertFormField(zugriffUser.actDbInterface, "1000141", "Daten71", "Daten9", Nothing, False, True, PROTOKOLL_INFO) = False Then Exit Function
                    If insertFormField(zugriffUser.actDbInterface, "1000140", "Daten71", "Daten8", Nothing, False, True, PROTOKOLL_INFO) = False Then Exit Function
                    '*** Quad
                    fortschritt.update(0, "Auswahllisten auf KFZ-Maske anpassen ...", 0)
                    record = Nothing
                    ' Two more values for the same list, each loaded by fixed ID and created when
                    ' missing.
                    If (zugriffUser.actDbInterface.loadRecord(record, "List_Values", "579bba07-34b5-4731-ae53-accacdc34905", "*", "system_ID", dbFeldTyp.typText, True)) = False Then Exit Function
                    If record Is Nothing Then
                        record = New ClassDbRecord(True)
                        record.setValue("system_ID", "579bba07-34b5-4731-ae53-accacdc34905", True)
                        record.setValue("system_idObject", IDObjektListenEinträge, True)
                        record.setValue("IDList", "1D9355FF-770B-4D3B-A7BD-952D7B8B71A6", True)
                    End If
                    record.setValue("name", "Quad", True)
                    record.setValue("system_last_change_info", PROTOKOLL_INFO, True)
                    record.setValue("system_last_change_IDUser", Nothing, True)
                    If (zugriffUser.actDbInterface.update("List_Values", "system_ID", record, dbFeldTyp.typText, False)) = False Then Exit Function
                    '*** Microcar
                    record = Nothing
                    ' The name and change info are rewritten on every run of this block, as for
                    ' the values above.
                    If (zugriffUser.actDbInterface.loadRecord(record, "List_Values", "d1c06875-947f-4b7b-9571-6a399ec463fb", "*", "system_ID", dbFeldTyp.typText, True)) = False Then Exit Function
                    If record Is Nothing Then
                        record = New ClassDbRecord(True)
                        record.setValue("system_ID", "d1c06875-947f-4b7b-9571-6a399ec463fb", True)
                        record.setValue("system_idObject", IDObjektListenEinträge, True)
                        record.setValue("IDList", "1D9355FF-770B-4D3B-A7BD-952D7B8B71A6", True)
                    End If
                    record.setValue("name", "Microcar", True)
                    record.setValue("system_last_change_info", PROTOKOLL_INFO, True)
                    record.setValue("system_last_change_IDUser", Nothing, True)
                    If (zugriffUser.actDbInterface.update("List_Values", "system_ID", record, dbFeldTyp.typText, False)) = False Then Exit Function
                End If
            End If

            'Rechte anpassen
            If objektVersion < #6/23/2014# Then
                ' anpassungModulRechte is only called for a master database, because AndAlso skips
                ' the call otherwise.
                If zugriffUser.actMasterBestand AndAlso anpassungModulRechte(zugriffUser.actDbInterface, lizenz.actKundennummer, zugriffUser.actApplDef.actApplListe, programmOrdner) = False Then Exit Function
            End If

            If objektVersion < #7/3/2014# Then
                ' Same AndAlso pattern: the sort adjustment runs only for a master database, and
                ' its False ends the function.
                If zugriffUser.actMasterBestand AndAlso anpassungSortierungBeiGleicherSortierungInHauptgruppe(zugriffUser.actDbInterface) = False Then Exit Function
            End If

            If objektVersion < #7/10/2014# Then
                If zugriffUser.actMasterBestand Then
                    ' Sets parent and main product of one product to '100', with change info.
                    sql = "UPDATE Data_Produkte SET IDparent = '100', IDmain_product = '100', " & getDefaultChangeInfo() & " WHERE system_ID = '43d01561-0d09-4acc-a0e8-de5594418880'"
                    If (zugriffUser.actDbInterface.execute(sql, True, "", True)) = False Then Exit Function
                    '
                    sql &= "UPDATE Data_Verträge SET HauptspartenNr = '100', " & getDefaultChangeInfo() & " WHERE SpartenNr = '43d01561-0d09-4acc-a0e8-de5594418880'"
                    If (zugriffUser.actDbInterface.execute(sql, True, "", True)) = False Then Exit Function
                End If
            End If

            If objektVersion < #7/15/2014# Then
                If zugriffUser.actMasterBestand Then
                    record = Nothing
                    ' Read from dbOrg, the master copy, not from the user database.
                    If (dbOrg.loadRecord(record, "Objects", "dcf12337-799c-4800-8053-b3bd58db451d", "*", "system_ID", dbFeldTyp.typText, True)) = False Then Exit Function
                    If record IsNot Nothing Then
                        ' Copies form_order for this object from the master copy, with quotes
                        ' doubled for SQL. If the master lacks the object, nothing changes.
                        sql = "UPDATE Objects SET form_order='" & Replace(nzStr(record.getValue("form_order", True)), "'", "''") & "', " & getDefaultChangeInfo() & " WHERE system_ID = 'dcf12337-799c-4800-8053-b3bd58db451d'"
                        If (zugriffUser.actDbInterface.execute(sql, True, "", True)) = False Then Exit Function
                    End If
                End If
            End If

            If objektVersion < #7/31/2014# Then
                ' Runs only for a master database. A False from kategorienAnlegen ends the
                ' function.
                If zugriffUser.actMasterBestand AndAlso kategorienAnlegen(zugriffUser.actDbInterface, sourceOrdner, zugriffUser.actApplDef.actIDApplikation, fortschritt) = False Then Exit Function
            End If

            If objektVersion < #10/7/2014# Then
                If zugriffUser.actMasterBestand Then
                    ' The IS NULL test keeps a sort order that is already set, and it makes a
                    ' repeated run change nothing.
                    sql = "UPDATE Objects SET order_by='name', " & getDefaultChangeInfo() & " WHERE system_ID='7711bfbd-ac5c-4ce3-960d-a021782799cc' AND order_by IS NULL"
                    If (zugriffUser.actDbInterface.execute(sql, True, "", True)) = False Then Exit Function
                End If
            End If

            If objektVersion < #11/25/2014# Then
                If zugriffUser.actMasterBestand Then
                    ' Adds VermÜber100ProzErlaubt to the form of object '356783762'. The fourth
                    ' argument is Nothing and "beteiligungsabrechnung" is passed in the fifth.
                    If insertFormField(zugriffUser.actDbInterface, "356783762", "VermÜber100ProzErlaubt", Nothing, "beteiligungsabrechnung", True, True, PROTOKOLL_INFO) = False Then Exit Function
                End If
            End If

            'löschen alte Daten
            If objektVersion < #11/27/2014# Then
                ' Runs for every database. Chat group rows with these IDs are removed, and below
                ' them all messages sent by the same IDs.
                sql = "DELETE Data_ChatBenutzerGruppen WHERE system_ID IN ('1ce26195-168d-4013-a43c-1cefcbc3f173','2e73e041-f051-402e-bf58-beda54b77548','44b6c226-356d-47b6-92d4-ddd2e875a3d7','4c45dbc8-8cbe-4862-bac2-9c9144cb401a','61e07e01-ef48-4963-8b9f-c80ed361cf94','64f964e9-637b-4426-b410-f2b3baba07f6','6bb46426-671a-4e83-acb4-a1d40f6ec5c9','6f3c2263-d2c5-409d-9012-bfe787b975d3','7b8280f2-d86e-4443-ad9b-f7ab8cc0cae3','87d8ee02-62a7-48c1-9bb5-8d7c6a3101c4','8b00fb1d-5349-418b-83f3-084a751cfd51','8fb0ac65-0510-4197-8ded-5a404d462e11','97409014-7dc4-4554-acca-0d2f98e2416e','97d6c192-5636-4f2f-9d90-4fdab6c1ed06','b40704f0-0692-49bc-bc72-563b2eb60565','c83787d5-1fe5-4e84-a04b-03db6d88dd56','d1986d56-dece-4ba2-8dc2-dd34246c63c5')"
                ' Group rows are removed first, then the messages. Both statements use the same
                ' list of IDs.
                If zugriffUser.actDbInterface.execute(sql, True, "", True) = False Then Exit Function

                sql = "DELETE Data_ChatNachrichten WHERE IDSender IN ('1ce26195-168d-4013-a43c-1cefcbc3f173','2e73e041-f051-402e-bf58-beda54b77548','44b6c226-356d-47b6-92d4-ddd2e875a3d7','4c45dbc8-8cbe-4862-bac2-9c9144cb401a','61e07e01-ef48-4963-8b9f-c80ed361cf94','64f964e9-637b-4426-b410-f2b3baba07f6','6bb46426-671a-4e83-acb4-a1d40f6ec5c9','6f3c2263-d2c5-409d-9012-bfe787b975d3','7b8280f2-d86e-4443-ad9b-f7ab8cc0cae3','87d8ee02-62a7-48c1-9bb5-8d7c6a3101c4','8b00fb1d-5349-418b-83f3-084a751cfd51','8fb0ac65-0510-4197-8ded-5a404d462e11','97409014-7dc4-4554-acca-0d2f98e2416e','97d6c192-5636-4f2f-9d90-4fdab6c1ed06','b40704f0-0692-49bc-bc72-563b2eb60565','c83787d5-1fe5-4e84-a04b-03db6d88dd56','d1986d56-dece-4ba2-8dc2-dd34246c63c5')"
                If zugriffUser.actDbInterface.execute(sql, True, "", True) = False Then Exit Function
            End If

            If objektVersion < #12/17/2014# Then
                If zugriffUser.actMasterBestand Then
                    ' A False from the progress update ends the function before the list is
                    ' touched.
                    If fortschritt.update(0, "Auswahlliste für Dokumenten-Typ anpassen", 0) = False Then Exit Function
                    record = Nothing
                    ' Existence is checked by list and name, not by ID, so an entry with this name
                    ' under another ID prevents the insert.
                    If (zugriffUser.actDbInterface.loadRecordSel(record, "List_Values", "IDList='342566584597634976' AND name='Maklervertrag'", "*", True, "")) = False Then Exit Function
                    If record Is Nothing Then
                        record = New ClassDbRecord(True)
                        ' The new ID is the list ID followed by the name, e.g.
                        ' "342566584597634976Maklervertrag".
                        record.setValue("system_ID", "342566584597634976" & "Maklervertrag", True)
                        record.setValue("system_idObject", IDObjektListenEinträge, True)
                        record.setValue("IDList", "342566584597634976", True)
                        record.setValue("name", "Maklervertrag", True)
                        record.setValue("system_last_change_info", PROTOKOLL_INFO, True)
                        record.setValue("system_last_change_IDUser", Nothing, True)
                        If (zugriffUser.actDbInterface.update("List_Values", "system_ID", record, dbFeldTyp.typText, False)) = False Then Exit Function
                    End If
                    '
                    record = Nothing
                    ' Same name check for 'Maklervollmacht'. The new ID is again the list ID
                    ' followed by the name.
                    If (zugriffUser.actDbInterface.loadRecordSel(record, "List_Values", "IDList='342566584597634976' AND name='Maklervollmacht'", "*", True, "")) = False Then Exit Function
                    If record Is Nothing Then
                        record = New ClassDbRecord(True)
                        record.setValue("system_ID", "342566584597634976" & "Maklervollmacht", True)
                        record.setValue("system_idObject", IDObjektListenEinträge, True)
                        record.setValue("IDList", "342566584597634976", True)
                        record.setValue("name", "Maklervollmacht", True)
                        record.setValue("system_last_change_info", PROTOKOLL_INFO, True)
                        record.setValue("system_last_change_IDUser", Nothing, True)
                        If (zugriffUser.actDbInterface.update("List_Values", "system_ID", record, dbFeldTyp.typText, False)) = False Then Exit Function
                    End If
                    '
                    record = Nothing
                    ' Same name check for 'Scan'.
                    If (zugriffUser.actDbInterface.loadRecordSel(record, "List_Values", "IDList='342566584597634976' AND name='Scan'", "*", True, "")) = False Then Exit Function
                    If record Is Nothing Then
                        record = New ClassDbRecord(True)
                        record.setValue("system_ID", "342566584597634976" & "Scan", True)
                        record.setValue("system_idObject", IDObjektListenEinträge, True)
                        record.setValue("IDList", "342566584597634976", True)
                        record.setValue("name", "Scan", True)
                        record.setValue("system_last_change_info", PROTOKOLL_INFO, True)
                        record.setValue("system_last_change_IDUser", Nothing, True)
                        If (zugriffUser.actDbInterface.update("List_Values", "system_ID", record, dbFeldTyp.typText, False)) = False Then Exit Function
                    End If
                End If
            End If

            If objektVersion < #1/15/2015# Then
                ' Every database loses these two properties.
                sql = "DELETE Properties WHERE system_ID IN ('54f43d73-041c-47e7-8463-b91af84bb146','4d711d21-7f57-4c10-8bcb-e965c68dfced')"
                If (zugriffUser.actDbInterface.execute(sql, True, "", True)) = False Then Exit Function
            End If

            If objektVersion < #4/22/2015# Then
                If zugriffUser.actMasterBestand AndAlso zugriffUser.actApplDef.actIDApplikation = "16" Then
                    record = Nothing
                    ' Only system_ID is read, because this is an existence check.
                    If (zugriffUser.actDbInterface.loadRecordSel(record, "List_Values", "system_ID='628c3706-9a28-4e4a-b51f-19457b946c63'", "system_ID", True, "")) = False Then Exit Function
                    ' The value is created only when it is missing. An existing row is left as it
                    ' is, unlike the earlier list-value blocks that rewrite the name.
                    If record Is Nothing Then
                        record = New ClassDbRecord(True)
                        record.setValue("system_ID", "628c3706-9a28-4e4a-b51f-19457b946c63", True)
                        record.setValue("system_idObject", IDObjektListenEinträge, True)
                        record.setValue("IDList", "1D9355FF-770B-4D3B-A7BD-952D7B8B71A6", True)
                        record.setValue("name", "selbstfahrende Arbeitsmaschine", True)
                        record.setValue("system_last_change_info", PROTOKOLL_INFO, True)
                        record.setValue("system_last_change_IDUser", Nothing, True)
                        If (zugriffUser.actDbInterface.update("List_Values", "system_ID", record, dbFeldTyp.typText, False)) = False Then Exit Function
                    End If
                End If
            End If

            If objektVersion < #5/20/2015# Then
                If zugriffUser.actMasterBestand Then
                    If zugriffUser.actApplDef.actIDApplikation = "16" Then
                        insertFormField(zugriffUser.actDbInterface, "1000138", "Daten81", Nothing, "Daten73", False, True, PROTOKOLL_INFO)
                        insertFormField(zugriffUser.actDbInterface, "1000138", "Daten82", Nothing, "Daten24", False, True, PROTOKOLL_INFO)
                        insertFormField(zugriffUser.actDbInterface, "1000138", "Daten83", Nothing, "Daten44", False, True, PROTOKOLL_INFO)
                    End If
                    ' An older historical step put product '85' into 'Vermögen'. The extra
                    ' condition moves it to 'Sach' only while it still holds that value.
                    sql = "UPDATE Data_Produkte SET Gruppierung='Sach', " & getDefaultChangeInfo() & " WHERE system_ID='85' AND Gruppierung='Vermögen'"
                    ' The extra condition keeps a Gruppierung the user changed after the
                    ' historical step.
                    If (zugriffUser.actDbInterface.execute(sql, True, "", True)) = False Then Exit Function
                End If
            End If

            If objektVersion < #5/27/2015# Then
                If zugriffUser.actMasterBestand Then
                    ' Assigns a new list to one property in a master database, with change info.
                    sql = "UPDATE Properties SET IDList='d648d9fe-e8aa-485c-b913-d896ed9173cd', " & getDefaultChangeInfo() & " WHERE system_ID='802720809'"
                    If (zugriffUser.actDbInterface.execute(sql, True, "", True)) = False Then Exit Function
                End If
            End If

            If objektVersion < #6/3/2015# Then
                ' Deletes one property by ID in every database.
                sql = "DELETE Properties WHERE system_ID='44bd70b9-60d5-4d6e-90cb-54a991869db3'"
                If (zugriffUser.actDbInterface.execute(sql, True, "", True)) = False Then Exit Function
            End If

            If objektVersion < #6/17/2015# Then
                If zugriffUser.actMasterBestand Then
                    ' The NULL test is needed because default_value<>'{Benutzer.ID}' is not true
                    ' for NULL in SQL. Without it, empty defaults would be skipped.
                    sql = "UPDATE Properties SET default_value='{Benutzer.ID}' WHERE system_ID='-630063557' AND (default_value<>'{Benutzer.ID}' OR default_value IS NULL)"
                    If (zugriffUser.actDbInterface.execute(sql, True, "", True)) = False Then Exit Function
                End If
            End If

            If objektVersion < #7/6/2015# Then
                '*** altes Makro löschen
                If existDatei(zugriffUser.actDatenOrdner & "\Makros\523458883\WKW Suche.abm") Then
                    deleteFile(zugriffUser.actDatenOrdner & "\Makros\523458883\WKW Suche.abm", False, True)
                End If

                If zugriffUser.actMasterBestand Then
                    ' Only a master database gets the yearly premium adjustment. Its False ends
                    ' the function.
                    If jahresBruttobeitragAnpassen(zugriffUser.actDbInterface, fortschritt) = False Then Exit Function
                End If
            End If

            ' This block and the next share one cutoff. The first applies only to a master
            ' database, the second to all databases.
            If objektVersion < #10/14/2015# Then
                If zugriffUser.actMasterBestand Then
                    ' Marks the property deleted instead of removing it, with change info.
                    sql = "UPDATE Properties SET system_delete_at=getDate()," & getDefaultChangeInfo() & " WHERE IDObject='c4270d52-2837-4391-b3a9-7d8d6c8dc267' AND bound_on='bündelkennzeichen'"
                    If (zugriffUser.actDbInterface.execute(sql, True, "", True)) = False Then Exit Function
                End If
            End If

            If objektVersion < #10/14/2015# Then
                ' Sets vonVersion 17 on one property in every database.
                sql = "UPDATE Properties SET vonVersion=17," & getDefaultChangeInfo() & " WHERE system_ID='958e028c-3ae0-407f-9754-cceda462927c'"
                If (zugriffUser.actDbInterface.execute(sql, True, "", True)) = False Then Exit Function
            End If

            If objektVersion < #12/7/2015# Then
                If zugriffUser.actMasterBestand Then
                    ' Only this exact formula is cleared; a formula the user changed stays.
                    sql = "UPDATE Properties SET formula=NULL," & getDefaultChangeInfo() & " WHERE system_ID='958e028c-3ae0-407f-9754-cceda462927c' AND formula='={Benutzer.ID}={IDMitarbeiter}'"
                    If (zugriffUser.actDbInterface.execute(sql, True, "", True)) = False Then Exit Function
                End If
            End If

            If objektVersion < #12/8/2015# Then
                ' New String(2) {} is an array of three Nothing entries. Views are excluded by the
                ' TABLE_TYPE condition.
                recordList = zugriffUser.actDbInterface.getSchemaTable("TABLES", New String(2) {}, "TABLE_NAME", "TABLE_TYPE<>'VIEW'")
                If (recordList Is Nothing) Then Exit Function
                '
                For Each record In recordList
                    ' Each table name is checked for both columns, and an index is created where
                    ' the column exists.
                    tableName = nzStr(record.getValue("TABLE_NAME", True))
                    '
                    If zugriffUser.actDbInterface.checkFeldVorhanden(tableName, "system_idObject") Then
                        ' A failed index ends the function. Tables handled before keep their new
                        ' index.
                        If (createIndex(zugriffUser.actDbInterface, tableName, "system_idObject", "", True, False)) = False Then Exit Function
                    End If
                    '
                    If zugriffUser.actDbInterface.checkFeldVorhanden(tableName, "system_id_replication") Then
                        If (createIndex(zugriffUser.actDbInterface, tableName, "system_id_replication", "", True, False)) = False Then Exit Function
                    End If
                Next
            End If

            'index auf Vertragsnummer setzen
            If objektVersion < #12/17/2015# Then
                ' One index on the contract number of Data_Verträge.
                If createIndex(zugriffUser.actDbInterface, "Data_Verträge", "Vertragsnummer", "", True, False) = False Then Exit Function
            End If

            If (objektVersion < #6/8/2016#) Then
                ' Removes one stored preference by its ID, in every database.
                sql = "DELETE Preferences WHERE ID='System\LastInitSyncFields'"
                If (zugriffUser.actDbInterface.execute(sql, True, "", True)) = False Then Exit Function
            End If

            If (objektVersion < #6/23/2016#) Then
                ' Marks one property deleted in every database, without change info.
                sql = "UPDATE Properties SET system_delete_at=getDate() WHERE system_ID='1753707196'"
                If (zugriffUser.actDbInterface.execute(sql, True, "", True)) = False Then Exit Function
            End If

            ' The options of the 'users' group are parsed as a parameter string. The [Module]
            ' section is rewritten with the standard forbidden module list and listAndForbidden as
            ' filter, and the text is saved back.
            If objektVersion < #7/21/2016# Then
                record = Nothing
                ' Reads the 'users' group row by system_ID, with every column.
                If (zugriffUser.actDbInterface.loadRecord(record, "Users_Groups", "users", "*", "system_ID", dbFeldTyp.typText, False)) = False Then Exit Function
                ' ClassParameter parses the stored options text into sections, so the [Module]
                ' entries below can be set without rewriting other sections.
                p = New ClassParameter(nzStr(record.getValue("options", True)), "")
                ' Opened only for this block; the Finally closes it on every exit.
                dbPrg = New ClassProgrammDatenbank(programmOrdner)
                ' The program database is only needed here, to supply the standard forbidden
                ' module list.
                If dbPrg.open() = False Then Exit Function
                ' ModulListe becomes the comma-joined list of modules that are forbidden by
                ' default for the applications in applListe.
                p.setPara("Module", "ModulListe", dbFeldTyp.typText, collectionToListe(getModuleStandardVerboten("", zugriffUser.actApplDef.actApplListe, dbPrg.actPrgDbInterface), ",", dbFeldTyp.typText))
                ' ModulFilter is written as a whole number taken from optionUserFilter.filter.
                p.setPara("Module", "ModulFilter", dbFeldTyp.typGanzeZahl, optionUserFilter.filter)
                ' The options text is rebuilt from all parameters and stored in the group row.
                record.setValue("options", p.getParaString, True)
                ' Written keyed on system_ID. A False ends the function, and Finally closes dbPrg.
                If (zugriffUser.actDbInterface.update("Users_Groups", "system_ID", record, dbFeldTyp.typText, False)) = False Then Exit Function
            End If

            ' Reached only when every applicable block completed.
            Return True
        Catch ex As Exception
            showError(ex, 0, "")
        Finally
            ' Closes the program database on every exit, including failures inside the last block.
            If dbPrg IsNot Nothing Then
                dbPrg.close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Handles non-system properties of one object that carry a formula in the master. The formula
    ''' is copied into the user row when that row has the same name and no formula. Renamed rows and
    ''' rows with their own formula are left alone.
    ''' </summary>
    Private Function checkFormeln(ByVal dbInterfaceOrg As ClassDatenbank, ByVal dbInterfaceUser As ClassDatenbank, ByVal IDObjekt As String) As Boolean
        checkFormeln = False
        Try
            Dim recordListOrg As ClassDbRecordList
            Dim recordUser As ClassDbRecord
            Dim selectFields As String
            Dim selectStr As String
            Dim IDProperty As String
            Dim name As String
            Dim formel As String
            Dim formelUser As String

            ' The same three columns are read from the master and the user rows.
            selectFields = "system_ID,name,formula"
            ' Only non-system properties with a formula in the master are checked.
            selectStr = "IDObject='" & IDObjekt & "' AND is_system_property=0 AND NOT formula IS NULL"
            recordListOrg = dbInterfaceOrg.loadRecords("Properties", selectStr, selectFields, "", 0)
            If recordListOrg Is Nothing Then Exit Function
            For Each recordOrg As ClassDbRecord In recordListOrg
                IDProperty = nzStr(recordOrg.getValue("system_ID", True))
                name = nzStr(recordOrg.getValue("name", True))
                formel = nzStr(recordOrg.getValue("formula", True))
                '
                selectStr = "system_ID='" & IDProperty & "'"
                recordUser = Nothing
                ' Looked up by system_ID. Properties missing in the user database are skipped.
                If (dbInterfaceUser.loadRecord(recordUser, "Properties", IDProperty, selectFields, "system_ID", dbFeldTyp.typText, True)) = False Then Exit Function
                If recordUser IsNot Nothing Then
                    Dim nameUser As String = nzStr(recordUser.getValue("name", True))
                    formelUser = nzStr(recordUser.getValue("formula", True))
                    ' Example: master 'Summe' with formula '=a+b' and user 'summe' with none gets
                    ' '=a+b', because Option Compare Text ignores case. A user row named 'Summe
                    ' neu', or one with its own formula, keeps its state.
                    If nameUser = name And formelUser = "" Then
                        recordUser.setValue("formula", formel, True)
                        ' Written keyed on system_ID. The first failing write ends the loop with
                        ' False.
                        If dbInterfaceUser.update("Properties", "system_ID", recordUser, dbFeldTyp.typText, False) = False Then Exit Function
                    End If
                End If
            Next

            checkFormeln = True
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Function


#End Region

    ''' <summary>
    ''' Inserts a global option only when no row with this ID has a value yet. An existing value is
    ''' never overwritten, so a second call with another value changes nothing.
    ''' </summary>
    Public Function updateGlobalOption(ByVal dbInterfaceUser As ClassDatenbank,
    ByVal ID As String,
    ByVal wert As String) As Boolean
        Dim record As ClassDbRecord = Nothing
        Dim tmp As Object = Nothing

        updateGlobalOption = False
        Try
            ' The looked-up column is ID itself, so an empty result means no row with this ID.
            If (dbInterfaceUser.dLookup("preferences", "ID", ID, tmp, "", "ID", dbFeldTyp.typText)) = False Then Exit Function
            ' Any non-empty lookup result counts as present, and the function returns True without
            ' writing.
            If nzStr(tmp) <> "" Then
                updateGlobalOption = True
                Exit Function
            End If
            '
            record = New ClassDbRecord(True)
            record.setValue("ID", ID, True)
            record.setValue("value", wert, True)
            '    
            updateGlobalOption = (dbInterfaceUser.update("preferences", "ID", record, dbFeldTyp.typText, False))
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Function

    ''' <summary>
    ''' Makes sure every contract-risk object of the given applications lists the standard fields
    ''' Ablauf, Beginn, Beitrag, Info, Historie and IDVertrag in form_order. Missing ones are
    ''' inserted after the leading run of system_ and IDVertrag entries, or before the first entry
    ''' when there is no such run.
    ''' </summary>
    Private Function standardFelderSpezielleVertragsdatenEinfügen(ByVal dbInterfaceUser As ClassDatenbank, ByVal applListe As String) As Boolean
        standardFelderSpezielleVertragsdatenEinfügen = False
        Try
            '*** bei Spezielle Vertragsdaten Standard-Risikofelder einhängen
            Dim filter As String = "table_name='Data_VerträgeSparten' AND IDapplication IN (" & applListe & ")"
            ' Only system_ID and form_order are loaded, which is all the write below needs.
            Dim recordObjekt As ClassDbRecordList = dbInterfaceUser.loadRecords("Objects", filter, "system_ID, form_order", "", 0)
            If recordObjekt Is Nothing Then Exit Function
            For Each recordObjektUser As ClassDbRecord In recordObjekt
                ' form_order is split at ';' into a Collection. Contains and the position
                ' arguments of Add below look entries up by key, and Collection keys ignore case.
                Dim eigenschaftsListe As Collection = listeToCollection(nzStr(recordObjektUser.getValue("form_order", True)), ";", False, dbFeldTyp.typText, True)

                Dim eigenschaftNach As Object
                Dim eigenschaftVor As Object = Nothing
                eigenschaftNach = Nothing
                ' Walks the leading entries only. The first entry that is neither system_ nor
                ' IDVertrag ends the search, and the last entry passed becomes the anchor.
                For Each eigenschaft As String In eigenschaftsListe
                    '*** System und Vertrags-IDs suchen
                    If eigenschaft.StartsWith("system_") = False And eigenschaft <> "IDVertrag" Then
                        ' StartsWith is a .NET call and ignores Option Compare Text, so 'System_X'
                        ' ends the walk, while the IDVertrag test ignores case.
                        Exit For
                    Else
                        eigenschaftNach = eigenschaft
                    End If
                Next
                '
                If eigenschaftNach Is Nothing Then
                    ' Collection indexes start at 1, so this is the first entry.
                    eigenschaftVor = nzStr(eigenschaftsListe(1))
                End If
                '
                Dim changed As Boolean
                Const boundOn_Ablauf As String = "Ablauf"
                ' Each field goes directly after the same anchor, so fields added later end up in
                ' front of earlier ones. Example: "system_ID;Daten1" becomes
                ' "system_ID;IDVertrag;Historie;Info;Beitrag;Beginn;Ablauf;Daten1".
                If eigenschaftsListe.Contains(boundOn_Ablauf) = False Then
                    ' Collection.Add takes the item, its key, then before and after. The anchor
                    ' that is Nothing is ignored, and the other one sets the position.
                    eigenschaftsListe.Add(boundOn_Ablauf, boundOn_Ablauf, eigenschaftVor, eigenschaftNach)
                    changed = True
                End If
                Const boundOn_Beginn As String = "Beginn"
                If eigenschaftsListe.Contains(boundOn_Beginn) = False Then
                    eigenschaftsListe.Add(boundOn_Beginn, boundOn_Beginn, eigenschaftVor, eigenschaftNach)
                    changed = True
                End If
                Const boundOn_Beitrag As String = "Beitrag"
                If eigenschaftsListe.Contains(boundOn_Beitrag) = False Then
                    eigenschaftsListe.Add(boundOn_Beitrag, boundOn_Beitrag, eigenschaftVor, eigenschaftNach)
                    changed = True
                End If
                Const boundOn_Info As String = "Info"
                If eigenschaftsListe.Contains(boundOn_Info) = False Then
                    eigenschaftsListe.Add(boundOn_Info, boundOn_Info, eigenschaftVor, eigenschaftNach)
                    changed = True
                End If
                Const boundOn_Historie As String = "Historie"
                If eigenschaftsListe.Contains(boundOn_Historie) = False Then
                    eigenschaftsListe.Add(boundOn_Historie, boundOn_Historie, eigenschaftVor, eigenschaftNach)
                    changed = True
                End If
                Const boundOn_IDVertrag As String = "IDVertrag"
                If eigenschaftsListe.Contains(boundOn_IDVertrag) = False Then
                    eigenschaftsListe.Add(boundOn_IDVertrag, boundOn_IDVertrag, eigenschaftVor, eigenschaftNach)
                    changed = True
                End If
                '
                If changed Then
                    ' The list is joined back with ';' and stored only for objects that gained a
                    ' field.
                    recordObjektUser.setValue("form_order", collectionToListe(eigenschaftsListe, ";", dbFeldTyp.typText), True)
                    '
                    dbInterfaceUser.update("Objects", "system_ID", recordObjektUser, dbFeldTyp.typText, False)
                End If
            Next
            '
            Return True
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Function

#Region "alte Handhabung"

    ''' <summary>
    ''' Inserts master properties that match the filter and are missing by system_ID in the user
    ''' database; existing rows are not touched. Being a Sub, it reports no failure, and a load or
    ''' update error just stops the copy.
    ''' </summary>
    Private Sub eigenschaftenKopieren(ByVal dbInterfaceOrg As ClassDatenbank, ByVal dbInterfaceUser As ClassDatenbank, ByVal filter As String, ByVal fortschritt As ClassFortschritt)
        Dim recordList As ClassDbRecordList
        Dim record As ClassDbRecord
        Dim recordTmp As ClassDbRecord
        Dim count As Integer = 0
        Dim IDProperty As String
        Dim selectFields As String

        Try
            ' This column list is both what is read from the master and what a new user row gets.
            ' Columns not listed stay empty in inserted rows.
            selectFields = "system_ID" & ", " &
                "IDobject" & ", " &
                "name" & ", " &
                "segment" & ", " &
                "back_color_segment" & ", " &
                "text_color_segment" & ", " &
                "type" & ", " &
                "IDsub_object" & ", " &
                "selection" & ", " &
                "datatype_user" & ", " &
                "datatype_database" & ", " &
                "bound_on" & ", " &
                "field_size" & ", " &
                "coded" & ", " &
                "IDlist" & ", " &
                "show_as_relation" & ", " &
                "show_derivation" & ", " &
                "relation_name" & ", " &
                "relation_selection" & ", " &
                "relation_auto_open" & ", " &
                "relation_field" & ", " &
                "show_in_brief_info" & ", " &
                "width_in_list" & ", " &
                "height_in_rows" & ", " &
                "image_index" & ", " &
                "emphasized" & ", " &
                "hide_name" & ", " &
                "value_required" & ", " &
                "default_value" & ", " &
                "write_protection" & ", " &
                "substitution_symbol" & ", " &
                "formula" & ", " &
                "IDcommand" & ", " &
                "IDapplication" & ", " &
                "overwrite" & ", " &
                "info" & ", " &
                "show_age" & ", " &
                "emphasize_name" & ", " &
                "back_color_name" & ", " &
                "text_color_name" & ", " &
                "back_color_data" & ", " &
                "text_color_data" & ", " &
                "is_compare_field" & ", " &
                "no_report" & ", " &
                "no_sum" & ", " &
                "id_auto_value" & ", " &
                "is_system_property" & ", " &
                "dont_copy_from_parent" & ", " &
                "AlwaysObjSelection" & ", " &
                "stretch_segment" & ", " &
                "system_IDObject" & ", " &
                "relation_archiv" & ", " &
                "show_zero" & ", " &
                "relation_derivation_info" & ", " &
                "breakLines" & ", " &
                "hidden" & ", " &
                "changeable_formula" & ", " &
                "vonVersion" & ", " &
                "bisVersion"

            ' A failed load or an empty result simply ends the Sub without an error.
            recordList = dbInterfaceOrg.loadRecords("Properties", filter, selectFields, "", 0)
            If recordList Is Nothing Then
                Exit Sub
            End If
            ' One progress step per master property.
            fortschritt.setCount(recordList.Count)
            '
            For Each record In recordList
                count = count + 1
                ' The progress position passed is 0, and the count only appears in the text.
                fortschritt.update(0, "Eigenschaft " & count & " von " & recordList.Count & " kopieren", 0)
                '
                IDProperty = nzStr(record.getValue("system_ID", True))

                recordTmp = Nothing
                ' Only system_ID is read, because the lookup just tests whether the row exists.
                If (dbInterfaceUser.loadRecord(recordTmp, "Properties", IDProperty, "system_ID", "system_ID", dbFeldTyp.typText, True)) = False Then Exit Sub
                If recordTmp Is Nothing Then
                    '*** nicht gefunden -> anlegen
                    record.actIstNeu = True
                    If (dbInterfaceUser.update("Properties", "system_ID", record, dbFeldTyp.typText, False)) = False Then Exit Sub
                End If
            Next
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    ''' <summary>
    ''' Migrations for the oldest cutoffs, ordered by date. Called from objektSpezialAnpassungen
    ''' before its own blocks.
    ''' </summary>
    Private Function objektSpezialAnpassungHistorisch(ByVal dbOrg As ClassMSSQLDatenbank,
    ByVal zugriffUser As ClassDatenordnerZugriffServer,
    ByVal alteObjektversion As DateTime,
    ByVal applDef As ClassApplDef,
    ByVal datenPfad As String,
    ByVal lizenz As ClassLizenz,
    ByVal sourceOrdner As String,
    ByVal isMasterBestand As Boolean,
    ByVal fortschritt As ClassFortschritt) As Boolean
        Dim sql As String
        Dim wert As Object
        Dim obj As String
        Dim plusVerzeichnis As String
        Dim dateiPfad As String
        Dim record As ClassDbRecord
        Dim recordList As ClassDbRecordList
        Dim listeProvProps As String
        Dim selection As String
        Dim vonZeitraum As Nullable(Of Date)
        Dim bisZeitraum As Nullable(Of Date)
        Dim count As Integer

        ' Any failing block exits with this False, and earlier blocks stay applied.
        objektSpezialAnpassungHistorisch = False
        Try
            ' Each block tests alteObjektversion against its own cutoff, so an old database passes
            ' through every later block in this order.
            If alteObjektversion < #6/2/2008# Then
                If isMasterBestand Then
                    fortschritt.update(0, "Feld in der Maske der BP-Definition einblenden ...", 0)
                    ' BetragZeitraum is placed on the form first, then its property is renamed.
                    ' These early calls pass no change info.
                    If insertFormField(zugriffUser.actDbInterface, IDObjektLaufendeCourtage, "BetragZeitraum", Nothing, Nothing, False, False, "") = False Then Exit Function
                    sql = "UPDATE Properties SET [name]='Zeitraum' WHERE IDObject='" & IDObjektLaufendeCourtage & "' AND bound_on='BetragZeitraum'"
                    If (zugriffUser.actDbInterface.execute(sql, True, "", True)) = False Then Exit Function

                    fortschritt.update(0, "Feld in der Maske der Eigenschaften einblenden ...", 0)
                    ' dont_copy_from_parent goes after AlwaysObjSelection on the properties form.
                    If insertFormField(zugriffUser.actDbInterface, IDObjektEigenschaften, "dont_copy_from_parent", "AlwaysObjSelection", Nothing, False, False, "") = False Then Exit Function
                End If
            End If

            If alteObjektversion < #6/10/2008# Then
                fortschritt.update(0, "Vorvertrag-Feld konvertieren ...", 0)
                ' Runs for every database: the column becomes nvarchar(50) and nullable.
                sql = "ALTER TABLE Data_Verträge ALTER COLUMN IDAgProvision nvarchar(50) null"
                If (zugriffUser.actDbInterface.execute(sql, True, "", True)) = False Then Exit Function
            End If

            If alteObjektversion < #6/11/2008# Then
                If isMasterBestand Then
                    fortschritt.update(0, "Objekttyp-Feld einblenden ...", 0)
                    ' system_IDObject goes on the form after system_ID. The three list calls below
                    ' place it using IDAdresse as the fifth argument.
                    If insertFormField(zugriffUser.actDbInterface, IDObjektAufgabenTermine, "system_IDObject", "system_ID", Nothing, False, False, "") = False Then Exit Function
                    If insertListField(zugriffUser.actDbInterface, IDObjektAufgabenTermine, "system_IDObject", Nothing, "IDAdresse", False, False, "") = False Then Exit Function
                    If insertListField(zugriffUser.actDbInterface, IDObjektAufgaben, "system_IDObject", Nothing, "IDAdresse", False, False, "") = False Then Exit Function
                    If insertListField(zugriffUser.actDbInterface, IDObjektTermine, "system_IDObject", Nothing, "IDAdresse", False, False, "") = False Then Exit Function
                End If
            End If

            If alteObjektversion < #6/16/2008# Then
                If isMasterBestand Then
                    fortschritt.update(0, "Alter-Feld einblenden ...", 0)
                    ' The age field follows the birth date on the standard address form.
                    If insertFormField(zugriffUser.actDbInterface, IDObjektStandardAdressen, "Alter", "Geburtsdatum", Nothing, False, False, "") = False Then Exit Function
                End If
            End If

            If alteObjektversion < #6/26/2008# Then
                If isMasterBestand Then
                    fortschritt.update(0, "Alter-Feld einblenden ...", 0)
                    ' The same age field is added to the employee and agent form.
                    If insertFormField(zugriffUser.actDbInterface, IDObjektMitarbeiterVermittler, "Alter", "Geburtsdatum", Nothing, False, False, "") = False Then Exit Function

                    fortschritt.update(0, "Datentypen für Foto-Feld im Schaden umstellen ...", 0)
                    ' Both data types of the photo property on object '-57' are set to 1.
                    sql = "UPDATE Properties SET [datatype_user]=1,[datatype_database]=1 WHERE IDObject='-57' AND bound_on='Foto'"
                    If (zugriffUser.actDbInterface.execute(sql, True, "", True)) = False Then Exit Function
                End If
            End If

            If alteObjektversion < #9/17/2008# Then
                If isMasterBestand Then
                    fortschritt.update(0, "Standard-Risikofelder einblenden ...", 0)
                    ' This is called again at a later cutoff below. It only adds fields not yet in
                    ' form_order, so a second call on the same database does nothing.
                    If (standardFelderSpezielleVertragsdatenEinfügen(zugriffUser.actDbInterface, applDef.actApplListe)) = False Then Exit Function
                End If
            End If

            If alteObjektversion < #9/25/2008# Then
                If isMasterBestand Then
                    fortschritt.update(0, "Objekttyp bei Adressen einblenden ...", 0)
                    ' system_idObject goes after system_last_change_info on the address form.
                    If insertFormField(zugriffUser.actDbInterface, IDObjektAdressen, "system_idObject", "system_last_change_info", Nothing, False, False, "") = False Then Exit Function
                End If

                ' Runs for application '16' in every database. Only the two deletes are limited to
                ' a master database.
                If applDef.actIDApplikation = "16" Then
                    fortschritt.update(0, "Hierarchie bei Speziellen-Vertragsdaten entfernen ...", 0)
                    If isMasterBestand Then
                        ' Deletes the property only on objects of application '16'.
                        sql = "delete properties where bound_on='idvaterrisiko' and (select idapplication from objects where objects.system_id=properties.idobject)='16'"
                        ' The subquery ties each property to its object's application, so
                        ' properties bound to idvaterrisiko on other applications stay.
                        If (zugriffUser.actDbInterface.execute(sql, True, "", True)) = False Then Exit Function
                        ' Removes group objects of application '16' whose parent field is
                        ' IDVaterRisiko.
                        sql = "delete objects where idapplication='16' and parent_field='IDVaterRisiko' and is_group=1"
                        If (zugriffUser.actDbInterface.execute(sql, True, "", True)) = False Then Exit Function
                    End If
                    ' Remaining objects with that parent field are re-based and pointed at
                    ' IDVertrag.
                    sql = "update objects set basicidobject='-1441388921', parent_field='IDVertrag' where idapplication=16 and parent_field='IDVaterRisiko'"
                    If (zugriffUser.actDbInterface.execute(sql, True, "", True)) = False Then Exit Function

                    ' These REPLACE calls only remove entries preceded by a semicolon.
                    sql = "update objects set form_order=REPLACE(form_order,';IDVaterRisiko',''), list_order=REPLACE(list_order,';IDVaterRisiko','') where IDApplication='16' AND basicIDObject='-1441388921'"
                    If (zugriffUser.actDbInterface.execute(sql, True, "", True)) = False Then Exit Function

                    ' Clears the old parent link on every contract-risk row.
                    sql = "update data_verträgesparten set IDVaterRisiko=null WHERE NOT IDVaterRisiko IS NULL"
                    If (zugriffUser.actDbInterface.execute(sql, True, "", True)) = False Then Exit Function
                End If
            End If
            ' Covers databases already past the first cutoff but older than this one. Older
            ' databases got the same steps in the block above, and the range keeps one run from
            ' doing them twice.
            If alteObjektversion >= #9/25/2008# And alteObjektversion < #10/8/2008# Then
                ' Same steps as the block above, for the databases it did not cover.
                If applDef.actIDApplikation = "16" Then
                    fortschritt.update(0, "Hierarchie bei Speziellen-Vertragsdaten entfernen ...", 0)
                    If isMasterBestand Then
                        sql = "delete properties where bound_on='idvaterrisiko' and (select idapplication from objects where objects.system_id=properties.idobject)='16'"
                        If (zugriffUser.actDbInterface.execute(sql, True, "", True)) = False Then Exit Function
                        sql = "delete objects where idapplication='16' and parent_field='IDVaterRisiko' and is_group=1"
                        If (zugriffUser.actDbInterface.execute(sql, True, "", True)) = False Then Exit Function
                    End If
                    sql = "update objects set basicidobject='-1441388921', parent_field='IDVertrag' where idapplication=16 and parent_field='IDVaterRisiko'"
                    If (zugriffUser.actDbInterface.execute(sql, True, "", True)) = False Then Exit Function

                    sql = "update objects set form_order=REPLACE(form_order,';IDVaterRisiko',''), list_order=REPLACE(list_order,';IDVaterRisiko','') where IDApplication='16' AND basicIDObject='-1441388921'"
                    If (zugriffUser.actDbInterface.execute(sql, True, "", True)) = False Then Exit Function

                    sql = "update data_verträgesparten set IDVaterRisiko=null WHERE NOT IDVaterRisiko IS NULL"
                    If (zugriffUser.actDbInterface.execute(sql, True, "", True)) = False Then Exit Function
                End If
            End If

            If alteObjektversion < #11/3/2008# Then
                If isMasterBestand Then
                    ' Sets the base object of object '-1', in a master database only.
                    sql = "UPDATE Objects SET basicIDObject='0f60378e-d93b-4c4b-8e0b-09a32a0a4732' WHERE system_ID='-1'"
                    If (zugriffUser.actDbInterface.execute(sql, True, "", True)) = False Then Exit Function
                End If
            End If

            If alteObjektversion < #11/10/2008# Then
                If isMasterBestand Then
                    ' Sets the base object of one provision object, in a master database only.
                    sql = "UPDATE Objects SET basicIDObject='356783770' WHERE system_ID='356783763'"
                    If (zugriffUser.actDbInterface.execute(sql, True, "", True)) = False Then Exit Function
                End If
            End If

            If alteObjektversion < #11/21/2008# Then
                If isMasterBestand Then
                    fortschritt.update(0, "Standard-Risikofelder einblenden ...", 0)
                    If (standardFelderSpezielleVertragsdatenEinfügen(zugriffUser.actDbInterface, applDef.actApplListe)) = False Then Exit Function
                End If
            End If

            If alteObjektversion < #4/28/2009# Then
                If isMasterBestand Then
                    fortschritt.update(0, "Eigenschaft umbenennen ...", 0)
                    ' The old name is part of the condition, so a name the user changed is kept
                    ' and a repeated run does nothing.
                    sql = "UPDATE Properties SET name='Typklasse' WHERE name='Tyklasse' AND system_ID='-274524528'"
                    ' Renames one property, only while it still has the old name.
                    If (zugriffUser.actDbInterface.execute(sql, True, "", True)) = False Then Exit Function
                End If
            End If

            If alteObjektversion < #6/25/2009# Then
                If isMasterBestand Then
                    fortschritt.update(0, "Weitere Vertragsdaten umbenennen ...", 0)
                    ' Each rename is limited by the current name, so a user's own name is kept and
                    ' a repeated run does nothing.
                    sql = "UPDATE Objects SET name='Weitere Vertragsdaten' WHERE system_ID='-26325450' AND name='Sonstiges'"
                    If (zugriffUser.actDbInterface.execute(sql, True, "", True)) = False Then Exit Function

                    sql = "UPDATE Objects SET name='Zusatz-Daten' WHERE system_ID='-2' AND name='Weitere Vertragsdaten'"
                    If (zugriffUser.actDbInterface.execute(sql, True, "", True)) = False Then Exit Function

                    ' BezugIDInstanz goes after system_ID, and Notizen after BezugIDInstanz on the
                    ' same object. Notizen also joins the list view.
                    insertFormField(zugriffUser.actDbInterface, "-26325450", "BezugIDInstanz", "system_ID", Nothing, False, False, "")
                    insertFormField(zugriffUser.actDbInterface, "-26325450", "Notizen", "BezugIDInstanz", Nothing, False, False, "")
                    insertListField(zugriffUser.actDbInterface, "-26325450", "Notizen", Nothing, Nothing, False, False, "")

                    fortschritt.update(0, "Zugriffsrechte anpassen ...", 0)
                    ' Applies to every user group.
                    sql = "UPDATE Users_Groups SET exportLimit=-1"
                    If (zugriffUser.actDbInterface.execute(sql, True, "", True)) = False Then Exit Function
                End If
            End If

            If alteObjektversion < #8/20/2009# Then
                If isMasterBestand Then
                    fortschritt.update(0, "Summenbildung Alter-Feld abschalten ...", 0)
                    ' Turns off sums for two properties by ID.
                    sql = "UPDATE Properties SET no_sum=1 WHERE system_ID IN('54732456572354214', '54732456572354215')"
                    If (zugriffUser.actDbInterface.execute(sql, True, "", True)) = False Then Exit Function
                End If
            End If

            If alteObjektversion < #9/2/2009# Then
                If isMasterBestand Then
                    fortschritt.update(0, "Aufgaben (offen) umbenennen ...", 0)
                    ' Renames name and internal_name together, only while the old name is still
                    ' there.
                    sql = "UPDATE Objects SET name='Aufgaben (aktiv)', internal_name='Aufgaben (aktiv)' WHERE system_ID='-674684326' AND name='Aufgaben (offen)'"
                    If (zugriffUser.actDbInterface.execute(sql, True, "", True)) = False Then Exit Function

                    fortschritt.update(0, "Termine (offen) umbenennen ...", 0)
                    sql = "UPDATE Objects SET name='Termine (aktiv)', internal_name='Termine (aktiv)' WHERE system_ID='-674684324' AND name='Termine (offen)'"
                    If (zugriffUser.actDbInterface.execute(sql, True, "", True)) = False Then Exit Function

                    fortschritt.update(0, "Beitragssumme umbenennen ...", 0)
                    sql = "UPDATE Properties SET name='Erlebensfall VS' WHERE system_ID='1273114021' AND name='Beitragssumme'"
                    If (zugriffUser.actDbInterface.execute(sql, True, "", True)) = False Then Exit Function
                End If
            End If

            If (alteObjektversion < #9/7/2009#) Then
                If isMasterBestand Then
                    fortschritt.update(0, "Anzeige für Ort- und PLZ-Österreich umbenennen ...", 0)
                    ' Sets fixed list orders for two lookup objects.
                    sql = "UPDATE Objects SET list_order='postal_code;municipality' WHERE system_ID='-213458756'"
                    If (zugriffUser.actDbInterface.execute(sql, True, "", True)) = False Then Exit Function

                    sql = "UPDATE Objects SET list_order='town' WHERE system_ID='-213458757'"
                    If (zugriffUser.actDbInterface.execute(sql, True, "", True)) = False Then Exit Function
                End If
            End If

            If alteObjektversion < #11/3/2009# Then
                If isMasterBestand Then
                    fortschritt.update(0, "Liste für Familienstand anpassen ...", 0)
                    ' Refreshes the values of this list from dbOrg as a plain list, so values are
                    ' matched by name. Its result does not stop the function.
                    Call updateListValues(dbOrg, zugriffUser.actDbInterface, "-1925162846", False)
                    fortschritt.update(0, "Felder in KFZ-Maske anpassen ...", 0)
                    ' Each update also checks the current name, so renamed properties are left
                    ' alone.
                    sql = "UPDATE Properties SET show_zero=1, no_sum=1 WHERE system_ID='fe3f61d8-7735-4890-adce-61173af95549' AND name='Zulassungsstellenkennziffer'"
                    If (zugriffUser.actDbInterface.execute(sql, True, "", True)) = False Then Exit Function
                    sql = "UPDATE Properties SET show_zero=1, no_sum=1 WHERE system_ID='506a620a-e4cd-4619-9e62-6c0326b3b28c' AND name='Kreisgemeindeschlüssel'"
                    If (zugriffUser.actDbInterface.execute(sql, True, "", True)) = False Then Exit Function
                End If
            End If

            If alteObjektversion < #3/3/2010# Then
                fortschritt.update(0, "Eigenschaften für Serientermine löschen ...", 0)
                ' Applies to properties of all objects, in every database.
                sql = "DELETE properties WHERE bound_on IN ('IDSerienmaster', 'SerienIntervall', 'SerienAblauf')"
                ' Runs before the master-only form change below, in every database.
                If (zugriffUser.actDbInterface.execute(sql, True, "", True)) = False Then Exit Function

                If isMasterBestand Then
                    ' One statement removes the three fields from the form order and lists them as
                    ' not user-definable.
                    sql = "UPDATE Objects SET form_order=REPLACE(REPLACE(REPLACE(form_order, ';IDSerienmaster', ''),';SerienIntervall',''),';SerienAblauf',''), not_userdefineable_fields='IDSerienmaster;SerienIntervall;SerienAblauf' WHERE system_ID='-674684323'"
                    If (zugriffUser.actDbInterface.execute(sql, True, "", True)) = False Then Exit Function
                End If
            End If

            If alteObjektversion < #3/26/2010# Then
                If isMasterBestand Then
                    fortschritt.update(0, "Eigenschaft für weitere Teilnehmer anpassen ...", 0)
                    sql = "UPDATE Properties SET relation_auto_open=1," & getDefaultChangeInfo() & " WHERE system_ID='1dad9cfa-cf73-4daf-b505-9089f7460875'"
                    If (zugriffUser.actDbInterface.execute(sql, True, "", True)) = False Then Exit Function
                End If
            End If

            If alteObjektversion < #6/28/2010# Then
                If isMasterBestand Then
                    fortschritt.update(0, "Steuer-Auswahlliste anpassen ...", 0)
                    ' Maps by old name: '14' becomes '13,2', '17,75' becomes '16,34', and '18'
                    ' falls to ELSE and becomes '16,15'. The IN list keeps every other name out of
                    ' the ELSE branch.
                    sql = "UPDATE list_values SET name=CASE name WHEN '14' THEN '13,2' WHEN '17,75' THEN '16,34' ELSE '16,15' END WHERE IDList='889263946' AND name IN ('14', '17,75', '18')"
                    If (zugriffUser.actDbInterface.execute(sql, True, "", True)) = False Then Exit Function
                End If
            End If

            ' Runs for every database, master or not.
            If alteObjektversion < #10/8/2010# Then
                fortschritt.update(0, "Alte Indatex-Objekte löschen ...", 0)

                ' The list row goes first, then its values.
                sql = "DELETE Lists WHERE system_ID IN ('bfe1bf1a-e990-4403-8688-12ab4f8b8e09')"
                If (zugriffUser.actDbInterface.execute(sql, True, "", True)) = False Then Exit Function
                ' Values of the deleted list go too, so no values are left pointing to it.
                sql = "DELETE List_Values WHERE IDList IN ('bfe1bf1a-e990-4403-8688-12ab4f8b8e09')"
                If (zugriffUser.actDbInterface.execute(sql, True, "", True)) = False Then Exit Function
                sql = "DELETE Objects WHERE system_ID IN ('465532a7-4c21-4503-a04d-e5837488fecf', '0bb08842-9dc6-4808-9758-2ef782f9c0b9', '465532a7-4c21-4503-a04d-e5837488fecf', 'a4184661-40e3-4f59-86f4-b9027f0b5a48')"
                If (zugriffUser.actDbInterface.execute(sql, True, "", True)) = False Then Exit Function
                ' Removes the properties of the objects deleted just above.
                sql = "DELETE Properties WHERE IDObject IN ('0bb08842-9dc6-4808-9758-2ef782f9c0b9', '465532a7-4c21-4503-a04d-e5837488fecf', 'a4184661-40e3-4f59-86f4-b9027f0b5a48')"
                ' The object list above also contains an ID that this property list repeats.
                If (zugriffUser.actDbInterface.execute(sql, True, "", True)) = False Then Exit Function
            End If

            If alteObjektversion < #11/18/2010# Then
                fortschritt.update(0, "Eigenschaft für Dokumente-Relation löschen ...", 0)
                ' Five properties are removed by ID in every database.
                sql = "DELETE Properties WHERE system_ID IN ('C8D29606-2A2F-4868-8ECD-86CB5F4C8BA5','304FD447-8CCA-4419-B0C5-13697B45C16C','BD52459A-7F35-4881-AF08-09F4AC3C8D7F','65F2EC2E-F52B-47B6-B654-2678B14C151E','F1EFDC3D-7605-4D5E-94ED-F3AC67F02946')"
                If (zugriffUser.actDbInterface.execute(sql, True, "", True)) = False Then Exit Function
            End If

            If alteObjektversion < #1/20/2011# Then
                fortschritt.update(0, "Bank-Eigenschaft löschen ...", 0)
                ' The same property is deleted again at a later cutoff in this function. A
                ' database older than both runs the DELETE twice, and the second finds nothing.
                sql = "DELETE Properties WHERE system_ID='0ccb0168-5adf-4726-9984-43a505d4e1e4'"
                If (zugriffUser.actDbInterface.execute(sql, True, "", True)) = False Then Exit Function
            End If

            If alteObjektversion < #1/27/2011# Then
                If isMasterBestand Then
                    fortschritt.update(0, "Spezielle-Vertragsdatenmasken anpassen ...", 0)
                    sql = "UPDATE Objects SET form_order=REPLACE(form_order,';syncfield','')"
                    ' There is no WHERE clause, so the entry is stripped from every object's form
                    ' order.
                    If (zugriffUser.actDbInterface.execute(sql, True, "", True)) = False Then Exit Function
                End If
            End If

            If alteObjektversion < #2/14/2011# Then
                If isMasterBestand Then
                    fortschritt.update(0, "Listensortierung OMDS-Risikodaten anpassen ...", 0)
                    ' On the OMDS risk object, Daten1 leaves the list view and IDVaterRisiko joins
                    ' it after Daten4.
                    If (removeListField(zugriffUser.actDbInterface, "3515a707-979e-455b-9512-9ddf2993e58e", "Daten1", False, False, "")) = False Then Exit Function
                    If (insertListField(zugriffUser.actDbInterface, "3515a707-979e-455b-9512-9ddf2993e58e", "IDVaterRisiko", "Daten4", Nothing, False, False, "")) = False Then Exit Function
                    '
                    If (removeFormField(zugriffUser.actDbInterface, "6754e55a-8658-4017-80b7-f6c36615132e", "IDVaterRisiko", False, False, "")) = False Then Exit Function
                    If (removeFormField(zugriffUser.actDbInterface, "400c6180-773e-4e97-962b-1d950482a12e", "IDVaterRisiko", False, False, "")) = False Then Exit Function
                    If (removeFormField(zugriffUser.actDbInterface, "25153126-6792-4998-adde-ef0fc4cf8d58", "IDVaterRisiko", False, False, "")) = False Then Exit Function

                    fortschritt.update(0, "Dokumenten-Maske anpassen ...", 0)
                    ' orgFileName goes after DatenInfo on the documents form. The result does not
                    ' stop the block.
                    insertFormField(zugriffUser.actDbInterface, IDObjektDokumente, "orgFileName", "DatenInfo", Nothing, False, False, "")

                    fortschritt.update(0, "Vertragsmaske anpassen ...", 0)
                    ' IDVUAbrechnung goes after IDVU on the contract form.
                    If (insertFormField(zugriffUser.actDbInterface, IDObjektVerträge, "IDVUAbrechnung", "IDVU", Nothing, False, False, "")) = False Then Exit Function
                End If

                fortschritt.update(0, "Definition zu OMDS-Objekt löschen ...", 0)
                ' Removes properties of the object as well as properties that point to it as
                ' sub-object.
                sql = "DELETE Properties WHERE IDObject='9d057197-e2e3-4501-a0a6-57eb41c4181c' OR IDsub_object='9d057197-e2e3-4501-a0a6-57eb41c4181c'"
                If (zugriffUser.actDbInterface.execute(sql, True, "", True)) = False Then Exit Function
                ' The object row is removed after the properties that refer to it.
                sql = "DELETE Objects WHERE system_ID='9d057197-e2e3-4501-a0a6-57eb41c4181c'"
                If (zugriffUser.actDbInterface.execute(sql, True, "", True)) = False Then Exit Function
            End If

            If alteObjektversion < #3/1/2011# Then
                If isMasterBestand Then
                    fortschritt.update(0, "Basis-Objekt für Kranken-Masken anpassen...", 0)
                    ' Two health objects get a new base object.
                    sql = "UPDATE Objects SET basicIDObject='-1441388921' WHERE system_ID IN ('290067964','751191373')"
                    If (zugriffUser.actDbInterface.execute(sql, True, "", True)) = False Then Exit Function
                End If

                fortschritt.update(0, "Nicht mehr benötigte Eigenschaften löschen ...", 0)
                ' Runs for every database, like the object delete and option step after it.
                sql = "DELETE Properties WHERE system_ID IN ('dbc0440e-3c18-4c0c-b480-c10fd528bd04','4b6f1c53-7891-43d0-94f3-54efc2a157d7')"
                If (zugriffUser.actDbInterface.execute(sql, True, "", True)) = False Then Exit Function

                fortschritt.update(0, "Nicht mehr benötigte Objekte löschen ...", 0)
                ' Removes one object by ID, without its properties.
                sql = "DELETE Objects WHERE system_ID='10016315843'"
                If (zugriffUser.actDbInterface.execute(sql, True, "", True)) = False Then Exit Function

                fortschritt.update(0, "Option für GDV-Schadenimport zurücksetzen ...", 0)
                ' updateGlobalOption keeps an existing value, so "nein" is only written when the
                ' option has none.
                If (updateGlobalOption(zugriffUser.actDbInterface, "GDV_OMDS\SchädenImportieren", "nein")) = False Then Exit Function
            End If

            If alteObjektversion < #4/7/2011# Then
                If isMasterBestand Then
                    fortschritt.update(0, "Produkte anpassen ...", 0)
                    ' Sets Gruppierung for fixed product IDs, one statement per group, each with
                    ' change info.
                    sql = "UPDATE Data_Produkte SET Gruppierung='Sparen', " & getDefaultChangeInfo() & " WHERE system_ID IN ('1882458791','-2116943147','1000335')"
                    If (zugriffUser.actDbInterface.execute(sql, True, "", True)) = False Then Exit Function

                    sql = "UPDATE Data_Produkte SET Gruppierung='Finanzierung', " & getDefaultChangeInfo() & " WHERE system_ID IN ('335','336')"
                    If (zugriffUser.actDbInterface.execute(sql, True, "", True)) = False Then Exit Function

                    sql = "UPDATE Data_Produkte SET Gruppierung='Personen', " & getDefaultChangeInfo() & " WHERE system_ID IN ('-1434856066','125','100','65','1000371','1000024','-470948697600','bb767e92-a3e1-49fa-a3d3-c99d43f670a2')"
                    If (zugriffUser.actDbInterface.execute(sql, True, "", True)) = False Then Exit Function

                    sql = "UPDATE Data_Produkte SET Gruppierung='Vermögen', " & getDefaultChangeInfo() & " WHERE system_ID IN ('85','152','1000378','795127512','1000369')"
                    If (zugriffUser.actDbInterface.execute(sql, True, "", True)) = False Then Exit Function

                    sql = "UPDATE Data_Produkte SET Gruppierung='Sach', " & getDefaultChangeInfo() & " WHERE system_ID IN ('168','-1408084912','182','330','174','179','139','145','262','-1124953346','202','186','221','319','1000178','-659895572','1000043','-584877047','1000385','1000382','1000181','1510539008','1000386','1000128','313212051','1000381','-1615976190','1000379','416866482600','1841717000600')"
                    If (zugriffUser.actDbInterface.execute(sql, True, "", True)) = False Then Exit Function

                    ' The product is made its own main product.
                    sql = "UPDATE Data_Produkte SET IDmain_product='-470948697600', " & getDefaultChangeInfo() & " WHERE system_ID='-470948697600'"
                    If (zugriffUser.actDbInterface.execute(sql, True, "", True)) = False Then Exit Function
                End If
            End If

            If alteObjektversion < #4/14/2011# Then
                If isMasterBestand Then
                    fortschritt.update(0, "Termine anpassen ...", 0)
                    ' This value is SQL Server's datetime base value; here it counts as no time
                    ' and becomes NULL. The literal reads the same under day-first or month-first
                    ' settings, because day and month are both 1.
                    sql = "UPDATE Data_Termine SET Uhrzeit=NULL, " & getDefaultChangeInfo() & " WHERE Uhrzeit=CONVERT(datetime, '1/1/1900 00:00:00')"
                    If (zugriffUser.actDbInterface.execute(sql, True, "", True)) = False Then Exit Function

                    sql = "UPDATE Data_Termine SET end_time=NULL, " & getDefaultChangeInfo() & " WHERE end_time=CONVERT(datetime, '1/1/1900 00:00:00')"
                    If (zugriffUser.actDbInterface.execute(sql, True, "", True)) = False Then Exit Function

                    sql = "UPDATE Data_Termine SET reminder_time=NULL, " & getDefaultChangeInfo() & " WHERE reminder_time=CONVERT(datetime, '1/1/1900 00:00:00')"
                    If (zugriffUser.actDbInterface.execute(sql, True, "", True)) = False Then Exit Function
                End If
            End If

            If alteObjektversion < #5/4/2011# Then
                fortschritt.update(0, "Eigenschaften löschen ...", 0)
                ' Deletes properties whose object no longer exists. IDObject '0' is excluded,
                ' because updateDatabase copies those properties on their own.
                sql = "DELETE Properties WHERE IDObject<>'0' AND (SELECT COUNT(system_ID) FROM Objects WHERE Objects.system_ID=Properties.IDObject)=0"
                If (zugriffUser.actDbInterface.execute(sql, True, "", True)) = False Then Exit Function
            End If

            If alteObjektversion < #5/9/2011# Then
                fortschritt.update(0, "Listeneinträge anpassen ...", 0)
                ' Values without a list are removed. The rest get '103' as system_IDObject, the
                ' value this module uses for every list value it creates.
                sql = "DELETE List_Values WHERE IDList IS NULL"
                If (zugriffUser.actDbInterface.execute(sql, True, "", True)) = False Then Exit Function

                sql = "UPDATE List_Values SET system_IDObject='103', " & getDefaultChangeInfo() & " WHERE system_IDObject IS NULL"
                If (zugriffUser.actDbInterface.execute(sql, True, "", True)) = False Then Exit Function

                If isMasterBestand Then
                    fortschritt.update(0, "Feldlängen anpassen ...", 0)
                    ' Text fields bound to Daten columns without a size get 50.
                    sql = "UPDATE Properties SET field_size=50 WHERE bound_on LIKE 'Daten%' AND datatype_database=1 AND (field_size IS NULL OR field_size=0)"
                    If (zugriffUser.actDbInterface.execute(sql, True, "", True)) = False Then Exit Function
                End If
            End If

            If alteObjektversion < #6/17/2011# Then
                fortschritt.update(0, "Bank-Eigenschaft löschen ...", 0)
                sql = "DELETE Properties WHERE system_ID='0ccb0168-5adf-4726-9984-43a505d4e1e4'"
                If (zugriffUser.actDbInterface.execute(sql, True, "", True)) = False Then Exit Function
            End If

            If alteObjektversion < #7/5/2011# Then
                wert = Nothing
                ' The duplicate mask is deleted only when no contract-risk row uses it; otherwise
                ' it stays.
                If (zugriffUser.actDbInterface.dLookupSel("Data_VerträgeSparten", "COUNT(system_ID)", "system_idObject='1000024'", wert, 0, "")) = False Then Exit Function
                ' Example: a count of 3 keeps the mask, while 0 deletes its properties first and
                ' then the object.
                If nzInt(wert) = 0 Then
                    fortschritt.update(0, "Doppelte Maske Risikoversicherung löschen ...", 0)
                    sql = "DELETE Properties WHERE IDObject='1000024'"
                    If (zugriffUser.actDbInterface.execute(sql, True, "", True)) = False Then Exit Function
                    sql = "DELETE Objects WHERE system_ID='1000024'"
                    If (zugriffUser.actDbInterface.execute(sql, True, "", True)) = False Then Exit Function
                End If
            End If

            If alteObjektversion < #8/22/2011# Then
                fortschritt.update(0, "Rekursive Trigger einschalten ...", 0)
                ' Targets the user database by its own name; the brackets allow any characters in
                ' that name.
                sql = "ALTER DATABASE [" & zugriffUser.actDbInterface.actDatenbank & "] SET RECURSIVE_TRIGGERS ON WITH NO_WAIT"
                If (zugriffUser.actDbInterface.execute(sql, True, "", True)) = False Then Exit Function
            End If

            If alteObjektversion < #8/29/2011# Then
                fortschritt.update(0, "Altes Indatex-Objekt löschen ...", 0)
                ' Here the object goes before its properties. Both are keyed by the same ID.
                sql = "DELETE Objects WHERE system_ID='6f9a0515-dd99-4549-b60c-900b89f36b27'"
                If (zugriffUser.actDbInterface.execute(sql, True, "", True)) = False Then Exit Function

                sql = "DELETE Properties WHERE IDObject='6f9a0515-dd99-4549-b60c-900b89f36b27'"
                If (zugriffUser.actDbInterface.execute(sql, True, "", True)) = False Then Exit Function
            End If

            If alteObjektversion < #8/31/2011# Then
                If isMasterBestand Then
                    fortschritt.update(0, "Modul-Recht setzen ...", 0)
                    ' Non-admin groups get their whole options text replaced. Groups without a
                    ' parent get "[Module]", "ModulFilter=3" and "ModulListe=200". Child groups
                    ' get "[Module]" and "ModulFilter=1". Each line ends with CR LF.
                    sql = "UPDATE Users_Groups SET options=CASE WHEN IDparent_user_group IS NULL THEN '[Module]' + CHAR(13) + CHAR(10) + 'ModulFilter=3' + CHAR(13) + CHAR(10) + 'ModulListe=200' + CHAR(13) + CHAR(10) ELSE '[Module]' + CHAR(13) + CHAR(10) + 'ModulFilter=1' + CHAR(13) + CHAR(10) END WHERE is_admin=0"
                    If (zugriffUser.actDbInterface.execute(sql, True, "", True)) = False Then Exit Function
                End If
            End If

            If alteObjektversion < #9/8/2011# Then
                fortschritt.update(0, "Formular für Listen anpassen ...", 0)
                ' encoded is removed from the lists form in every database.
                If (removeFormField(zugriffUser.actDbInterface, IDObjektListen, "encoded", False, False, "")) = False Then Exit Function
            End If

            If alteObjektversion < #9/13/2011# Then
                If isMasterBestand Then
                    fortschritt.update(0, "Eigenschaften anpassen ...", 0)
                    ' Two properties are moved to application '16'.
                    sql = "UPDATE Properties SET IDApplication='16' WHERE system_ID IN ('d5e21865-859d-42ff-a431-d26570a309b1','a13a6cf2-214f-461c-aae0-49352b72a557')"
                    If (zugriffUser.actDbInterface.execute(sql, True, "", True)) = False Then Exit Function
                End If
            End If

            If alteObjektversion < #9/15/2011# Then
                If isMasterBestand Then
                    fortschritt.update(0, "Eigenschaften anpassen ...", 0)
                    ' One property of object '-57' gets datatype_user 1.
                    sql = "UPDATE Properties SET datatype_user=1 WHERE IDObject='-57' AND system_ID='-2118523068'"
                    If (zugriffUser.actDbInterface.execute(sql, True, "", True)) = False Then Exit Function
                End If
            End If

            If alteObjektversion < #11/28/2011# Then
                fortschritt.update(0, "Makros anpassen ...", 0)
                ' Macros live under <data folder>\Makros\<object ID>\, and both the macro and its
                ' .bak copy are removed.
                plusVerzeichnis = datenPfad & "\Makros"

                'Gesellschaften
                obj = "-5"

                'alte Dateien löschen
                dateiPfad = plusVerzeichnis & "\" & obj & "\Gesellschafts-Extranet.abm"
                ' Each file is checked before deletion, so a missing file is skipped.
                If existDatei(dateiPfad) Then
                    deleteFile(dateiPfad, True, True)
                End If
                dateiPfad = plusVerzeichnis & "\" & obj & "\Gesellschafts-Extranet.bak"
                If existDatei(dateiPfad) Then
                    deleteFile(dateiPfad, True, True)
                End If

                dateiPfad = plusVerzeichnis & "\" & obj & "\vhv-maxnet vertragsansicht.abm"
                If existDatei(dateiPfad) Then
                    deleteFile(dateiPfad, True, True)
                End If
                dateiPfad = plusVerzeichnis & "\" & obj & "\vhv-maxnet vertragsansicht.bak"
                If existDatei(dateiPfad) Then
                    deleteFile(dateiPfad, True, True)
                End If

                'Kunden
                obj = "-6"

                dateiPfad = plusVerzeichnis & "\" & obj & "\vhv-maxnet kundenansicht.abm"
                If existDatei(dateiPfad) Then
                    deleteFile(dateiPfad, True, True)
                End If
                dateiPfad = plusVerzeichnis & "\" & obj & "\vhv-maxnet kundenansicht.bak"
                If existDatei(dateiPfad) Then
                    deleteFile(dateiPfad, True, True)
                End If

                'Extranet
                obj = "-61"
                dateiPfad = plusVerzeichnis & "\" & obj & "\Extranet.abm"
                If existDatei(dateiPfad) Then
                    deleteFile(dateiPfad, True, True)
                End If
                dateiPfad = plusVerzeichnis & "\" & obj & "\Extranet.bak"
                If existDatei(dateiPfad) Then
                    deleteFile(dateiPfad, True, True)
                End If
            End If

            If alteObjektversion < #12/15/2011# Then
                fortschritt.update(0, "Arbeitsplatz-Einstellungen anpassen ...", 0)
                ' kalenderListeAnpassen gets the whole access object. Its False ends the function.
                If (kalenderListeAnpassen(zugriffUser)) = False Then Exit Function
            End If

            If alteObjektversion < #4/26/2012# Then
                If isMasterBestand AndAlso applDef.actIDApplikation = "16" Then
                    fortschritt.update(0, "Spezielle Vertagsdaten-Masken anpassen ...", 0)
                    ' Daten71 is inserted after Daten5 on object '1000350' before its formulas are
                    ' checked.
                    If (insertFormField(zugriffUser.actDbInterface, "1000350", "Daten71", "Daten5", Nothing, False, False, "")) = False Then Exit Function
                    ' After the field is inserted, empty formulas on the object are filled from
                    ' the master.
                    If (checkFormeln(dbOrg, zugriffUser.actDbInterface, "1000350")) = False Then Exit Function

                    If (insertFormField(zugriffUser.actDbInterface, "1000346", "Daten71", "Daten1", Nothing, False, False, "")) = False Then Exit Function
                    ' The same two steps for object '1000346', with Daten71 after Daten1.
                    If (checkFormeln(dbOrg, zugriffUser.actDbInterface, "1000346")) = False Then Exit Function
                End If
            End If

            If alteObjektversion < #5/23/2012# Then
                If isMasterBestand Then
                    fortschritt.update(0, "Farb-Definition für Eigenschaften anpassen ...", 0)
                    ' Each colour column holding this value is set to NULL, one column per
                    ' statement, with change info.
                    sql = "UPDATE Properties SET back_color_segment=NULL, " & getDefaultChangeInfo() & " WHERE back_color_segment=16777215"
                    If (zugriffUser.actDbInterface.execute(sql, True, "", True)) = False Then Exit Function

                    sql = "UPDATE Properties SET text_color_segment=NULL, " & getDefaultChangeInfo() & " WHERE text_color_segment=16777215"
                    If (zugriffUser.actDbInterface.execute(sql, True, "", True)) = False Then Exit Function

                    sql = "UPDATE Properties SET back_color_data=NULL, " & getDefaultChangeInfo() & " WHERE back_color_data=16777215"
                    If (zugriffUser.actDbInterface.execute(sql, True, "", True)) = False Then Exit Function

                    sql = "UPDATE Properties SET text_color_data=NULL, " & getDefaultChangeInfo() & " WHERE text_color_data=16777215"
                    If (zugriffUser.actDbInterface.execute(sql, True, "", True)) = False Then Exit Function

                    sql = "UPDATE Properties SET back_color_name=NULL, " & getDefaultChangeInfo() & " WHERE back_color_name=16777215"
                    If (zugriffUser.actDbInterface.execute(sql, True, "", True)) = False Then Exit Function

                    sql = "UPDATE Properties SET text_color_name=NULL, " & getDefaultChangeInfo() & " WHERE text_color_name=16777215"
                    If (zugriffUser.actDbInterface.execute(sql, True, "", True)) = False Then Exit Function
                End If
            End If

            If alteObjektversion < #6/28/2012# Then
                If isMasterBestand Then
                    fortschritt.update(0, "Produkte Schweiz anpassen ...", 0)
                    ' Products with the old main-product ID are moved to the new one.
                    sql = "UPDATE Data_Produkte SET IDmain_product='1841717000600'," & getDefaultChangeInfo() & " WHERE idmain_product='1841717000'"
                    If (zugriffUser.actDbInterface.execute(sql, True, "", True)) = False Then Exit Function
                End If
            End If

            If alteObjektversion < #8/20/2012# Then
                If isMasterBestand Then
                    fortschritt.update(0, "Sortierung für Risiko-Provisions-Definitionen anpassen ...", 0)
                    ' The sort is cleared only while it is still RisikoText.
                    sql = "UPDATE Objects SET order_by=NULL, " & getDefaultChangeInfo() & " WHERE system_ID='356783764' AND order_by='RisikoText'"
                    If (zugriffUser.actDbInterface.execute(sql, True, "", True)) = False Then Exit Function

                    fortschritt.update(0, "Provisions-Definitionen anpassen ...", 0)
                    ' Three fields are chained on one form: APZW after IDVUAbrechnung,
                    ' RatenProzent after APZW, and APZeitraumMonate after RatenProzent. APZW also
                    ' joins the list view.
                    If (insertFormField(zugriffUser.actDbInterface, IDObjektAbschlussProvision, "APZW", "IDVUAbrechnung", Nothing, False, True, PROTOKOLL_INFO)) = False Then Exit Function
                    If insertListField(zugriffUser.actDbInterface, IDObjektAbschlussProvision, "APZW", Nothing, Nothing, False, False, "") = False Then Exit Function

                    If (insertFormField(zugriffUser.actDbInterface, IDObjektAbschlussProvision, "RatenProzent", "APZW", Nothing, False, True, PROTOKOLL_INFO)) = False Then Exit Function
                    If (insertFormField(zugriffUser.actDbInterface, IDObjektAbschlussProvision, "APZeitraumMonate", "RatenProzent", Nothing, False, True, PROTOKOLL_INFO)) = False Then Exit Function

                    ' Only definitions of this object with no ZW get -2, so values that are
                    ' already set stay.
                    sql = "UPDATE Data_ProvisionDefinitionsAgencies SET ZW=-2, " & getDefaultChangeInfo() & " WHERE ZW IS NULL AND system_idObject='" & IDObjektAbschlussProvision & "'"
                    If (zugriffUser.actDbInterface.execute(sql, True, "", True)) = False Then Exit Function

                    If (insertFormField(zugriffUser.actDbInterface, "356783770", "TarifFeldGebundenAn", "IDVermittlerNummer", Nothing, True, True, PROTOKOLL_INFO)) = False Then Exit Function
                    If (insertFormField(zugriffUser.actDbInterface, "356783770", "gültigVon", "Info", Nothing, True, True, PROTOKOLL_INFO)) = False Then Exit Function
                    If (insertFormField(zugriffUser.actDbInterface, "356783770", "gültigBis", "gültigVon", Nothing, True, True, PROTOKOLL_INFO)) = False Then Exit Function

                    ' Only rows with tariff data get the binding set.
                    sql = "UPDATE Data_ProvisionDefinitionsEmployees SET TarifFeldGebundenAn='Deckungskonzept', " & getDefaultChangeInfo() & " WHERE NOT TarifDaten IS NULL"
                    If (zugriffUser.actDbInterface.execute(sql, True, "", True)) = False Then Exit Function

                    fortschritt.update(0, "Abrechnungs-Maske anpassen ...", 0)
                    If (insertFormField(zugriffUser.actDbInterface, "356783769", "SRKontostand", "Restguthaben", Nothing, True, True, PROTOKOLL_INFO)) = False Then Exit Function

                    fortschritt.update(0, "Objekte und Eigenschaften umdefinieren ...", 0)
                    ' Renames name and internal_name without an old-name condition, so a user name
                    ' is replaced.
                    sql = "UPDATE Objects SET Name='Folgeprovision', internal_name='Folgeprovision', " & getDefaultChangeInfo() & " WHERE system_ID='" & IDObjektLaufendeCourtage & "'"
                    If (zugriffUser.actDbInterface.execute(sql, True, "", True)) = False Then Exit Function

                    sql = "UPDATE Properties SET value_required=0, " & getDefaultChangeInfo() & " WHERE system_ID='1315487311'"
                    If (zugriffUser.actDbInterface.execute(sql, True, "", True)) = False Then Exit Function

                    ' Clears the formulas of two properties.
                    sql = "UPDATE Properties SET formula=NULL, " & getDefaultChangeInfo() & " WHERE system_ID IN ('1315487314','1315487331')"
                    If (zugriffUser.actDbInterface.execute(sql, True, "", True)) = False Then Exit Function

                    fortschritt.update(0, "Konto umbenennen ...", 0)
                    ' The same account is renamed again at the next cutoff.
                    sql = "UPDATE Data_Accounts SET Bezeichnung='- Folgeprovision', " & getDefaultChangeInfo() & " WHERE system_ID='-1653517442'"
                    If (zugriffUser.actDbInterface.execute(sql, True, "", True)) = False Then Exit Function

                    fortschritt.update(0, "Vertragsmaske anpassen ...", 0)
                    If (insertFormField(zugriffUser.actDbInterface, IDObjektVerträge, "ProvArt", "GDV_OMDSÄnderungsdatum", Nothing, False, True, PROTOKOLL_INFO)) = False Then Exit Function
                    If (insertFormField(zugriffUser.actDbInterface, IDObjektVerträge, "ProvBezugsWert", "ProvArt", Nothing, False, True, PROTOKOLL_INFO)) = False Then Exit Function
                    If (insertFormField(zugriffUser.actDbInterface, IDObjektVerträge, "ProvBezugInfo", "ProvBezugsWert", Nothing, False, True, PROTOKOLL_INFO)) = False Then Exit Function
                    If (insertFormField(zugriffUser.actDbInterface, IDObjektVerträge, "ProvBezugAblauf", "ProvBezugInfo", Nothing, False, True, PROTOKOLL_INFO)) = False Then Exit Function

                    fortschritt.update(0, "Standardwert für Tarif-Feld anpassen ...", 0)
                    sql = "UPDATE Properties SET default_value=NULL, " & getDefaultChangeInfo() & " WHERE system_ID='446aac06-b5bb-4f14-a1b2-4e10e685a3a0'"
                    If (zugriffUser.actDbInterface.execute(sql, True, "", True)) = False Then Exit Function

                    fortschritt.update(0, "Sortierung für 'Provisions-Anteile-Vermittler' anpassen ...", 0)
                    sql = "UPDATE Objects SET order_by='IDVermittler', " & getDefaultChangeInfo() & " WHERE system_ID='6acd2cec-5cd5-4b28-8176-63b9009896bc'"
                    If (zugriffUser.actDbInterface.execute(sql, True, "", True)) = False Then Exit Function

                    fortschritt.update(0, "Provisions-Definitionen anpassen ...", 0)
                    If (insertFormField(zugriffUser.actDbInterface, "356783770", "TarifFeldGebundenAn", "IDVermittlerNummer", Nothing, True, True, PROTOKOLL_INFO)) = False Then Exit Function
                    If (insertFormField(zugriffUser.actDbInterface, "356783770", "gültigVon", "Info", Nothing, True, True, PROTOKOLL_INFO)) = False Then Exit Function
                    If (insertFormField(zugriffUser.actDbInterface, "356783770", "gültigBis", "gültigVon", Nothing, True, True, PROTOKOLL_INFO)) = False Then Exit Function

                    fortschritt.update(0, "Vermittler-Buchungen anpassen ...", 0)
                    If (insertListField(zugriffUser.actDbInterface, "db6bf091-51cd-4f42-a823-a6fdf8a92129", "IDKonto", "BisZeitraum", Nothing, False, True, PROTOKOLL_INFO)) = False Then Exit Function

                    fortschritt.update(0, "Provisions-Objekte anpassen ...", 0)
                    sql = "UPDATE Objects SET no_replication=1 WHERE system_ID IN ('fb36fe3a-f643-402b-b28c-f10efdc76aeb','c6603b4d-ee91-48fd-9c04-700c8a2b4151','db6bf091-51cd-4f42-a823-a6fdf8a92129','05862626-e4bb-41e2-9cfb-8bdd62a6744f','7c00eadb-250f-419d-914d-22d0fb82bdd2','dfaadbbf-831b-4f97-895d-ba381453a753','21a0bba5-ebb5-4f99-a197-d3f216a6d3a0','6acd2cec-5cd5-4b28-8176-63b9009896bc')"
                    If (zugriffUser.actDbInterface.execute(sql, True, "", True)) = False Then Exit Function
                End If
            End If

            If alteObjektversion < #8/21/2012# Then
                If isMasterBestand Then
                    fortschritt.update(0, "Konten umbenennen ...", 0)
                    ' Renames four accounts, each by fixed ID.
                    sql = "UPDATE Data_Accounts SET Bezeichnung='- BP', " & getDefaultChangeInfo() & " WHERE system_ID='-1653517442'"
                    If (zugriffUser.actDbInterface.execute(sql, True, "", True)) = False Then Exit Function

                    sql = "UPDATE Data_Accounts SET Bezeichnung='- AP', " & getDefaultChangeInfo() & " WHERE system_ID='1016546449'"
                    If (zugriffUser.actDbInterface.execute(sql, True, "", True)) = False Then Exit Function

                    sql = "UPDATE Data_Accounts SET Bezeichnung='- SR', " & getDefaultChangeInfo() & " WHERE system_ID='1016554700'"
                    If (zugriffUser.actDbInterface.execute(sql, True, "", True)) = False Then Exit Function

                    sql = "UPDATE Data_Accounts SET Bezeichnung='- SR-Agentur', " & getDefaultChangeInfo() & " WHERE system_ID='1022844939'"
                    If (zugriffUser.actDbInterface.execute(sql, True, "", True)) = False Then Exit Function
                End If
            End If

            If alteObjektversion < #8/28/2012# Then
                If isMasterBestand Then
                    fortschritt.update(0, "Liste für Erhöhungsstatus anpassen ...", 0)
                    record = Nothing
                    ' Only four columns are loaded, matching those set on a new row.
                    If (zugriffUser.actDbInterface.loadRecord(record, "List_Values", "bc1c85cf-5f01-495b-beee-adb59e0eb666", "system_ID,system_idObject,IDList,name", "system_ID", dbFeldTyp.typText, True)) = False Then Exit Function
                    If record Is Nothing Then
                        record = New ClassDbRecord(True)
                        record.setValue("system_ID", "bc1c85cf-5f01-495b-beee-adb59e0eb666", True)
                        record.setValue("system_idObject", IDObjektListenEinträge, True)
                        record.setValue("IDList", "754756754756753", True)
                        record.setValue("name", "Dynamik", True)
                        If (zugriffUser.actDbInterface.update("List_Values", "system_ID", record, dbFeldTyp.typText, False)) = False Then Exit Function
                    End If
                End If
            End If

            If alteObjektversion < #9/4/2012# Then
                If isMasterBestand Then
                    fortschritt.update(0, "Listenansicht für Vermittler-Provisions-Definitionen anpassen ...", 0)
                    ' gültigVon and gültigBis go on both the form and the list view, each list
                    ' field after the field named in the fourth argument.
                    If (insertFormField(zugriffUser.actDbInterface, "356783770", "gültigVon", "Info", Nothing, True, True, PROTOKOLL_INFO)) = False Then Exit Function
                    If (insertListField(zugriffUser.actDbInterface, "356783770", "gültigVon", "FormelFeldBPGebundenAn", Nothing, True, True, PROTOKOLL_INFO)) = False Then Exit Function

                    If (insertFormField(zugriffUser.actDbInterface, "356783770", "gültigBis", "gültigVon", Nothing, True, True, PROTOKOLL_INFO)) = False Then Exit Function
                    If (insertListField(zugriffUser.actDbInterface, "356783770", "gültigBis", "gültigVon", Nothing, True, True, PROTOKOLL_INFO)) = False Then Exit Function
                End If
            End If

            If alteObjektversion < #9/5/2012# Then
                If isMasterBestand Then
                    fortschritt.update(0, "Maske für Agentur-Buchungen anpassen ...", 0)
                    ' SRBetrag leaves both the form and the list view of the agency booking
                    ' object.
                    If removeFormField(zugriffUser.actDbInterface, "c6603b4d-ee91-48fd-9c04-700c8a2b4151", "SRBetrag", False, True, PROTOKOLL_INFO) = False Then Exit Function
                    If removeListField(zugriffUser.actDbInterface, "c6603b4d-ee91-48fd-9c04-700c8a2b4151", "SRBetrag", False, True, PROTOKOLL_INFO) = False Then Exit Function
                End If
                ' This DELETE runs in every database. Only the form and list changes above need a
                ' master.
                sql = "DELETE Properties WHERE system_ID='a917b445-7159-429a-a78e-26e4099e3cbf'"
                If zugriffUser.actDbInterface.execute(sql, True, "", True) = False Then Exit Function
            End If

            ' Runs for every database and removes the Termintyp property from both objects.
            If alteObjektversion < #10/26/2012# Then
                fortschritt.update(0, "Eigenschaft für Aufgaben/Termine berichtigen ...", 0)
                sql = "DELETE Properties WHERE bound_on='Termintyp' AND IDObject IN ('-674684322','-674684323')"
                If zugriffUser.actDbInterface.execute(sql, True, "", True) = False Then Exit Function
            End If

            If (alteObjektversion < #10/29/2012#) Then
                fortschritt.update(0, "Doppelte Eigenschaft löschen ...", 0)
                sql = "DELETE Properties WHERE system_ID='335ac3e3-7a92-429d-b015-6fc67191251d'"
                If (zugriffUser.actDbInterface.execute(sql, True, "", True)) = False Then Exit Function
            End If

            If alteObjektversion < #11/6/2012# Then
                fortschritt.update(0, "Abfragen für Provisionsabrechnung anpassen ...", 0)
                plusVerzeichnis = datenPfad & "\Abfragen\System"
                dateiPfad = plusVerzeichnis & "\Provision-Kontrollliste.abf"
                If (existDatei(dateiPfad)) Then
                    ' The control-list query is deleted, and the user copy below is renamed rather
                    ' than deleted.
                    deleteFile(dateiPfad, False, False)
                End If
                dateiPfad = plusVerzeichnis & "\Provision-Kontrollliste_user.abf"
                If (existDatei(dateiPfad)) Then
                    ' Example: "...\Provision-Kontrollliste_user.abf" becomes
                    ' "...\Provision-Agentur-Forderungen_Buchungen_user.abf". The comparison
                    ' ignores case.
                    renameFile(dateiPfad, Replace(dateiPfad, "Kontrollliste", "Agentur-Forderungen_Buchungen", 1, -1, CompareMethod.Text), True)
                End If
            End If

            If (alteObjektversion < #11/7/2012#) Then
                If (isMasterBestand) Then
                    fortschritt.update(0, "Agentur-Definitionen anpassen ...", 0)
                    ' ZW is cleared for every definition of this object, not only for empty ones.
                    sql = "UPDATE Data_ProvisionDefinitionsAgencies SET ZW=null, " & getDefaultChangeInfo() & " WHERE system_idObject='" & IDObjektLaufendeCourtage & "'"
                    If (zugriffUser.actDbInterface.execute(sql, True, "", True)) = False Then Exit Function
                End If
            End If

            If (alteObjektversion < #11/12/2012#) Then
                If (isMasterBestand) Then
                    fortschritt.update(0, "Abgleich-Optionen für Provisionsdaten einstellen ...", 0)
                    wert = Nothing
                    ' Reads the no_replication flag of the commission object; it is copied to the
                    ' listed properties below.
                    If (zugriffUser.actDbInterface.dLookup("Objects", "no_replication", IDObjektAbschlussProvision, wert, True, "system_ID", dbFeldTyp.typText)) = False Then Exit Function
                    ' The eight property IDs are kept as a quoted, comma-separated string for the
                    ' IN list.
                    listeProvProps = "'9314756a-b765-477e-9959-420679cfd1d8','f0c26231-4024-418a-801e-502202af0760','6c5090a9-ed3d-4132-a483-e3a3d96ed949','189c9bc3-5fb0-4138-8072-ff7c4c5d0bb0','02c4d804-fa5f-4515-9293-99a3a05407ca','8ef41f60-56ce-4d97-82ea-f3f4a0d608f7','a84f7c00-8d5b-4c4f-8b27-3aef334035be','14cc4ed5-e4c7-4482-9792-c1f2e4f358be'"
                    ' objToSqlConst writes the looked-up flag as a yes/no SQL constant.
                    sql = "UPDATE Properties SET no_replication=" & objToSqlConst(wert, dbFeldTyp.typJaNein, True, "'") & "," & getDefaultChangeInfo() & " WHERE system_ID IN (" & listeProvProps & ")"
                    If (zugriffUser.actDbInterface.execute(sql, True, "", True)) = False Then Exit Function

                    fortschritt.update(0, "Agentur-Buchungen laden ...", 0)
                    ' Selects agency bookings whose VonZeitraum lies after BisZeitraum. Rows
                    ' missing either date are excluded.
                    selection = "system_delete_at IS NULL AND system_idObject='05862626-e4bb-41e2-9cfb-8bdd62a6744f' AND not VonZeitraum is null AND not BisZeitraum is null AND VonZeitraum>BisZeitraum"
                    ' Only the key and the two dates are loaded, which is all the swap needs.
                    recordList = zugriffUser.actDbInterface.loadRecords("Data_Buchungen", selection, "system_ID,VonZeitraum,BisZeitraum", "", 0)
                    If recordList Is Nothing Then Exit Function

                    fortschritt.setCount(recordList.Count)
                    ' count starts at 1, so the first progress text reads 1/N.
                    count = 1
                    For Each record In recordList
                        ' A False from the progress update ends the function. Rows swapped so far
                        ' stay swapped.
                        If (fortschritt.update(count, "Agentur-Buchung anpassen: " & count & "/" & recordList.Count, 0)) = False Then Exit Function
                        count += 1
                        ' Both dates are read as nullable, and the filter has already ruled out
                        ' empty ones.
                        vonZeitraum = DirectCast(record.getValue("VonZeitraum", True), Nullable(Of Date))
                        bisZeitraum = DirectCast(record.getValue("BisZeitraum", True), Nullable(Of Date))
                        ' Swaps the two dates, so a row running from a later to an earlier date
                        ' ends up with the earlier date first.
                        record.setValue("VonZeitraum", bisZeitraum, True)
                        record.setValue("BisZeitraum", vonZeitraum, True)
                        zugriffUser.actDbInterface.update("Data_Buchungen", "system_ID", record, dbFeldTyp.typText, False)
                    Next
                    ' Progress is reset after the loop, so later blocks start from an empty bar.
                    fortschritt.reset()
                End If
            End If

            If (alteObjektversion < #11/20/2012#) Then
                If (isMasterBestand) Then
                    fortschritt.update(0, "Option Provisionsabrechnung anpassen", 0)
                    ' The customer number from the licence goes to setOptionNeueProvision.
                    setOptionNeueProvision(zugriffUser.actDbInterface, lizenz.actKundennummer)
                End If
            End If

            If (alteObjektversion < #12/3/2012#) Then
                fortschritt.update(0, "Eigenschaft für Feld 'Erhöhungsbetrag' löschen ...", 0)
                ' Deletes one property by ID in every database.
                sql = "DELETE Properties WHERE system_ID='-598099219'"
                If (zugriffUser.actDbInterface.execute(sql, True, "", True)) = False Then Exit Function
            End If

            If (alteObjektversion < #1/10/2013#) Then
                If (isMasterBestand) Then
                    fortschritt.update(0, "Eigenschaften für Wagnisdaten anpassen ...", 0)
                    ' Applies to every relation property bound to IDVaterRisiko.
                    sql = "UPDATE properties SET show_in_brief_info=1 WHERE bound_on='IDVaterRisiko' AND show_as_relation=1"
                    If (zugriffUser.actDbInterface.execute(sql, True, "", True)) = False Then Exit Function
                End If
            End If

            If (alteObjektversion < #3/15/2013#) Then
                fortschritt.update(0, "Makro zur IBAN-Berechnung löschen ...", 0)

                ' The IBAN macro lives in the folder of object '-7'.
                dateiPfad = datenPfad & "\Makros\-7" & "\IBAN berechnen.abm"
                If existDatei(dateiPfad) Then
                    deleteFile(dateiPfad, True, True)
                End If
            End If

            ' Here the application check is part of the date condition.
            If alteObjektversion < #4/22/2013# And applDef.actIDApplikation = "16" Then
                If (isMasterBestand) Then
                    fortschritt.update(0, "Ablauf Alt einblenden ...", 0)
                    ' Shows one property again by clearing hidden.
                    sql = "UPDATE properties SET hidden=0 WHERE system_ID='-735290966'"
                    If (zugriffUser.actDbInterface.execute(sql, True, "", True)) = False Then Exit Function

                    ' Änderungsdatum is placed using the fifth argument, next to
                    ' NettoJahresbeitragAlt.
                    insertFormField(zugriffUser.actDbInterface, IDObjektVerträge, "Änderungsdatum", Nothing, "NettoJahresbeitragAlt", False, True, "")
                End If
            End If

            If (alteObjektversion < #5/2/2013#) Then
                If (isMasterBestand) Then
                    fortschritt.update(0, "Kontakte umbenennen...", 0)

                    ' Renames one object and two properties, each only while it still has the old
                    ' name.
                    sql = "UPDATE Objects SET name='Gesprächsnotizen' WHERE system_ID='1071501372' AND name='Kontakte'"
                    If (zugriffUser.actDbInterface.execute(sql, True, "", True)) = False Then Exit Function

                    sql = "UPDATE Properties SET name='FS-Behörde' WHERE system_ID='-1809910603' AND name='Behörde'"
                    If (zugriffUser.actDbInterface.execute(sql, True, "", True)) = False Then Exit Function

                    sql = "UPDATE Properties SET name='FS-Datum' WHERE system_ID='2141080580' AND name='Datum'"
                    If (zugriffUser.actDbInterface.execute(sql, True, "", True)) = False Then Exit Function
                End If
            End If

            If (alteObjektversion < #6/4/2013#) Then
                If isMasterBestand Then
                    fortschritt.update(0, "Bankverbindungen anpassen ...", 0)
                    ' Marks one property deleted, without change info.
                    sql = "UPDATE Properties SET system_delete_at=getDate() WHERE system_ID='A12647D8-34F3-4983-BB4E-B60B87732C2D'"
                    If (zugriffUser.actDbInterface.execute(sql, True, "", True)) = False Then Exit Function
                End If
            End If

            If (alteObjektversion < #8/2/2013#) Then
                If isMasterBestand Then
                    fortschritt.update(0, "Aufgaben/Termine anpassen ...", 0)
                    ' One property is kept out of the register, with change info.
                    sql = "UPDATE Properties SET notInRegister=1, " & getDefaultChangeInfo() & " WHERE system_ID='-1252732446'"
                    If (zugriffUser.actDbInterface.execute(sql, True, "", True)) = False Then Exit Function
                End If
            End If

            If (alteObjektversion < #8/12/2013#) Then
                If isMasterBestand Then
                    fortschritt.update(0, "Eigenschaft Risiko-Provisions-Definition anpassen ...", 0)
                    sql = "UPDATE Properties SET notInRegister=1, " & getDefaultChangeInfo() & " WHERE system_ID='1315487357'"
                    If (zugriffUser.actDbInterface.execute(sql, True, "", True)) = False Then Exit Function
                End If
            End If

            If (alteObjektversion < #8/21/2013#) Then
                If (isMasterBestand) Then
                    fortschritt.update(0, "Eigenschaft Objekt-Recht anpassen ...", 0)
                    ' One property is kept out of the register, spans three rows and hides its
                    ' name.
                    sql = "UPDATE Properties SET notInRegister=1, height_in_rows=3, hide_name=1," & getDefaultChangeInfo() & " WHERE system_ID='45888309'"
                    If (zugriffUser.actDbInterface.execute(sql, True, "", True)) = False Then Exit Function

                    If applDef.actIDApplikation = "16" Then
                        fortschritt.update(0, "Objekte anpassen ...", 0)
                        ' Two objects are excluded by ID from this change.
                        sql = "UPDATE Objects SET hide_derivation=0, " & getDefaultChangeInfo() & " WHERE IDApplication='16' AND basicIDObject='-1441388921' AND NOT system_ID IN ('b23de884-89a4-4e8f-8e06-3a6ad43bc70d','3515a707-979e-455b-9512-9ddf2993e58e')"
                        If (zugriffUser.actDbInterface.execute(sql, True, "", True)) = False Then Exit Function
                    End If
                End If
            End If

            If (alteObjektversion < #8/26/2013#) Then
                If (isMasterBestand) Then
                    fortschritt.update(0, "Objekte anpassen ...", 0)
                    ' Three objects get the same base object.
                    sql = "UPDATE Objects SET basicIDObject='0593aa25-ee00-4723-af56-e2205b88c4e7', " & getDefaultChangeInfo() & " WHERE system_ID IN ('154fb982-9654-43a8-8180-ddb2c7e676d3','716218ff-fd13-4f63-81a2-73d46ade339b','01d0c5d8-4daa-47b3-9067-4fe15139f55b')"
                    If (zugriffUser.actDbInterface.execute(sql, True, "", True)) = False Then Exit Function
                End If
            End If

            If (alteObjektversion < #8/26/2013#) Then
                If (isMasterBestand) Then
                    fortschritt.update(0, "Eigenschaften anpassen ...", 0)
                    ' Two properties are shown as relations.
                    sql = "UPDATE Properties SET show_as_relation=1, " & getDefaultChangeInfo() & " WHERE system_ID IN ('011b6292-11bf-4f24-b2a1-1c26fd1f98e3','70c42442-db9b-43ad-b839-eb3fbdba2ead')"
                    If (zugriffUser.actDbInterface.execute(sql, True, "", True)) = False Then Exit Function
                End If
            End If

            If (alteObjektversion < #8/29/2013#) Then
                If (isMasterBestand) Then
                    fortschritt.update(0, "Eigenschaften anpassen ...", 0)
                    ' One property is excluded from replication.
                    sql = "UPDATE Properties SET no_replication=1, " & getDefaultChangeInfo() & " WHERE system_ID='8324653862735425'"
                    If (zugriffUser.actDbInterface.execute(sql, True, "", True)) = False Then Exit Function

                    fortschritt.update(0, "Eigenschaft Notizen für Kommunikationsdaten anpassen ...", 0)
                    sql = "UPDATE Properties SET notInRegister=1, " & getDefaultChangeInfo() & " WHERE system_ID='8ac9fc61-81f0-421b-be52-088fda9a9c0d'"
                    If (zugriffUser.actDbInterface.execute(sql, True, "", True)) = False Then Exit Function
                End If
            End If

            If (alteObjektversion < #9/9/2013#) Then
                If (isMasterBestand) Then
                    fortschritt.update(0, "Auto-Wert für Kundennummer anlegen ...", 0)
                    record = Nothing
                    ' Creates the customer-number counter starting at 1, only when it is missing;
                    ' an existing counter keeps its next number.
                    If (zugriffUser.actDbInterface.loadRecord(record, "auto_values", "kundennummer", "*", "system_ID", dbFeldTyp.typText, True)) = False Then Exit Function
                    If record Is Nothing Then
                        record = New ClassDbRecord(True)
                        record.setValue("system_ID", "kundennummer", True)
                        record.setValue("system_idObject", IDObjektAutoValues, True)
                        ' next_number starts at 1.
                        record.setValue("next_number", 1, True)
                        If (zugriffUser.actDbInterface.update("auto_values", "system_ID", record, dbFeldTyp.typText, False)) = False Then Exit Function
                    End If
                End If
            End If

            If (alteObjektversion < #9/16/2013#) Then
                If (isMasterBestand) Then
                    fortschritt.update(0, "Eigenschaft Notizen für Kommunikationsdaten anpassen ...", 0)
                    ' Four properties are kept out of the register. Vorgang is then added to the
                    ' agency booking form.
                    sql = "UPDATE Properties SET notInRegister=1, " & getDefaultChangeInfo() & " WHERE system_ID IN ('a85c9ea1-9bb6-4657-8ead-84879b31126c','a85c9ea1-9bb6-4657-8ead-84879b31126b','a85c9ea1-9bb6-4657-8ead-84879b31126d','70ec35cf-c3aa-4f15-8718-b7ffc528ede1')"
                    If (zugriffUser.actDbInterface.execute(sql, True, "", True)) = False Then Exit Function

                    If insertFormField(zugriffUser.actDbInterface, "c6603b4d-ee91-48fd-9c04-700c8a2b4151", "Vorgang", Nothing, Nothing, False, True, PROTOKOLL_INFO) = False Then Exit Function
                End If
            End If

            If (alteObjektversion < #10/14/2013#) Then
                If (isMasterBestand) Then
                    fortschritt.update(0, "Objekt 'Berufsunfähigkeit' anpassen ...", 0)
                    ' hide_derivation and parent_field are set together on one object.
                    sql = "UPDATE Objects SET hide_derivation=0, parent_field='IDVertrag', " & getDefaultChangeInfo() & " WHERE system_ID='-1434856066'"
                    If (zugriffUser.actDbInterface.execute(sql, True, "", True)) = False Then Exit Function
                End If
            End If

            If (alteObjektversion < #12/9/2013#) Then
                If (isMasterBestand) Then
                    fortschritt.update(0, "Objekt 'Gesellschaften/Vertriebspartner' anpassen ...", 0)
                    ' GläubigerID goes after Kundennummer on object '-61'.
                    If insertFormField(zugriffUser.actDbInterface, "-61", "GläubigerID", "Kundennummer", Nothing, False, True, PROTOKOLL_INFO) = False Then Exit Function
                End If
            End If

            If (alteObjektversion < #12/17/2013#) Then
                If (isMasterBestand) Then
                    fortschritt.update(0, "Objekt 'Bankverbindungen' anpassen ...", 0)
                    ' Removing before inserting moves the field, so BIC ends up after BLZ and IBAN
                    ' after Kontonummer.
                    If removeFormField(zugriffUser.actDbInterface, IDObjektBankverbindungen, "BIC", False, False, "") = False Then Exit Function
                    If insertFormField(zugriffUser.actDbInterface, IDObjektBankverbindungen, "BIC", "BLZ", Nothing, False, True, PROTOKOLL_INFO) = False Then Exit Function
                    If removeFormField(zugriffUser.actDbInterface, IDObjektBankverbindungen, "IBAN", False, False, "") = False Then Exit Function
                    If insertFormField(zugriffUser.actDbInterface, IDObjektBankverbindungen, "IBAN", "Kontonummer", Nothing, False, True, PROTOKOLL_INFO) = False Then Exit Function
                End If
            End If

            ' Reached only when every applicable historical block completed.
            Return True
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Function
#End Region

End Module
