' Footer row of a table or group that stores the group value it belongs to. When the row is
' created, it adds a sum cell for each column flagged for summing and passes each cell to the
' table to display.
Imports elteTra
Imports elteTra.ModulDatentypen
Imports elteTra.ModulSystem
Imports elteTra.ModulDatentypenSystem

Public Class ClassTabellenFussDb

    Inherits ClassTabellenFuss

    ''' <summary>
    ''' ClassSumme.calcSumme reads this to limit the total to this group when the table is grouped.
    ''' </summary>
    Public actGruppenWert As Object

    Sub New(ByVal tabelle As ClassTabelleDb, ByVal gruppenWert As Object, Optional isOpen As Boolean = True)
        MyBase.New(tabelle, isOpen)
        actGruppenWert = gruppenWert
    End Sub

    Private Sub ClassTabellenFuss_eventCreate() Handles Me.eventCreate

        Dim tabelle As ClassTabelleDb

        Dim col As ClassTabellenColumnDb
        Dim summe As ClassSumme

        Try

            tabelle = actTabelle

            For Each col In tabelle.actColumns

                If col.actSummieren = True Then

                    summe = New ClassSumme(Me, col)

                    Me.addZelle(summe, Nothing, 1)

                    tabelle.showSumme(summe)

                End If

            Next

        Catch ex As Exception
            showError(ex)
        End Try

    End Sub

End Class
