''' <summary>
''' ODBC database for sources whose COLUMNS schema names the column field COLUMNNAME. Both
''' constructors pass straight to ClassODBCDatenbank, and only the column listing is changed.
''' </summary>
Public Class ClassODBCDatenbankADS
    Inherits ClassODBCDatenbank

    '               Datenbank-Objekt erzeugen
    Public Sub New(ByVal timeout As Integer, ByVal dsn As String, Optional ByVal benutzer As String = "", Optional ByVal passwort As String = "")
        MyBase.New(timeout, dsn, benutzer, passwort)
    End Sub

    Public Sub New(ByVal timeout As Integer, ByVal treiber As String, ByVal datei As String)
        MyBase.New(timeout, treiber, datei)
    End Sub

    '               Tabellenstruktur abrufen
    Public Overrides Function getTabellenFelder(ByVal tabelle As String) As ClassDbRecordList
        Dim restrictions() As String = {Nothing, Nothing, tabelle}

        getTabellenFelder = New ClassDbRecordList

        Try
            ' Sorts by COLUMNNAME instead of the base class's COLUMN_NAME; the rest matches the
            ' inherited listing.
            getTabellenFelder = getSchemaTable("COLUMNS", restrictions, "COLUMNNAME")
            If getTabellenFelder Is Nothing Then Exit Function

            Call updateTabellenFelderDatentyp(getTabellenFelder)

        Catch ex As Exception
            Call showError(ex)
        End Try

    End Function

End Class
