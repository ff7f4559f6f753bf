' Compares one table's structure in a source SQL Server database with a target database and brings
' the target up to date. The constructor reads the table's name and object id from a catalog
' record and runs init at once. init collects the source columns that are missing or differ in the
' target, and the named non-primary-key indexes the target lacks. updateStruktur then turns these
' into CREATE TABLE or ALTER TABLE statements, followed by index creation. Option Compare Text
' makes every string = and <> in this class case-insensitive.
Option Compare Text
Imports System.Collections.Generic
Imports elteTra
Imports System.Data.SqlClient
Public Class ClassTabelleStrukturUpdate

    ''' <summary>
    ''' Object id of the table in the source database. Every source catalog query filters on it,
    ''' while the target is addressed by the table name in actTabelle.
    ''' </summary>
    Private actObjectID As Integer
    Private actTabelle As String
    Private actDbVon As ClassMSSQLDatenbank
    Private actDbNach As ClassMSSQLDatenbank
    ''' <summary>
    ''' Columns to add or alter, keyed by column name. Nothing means init failed, and updateStruktur
    ''' then returns False without touching the target.
    ''' </summary>
    Private actSpalten As Dictionary(Of String, ClassSpalteStrukturUpdate)
    ''' <summary>
    ''' Named indexes the target lacks, keyed by index name. Nothing has the same meaning as for
    ''' actSpalten, and it also stays Nothing when the source column list can't be loaded, because
    ''' init returns before creating it.
    ''' </summary>
    Private actIndizes As Dictionary(Of String, ClassIndexStrukturUpdate)
    Private actConstraints As Dictionary(Of String, String)


    ''' <summary>
    ''' recordTabelle must supply "name" and "object_id". The whole comparison runs here through
    ''' init, so updateStruktur can be called as soon as the object exists. An error before init
    ''' leaves actSpalten Nothing, so updateStruktur will return False.
    ''' </summary>
    Public Sub New(ByVal dbVon As ClassMSSQLDatenbank, ByVal dbNach As ClassMSSQLDatenbank, ByVal recordTabelle As ClassDbRecord)
        Try

            actDbVon = dbVon
            actDbNach = dbNach

            actTabelle = nzStr(recordTabelle.getValue("name", True))
            actObjectID = nzInt(recordTabelle.getValue("object_id", True))

            init()

        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    Private Sub init()
        Try
            Dim recordsSpalten As ClassDbRecordList
            Dim recordSpalte As ClassDbRecord
            Dim spaltenName As String
            Dim spalte As ClassSpalteStrukturUpdate
            Dim columns As String

            Dim recordsIndex As ClassDbRecordList
            Dim recordIndex As ClassDbRecord
            Dim indexName As String
            Dim indexID As String
            Dim index As ClassIndexStrukturUpdate

            Dim recordsIndexSpalte As ClassDbRecordList
            Dim recordIndexSpalte As ClassDbRecord
            Dim indexSpalte As ClassIndexFeld
            Dim indexSpalten As Collection

            Dim strTable As String
            Dim strWhere As String

            Dim check As Boolean
            Dim checkNeu As Boolean

            actSpalten = New Dictionary(Of String, ClassSpalteStrukturUpdate)

            'Spalten holen
            columns = "*"
            strTable = "syscolumns"
            strWhere = "id=" & actObjectID

            ' Source columns come sorted by name. A Nothing result ends init before actIndizes is
            ' created.
            recordsSpalten = actDbVon.loadRecords(strTable, strWhere, columns, "name", 0)
            If recordsSpalten Is Nothing Then Return


            For Each recordSpalte In recordsSpalten
                check = False
                checkNeu = False
                spaltenName = nzStr(recordSpalte.getValue("name", True))
                ' A missing column gets checkNeu True and goes into the ADD or CREATE list. An
                ' existing column is queued for ALTER COLUMN only when its definition differs.
                ' Matching columns are left out.
                If Not actDbNach.checkFeldVorhanden(actTabelle, spaltenName) Then
                    'Spalte neu anlegen
                    check = True
                    checkNeu = True
                Else
                    If spaltenDefinitionUnterschiedlich(recordSpalte) Then
                        'Spalte ändern
                        check = True
                        checkNeu = False
                    End If
                End If
                If check Then
                    spalte = New ClassSpalteStrukturUpdate(actDbVon, recordSpalte, checkNeu)
                    ' Dictionary.Add throws on a second actName. The catch then ends init and
                    ' clears both lists, so updateStruktur changes nothing.
                    actSpalten.Add(spalte.actName, spalte)
                End If


            Next

            actIndizes = New Dictionary(Of String, ClassIndexStrukturUpdate)

            'Indizes holen
            columns = "index_id, name, type_desc, is_unique"

            ' is_primary_key=0 leaves out the primary key index, which getPKConstraint rebuilds
            ' inside CREATE TABLE instead.
            strWhere = "is_primary_key=0 AND object_id='" & actObjectID & "'"

            recordsIndex = actDbVon.loadRecords("sys.indexes", strWhere, columns, "name", 0)


            For Each recordIndex In recordsIndex
                indexName = nzStr(recordIndex.getValue("name", True))
                indexID = nzStr(recordIndex.getValue("index_id", True))
                ' Rows without a name are skipped. Indexes that already exist in the target under
                ' the same name are not compared any further.
                If indexName <> "" Then
                    If Not actDbNach.checkIndexVorhanden(actTabelle, indexName) Then
                        'Indexspalten ermitteln
                        strTable = "sys.index_columns INNER JOIN sys.columns ON sys.columns.column_id = sys.index_columns.column_id And sys.columns.object_id=sys.index_columns.object_id"
                        strWhere = "sys.index_columns.index_id=" & indexID & " AND sys.index_columns.object_id=" & actObjectID
                        ' Sorting by is_included_column and then key_ordinal puts the key columns
                        ' first, in key order, and the included columns after them.
                        recordsIndexSpalte = actDbVon.loadRecords(strTable, strWhere, "sys.index_columns.is_descending_key, sys.columns.name", "sys.index_columns.is_included_column, sys.index_columns.key_ordinal", 0)
                        ' A failed load aborts init with actIndizes Nothing, so the whole table
                        ' update is refused, not just this index.
                        If recordsIndexSpalte Is Nothing Then
                            actIndizes = Nothing
                            Return
                        End If

                        indexSpalten = New Collection

                        For Each recordIndexSpalte In recordsIndexSpalte
                            indexSpalte = New ClassIndexFeld(nzStr(recordIndexSpalte.getValue("name", True)), CBool(recordIndexSpalte.getValue("is_descending_key", True)))
                            indexSpalten.Add(indexSpalte)
                        Next
                        If indexSpalten.Count > 0 Then

                            'Objekt anlegen
                            index = New ClassIndexStrukturUpdate(actTabelle, indexSpalten, indexName, nzStr(recordIndex.getValue("type_desc", True)) = "CLUSTERED", nzBool(recordIndex.getValue("is_unique", True)))
                            actIndizes.Add(index.actName, index)
                        End If
                    End If
                End If
            Next


        Catch ex As Exception
            actSpalten = Nothing
            actIndizes = Nothing
            showError(ex, 0, "")
        End Try
    End Sub

    ''' <summary>
    ''' Returns True when precision, SQL type name or nullability differ between source and target.
    ''' Example: source prec 50 and target prec 30 give True, so the column is queued for ALTER
    ''' COLUMN. A failed target lookup returns False, which treats the column as unchanged. A
    ''' missing target row returns True. An exception is shown and returns False.
    ''' </summary>
    Private Function spaltenDefinitionUnterschiedlich(ByVal recordVon As ClassDbRecord) As Boolean
        Dim functionReturnValue As Boolean
        Dim recordNach As ClassDbRecord = Nothing
        functionReturnValue = False
        Try

            Dim spaltenName As String = nzStr(recordVon.getValue("name", True))

            'Länge ermitteln
            Dim prec As Integer = nzInt(recordVon.getValue("prec", True))

            'Typname holen
            Dim sqlTypNameVon As String = getSQLTypName(nzInt(recordVon.getValue("xtype", True)), prec)

            Dim isnullable As Boolean = nzBool(recordVon.getValue("isnullable", True))

            ' Apostrophes in the table and column names are doubled so the names stay valid SQL
            ' literals.
            If Not actDbNach.loadRecordSel(recordNach, "syscolumns", "id=OBJECT_ID('" & Replace(actTabelle, "'", "''") & "') AND name='" & Replace(spaltenName, "'", "''") & "'", "*", True, "") Then Return False

            If recordNach Is Nothing Then
                functionReturnValue = True
            Else
                Dim precNach As Integer = nzInt(recordNach.getValue("prec", True))
                'Typname holen
                Dim sqlTypNameNach As String = getSQLTypName(nzInt(recordNach.getValue("xtype", True)), prec)

                Dim isnullableNach As Boolean = nzBool(recordNach.getValue("isnullable", True))

                functionReturnValue = prec <> precNach Or sqlTypNameVon <> sqlTypNameNach Or isnullable <> isnullableNach
            End If

        Catch ex As Exception
            showError(ex, 0, "")
        End Try

        Return functionReturnValue

    End Function

    ''' <summary>
    ''' True when the target lacks the table. An exception yields False, which sends updateStruktur
    ''' down the ALTER TABLE path.
    ''' </summary>
    Public Function tabelleNeuAnlegen() As Boolean
        Dim functionReturnValue As Boolean
        functionReturnValue = False
        Try
            functionReturnValue = Not actDbNach.checkTabelleVorhanden(actTabelle, "")

        Catch ex As Exception
            showError(ex, 0, "")
        End Try
        Return functionReturnValue
    End Function

    ''' <summary>
    ''' Runs DDL on the target in a fixed order: new columns first, then altered columns, then
    ''' indexes, so each index finds its columns already in place. It returns False at the first
    ''' failing statement, and statements already run are not undone here.
    ''' </summary>
    Public Function updateStruktur() As Boolean
        Dim functionReturnValue As Boolean
        Dim strSql As String = ""
        Dim spalte As ClassSpalteStrukturUpdate
        Dim index As ClassIndexStrukturUpdate

        functionReturnValue = False
        Try

            ' Either list being Nothing means init failed.
            If actSpalten Is Nothing OrElse actIndizes Is Nothing Then Return False

            If actSpalten.Count > 0 Then
                'Neue Spalten ermitteln
                'Spalten hinzufügen
                For Each spalte In actSpalten.Values
                    If spalte.actNeuAnlegen Then
                        ' Example: two new columns become "defA,defB", one comma-joined list that
                        ' serves both CREATE TABLE and a single ALTER TABLE ADD.
                        If strSql <> "" Then strSql &= ","
                        strSql &= spalte.getSqlString
                    End If
                Next
                'Tabelle (bzw. Spalten) anlegen/anfügen
                Dim strCreate As String
                If tabelleNeuAnlegen() Then
                    'Tabelle neu anlegen verpacken
                    strCreate = "CREATE TABLE [" & actTabelle & "](" & strSql & ", " & getPKConstraint() & ") ON [PRIMARY]"
                    If Not actDbNach.execute(strCreate, True, "", True) Then Return False

                Else
                    ' An existing table with no new columns gets no ADD statement.
                    If strSql <> "" Then
                        'Spalten anfügen
                        strCreate = "ALTER TABLE [" & actTabelle & "] ADD " & strSql
                        If Not actDbNach.execute(strCreate, True, "", True) Then Return False
                    End If
                End If
                'Spalten updaten
                For Each spalte In actSpalten.Values
                    If Not spalte.actNeuAnlegen Then
                        ' One statement per column, because ALTER COLUMN accepts a single column.
                        strCreate = "ALTER TABLE [" & actTabelle & "] ALTER COLUMN " & spalte.getSqlString
                        If Not actDbNach.execute(strCreate, True, "", True) Then Return False
                    End If
                Next
            End If

            If actIndizes.Count > 0 Then
                'Indizes anlegen
                For Each index In actIndizes.Values
                    ' Each index object builds and runs its own DDL against the target.
                    If Not index.indexAnlegen(actDbNach) Then Return False
                Next
            End If


            functionReturnValue = True
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
        Return functionReturnValue
    End Function

    ''' <summary>
    ''' Rebuilds the source table's primary key as a CONSTRAINT clause, always CLUSTERED. Returns ""
    ''' when the source has no primary key, when a load fails, or when no key columns are found.
    ''' </summary>
    Private Function getPKConstraint() As String
        Dim functionReturnValue As String
        Dim record As ClassDbRecord = Nothing
        Dim constraintName As String
        Dim where As String

        functionReturnValue = ""
        Try

            where = "parent_object_id=" & actObjectID & " AND type='PK'"
            If Not actDbVon.loadRecordSel(record, "sys.key_constraints", where, "name,parent_object_id", True, "") Then Return ""


            If record IsNot Nothing Then
                'UniqueName laden
                constraintName = nzStr(record.getValue("name", True))

                ' Key columns are matched by the table name derived from the constraint's parent
                ' id, together with the constraint name.
                where = "TABLE_NAME=OBJECT_NAME(" & nzStr(record.getValue("parent_object_id", True)) & ") AND CONSTRAINT_NAME='" & Replace(constraintName, "'", "''") & "'"

                ' All key columns are read in their key order.
                Dim recordsPK As ClassDbRecordList = actDbVon.loadRecords("INFORMATION_SCHEMA.KEY_COLUMN_USAGE", where, "COLUMN_NAME", "ORDINAL_POSITION", 0)
                If recordsPK Is Nothing Then Return ""
                Dim pkSpalten As String = ""
                For Each recordPK As ClassDbRecord In recordsPK
                    If pkSpalten <> "" Then pkSpalten &= ", "
                    ' Example: key columns ID and Pos give "[ID] ASC, [Pos] ASC".
                    pkSpalten &= "[" & nzStr(recordPK.getValue("COLUMN_NAME", True)) & "] ASC"
                Next

                If pkSpalten = "" Then Return ""

                functionReturnValue = "CONSTRAINT [" & constraintName & "] PRIMARY KEY CLUSTERED (" & pkSpalten & ") " & _
                                    "WITH (PAD_INDEX=OFF, STATISTICS_NORECOMPUTE=OFF, IGNORE_DUP_KEY=OFF, ALLOW_ROW_LOCKS=ON, ALLOW_PAGE_LOCKS=ON) " & _
                                    "ON [PRIMARY]"


            End If
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
        Return functionReturnValue
    End Function

End Class
