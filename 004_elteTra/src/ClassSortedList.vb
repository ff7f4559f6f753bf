''' <summary>
''' A sorted list whose addx stores entries under lower-cased keys; duplicates are reported through
''' showError.
''' </summary>
Public Class ClassSortedList

    Inherits System.Collections.Generic.SortedList(Of String, Object)

    Public Sub addx(ByVal daten As Object, ByVal key As String)
        Try
            Add(LCase(key), daten)
        Catch ex As Exception
            showError(ex, 0)
        End Try
    End Sub

End Class
