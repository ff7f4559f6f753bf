' Row of a ClassTabelleRecords table bound to one ClassDbRecord. On eventCreate it adds one cell
' per column with the record's value for the column's bound field. update later writes fresh
' values from the same record into the existing cells.
Imports elteTra

Public Class ClassTabellenZeileRecords
    Inherits ClassTabellenZeile

    Public actRecord As ClassDbRecord
    '
    ' ------------------------------------------------------------------------------------------
    ' constructor
    ' ------------------------------------------------------------------------------------------
    Public Sub New(ByVal tabelle As ClassTabelleRecords, ByVal record As ClassDbRecord)
        MyBase.New(tabelle, "", True, True, "")

        actRecord = record
    End Sub
    '
    ' ------------------------------------------------------------------------------------------
    '
    ' ------------------------------------------------------------------------------------------
    Private Sub ClassTabellenZeileRecords_eventCreate() Handles MyBase.eventCreate
        Try

            Dim tabelle As ClassTabelleRecords = actTabelle
            ' The loop variable is typed ClassTabellenColumnRecords, so every column of the table
            ' must be of that type. Each cell shares its column's formatting object.
            For Each spalte As ClassTabellenColumnRecords In tabelle.actColumns

                Dim wert As Object = actRecord.getValue(spalte.actFormatierung.actGebundenAn, True)

                '(hier könnte wer noch bewertungen vornehmen wie z.B. currency.-Formate, Datum mit Konstanten etc.)

                Dim zelle As ClassTabellenZelle = New ClassTabellenZelle(Me, spalte.actSpaltenNr, spalte.actFormatierung, Nothing, wert, "")
                addZelle(zelle, Nothing, 1, Nothing)
            Next

        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub
    '
    ' -----------------------------------------------------------------------
    ' update
    ' -----------------------------------------------------------------------
    Public Sub update()
        Try

            ' Cells are kept and only their values are set, so after actRecord changes, calling
            ' update refreshes the row without rebuilding it. Each cell finds its value by its
            ' formatting's bound field name.
            For Each zelle As ClassTabellenZelle In actZellenx
                zelle.setValueX(actRecord.getValue(zelle.actFormatierung.actGebundenAn, True))
            Next

        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub
End Class
