' Adjusts imported data and the surrounding environment. One routine switches the Jet Excel
' engine's TypeGuessRows registry value off and back on. Others check dates and fix characters in
' text. The rest rewrite fields of a ClassDatensatz (address, bank details, claim, risk) through
' getValue, setValue and existFeld. Option Compare Text makes every "=", "<>" and Select Case on
' strings in this module case-insensitive, while the Replace and InStr calls pass
' CompareMethod.Binary and stay case-sensitive. Each routine catches its exceptions and hands them
' to showError (or aBMsgBox) rather than rethrowing.
Option Compare Text

Imports Microsoft.Win32
Imports dalteVio
Imports elteTra
Imports elteTra.ModulDatentypen
Imports elteTra.ModulDatentypenSystem
Imports elteTra.ModulDatenordner
Imports elteTra.ModulString
Imports elteTra.ModulMeldung
Imports elteTra.ModulErrorHandler
Imports System.Security

Public Module ModulAnpassungen

    ''' <summary>
    ''' Call with False before reading Excel through Jet and with True afterwards: False saves the
    ''' current TypeGuessRows into TypeGuessRows_ORG and then sets it to 0, and True copies the
    ''' saved value back.
    ''' </summary>
    Public Sub changeJetExcelRegistry(ByVal backToOrg As Boolean)
        Try
            Using aKey As RegistryKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Jet\4.0\Engines\Excel", True)
                ' A missing key ends the routine quietly with no change and no message.
                If aKey Is Nothing Then Exit Sub

                If backToOrg Then
                    ' If TypeGuessRows_ORG was never written, GetValue returns Nothing,
                    ' RegistryKey.SetValue rejects a null value, and the exception lands in the
                    ' general Catch below.
                    aKey.SetValue("TypeGuessRows", aKey.GetValue("TypeGuessRows_ORG"))
                Else
                    ' The backup is taken only while the value is non-zero, so a second call with
                    ' False cannot overwrite the saved original with 0.
                    If nzInt(aKey.GetValue("TypeGuessRows")) <> 0 Then
                        aKey.SetValue("TypeGuessRows_ORG", aKey.GetValue("TypeGuessRows"))
                        aKey.SetValue("TypeGuessRows", 0)
                    End If
                End If
            End Using
        Catch exS As SecurityException
            'auf manchen Rechnern tritt dieser Fehler auf
            aBMsgBox("Der Registrierungs-Schlüssel 'HKLM\SOFTWARE\Microsoft\Jet\4.0\Engines\Excel' bzw. 'HKLM\SOFTWARE\Wow6432Node\Microsoft\Jet\4.0\Engines\Excel' kann nicht geöffnet oder bearbeitet werden.")
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns True only for values IsDate accepts whose date part lies inside the inclusive range
    ''' below; on an exception it falls through and returns False.
    ''' </summary>
    Public Function valueIsValidDate(ByVal daten As Object) As Boolean
        Dim valueIsValid As Boolean = False
        Try
            If IsDate(daten) Then
                With CDate(daten)
                    ' The comparison uses .Date, so any time of day on the last allowed day still
                    ' passes.
                    valueIsValid = (.Date >= #1/1/1753# And .Date <= #12/31/9999#)
                End With
            End If
            Return valueIsValid
        Catch ex As Exception
            showError(ex)
        End Try
    End Function

    ''' <summary>
    ''' Swaps seven single characters for other single characters, each pass over the whole string
    ''' with binary comparison; if an exception occurs, the unchanged or partly changed text is
    ''' returned.
    ''' </summary>
    Public Function correctEncoding(ByVal text As String) As String
        Dim result As String
        Try
            result = text
            ' Chr maps codes above 127 through the system ANSI code page, so the characters
            ' matched here depend on that setting.
            result = Replace(result, Chr(129), Chr(252), 1, -1, CompareMethod.Binary)
            result = Replace(result, Chr(132), Chr(228), 1, -1, CompareMethod.Binary)
            result = Replace(result, Chr(142), Chr(196), 1, -1, CompareMethod.Binary)
            result = Replace(result, Chr(148), Chr(246), 1, -1, CompareMethod.Binary)
            result = Replace(result, Chr(153), Chr(214), 1, -1, CompareMethod.Binary)
            result = Replace(result, Chr(154), Chr(220), 1, -1, CompareMethod.Binary)
            result = Replace(result, Chr(225), Chr(223), 1, -1, CompareMethod.Binary)
        Catch ex As Exception
            showError(ex)
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Works in two stages. Fixed Replace calls first handle the uppercase pairs, "oe" and "ae".
    ''' Then a scan decides each lowercase "ue" by its neighbouring letters. An empty input is
    ''' returned as is.
    ''' </summary>
    Public Function sonderzeichenEinfügen(ByVal text As String) As String
        ' ersetzt Ue-> Ü usw. &ae, ue, oe, UE, Ue -> ä, ü, ö, Ä, Ü, Ö
        Dim result As String = text
        Try
            ' umlaute einfügen
            If text = "" Then Return result
            ' These pairs are replaced unconditionally, so any "Ue", "Oe" or "Ae" inside a word
            ' changes as well.
            text = Replace(text, "Ue", "Ü", 1, -1, CompareMethod.Binary)
            text = Replace(text, "UE", "Ü", 1, -1, CompareMethod.Binary)
            text = Replace(text, "Oe", "Ö", 1, -1, CompareMethod.Binary)
            text = Replace(text, "OE", "Ö", 1, -1, CompareMethod.Binary)
            text = Replace(text, "oe", "ö", 1, -1, CompareMethod.Binary)
            text = Replace(text, "Ae", "Ä", 1, -1, CompareMethod.Binary)
            text = Replace(text, "AE", "Ä", 1, -1, CompareMethod.Binary)
            ' ToLower plus Contains is an ordinal check, so a text containing one of the listed
            ' names anywhere keeps every lowercase "ae" in the whole string.
            If Not text.ToLower.Contains("michael") AndAlso Not text.ToLower.Contains("rafael") AndAlso Not text.ToLower.Contains("raphael") Then
                text = Replace(text, "ae", "ä", 1, -1, CompareMethod.Binary)
            End If

            Dim intSuchePos As Integer
            Dim strRest As String
            Dim strSuchBuchstBef, strSuchBuchstAf As String
            ' Umlaut "ue". Es darf aber nicht immer ersetzt werden, z.B. in Querulant, Douala
            strRest = text : text = ""
            ' Umlaut "ü" zunächst einfügen.
            Do Until strRest = ""
                ' Each pass finds the next "ue" in the unprocessed rest, moves everything up to it
                ' into text, and shortens strRest, so the loop ends once no "ue" remains.
                intSuchePos = InStr(strRest, "ue", CompareMethod.Binary)
                ' A match at the very start is rewritten inside strRest itself, and the next pass
                ' carries the "ü" into text.
                If intSuchePos = 1 Then
                    strRest = "ü" & Mid(strRest, intSuchePos + 2)
                ElseIf intSuchePos > 1 Then
                    strSuchBuchstBef = Mid(strRest, intSuchePos - 1, 1)
                    strSuchBuchstAf = Mid(strRest, intSuchePos + 2, 1)
                    ' And binds tighter than Or, so this reads: letter before is "a", or letter
                    ' before is "n" and letter after is "l". Under Option Compare Text, "A" and
                    ' "N" count too. "Bauer" and "Manuel" stay unchanged, while "Samuel" becomes
                    ' "Samül".
                    If strSuchBuchstBef = "a" Or strSuchBuchstBef = "n" And strSuchBuchstAf = "l" Then
                        ' Keine Ersetzung vornehmen, z.B. bei Querulant,Monument, Douala
                        text = text & Left(strRest, intSuchePos + 1)
                    Else
                        ' Ersetzung vornehmen
                        text = text & Left(strRest, intSuchePos - 1) & "ü"
                    End If
                    strRest = Mid(strRest, intSuchePos + 2)
                Else
                    text = text & strRest : strRest = ""
                End If
            Loop
            result = text

        Catch ex As Exception
            showError(ex)
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Each step reads the local copies taken at the start, so later steps see the mapped Anrede
    ''' and the split Name but not the case conversion written by konvertFeld.
    ''' </summary>
    Public Sub adresseAnpassen(ByVal datensatz As ClassDatensatz, ByVal vornameNameTrennen As Boolean, ByVal adresseKonvertieren As Boolean, _
                               ByVal IDAgentur As String, ByVal kontaktWoher As String, ByVal briefanredeAnpassen As Boolean)
        Try
            Dim anrede As String = nzStr(datensatz.getValue("Anrede"))
            Dim name As String = nzStr(datensatz.getValue("Name"))
            Dim vorname As String = nzStr(datensatz.getValue("Vorname"))
            Dim titel As String = nzStr(datensatz.getValue("Titel"))
            Dim aKennzeichen As String = nzStr(datensatz.getValue("AdreßKennzeichen"))
            Dim geschlecht As String = nzStr(datensatz.getValue("Geschlecht"))
            Dim briefanrede As String

            ' The placeholder is resolved from Geschlecht, and an unknown Geschlecht leaves Anrede
            ' empty, which also blocks the name split below.
            If anrede = "OMDS_ANREDE" Then
                'Anrede müsste dann im  Aufruf von Adresse neu anpassen gewählt werden
                ' Mapping geschlecht -> anrede
                Select Case geschlecht
                    Case "männlich"
                        anrede = "Herr"
                    Case "weiblich"
                        anrede = "Frau"
                    Case Else
                        anrede = ""
                End Select
                datensatz.setValue("Anrede", anrede)
            End If

            ' gibt es immer noch Vor- und Nachname in einem Feld, diese nochmal auftrennen
            If vornameNameTrennen AndAlso vorname = "" And (anrede = "Herr" Or anrede = "Frau") Then
                ' Example: Name "Hans Peter Muster" becomes Vorname "Hans Peter" and Name
                ' "Muster"; a name without a space stays as it is.
                separateFirstNameLastName(name, vorname)
                datensatz.setValue("Name", name)
                datensatz.setValue("Vorname", vorname)
            End If

            ' Vorname, Name, Straße und Ort in Groß-/Kleinschreibung umwandeln
            If adresseKonvertieren Then
                konvertFeld(datensatz, "Vorname")
                konvertFeld(datensatz, "Name")
                konvertFeld(datensatz, "Straße")
                konvertFeld(datensatz, "Ort")
            End If

            If aKennzeichen.StartsWith("Versicherungsnehmer") Then
                datensatz.setValue("AdreßKennzeichen", "Versicherungsnehmer")
            End If

            If IDAgentur <> "" Then
                datensatz.setValue("IDAgentur", IDAgentur)
            End If

            ' An existing Briefanrede is kept unless isNull reports it as empty, so imported
            ' salutations are not overwritten.
            If briefanredeAnpassen And (Not datensatz.existFeld("Briefanrede") OrElse isNull(datensatz.getValue("Briefanrede"), dbFeldTyp.typText)) Then
                briefanrede = getBriefanrede(titel, anrede, name, vorname)
                datensatz.setValue("Briefanrede", briefanrede)
            End If

            ' These defaults are added only when the field is absent, not when it is present but
            ' empty.
            If Not datensatz.existFeld("KontaktDatum") Then
                datensatz.setValue("KontaktDatum", Today.Date)
            End If
            If Not datensatz.existFeld("KontaktWoher") Then
                datensatz.setValue("KontaktWoher", kontaktWoher)
            End If
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Example: titel "Dr.", anrede "Frau", name "Muster" gives "Sehr geehrte Frau Dr. Muster,".
    ''' Any other anrede, including an empty one, gives the general salutation with no title or
    ''' name. The comma is always appended.
    ''' </summary>
    Public Function getBriefanrede(ByVal titel As String, ByVal anrede As String, ByVal name As String, ByVal vorname As String) As String
        Dim briefanrede As String = ""
        Try
            If titel <> "" Then titel = titel & " "
            Select Case anrede
                Case "Herr", "Herrn"
                    briefanrede = "Sehr geehrter Herr " & titel & name
                Case "Frau"
                    briefanrede = "Sehr geehrte Frau " & titel & name
                Case Else
                    briefanrede = "Sehr geehrte Damen und Herren"
            End Select
            briefanrede = briefanrede & ","
        Catch ex As Exception
            showError(ex)
        End Try
        Return briefanrede
    End Function

    ''' <summary>
    ''' IBAN fills in a missing BLZ and Kontonummer. The bank table then supplies Kreditinstitut
    ''' and, if missing, BIC. All four account fields are written back, including derived values.
    ''' </summary>
    Public Sub bankverbindungAnpassen(ByVal applikation As ClassApplikation, ByVal datensatz As ClassDatensatz, ByVal BLZTabelle As String)
        Dim BLZ As String
        Dim Kontonummer As String
        Dim IBAN As String
        Dim BIC As String
        Dim kreditinstitut As String = ""
        Dim rec As ClassDbRecord = Nothing
        Try
            BLZ = nzStr(datensatz.getValue("BLZ"))
            Kontonummer = nzStr(datensatz.getValue("Kontonummer"))
            IBAN = nzStr(datensatz.getValue("IBAN"))
            BIC = nzStr(datensatz.getValue("BIC"))
            If BLZ = "0" And Kontonummer = "0" And IBAN = "0" And BIC = "0" Then
                ' This clears only the local ByVal parameter, so the caller's record stays
                ' unchanged and nothing is written for an all-"0" bank entry.
                datensatz = Nothing
                Exit Sub
            End If
            If BLZ = "" And IBAN <> "" Then
                BLZ = getBLZFromIBAN(IBAN)
            End If
            If Kontonummer = "" And IBAN <> "" Then
                Kontonummer = getKontoFromIBAN(IBAN)
            End If
            Dim suchKriterien As String
            ' BIC takes priority over BLZ as the lookup key; single quotes are doubled so the
            ' value stays one SQL string literal, and "1=0" selects no row at all.
            If BIC <> "" Then
                suchKriterien = "BIC='" + BIC.Replace("'", "''") + "'"
            ElseIf BLZ <> "" Then
                suchKriterien = "bank_code='" + BLZ.Replace("'", "''") + "'"
            Else
                suchKriterien = "1=0"
            End If
            ' If the bank table lookup fails, no bank name or BIC is taken from it.
            Dim gefunden As Boolean = CType(actProgrammDatenbank.actPrgDbInterface, ClassDatenbank).loadRecordSel(rec, BLZTabelle, suchKriterien, "bank,BIC")
            ' An empty bank name from the table leaves any existing Kreditinstitut untouched.
            If gefunden Then kreditinstitut = nzStr(rec.getValue("bank", True))
            If kreditinstitut <> "" Then datensatz.setValue("Kreditinstitut", kreditinstitut)

            ' A BIC from the input is never replaced by the table's value.
            If BIC = "" AndAlso gefunden Then
                BIC = nzStr(rec.getValue("BIC", True))
            End If

            datensatz.setValue("BLZ", BLZ)
            datensatz.setValue("Kontonummer", Kontonummer)
            datensatz.setValue("IBAN", IBAN)
            datensatz.setValue("BIC", BIC)
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    Public Sub schadenAnpassen(ByVal datensatz As ClassDatensatz)
        ' Erledigter Schaden = ja ohne Datum -> ErledigtAm = heute, Erledigter Schaden = nein mit Datum -> Erledigter Schaden = ja
        Try
            Dim erledigterSchaden As String = nzStr(datensatz.getValue("Erledigter Schaden"))
            ' The date is read from and written to ErledigtAm.
            Dim erledigtAm As Nullable(Of Date) = CType(datensatz.getValue("ErledigtAm"), Nullable(Of Date))
            If erledigterSchaden = "ja" And Not erledigtAm.HasValue Then
                erledigtAm = Today
                datensatz.setValue("ErledigtAm", erledigtAm)
            ElseIf erledigterSchaden = "nein" And erledigtAm.HasValue Then
                datensatz.setValue("Erledigter Schaden", "ja")
            End If
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    Public Sub risikoAnpassen(ByVal datensatz As ClassDatensatz, ByVal sortierung As Integer)
        Try
            ' Historie is created empty only when absent, so an existing history is never cleared.
            If Not datensatz.existFeld("Historie") Then
                datensatz.setValue("Historie", Nothing)
            End If
            ' Zero or a negative value leaves Sortierung unchanged.
            If sortierung > 0 Then datensatz.setValue("Sortierung", sortierung)
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

