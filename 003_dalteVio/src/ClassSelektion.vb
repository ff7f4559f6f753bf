' Bundles the string actGrundSelektion, an optional ClassBedingungen tree and a deleteAuswahl
' value; the first constructor stores its arguments as given, sharing the tree. The copying
' constructor builds a new ClassBedingungen as a top-level copy with no parent condition.
Imports elteTra

Public Class ClassSelektion
    Public actGrundSelektion As String
    Public actBedingungen As ClassBedingungen
    Public actDelAuswahl As ModulObjTypConst.deleteAuswahl
    Public Sub New(Optional grundSelektion As String = "", Optional bedingungen As ClassBedingungen = Nothing, Optional delAuswahl As ModulObjTypConst.deleteAuswahl = 1)
        Try
            actGrundSelektion = grundSelektion
            actBedingungen = bedingungen
            actDelAuswahl = delAuswahl
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub
    Public Sub New(selektion As ClassSelektion)
        Try
            actGrundSelektion = selektion.actGrundSelektion
            actDelAuswahl = selektion.actDelAuswahl
            If selektion.actBedingungen Is Nothing Then
                actBedingungen = Nothing
            Else
                actBedingungen = New ClassBedingungen(selektion.actBedingungen, Nothing)
            End If
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub
End Class
