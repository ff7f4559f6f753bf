' Validates account numbers against several check-digit schemes, each picked by its method code.
' Each public methodeXX takes a bank code and an account number. On success it returns the number
' left-padded with zeros to ten digits; the private methode06 instead returns a nine-digit body
' plus the computed check digit. On failure it returns an empty string. The public methods cut the
' padded number into the digit ranges their scheme uses and pass them, with a weight pattern, to
' private helpers that compute the expected check digit; some schemes accept fixed number ranges
' or account kinds without any check. Every function sets its empty or False result first and
' leaves early through Exit Try, so rejected input keeps that default, and exceptions such as
' those from non-digit characters go to ModulMeldung.showError. Option Compare Text governs the
' string comparisons, including the account-range tests.
Option Compare Text

Imports System.Math
Imports elteTra
Imports elteTra.ModulDatentypenSystem

Module ModulKontonummerPrüfen

#Region "Prüfung der Kontonummer"

    ''' <summary>
    ''' Modulus-11 scheme. All digits but the last are padded to nine, reversed so the first weight
    ''' falls on the digit left of the check digit, multiplied by the weights and summed without
    ''' digit sums. Example "1234567892": body "123456789" reversed is "987654321", weighted by
    ''' 234567234 gives 18+24+28+30+30+28+6+6+4 = 174, 174 Mod 11 = 9, 11 - 9 = 2, which equals the
    ''' last digit, so "1234567892" is returned.
    ''' </summary>
    Private Function methode06(ByVal blz As String, ByVal kto As String, ByVal pattern As String) As String

        Dim prüfzifferStr As String
        Dim prüfzifferInt As Integer
        Dim prüfzifferIst As String = ""
        Dim ktoText As String = ""
        Dim ktoTextRevers As String
        Dim idx As Integer
        Dim gewNumInt, produktInt As Integer

        methode06 = ""

        Try

            ' blz is only tested for being empty; no calculation in this module reads it.
            If blz = "" Or kto = "" Then Exit Try

            prüfzifferStr = Right(kto, 1)
            ' A one-character kto leaves an empty body that pads to nine zeros; a kto longer than
            ' ten leaves a body longer than nine, which the pattern-length test below rejects for
            ' the nine-weight pattern both callers pass.
            ktoText = Left(kto, kto.Length - 1)
            ktoText = ktoText.PadLeft(9, "0"c)
            If ktoText.Length > pattern.Length Then Exit Try
            ktoTextRevers = StrReverse(ktoText)

            For idx = 1 To ktoTextRevers.Length

                ' A non-digit character makes CInt throw, so the catch reports it and the result
                ' stays empty.
                gewNumInt = CInt(CStr(GetChar(ktoTextRevers, idx))) _
                          * CInt(CStr(GetChar(pattern, idx)))
                produktInt = produktInt + gewNumInt

            Next

            ' Remainder 1 gives 10 and remainder 0 gives 11; both map to check digit "0".
            prüfzifferInt = 11 - (produktInt Mod 11)
            If prüfzifferInt >= 10 Then
                prüfzifferIst = "0"
            Else
                prüfzifferIst = CStr(prüfzifferInt)
            End If

            If prüfzifferIst = prüfzifferStr Then
                ' For a ten-digit input this equals the input; shorter inputs come back
                ' zero-padded to ten digits.
                methode06 = ktoText & prüfzifferIst
            End If

        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")
        End Try

    End Function

    ''' <summary>
    ''' Public entry with the weights 234567234; methode99 calls this overload, while methode95
    ''' calls the private one directly with the same weights.
    ''' </summary>
    Public Function methode06(ByVal blz As String, ByVal kto As String) As String

        Dim pattern As String = "234567234"

        methode06 = ""

        Try

            If blz = "" Or kto = "" Then Exit Try
            methode06 = methode06(blz, kto, pattern)

        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")
        End Try

    End Function

    ''' <summary>
    ''' Checks digit 8 of the ten-digit form against digits 2-7 using the digit-sum helper with
    ''' weights 212121. An eight-digit number that fails is retried once as if its subaccount digits
    ''' "00" were missing.
    ''' </summary>
    Public Function methode13(ByVal blz As String, ByVal kto As String) As String

        Dim gewichteteAddition As String = ""
        Dim prüfzifferIst As String = ""
        Dim ktoText As String = ""
        Dim pattern As String = "212121"
        Dim prüfzifferStr As String

        methode13 = ""

        Try
            If blz = "" Or kto = "" Then Exit Try
            ' Six and seven digits are read as lacking a two-digit suffix, so "00" is appended
            ' before padding; other lengths outside 6-10 are rejected.
            Select Case kto.Length
                Case 6, 7
                    ktoText = (kto & "00").PadLeft(10, "0"c)
                Case 8, 9
                    ktoText = kto.PadLeft(10, "0"c)
                Case 10
                    ktoText = kto
                Case Else
                    Exit Try
            End Select
            ' Digits 9 and 10 take no part in the check.
            gewichteteAddition = Mid(ktoText, 2, 6)
            prüfzifferStr = Mid(ktoText, 8, 1)
            ' Reversal puts weight 2 on digit 7, next to the check digit.
            If prüfzifferMethode00Bestimmen(prüfzifferIst, gewichteteAddition, pattern, True) = False Then Exit Try
            ' Example "12345678": "0012345678" weights "012345" to sum 15, expected 5 against
            ' stored 6; the retry "1234567800" weights "234567" to sum 24, expected 6 against
            ' stored 8, so the result is empty.
            If prüfzifferIst <> prüfzifferStr And kto.Length = 8 Then
                ktoText = kto & "00"
                gewichteteAddition = Mid(ktoText, 2, 6)
                prüfzifferStr = Mid(ktoText, 8, 1)
                If prüfzifferMethode00Bestimmen(prüfzifferIst, gewichteteAddition, pattern, True) = False Then Exit Try
            End If
            If prüfzifferIst = prüfzifferStr Then
                methode13 = ktoText
            End If

        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")
        End Try

    End Function

    ''' <summary>
    ''' Checks digit 10 against digits 3-9 with weights 2121212 reversed, so weight 2 falls on digit
    ''' 9; digits 1 and 2 are ignored.
    ''' </summary>
    Public Function methode60(ByVal blz As String, ByVal kto As String) As String

        Dim gewichteteAddition As String = ""
        Dim prüfzifferIst As String = ""
        Dim ktoText As String = ""
        Dim pattern As String = "2121212"
        Dim prüfzifferStr As String

        methode60 = ""

        Try

            If blz = "" Or kto = "" Then Exit Try

            ktoText = kto.PadLeft(10, "0"c)
            gewichteteAddition = Mid(ktoText, 3, 7)
            prüfzifferStr = Mid(ktoText, 10, 1)
            If prüfzifferMethode00Bestimmen(prüfzifferIst, gewichteteAddition, pattern, True) = False Then Exit Try
            If prüfzifferIst = prüfzifferStr Then
                methode60 = ktoText
            End If

        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")
        End Try

    End Function

    ''' <summary>
    ''' Fixes the weights at 212121 for the three-argument overload, which methodeC7 also calls.
    ''' </summary>
    Public Function methode63(ByVal blz As String, ByVal kto As String) As String

        Dim pattern As String = "212121"

        methode63 = ""

        Try
            methode63 = methode63(blz, kto, pattern)
        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")
        End Try

    End Function

    ''' <summary>
    ''' Checks digit 8 against digits 2-7, and if that fails and the number starts with "000",
    ''' checks digit 10 against digits 4-9 with the same weights.
    ''' </summary>
    Public Function methode63(ByVal blz As String, ByVal kto As String, ByVal pattern As String) As String

        Dim prüfzifferIst As String = ""
        Dim gewichteteAddition As String = ""
        Dim ktoText As String = ""
        Dim prüfzifferStr As String

        methode63 = ""

        Try

            If blz = "" Or kto = "" Then Exit Try

            ktoText = kto.PadLeft(10, "0"c)
            ' Any nonzero first digit after padding rejects the number, including every ten-digit
            ' input not starting with 0.
            If Left(ktoText, 1) <> "0" Then Exit Try
            gewichteteAddition = Mid(ktoText, 2, 6)
            prüfzifferStr = Mid(ktoText, 8, 1)
            If prüfzifferMethode63Bestimmen(prüfzifferIst, gewichteteAddition, pattern, True) = False Then Exit Try

            If prüfzifferIst = prüfzifferStr Then
                methode63 = ktoText
            ElseIf Left(ktoText, 3) = "000" Then
                gewichteteAddition = Mid(ktoText, 4, 6)
                prüfzifferStr = Right(ktoText, 1)
                ' Reversed as in the first check, so weight 2 falls on the rightmost of digits
                ' 4-9.
                If prüfzifferMethode63Bestimmen(prüfzifferIst, gewichteteAddition, pattern, True) = False Then Exit Try
                If prüfzifferIst = prüfzifferStr Then
                    methode63 = ktoText
                End If
            End If

        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")
        End Try

    End Function

    ''' <summary>
    ''' Modulus-11 check run on two layouts, digits 2-7 against digit 8 and digits 4-9 against digit
    ''' 10; either match accepts the number. blz is not tested here.
    ''' </summary>
    Public Function methode76(ByVal blz As String, ByVal kto As String) As String

        Dim gewichteteAddition As String = ""
        Dim prüfzifferIst As String = ""
        Dim ktoText As String
        Dim pattern As String = "234567"
        Dim prüfzifferStr, Firstposition As String
        Dim prüfziffer1 As Boolean = False
        Dim prüfziffer2 As Boolean = False

        methode76 = ""

        Try
            If kto = "" Then Exit Try
            ktoText = kto.PadLeft(10, "0"c)
            gewichteteAddition = Mid(ktoText, 2, 6)
            prüfzifferStr = Mid(ktoText, 8, 1)
            Firstposition = Left(ktoText, 1)

            ' Numbers whose padded form starts with 1, 2, 3 or 5 are rejected outright; padding
            ' means every input of up to nine digits passes this test with first digit 0.
            Select Case Firstposition
                Case "1", "2", "3", "5"
                    Exit Try
                Case Else
                    ' Example "0123456000": digits "123456" reversed to "654321" weighted 2-7 give
                    ' 12+15+16+15+12+7 = 77, 77 Mod 11 = 0, matching digit 8; the second layout
                    ' gives 94 Mod 11 = 6 against digit 10 = 0, so only the first matches and the
                    ' padded number is returned.
                    If prüfzifferMethode76Bestimmen(prüfzifferIst, gewichteteAddition, pattern, True) = False Then Exit Try
                    If prüfzifferIst = "" Then Exit Try
                    If prüfzifferStr = prüfzifferIst Then prüfziffer1 = True

                    gewichteteAddition = Mid(ktoText, 4, 6)
                    prüfzifferStr = Mid(ktoText, 10, 1)
                    If prüfzifferMethode76Bestimmen(prüfzifferIst, gewichteteAddition, pattern, True) = False Then Exit Try
                    If prüfzifferStr = prüfzifferIst Then prüfziffer2 = True

                    ' Both layouts failing leaves the empty result.
                    If prüfziffer1 = False And prüfziffer2 = False Then Exit Try

                    If prüfziffer1 Xor prüfziffer2 Then
                        If prüfziffer1 Then
                            methode76 = ktoText
                        Else
                            ' Only the shifted layout matched. A number of up to eight digits is
                            ' read as lacking its two-digit subaccount, and appending "00" moves
                            ' the matched check digit to position 8.
                            methode76 = If(kto.Length > 8, ktoText, (kto & "00").PadLeft(10, "0"c))
                        End If
                    Else
                        ' Both layouts matching returns the padded number unchanged.
                        methode76 = ktoText
                    End If

            End Select


        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")
        End Try

    End Function

    ''' <summary>
    ''' Accepts five fixed ranges of the padded number without any check and runs the modulus-11
    ''' scheme of methode06 on everything else.
    ''' </summary>
    Public Function methode95(ByVal blz As String, ByVal kto As String) As String

        Dim pattern As String = "234567234"
        Dim ktoText As String

        methode95 = ""

        Try

            If kto = "" Or blz = "" Then Exit Try
            ktoText = kto.PadLeft(10, "0"c)

            ' Both sides are ten-digit strings, so the string comparison orders them like the
            ' numbers; "1500000" pads to "0001500000" and falls in the first range. And binds
            ' tighter than Or, so each line forms one range.
            If ktoText >= "0000000001" And ktoText <= "0001999999" Or
                ktoText >= "0009000000" And ktoText <= "0025999999" Or
                ktoText >= "0396000000" And ktoText <= "0499999999" Or
                ktoText >= "0700000000" And ktoText <= "0799999999" Or
                ktoText >= "0910000000" And ktoText <= "0989999999" Then
                methode95 = ktoText
                Exit Try
            End If

            ' The raw kto is passed; the private methode06 pads its body itself, so padding here
            ' would not change the outcome.
            methode95 = methode06(blz, kto, pattern)

        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")
        End Try

    End Function

    ''' <summary>
    ''' Numbers from 0396000000 to 0499999999 are accepted without a check; all others go through
    ''' methode06 with weights 234567234.
    ''' </summary>
    Public Function methode99(ByVal blz As String, ByVal kto As String) As String

        Dim ktoText As String = ""
        Dim vonKtoNr As String = "0396000000"
        Dim bisKtoNr As String = "0499999999"

        methode99 = ""

        Try

            If blz = "" Or kto = "" Then Exit Try
            ktoText = kto.PadLeft(10, "0"c)
            If ktoText < vonKtoNr Or ktoText > bisKtoNr Then
                ' The ten-digit padded form is passed, so the returned value is always ten digits
                ' for inputs of up to ten digits.
                methode99 = methode06(blz, ktoText)
            Else
                methode99 = ktoText
            End If

        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")
        End Try

    End Function

    ''' <summary>
    ''' Picks the rule by the length of the unpadded input, and for ten digits by the first digit.
    ''' </summary>
    Public Function methodeC5(ByVal blz As String, ByVal kto As String) As String

        Dim gewichteteAddition As String = ""
        Dim prüfzifferIst As String = ""
        Dim ktoText As String = ""
        Dim pattern As String
        Dim prüfzifferStr As String
        Dim auswertUnterKtoArt As String         'achtung Unterkontoart, nicht zu verwechseln mit Kontoart

        methodeC5 = ""

        Try
            If blz = "" Or kto = "" Then Exit Try

            'Stammnummer
            If kto.Length <> 6 And (kto.Length < 8 Or kto.Length > 10) Then Exit Try

            ktoText = kto.PadLeft(10, "0"c)

            Select Case kto.Length
                Case 6                                  'Gleicher Kontoinhaber gleiche Kontoart geprüft
                    'Firstposition 0 = Sparkassenbuch/ ab 1-8 Sparbuchlaufkonto
                    'Firstposition >= 1
                    auswertUnterKtoArt = Mid(ktoText, 5, 1)
                    ' In the padded form of a six-digit number, position 5 is the input's first
                    ' digit, which must be 1 to 8.
                    If Not (auswertUnterKtoArt >= "1" And auswertUnterKtoArt <= "8") Then Exit Try
                    prüfzifferStr = Right(ktoText, 1)
                    pattern = "21212"
                    gewichteteAddition = Mid(ktoText, 5, 5)
                    ' Called without reversal, so weight 2 falls on digit 5 and weight 1 on digit
                    ' 6; digit 10 is the check digit.
                    If prüfzifferMethode75Bestimmen(prüfzifferIst, gewichteteAddition, pattern) = False Then Exit Try
                    If prüfzifferIst = prüfzifferStr Then methodeC5 = ktoText
                Case 8
                    'Auswertung 3. Stelle
                    auswertUnterKtoArt = Mid(ktoText, 3, 1)
                    ' Eight-digit numbers get no check digit: the input's first digit, at padded
                    ' position 3, alone decides, and only 3, 4 or 5 are accepted.
                    If auswertUnterKtoArt >= "3" And auswertUnterKtoArt <= "5" Then methodeC5 = ktoText
                Case 9                                  'Festgeldkonto
                    '000000000 Die 1.Stelle ist die KontoArt  2-4. ist Unterkontoart  Festeinlage
                    auswertUnterKtoArt = Mid(ktoText, 2, 1)
                    ' Position 2 of a padded nine-digit number is the input's first digit; digits
                    ' 2-6 are weighted and digit 7 is the check digit.
                    If Not (auswertUnterKtoArt >= "1" And auswertUnterKtoArt <= "8") Then Exit Try
                    prüfzifferStr = Mid(ktoText, 7, 1)
                    pattern = "21212"
                    gewichteteAddition = Mid(ktoText, 2, 5)
                    If prüfzifferMethode75Bestimmen(prüfzifferIst, gewichteteAddition, pattern) = False Then Exit Try
                    If prüfzifferIst = prüfzifferStr Then methodeC5 = ktoText
                Case 10

                    ' Kontoarten
                    '  0  nicht aufgegeben
                    '  1  Sparkassenbuch / nicht aufgegeben
                    '  2  nicht aufgegeben
                    '  3  Girokonto
                    '  4  Barvorlage
                    '  5  Forderungskonten
                    '  6  Kreditkartenkonten
                    '  7  Durchleitungskonto
                    '  8  Briefkasse
                    '  9  Treuhand

                    'Auswertung erste Stelle
                    auswertUnterKtoArt = Left(kto, 1)          'auswertUnterKtoArt muss in dem Fall KontoArt sein
                    ' For ten digits, Left(kto, 1) and Left(ktoText, 1) are the same character.
                    Select Case auswertUnterKtoArt
                        Case "1", "4", "5", "6", "9"
                            'Auswertung erste 9 Stellen,
                            gewichteteAddition = Left(ktoText, 9)
                            prüfzifferStr = Right(ktoText, 1)
                            ' The table helper reads the first nine digits left to right.
                            If prüfzifferMethode29Bestimmen(prüfzifferIst, gewichteteAddition) = False Then Exit Try
                            If prüfzifferIst = prüfzifferStr Then methodeC5 = ktoText
                        Case "3"
                            pattern = "212121212"
                            'Auswertung erste 9 Stellen,
                            gewichteteAddition = Left(ktoText, 9)
                            prüfzifferStr = Right(ktoText, 1)
                            ' Reversal puts weight 2 on digit 9; the result is compared with digit
                            ' 10.
                            If prüfzifferMethode00Bestimmen(prüfzifferIst, gewichteteAddition, pattern, True) = False Then Exit Try
                            If prüfzifferIst = prüfzifferStr Then methodeC5 = ktoText
                        Case Else
                            ' This branch is reached for first digits 0, 2, 7 and 8, but only
                            ' numbers starting with "70" or "85" are accepted, without a check.
                            auswertUnterKtoArt = Left(ktoText, 2)
                            If auswertUnterKtoArt = "70" Or auswertUnterKtoArt = "85" Then methodeC5 = ktoText
                    End Select

            End Select


        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")
        End Try

    End Function

    ''' <summary>
    ''' methode63 pads again, which leaves a padded value unchanged, so this gives the same result
    ''' as methode63 with the same weights.
    ''' </summary>
    Public Function methodeC7(ByVal blz As String, ByVal kto As String) As String

        Dim pattern As String = "212121"
        Dim ktoText As String = ""

        methodeC7 = ""

        Try

            If blz = "" Or kto = "" Then Exit Try
            ktoText = kto.PadLeft(10, "0"c)
            methodeC7 = methode63(blz, ktoText, pattern)

        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")
        End Try

    End Function

