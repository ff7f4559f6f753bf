' Copies database content from one data folder or database into another. copyData is the top
' entry. It can first copy the mask definitions, then inserts or refreshes the current user in
' users_groups, copies the Preferences table, can reset the backup option, and finally copies the
' tables of the chosen objects. copyTabelle streams source rows and passes each one to copyRecord.
' copyRecord loads the target row by key, creates it or overwrites it, fills it through
' copyRecordX and writes it back. The definition copies delete the matching target rows, then
' reload them from the source using only the columns both databases share. Option Compare Text
' makes every "=" and "<>" string comparison here case-insensitive, including column-name
' matching.
Option Compare Text

Imports System.Windows
Imports elteTra

Public Module ModulCopy

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Kopiert die Datensätze einer Tabelle von einer Datenbank in eine andere
    ''' </summary>
    Public Function copyTabelle(ByVal info As String,
                                ByVal dbVon As ClassDatenbank,
                                ByVal dbNach As ClassDatenbank,
                                ByVal tabelle As String,
                                ByVal IDFeld As String,
                                ByVal IDFeldtyp As dbFeldTyp,
                                ByVal flagLöschen As Boolean,
                                ByVal flagÜberschreiben As Boolean,
                                ByVal sel As String,
                                ByVal fortschritt As ClassFortschritt,
                                ByVal autoAbgleichDeaktivieren As Boolean,
                                Optional ByVal checkExistiertFeld As Boolean = False) As Boolean

        ' Number of rows read so far; it is only used for the progress display.
        Dim anz As Integer
        Dim recordVon As ClassDbRecord = Nothing
        Dim erg As Boolean = False
        Dim sql As String
        Dim IDKey As Object
        Dim info1 As String
        Dim anzGew As Integer
        Dim recordStreamer As ClassRecordStreamer
        ' Stays Nothing unless checkExistiertFeld is set, and Nothing means rows are written with
        ' all of their source columns.
        Dim collNichtKopierenFelder As Collection = Nothing

        Try
            ' alle Daten löschen
            If flagLöschen Then
                ' The two branches build different DELETE forms: without FROM and asterisk when
                ' isSql is true, and as "DELETE * FROM" otherwise.
                If dbNach.isSql Then
                    sql = "DELETE " & tabelle
                Else
                    sql = "DELETE * FROM " & tabelle
                End If
                ' The same sel that later limits which rows are streamed also limits the delete,
                ' so only that subset is replaced; an empty sel empties the whole target table.
                If sel <> "" Then
                    sql = sql & " WHERE " & sel
                End If
                info1 = tabelle & " löschen ..."
                If Not fortschritt Is Nothing Then
                    ' When update returns False the user has cancelled, and the function leaves
                    ' with False before anything is deleted.
                    If Not fortschritt.update(0, info1, 0) Then GoTo ExitSub
                End If

                ' If the delete fails, nothing is copied and the result is False.
                If Not dbNach.execute(sql, True, "", True) Then GoTo ExitSub
            End If

            ' Collects source columns that the target table lacks, e.g. source A,B,C and target
            ' A,C gives B, which is then stripped from every row before writing.
            If checkExistiertFeld Then
                collNichtKopierenFelder = New Collection
                Dim felderVon As ClassDbRecordList = dbVon.getTabellenFelder(tabelle)
                ' If either column list cannot be read, the copy aborts with False.
                If felderVon Is Nothing Then GoTo ExitSub
                Dim felderNach As ClassDbRecordList = dbNach.getTabellenFelder(tabelle)
                If felderNach Is Nothing Then GoTo ExitSub
                Dim feldName As String
                For Each record As ClassDbRecord In felderVon
                    feldName = nzStr(record.getValue("COLUMN_NAME"))
                    If Not enthältFeld(felderNach, feldName) Then
                        collNichtKopierenFelder.Add(feldName)
                    End If
                Next
            End If

            ' alle Daten kopieren
            If info = "" Then
                info = "Datensätze"
            End If
            info1 = info & " laden ..."
            If Not fortschritt Is Nothing Then
                If Not fortschritt.update(0, info1, 0) Then GoTo ExitSub
            End If

            ' Streams the rows of the source table that match sel, with all columns, ordered or
            ' keyed by IDFeld of the given type.
            recordStreamer = New ClassRecordStreamer(dbVon, tabelle, sel, "*", IDFeld, IDFeldtyp, 500, 0)
            ' The total row count is read up front so progress can show e.g. "Datensätze: 3/10".
            anzGew = recordStreamer.count
            If Not fortschritt Is Nothing Then
                info1 = info & " kopieren ..."
                fortschritt.update(0, info1, 0)
                fortschritt.setCount(anzGew)
            End If
            Do
                ' The streamer gives three outcomes: an error leaves with False, end of data ends
                ' the loop normally, and anything else means recordVon holds the next row.
                Select Case recordStreamer.nextRecord(recordVon)
                    Case ClassRecordStreamer.ergNext.ergError
                        GoTo ExitSub
                    Case ClassRecordStreamer.ergNext.ergEof
                        Exit Do
                    Case Else
                        anz = anz + 1
                        If Not fortschritt Is Nothing Then
                            If Not fortschritt.update(anz, info & ": " & CStr(anz) & "/" & CStr(anzGew)) Then
                                GoTo ExitSub
                            End If
                        End If
                        ' nicht vorhandene Felder werden herausgefiltert
                        If Not collNichtKopierenFelder Is Nothing Then
                            Dim key As String
                            ' Filtering runs on each row because each streamed record carries its
                            ' own field set.
                            For Each key In collNichtKopierenFelder
                                If recordVon.existFeld(key) Then
                                    recordVon.removeFeld(key)
                                End If
                            Next
                        End If
                        ' The key value is read from the source row and used to find or create the
                        ' matching target row.
                        IDKey = recordVon.getValue(IDFeld)
                        ' A single failed row does not end the copy on its own; the user is asked,
                        ' Yes (the default) goes on with the next row and No aborts with False.
                        If Not copyRecord(recordVon, IDFeld, IDFeldtyp, IDKey, "*", tabelle, dbNach, flagÜberschreiben, autoAbgleichDeaktivieren) Then
                            If aBMsgBoxX("Der Datensatz konnte nicht kopiert werden. Fortfahren?", MessageBoxButton.YesNo, MessageBoxResult.Yes) = MessageBoxResult.No Then
                                GoTo ExitSub
                            End If
                        End If
                End Select
            Loop

            ' The progress display is reset only after a complete pass; on abort it keeps its last
            ' state.
            If Not fortschritt Is Nothing Then fortschritt.reset()
            erg = True

        Catch ex As Exception
            ' Exceptions are shown and swallowed, so callers only see the False result.
            showError(ex)
        End Try

' Every GoTo lands here with erg still False; only a finished loop sets it to True.
ExitSub:

        Return erg

    End Function

    ''' <summary>
    ''' Scans the column list linearly for a COLUMN_NAME equal to the given name,
    ''' case-insensitively, and returns False on no match or on an exception.
    ''' </summary>
    Private Function enthältFeld(ByVal felder As ClassDbRecordList, ByVal gebundenAn As String) As Boolean
        Dim erg As Boolean = False

        Try
            For Each record As ClassDbRecord In felder
                If nzStr(record.getValue("COLUMN_NAME")) = gebundenAn Then
                    erg = True
                    Exit For
                End If
            Next
        Catch ex As Exception
            showError(ex)
        End Try

ExitSub:

        Return erg

    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Kopiert einen Datensatz von einer Datenbank in eine andere
    ''' </summary>
    Public Function copyRecord(ByVal recordVon As ClassDbRecord,
                               ByVal keyFeld As String,
                               ByVal keyTyp As dbFeldTyp,
                               ByVal keyWert As Object,
                               ByVal felder As String,
                               ByVal tabelle As String,
                               ByVal dbInterfaceNach As ClassDatenbank,
                               ByVal flagÜberschreiben As Boolean,
                               ByVal autoAbgleichDeaktivieren As Boolean) As Boolean
        Dim erg As Boolean = False
        Dim recordNach As ClassDbRecord = Nothing
        Dim sel As String

        Try
            ' Builds the key condition, then loads the target row with only the columns in felder;
            ' a load failure aborts, while a missing row leaves recordNach as Nothing.
            sel = getFeldSelektion(keyFeld, keyTyp, keyWert)
            If Not dbInterfaceNach.loadRecordSel(recordNach, tabelle, sel, felder) Then GoTo ExitSub
            ' Three cases follow. With no target row, a new record carrying the key is created and
            ' inserted. With an existing row and overwrite set, that row is updated. With an
            ' existing row and no overwrite, the row is skipped, yet the call still returns True.
            If recordNach Is Nothing Then
                recordNach = New ClassDbRecord(True)
                recordNach.setValue(keyFeld, keyWert)
            ElseIf Not flagÜberschreiben Then
                recordNach = Nothing
            End If
            If Not recordNach Is Nothing Then
                ' Source values are laid over the target record; target fields that the source
                ' lacks keep their loaded values.
                If Not copyRecordX(recordVon, recordNach) Then GoTo ExitSub
                ' This runs after copyRecordX so that these two markers win over any same-named
                ' values from the source: the status is set to keineAktion and the source key is
                ' stored as the import destination ID.
                If autoAbgleichDeaktivieren Then
                    recordNach.setValue("system_ImportStatus", nzInt(typImportStatus.keineAktion), False)
                    recordNach.setValue("system_ImportDestID", recordVon.getValue(keyFeld), False)
                End If
                ' Writes the record back using the same key field and key type that located it.
                If Not dbInterfaceNach.update(tabelle, keyFeld, recordNach, keyTyp, False) Then GoTo ExitSub
            End If
            erg = True

        Catch ex As Exception
            showError(ex)
        End Try

