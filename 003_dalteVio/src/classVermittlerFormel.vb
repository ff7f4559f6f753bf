' Holds one broker commission definition as flat fields, plus two formulas for the AP and BP
' share. The constructor copies the record's values and sets the parent AP and BP definition IDs
' only for the standard definition object. It builds both formulas through ClassFormel's
' type/field/value constructor. An exception during loading is shown and leaves the fields read so
' far in place.
Option Compare Text
Imports System.Math
Imports elteTra.ModulDatentypen
Imports elteTra.ModulMeldung
Imports dalteVio.ModulProvision
Imports elteTra.ModulDatentypenSystem

Public Class ClassVermittlerFormel
    Public actID As String
    Public actIDHauptsparte As String
    Public actIDSparte As String
    Public actIDVU As String
    Public actIDMitarbeiter As String
    Public actIDAgentur As String     ' snaphot
    Public actTarifFeld As String
    Public actTarifDaten As String
    Public actStornoReserve As Double
    Public actInfo As String
    Public actIDVaterAP As String ' ID der DVSAgenturPauschalProvision-Daten, die als Vater gelten für BP
    Public actIDVaterBP As String ' ID der DVSAgenturBestandProvision-Daten, die als Vater gelten
    ' aktuelle Werte der Vater-Provisions-Formel
    Public actFormelAP As ClassFormel
    Public actFormelBP As ClassFormel

    Public Sub New(record As ClassObjektRecord)
        Try
            actID = nzStr(record.getValue("system_ID"))
            actIDHauptsparte = nzStr(record.getValue("IDHauptsparte"))
            actIDSparte = nzStr(record.getValue("IDSparte"))
            actIDVU = nzStr(record.getValue("IDVU"))
            actIDMitarbeiter = nzStr(record.getValue("IDMitarbeiter"))
            actIDAgentur = nzStr(record.getValue("IDAgentur"))
            actTarifFeld = nzStr(record.getValue("TarifFeldGebundenAn"))
            actTarifDaten = nzStr(record.getValue("TarifDaten"))
            actStornoReserve = nzDbl(record.getValue("Stornoreserve"))
            actInfo = nzStr(record.getValue("Info"))

            ' Only the standard definition carries parent references; for any other object both
            ' IDs are empty strings rather than Nothing.
            If record.actDefinition.actIDObjekt = ModulProvision.IDObjektVermittlerStandardDefinition Then  ' DVSVermittlerPauschaleProvision
                actIDVaterAP = nzStr(record.getValue("IDVaterAP"))
                actIDVaterBP = nzStr(record.getValue("IDVaterBP"))
            Else
                actIDVaterAP = ""
                actIDVaterBP = ""
            End If

            ' The formula types go through CType directly, while values and fields use nzStr.
            Dim formelTypAP As typFormel = CType(record.getValue("FormelTypAP"), typFormel)
            Dim formelTypBP As typFormel
            Dim formelWertAP As String = nzStr(record.getValue("FormelWertAP"))
            Dim formelWertBP As String
            Dim formelFeldAP As String = nzStr(record.getValue("FormelFeldAPGebundenAn"))
            Dim formelFeldBP As String


            formelTypBP = CType(record.getValue("FormelTypBP"), typFormel)
            formelWertBP = nzStr(record.getValue("FormelWertBP"))
            formelFeldBP = nzStr(record.getValue("FormelFeldBPGebundenAn"))

            ' Through this constructor both formulas get a yearly reference period, and an empty
            ' value becomes -1.
            actFormelAP = New ClassFormel(formelTypAP, formelFeldAP, formelWertAP)
            actFormelBP = New ClassFormel(formelTypBP, formelFeldBP, formelWertBP)

        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

End Class
