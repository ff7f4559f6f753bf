' Climbs the parent chain from a record's parent and returns the nearest ancestor whose definition
' derives from def, or Nothing when the chain ends without a match.
Imports elteTra

Public Module ModulDatensatz
    Public Function findVater(ByVal datensatz As ClassDatensatz, ByVal def As ClassObjektDefinition) As ClassDatensatz
        Dim tempVater As ClassDatensatz

        Try
            tempVater = datensatz.actVaterDatensatz

            ' The record itself is never tested; the loop ends at the first ancestor that has no
            ' parent.
            While Not tempVater Is Nothing
                If tempVater.actDefinition.istAbleitung(def) Then
                    findVater = tempVater
                    Exit Function
                End If

                tempVater = tempVater.actVaterDatensatz
            End While
        Catch ex As Exception
            showError(ex, 0)
        End Try
    End Function
End Module