ExitSub:

        Return erg

    End Function

    ''' <summary>
    ''' Copies every field of the source record onto the target under the field's bound name
    ''' (actGebundenAn) and returns True unless an exception occurs.
    ''' </summary>
    Public Function copyRecordX(ByVal recordVon As ClassDbRecord, ByVal recordNach As ClassDbRecord) As Boolean
        Dim erg As Boolean = False
        Dim feldInfo As ClassDbFeld
        Dim wert As Object

        Try
            For Each feldInfo In recordVon.actFelder.Values
                wert = feldInfo.actWert
                recordNach.setValue(feldInfo.actGebundenAn, wert)
            Next
            erg = True
        Catch ex As Exception
            showError(ex)
        End Try

ExitSub:

        Return erg

    End Function


    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Kopiert die Daten der angegebenen Objekte vom einen in einen anderen Datenordner
    ''' </summary>
    Public Function copyData(ByVal vonDatenordnerBenutzer As ClassDatenordnerBenutzerServer,
                             ByVal nachZugriff As ClassDatenordnerZugriffServer,
                             ByVal benutzer As ClassBenutzer,
                             ByVal resetBackup As Boolean,
                             ByVal copyObjectsData As Collection,
                             ByVal fortschritt As ClassFortschritt,
                             ByVal inklMasken As Boolean) As Boolean

        Dim erg As Boolean = False
        Dim objektName As String
        Dim objektDefinition As ClassObjektDefinition
        Dim maskenDef As ClassMasken
        Dim dbInterfaceVon As ClassDatenbank
        Dim dbInterfaceNach As ClassDatenbank
        Dim sel As String
        Dim recordBenutzerNach As ClassDbRecord = Nothing

        Try
            ' Source data access comes from the source user's data folder; the target access is
            ' passed in directly.
            Dim vonZugriff As ClassDatenordnerZugriffServer = vonDatenordnerBenutzer.actDatenordnerZugriffServer

            ' Maskendefinitionen kopieren
            If inklMasken Then
                ' Mask definitions are copied before any data, with auto-sync markers set on every
                ' copied definition row.
                If Not copyMaskenDefinitionen(vonZugriff, nachZugriff, True, fortschritt) Then
                    GoTo ExitFunction
                End If
            End If

            dbInterfaceVon = vonZugriff.actDbInterface
            dbInterfaceNach = nachZugriff.actDbInterface

            ' Benutzer
            If Not fortschritt.update(0, "Benutzer einfügen ...") Then
                GoTo ExitFunction
            End If
            ' The user row is written only if a user is given, that user is not a developer, an
            ' object list is given, and neither user object constant is in that list.
            If Not benutzer Is Nothing AndAlso
               Not benutzer.actIsEntwickler AndAlso
               Not copyObjectsData Is Nothing AndAlso
               Not (copyObjectsData.Contains(ModulObjTypConst.IDObjektBenutzer) Or copyObjectsData.Contains(ModulObjTypConst.IDObjektGruppenBenutzer)) Then
                ' Single quotes in the ID are doubled so the value fits inside the SQL string
                ' literal.
                sel = "system_ID='" & Replace(benutzer.actID, "'", "''") & "'"
                If Not dbInterfaceNach.loadRecordSel(recordBenutzerNach, "users_groups", sel, "*") Then GoTo ExitFunction
                ' If the user does not exist in the target, a new record keyed by the user's ID is
                ' created; otherwise the existing row is refreshed.
                If recordBenutzerNach Is Nothing Then
                    recordBenutzerNach = New ClassDbRecord(True)
                    recordBenutzerNach.setValue("system_ID", benutzer.actID)
                End If
                recordBenutzerNach.setValue("system_idObject", ModulObjTypConst.IDObjektBenutzer)
                recordBenutzerNach.setValue("name", benutzer.actBenutzerName)
                recordBenutzerNach.setValue("password", konvertString(benutzer.actKennwort))
                recordBenutzerNach.setValue("IDparent_user_group", benutzer.actIDGruppe)
                recordBenutzerNach.setValue("IDMitarbeiter", benutzer.actIDMitarbeiter)

                ' These are the same import markers copyRecord sets when auto-sync is disabled;
                ' here both the source and destination IDs are the user's own ID.
                recordBenutzerNach.setValue("system_ImportDestID", benutzer.actID)
                recordBenutzerNach.setValue("system_ImportStatus", typImportStatus.keineAktion)
                If Not dbInterfaceNach.update("users_groups", "system_ID", recordBenutzerNach, dbFeldTyp.typText) Then
                    GoTo ExitFunction
                End If
            End If

            ' den Datenbankinhalt der PREFERENCES kopieren
            If Not fortschritt.update(0, "Einstellungen kopieren ...") Then
                GoTo ExitFunction
            End If
            ' Preferences are copied without a prior delete, with overwrite on, without a
            ' selection or progress, and without import markers, keyed on the text column ID.
            If Not copyTabelle("Einstellungen",
                               dbInterfaceVon,
                               dbInterfaceNach,
                               "Preferences",
                               "ID",
                               dbFeldTyp.typText,
                               False,
                               True, "",
                               Nothing,
                               False) Then
                GoTo ExitFunction
            End If
            If resetBackup Then
                ' The backup reset writes False into the target's Backup/Active option through an
                ' options object bound to the target access.
                Dim neueOptions As New ClassDbOptions(nachZugriff, "")
                neueOptions.setOption("Backup", "Active", dbFeldTyp.typJaNein, False)
            End If

            ' Object definitions are resolved from the target's masks, which already hold the
            ' copied definitions when inklMasken is set.
            maskenDef = New ClassMasken(nachZugriff)

            ' den Datenbankinhalt der angegebenen Objekte kopieren
            If Not copyObjectsData Is Nothing Then
                If Not fortschritt.update(0, "Objekt-Daten kopieren ...") Then
                    GoTo ExitFunction
                End If
                For Each objektName In copyObjectsData
                    ' An object name without a definition ends the whole copy with False.
                    objektDefinition = maskenDef.getObjektDefinition(objektName, True, "")
                    If objektDefinition Is Nothing Then
                        GoTo ExitFunction
                    End If
                    ' The selection comes from the source user's rights (only active rows, open
                    ' right, check and filter). It first deletes the matching target rows, then
                    ' drives which source rows are copied without overwrite.
                    sel = vonDatenordnerBenutzer.getObjektSelektionx(objektDefinition, deleteAuswahl.nurAktive, typRechtAktion.öffnen, typCheckRecht.checkAndFilter, False)
                    If Not copyTabelle(objektDefinition.actBezeichnung,
                                       dbInterfaceVon,
                                       dbInterfaceNach,
                                       objektDefinition.actTableName,
                                       "system_ID",
                                       dbFeldTyp.typText,
                                       True, False, sel, fortschritt, True) Then
                        GoTo ExitFunction
                    End If
                Next
            End If

            erg = True

        Catch ex As Exception
            showError(ex)
        End Try

ExitFunction:

        ' The result is returned by assigning to the function name; erg stays False on any jump to
        ' the label.
        copyData = erg

    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Kopiert die Objekt-, Eigenschafts-, Listen- und Masken-Definitionen von einem Datenordner zum anderen
    ''' </summary>
    Public Function copyMaskenDefinitionen(ByVal quellZugriff As ClassDatenordnerZugriffServer,
                                           ByVal zielZugriff As ClassDatenordnerZugriffServer,
                                           ByVal autoAbgleichDeaktivieren As Boolean,
                                           ByVal fortschritt As ClassFortschritt) As Boolean

        ' Objects, each with its properties, are copied first, then lists, each with its entries;
        ' the first failing step ends the call with False.
        Dim erg As Boolean = False

        Try
            ' Objekte kopieren
            If Not copyObjektDefinitionen(quellZugriff, zielZugriff, autoAbgleichDeaktivieren, fortschritt) Then GoTo ExitFunction

            ' Listen kopieren
            If Not copyListen(quellZugriff, zielZugriff, autoAbgleichDeaktivieren, fortschritt) Then GoTo ExitFunction

            erg = True

        Catch ex As Exception
            showError(ex)
        End Try

