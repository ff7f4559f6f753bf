Option Compare Text
''' <summary>
''' globale Konstanten
''' </summary>
Public Module GlobalsE

    ''' <summary>
    ''' system_type_id der SQL-Server Systemtypen (sys.types), wie in getSQLTypName
    ''' </summary>
    Public Enum SystemtypenE
        SystemtypDatetime = 61
        SystemtypBit = 104
        SystemtypNVarchar = 231
    End Enum

End Module
