' Provides a provider-neutral database layer. The abstract ClassDatenbank leaves connecting,
' running SQL and schema queries to subclasses, while it builds SELECT, INSERT and UPDATE text
' itself and copies results into in-memory ClassDbRecordList objects. Reading runs dLookup to
' loadRecord to loadRecordSel to loadRecords, which opens a recordset through createRst, walks it
' as 1-based ClassRow objects over the DataTable's default view, and copies each value into a
' ClassDbRecord. Every method catches its own exceptions and passes them to showError, so callers
' see False or Nothing instead. Option Compare Text makes all string comparisons here
' case-insensitive.
Option Compare Text

Public MustInherit Class ClassDatenbank
    ''' <summary>
    ''' Set only by the constructor; nothing in this class reads it.
    ''' </summary>
    Public actTimeout As Integer

    Public Sub New(timeout As Integer)
        actTimeout = timeout
    End Sub

    Public MustOverride Function isSql() As Boolean
    Public MustOverride Function open() As Boolean

    Public Event eventExecute(sql As String)

    Public MustOverride Function createRst(sql As String, Optional mitBuilder As Boolean = False) As ClassRecordset

    Public MustOverride Sub close()
    ''' <summary>
    ''' Raises eventExecute for any listeners; an exception thrown by a handler is reported through
    ''' showError and not passed back to the caller.
    ''' </summary>
    Public Sub raiseEventExecute(sql As String)
        Try
            RaiseEvent eventExecute(sql)
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    Public MustOverride Function execute(sql As String, Optional mitMeldung As Boolean = True, Optional ByRef meldung As String = "", Optional inclEvent As Boolean = True) As Boolean

    Public MustOverride Function getSchemaTable(collectionName As String, restrictions() As String, Optional sortierung As String = "", Optional sel As String = "") As ClassDbRecordList



    Public MustOverride Function getTabellenFelder(tabelle As String) As ClassDbRecordList
    ''' <summary>
    ''' Returns True when the TABLES schema query yields at least one row. The restriction array
    ''' leaves the first two slots empty and puts the table name third and the type filter "TABLE"
    ''' fourth. Errors also give False.
    ''' </summary>
    Public Overridable Function checkTabelleVorhanden(tabelle As String, Optional sel As String = "") As Boolean
        checkTabelleVorhanden = False
        Try
            Dim res() As String = New String() {Nothing, Nothing, tabelle, "TABLE"}
            If getSchemaTable("TABLES", res, "", sel).Count = 0 Then Exit Function
            checkTabelleVorhanden = True
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Function
    Public Overridable Function checkFeldVorhanden(tabelle As String, feld As String) As Boolean
        Dim res() As String
        ' Three empty restrictions, so the schema query itself is not narrowed. The table and
        ' column names are matched only through the sel filter text, e.g. TABLE_NAME='Kunden' AND
        ' COLUMN_NAME='Name'.
        ReDim res(2)

        checkFeldVorhanden = False
        Try
            If getSchemaTable("COLUMNS", res, "", "TABLE_NAME='" & tabelle & "' AND COLUMN_NAME='" & feld & "'").Count = 0 Then Exit Function
            checkFeldVorhanden = True
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Function
    ''' <summary>
    ''' Returns True only when the user asks to retry after a connection-type failure: a
    ''' SqlException with Number 121, or an OleDbException in which every error has SQLState 3044 or
    ''' 3078. Any other exception returns False without a prompt. fehlernummer is set only for
    ''' SqlException.
    ''' </summary>
    Public Function exceptionHandled(dbException As Exception, Optional ByRef fehlernummer As Integer = 0) As Boolean
        Dim err As IEnumerator

        exceptionHandled = False
        Try
            If dbException.GetType Is GetType(SqlClient.SqlException) Or dbException.GetType Is GetType(OleDb.OleDbException) Then
                If dbException.GetType Is GetType(SqlClient.SqlException) Then
                    With CType(dbException, SqlClient.SqlException)
                        fehlernummer = .Number
                        ' Jumps past the OleDb branch straight to the retry prompt.
                        If .Number = 121 Then GoTo fortfahren
                        Exit Function
                    End With
                ElseIf dbException.GetType Is GetType(OleDb.OleDbException) Then
                    With CType(dbException, OleDb.OleDbException)
                        err = .Errors.GetEnumerator
                        ' An OleDbException with an empty Errors list never enters the loop and so
                        ' reaches the prompt. Errors with states 3044 and 3078 prompt, but 3044
                        ' followed by 42000 returns False at the second entry.
                        Do While err.MoveNext
                            With CType(err.Current, OleDb.OleDbError)
                                If .SQLState <> "3044" And .SQLState <> "3078" Then Exit Function
                            End With
                        Loop
                    End With
                End If