ExitFunction:

        Return erg

    End Function

    Private Function copyObjektDefinitionen(ByVal quellZugriff As ClassDatenordnerZugriffServer,
                                            ByVal zielZugriff As ClassDatenordnerZugriffServer,
                                            ByVal autoAbgleichDeaktivieren As Boolean,
                                            ByVal fortschritt As ClassFortschritt) As Boolean
        Dim erg As Boolean = False
        Dim recordsObjektXX As ClassDbRecordList
        Dim recordObjekt As ClassDbRecord
        Dim sel As String
        Dim anz As Integer = 0
        Dim anzGew As Integer
        Dim IDObjekt As String
        Dim objektName As String
        Dim felderListe As String

        Try
            ' die alten Daten löschen
            If Not fortschritt Is Nothing Then
                If Not fortschritt.update(0, "Objekte laden ...") Then GoTo ExitFunction
            End If
            ' The same selection (listed applications, not soft-deleted, current version) is used
            ' to delete in the target and to load from the source, so the target set is replaced
            ' as a whole.
            sel = "IDApplication IN (" & quellZugriff.actApplDef.actApplListe &
                  ") AND system_delete_at IS NULL AND " &
                  getVersionsSelektion()
            zielZugriff.actDbInterface.execute("DELETE Objects WHERE " & sel, True, "", True)

            ' den neuen Inhalt kopieren
            felderListe = getZielDbFelder(quellZugriff, zielZugriff, "Objects")
            ' Objects are loaded sorted by name, which sets the order of the progress messages.
            recordsObjektXX = quellZugriff.actDbInterface.loadRecords("Objects", sel, felderListe, "name")
            If recordsObjektXX Is Nothing Then GoTo ExitFunction
            anzGew = recordsObjektXX.Count
            If Not fortschritt Is Nothing Then
                fortschritt.setCount(anzGew)
            End If
            For Each recordObjekt In recordsObjektXX
                IDObjekt = nzStr(recordObjekt.getValue("system_ID"))
                objektName = nzStr(recordObjekt.getValue("name"))
                anz = anz + 1
                If Not fortschritt Is Nothing Then
                    ' The progress text shows the counter, the total and the object name, e.g.
                    ' "Objekte kopieren: 2/5 (name)"; a False return cancels.
                    If Not fortschritt.update(anz, "Objekte kopieren: " & anz & "/" & anzGew & " (" & objektName & ")") Then
                        GoTo ExitFunction
                    End If
                End If
                ' Definitions are always copied with overwrite on.
                If Not copyRecord(recordObjekt, "system_ID", dbFeldTyp.typText, IDObjekt, felderListe, "Objects", zielZugriff.actDbInterface, True, autoAbgleichDeaktivieren) Then
                    ' A failed object copy shows a message and aborts the whole definition copy.
                    aBMsgBox("Die Objekt-Definition für '{Info1}' konnte nicht kopiert werden.")
                    GoTo ExitFunction
                End If
                ' Each object's properties are replaced right after the object row itself.
                If Not copyEigenschaften(quellZugriff, zielZugriff, IDObjekt, objektName, autoAbgleichDeaktivieren) Then GoTo ExitFunction
            Next

            erg = True

        Catch ex As Exception
            showError(ex)
        End Try

