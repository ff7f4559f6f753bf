' Keeps a set of ClassDatensatz records in one collection, plus a main record that is assigned
' separately. addDatensatz links each record back to this set before storing it. Both
' findDatensatz overloads scan the collection in insertion order and return the first match, or
' Nothing when none matches. Option Compare Text makes their string comparisons case-insensitive.
Option Compare Text
Imports elteTra

Public Class ClassSatz
    Public actDatensätze As New Collection
    Public actHauptDatensatz As ClassDatensatz = Nothing

    ''' <summary>
    ''' Returns 0 if reading the count throws, after the error has been shown.
    ''' </summary>
    Public Function countDatensätze() As Integer
        Dim tempCount As Integer = 0

        Try
            tempCount = actDatensätze.Count
        Catch ex As Exception
            showError(ex, 0)
        End Try

        Return tempCount
    End Function

    Public Function findDatensatz(ByVal IDObjekt As String, ByVal datensatzNr As Integer) As ClassDatensatz
        Dim tempDatensatz As ClassDatensatz = Nothing

        Try
            For Each tempDatensatz In actDatensätze
                ' Both the object ID and the record number must match. Under Option Compare Text
                ' an ID "abc" also matches "ABC".
                If tempDatensatz.actDefinition.actIDObjekt = IDObjekt And tempDatensatz.actDatensatzNr = datensatzNr Then
                    findDatensatz = tempDatensatz
                    Exit Function
                End If
            Next
        Catch ex As Exception
            showError(ex, 0)
        End Try
    End Function

    Public Function findDatensatz(ByVal basisDef As ClassObjektDefinition, ByVal objSuchFeld As String, ByVal daten As String) As ClassDatensatz
        Dim tempDatensatz As ClassDatensatz = Nothing

        Try
            For Each tempDatensatz In actDatensätze
                ' Only records whose definition derives from basisDef are compared on objSuchFeld,
                ' so records of unrelated definitions with an equal field value are skipped.
                If tempDatensatz.actDefinition.istAbleitung(basisDef) Then
                    If nzStr(tempDatensatz.getValue(objSuchFeld)) = daten Then
                        findDatensatz = tempDatensatz
                        Exit Function
                    End If
                End If
            Next
        Catch ex As Exception
            showError(ex, 0)
        End Try
    End Function

    Public Sub addDatensatz(ByVal datensatz As ClassDatensatz)
        Try
            ' The back-reference is set before the record is stored, so a record in the collection
            ' always points to this set.
            datensatz.actSatz = Me

            actDatensätze.Add(datensatz)
        Catch ex As Exception
            showError(ex, 0)
        End Try
    End Sub
End Class
