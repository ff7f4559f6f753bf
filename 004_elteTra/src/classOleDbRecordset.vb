''' <summary>
''' Loads the query result into actDt through an OleDbDataAdapter on the owning
''' ClassOleDbDatenbank's connection and writes edits back through the same adapter. open clears
''' earlier state with close first. When exceptionHandled accepts an error, open reopens the
''' database connection and fills again. Write-back through updateAll and updateRow needs a
''' completed open and, for generated commands, the builder that open creates only when mitBuilder
''' was set.
''' </summary>
Public Class ClassOleDbRecordset
    Inherits ClassRecordset

    Public actDaOleDb As System.Data.OleDb.OleDbDataAdapter
    Private actCbOleDb As System.Data.OleDb.OleDbCommandBuilder

    Public Sub New(ByVal datenbank As ClassDatenbank, ByVal sql As String, Optional ByVal mitBuilder As Boolean = False)
        MyBase.New(datenbank, sql, mitBuilder)
    End Sub


    '               Recordset öffnen
    Public Overrides Function open() As Boolean
        Dim dbOleDb As ClassOleDbDatenbank = Nothing

        open = False

        While True

            Try
                Call close()
                ' actDatenbank must be a ClassOleDbDatenbank, whose connection and timeout feed
                ' the adapter.
                dbOleDb = actDatenbank

                actDaOleDb = New System.Data.OleDb.OleDbDataAdapter(actSQL, dbOleDb.actCnnOleDb)
                actDaOleDb.SelectCommand.CommandTimeout = dbOleDb.actTimeout

                If actMitBuilder Then
                    ' Builds INSERT, UPDATE and DELETE from the SELECT; the brackets quote table
                    ' and column names.
                    actCbOleDb = New System.Data.OleDb.OleDbCommandBuilder(actDaOleDb)
                    actCbOleDb.QuotePrefix = "["
                    actCbOleDb.QuoteSuffix = "]"
                Else
                    actCbOleDb = Nothing
                End If

                ' A fresh table on each pass, so a retry does not add to rows from a failed fill.
                actDt = New Data.DataTable
                actDaOleDb.Fill(actDt)

                open = True

            Catch ex As Exception
                ' Retry only if the error is accepted and the database reopens; otherwise close,
                ' show the error and the SQL text, and return False.
                If actDatenbank.exceptionHandled(ex) AndAlso dbOleDb.open Then Continue While

                Call close()
                showError(ex)
                aBMsgBox("Datenbank kann nicht geöffnet werden." & vbCrLf & vbCrLf & actSQL)
            End Try

            Exit While
        End While

    End Function


    '               Datenbank schließen
    Public Overrides Sub close()

        Try
            closeDt()

            ' Both objects are set to Nothing after disposal, so repeated calls such as the one at
            ' the start of open do nothing.
            If Not actDaOleDb Is Nothing Then
                actDaOleDb.Dispose()
                actDaOleDb = Nothing
            End If

            If Not actCbOleDb Is Nothing Then
                actCbOleDb.Dispose()
                actCbOleDb = Nothing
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

            ' Sends all added, changed and deleted rows; errors land in errCode and errText
            ' through the Err object.
            actDaOleDb.Update(actDt)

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
            ' Update accepts an array, so the row is wrapped to send only its own change.
            rows(0) = row
            actDaOleDb.Update(rows)
            updateRow = True
        Catch ex As Exception
            Call showError(ex)
        End Try

    End Function

End Class
