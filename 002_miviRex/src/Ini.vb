Option Compare Text
''' <summary>
''' Ergebnis einer Prüfung
''' </summary>
Public Module Ini

    Public Enum IniErgebnis
        iOK = 0
        iError = 1
    End Enum

End Module
