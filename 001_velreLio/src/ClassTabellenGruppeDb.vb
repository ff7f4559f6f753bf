' Group header row that keeps the raw group value next to its displayed text and adds no behavior.
Imports elteTra


Public Class ClassTabellenGruppeDb
    Inherits ClassTabellenGruppe

    Public actGruppenWert As Object

    Public Sub New(ByVal tabelle As ClassTabelleDb, ByVal gruppeWert As Object, ByVal gruppeText As String, Optional isOpen As Boolean = True)
        MyBase.New(tabelle, gruppeText, "", isOpen)
        actGruppenWert = gruppeWert
    End Sub


End Class
