' Holds the settings for one relation: a sort order, a selection, a name, the property it is based
' on and the object definition it refers to. The constructor only copies its arguments into public
' fields, which callers may read or replace later.
Imports elteTra.ModulDatentypen
Imports elteTra.ModulSystem
Imports elteTra.ModulMeldung
Imports elteTra.ModulSuche
Imports elteTra.ModulDatenbankAPI
Imports elteTra.ModulDatenbank
Imports elteTra.ModulDatentypenSystem
Imports elteTra.ModulSicherheit
Imports elteTra.ModulObjektDefinition
Imports dalteVio.ModulStandardLibrary
Imports elteTra.ClassObjektDefinition


Public Class ClassRelation
    Public actSortierung As String
    Public actSelektion As String
    Public actName As String
  
    Public actRelationsEigenschaft As elteTra.ClassObjektEigenschaft
    Public actRelationsDefinition As elteTra.ClassObjektDefinition

    Public Sub New(ByVal sortierung As String, _
                   ByVal selektion As String, _
                   ByVal name As String, _
                   ByVal eigenschaft As elteTra.ClassObjektEigenschaft, _
                   ByVal def As elteTra.ClassObjektDefinition)


        ' Only plain assignments happen here, so the catch only reports an error through showError
        ' and leaves the object partly filled.
        Try

            actSortierung = sortierung
            actSelektion = selektion
            actName = name
            actRelationsEigenschaft = eigenschaft

            actRelationsDefinition = def

        Catch ex As Exception
            showError(ex)

        End Try

    End Sub

End Class
