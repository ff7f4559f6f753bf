' Holds one risk-rate row attached to an agency formula. It keeps a link back to the parent
' ClassAgenturFormel and loads the object definition named by the row's IDObjekt. It then builds
' the row's own ClassFormel from the same record.
Imports System.Math
Imports elteTra.ModulDatentypen
Imports elteTra.ModulMeldung
Imports elteTra.ModulDatentypenSystem

Public Class ClassRisikoFormel
    Public actVaterFormel As ClassAgenturFormel
    Public actDef As ClassObjektDefinition
    Public actTarifFeld As String
    Public actTarifDaten As String
    Public actFormel As ClassFormel   ' Riskanteil oder zusätzlicher Risikoanteil (AP abhängig)

    Public Sub New(applikation As ClassApplikation, recordRisikoSätze As ClassObjektRecord, vaterFormel As ClassAgenturFormel)
        Try
            actVaterFormel = vaterFormel

            ' Risikoart oder Risikoklasse
            Dim risikoDefId As String = nzStr(recordRisikoSätze.getValue("IDObjekt"))
            actDef = applikation.getObjektDefinition(risikoDefId, True)   ' mit Eigenschaften

            actTarifFeld = nzStr(recordRisikoSätze.getValue("TarifFeldGebundenAn"))
            actTarifDaten = nzStr(recordRisikoSätze.getValue("TarifDaten"))

            actFormel = New ClassFormel(recordRisikoSätze)

        Catch ex As Exception
            ' The error is shown, and the object keeps whatever fields were assigned before the
            ' failure.
            showError(ex)
        End Try
    End Sub

End Class
