' Wraps an ODBC connection behind the ClassDatenbank interface, reached either through a data
' source name with login or through a driver and a file. The constructors only store these values.
' open picks the path by whether actDSN is empty and keeps the connection in actCnnOdbc, which
' execute, getSchemaTable and ClassODBCRecordset then use. Unlike the SQL Server and OleDb
' variants, open and execute make a single attempt and report failures without retrying. Option
' Compare Text makes string comparisons case-insensitive.
Option Compare Text

Public Class ClassODBCDatenbank
    Inherits ClassDatenbank

    Public actCnnOdbc As System.Data.Odbc.OdbcConnection

    Public actDSN As String
    Public actTreiber As String
    Public actDatei As String
    Public actBenutzer As String = ""
    Public actPasswort As String = ""


    '               Datenbank-Objekt erzeugen
    Public Sub New(ByVal timeout As Integer, ByVal dsn As String, ByVal benutzer As String, ByVal passwort As String)
        MyBase.New(timeout)
        actDSN = dsn
        actTreiber = ""
        actDatei = ""
        actBenutzer = benutzer
        actPasswort = passwort
    End Sub

    ''' <summary>
    ''' Driver and file form: actDSN is cleared, which sends open to openVerbindungODBC, and user
    ''' and password keep their empty defaults.
    ''' </summary>
    Public Sub New(ByVal timeout As Integer, ByVal treiber As String, ByVal datei As String)
        MyBase.New(timeout)
        actDSN = ""
        actTreiber = treiber
        actDatei = datei
    End Sub


    '               ist es eine SQL-Datenbank ?
    Public Overrides Function isSql() As Boolean

        isSql = False

    End Function


    '               Datenbank öffnen
    Public Overrides Function open() As Boolean

        open = False

        Try
            Call close()

            ' An empty actDSN selects the driver and file connection; the three-argument
            ' constructor always leads here.
            If actDSN = "" Then
                actCnnOdbc = openVerbindungODBC(actTimeout, actTreiber, actDatei)
            Else
                actCnnOdbc = openVerbindungODBCDSN(actTimeout, actDSN, actBenutzer, actPasswort)
            End If

            ' Nothing from the connect helper leaves open False without a message from this
            ' method.
            If actCnnOdbc Is Nothing Then Exit Function

            open = True

        Catch ex As Exception
            Call showError(ex)
        End Try

    End Function


    '               Recordset erzeugen
    Public Overrides Function createRst(ByVal sql As String, Optional ByVal mitBuilder As Boolean = False) As ClassRecordset

        createRst = Nothing
        Try
            createRst = New ClassODBCRecordset(Me, sql, mitBuilder)
        Catch ex As Exception
            Call showError(ex)
        End Try

    End Function


    '               Datenbank schließen
    Public Overrides Sub close()

        Try
            ' Without a connection there is nothing to end, so open can call close first.
            If actCnnOdbc Is Nothing Then Exit Sub

            Call endVerbindungOdbc(actCnnOdbc)

        Catch ex As Exception
            Call showError(ex)
        End Try

    End Sub


    '               Datenbank verarbeiten
    Public Overrides Function execute(ByVal sql As String, _
                                      Optional ByVal mitMeldung As Boolean = True, _
                                      Optional ByRef meldung As String = "", _
                                      Optional ByVal inclEvent As Boolean = True) As Boolean
        Dim cmdOdbc As System.Data.Odbc.OdbcCommand = Nothing

        execute = False

        Try
            cmdOdbc = New System.Data.Odbc.OdbcCommand(sql, actCnnOdbc)
            cmdOdbc.CommandTimeout = actTimeout
            ' Serializes statements issued through this object on its shared connection.
            SyncLock Me
                cmdOdbc.ExecuteNonQuery()
            End SyncLock

            ' The event fires only after success and only when inclEvent is True.
            If inclEvent Then raiseEventExecute(sql)
            execute = True

        Catch ex As Exception
            If mitMeldung Then
                Call showError(ex)
            Else
                ' Err.Description holds the message of the caught exception and is returned
                ' through ByRef meldung when mitMeldung is False.
                meldung = Err.Description
            End If
        Finally
            ' The command is disposed whether the statement succeeded or failed.
            If cmdOdbc IsNot Nothing Then cmdOdbc.Dispose()
        End Try

    End Function


    '               Schematable abrufen
    Public Overrides Function getSchemaTable(ByVal collectionName As String, _
                                             ByVal restrictions() As String, _
                                             Optional ByVal sortierung As String = "", _
                                             Optional ByVal sel As String = "") As ClassDbRecordList
        Dim dtSchema As System.Data.DataTable

        ' Empty list when GetSchema returns Nothing or throws.
        getSchemaTable = New ClassDbRecordList

        Try
            dtSchema = actCnnOdbc.GetSchema(collectionName, restrictions)
            If dtSchema Is Nothing Then Exit Function

            getSchemaTable = konvertSchemaTable(dtSchema, sortierung, sel)

        Catch ex As Exception
            Call showError(ex)
        End Try

    End Function


    '               Tabellenstruktur abrufen
    Public Overrides Function getTabellenFelder(ByVal tabelle As String) As ClassDbRecordList
        ' The table name is the third restriction and earlier positions stay unfiltered; the
        ' result is sorted by COLUMN_NAME.
        Dim restrictions() As String = {Nothing, Nothing, tabelle}

        getTabellenFelder = New ClassDbRecordList

        Try
            getTabellenFelder = getSchemaTable("COLUMNS", restrictions, "COLUMN_NAME")
            If getTabellenFelder Is Nothing Then Exit Function

            Call updateTabellenFelderDatentyp(getTabellenFelder)

        Catch ex As Exception
            Call showError(ex)
        End Try

    End Function


End Class