#Region "Hilfsfunktionen"

    ''' <summary>
    ''' Digit sum taken through the decimal string, e.g. 18 gives 1 + 8 = 9. A negative argument
    ''' would make CInt fail on "-" and return 0 after the error report; the callers only pass
    ''' products of digits.
    ''' </summary>
    Private Function quersumme(ByVal zahl As Integer) As Integer

        Dim zahltext As String
        Dim teilstring As String
        Dim summe As Integer = 0

        quersumme = 0

        Try

            zahltext = zahl.ToString

            For index = 0 To zahltext.Length - 1

                teilstring = CStr(zahltext(index))
                summe = summe + CInt(teilstring)

            Next

            quersumme = summe

        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")
        End Try
    End Function

    ''' <summary>
    ''' Sum of digit times weight, where any product of 10 or more is replaced by its digit sum. The
    ''' result is 10 minus the sum's last digit, with 10 written as "0". Example: weights 2 and 1 on
    ''' digits 7 and 3 give 14 → 5 and 3, sum 8, so the check digit is 2.
    ''' </summary>
    Private Function prüfzifferMethode00Bestimmen _
    (ByRef prüfziffer As String, ByVal kto As String, ByVal pattern As String, Optional ByVal reversKto As Boolean = False) As Boolean

        Dim ktoText As String
        Dim gewichteteAddInt, idx As Integer
        Dim quersummeInt As Integer
        Dim quersummeStr As String

        prüfzifferMethode00Bestimmen = False

        Try

            If kto.Length <> pattern.Length Then Exit Try
            If reversKto = True Then ktoText = StrReverse(kto) Else ktoText = kto

            For idx = 1 To kto.Length

                gewichteteAddInt = CInt(CStr(GetChar(ktoText, idx))) _
                                 * CInt(CStr(GetChar(pattern, idx)))

                If gewichteteAddInt < 10 Then
                    quersummeInt = quersummeInt + gewichteteAddInt
                Else
                    quersummeInt = quersummeInt + quersumme(gewichteteAddInt)
                End If

            Next

            ' Mod binds tighter than the minus sign, so this is 10 - (sum Mod 10); a sum of 30
            ' gives 10 and therefore "0".
            quersummeStr = CStr(10 - quersummeInt Mod 10)

            If quersummeStr = "10" Then prüfziffer = "0" Else prüfziffer = quersummeStr

            prüfzifferMethode00Bestimmen = True

        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")
        End Try

    End Function

    ''' <summary>
    ''' Each of the nine digits is replaced by an entry from a four-row substitution table. The
    ''' pattern digit picks the row and the account digit picks the column; the entries are summed
    ''' and the check digit is 10 minus the last digit of that sum, with 10 written as "0".
    ''' </summary>
    Private Function prüfzifferMethode29Bestimmen(ByRef prüfziffer As String, ByVal kto As String) As Boolean

        Dim pattern As String = "143214321"
        Dim idx, idxTab, idxSpalte, Summe, aktuell As Integer
        Dim tabPruefziffer(3, 9) As Integer
        Dim tableMultiplikator As String = "0159374826"
        Dim tableSubstitut As String = "0176983254"
        Dim tableDiffTo10 As String = "0184629573"
        Dim tableReihe As String = "0123456789"

        prüfzifferMethode29Bestimmen = False
        Try
            If kto.Length <> pattern.Length Then Exit Try

            'Substitutionstabelle für Prüfziffern
            For idxSpalte = 0 To tabPruefziffer.GetLength(1) - 1
                ' Row r, column c holds the digit at position c + 1 of the r-th table string, so
                ' each row is a permutation written as ten characters.
                tabPruefziffer.SetValue(CInt(Mid(tableMultiplikator, idxSpalte + 1, 1)), 0, idxSpalte)
                tabPruefziffer.SetValue(CInt(Mid(tableSubstitut, idxSpalte + 1, 1)), 1, idxSpalte)
                tabPruefziffer.SetValue(CInt(Mid(tableDiffTo10, idxSpalte + 1, 1)), 2, idxSpalte)
                tabPruefziffer.SetValue(CInt(Mid(tableReihe, idxSpalte + 1, 1)), 3, idxSpalte)
            Next

            For idx = 1 To kto.Length
                'jeder Ziffer der Kontonummer wird nach folgendem Algorithmus der Wert 
                'ihrer Substitution zugeordnet, sie zugleich als Index dient
                'element aus mulitaction holen, dass in der reihe liegt und mit der rechnung ermittelt wird
                idxTab = CInt(Mid(pattern, idx, 1)) - 1
                idxSpalte = CInt(Mid(kto, idx, 1))
                nzInt(tabPruefziffer.GetValue(idxTab, idxSpalte))
                Summe = Summe + nzInt(tabPruefziffer.GetValue(idxTab, idxSpalte))
            Next

            aktuell = 10 - Summe Mod 10
            If aktuell = 10 Then prüfziffer = "0" Else prüfziffer = CStr(aktuell)
            prüfzifferMethode29Bestimmen = True

        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")

        End Try
    End Function

    ''' <summary>
    ''' Same arithmetic as prüfzifferMethode00Bestimmen. It clears prüfziffer before any check and
    ''' compares lengths after reversing, so a length mismatch leaves prüfziffer empty and returns
    ''' False.
    ''' </summary>
    Private Function prüfzifferMethode63Bestimmen _
    (ByRef prüfziffer As String, ByVal kto As String, ByVal pattern As String, Optional ByVal reversKto As Boolean = False) As Boolean

        Dim ktoText As String
        Dim gewichteteAddInt, idx, quersummeInt As Integer
        Dim aktuell As String

        prüfzifferMethode63Bestimmen = False

        Try

            'quersumme der relevanten Stellen
            prüfziffer = ""
            If reversKto = True Then ktoText = StrReverse(kto) Else ktoText = kto
            If pattern.Length <> ktoText.Length Then Exit Try

            For idx = 1 To ktoText.Length
                gewichteteAddInt = CInt(CStr(GetChar(ktoText, idx))) _
                                 * CInt(CStr(GetChar(pattern, idx)))
                If gewichteteAddInt < 10 Then
                    quersummeInt = quersummeInt + gewichteteAddInt
                Else
                    quersummeInt = quersummeInt + quersumme(gewichteteAddInt)
                End If
            Next

            'prüfziffer
            aktuell = CStr(10 - quersummeInt Mod 10)
            If aktuell = "10" Then prüfziffer = "0" Else prüfziffer = aktuell

            prüfzifferMethode63Bestimmen = True

        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")
        End Try

    End Function

    ''' <summary>
    ''' Digit-sum scheme like prüfzifferMethode00Bestimmen, here named for a base number. methodeC5
    ''' calls it without reversal, so weights apply from the left.
    ''' </summary>
    Private Function prüfzifferMethode75Bestimmen _
    (ByRef prüfziffer As String, ByVal stammnummer As String, ByVal pattern As String, Optional ByVal reversKto As Boolean = False) As Boolean

        Dim ktoText As String
        Dim gewichteteAddInt, idx, quersummeInt, aktuell As Integer

        prüfzifferMethode75Bestimmen = False

        Try

            'quersumme der relevanten Stellen
            prüfziffer = ""
            If reversKto = True Then ktoText = StrReverse(stammnummer) Else ktoText = stammnummer
            If pattern.Length <> ktoText.Length Then Exit Try

            For idx = 1 To ktoText.Length
                gewichteteAddInt = CInt(CStr(GetChar(ktoText, idx))) _
                                 * CInt(CStr(GetChar(pattern, idx)))
                If gewichteteAddInt < 10 Then
                    quersummeInt = quersummeInt + gewichteteAddInt
                Else
                    quersummeInt = quersummeInt + quersumme(gewichteteAddInt)
                End If
            Next

            'prüfziffer
            aktuell = 10 - quersummeInt Mod 10
            If aktuell = 10 Then prüfziffer = "0" Else prüfziffer = CStr(aktuell)

            prüfzifferMethode75Bestimmen = True

        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")
        End Try

    End Function

    ''' <summary>
    ''' Plain weighted sum without digit sums. The remainder modulo 11 is itself the check digit, so
    ''' a remainder of 10 yields "10", which never equals a single stored digit and makes that
    ''' layout fail in methode76.
    ''' </summary>
    Private Function prüfzifferMethode76Bestimmen _
    (ByRef prüfziffer As String, ByVal kto As String, ByVal pattern As String, Optional ByVal reversKto As Boolean = False) As Boolean

        Dim ktoText As String
        Dim gewichteteAddInt, idx, quersummeInt As Integer

        prüfzifferMethode76Bestimmen = False

        Try

            'quersumme der relevanten Stellen
            prüfziffer = ""
            If reversKto = True Then ktoText = StrReverse(kto) Else ktoText = kto
            If pattern.Length <> ktoText.Length Then Exit Try

            For idx = 1 To ktoText.Length
                gewichteteAddInt = CInt(CStr(GetChar(ktoText, idx))) _
                                 * CInt(CStr(GetChar(pattern, idx)))
                quersummeInt = quersummeInt + gewichteteAddInt
            Next

            'prüfziffer
            prüfziffer = CStr(quersummeInt Mod 11)

            prüfzifferMethode76Bestimmen = True

        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")
        End Try

    End Function

#End Region

#End Region

End Module
