' Formatting helpers that turn dates, amounts and names into the text forms written into the SEPA
' XML. Each one catches its own exceptions, reports them with showError and then returns an empty
' string.
Option Compare Text
Imports elteTra.ModulMeldung
Imports elteTra.ModulString

Public Module ModulSepa

    Public Function getISODateTime(datum As Date, inklUhrzeit As Boolean) As String

        ' Datum in XML lesbares Format umwandeln 

        getISODateTime = ""
        Try
            Dim formatString As String
            If inklUhrzeit Then
                ' With the time included, the value is converted to UTC and marked by a literal Z,
                ' as in "…T14:05:00Z". Without the time only yyyy-MM-dd is written and no
                ' conversion happens.
                datum = datum.ToUniversalTime
                formatString = "yyyy-MM-ddTHH:mm:ssZ"
            Else
                formatString = "yyyy-MM-dd"
            End If
            getISODateTime = Format(datum, formatString)
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Function

    Public Function getXMLWährung(betrag As Double) As String

        ' Format x.yz -ohne Tausendertrennzeichen-

        getXMLWährung = ""
        Try
            ' "#0.00" gives at least one integer digit, two decimals and no group separators. A
            ' comma decimal from the current culture is then replaced by a dot, so 1234.5 gives
            ' "1234.50" and 0.456 gives "0.46".
            Return textErsetzen(Format(betrag, "#0.00"), ",", ".", CompareMethod.Text)
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Function

    Public Function checkStringValue(wert As String, leerzeichenErlauben As Boolean) As String

        ' Leerzeichen soll gefiltert werden

        checkStringValue = ""
        Try
            ' Leerzeichen streichen und Umlaute umschreiben
            If Not leerzeichenErlauben Then wert = Replace(wert, " ", "")
            ' Binary comparison keeps upper and lower case apart; a text comparison would let "Ü"
            ' also match "ü" and write "Ue" for it. For example, "Müller Straße" with spaces not
            ' allowed becomes "MuellerStrasse".
            wert = Replace(wert, "Ü", "Ue", 1, -1, CompareMethod.Binary)
            wert = Replace(wert, "ü", "ue", 1, -1, CompareMethod.Binary)
            wert = Replace(wert, "Ö", "Oe", 1, -1, CompareMethod.Binary)
            wert = Replace(wert, "ö", "oe", 1, -1, CompareMethod.Binary)
            wert = Replace(wert, "Ä", "Ae", 1, -1, CompareMethod.Binary)
            wert = Replace(wert, "ä", "ae", 1, -1, CompareMethod.Binary)
            wert = Replace(wert, "ß", "ss", 1, -1, CompareMethod.Binary)
            checkStringValue = wert
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Function


End Module
