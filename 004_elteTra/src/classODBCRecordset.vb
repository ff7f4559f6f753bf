''' <summary>
''' Fills actDt from the query through an OdbcDataAdapter on the owning ClassODBCDatenbank's
''' connection and writes changes back through that adapter. open discards earlier state via close
''' and, unlike the SQL Server and OleDb recordsets, makes one attempt only. Any error closes the
''' recordset, shows the error and the SQL text, and leaves open False. updateAll and updateRow need
''' a successful open, and write-back relies on the command builder created only when mitBuilder is
''' set.
''' </summary>
Public Class ClassODBCRecordset
    Inherits ClassRecordset

    Public actDaOdbc As System.Data.Odbc.OdbcDataAdapter
    Private actCbODbc As System.Data.Odbc.OdbcCommandBuilder

    Public Sub New(ByVal datenbank As ClassDatenbank, ByVal sql As String, Optional ByVal mitBuilder As Boolean = False)
        MyBase.New(datenbank, sql, mitBuilder)
    End Sub


    '               Recordset öffnen
    Public Overrides Function open() As Boolean
        Dim dbOdbc As ClassODBCDatenbank = Nothing

        open = False

        Try
            Call close()

            ' actDatenbank must be a ClassODBCDatenbank, since its connection and timeout are
            ' used.
            dbOdbc = actDatenbank

            actDaOdbc = New System.Data.Odbc.OdbcDataAdapter(actSQL, dbOdbc.actCnnOdbc)
            actDaOdbc.SelectCommand.CommandTimeout = dbOdbc.actTimeout

            If actMitBuilder Then
                actCbODbc = New System.Data.Odbc.OdbcCommandBuilder(actDaOdbc)
                ' Bracket quoting applies to the generated INSERT, UPDATE and DELETE statements.
                actCbODbc.QuotePrefix = "["
                actCbODbc.QuoteSuffix = "]"
            Else
                actCbODbc = Nothing
            End If

            ' A fresh table on every open, so results of an earlier query never remain.
            actDt = New Data.DataTable
            actDaOdbc.Fill(actDt)

            open = True

        Catch ex As Exception
            Call close()
            showError(ex)
            aBMsgBox("Datenbank kann nicht geöffnet werden." & vbCrLf & vbCrLf & actSQL)
        End Try

    End Function


    '               Recordset schließen
    Public Overrides Sub close()

        Try
            closeDt()

            ' The builder is disposed before the adapter it was attached to, and both are set to
            ' Nothing so close can run again.
            If Not actCbODbc Is Nothing Then
                actCbODbc.Dispose()
                actCbODbc = Nothing
            End If

            If Not actDaOdbc Is Nothing Then
                actDaOdbc.Dispose()
                actDaOdbc = Nothing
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

            actDaOdbc.Update(actDt)

            updateAll = True

        Catch ex As Exception
            ' Err is filled from the caught exception, so errCode and errText describe it even
            ' when keineMeldung hides the message.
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
            ' Wrapped in a one-element array so Update sends just this row's pending change.
            rows(0) = row
            actDaOdbc.Update(rows)
            updateRow = True
        Catch ex As Exception
            Call showError(ex)
        End Try

    End Function

End Class
