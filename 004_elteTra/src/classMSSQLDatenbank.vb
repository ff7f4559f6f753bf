' Wraps a SQL Server connection behind the shared ClassDatenbank interface. The constructor only
' stores server, database, login and authentication mode. open builds the SqlConnection through
' openVerbindungSQL, and close runs first so any earlier connection is ended. execute,
' getSchemaTable and the lookup helpers all use actCnnSql, so open must succeed before they are
' called, and createRst hands Me to ClassMSSQLRecordset, which reads actCnnSql and actTimeout from
' it. open and execute retry whenever exceptionHandled accepts the exception, and execute reopens
' the connection before retrying. Option Compare Text makes string comparisons in this file
' case-insensitive.
Option Compare Text

Public Class ClassMSSQLDatenbank
    Inherits ClassDatenbank

    ''' <summary>
    ''' Shared SqlConnection, Nothing until open succeeds and replaced on each successful open; the
    ''' recordsets created by createRst read it from here when they open.
    ''' </summary>
    Public actCnnSql As System.Data.SqlClient.SqlConnection

    Public actServer As String
    Public actDatenbank As String
    Public actBenutzer As String
    Public actKennwort As String
    ''' <summary>
    ''' Authentication mode handed to openVerbindungSQL; it is SQL Server login when the constructor
    ''' argument is omitted.
    ''' </summary>
    Public actAuthentifizierung As ModulDbVerbindungen.typAuthentifizierung


    '               Datenbank-Objekt erzeugen
    Public Sub New(ByVal timeout As Integer, _
                   ByVal server As String, ByVal datenbank As String, _
                   ByVal benutzer As String, ByVal kennwort As String, _
                   Optional ByVal authentifizierung As ModulDbVerbindungen.typAuthentifizierung = ModulDbVerbindungen.typAuthentifizierung.sqlServer)
        MyBase.New(timeout)
        actServer = server
        actDatenbank = datenbank
        actBenutzer = benutzer
        actKennwort = kennwort
        actAuthentifizierung = authentifizierung
    End Sub


    '               ist es eine SQL-Datenbank ?
    Public Overrides Function isSql() As Boolean

        isSql = True

    End Function


    '               Datenbank öffnen
    Public Overrides Function open() As Boolean

        ' Stays False when openVerbindungSQL returns Nothing or when an exception is shown instead
        ' of retried.
        Dim returnValue As Boolean = False

        ' Runs once unless exceptionHandled accepts the exception, in which case close and connect
        ' are repeated for as long as that keeps happening.
        While True

            Try
                ' Ends the previous connection first so a reopen does not leave the old one behind
                ' in actCnnSql.
                Call close()

                actCnnSql = openVerbindungSQL(actTimeout, actServer, actDatenbank, actBenutzer, actKennwort, actAuthentifizierung)
                If actCnnSql Is Nothing Then Exit While

                returnValue = True

            Catch ex As Exception
                If exceptionHandled(ex) Then
                    Continue While
                Else
                    Call showError(ex)
                End If
            End Try

            Exit While
        End While

        Return returnValue

    End Function


    '               Recordset erzeugen
    Public Overrides Function createRst(ByVal sql As String, Optional ByVal mitBuilder As Boolean = False) As ClassRecordset

        ' Returns Nothing if the recordset constructor throws; the error is shown here.
        createRst = Nothing
        Try
            createRst = New ClassMSSQLRecordset(Me, sql, mitBuilder)
        Catch ex As Exception
            Call showError(ex)
        End Try

    End Function


    '               Datenbank schließen
    Public Overrides Sub close()

        Try
            ' Closing without a connection does nothing, so open can call close unconditionally.
            If actCnnSql Is Nothing Then Exit Sub

            Call endVerbindungSql(actCnnSql)

        Catch ex As Exception
            Call showError(ex)
        End Try

    End Sub


    '               Datenbank verarbeiten
    Public Overrides Function execute(ByVal sql As String, _
                                      Optional ByVal mitMeldung As Boolean = True, _
                                      Optional ByRef meldung As String = "", _
                                      Optional ByVal inclEvent As Boolean = True) As Boolean
        ' Handed to exceptionHandled and then reported as the error number, either in the shown
        ' message or in meldung.
        Dim i As Integer = 0
        Dim cmdSql As System.Data.SqlClient.SqlCommand = Nothing

        execute = False

        ' Single pass unless the error is accepted by exceptionHandled and open reconnects; the
        ' command is then rebuilt on the new actCnnSql.
        While True

            Try
                cmdSql = New System.Data.SqlClient.SqlCommand(sql, actCnnSql)
                cmdSql.CommandTimeout = actTimeout
                ' Serializes statements issued through this object, so threads sharing the one
                ' connection do not run commands on it at the same time.
                SyncLock Me
                    cmdSql.ExecuteNonQuery()
                End SyncLock

                ' The execute event fires only after the statement succeeded and only when
                ' inclEvent is True.
                If inclEvent Then raiseEventExecute(sql)
                execute = True

            Catch ex As Exception
                ' Continue While still runs the Finally block, so the failed command is disposed
                ' before the retry builds a new one on the reopened connection.
                If exceptionHandled(ex, i) AndAlso open() Then
                    Continue While
                End If

                ' With mitMeldung False nothing is shown and the caller gets the text through
                ' ByRef meldung, e.g. with i at 0 the exception message, a line break and
                ' Fehler-Nr.: 0.
                If mitMeldung Then
                    Call showError(ex, i)
                Else
                    meldung = ex.Message & vbCrLf & "Fehler-Nr.: " & i
                End If
            Finally
                If cmdSql IsNot Nothing Then cmdSql.Dispose()
            End Try

            Exit While
        End While

    End Function


    '               Schematable abrufen
    Public Overrides Function getSchemaTable(ByVal collectionName As String, _
                                             ByVal restrictions() As String, _
                                             Optional ByVal sortierung As String = "", _
                                             Optional ByVal sel As String = "") As ClassDbRecordList
        Dim dtSchema As System.Data.DataTable

        ' Starts as an empty list, so a Nothing schema or an exception yields an empty result.
        getSchemaTable = New ClassDbRecordList

        Try
            ' restrictions follow the collection's restriction order, and a Nothing entry leaves
            ' that position unfiltered.
            dtSchema = actCnnSql.GetSchema(collectionName, restrictions)
            If dtSchema Is Nothing Then Exit Function

            getSchemaTable = konvertSchemaTable(dtSchema, sortierung, sel)

        Catch ex As Exception
            Call showError(ex)
        End Try

    End Function


    '               prüfen ob Tabelle vorhanden ist
    Public Overrides Function checkTabelleVorhanden(ByVal tabelle As String, _
                                                    Optional ByVal sel As String = "") As Boolean
        Dim tabellenName As Object = Nothing

        checkTabelleVorhanden = False

        Try
            ' Single quotes are doubled to fit the string literal, e.g. Kunden'X becomes
            ' name='Kunden''X'; a failed lookup returns False.
            If Not dLookupSel("sys.tables", "object_id", "name='" & Replace(tabelle, "'", "''") & "'", tabellenName, Nothing) Then Exit Function

            ' A row found in sys.tables yields a non-empty object_id and thus True.
            checkTabelleVorhanden = (nzStr(tabellenName) <> "")

        Catch ex As Exception
            Call showError(ex)
        End Try

    End Function


    '               Tabellenstruktur abrufen
    Public Overrides Function getTabellenFelder(ByVal tabelle As String) As ClassDbRecordList
        ' The third restriction of the COLUMNS collection is the table name; catalog and owner
        ' stay unfiltered, so equally named tables in other schemas are listed too.
        Dim restrictions() As String = {Nothing, Nothing, tabelle}

        getTabellenFelder = New ClassDbRecordList

        Try
            ' Columns come sorted by COLUMN_NAME and are then passed to
            ' updateTabellenFelderDatentyp before the list is returned.
            getTabellenFelder = getSchemaTable("COLUMNS", restrictions, "COLUMN_NAME")
            If getTabellenFelder Is Nothing Then Exit Function

            Call updateTabellenFelderDatentyp(getTabellenFelder)

        Catch ex As Exception
            Call showError(ex)
        End Try

    End Function


    '               prüft ob ein Index in einer Tabelle vorhanden ist
    Public Function checkIndexVorhanden(ByVal tabelle As String, ByVal indexName As String) As Boolean

        Dim anzTreffer As Object = Nothing
        Dim filter As String

        checkIndexVorhanden = False

        Try
            ' Only the dbo schema is searched; for tabelle Artikel and indexName IX_Nr the filter
            ' reads object_id = OBJECT_ID(N'[dbo].[Artikel]') AND name = N'IX_Nr'.
            filter = "object_id = OBJECT_ID(N'[dbo].[" & Replace(tabelle, "'", "''") & "]') AND name = N'" & Replace(indexName, "'", "''") & "'"
            If Not dLookupSel("sys.indexes", "COUNT(object_id)", filter, anzTreffer, Nothing) Then Exit Function
            ' A failed or empty lookup leaves the result False; otherwise any count above zero
            ' means the index exists.
            If anzTreffer Is Nothing Then Exit Function

            checkIndexVorhanden = (nzInt(anzTreffer) > 0)

        Catch ex As Exception
            Call showError(ex)
        End Try

    End Function

End Class
