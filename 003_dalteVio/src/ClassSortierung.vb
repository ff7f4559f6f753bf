' Collects any objects, each tagged with a text key, and returns them as an array ordered by that
' key. insert wraps each pair in a ClassSortObjekt and adds it to a 1-based Collection. sort
' copies the entries into a 0-based array and orders it with ClassSortierer. Because of Option
' Compare Text, the key comparison ignores case.
Option Compare Text
Imports elteTra.ModulMeldung

Public Class ClassSortierung

    Private liste As Collection

    Sub New()
        liste = New Collection
    End Sub

    Public Class ClassSortObjekt
        Public data As Object
        Public info As String
    End Class

    Public Sub insert(data As Object, info As String)
        ' Objekt aufnehmen

        Dim objekt As ClassSortObjekt = New ClassSortObjekt
        Try
            objekt.data = data
            objekt.info = info
            liste.Add(objekt)
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    Public Function sort() As Array
        ' Werteliste sortieren und als Array zurückgeben

        Dim sortListe() As ClassSortObjekt = Nothing
        Dim i As Integer
        Dim e1 As ClassSortObjekt = New ClassSortObjekt
        Dim sortierer As ClassSortierer = New ClassSortierer
        sort = Nothing
        Try
            ' An empty list gives an empty array, not Nothing.
            Array.Resize(sortListe, liste.Count)
            For i = 1 To liste.Count
                e1 = liste(i)
                ' Collection indices start at 1 and array slots at 0, hence i - 1.
                sortListe.SetValue(e1, i - 1)
            Next
            ' Array.Sort is not stable, so entries with equal keys may come back in any order.
            Array.Sort(Of ClassSortObjekt)(sortListe, sortierer)
            sort = sortListe
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Function

    Public Class ClassSortierer
        Implements IComparer(Of ClassSortObjekt)
        Public Function Compare(e1 As ClassSortObjekt, e2 As ClassSortObjekt) As Integer _
                Implements IComparer(Of ClassSortObjekt).Compare
            ' Under Option Compare Text, "abc" and "ABC" compare equal and give 0.
            If e1.info < e2.info Then
                Return -1
            ElseIf e1.info > e2.info Then
                Return 1
            Else
                Return 0
            End If
        End Function
    End Class

    Public Function anzahl() As Integer
        anzahl = 0
        Try
            anzahl = liste.Count
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Function

End Class