fortfahren:
                ' Answering No, or the default No, returns False.
                If aBMsgBoxX("Verbindung zur Datenbank kann nicht aufgebaut werden. Erneut versuchen?", System.Windows.MessageBoxButton.YesNo, System.Windows.MessageBoxResult.No, "", "", "", "", False, System.Windows.MessageBoxImage.None, False) = System.Windows.MessageBoxResult.No Then Exit Function
                exceptionHandled = True
            End If
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Function

    ''' <summary>
    ''' Each row that passes the filter sel, taken in the order sortierung, becomes a ClassDbRecord
    ''' with one ClassDbFeld per column. Null cells are replaced by initNullObj for the column's
    ''' type. The result list is created before the Try, so after an error the caller gets the rows
    ''' copied so far, not Nothing.
    ''' </summary>
    Public Function konvertSchemaTable(schemaTable As DataTable, Optional sortierung As String = "", Optional sel As String = "") As ClassDbRecordList
        Dim schemaRow As DataRow
        Dim column As DataColumn
        Dim datarecord As ClassDbRecord
        Dim actWert As Object
        Dim dbFeld As ClassDbFeld

        konvertSchemaTable = New ClassDbRecordList

        Try
            For Each schemaRow In schemaTable.Select(sel, sortierung)
                datarecord = New ClassDbRecord(False)

                For Each column In schemaTable.Columns
                    actWert = schemaRow(column.ColumnName)
                    If actWert Is Nothing OrElse actWert.GetType Is GetType(DBNull) Then actWert = initNullObj(column.DataType)
                    dbFeld = New ClassDbFeld(column.ColumnName, actWert)
                    datarecord.add(dbFeld)
                Next

                konvertSchemaTable.Add(datarecord)
            Next
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Function
    ''' <summary>
    ''' For each column description, it passes the DATA_TYPE text, the maximum length and the isSql
    ''' flag to getDatatypeFieldsize. It then writes the length variable back and replaces DATA_TYPE
    ''' with the integer value of the returned dbFeldTyp, so the records are changed in place.
    ''' </summary>
    Public Sub updateTabellenFelderDatentyp(spalten As ClassDbRecordList)
        Dim dbFeldTyp As dbFeldTyp
        Dim dbFeldLength As Object
        Try
            For Each record As ClassDbRecord In spalten
                ' Datentyp validieren: 
                dbFeldLength = record.getValue("CHARACTER_MAXIMUM_LENGTH", True)
                dbFeldTyp = getDatatypeFieldsize(nzStr(record.getValue("DATA_TYPE", True)), dbFeldLength, isSql)

                record.setValue("CHARACTER_MAXIMUM_LENGTH", dbFeldLength, True)
                record.setValue("DATA_TYPE", CInt(dbFeldTyp), True)
            Next
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub
    ''' <summary>
    ''' Builds the statement from its parts. For example, table Kunden, sel ID=5, felder Name,
    ''' sortierung Name and maxDatensätze 1 give "SELECT TOP 1 Name FROM Kunden WHERE ID=5 ORDER BY
    ''' Name". Empty parts are left out, and an empty field list shows a message and returns
    ''' Nothing. Nothing means failure, while an empty list means no rows, and loadRecordSel relies
    ''' on that difference.
    ''' </summary>
    Public Function loadRecords(tabelle As String, sel As String, felder As String, Optional sortierung As String = "", Optional maxDatensätze As Integer = 0) As ClassDbRecordList
        Dim datensatz As ClassDbRecord, column As DataColumn, dbFeld As ClassDbFeld
        Dim wert As Object, records As New ClassDbRecordList, abstract As String, rst As ClassRecordset, row As ClassRow

        Dim minRowNr As Integer

        loadRecords = Nothing
        Try
            If felder = "" Then
                aBMsgBox("Erwarte Feld-Liste", "", "", "", False, System.Windows.MessageBoxImage.None, False)
                Exit Function
            End If
            abstract = "SELECT "
            If maxDatensätze > 0 Then abstract &= "TOP " & CType(maxDatensätze, String) & " "
            abstract &= felder
            If tabelle <> "" Then abstract &= " FROM " & tabelle
            If sel <> "" Then abstract &= " WHERE " & sel
            If sortierung <> "" Then abstract &= " ORDER BY " & sortierung

            ' Creating and opening the recordset is serialized on this database object. Leaving
            ' the block through Exit Function releases the lock, and the copying below runs
            ' outside it.
            SyncLock Me
                rst = createRst(abstract)
                If Not rst.open Then Exit Function
            End SyncLock
            ' Datensatz(-liste) in Memory kopieren:
            For minRowNr = 1 To rst.count
                row = rst.getRow(minRowNr)

                datensatz = New ClassDbRecord(False)
                For Each column In rst.actDt.Columns
                    wert = row.getValue(column.ColumnName)
                    ' ClassRow.getValue turns DBNull into Nothing, so the typed null value from
                    ' initNullObj is put here instead.
                    If wert Is Nothing Then wert = initNullObj(column.DataType)
                    dbFeld = New ClassDbFeld(column.ColumnName, wert)
                    datensatz.add(dbFeld)
                Next
                records.Add(datensatz)
            Next
            rst.close()
            loadRecords = records
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Function
    ''' <summary>
    ''' Writes an INSERT when record.actIstNeu is set and an UPDATE otherwise. Field names are
    ''' wrapped in the quote pair from getQuote, and values go through objToSqlConst using the isSql
    ''' flag. When an ID field is named, its value must be present or the function returns False
    ''' before any SQL is built. Empty values become the literal null.
    ''' </summary>
    Public Function update(tabelle As String, IDFeld As String, record As ClassDbRecord, Optional IDFeldDatentyp As dbFeldTyp = dbFeldTyp.typText, Optional saveBoolAsSqlFormat As Boolean = False) As Boolean
        Dim sql As String
        Dim felder As String = ""
        Dim werte As String = ""
        Dim dbFeld As ClassDbFeld
        Dim quoteOpen As String = ""
        Dim quoteClose As String = ""
        Dim idValue, wert As Object, strWert As String

        update = False
        Try
            If IDFeld = "" Then
                idValue = Nothing
            Else
                idValue = record.getValue(IDFeld, True)
                If idValue Is Nothing Then Exit Function
            End If

            getQuote(quoteOpen, quoteClose)

            If record.actIstNeu Then
                For Each dbFeld In record.actFelder.Values
                    If felder <> "" Then felder &= ","
                    felder &= quoteOpen & dbFeld.actGebundenAn & quoteClose

                    wert = dbFeld.actWert
                    If isNullObj(wert) Then
                        strWert = "null"
                    Else
                        ' With saveBoolAsSqlFormat, Boolean values are always formatted as if
                        ' isSql were True, whatever the actual provider.
                        If wert.GetType Is GetType(Boolean) And saveBoolAsSqlFormat Then
                            strWert = objToSqlConst(wert, True, "'")
                        Else
                            strWert = objToSqlConst(wert, isSql, "'")
                        End If
                    End If
                    If werte <> "" Then werte &= ","
                    werte &= strWert
                Next

                sql = "INSERT INTO " & quoteOpen & tabelle & quoteClose & " (" & felder & ") VALUES" &
                      " (" & werte & ")"
            Else
                For Each dbFeld In record.actFelder.Values
                    ' The ID field is never put in SET, because it is the WHERE key. The
                    ' comparison ignores case, so a field bound to system_id is skipped for IDFeld
                    ' system_ID.
                    If dbFeld.actGebundenAn = IDFeld Then Continue For

                    wert = dbFeld.actWert

                    If isNullObj(wert) Then
                        strWert = "null"
                    Else
                        If wert.GetType Is GetType(Boolean) And saveBoolAsSqlFormat Then
                            strWert = objToSqlConst(wert, True, "'")
                        Else
                            strWert = objToSqlConst(wert, isSql, "'")
                        End If
                    End If


                    If felder <> "" Then felder &= ","
                    felder &= quoteOpen & dbFeld.actGebundenAn & quoteClose & "=" & strWert
                Next

                ' A record holding only its ID field has nothing to set. It counts as success
                ' without running any SQL.
                If felder = "" Then
                    update = True
                    Exit Function
                End If

                ' Here the table name goes in as given, without the getQuote pair that the INSERT
                ' branch adds.
                sql = "UPDATE " & tabelle & " SET " & felder
                ' quotes bereits eventuell im Feldnamen enthalten
                If IDFeld <> "" Then
                    sql &= " WHERE " & getFeldSelektion(IDFeld, IDFeldDatentyp, idValue, False, dbFeldTyp.typUnbekannt, "", "", True)
                End If
            End If
            If Not execute(sql) Then Exit Function

            ' Only after execute succeeds is the record marked as stored, so a later call on the
            ' same record produces an UPDATE instead of a second INSERT.
            record.actIstNeu = False
            update = True
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Function
    ' record ist entweder bereits vorhanden ( Verzeiger auf Empty )
    ' odr wird bei Erfolg neu instanziert
    Public Function loadRecord(ByRef record As ClassDbRecord, tabelle As String, ID As String, felder As String, Optional IDFeld As String = "system_ID", Optional datentyp As dbFeldTyp = dbFeldTyp.typText, Optional fortfahrenFallsNichtVorhanden As Boolean = False) As Boolean
        Dim quoteOpen As String = ""
        Dim quoteClose As String = ""

        Dim sel As String

        loadRecord = False
        Try
            ' The caller's reference is cleared first, so after any failure it is Nothing, not a
            ' stale record.
            record = Nothing

            getQuote(quoteOpen, quoteClose)

            ' Turns IDFeld, its type and the ID text into a WHERE condition, passing the quote
            ' pair from getQuote.
            sel = getFeldSelektion(IDFeld, datentyp, ID, False, dbFeldTyp.typUnbekannt, quoteOpen, quoteClose, False)

            loadRecord = loadRecordSel(record, tabelle, sel, felder, fortfahrenFallsNichtVorhanden)
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Function
    ''' <summary>
    ''' Asks loadRecords for at most one row. A failed query returns False. No matching row returns
    ''' fortfahrenFallsNichtVorhanden with record left as Nothing, so callers must check record even
    ''' when the result is True.
    ''' </summary>
    Public Function loadRecordSel(ByRef record As ClassDbRecord, tabelle As String, sel As String, felder As String, Optional fortfahrenFallsNichtVorhanden As Boolean = False, Optional sortierung As String = "") As Boolean
        Dim records As ClassDbRecordList
        loadRecordSel = False
        Try

            record = Nothing
            records = loadRecords(tabelle, sel, felder, sortierung, 1)
            If records Is Nothing Then Exit Function
            If records.Count = 0 Then
                loadRecordSel = fortfahrenFallsNichtVorhanden
                Exit Function
            End If
            ' nur eins in Recordliste 
            record = records.getRecord(1)
            loadRecordSel = True
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Function

    ''' <summary>
    ''' The field is aliased AS Ergebnis, so an expression such as COUNT(*) can be read back under a
    ''' fixed name. A missing row still returns True, with erg left at defaultValue. For example,
    ''' looking up ID 7 when no such row exists gives True and erg = defaultValue. erg also stays at
    ''' the default when the function returns False.
    ''' </summary>
    Public Function dLookup(tabelle As String, feld As String, ID As String, ByRef erg As Object, defaultValue As Object, Optional IDFeld As String = "system_ID", Optional IDFeldDatentyp As dbFeldTyp = dbFeldTyp.typText) As Boolean
        Dim record As ClassDbRecord = Nothing

        dLookup = False
        Try
            erg = defaultValue
            If Not loadRecord(record, tabelle, ID, feld & " AS Ergebnis", IDFeld, IDFeldDatentyp, True) Then Exit Function
            If Not record Is Nothing Then
                erg = record.getValue("Ergebnis", True)
            End If
            dLookup = True
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Function
    ''' <summary>
    ''' Works like dLookup but with a free WHERE text and an optional sort, and takes the first row
    ''' that results.
    ''' </summary>
    Public Function dLookupSel(tabelle As String, feld As String, sel As String, ByRef erg As Object, defaultValue As Object, Optional sortierung As String = "") As Boolean
        Dim record As ClassDbRecord = Nothing

        dLookupSel = False
        Try
            erg = defaultValue
            If Not loadRecordSel(record, tabelle, sel, feld & " AS Ergebnis", True, sortierung) Then Exit Function
            If Not record Is Nothing Then
                erg = record.getValue("Ergebnis", True)
            End If
            dLookupSel = True
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Function
End Class

''' <summary>
''' Wraps one DataRowView of a recordset's default view, so its row number follows the view's
''' current filter and sort. actChanged records that BeginEdit has already been called, and actIsNeu
''' starts as False in the constructor.
''' </summary>
Public Class ClassRow
    Public actRst As ClassRecordset
    Public actRow As DataRowView
    Public actIsNeu As Boolean
    Public actChanged As Boolean

    Public Sub New(rst As ClassRecordset, zeilenNr As Integer)
        actChanged = False

        Try
            actIsNeu = False
            actRst = rst
            actRow = rst.actDt.DefaultView.Item(zeilenNr - 1)
        Catch ex As Exception
            showError(ex, 0, "")
        End Try

    End Sub
    Public Function getValue(bezeichnung As String) As Object
        'bezeichnung=Feldname der Defaultview
        getValue = Nothing
        Try

            If actRow Is Nothing Then Exit Function
            getValue = actRow.Item(bezeichnung)
            ' Database nulls are returned as Nothing, and so is the result when no row is
            ' attached.
            If IsDBNull(getValue) Then getValue = Nothing
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Function
    Public Sub setValue(bezeichnung As String, wert As Object)
        Try

            If actRow Is Nothing Then Exit Sub
            ' Only the first change of a row opens the edit, so several setValue calls share one
            ' BeginEdit.
            If Not actChanged Then
                actRow.BeginEdit()
                actChanged = True
            End If
            ' Nothing and the empty string are both stored as DBNull, so an empty text reads back
            ' later as Nothing, not "".
            If wert Is Nothing OrElse (TypeOf wert Is String AndAlso CStr(wert) = "") Then wert = DBNull.Value
            actRow.Item(bezeichnung) = wert
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub
    Public Function update() As Boolean
        'Speichert Änderungen
        update = False
        Try

            ' An unchanged, not-new row counts as saved without calling the recordset.
            If Not actIsNeu And Not actChanged Then
                update = True
                Exit Function
            End If
            ' EndEdit commits the pending values into the DataRow before updateRow sends that
            ' underlying row to the database. The flags are reset only after updateRow succeeds.
            actRow.EndEdit()
            If Not actRst.updateRow(actRow.Row) Then Exit Function
            actChanged = False
            actIsNeu = False
            update = True
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Function
End Class

