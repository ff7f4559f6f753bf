Option Compare Text

Imports elteTra
Imports elteTra.ModulMeldung
Imports elteTra.ModulDatentypen
Imports elteTra.ModulDatentypenSystem
Imports elteTra.ModulObjTypConst

Public Module ModulProtokollClient
    ''' <summary>
    ''' Returns True only if an entry bound to gebundenAn exists and its Datum1 is strictly later
    ''' than abDatum. A missing entry, an empty date or an exception gives False.
    ''' </summary>
    Function protokollIstGeändertAb(ByVal protokoll As ClassDbRecordList, ByVal gebundenAn As String, ByVal abDatum As Date) As Boolean
        Dim protokollRecordResult As ClassDbRecord

        Try
            protokollRecordResult = protokollFindFeld(protokoll, gebundenAn)

            If protokollRecordResult Is Nothing Then Exit Function

            Dim letztBearbeit As Date? = CType(protokollRecordResult.getValue("Datum1", False), Date?)

            If Not letztBearbeit.HasValue Then Exit Function

            Return (letztBearbeit > abDatum)
        Catch ex As Exception
            showError(ex)
        End Try
    End Function

    Function protokollFindFeld(ByVal protokoll As ClassDbRecordList, ByVal gebundenAn As String) As ClassDbRecord
        Try
            ' Returns the first record whose gebundenAn matches, compared case-insensitively under
            ' Option Compare Text. Without a match, or on an exception, the result is Nothing.
            For Each protokollRecord As ClassDbRecord In protokoll
                If nzStr(protokollRecord.getValue("gebundenAn", True)) = gebundenAn Then
                    Return protokollRecord
                End If
            Next
        Catch ex As Exception
            showError(ex)
        End Try
    End Function
End Module