ExitFunction:

        Return erg

    End Function

    Private Function getZielDbFelder(ByVal quellZugriff As ClassDatenordnerZugriffServer,
                                     ByVal zielZugriff As ClassDatenordnerZugriffServer,
                                     ByVal tabelle As String) As String
        Dim erg As String = ""
        Dim dbFelderQuelle As ClassDbRecordList
        Dim dbFelderZiel As ClassDbRecordList
        Dim felderListe As String = ""
        Dim record As ClassDbRecord
        Dim i As Integer
        Dim gefunden As Boolean
        Dim feldName As String

        Try
            ' die Objekt-Felder abgleichen (sollte idealerweise sowieso gleich sein)
            dbFelderQuelle = quellZugriff.actDbInterface.getTabellenFelder(tabelle)
            dbFelderZiel = zielZugriff.actDbInterface.getTabellenFelder(tabelle)

            ' Walks the target columns from last to first (1-based) and keeps those also found in
            ' the source, case-insensitively; e.g. target A,B,C and source A,C,D give "[C],[A]".
            For i = dbFelderZiel.Count To 1 Step -1
                record = dbFelderZiel.getRecord(i)
                feldName = nzStr(record.getValue("COLUMN_NAME"))
                gefunden = False
                For Each recordQuelle As ClassDbRecord In dbFelderQuelle
                    If nzStr(recordQuelle.getValue("COLUMN_NAME")) = feldName Then
                        gefunden = True
                        Exit For
                    End If
                Next
                If gefunden Then
                    If felderListe <> "" Then
                        felderListe = felderListe & ","
                    End If
                    ' Square brackets quote each column name so it can be used in a column list.
                    felderListe = felderListe & "[" & feldName & "]"
                End If
            Next
            erg = felderListe

        Catch ex As Exception
            showError(ex)
        End Try