''' <summary>
''' Holds the DataTable that count, getRow and the XML transfer work on, and links it back to its
''' ClassDatenbank and SQL text. Subclasses supply open, close, updateRow and updateAll.
''' </summary>
Public MustInherit Class ClassRecordset
    Public actDt As DataTable
    Public actDatenbank As ClassDatenbank
    Public actSQL As String
    Public actMitBuilder As Boolean

    Public MustOverride Function open() As Boolean
    Public MustOverride Sub close()
    Public MustOverride Function updateRow(row As DataRow) As Boolean
    Public MustOverride Function updateAll(Optional keineMeldung As Boolean = False, Optional ByRef errCode As Integer = 0, Optional ByRef errText As String = "") As Boolean
    Public Sub New(datenbank As ClassDatenbank, sql As String, Optional mitBuilder As Boolean = False)
        actDatenbank = datenbank
        actSQL = sql
        actMitBuilder = mitBuilder
    End Sub

    ''' <summary>
    ''' Disposes the table and clears the reference, so count then returns 0 and getRow returns
    ''' Nothing. Repeat calls do nothing.
    ''' </summary>
    Protected Sub closeDt()
        Try
            If Not actDt Is Nothing Then
                actDt.Dispose()
                actDt = Nothing
            End If
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    ''' <summary>
    ''' Counts the default view's rows, i.e. the rows its filter allows, not necessarily every row
    ''' in the table.
    ''' </summary>
    Public Function count() As Integer
        count = 0
        Try

            If actDt Is Nothing Then Exit Function
            count = actDt.DefaultView.Count
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Function

    ''' <summary>
    ''' WriteXml belongs to DataSet, so the table is placed in a temporary one. Element names come
    ''' from the table name, and a rename given in tabelle stays on actDt afterwards. The default
    ''' IgnoreSchema mode writes the data without an inline schema.
    ''' </summary>
    Public Function xmlExport(datei As String, Optional tabelle As String = "", Optional mode As Data.XmlWriteMode = Data.XmlWriteMode.IgnoreSchema) As Boolean
        Dim ds As DataSet

        ds = New DataSet
        xmlExport = False
        Try

            'die eigentlich falsche Tabelle muss gesetzt werden, damit die Tabelle sinnvoll benannt wird
            If tabelle <> "" Then actDt.TableName = tabelle
            ds.Tables.Add(actDt)
            ds.WriteXml(datei, mode)
            ds = Nothing
            xmlExport = True
        Catch ex As Exception
            showError(ex, 0, "")
        Finally
            ' actDt leaves the temporary DataSet again, so the next export or import can add it.
            If Not actDt Is Nothing AndAlso Not actDt.DataSet Is Nothing Then actDt.DataSet.Tables.Remove(actDt)
        End Try
    End Function
    ''' <summary>
    ''' ReadXml loads rows whose element name matches the table's name into actDt. updateAll(False)
    ''' then sends them to the database, and the result is True only if that write succeeds.
    ''' </summary>
    Public Function xmlImport(datei As String, Optional tabelle As String = "") As Boolean
        Dim ds As DataSet

        ds = New DataSet
        xmlImport = False
        Try
            'die eigentlich falsche Tabelle muss gesetzt werden, damit die Tabelle sinnvoll benannt wird
            If tabelle <> "" Then actDt.TableName = tabelle
            ds.Tables.Add(actDt)
            ds.ReadXml(datei)
            ds = Nothing
            If Not updateAll(False) Then Exit Function
            xmlImport = True
        Catch ex As Exception
            showError(ex, 0, "")
        Finally
            ' actDt leaves the temporary DataSet again, so the next export or import can add it.
            If Not actDt Is Nothing AndAlso Not actDt.DataSet Is Nothing Then actDt.DataSet.Tables.Remove(actDt)
        End Try
    End Function

    ''' <summary>
    ''' Row numbers run from 1 to count. For a view of 3 rows, getRow(3) wraps view position 2, and
    ''' getRow(0) or getRow(4) return Nothing. With no table loaded, the Count access throws, the
    ''' error is reported, and the result is Nothing.
    ''' </summary>
    Public Function getRow(zeilenNr As Integer) As ClassRow
        getRow = Nothing
        Try

            If (zeilenNr < 1) Or (zeilenNr > actDt.DefaultView.Count) Then Exit Function
            getRow = New ClassRow(Me, zeilenNr)
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Function
End Class
