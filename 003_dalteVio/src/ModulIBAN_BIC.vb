Option Compare Text

Imports elteTra
Imports System.Windows

Public Module ModulIBAN_BIC

    ''' <summary>
    ''' Read by the checking helpers before each aBMsgBox; calcIban overwrites it with its
    ''' inklMeldung argument on every call, so the setting persists until the next calcIban call.
    ''' </summary>
    Private actInklMeldung As Boolean = True 'Steuert, ob Meldungen angezeigt werden

    'Ermittelt aus der IBAN die Bankleitzahl
    Public Function getBLZFromIBAN(ByVal iban As String) As String

        getBLZFromIBAN = ""

        Try

            If iban = "" Then Exit Function

            ' The two-letter prefix picks the layout: for DE the bank code is the 8 characters
            ' after the check digits, for AT and CH the 5 characters; e.g.
            ' "DE00123456780000123456" gives "12345678". Any other prefix leaves the result empty.
            Select Case Left(iban, 2)
                Case "DE"
                    getBLZFromIBAN = Mid(iban, 5, 8)
                Case "AT", "CH"
                    getBLZFromIBAN = Mid(iban, 5, 5)
            End Select

        Catch ex As Exception
            showError(ex, 0, "")
        End Try

    End Function

    'Ermittelt aus der IBAN die Kontonummer

    Public Function getKontoFromIBAN(ByVal iban As String) As String

        getKontoFromIBAN = ""
        Try

            If iban = "" Then Exit Function

            Select Case Left(iban, 2)
                Case "DE"
                    ' Everything after the bank code is returned, leading zeros included:
                    ' "DE00123456780000123456" gives "0000123456"; for AT and CH the account
                    ' starts at position 10, after the 5-character code.
                    getKontoFromIBAN = Mid(iban, 13)
                Case "AT", "CH"
                    getKontoFromIBAN = Mid(iban, 10)
            End Select
        Catch ex As Exception
            showError(ex, 0, "")
        End Try

    End Function

    'Kreditinstitut zum IBAN ausgeben, wenn BLZ und BIC angegeben sind
    Public Function getKreditinstitutFromBICAndBLZ(ByVal programmDB As ClassDatenbank, ByVal bic As String, ByVal blz As String) As String

        Dim whereStr As String = ""
        Dim laenderCode As IBANLändercode
        Dim table As String
        Dim varKreditInstitut As Object = Nothing

        getKreditinstitutFromBICAndBLZ = ""

        Try
            ' Both values are required; because getLändercode checks the BIC first, the country
            ' here is decided by the BIC alone and the bank code only narrows the lookup.
            If bic = "" Or blz = "" Then Exit Function

            laenderCode = getLändercode(blz, bic, "", "")
            If laenderCode = IBANLändercode.unbekannt Then Exit Function

            ' Unknown countries have already returned "", so Case Else here means Germany.
            Select Case laenderCode
                Case IBANLändercode.österreich
                    table = "bank_codes_austria_wpf"
                Case IBANLändercode.schweiz
                    table = "bank_codes_switzerland_wpf"
                Case Else
                    table = "bank_codes_germany_wpf"
            End Select

            ' The condition matches BIC and bank code together; both values pass through sqlText
            ' so embedded quotes stay inside the SQL literals.
            If bic <> "" Then whereStr = "bic='" & sqlText(bic) & "'"
            If blz <> "" Then
                If whereStr <> "" Then whereStr &= " AND "
                whereStr &= "bank_code='" & sqlText(blz) & "'"
            End If

            If programmDB.dLookupSel(table, "bank", whereStr, varKreditInstitut, Nothing, "") Then
                getKreditinstitutFromBICAndBLZ = nzStr(varKreditInstitut)
            End If
        Catch ex As Exception
            showError(ex, 0, "")
        End Try

    End Function

    ''' <summary>
    ''' Ermittelt den Ländercode zur BLZ, zum BIC oder zur IBAN
    ''' </summary>
    ''' <param name="blz">Bankleitzahl</param>
    ''' <param name="bic">BIC</param>
    ''' <param name="IDApplikation">Kennzahl, die die Applikation identifiziert</param>
    ''' <param name="IBAN">IBAN, aus der der Ländercode entnommen wird</param>
    Public Function getLändercode(ByVal blz As String, ByVal bic As String, ByVal IDApplikation As String, Optional ByVal IBAN As String = "") As IBANLändercode

        ' unbekannt is returned when no source yields one of the three countries, and also after
        ' an exception.
        getLändercode = IBANLändercode.unbekannt

        Try
            Dim isoKennung As String
            Dim laenge As Integer

            ' Sources are checked in a fixed priority: BIC, then IBAN, then bank code, then the
            ' application ID. A source that is present but unrecognized ends the search: a BIC
            ' with "FR" at positions 5-6 returns unbekannt without looking at the bank code.
            If bic <> "" Then
                ' In a BIC the country sits at characters 5-6, e.g. "ABCDATWW" gives "AT".
                isoKennung = Mid(bic, 5, 2)
                Select Case isoKennung
                    Case "DE"
                        getLändercode = IBANLändercode.deutschland
                    Case "CH"
                        getLändercode = IBANLändercode.schweiz
                    Case "AT"
                        getLändercode = IBANLändercode.österreich
                End Select
            ElseIf IBAN <> "" Then
                isoKennung = Left(IBAN, 2)
                Select Case isoKennung
                    Case "DE"
                        getLändercode = IBANLändercode.deutschland
                    Case "AT"
                        getLändercode = IBANLändercode.österreich
                    Case "CH"
                        getLändercode = IBANLändercode.schweiz
                End Select
            ElseIf blz <> "" Then
                ' Only the length of the bank code counts: 8 characters mean Germany, exactly 5
                ' mean Austria unless the application is the Swiss one, and 1 to 4 always mean
                ' Switzerland; lengths 6, 7 or above 8 leave unbekannt.
                laenge = blz.Length
                Select Case laenge
                    Case 8
                        getLändercode = IBANLändercode.deutschland
                    Case Is <= 5
                        If blz.Length = 5 And IDApplikation <> ModulProvision.IDApplikationCH Then  'DTA-Verfahren 600 ist für Euro, Dollar und Schweizer Franken
                            getLändercode = IBANLändercode.österreich
                        Else
                            getLändercode = IBANLändercode.schweiz
                        End If
                End Select
            Else
                ' With no BLZ, BIC or IBAN the application ID decides, and every other ID counts
                ' as Germany.
                Select Case IDApplikation
                    Case ModulProvision.IDApplikationAustria
                        getLändercode = IBANLändercode.österreich
                    Case ModulProvision.IDApplikationCH  'Euro, Dollar und Schweizer Franken
                        getLändercode = IBANLändercode.schweiz
                    Case Else
                        getLändercode = IBANLändercode.deutschland
                End Select
            End If

        Catch ex As Exception
            showError(ex, 0, "")
        End Try

    End Function

    Private Function getBLZHauptstelleSchweiz(ByVal programmDb As ClassDatenbank, ByVal blz As String) As String

        'Problem: Die SIX Interbank Clearing in der Schweiz verwendet für die Bankleitzahl eine andere ID als die SIX Group
        'SIX Interbank Clearing: Bankleitzahl (5-stellig)
        'SIX Group: IDHauptstelle
        'Der Zugriff auf die BLZ kann über die IDHauptstelle erfolgen, außer bei BLZ die mit 500 beginnen

        'Ermittelt zur Bankleitzahl (Schweiz) die zugehörige Bankleitzahl der Hauptstelle
        Dim varIDHauptstelle As Object = Nothing

        ' The incoming code is the default, so a failed or empty lookup hands back the unchanged
        ' bank code.
        getBLZHauptstelleSchweiz = blz

        Try
            ' Two lookups: first IDHauptstelle of the row with this bank code, then the bank_code
            ' of the row whose ID equals that value; the same variable carries the ID into the
            ' second lookup and receives its result.
            If programmDb.dLookupSel("Bank_Codes_Switzerland_WPF", "IDHauptstelle", "bank_code='" & sqlText(blz) & "'", varIDHauptstelle, Nothing, "") Then
                If nzStr(varIDHauptstelle) = "" Then Exit Function
                If programmDb.dLookup("Bank_Codes_Switzerland_WPF", "bank_code", nzStr(varIDHauptstelle), varIDHauptstelle, Nothing, "ID", ModulDatentypen.dbFeldTyp.typLong) Then
                    getBLZHauptstelleSchweiz = nzStr(varIDHauptstelle)
                End If
            End If
        Catch ex As Exception
            showError(ex, 0, "")
        End Try

    End Function

    'Ermittelt zur BLZ den zugehörigen BIC
    Public Function getBICZuBLZ(ByVal programmDb As ClassDatenbank, ByVal blz As String, ByVal ländercode As IBANLändercode) As String

        Dim varBIC As Object = Nothing
        Dim table As String

        getBICZuBLZ = ""

        Try
            ' An empty bank code skips the lookup and returns "".
            If blz = "" Then Exit Function
            ' Case Else covers deutschland and unbekannt alike, so an unknown country is looked up
            ' in the German table.
            Select Case ländercode
                Case IBANLändercode.österreich
                    table = "bank_codes_austria_wpf"
                Case IBANLändercode.schweiz
                    table = "bank_codes_switzerland_wpf"
                Case Else
                    table = "bank_codes_germany_wpf"
            End Select

            If programmDb.dLookupSel(table, "BIC", "bank_code='" & sqlText(blz) & "'", varBIC, Nothing, "") Then
                getBICZuBLZ = nzStr(varBIC)
            End If
        Catch ex As Exception
            showError(ex, 0, "")
        End Try

    End Function

    'Ermittelt den Bankennamen zur BLZ
    Public Function getBankNameZuBLZ(ByVal programmDB As ClassDatenbank, ByVal blz As String, ByVal ländercode As IBANLändercode) As String

        Dim varBIC As Object = Nothing
        Dim table As String

        getBankNameZuBLZ = ""

        Try
            If blz = "" Then Exit Function
            Select Case ländercode
                Case IBANLändercode.österreich
                    table = "bank_codes_austria_wpf"
                Case IBANLändercode.schweiz
                    table = "bank_codes_switzerland_wpf"
                Case Else
                    table = "bank_codes_germany_wpf"
            End Select

            ' Same table choice as getBICZuBLZ, but the bank column is read; varBIC here holds the
            ' bank name.
            If programmDB.dLookupSel(table, "bank", "bank_code='" & sqlText(blz) & "'", varBIC, Nothing, "") Then
                getBankNameZuBLZ = nzStr(varBIC)
            End If
        Catch ex As Exception
            showError(ex, 0, "")
        End Try

    End Function

    'Ermittelt den Bankennamen zum BIC
    Public Function getBankNameZuBIC(ByVal programmDB As ClassDatenbank, ByVal bic As String, ByVal ländercode As IBANLändercode) As String

        Dim varBIC As Object = Nothing
        Dim table As String

        getBankNameZuBIC = ""

        Try
            If bic = "" Then Exit Function
            Select Case ländercode
                Case IBANLändercode.österreich
                    table = "bank_codes_austria_wpf"
                Case IBANLändercode.schweiz
                    table = "bank_codes_switzerland_wpf"
                Case Else
                    table = "bank_codes_germany_wpf"
            End Select

            ' Matches on the bic column instead of bank_code; the country still selects the table.
            If programmDB.dLookupSel(table, "bank", "bic='" & sqlText(bic) & "'", varBIC, Nothing, "") Then
                getBankNameZuBIC = nzStr(varBIC)
            End If
        Catch ex As Exception
            showError(ex, 0, "")
        End Try

    End Function

    'Ermittelt die BLZ zum BIC
    Private Function getBLZZuBIC(ByVal programmDb As ClassDatenbank, ByVal bic As String, ByVal ländercode As IBANLändercode) As String

        Dim varBLZ As Object = Nothing
        Dim table As String

        getBLZZuBIC = ""

        Try
            If bic = "" Then Exit Function
            Select Case ländercode
                Case IBANLändercode.österreich
                    table = "bank_codes_austria_wpf"
                Case IBANLändercode.schweiz
                    table = "bank_codes_switzerland_wpf"
                Case Else
                    table = "bank_codes_germany_wpf"
            End Select

            ' Reverse of getBICZuBLZ; calcIban uses it when only a BIC was given.
            If programmDb.dLookupSel(table, "bank_code", "bic='" & sqlText(bic) & "'", varBLZ, Nothing, "") Then
                getBLZZuBIC = nzStr(varBLZ)
            End If
        Catch ex As Exception
            showError(ex, 0, "")
        End Try

    End Function

    'Berechnet die IBAN bei gegebener Bankleitzahl und Kontonummer
    'In Abhängigkeit von den Ländercodes (entnommen aus der IBAN, von der SWIFT-Adressse (BIC) oder aus der BLZ)
    Public Function calcIban(ByVal programmDb As ClassDatenbank, ByVal blz As String, ByVal kto As String,
                              ByVal IDApplikation As String, ByRef bic As String, Optional ByVal inklMeldung As Boolean = True,
                              Optional ByRef verfahren As String = "") As String

        ' Receives the first four characters of iban_methode from
        ' kennzeichenIBANBerechnungBestimmen.
        Dim ibanRegel As String = ""
        Dim ländercode As IBANLändercode

        calcIban = ""

        Try
            ' An account and at least one of bank code or BIC are needed; anything less returns
            ' "".
            If kto = "" Or (blz = "" And bic = "") Then Exit Function 'Die Funktion benötigt Kontonummer und Bankleitzahl

            ' Stored in the module field so that the private checks below know whether to show
            ' messages.
            actInklMeldung = inklMeldung

            blz = ModulSonstiges2.getZahlen(blz) 'Aus der BLZ werden unerlaubte Zeichen entfernt
            ' After this the length counts only significant digits: "0000123456" becomes "123456"
            ' and is padded again later to the country's width.
            kto = cutLeadingZero((getZeichen(kto))) 'Aus der Kontonummer werden unerlaubte Zeichen und führende Nullen entfernt

            ' The country is decided once, from the cleaned bank code and the BIC as given; later
            ' replacements of blz or bic by vorabPrüfungBLZ_BIC do not change it.
            ländercode = getLändercode(blz, bic, IDApplikation, "")

            ' A German account has at most 10 digits, so a longer one is rejected before any
            ' database work.
            If kto.Length > 10 And ländercode = IBANLändercode.deutschland Then
                If inklMeldung Then aBMsgBox("Kontonummer ist zu lang. Bitte überprüfen.", "", "", "", False, MessageBoxImage.None, False)
                Exit Function
            End If

            ' The missing half is looked up from the other; bic is ByRef, so the caller also
            ' receives a BIC found here or replaced further down.
            If bic = "" Then bic = getBICZuBLZ(programmDb, blz, ländercode)
            If blz = "" Then blz = getBLZZuBIC(programmDb, bic, ländercode)

            ' Fails when the matching rows name different rules; in that case the user is asked to
            ' supply the BIC.
            If Not kennzeichenIBANBerechnungBestimmen(programmDb, blz, bic, ländercode, ibanRegel) Then Exit Function

            ' The Ausschluss checks run in this order: blocked ranges first, then special
            ' accounts, which may replace kto by a stored IBAN or a different account number.
            If Not vorabPrüfungGesperrtKto(programmDb, blz, IDApplikation, kto, bic) Then Exit Function
            If Not vorabPrüfungSonderkonten(programmDb, blz, IDApplikation, kto, bic) Then Exit Function
            ' A stored German IBAN set by vorabPrüfungSonderkonten is returned as is and skips
            ' every later rule.
            If Left(kto, 2) = "DE" And kto.Length > 10 Then calcIban = kto : Exit Function
            If Not vorabKtoAustausch(programmDb, blz, IDApplikation, kto, bic) Then Exit Function 'Hier erfolgt u.U. der Austausch einzelner Stellen in der Kontonummer
            ' May replace blz and bic through ByRef; the bank code change stays local because
            ' calcIban received blz ByVal, while the new BIC reaches the caller.
            If Not vorabPrüfungBLZ_BIC(programmDb, blz, IDApplikation, kto, bic) Then Exit Function
            ' Checked again after the exchange and bank-code steps, which also work on kto.
            If Left(kto, 2) = "DE" And kto.Length > 10 Then calcIban = kto : Exit Function

            Select Case ländercode
                Case IBANLändercode.deutschland
                    Dim tableName As String = "Bank_Codes_Germany_WPF"
                    ' verfahren starts as the rule code; the rule step can append "_" and the
                    ' check-digit method, e.g. "0005_09".
                    verfahren = ibanRegel
                    kto = getRichtigeKontonummerDE(programmDb, tableName, bic, blz, IDApplikation, kto, ibanRegel, ländercode, verfahren)

                    ' An empty result means the rule rejected the account, and a message may
                    ' already have been shown.
                    If kto = "" Then Exit Function

                    ' Some rules return a complete German IBAN, e.g. one built with a replaced
                    ' bank code; it is passed through unchanged.
                    If kto.Length > 10 And Left(kto, 2) = "DE" Then
                        calcIban = kto : Exit Function
                    Else
                        calcIban = standardIBANBerechnung(ländercode, blz, kto)
                    End If

                Case Else
                    ' Austrian and Swiss accounts get only the standard padding; for unbekannt
                    ' standardIBANBerechnung yields "".
                    calcIban = standardIBANBerechnung(ländercode, blz, kto)
            End Select

        Catch ex As Exception
            showError(ex, 0, "")
        End Try

    End Function

    '''<summary>
    ''' Prüft die IBAN auf ihre Richtigkeit
    ''' </summary>
    ''' <param name="iban">IBAN</param>
    ''' <returns>True: iban ist gültig; False: iban ist nicht gültig</returns>
    Public Function checkIBAN(ByVal iban As String) As Boolean

        Dim iban1 As String
        Dim iban2 As String

        checkIBAN = False

        Try
            ' Input shorter than four characters, or Nothing, makes Substring throw, and the catch
            ' leaves the result False.
            iban1 = iban.Substring(0, 2) 'Die Länderkennung hinter die BBAN stellen
            iban2 = iban.Substring(2, 2)

            ' The country and check digits move behind the rest: "DE00123456780000123456" becomes
            ' "123456780000123456DE00", and after letter replacement "123456780000123456131400".
            iban = iban.Substring(4) & iban1 & iban2

            iban = buchstabenErsetzen(iban) 'Buchstaben durch Zahlen ersetzen

            ' By the ISO 13616 check, a valid IBAN leaves remainder 1 modulo 97.
            If modulo(iban, 97) = 1 Then 'Wenn Rest 1 dann iban richtig
                checkIBAN = True
            End If

        Catch ex As Exception
            showError(ex, 0, "")
        End Try

    End Function

    Private Function buchstabenErsetzen(ByVal daten As String) As String

        Dim zeichen As String

        buchstabenErsetzen = ""

        Try
            ' Digits are kept; every other character is upper-cased and replaced by its character
            ' code minus 55, so A gives 10 and Z gives 35, e.g. "DE" becomes "1314".
            For Each zeichen In daten
                If IsNumeric(zeichen) Then
                    buchstabenErsetzen = buchstabenErsetzen & zeichen
                Else
                    buchstabenErsetzen = buchstabenErsetzen & nzStr(Asc(zeichen.ToUpper) - 55) 'A steht für 10 etc. also Zeichencode - 55
                End If
            Next zeichen

        Catch ex As Exception
            showError(ex, 0, "")
        End Try

    End Function

    Private Function modulo(ByVal a As String, ByVal b As Integer) As Integer

        Dim stelle As Integer
        Dim i As Integer

        modulo = 0

        Try
            ' Long division digit by digit keeps the running value below b, so IBAN-length numbers
            ' never overflow an Integer; "1234" mod 97 runs 1, 12, 123 mod 97 = 26, 264 mod 97 =
            ' 70. Only digits are expected, which is why letters are converted by
            ' buchstabenErsetzen first.
            For i = 0 To a.Length - 1
                stelle = CInt(CStr(a.Chars(i)))
                modulo = ((modulo * 10) + stelle) Mod b
            Next i

        Catch ex As Exception
            showError(ex, 0, "")
        End Try

    End Function

    'Ermittelt das für die Berechnung der IBAN-Ausgabe zu verwendenden Verfahren
    Private Function kennzeichenIBANBerechnungBestimmen(ByVal programmDB As ClassDatenbank, ByVal blz As String, ByVal bic As String, ByVal ländercode As IBANLändercode, ByRef berechnungsmethode As String) As Boolean

        kennzeichenIBANBerechnungBestimmen = False

        Dim table As String
        Dim where As String
        Dim records As ClassDbRecordList
        Dim record As ClassDbRecord
        Dim ibanMethode As String = ""

        Try
            berechnungsmethode = ""
            ' An unknown country returns False, and calcIban then stops.
            Select Case ländercode
                Case IBANLändercode.deutschland
                    table = "bank_codes_germany_wpf"
                Case IBANLändercode.österreich
                    table = "bank_codes_austria_wpf"
                Case IBANLändercode.schweiz
                    table = "bank_codes_switzerland_wpf"
                Case Else 'Unbekannt
                    Exit Function
            End Select

            where = "bank_code='" & sqlText(blz) & "'"

            ' When a BIC is known it narrows the rows for bank codes that are shared by several
            ' institutes.
            If bic <> "" Then
                where &= " AND bic='" & sqlText(bic) & "'"
            End If

            records = programmDB.loadRecords(table, where, "iban_methode", "", 0)

            ' Nothing fails. An empty list passes with an empty rule, which
            ' getRichtigeKontonummerDE treats like any unlisted rule (plain zero padding).
            If records Is Nothing Then Exit Function

            For Each record In records
                ' The first non-empty value becomes the reference; leading empty values are
                ' skipped, but once a value is set any different value, even an empty one, counts
                ' as ambiguous.
                If ibanMethode = "" Then
                    ibanMethode = nzStr(record.getValue("iban_methode", True))
                Else
                    If ibanMethode <> nzStr(record.getValue("iban_methode", True)) Then
                        If actInklMeldung Then aBMsgBox("Berechnungsmethode für IBAN nicht eindeutig!" & vbNewLine & vbNewLine & "Bitte geben Sie die BIC an.", "", "", "", False, MessageBoxImage.None, False)
                        Exit Function
                    End If
                End If
            Next record

            ' Only the first four characters form the rule code, e.g. "002001" gives "0020".
            berechnungsmethode = Left(ibanMethode, 4)
            kennzeichenIBANBerechnungBestimmen = True

        Catch ex As Exception
            showError(ex, 0, "")
        End Try

    End Function

    'Vorab-Prüfung
    Private Function vorabPrüfungGesperrtKto(ByVal programmDb As ClassDatenbank, ByRef blz As String, ByVal IDApplikation As String, ByRef kto As String, ByRef bic As String) As Boolean

        vorabPrüfungGesperrtKto = False

        Try
            ' Padding to ten makes the text comparison follow numeric order, e.g. "0000099999" <
            ' "0000100000".
            Dim ktoPad As String = kto.PadLeft(10, "0"c)
            ' Rows without a Buchungsnummer range are plain blocking ranges.
            Dim where As String = "BLZ='" & sqlText(blz) & "' AND IDApplikation='" & sqlText(IDApplikation) & "' AND BuchungsnummerVon IS NULL AND BuchungsnummerBis IS NULL"
            Dim records As ClassDbRecordList = programmDb.loadRecords("Bank_Code_Ausschluss", where, "*", "", 0)
            Dim kontonummerVon As String
            Dim kontonummerBis As String
            Dim record As ClassDbRecord

            ' No rows means nothing is blocked for this bank code and application.
            If records Is Nothing OrElse records.Count = 0 Then
                vorabPrüfungGesperrtKto = True : Exit Function
            End If

            For Each record In records
                kontonummerVon = nzStr(record.getValue("KontonummerVon", True))
                kontonummerBis = nzStr(record.getValue("KontonummerBis", True))

                ' Bounds are inclusive; an account inside a range stops the IBAN calculation by
                ' returning False.
                If ktoPad >= kontonummerVon And ktoPad <= kontonummerBis Then
                    If actInklMeldung Then aBMsgBox("Die Kombination der Kontonummer und Bankleitzahl" & vbNewLine &
                                                    "ist für die Berechnung der IBAN gesperrt.", "", "", "", False, MessageBoxImage.None, False)
                    Exit Function
                End If
            Next record

            vorabPrüfungGesperrtKto = True

        Catch ex As Exception
            showError(ex, 0, "")
        End Try

    End Function

    'Vorab-Prüfung
    Private Function vorabPrüfungSonderkonten(ByVal programmDb As ClassDatenbank, ByRef blz As String, ByVal IDApplikation As String, ByRef kto As String, ByRef bic As String) As Boolean

        vorabPrüfungSonderkonten = False

        Try
            Dim ktoPad As String = kto.PadLeft(10, "0"c)
            ' Matches only rows whose KontonummerVon equals the padded account exactly and which
            ' have no upper bound.
            Dim where As String = "BLZ='" & sqlText(blz) & "' AND IDApplikation='" & sqlText(IDApplikation) & "' AND KontonummerVon='" & sqlText(ktoPad) & "' AND KontonummerBis IS NULL"
            Dim records As ClassDbRecordList = programmDb.loadRecords("Bank_Code_Ausschluss", where, "*", "", 0)
            Dim kontonummerVon As String
            Dim buchungsnummerVon As String
            Dim iban As String
            Dim record As ClassDbRecord

            If records Is Nothing OrElse records.Count = 0 Then
                vorabPrüfungSonderkonten = True : Exit Function
            End If

            'Sonderkonten

            For Each record In records
                kontonummerVon = nzStr(record.getValue("KontonummerVon", True))
                iban = nzStr(record.getValue("IBAN", True))
                buchungsnummerVon = nzStr(record.getValue("BuchungsnummerVon", True))

                ' A stored IBAN takes precedence over the Buchungsnummer; if several rows match,
                ' the last one decides. The check itself never fails except on an exception.
                If iban <> "" Then
                    kto = iban
                Else
                    kto = buchungsnummerVon
                End If
            Next record

            vorabPrüfungSonderkonten = True

        Catch ex As Exception
            showError(ex, 0, "")
        End Try

    End Function

    'Vorab-Prüfung Kontonummernaustausch
    Private Function vorabKtoAustausch(ByVal programmDb As ClassDatenbank, ByRef blz As String, ByVal IDApplikation As String,
                                       ByRef kto As String, ByRef bic As String) As Boolean

        Dim i As Integer

        vorabKtoAustausch = False

        Try
            Dim ktoPad As String = kto.PadLeft(10, "0"c)
            ' Only rows with both an account range and a Buchungsnummer range describe an
            ' exchange.
            Dim where As String = "BLZ='" & sqlText(blz) & "' AND IDApplikation='" & sqlText(IDApplikation) & "' AND NOT BuchungsnummerBis IS NULL AND NOT KontonummerBis IS NULL"
            Dim records As ClassDbRecordList = programmDb.loadRecords("Bank_Code_Ausschluss", where, "*", "", 0)
            Dim kontonummerVon As String
            Dim kontonummerBis As String
            Dim buchungsnummerVon As String
            Dim buchungsnummerBis As String
            Dim record As ClassDbRecord

            If records Is Nothing OrElse records.Count = 0 Then
                vorabKtoAustausch = True : Exit Function
            End If

            For Each record In records
                'Konten austauschen
                buchungsnummerVon = nzStr(record.getValue("BuchungsnummerVon", True))
                buchungsnummerBis = nzStr(record.getValue("BuchungsnummerBis", True))
                kontonummerVon = nzStr(record.getValue("KontonummerVon", True))
                kontonummerBis = nzStr(record.getValue("KontonummerBis", True))

                If ktoPad >= kontonummerVon And ktoPad <= kontonummerBis Then
                    Dim stelle As Integer
                    ' Reversing both values lets a scan from index 0 find the rightmost differing
                    ' digit.
                    Dim k1 As String = StrReverse(buchungsnummerVon)
                    Dim k2 As String = StrReverse(kontonummerVon)

                    ' Identical values need no exchange; leaving the loop still returns True with
                    ' kto unchanged.
                    If k1 = k2 Then Exit For 'Wenn die neue Kontonummer gleich der alten

                    With k2
                        For stelle = 0 To .Length
                            If .ElementAt(stelle) <> k1.ElementAt(stelle) Then
                                ' i is the count of leading characters up to and including the
                                ' rightmost difference, assuming 10-character values.
                                i = 10 - stelle
                                Exit For
                            End If
                        Next stelle
                    End With

                    ' The differing prefix is swapped, e.g. KontonummerVon "1230000000" and
                    ' BuchungsnummerVon "4560000000" give i = 3, and "1230004711" becomes
                    ' "4560004711"; kto leaves here padded to ten digits.
                    kto = Replace(ktoPad, Left(kontonummerVon, i), Left(buchungsnummerVon, i), 1, 1)
                    ' The first range that contains the account wins.
                    vorabKtoAustausch = True : Exit Function
                End If

            Next record

            vorabKtoAustausch = True

        Catch ex As Exception
            showError(ex, 0, "")
        End Try

    End Function

    'Vorab-Prüfung 37, 72
    Private Function vorabPrüfungBLZ_BIC(ByVal programmDb As ClassDatenbank, ByRef blz As String, ByVal IDApplikation As String,
                                         ByRef kto As String, ByRef bic As String) As Boolean

        Dim neueBLZ As String = ""
        Dim where As String
        Dim records As ClassDbRecordList
        Dim record As ClassDbRecord
        Dim abwBLZ As String
        Dim kontonummerVon As String
        Dim standardBIC As String = ""

        vorabPrüfungBLZ_BIC = False

        Try
            Dim ktoPad As String = kto.PadLeft(10, "0"c)
            ' Taken from the unpadded account, whose leading zeros calcIban has already removed.
            Dim ktoLeft As String = Left(kto, 3)

            '37.) Wenn die ermittelte BLZ folgende ist, wird die BIC COBADEFFXXX
            If Mid(blz, 4, 3) = "400" Then
                ' The BIC is set to a fixed value and the table-based bank code replacement below
                ' is skipped.
                bic = "COBADEFFXXX"
                vorabPrüfungBLZ_BIC = True
                Exit Function
            End If

            ' Matches rows for this bank code either directly or as an entry of the
            ' semicolon-separated abwBLZ column; wrapping both sides in ";" keeps "1234567" from
            ' matching inside "12345678".
            where = "(BLZ='" & sqlText(blz) & "' OR ';' & abwBLZ & ';' LIKE'%;" & sqlText(blz) & ";%') AND IDApplikation='" & sqlText(IDApplikation) & "' AND NOT neueBLZ IS NULL"
            records = programmDb.loadRecords("Bank_Code_Ausschluss", where, "*", "", 0)

            'Wenn die ermittelte BLZ andere BLZ umfasst wird durch die betroffene BLZ ersetzt

            If records Is Nothing OrElse records.Count = 0 Then
                vorabPrüfungBLZ_BIC = True : Exit Function
            End If

            For Each record In records
                abwBLZ = nzStr(record.getValue("abwBLZ", True))
                kontonummerVon = Left(nzStr(record.getValue("Kontonummervon", True)), 3)

                If abwBLZ = "" Then 'Wenn leer, gibt es keine spezielle Kontonummernzuordnung
                    ' Rows without abwBLZ must all name the same neueBLZ; the first one sets the
                    ' bank code and its StandardBIC.
                    If neueBLZ = "" Then
                        neueBLZ = nzStr(record.getValue("neueBLZ", True))
                        standardBIC = nzStr(record.getValue("StandardBIC", True))
                    End If

                    ' A differing neueBLZ is ambiguous and returns False with blz and bic
                    ' untouched.
                    If neueBLZ <> nzStr(record.getValue("neueBLZ", True)) Then
                        If actInklMeldung Then aBMsgBox("Zuordnung der BLZ zur IBAN-Berechnung ist nicht eindeutig!", "", "", "", False, MessageBoxImage.None, False)
                        Exit Function
                    End If
                Else
                    'Bei einigen BLZ wird die neue BLZ anhand der ersten drei Stellen der Kontonummer bestimmt
                    If kontonummerVon = ktoLeft Then
                        blz = nzStr(record.getValue("neueBLZ", True))
                        bic = nzStr(record.getValue("standardBIC", True))
                        vorabPrüfungBLZ_BIC = True : Exit Function
                    End If
                End If
            Next record

            ' The general replacement applies only when at least one row without abwBLZ was found.
            If neueBLZ <> "" Then
                blz = neueBLZ 'Wenn die ermittelte Bank andere Bankleitzahlen umfasst wird durch die neue ersetzt
                bic = standardBIC
            End If

            vorabPrüfungBLZ_BIC = True

        Catch ex As Exception
            showError(ex, 0, "")
        End Try

    End Function

    'IBAN zusammenstellen
    Private Function ibanZusammenstellen(ByVal blz As String, ByVal kto As String, ByVal ländercode As IBANLändercode) As String

        Dim ländercodeStr As String = ""
        Dim ibanStr As String
        Dim prüfziffer As String

        ibanZusammenstellen = ""

        Try
            ' Empty inputs or an unknown country give "".
            If blz = "" Or kto = "" Then Exit Function
            Select Case ländercode
                Case IBANLändercode.deutschland
                    ländercodeStr = "DE"
                Case IBANLändercode.österreich
                    ländercodeStr = "AT"
                Case IBANLändercode.schweiz
                    ländercodeStr = "CH"
                Case Else
                    Exit Function
            End Select


            ' The check digits are computed over bank code, account, numeric country code and
            ' "00"; for Germany the tail is "131400".
            ibanStr = blz & buchstabenErsetzen(kto) & buchstabenErsetzen(ländercodeStr) & "00"
            ' Check digits are 98 minus the remainder, padded to two places: remainder 96 gives
            ' "02". The assembled IBAN keeps the account as given, not its numeric form.
            prüfziffer = nzStr(98 - modulo(ibanStr, 97)).PadLeft(2, "0"c)
            ibanZusammenstellen = ländercodeStr & prüfziffer & blz & kto

        Catch ex As Exception
            showError(ex, 0, "")
        End Try

    End Function

    'Standard Berechnung der IBAN
    Private Function standardIBANBerechnung(ByVal ländercode As IBANLändercode, ByVal blz As String, ByVal kto As String) As String

        standardIBANBerechnung = ""

        Try
            If blz = "" Or kto = "" Then Exit Function

            ' Accounts are zero-padded to 10 digits for DE, 11 for AT and 12 for CH; a longer
            ' account returns "". For DE, "123456" becomes "0000123456".
            Select Case ländercode
                Case IBANLändercode.deutschland
                    If kto.Length > 10 Then Exit Function
                    kto = StrDup(10 - kto.Length, "0"c) & kto
                Case IBANLändercode.österreich
                    If kto.Length > 11 Then Exit Function
                    kto = StrDup(11 - kto.Length, "0"c) & kto
                Case IBANLändercode.schweiz
                    If kto.Length > 12 Then Exit Function
                    ' The Swiss bank code is also padded to 5 digits, e.g. "762" becomes "00762".
                    blz = StrDup(5 - blz.Length, "0"c) & blz
                    kto = StrDup(12 - kto.Length, "0"c) & kto
                Case Else
                    Exit Function
            End Select

            standardIBANBerechnung = ibanZusammenstellen(blz, kto, ländercode)

        Catch ex As Exception
            showError(ex, 0, "")
        End Try

    End Function

    'Deutsche IBAN
    Private Function getRichtigeKontonummerDE(ByVal programmDb As ClassDatenbank, ByVal tabelle As String, ByVal bic As String, ByVal blz As String, ByVal IDApplikation As String, ByVal kto As String, ByVal ibanRegel As String, ByVal ländercode As IBANLändercode, Optional ByRef verfahren As String = "") As String

        Dim varBerechnungsverfahren As Object = Nothing
        Dim where As String = ""
        Dim ktoPad As String
        Dim temp As String
        Dim berechnungsmethode As berechnungsmethodeFunc = Nothing

        ' The result is a 10-digit account, a complete German IBAN (starting with "DE" and longer
        ' than 10), or "", which makes calcIban stop.
        getRichtigeKontonummerDE = ""

        Try
            Select Case ibanRegel
                Case "0001"
                    ' Rule 0001 only shows a message; the result stays "".
                    If actInklMeldung Then aBMsgBox("Die Bankleitzahl '{Info1}' findet im Zahlungsverkehr keine Verwendung.", blz, "", "", False, MessageBoxImage.None, False)
                Case "0002"
                    ktoPad = kto.PadLeft(10, "0"c)
                    ' Rejects accounts whose digits 8-9 are "86" or whose digit 8 is "6", e.g.
                    ' "0001234867".
                    If Mid(ktoPad, 8, 2) = "86" Or Mid(ktoPad, 8, 1) = "6" Then
                        If actInklMeldung Then aBMsgBox("Die Kontonummer '{Info1}' ist von der Bank nicht für eine IBAN-Berechnung freigegeben", kto, "", "", False, MessageBoxImage.None, False)
                        Exit Function
                    Else
                        getRichtigeKontonummerDE = ktoPad
                    End If
                Case "0005" 'BIC-Code muss angegeben sein.
                    ' The check-digit method is read by BIC and appended to verfahren; method
                    ' codes other than the three below leave "".
                    If Not programmDb.dLookup(tabelle, "prüfziffer_methode", bic, varBerechnungsverfahren, Nothing, "bic", ModulDatentypen.dbFeldTyp.typText) Then Exit Function
                    Dim berechnungsverfahren As String = nzStr(varBerechnungsverfahren)
                    verfahren &= "_" & berechnungsverfahren

                    Select Case berechnungsverfahren
                        Case "09"
                            getRichtigeKontonummerDE = kto.PadLeft(10, "0"c)
                        Case "13"
                            getRichtigeKontonummerDE = methode13(blz, kto)
                        Case "76"
                            getRichtigeKontonummerDE = methode76(blz, kto)
                    End Select
                Case "0008"
                    If Not programmDb.dLookup(tabelle, "prüfziffer_methode", bic, varBerechnungsverfahren, Nothing, "bic", ModulDatentypen.dbFeldTyp.typText) Then Exit Function
                    Dim berechnungsverfahren As String = nzStr(varBerechnungsverfahren)
                    verfahren &= "_" & berechnungsverfahren

                    ' Only method 60 produces an account; other codes leave "".
                    If berechnungsverfahren = "60" Then
                        getRichtigeKontonummerDE = methode60(blz, kto)
                    End If
                Case "0020"
                    If Not programmDb.dLookup(tabelle, "prüfziffer_methode", bic, varBerechnungsverfahren, Nothing, "bic", ModulDatentypen.dbFeldTyp.typText) Then Exit Function
                    Dim berechnungsverfahren As String = nzStr(varBerechnungsverfahren)
                    verfahren &= "_" & berechnungsverfahren
                    ' Cleared so that it can hold the first of the two attempts for 7-digit
                    ' accounts.
                    varBerechnungsverfahren = Nothing

                    Select Case berechnungsverfahren
                        Case "09"
                            getRichtigeKontonummerDE = kto.PadLeft(10, "0"c)
                            Exit Function
                        Case "63"
                            berechnungsmethode = AddressOf methode63
                        Case "C7"
                            berechnungsmethode = AddressOf methodeC7
                    End Select

                    ' The account length decides the input: 1 to 4 digits give "", 5 or 6 get "00"
                    ' appended, 7 try both forms, 8 or 9 are used as is, and 10 matches no case
                    ' and gives "".
                    Select Case kto.Length
                        Case 1, 2, 3, 4 'keine IBAN berechenbar
                        Case 5, 6
                            ktoPad = kto & "00"
                            getRichtigeKontonummerDE = berechnungsmethode(blz, ktoPad)
                        Case 7
                            ktoPad = ""
                            varBerechnungsverfahren = berechnungsmethode(blz, kto)
                            ktoPad = kto & "00"
                            ktoPad = berechnungsmethode(blz, ktoPad)

                            ' For 7 digits the result with "00" appended is preferred, and the
                            ' unchanged account is the fallback.
                            If ktoPad <> "" Then
                                getRichtigeKontonummerDE = ktoPad
                            ElseIf nzStr(varBerechnungsverfahren) <> "" Then
                                getRichtigeKontonummerDE = nzStr(varBerechnungsverfahren)
                            End If
                        Case 8, 9
                            getRichtigeKontonummerDE = berechnungsmethode(blz, kto)
                    End Select

                Case "0029"
                    ktoPad = kto.PadLeft(10, "0"c)
                    ' If the first digit is not 0 and the fourth is 0, that fourth digit is
                    ' dropped and a 0 is put in front: "1230456789" becomes "0123456789".
                    If Left(ktoPad, 1) <> "0" And Mid(ktoPad, 4, 1) = "0" Then ktoPad = "0" & Left(ktoPad, 3) & Right(ktoPad, 6)
                    getRichtigeKontonummerDE = ktoPad
                Case "0031"
                    ' Only exactly ten-digit accounts are passed to methode99.
                    If kto.Length <> 10 Then Exit Function
                    getRichtigeKontonummerDE = methode99(blz, kto)
                Case "0032"
                    If kto.Length < 10 Then
                        If kto.Length < 3 Then Exit Function
                        ktoPad = Left(kto, 3)
                        ' Shorter accounts need at least three digits and must not start with 800
                        ' to 899; with equal-length digit strings the text comparison follows
                        ' numeric order.
                        If ktoPad >= "800" And ktoPad <= "899" Then Exit Function
                    End If
                    getRichtigeKontonummerDE = methode99(blz, kto)
                Case "0033"
                    If kto.Length < 3 Then
                        Exit Function
                    End If
                    ktoPad = Left(kto, 3)
                    ' The first three digits padded on the right form the key, e.g. "123" gives
                    ' "1230000000"; the lookup is limited to rows with an abwBLZ list.
                    ktoPad = ktoPad.PadRight(10, "0"c)
                    where = "(BLZ='" & sqlText(blz) & "' OR ';' & abwBLZ & ';' LIKE'%;" & sqlText(blz) & ";%') AND IDApplikation='" & sqlText(IDApplikation) & "' AND NOT abwBLZ='' AND KontonummerVon='" & sqlText(ktoPad) & "'"

                    If Not programmDb.dLookupSel("Bank_Code_Ausschluss", "neueBLZ", where, varBerechnungsverfahren, Nothing, "") Then Exit Function
                    ktoPad = methode95(blz, kto)

                    ' With no new bank code, or the same one, the account is returned; otherwise a
                    ' full IBAN is built with the new bank code, which calcIban passes through
                    ' unchanged.
                    If varBerechnungsverfahren Is Nothing OrElse blz = nzStr(varBerechnungsverfahren) Then
                        getRichtigeKontonummerDE = ktoPad
                    Else
                        getRichtigeKontonummerDE = standardIBANBerechnung(ländercode, nzStr(varBerechnungsverfahren), ktoPad)
                    End If

                Case "0034", "0035"
                    ' Same as rule 0033 but with the 800 to 899 exclusion for shorter accounts,
                    ' and with methode99 computing the account.
                    If kto.Length < 3 Then Exit Function
                    If kto.Length < 10 Then
                        ktoPad = Left(kto, 3)
                        If ktoPad >= "800" And ktoPad <= "899" Then Exit Function
                    End If
                    ktoPad = Left(kto, 3)
                    ktoPad = ktoPad.PadRight(10, "0"c)
                    where = "(BLZ='" & sqlText(blz) & "' OR ';' & abwBLZ & ';' LIKE'%;" & sqlText(blz) & ";%') AND IDApplikation='" & sqlText(IDApplikation) & "' AND NOT abwBLZ='' AND KontonummerVon='" & sqlText(ktoPad) & "'"
                    If Not programmDb.dLookupSel("Bank_Code_Ausschluss", "neueBLZ", where, varBerechnungsverfahren, Nothing, "") Then Exit Function
                    ktoPad = methode99(blz, kto)

                    If varBerechnungsverfahren Is Nothing OrElse blz = nzStr(varBerechnungsverfahren) Then
                        getRichtigeKontonummerDE = ktoPad
                    Else
                        getRichtigeKontonummerDE = standardIBANBerechnung(ländercode, nzStr(varBerechnungsverfahren), ktoPad)
                    End If

                Case "0036"
                    Dim abstand As Integer = 0
                    ' abstand ends at the position of the first non-zero digit, e.g. "0001234"
                    ' gives 4 and Mid yields "1234"; kto can arrive padded from vorabKtoAustausch.
                    For Each stelle As Char In kto
                        abstand += 1
                        If CStr(stelle) <> "0" Then Exit For
                    Next

                    ktoPad = Mid(kto, abstand)
                    Dim laenge As Integer = ktoPad.Length

                    ktoPad = methodeC5(blz, ktoPad)

                    ' The length before methodeC5 decides: six significant digits get "000"
                    ' appended, and at most the last ten characters are kept.
                    If laenge = 6 Then
                        getRichtigeKontonummerDE = Right(ktoPad & "000", 10)
                    Else
                        getRichtigeKontonummerDE = ktoPad
                    End If

                Case "0041"
                    ' A fixed IBAN is returned for any account, and calcIban passes it through
                    ' because it starts with "DE".
                    getRichtigeKontonummerDE = "DE96500604000000011404"

                Case "0042"
                    ' Only 8-digit accounts qualify: digit 4 "0" with digit 5 not "0", or digit 4
                    ' "6" with digit 5 being 2, 3 or 9; all others give "".
                    If kto.Length = 8 Then
                        temp = Mid(kto, 5, 1)
                        If Mid(kto, 4, 1) = "0" Then
                            If temp <> "0" Then getRichtigeKontonummerDE = kto.PadLeft(10, "0"c)
                        ElseIf Mid(kto, 4, 1) = "6" And (temp = "2" Or temp = "3" Or temp = "9") Then
                            getRichtigeKontonummerDE = kto.PadLeft(10, "0"c)
                        End If
                    End If

                Case "0043"
                    getRichtigeKontonummerDE = methode06(blz, kto)

                Case "0047"
                    If kto.Length = 8 Then
                        ' Eight digits get two zeros appended ("12345678" becomes "1234567800");
                        ' other lengths are padded on the left.
                        getRichtigeKontonummerDE = kto & "00"
                    Else
                        getRichtigeKontonummerDE = kto.PadLeft(10, "0"c)
                    End If

                Case "0049"
                    temp = kto.PadLeft(10, "0"c)
                    ' If the fifth digit is 9, the last six digits move to the front: "1234956789"
                    ' becomes "9567891234".
                    If Mid(temp, 5, 1) <> "9" Then
                        getRichtigeKontonummerDE = temp
                    Else
                        getRichtigeKontonummerDE = Right(temp, 6) & Left(temp, 4)
                    End If
                Case "0052"
                    ' Applies only to one bank code and to the accounts listed below; all others
                    ' give "".
                    If blz <> "60050101" Then Exit Function
                    temp = kto.PadLeft(10, "0"c)
                    If temp = "0002662604" Or temp = "0002659600" Or temp = "7496510994" Or
                        temp = "7481501341" Or
                        temp = "7498502663" Or
                        temp = "7477501214" Or
                        temp = "7469534505" Or
                        temp = "0004475655" Or
                        temp = "7406501175" Or
                        temp = "7485500252" Then
                        getRichtigeKontonummerDE = temp
                    End If
                Case "0056"
                    ' Only ten-digit accounts are accepted.
                    If kto.Length = 10 Then
                        getRichtigeKontonummerDE = kto
                    Else
                        getRichtigeKontonummerDE = ""
                    End If
                Case Else
                    ' Rules without special handling, including an empty rule, just pad the
                    ' account to ten digits.
                    getRichtigeKontonummerDE = kto.PadLeft(10, "0"c)
            End Select

        Catch ex As Exception
            showError(ex, 0, "")
        End Try

    End Function

    'Überprüft, ob der Kontonummer die Berechtigung erteilt wurde, IBAN Nummern auszugeben!
    Private Function überprüfungKTOgesperrt(ByVal programmDB As ClassDatenbank, ByVal kto As String, ByVal blz As String, ByVal IDApplikation As String) As Boolean

        überprüfungKTOgesperrt = False

        Try

            ' Like vorabPrüfungGesperrtKto, but only rows with an upper bound and no
            ' Buchungsnummer range count.
            Dim where As String = "BLZ='" & sqlText(blz) & "' AND IDApplikation='" & sqlText(IDApplikation) & "' AND NOT kontonummerBis IS NULL AND buchungsnummerVon IS NULL AND buchungsnummerBis IS NULL"
            Dim records As ClassDbRecordList = programmDB.loadRecords("Bank_Code_Ausschluss", where, "*", "", 0)

            If records Is Nothing OrElse records.Count = 0 Then
                überprüfungKTOgesperrt = True : Exit Function
            End If

            For Each record As ClassDbRecord In records
                ' Both bounds are padded to ten digits, so kto needs the same ten-digit padding
                ' for the text comparison to follow numeric order.
                Dim KontonummerVon As String = nzStr(record.getValue("KontonummerVon", True)).PadLeft(10, "0"c)
                Dim KontonummerBis As String = nzStr(record.getValue("KontonummerBis", True)).PadLeft(10, "0"c)

                ' An account within the inclusive range returns False after the optional message.
                If kto >= KontonummerVon And kto <= KontonummerBis Then
                    If actInklMeldung Then aBMsgBox("Die Kombination der Kontonummer und Bankleitzahl ist für die Berechnung der IBAN gesperrt.", "", "", "", False, MessageBoxImage.None, False)
                    Exit Function
                End If
            Next record

            überprüfungKTOgesperrt = True

        Catch ex As Exception
            showError(ex, 0, "")
        End Try

    End Function

    'Verdoppelt Hochkommas in Werten für SQL-Bedingungen
    Private Function sqlText(ByVal wert As String) As String
        ' For example a'b becomes a''b, so the value stays inside one SQL string literal.
        sqlText = Replace(wert, "'", "''")
    End Function

    ''' <summary>
    ''' Signature shared by methode63 and methodeC7, chosen at run time in rule 0020.
    ''' </summary>
    Public Delegate Function berechnungsmethodeFunc(ByVal blz As String, ByVal kto As String) As String

    ''' <summary>
    ''' unbekannt is 0, the default value of the enum and the starting result of getLändercode; the
    ''' other three members match the DE, AT and CH country codes.
    ''' </summary>
    Public Enum IBANLändercode
        unbekannt = 0
        deutschland = 1
        österreich = 2
        schweiz = 3
    End Enum

End Module
