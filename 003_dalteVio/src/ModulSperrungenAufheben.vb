' Clears the record lock columns in every table of the connected database, but only while this
' session holds the only connection. It reads the table list from the schema, reports each table
' to the optional progress object, and runs an UPDATE on each table that has both lock columns. A
' cancelled progress update, a failed schema read or a failed UPDATE ends the loop early and
' returns False. True comes back only after every table was handled.
Imports elteTra

Public Module ModulSperrungenAufheben

    Public Function serverDatensatzSperrungenAufheben(ByVal dbInterface As ClassDatenbank,
                                                      ByVal fortschritt As ClassFortschritt) As Boolean
        Dim erg As Boolean = False
        Dim cmd As String
        Dim ok As Boolean
        Dim ZählerTabelle As Integer = 0

        Try

            If getAnzahlVerbindungen(CType(dbInterface, ClassMSSQLDatenbank)) > 1 Then
                aBMsgBox("Um diese Funktion auszuführen, müssen Sie exklusiv an der Datenbank angemeldet sein!")
                Exit Try
            End If

            ' The three empty restriction slots leave catalog, schema and name unfiltered, so all
            ' tables are listed.
            Dim tables As ClassDbRecordList = dbInterface.getSchemaTable("TABLES", New String(2) {}, "TABLE_NAME", "")

            If tables Is Nothing Then
                Exit Try
            End If

            If fortschritt IsNot Nothing Then
                fortschritt.setCount(tables.Count)
            End If
            Dim TabellenName As String

            For Each table As ClassDbRecord In tables
                TabellenName = nzStr(table.getValue("TABLE_NAME"))

                If fortschritt IsNot Nothing Then
                    ZählerTabelle += 1
                    If Not fortschritt.update(ZählerTabelle, TabellenName) Then
                        Exit Try
                    End If
                End If

                ' Spalten ermitteln
                Dim columns As ClassDbRecordList = dbInterface.getSchemaTable("COLUMNS",
                                                                              New String(2) {vbNullString, vbNullString, TabellenName},
                                                                              "",
                                                                              "COLUMN_NAME IN ('system_lock_IDcomputer','system_lock_info')")
                If columns Is Nothing Then
                    Exit Try
                End If

                ' Both lock columns must exist; a table with only one of them is left untouched.
                If columns.Count = 2 Then
                    ' Doubling "]" keeps names containing a bracket quoted correctly, and the
                    ' WHERE clause limits the update to rows that hold a lock.
                    cmd = "UPDATE [" + TabellenName.Replace("]", "]]") + "] SET system_lock_IDcomputer=NULL, system_lock_info=NULL WHERE NOT system_lock_IDcomputer IS NULL"

                    ok = dbInterface.execute(cmd)
                    If Not ok Then
                        Exit Try
                    End If
                End If

            Next

            erg = True

        Catch ex As Exception
            ModulMeldung.showError(ex)
        End Try

        Return erg
    End Function
End Module
