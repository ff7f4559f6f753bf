' Describes one index to be created on a table and issues the matching CREATE INDEX statement
' against a given database. The constructor only stores the table, the name, the clustered and
' unique flags and a Collection of ClassIndexFeld items. indexAnlegen later turns each item into
' its column fragment, joins the fragments and executes the statement.
Option Compare Text
Imports elteTra
Public Class ClassIndexStrukturUpdate

    Dim actTabelle As String
    Dim actFelder As Collection 'ClassIndexFeld
    Public actName As String
    Dim actGruppiert As Boolean
    Dim actEindeutig As Boolean

#Region "Konstruktor"
    Public Sub New(ByVal tabelle As String, ByVal felder As Collection, ByVal name As String, ByVal gruppiert As Boolean, ByVal eindeutig As Boolean)
        Try
            actTabelle = tabelle
            actFelder = felder
            actName = name
            actGruppiert = gruppiert
            actEindeutig = eindeutig
        Catch ex As System.Exception
            showError(ex, 0, "")
        End Try
    End Sub

#End Region

#Region "Funktionen"
    ''' <summary>
    ''' Returns the result of db.execute, or False if building or executing throws. An item in
    ''' actFelder that is not a ClassIndexFeld fails the loop's cast and ends in the Catch.
    ''' </summary>
    Public Function indexAnlegen(ByVal db As ClassDatenbank) As Boolean
        Dim eindeutig As String = ""
        Dim gruppiert As String
        Dim feldsql As String = ""

        indexAnlegen = False
        Dim feld As ClassIndexFeld
        Try

            If actEindeutig = True Then
                eindeutig = "UNIQUE"
            End If
            If actGruppiert = True Then
                gruppiert = "CLUSTERED"
            Else
                gruppiert = "NONCLUSTERED"
            End If
            ' Comma-joins the column fragments in collection order, which becomes the key order of
            ' the index. Example: [A] ascending and [B] descending give "[A],[B] DESC".
            For Each feld In actFelder
                If feldsql <> "" Then
                    feldsql = feldsql & ","
                End If
                feldsql = feldsql & feld.getSQLString
            Next
            ' When eindeutig is empty the text reads "CREATE  NONCLUSTERED INDEX" with a double
            ' space, which SQL Server accepts. The table is always addressed in schema dbo and the
            ' index placed on filegroup PRIMARY.
            Dim sSql As String = "CREATE " & eindeutig & " " & gruppiert & " INDEX [" & actName & "] ON [dbo].[" & actTabelle & "] (" & feldsql & ") WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS = ON, ALLOW_PAGE_LOCKS  = OFF) ON [PRIMARY]"
            indexAnlegen = db.execute(sSql, True, "", True)
        Catch ex As System.Exception
            showError(ex, 0, "")
        End Try
    End Function


#End Region

End Class
