' Pairs an object property with a field status (open, unchanged, changed or being calculated); the
' constructor sets both, and both stay public fields that callers can change later.
Imports elteTra

Public Class ClassObjektFeldFormel
    Enum feldStatusTyp
        statusOffen
        statusUnverändert
        statusVerändert
        statusInBerechnung
    End Enum
    Public actEigenschaft As ClassObjektEigenschaft
    Public actFeldStatus As feldStatusTyp

    Public Sub New(eigenschaft As ClassObjektEigenschaft, status As feldStatusTyp)
        Try
            actEigenschaft = eigenschaft
            actFeldStatus = status
        Catch ex As Exception
            ModulMeldung.showError(ex)
        End Try
    End Sub
End Class
