' Row that holds one ClassDbRecord. When the base raises eventCreate, it builds one cell per
' column of its ClassTabelleDbProgramm, reading each value from the record by the bound field name
' of the column's formatting.
Imports dalteVio
Imports elteTra

Public Class ClassTabellenZeileDbProgramm
    Inherits ClassTabellenZeile

    Public actRecord As ClassDbRecord
    '
    ' ------------------------------------------------------------------------------------------
    ' constructor
    ' ------------------------------------------------------------------------------------------
    Public Sub New(ByVal tabelle As ClassTabelleDbProgramm, ByVal record As ClassDbRecord)
        MyBase.New(tabelle, "", True, True, "")

        actRecord = record
    End Sub
    '
    ' ------------------------------------------------------------------------------------------
    '
    ' ------------------------------------------------------------------------------------------
    Private Sub ClassTabellenZeileAccess_eventCreate() Handles MyBase.eventCreate
        Try

            ' actTabelle is narrowed to the program table to reach its columns. Cells follow
            ' column order and receive the column's number and the column's formatting object
            ' itself, so all rows share that formatting.
            Dim tabelle As ClassTabelleDbProgramm = actTabelle
            For Each spalte As ClassTabellenColumn In tabelle.actColumns

                Dim wert As Object = actRecord.getValue(spalte.actFormatierung.actGebundenAn, True)

                '(hier könnte wer noch bewertungen vornehmen wie z.B. currency.-Formate, Datum mit Konstanten etc.)

                Dim zelle As ClassTabellenZelle = New ClassTabellenZelle(Me, spalte.actSpaltenNr, spalte.actFormatierung, Nothing, wert, "")
                addZelle(zelle, Nothing, 1, Nothing)
            Next

        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub
End Class