#Region "Hilfsroutinen"

    ''' <summary>
    ''' Reads the field as text (empty when missing) and writes back the case-converted form, so the
    ''' field exists afterwards even if it did not before.
    ''' </summary>
    Private Sub konvertFeld(ByVal datensatz As ClassDatensatz, ByVal feld As String)
        Try
            Dim wert As String = nzStr(datensatz.getValue(feld))
            datensatz.setValue(feld, stringKonvertierenGroßKlein(wert))
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Both arguments are ByRef and are changed only when the name contains a space; Trim removes
    ''' the space left at the end of the first part.
    ''' </summary>
    Public Sub separateFirstNameLastName(ByRef name As String, ByRef vorname As String)
        Try
            Dim p As Integer
            p = lastInStr(name, " ")
            ' Nachname nach dem letzten Leerzeichen abtrennen, der Teil davor wird zum Vornamen
            If p > 0 Then
                vorname = Trim(Left(name, p))
                name = Trim(Mid(name, p + 1))
            End If
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Both options default to True, so a one-argument call goes through getZahlen and then
    ''' cutLeadingZero. On an exception the result is empty or holds the value reached so far.
    ''' </summary>
    Public Function getSyncFieldDaten(ByVal daten As String, Optional ByVal vergleichOhneBuchstaben As Boolean = True, Optional ByVal vergleichOhneFührendeNullen As Boolean = True) As String
        Dim result As String = ""
        Try
            ' hier nicht direkt den syncField lesen, sondern aus dem Funktionsaufruf, da syncField 1:1 vom Server gelesen wurde, d.h. ohne Umlaute, Leerzeichen usw.
            If vergleichOhneBuchstaben Then
                result = dalteVio.getZahlen(daten)
            Else
                result = textNormieren(daten)
            End If
            ' In den Jahren 2010, 2011 wurden die BNR-String führende Nullen verkürzt oder komplett herausgeschnitten. Deshalb hier auch die Nullen herausschneiden
            If vergleichOhneFührendeNullen Then
                ' Removing leading zeros after normalising means numbers stored with and without
                ' leading zeros produce the same comparison value.
                result = cutLeadingZero(result)
            End If
        Catch ex As Exception
            showError(ex)
        End Try
        Return result
    End Function


#End Region
End Module
