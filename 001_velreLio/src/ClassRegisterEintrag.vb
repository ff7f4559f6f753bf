' Holds, as public fields, one entry's option type, field name, section, data type, input field
' and original value.
Imports dalteVio
Imports elteTra
Imports velreLio.ModulConstant


Public Class ClassRegisterEintrag

    Public actTyp As FormularEinstellungen.optionTyp
    Public actFeld As String
    Public actRegAbschnitt As String
    Public actDatentyp As ModulDatentypen.dbFeldTyp
    Public WithEvents actFormularfeld As ClassEingabeFeld
    Public actOrgWert As Object

    
End Class
