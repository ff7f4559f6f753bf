' Holds one column of an index key and renders it as the SQL fragment used in an index column
' list; ClassIndexStrukturUpdate joins these fragments with commas.
Option Compare Text
Imports elteTra
Public Class ClassIndexFeld

    Public actFeld As String
    Public actAbsteigendSortieren As Boolean

#Region "Konstruktor"
    Public Sub New(ByVal feldname As String, ByVal absteigendSortieren As Boolean)
        Try
            actFeld = feldname
            actAbsteigendSortieren = absteigendSortieren
        Catch ex As System.Exception
            showError(ex, 0, "")
        End Try
    End Sub

#End Region

#Region "Funktionen"
    ''' <summary>
    ''' Bracket-quotes the field name and appends DESC only for descending order, so ascending falls
    ''' back to the SQL default. Example: Name with True gives "[Name] DESC", with False just
    ''' "[Name]".
    ''' </summary>
    Public Function getSQLString() As String
        Dim sortierungSQL As String = ""
        getSQLString = ""
        Try
            If actAbsteigendSortieren = True Then sortierungSQL = "DESC"
            getSQLString = "[" & actFeld & "]"
            If sortierungSQL <> "" Then
                getSQLString = getSQLString & " " & sortierungSQL
            End If
        Catch ex As System.Exception
            showError(ex, 0, "")
        End Try
    End Function

#End Region

End Class
