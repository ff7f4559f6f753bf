' Holds one row of a Word report: its row kind, row number, group text, border flag for empty
' rows, and a sum-column collection.
Imports dalteVio
Imports elteTra

Friend Class ClassZeilenTyp

    Public actTyp As ModulWordBericht.typWordZeile
    Public actZeilenNr As Integer
    Public actGruppenText As String
    ''' <summary>
    ''' Created empty with each instance, so callers can add to it without a null check.
    ''' </summary>
    Public actSummenspalten As New Collection
    Public actLeerzeileMitRahmen As Boolean

    Public Sub New(ByVal typ As ModulWordBericht.typWordZeile, ByVal zeilenNr As Integer, Optional ByVal gruppenText As String = "", Optional ByVal leerzeileMitRahmen As Boolean = False)
        Try
            actTyp = typ
            actZeilenNr = zeilenNr
            actGruppenText = gruppenText
            actLeerzeileMitRahmen = leerzeileMitRahmen
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

End Class