ExitSub:

        getZielDbFelder = erg

    End Function
    Private Function copyEigenschaften(ByVal quellZugriff As ClassDatenordnerZugriffServer,
                                       ByVal zielZugriff As ClassDatenordnerZugriffServer,
                                       ByVal IDObjekt As String, ByVal objektName As String,
                                       ByVal autoAbgleichDeaktivieren As Boolean) As Boolean
        Dim erg As Boolean = False
        Dim recordsEigenschaft As ClassDbRecordList
        Dim recordEigenschaft As ClassDbRecord
        Dim sel As String
        Dim felderListe As String

        Try
            ' die alten Daten löschen
            sel = "(IDapplication IS NULL OR IDApplication IN (" & quellZugriff.actApplDef.actApplListe & "))" &
                  " AND IDObject='" & Replace(IDObjekt, "'", "''") & "' AND system_delete_at IS NULL And " & getVersionsSelektion()
            zielZugriff.actDbInterface.execute("DELETE Properties WHERE " & sel, True, "", True)

            ' den neuen Inhalt kopieren
            felderListe = getZielDbFelder(quellZugriff, zielZugriff, "Properties")
            ' Properties are loaded without a sort order, using the shared column list.
            recordsEigenschaft = quellZugriff.actDbInterface.loadRecords("Properties", sel, felderListe)
            If recordsEigenschaft Is Nothing Then GoTo ExitFunction
            For Each recordEigenschaft In recordsEigenschaft
                ' The bound name is read only for the failure message.
                Dim gebundenAn As String = nzStr(recordEigenschaft.getValue("bound_on"))

                ' The key value is passed as read from the record, without string conversion.
                If Not copyRecord(recordEigenschaft, "system_ID", dbFeldTyp.typText, recordEigenschaft.getValue("system_ID"), felderListe, "Properties", zielZugriff.actDbInterface, True, autoAbgleichDeaktivieren) Then
                    aBMsgBox("Die Eigenschafts-Definition für '{Info1}' vom Objekt '{Info2}' konnte nicht kopiert werden.", gebundenAn, objektName)
                    GoTo ExitFunction
                End If
            Next

            erg = True

        Catch ex As Exception
            showError(ex)
        End Try

