Option Compare Text

Imports elteTra
Imports elteTra.ModulMeldung
Imports elteTra.ModulDatei
Imports elteTra.ModulSql
Imports elteTra.ModulDatentypenSystem

''' <summary>
''' Import/Export von Objektdaten
''' </summary>
Public Module ModulObjektImportExport
    Private Const actFeldAnzahl As String = "Property_Count"
    Private Const actAnzahlListeneinträge As String = "ListValues_Count"
    Private Const actAnzahlListen As String = "Lists_Count"

    ''' <summary>
    ''' exportiert oder importiert Objektdaten
    ''' </summary>
    ''' <param name="dbDaten">Datenbank im Hauptordner</param>
    ''' <param name="exportImportOrdner"></param>
    ''' <param name="flagExport">True, falls Export, sonst Import</param>
    ''' <param name="info">Text für Fortschrittsinfo</param>
    ''' <param name="applListe">Liste der Applikationen, die exportiert<br/>
    ''' werden sollen</param>
    ''' <param name="fortschritt"></param>
    ''' <param name="inclVersionsSelektion">soll, sofern vorhanden, nach Versionsfeldern selektiert werden? (falls nicht: alle exportieren oder löschen und einlesen)</param>
    ''' <param name="tabellenKomplettLöschen">Die Tabelleninhalte komplett löschen. ACHTUNG: Beim Einlesen von Daten darf also diese Tabelle nicht selektiert sein.<br/>
    ''' Falls die Datentabelle im Zuge der Anmeldung bereits informationen enthält, sollte VOR einem Einlesevorgang also apOnOpen von Apollon aufgerufen werden.</param>
    ''' <returns>true, falls durchgeführt</returns>
    Public Function exportImportDaten(dbDaten As ClassDatenbank, exportImportOrdner As String, flagExport As Boolean,
                                      info As String, applListe As String, fortschritt As ClassFortschritt, Optional inclVersionsSelektion As Boolean = True, Optional tabellenKomplettLöschen As Boolean = False) _
                                     As Boolean
        Dim result As Boolean = False
        Dim where As String, actSql As String
        Dim rst As ClassRecordset = Nothing
        Dim records As ClassDbRecordList
        Dim record As ClassDbRecord
        Dim actIDObjekt As String, actNameObjekt As String, actTabellenName As String
        Dim actDateiName As String
        Dim actFelderListe As String
        Dim actIndex As Integer
        Dim exportImportListe As New Collection

        Try
            ' Only active, writable, non-internal, non-group objects of the listed applications
            ' that are not in the recycle bin. applListe is inserted as is, so it must already be
            ' a valid SQL list such as '12','15'.
            where = "internal_object=0 and deactivated=0 and write_protection=0" +
                           " and is_group=0 and IDApplication in (" + applListe + ") AND system_delete_at IS NULL"
            If inclVersionsSelektion Then
                where += " AND " + getVersionsSelektion()
            End If
            records = dbDaten.loadRecords("Objects", where, "*", "name")
            If records Is Nothing Then Exit Try
            If Not fortschritt Is Nothing Then fortschritt.setCount(records.Count)

            For Each record In records
                actIDObjekt = nzStr(record.getValue("system_ID"))
                actNameObjekt = nzStr(record.getValue("name"))
                actTabellenName = nzStr(record.getValue("table_name"))

                actIndex += 1
                If Not fortschritt Is Nothing Then fortschritt.update(actIndex, info + ": " + actNameObjekt)

                ' Only this object's rows outside the recycle bin. The same filter selects rows
                ' for export and rows to delete before import, so an import replaces what an
                ' export wrote.
                where = "system_idObject='" + Replace(actIDObjekt, "'", "''") + "' AND system_delete_at IS NULL"
                ' Several objects can share one table, so the id keeps their files apart. Example:
                ' folder D:\exp, table Adressen, id 17 gives D:\exp\Adressen_17.xml.
                actDateiName = exportImportOrdner + "\" + actTabellenName + "_" + actIDObjekt + ".xml"
                If flagExport Then
                    'EXPORT:
                    actFelderListe = getExportFelder(dbDaten, actTabellenName)
                    ' An empty field list ends the whole run with False, not just this object.
                    If actFelderListe = "" Then Exit Try
                    actSql = "SELECT " + actFelderListe + " FROM " + actTabellenName
                    If where <> "" Then actSql += " WHERE " + where
                    rst = dbDaten.createRst(actSql)
                    ' Any failed open, export, delete or import stops the remaining objects and
                    ' returns False. The Finally block closes the last recordset.
                    If rst.open() = False Then Exit Try
                    If Not rst.xmlExport(actDateiName) Then Exit Try
                    rst.close()
                Else
                    'IMPORT:
                    If tabellenKomplettLöschen Then
                        'Tabelle nur einmal löschen!
                        If exportImportListe.Contains(actTabellenName) = False Then
                            ' Each shared table is emptied only once, so later objects do not wipe
                            ' rows imported for earlier ones. The table name is recorded only
                            ' after the delete succeeded.
                            actSql = "DELETE " + actTabellenName
                            If dbDaten.execute(actSql, True, "", True) = False Then Exit Try
                            exportImportListe.Add(actTabellenName, actTabellenName)
                        End If
                    ElseIf existDatei(actDateiName) Then
                        'Daten zum Objekt-Export löschen:
                        actSql = "DELETE " + actTabellenName
                        If where <> "" Then actSql += " WHERE " + where
                        If dbDaten.execute(actSql, True, "", True) = False Then Exit Try
                    End If

                    ' A missing file is skipped. This object's rows were deleted above only if the
                    ' whole table was emptied.
                    If existDatei(actDateiName) Then 'evtl. nur ein Teil der Datenbank exportiert
                        actSql = "SELECT * FROM " + actTabellenName
                        rst = dbDaten.createRst(actSql, True)
                        If rst.open() = False Then Exit Try
                        If Not rst.xmlImport(actDateiName) Then Exit Try
                        rst.close()
                    End If
                End If
            Next

            result = True

        Catch ex As Exception
            showError(ex)
        Finally
            If Not rst Is Nothing Then rst.close()
        End Try

        Return result
    End Function

    ''' <summary>
    ''' holt Feldliste für Export
    ''' </summary>
    ''' <param name="dbDaten"></param>
    ''' <param name="tabelle"></param>
    ''' <returns></returns>
    Private Function getExportFelder(dbDaten As ClassDatenbank, tabelle As String) As String
        Dim actSql As String
        Dim rst As ClassRecordset
        Dim col As DataColumn
        Dim quoteLinks As String = ""
        Dim quoteRechts As String = ""
        Dim feldListe As String = ""
        Dim result As String = ""

        Try
            getQuote(quoteLinks, quoteRechts)

            ' Only the column list of the result is used, not the row.
            actSql = "SELECT TOP 1 * FROM " + tabelle
            rst = dbDaten.createRst(actSql)
            If rst.open() = False Then Exit Try

            For Each col In rst.actDt.Columns
                Select Case col.ColumnName
                    ' Owner, change-tracking, replication, import-status and lock columns are left
                    ' out of the export. Option Compare Text makes the name match
                    ' case-insensitive.
                    Case "system_IDUserGroupOwner", "system_changes",
                         "system_last_change_IDUser", "system_last_change_at", "system_last_change_info",
                         "system_id_replication", "system_ImportDestID", "system_ImportStatus", "system_lock_IDcomputer", "system_lock_info"
                        'nicht ins Feld eintragen
                    Case Else
                        If feldListe <> "" Then feldListe = feldListe + ", "
                        ' Each name is wrapped in the delimiters from getQuote. With [ and ] this
                        ' gives "[system_ID], [name]".
                        feldListe = feldListe + quoteLinks + col.ColumnName + quoteRechts
                End Select
            Next

            rst.close()
            result = feldListe

        Catch ex As Exception
            showError(ex)
        End Try

        Return result
    End Function

End Module
