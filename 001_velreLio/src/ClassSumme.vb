' Footer cell that totals one table column. calcSumme starts from the table query's selection and,
' when the table is grouped, adds a condition on this footer's group value. It then asks the
' application for the sum of the column's bound field. showSumme writes a value into the cell and
' widens the column when the text does not fit.
Imports elteTra.ModulDatentypenSystem
Imports elteTra.ModulSystem
Imports elteTra
Imports dalteVio

Public Class ClassSumme
    Inherits ClassTabellenZelle

    Public actID As String = newGUID()

    Public actColumn As ClassTabellenColumnDb

    Public Sub New(ByVal fuss As ClassTabellenFussDb, ByVal col As ClassTabellenColumnDb)
        MyBase.New(fuss, col.actSpaltenNr, col.actFussFormatierung, Nothing, 0)

        actColumn = col

    End Sub


    Public Sub showSumme(ByVal wert As Double)

        Dim diff As Double

        Try

            setValueX(wert)
            ' Rendered text width plus 4 units of padding. The column is only ever widened here,
            ' never narrowed.
            diff = getTextWidth(Me, getText()) + 4
            If actColumn.actDx < diff Then actColumn.setDx(diff)

        Catch ex As Exception
            showError(ex)
        End Try

    End Sub



    Public Function calcSumme() As Double
        Dim summe As Double = 0
        Dim fuss As ClassTabellenFussDb
        Dim tabelle As ClassTabelleDb
        Dim def As ClassObjektDefinition
        Dim eig As ClassObjektEigenschaft
        Dim bed As ClassSelektion
        Dim selGruppe As String

        Try

            fuss = actTabellenZeile
            tabelle = fuss.actTabelle
            def = tabelle.actDef
            eig = tabelle.actGruppeEigenschaft

            bed = New ClassSelektion(tabelle.actAbfrage.actSelektion)


            ' Without a group property there is no group filter, so the sum covers everything the
            ' query selects.
            If IsNothing(eig) = False Then
                selGruppe = getFeldSelektion(eig.actGebundenAn, eig.actDatentypUser, fuss.actGruppenWert, True, eig.actDatentypDb)
                bed.actGrundSelektion = appendBedingung(bed.actGrundSelektion, selGruppe)
            End If

            summe = tabelle.actApplikationUI.actApplikation.getSumme(def, bed, actColumn.actEigenschaft.actGebundenAn)


        Catch ex As Exception
            showError(ex)
        End Try

        ' If any step throws, the error is shown and 0 is returned.
        Return summe

    End Function

End Class