ExitFunction:

        Return erg

    End Function

    Private Function copyListen(ByVal quellZugriff As ClassDatenordnerZugriffServer,
                                ByVal zielZugriff As ClassDatenordnerZugriffServer,
                                ByVal autoAbgleichDeaktivieren As Boolean,
                                ByVal fortschritt As ClassFortschritt) As Boolean
        Dim erg As Boolean = False
        Dim recordsListeXX As ClassDbRecordList
        Dim recordListe As ClassDbRecord
        Dim sel As String
        Dim anz As Integer = 0
        Dim anzGew As Integer
        Dim IDList As String
        Dim listenName As String
        Dim felderListe As String

        Try
            ' die alten Daten löschen
            If Not fortschritt Is Nothing Then
                If Not fortschritt.update(0, "Listen laden ...") Then GoTo ExitFunction
            End If
            ' Only rows with encoded=0 are replaced; unlike objects and properties, lists and
            ' their entries have no version condition.
            sel = "(IDapplication IS NULL OR IDApplication IN (" & quellZugriff.actApplDef.actApplListe & ")) AND encoded=0 AND system_delete_at IS NULL"
            zielZugriff.actDbInterface.execute("DELETE Lists WHERE " & sel, True, "", True)

            ' den neuen Inhalt kopieren
            felderListe = getZielDbFelder(quellZugriff, zielZugriff, "Lists")
            recordsListeXX = quellZugriff.actDbInterface.loadRecords("Lists", sel, felderListe, "name")
            If recordsListeXX Is Nothing Then GoTo ExitFunction
            anzGew = recordsListeXX.Count
            If Not fortschritt Is Nothing Then
                fortschritt.setCount(anzGew)
            End If
            For Each recordListe In recordsListeXX
                IDList = nzStr(recordListe.getValue("system_ID"))
                listenName = nzStr(recordListe.getValue("name"))
                If Not fortschritt Is Nothing Then
                    ' The counter only advances when progress is shown, because it serves the
                    ' display alone.
                    anz = anz + 1

                    If Not fortschritt.update(anz, "Listen kopieren: " & anz & "/" & anzGew & " (" & listenName & ")") Then
                        GoTo ExitFunction
                    End If
                End If
                If Not copyRecord(recordListe, "system_ID", dbFeldTyp.typText, IDList, felderListe, "Lists", zielZugriff.actDbInterface, True, autoAbgleichDeaktivieren) Then
                    aBMsgBox("Die Liste '{Info1}' konnte nicht kopiert werden.")
                    GoTo ExitFunction
                End If
                ' The entries of each list are replaced right after the list row.
                If Not copyListenEinträge(quellZugriff, zielZugriff, IDList, listenName, autoAbgleichDeaktivieren) Then GoTo ExitFunction
            Next

            erg = True

        Catch ex As Exception
            showError(ex)
        End Try

