''' <summary>
''' Loads the result of an SQL query from the owning ClassMSSQLDatenbank into actDt through a
''' SqlDataAdapter and writes edits back through the same adapter. updateAll and updateRow both use
''' actDaSql, so open must run before either of them. Write-back also needs the command builder,
''' which open creates only when mitBuilder was set. close releases table, adapter and builder and
''' runs at the start of every open, and an error accepted by exceptionHandled reopens the database
''' and fills again.
''' </summary>
Public Class ClassMSSQLRecordset
    Inherits ClassRecordset

    Public actDaSql As System.Data.SqlClient.SqlDataAdapter
    Private actCbSQL As System.Data.SqlClient.SqlCommandBuilder

    Public Sub New(ByVal datenbank As ClassDatenbank, ByVal sql As String, Optional ByVal mitBuilder As Boolean = False)
        MyBase.New(datenbank, sql, mitBuilder)
    End Sub


    '               Recordset öffnen
    Public Overrides Function open() As Boolean
        Dim dbSql As ClassMSSQLDatenbank = Nothing

        open = False

        While True

            Try
                Call close()
                ' Implicit conversion: actDatenbank must be a ClassMSSQLDatenbank, whose
                ' connection and timeout feed the adapter.
                dbSql = actDatenbank

                actDaSql = New System.Data.SqlClient.SqlDataAdapter(actSQL, dbSql.actCnnSql)
                actDaSql.SelectCommand.CommandTimeout = dbSql.actTimeout

                If actMitBuilder Then
                    ' The builder derives INSERT, UPDATE and DELETE commands from the SELECT; the
                    ' brackets quote table and column names containing spaces or reserved words.
                    actCbSQL = New System.Data.SqlClient.SqlCommandBuilder(actDaSql)
                    actCbSQL.QuotePrefix = "["
                    actCbSQL.QuoteSuffix = "]"
                Else
                    actCbSQL = Nothing
                End If

                ' A new table on each pass, so rows from an earlier query or a failed fill never
                ' mix with the new result.
                actDt = New Data.DataTable
                actDaSql.Fill(actDt)

                open = True

            Catch ex As Exception
                ' An accepted error reopens the database and refills from scratch; otherwise
                ' partial state is closed and the error and SQL text are shown.
                If actDatenbank.exceptionHandled(ex) AndAlso dbSql.open Then Continue While

                Call close()
                showError(ex)
                aBMsgBox("Datenbank kann nicht geöffnet werden." & vbCrLf & vbCrLf & actSQL)
            End Try

            Exit While
        End While

    End Function


    '               Recordset schließen
    Public Overrides Sub close()

        Try
            closeDt()

            ' Both objects are set to Nothing after disposal, so a repeated close, as at the start
            ' of open, does nothing.
            If Not actDaSql Is Nothing Then
                actDaSql.Dispose()
                actDaSql = Nothing
            End If

            If Not actCbSQL Is Nothing Then
                actCbSQL.Dispose()
                actCbSQL = Nothing
            End If

        Catch ex As Exception
            Call showError(ex)
        End Try

    End Sub


    '               alle Datensätze in die Datenbank übertragen
    Public Overrides Function updateAll(Optional ByVal keineMeldung As Boolean = False, _
                                        Optional ByRef errCode As Integer = 0, _
                                        Optional ByRef errText As String = "") As Boolean


        updateAll = False

        Try
            If actDt Is Nothing Then Exit Function

            ' Update sends every added, changed and deleted row of actDt; errCode and errText come
            ' from the Err object that VB fills from the caught exception.
            actDaSql.Update(actDt)

            updateAll = True

        Catch ex As Exception
            errCode = Err.Number
            errText = Err.Description
            If Not keineMeldung Then Call showError(ex)
        End Try

    End Function


    '               eine Datensatz in die Datenbank übertragen
    Public Overrides Function updateRow(ByVal row As Data.DataRow) As Boolean
        Dim rows(0) As Data.DataRow

        updateRow = False

        Try
            ' DataAdapter.Update takes an array, so the single row is wrapped to send only that
            ' row's pending change.
            rows(0) = row
            actDaSql.Update(rows)
            updateRow = True
        Catch ex As Exception
            Call showError(ex)
        End Try

    End Function

End Class
