' Wraps an OleDb connection behind the ClassDatenbank interface, for file or server sources whose
' provider kind is chosen by actOleTreiber, with Access as the default. The constructor stores
' file, logins, database password, workgroup file and driver options. open passes all of these to
' openVerbindungOleDb and keeps the result in actCnnOleDb for execute, the schema queries and
' ClassOleDbRecordset. open and execute retry while exceptionHandled accepts the exception, and
' execute reopens the connection first. getLastAutoWert reads @@IDENTITY, so it belongs right
' after an insert on the same connection.
Option Compare Text

Partial Public Class ClassOleDbDatenbank
    Inherits ClassDatenbank

    Public actCnnOleDb As System.Data.OleDb.OleDbConnection

    Public actDatei As String '               Dateiname oder Server
    Public actDatenbankKennwort As String '               globales Kennwort der Datenbank
    Public actBenutzer As String '               Benutzername
    Public actKennwort As String '               Kennwort des Anwenders
    Public actMdwDatei As String '               Masterdatei für Anmeldung
    ''' <summary>
    ''' Provider kind handed to openVerbindungOleDb together with actNamenInErsterZeile and
    ''' actDBaseVersion.
    ''' </summary>
    Public actOleTreiber As ModulDbVerbindungen.oleTyp
    Public actNamenInErsterZeile As Boolean
    Public actDBaseVersion As String


    '               Datenbank-Objekt erzeugen
    Public Sub New(ByVal timeout As Integer, _
                   ByVal datei As String, _
                   ByVal benutzer As String, _
                   ByVal kennwort As String, _
                   ByVal datenbankKennwort As String, _
                   ByVal mdwDatei As String, _
                   Optional ByVal oleTreiber As ModulDbVerbindungen.oleTyp = ModulDbVerbindungen.oleTyp.oleAccess, _
                   Optional ByVal namenInErsterZeile As Boolean = False, _
                   Optional ByVal dummy As Boolean = False, _
                   Optional ByVal dBaseVersion As String = "")
        MyBase.New(timeout)
        actDatei = datei
        actBenutzer = benutzer
        actKennwort = kennwort
        actDatenbankKennwort = datenbankKennwort
        actOleTreiber = oleTreiber
        actNamenInErsterZeile = namenInErsterZeile
        actDBaseVersion = dBaseVersion

        ' An empty or Nothing workgroup file falls back to system.mdw, so actMdwDatei is never
        ' empty.
        If mdwDatei = "" Then
            actMdwDatei = "system.mdw"
        Else
            actMdwDatei = mdwDatei
        End If

    End Sub


    '               ist es eine SQL-Datenbank ?
    Public Overrides Function isSql() As Boolean

        isSql = False

    End Function


    '               Datenbank öffnen
    Public Overrides Function open() As Boolean

        ' False when the helper returns Nothing or when an exception is shown instead of retried.
        Dim returnValue As Boolean = False

        ' Runs once unless exceptionHandled accepts the exception, which repeats close and
        ' connect.
        While True

            Try
                Call close()

                ' No timeout is handed to the connect helper; actTimeout only reaches the
                ' commands.
                actCnnOleDb = openVerbindungOleDb(actDatei, actMdwDatei, actBenutzer, actKennwort, actDatenbankKennwort, actOleTreiber, actNamenInErsterZeile, actDBaseVersion)
                If actCnnOleDb Is Nothing Then Exit While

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

        createRst = Nothing
        Try
            createRst = New ClassOleDbRecordset(Me, sql, mitBuilder)
        Catch ex As Exception
            Call showError(ex)
        End Try

    End Function


    '               Datenbank schließen
    Public Overrides Sub close()

        Try
            ' A database that was never opened closes without doing anything.
            If actCnnOleDb Is Nothing Then Exit Sub

            Call endVerbindungOleDb(actCnnOleDb)

        Catch ex As Exception
            Call showError(ex)
        End Try

    End Sub


    '               Datenbank verarbeiten
    Public Overrides Function execute(ByVal sql As String, _
                                      Optional ByVal mitMeldung As Boolean = True, _
                                      Optional ByRef meldung As String = "", _
                                      Optional ByVal inclEvent As Boolean = True) As Boolean
        Dim cmdOleDb As System.Data.OleDb.OleDbCommand = Nothing

        execute = False

        ' One pass unless the error is accepted and open reconnects; the command is then rebuilt
        ' on the new actCnnOleDb.
        While True

            Try
                cmdOleDb = New System.Data.OleDb.OleDbCommand(sql, actCnnOleDb)
                cmdOleDb.CommandTimeout = actTimeout
                ' Serializes statements issued through this object on its one connection.
                SyncLock Me
                    cmdOleDb.ExecuteNonQuery()
                End SyncLock

                If inclEvent Then raiseEventExecute(sql)
                execute = True

            Catch ex As Exception
                ' Continue While runs Finally first, so the failed command is disposed before the
                ' retry.
                If exceptionHandled(ex) AndAlso open() Then
                    Continue While
                End If

                If mitMeldung Then
                    Call showError(ex)
                    ' A second message shows the failed statement, with vbCrLf and sql handed
                    ' along for the {Info1} and {Info2} markers.
                    aBMsgBox("Befehl konnte nicht ausgeführt werden:{Info1}{Info2}", vbCrLf, sql)
                Else
                    ' Silent mode returns the exception text, a blank line and the failed
                    ' statement through ByRef meldung.
                    meldung = Err.Description & vbCrLf & vbCrLf & "Befehl konnte nicht ausgeführt werden:" & vbCrLf & sql
                End If
            Finally
                If cmdOleDb IsNot Nothing Then cmdOleDb.Dispose()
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

        ' Empty list when GetSchema returns Nothing or throws.
        getSchemaTable = New ClassDbRecordList

        Try
            dtSchema = actCnnOleDb.GetSchema(collectionName, restrictions)
            If dtSchema Is Nothing Then Exit Function

            getSchemaTable = konvertSchemaTable(dtSchema, sortierung, sel)

        Catch ex As Exception
            Call showError(ex)
        End Try

    End Function


    '               Tabellenstruktur abrufen
    Public Overrides Function getTabellenFelder(ByVal tabelle As String) As ClassDbRecordList
        ' Table name in the third restriction position; columns are sorted by COLUMN_NAME and then
        ' passed to updateTabellenFelderDatentyp.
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


    '               letzten Auto-Increment-Wert abrufen
    Public Function getLastAutoWert() As Object
        Dim rec As ClassDbRecordList

        getLastAutoWert = Nothing

        Try
            ' @@IDENTITY belongs to the current connection, so call this on the same connection
            ' right after the insert.
            rec = loadRecords("", "", "@@IDENTITY AS LastKey")
            ' No row gives Nothing; otherwise the LastKey column of the first record is returned.
            If rec Is Nothing OrElse rec.Count = 0 Then Exit Function

            getLastAutoWert = rec.Item(0).getValue("LastKey")

        Catch ex As Exception
            Call showError(ex)
        End Try

    End Function

End Class