ExitFunction:

        Return erg

    End Function

    Private Function copyListenEinträge(ByVal quellZugriff As ClassDatenordnerZugriffServer,
                                        ByVal zielZugriff As ClassDatenordnerZugriffServer,
                                        ByVal IDList As String, ByVal listenName As String,
                                        ByVal autoAbgleichDeaktivieren As Boolean) As Boolean
        Dim erg As Boolean = False
        Dim recordsListeWerte As ClassDbRecordList
        Dim recordListeWert As ClassDbRecord
        Dim sel As String
        Dim felderListe As String

        Try
            ' die alten Daten löschen
            sel = "(IDapplication IS NULL OR IDApplication IN (" & quellZugriff.actApplDef.actApplListe &
                  "))" & " AND IDList='" & Replace(IDList, "'", "''") & "' AND system_delete_at IS NULL"
            zielZugriff.actDbInterface.execute("DELETE List_Values WHERE " & sel, True, "", True)

            ' den neuen Inhalt kopieren
            felderListe = getZielDbFelder(quellZugriff, zielZugriff, "List_Values")
            recordsListeWerte = quellZugriff.actDbInterface.loadRecords("List_Values", sel, felderListe)
            If recordsListeWerte Is Nothing Then GoTo ExitFunction
            For Each recordListeWert In recordsListeWerte
                Dim listenEintrag As String = nzStr(recordListeWert.getValue("name"))

                ' A failed entry shows a message and aborts, which also ends copyListen and the
                ' whole definition copy.
                If Not copyRecord(recordListeWert, "system_ID", dbFeldTyp.typText, recordListeWert.getValue("system_ID"), felderListe, "List_Values", zielZugriff.actDbInterface, True, autoAbgleichDeaktivieren) Then
                    aBMsgBox("Der Listeneintrag '{Info1}' der Liste '{Info2}' konnte nicht kopiert werden.")
                    GoTo ExitFunction
                End If
            Next

            erg = True

        Catch ex As Exception
            showError(ex)
        End Try

ExitFunction:

        Return erg

    End Function

End Module
