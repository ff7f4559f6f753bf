' Marks every record of a recordset as deleted, or restores them, by setting or clearing the
' system_delete_at field, and saves each changed record with a protocol text. A restore requires
' the change right and a deletion requires the delete right on the object definition; without the
' right the function returns False before any record is touched. One timestamp is taken before the
' loop and shared by all records of a run.
Option Compare Text
Option Strict Off
Option Explicit On

Imports elteTra

Public Module ModulDeleteRestore


    '''--------------------------------------------------------------------------------------------------
    ''' <summary>
    '''   Die Löschung (oder eben Wiederherstellung) von Daten einleiten. Unterscheidung zwischen einzelnen Daten und ganzen Listen </summary>
    ''' <returns>   True oder False </returns>
    '''--------------------------------------------------------------------------------------------------
    Public Function doDeleteRestore(fortschritt As ClassFortschritt, objektInstanz As ClassObjektRecordset, flagRestore As Boolean) As Boolean

        Dim zeile As ClassObjektRecord
        Dim def As ClassObjektDefinition
        Dim ok As Boolean
        Dim i As Integer
        Dim count As Integer
        Dim deletedAt As Object
        Dim protokollText As String
        Dim flag As Boolean
        Dim value As Object

        doDeleteRestore = False

        Try

            def = objektInstanz.actDef
            ' Restore checks the change right, deletion checks the delete right.
            If flagRestore Then
                ok = objektInstanz.actApplikation.getRechtÄndern(def)
            Else
                ok = objektInstanz.actApplikation.getRechtLöschen(def)
            End If

            If Not ok Then Exit Function

            If flagRestore Then
                ' Restore clears the field, and deletion writes the current time, the same for
                ' every record.
                deletedAt = Nothing
                protokollText = "Serien-Wiederherstellung"
            Else
                deletedAt = Now
                Call ModulSql.sqlDateTime(deletedAt, True)
                protokollText = "Serien-Löschung"
            End If

            count = objektInstanz.count
            If Not fortschritt Is Nothing Then fortschritt.setCount(count)
            For i = 1 To count
                If Not fortschritt Is Nothing Then
                    ok = fortschritt.update(i, "Datensatz: " & i & "/" & objektInstanz.count, 0)
                    If Not ok Then Exit Function
                End If
                zeile = objektInstanz.getRecord(i)
                value = zeile.getValue("system_delete_at")
                ' Only records whose state actually changes are touched: a restore acts on records
                ' with a delete date, a deletion on records without one, so records that are
                ' already deleted keep their original timestamp.
                If flagRestore Then
                    flag = nzStr(value) <> ""
                Else
                    flag = nzStr(value) = ""
                End If
                If flag Then
                    ' *** Löschen
                    zeile.setValue("system_delete_at", deletedAt, True)
                    ' The first failed update ends the run with False; records updated before it
                    ' stay changed.
                    If Not zeile.update(protokollText, True, False, False, False) Then Exit Function
                End If
            Next i

            doDeleteRestore = True

        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")
        End Try


    End Function


End Module
