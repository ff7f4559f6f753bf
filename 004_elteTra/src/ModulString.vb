Option Compare Text
Option Explicit On

Imports System.IO
Imports System.Text
Imports System.Globalization.CultureInfo


''' <summary>
''' Every function catches its own exceptions, passes them to showError and then returns the
''' value it was given at the start, so callers never see an exception from this module.
''' </summary>
Public Module ModulString

    ''' <summary>
    ''' Ersetzt alle Vorkommen von alt in daten durch Neu.
    ''' </summary>
    ''' <param name="daten">Der zu bearbeitende Text</param>
    ''' <param name="alt">Der zu ersetzende Text</param>
    ''' <param name="Neu">Der neue Text</param>
    ''' <returns>Der Text mit den Ersetzungen</returns>
    ''' <remarks></remarks>
    Public Function textErsetzen(ByVal daten As String, ByVal alt As String, ByVal Neu As String, Optional ByVal compare As CompareMethod = CompareMethod.Text) As String

        textErsetzen = ""
        Try
            textErsetzen = nzStr(Replace(daten, alt, Neu, 1, -1, compare))
        Catch ex As Exception
            showError(ex, ModulError.showError, "")
        End Try

    End Function


    ''' <summary>
    ''' Liefert die Position (ab 1) des letzten Vorkommens von subStr in daten (Suche VOM ENDE).
    ''' </summary>
    ''' <param name="daten">z.B. Allg_Termine.[Nr1].[Nr2]</param>
    ''' <param name="subStr">das gesuchte Trennzeichen, z.B. "."</param>
    ''' <returns>1 - n, 0 wenn nicht gefunden</returns>
    ''' <remarks></remarks>
    Public Function lastInStr(ByVal daten As String, ByVal subStr As String) As Integer

        lastInStr = 0
        Try
            If nzStr(daten) = "" Then Exit Function

            Dim lastFieldNr As Integer = daten.LastIndexOf(subStr)
            ' LastIndexOf returns -1 when nothing is found, so the result becomes 0. For
            ' "a.b.c" and "." it returns 3, so the result is 4.
            lastInStr = lastFieldNr + 1
        Catch ex As Exception
            showError(ex, ModulError.showError, "")
        End Try

    End Function


    ''' <summary>
    ''' Wandelt 00143 in 143
    ''' </summary>
    ''' <param name="text">00143</param>
    ''' <returns>143</returns>
    ''' <remarks></remarks>
    Public Function cutLeadingZero(ByVal text As String) As String

        cutLeadingZero = text
        Try
            ' A text made only of zeros becomes "", for example "000" gives "". A Nothing text
            ' throws here, is reported, and Nothing is returned.
            While cutLeadingZero.StartsWith("0")
                cutLeadingZero = Mid(cutLeadingZero, 2)
            End While
        Catch ex As Exception
            showError(ex, ModulError.showError, "")
        End Try

    End Function

    ''' <summary>
    ''' Entfernt führende Leerzeilen (vbCrLf bzw. vbCr) am Anfang des Textes
    ''' </summary>
    ''' <param name="text">Text mit führenden Leerzeilen</param>
    ''' <returns>Text ohne führende Leerzeilen</returns>
    ''' <remarks></remarks>
    Public Function cutLeerzeilen(ByVal text As String) As String

        cutLeerzeilen = text
        Try
            While True
                ' CR LF is checked before a lone CR, so that a pair is removed as one unit. A
                ' leading LF alone is not removed.
                If Left(cutLeerzeilen, 2) = vbCrLf Then
                    cutLeerzeilen = Mid(cutLeerzeilen, 3)
                ElseIf Left(cutLeerzeilen, 1) = vbCr Then
                    cutLeerzeilen = Mid(cutLeerzeilen, 2)
                Else
                    Exit While
                End If
            End While
        Catch ex As Exception
            showError(ex, ModulError.showError, "")
        End Try

    End Function

    ''' <summary>
    ''' Löscht alle Whitespaces links und rechts
    ''' </summary>
    ''' <param name="Text"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function cutWhitespaces(ByVal Text As String) As String

        cutWhitespaces = Text
        Dim whiteBegin As Integer
        Dim whiteEnd As Integer

        Try
            Dim textLenght As Integer = Len(Text)
            whiteBegin = 0
            whiteEnd = 0
            For indc As Integer = 1 To textLenght
                If Not isWhiteSpace(GetChar(Text, indc)) Then Exit For
                whiteBegin = indc            ' index of first non-white space Character
            Next
            ' This also covers an empty or Nothing text, because Len gives 0 and whiteBegin
            ' stays 0.
            If whiteBegin = textLenght Then  ' so all characters are white spaces
                cutWhitespaces = ""          ' entire string is white space
                Exit Function
            End If

            For indc As Integer = textLenght To 1 Step -1
                If Not isWhiteSpace(GetChar(Text, indc)) Then Exit For
                whiteEnd = textLenght - indc + 1  'length of white spaces at end
            Next
            ' For "  ab " the length is 5, whiteBegin is 2 and whiteEnd is 1, so Mid(Text, 3,
            ' 2) gives "ab".
            cutWhitespaces = Mid(Text, whiteBegin + 1, (textLenght - whiteEnd) - whiteBegin)

        Catch ex As Exception
            showError(ex, ModulError.showError, "")
        End Try

    End Function

    ''' <summary>
    ''' Ist dieses Zeichen ein freies Zeichen? 
    ''' </summary>
    ''' <param name="zeichen"></param>
    ''' <returns></returns>
    Public Function isWhiteSpace(ByVal zeichen As String) As Boolean
        isWhiteSpace = False
        Try
            Dim zeichenCode As Integer = AscW(zeichen)
            ' Every code up to 32 counts as white space, including control characters such as
            ' tab, CR and LF. An empty string makes AscW throw, which is reported and gives
            ' False.
            isWhiteSpace = zeichenCode <= 32
        Catch ex As Exception
            showError(ex, ModulError.showError, "")
        End Try
    End Function


    ''' <summary>
    ''' Liefert nur die Ziffern und Buchstaben des Textes
    ''' </summary>
    ''' <param name="Text">Der zu filternde Text</param>
    ''' <returns>Der Text ohne Leer- und Sonderzeichen</returns>
    Public Function getZeichen(ByVal Text As String) As String
        getZeichen = ""
        Try
            Dim textLenght As Integer = Len(Text)
            Dim nextZeich As String
            For indc As Integer = 1 To textLenght
                nextZeich = Mid(Text, indc, 1)
                ' Under Option Compare Text these comparisons ignore case, so uppercase
                ' letters are kept as well.
                If (nextZeich >= "0" And nextZeich <= "9") Or _
                    (nextZeich >= "a" And nextZeich <= "z") Then
                    getZeichen &= nextZeich
                End If
            Next
        Catch ex As Exception
            showError(ex, ModulError.showError, "")
        End Try
    End Function


    '#######################################
    '#######################################


    ''' <summary>
    ''' Wandelt die Zeilenumbrüche eines mehrzeiligen Textes ("...\r\n...") in ein Ersatzzeichen um bzw. zurück, 
    ''' ohne dass es zu kollidierenden Zeichen auf dem Grid kommt.
    ''' </summary>
    ''' <param name="text">Der Text.</param>
    ''' <param name="reKonvert">Bei True wird das Ersatzzeichen in das Return zurückkonvertiert</param>
    ''' <param name="inclTab">Bei True werden auch Tabulatoren umgewandelt</param>
    Public Sub returnsKodieren(ByRef text As String, ByVal reKonvert As Boolean, Optional ByVal inclTab As Boolean = False)

        Try
            Dim kodiertesString As String = "¶"
            Dim kodTab As String = "</t>"
            If reKonvert Then
                ' Decoding turns every ¶ into a line break, including any ¶ that was already
                ' in the text before encoding. Text comparison also matches the tab marker in
                ' any case, such as "</T>".
                text = Replace(text, kodiertesString, vbNewLine, 1, -1, CompareMethod.Text)
                If inclTab Then
                    text = Replace(text, kodTab, vbTab, 1, -1, CompareMethod.Text)
                End If
            Else
                ' Only the pair CR LF is encoded. A lone CR or LF stays unchanged.
                text = Replace(text, vbNewLine, kodiertesString, 1, -1, CompareMethod.Text)
                If inclTab Then
                    text = Replace(text, vbTab, kodTab, 1, -1, CompareMethod.Text)
                End If
            End If
        Catch ex As Exception
            showError(ex, ModulError.showError, "")
        End Try

    End Sub
    Public Sub returnsAndTabsKodieren(ByRef text As String, ByVal reKonvert As Boolean)

        Try
            returnsKodieren(text, reKonvert, True)
        Catch ex As Exception
            showError(ex, ModulError.showError, "")
        End Try

    End Sub

    Public Function konvertString(ByVal text As String) As String

        konvertString = Nothing
        Try
            ' The text goes through Encoding.Default both ways, so the result depends on the
            ' system's ANSI code page.
            konvertString = bytesToString(konvertBytes(stringToBytes(text)))
        Catch ex As Exception
            showError(ex, ModulError.showError, "")
        End Try

    End Function


    Public Function konvertBytes(ByVal bytes As Byte()) As Byte()

        Dim newByte As Byte()
        Dim rückgabe As Byte()
        Dim chr As Byte, indc As Integer
        newByte = New Byte() {}
        rückgabe = Nothing
        Try
            Array.Resize(newByte, bytes.Length)
            For indc = 1 To bytes.Length
                chr = bytes(indc - 1)
                ' Each byte is XORed with its 1-based position modulo 256, so byte 65 at
                ' position 1 becomes 64, and position 257 uses 1 again. Applying the function
                ' twice returns the original bytes.
                newByte(indc - 1) = chr Xor (indc And 255)
            Next
            rückgabe = newByte
        Catch ex As Exception
            showError(ex, ModulError.showError, "")
        End Try

        Return rückgabe
    End Function


    Public Function bytesToString(ByVal bytes As Byte()) As String

        bytesToString = ""
        Try
            ' Nothing and an empty array both give "".
            If bytes Is Nothing OrElse bytes.Length = 0 Then Exit Function
            bytesToString = System.Text.Encoding.Default.GetString(bytes)
        Catch ex As Exception
            showError(ex, ModulError.showError, "")
        End Try

    End Function

    Public Function stringToBytes(ByVal text As String) As Byte()

        stringToBytes = Nothing
        Try
            stringToBytes = System.Text.Encoding.Default.GetBytes(text)
        Catch ex As Exception
            showError(ex, ModulError.showError, "")
        End Try
    End Function

    Public Function stringToStream(ByVal text As String) As Stream

        stringToStream = Nothing
        Try
            Dim stream As MemoryStream = New MemoryStream
            ' The writer is not disposed, because disposing it would also close the returned
            ' MemoryStream. It writes with its own default encoding, not Encoding.Default as
            ' stringToBytes does.
            Dim writer As StreamWriter = New StreamWriter(stream)
            writer.Write(text)
            writer.Flush()
            ' Rewinding lets the caller read from the start without seeking first.
            stream.Position = 0
            stringToStream = stream
        Catch ex As Exception
            showError(ex, ModulError.showError, "")
        End Try
    End Function

    Public Function stringKonvertierenGroßKlein(ByVal text As String) As String

        Dim ti As System.Globalization.TextInfo = InvariantCulture.TextInfo
        stringKonvertierenGroßKlein = ""
        Try
            ' Gib das Ergebnis aus
            stringKonvertierenGroßKlein = ti.ToTitleCase(text.ToLower)
        Catch ex As Exception
            showError(ex, ModulError.showError, "")
        End Try

    End Function

    ''' <summary>
    ''' Bricht einen String am ersten Return ab, sofern der String noch nicht vorher endet.
    ''' </summary>
    ''' <param name="text">Text mit Returns</param>
    ''' <returns>Text ohne Returns</returns>
    ''' <remarks></remarks>
    Public Function cutString(ByVal text As String) As String

        cutString = text
        Try
            Dim bis As Integer = InStr(cutString, vbCrLf)
            If bis = 0 Then Exit Function

            Dim old As Integer = cutString.Length()
            cutString = Left(cutString, bis - 1)
            ' " ..." is added only if more than the CR LF itself was cut off. For "ab" CR LF
            ' "cd", old is 6 and "ab" plus 2 is 4, so the result is "ab ...". For "ab" CR LF
            ' alone, 4 is not greater than 4, so the result is "ab".
            If old > cutString.Length + 2 Then
                cutString &= " ..."
            End If
        Catch ex As Exception
            showError(ex, ModulError.showError, "")
        End Try

    End Function


    ''' <summary>
    ''' Holt sich die Anzahl einer Zeichens im Text
    ''' </summary>
    ''' <param name="text"></param>
    ''' <param name="suchZeichen"></param>
    ''' <returns></returns>
    Public Function getAnzahlBestimmtesZeichenImString(ByVal text As String, ByVal suchZeichen As String) As Integer

        getAnzahlBestimmtesZeichenImString = 0
        Try

            Dim altLaenge As Integer = text.Length()
            If altLaenge = 0 Then Exit Function

            Dim neuLaenge As Integer = Replace(text, suchZeichen, "").Length

            ' Removing every occurrence shortens the text by a multiple of the search length.
            ' For example "a;;b;" searched for ";" gives 5 minus 2, which is 3.
            getAnzahlBestimmtesZeichenImString = (altLaenge - neuLaenge) / suchZeichen.Length
        Catch ex As Exception
            showError(ex, ModulError.showError, "")
        End Try

    End Function


    ''' <summary>
    ''' Hängt einen String an, wenn dieser nicht leer ist
    ''' </summary>
    ''' <param name="einfügenInText">Ziel</param>
    ''' <param name="einfügenText">wird angehängt</param>
    ''' <param name="trennzeichen">Trenner zwischen Ziel und angehängtem Text</param>
    ''' <returns></returns>
    Public Function textVerketten(ByVal einfügenInText As String, ByVal einfügenText As String, _
                                            ByVal trennzeichen As String) As String

        textVerketten = einfügenInText
        Try
            ' The separator is added only when both parts are non-empty. ("a", "b", ";") gives
            ' "a;b", and ("", "b", ";") gives "b".
            If einfügenText = "" Then Exit Function

            If textVerketten <> "" Then
                textVerketten = textVerketten & trennzeichen
            End If
            textVerketten = textVerketten & einfügenText
        Catch ex As Exception
            showError(ex, ModulError.showError, "")
        End Try

    End Function

    ''' <summary>
    ''' Mit einem Trennzeichen verketten
    ''' </summary>
    ''' <param name="trennzeichen">Trenner zwischen den Werten</param>
    ''' <param name="strings">die zu verkettenden Werte, leere Werte werden übersprungen</param>
    ''' <returns></returns>
    Public Function stringsVerketten(ByVal trennzeichen As String, ParamArray strings As String()) As String

        stringsVerketten = ""
        Try

            If strings.Count() = 0 Then Exit Function
            ' beachte null Wert
            If trennzeichen Is Nothing Then
                trennzeichen = ""
            End If

            ' initialisiere String - Builder
            Dim result As New System.Text.StringBuilder()

            ' verbinde alle Werte mit "Stringseparator"
            For Each value As String In strings
                ' überspringe leere Werte
                If String.IsNullOrEmpty(value) Then
                    Continue For
                End If

                ' nicht vor dem ersten
                If result.Length > 0 Then
                    result.Append(trennzeichen)
                End If

                ' anhängen
                result.Append(value)
            Next

            ' gib  string  zurück
            stringsVerketten = result.ToString()

        Catch ex As Exception
            showError(ex, ModulError.showError, "")
        End Try

    End Function


    ''' <summary>
    ''' Liefert den Paratext zurück, wenn möglich
    ''' </summary>
    ''' <param name="bezeichnung"></param>
    ''' <param name="info1"></param>
    ''' <param name="info2"></param>
    ''' <param name="info3"></param>
    ''' <returns></returns>
    Public Function getBezeichnungPara(ByVal bezeichnung As String, Optional ByVal info1 As String = "", Optional ByVal info2 As String = "", Optional ByVal info3 As String = "") As String

        getBezeichnungPara = ""
        Try
            If bezeichnung = "" Then Exit Function

            'die fixParas
            bezeichnung = Replace(bezeichnung, "{Info1}", info1, 1, -1, CompareMethod.Text)
            bezeichnung = Replace(bezeichnung, "{Info2}", info2, 1, -1, CompareMethod.Text)
            getBezeichnungPara = Replace(bezeichnung, "{Info3}", info3, 1, -1, CompareMethod.Text)

        Catch ex As Exception
            showError(ex, ModulError.showError, "")
        End Try

    End Function


    ''' <summary>
    ''' Prüft, ob der Text eine ganze Zahl ist.
    ''' </summary>
    ''' <param name="Text"></param>
    ''' <param name="auchNegativ">Ein führendes Minus ist erlaubt</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function istGanzeZahl(ByVal Text As String, Optional ByVal auchNegativ As Boolean = True) As Boolean

        istGanzeZahl = False
        Try
            If Text = "" Then Exit Function

            ' Only a leading minus is accepted. A plus sign, spaces or decimal separators make
            ' the result False.
            If auchNegativ AndAlso Left(Text, 1) = "-" Then
                Text = Mid(Text, 2)
                If Text = "" Then Exit Function
            End If

            Dim textLenght As Integer = Len(Text)
            Dim nextZeich As String
            ' Only the digits are checked, not the size of the number, so a text that is too
            ' long for Integer still returns True.
            For indc As Integer = 1 To textLenght
                nextZeich = Mid(Text, indc, 1)
                If nextZeich < "0" Or nextZeich > "9" Then Exit Function
            Next

            istGanzeZahl = True

        Catch ex As Exception
            showError(ex, ModulError.showError, "")
        End Try

    End Function

    '#######################################


    ''' <summary>
    ''' Wandelt den Text in Kleinbuchstaben um, ersetzt westeuropäische Sonderzeichen und Umlaute
    ''' und entfernt alle übrigen Zeichen.
    ''' </summary>
    ''' <param name="daten">"Äpfel & Öl"</param>
    ''' <returns>"aepfeloel"</returns>
    ''' <remarks></remarks>
    Public Function textNormieren(ByVal daten As String) As String

        Dim akzent As String
        Dim chr As Char
        akzent = ""
        textNormieren = daten
        Try
            If daten = "" Then Exit Function

            ' Lowercasing first means the cases below only need to handle lowercase letters
            ' and their accented forms.
            daten = daten.ToLower
            While daten <> ""

                chr = Left(daten, 1)
                daten = Mid(daten, 2)
                ' Asc uses the system ANSI code page, so the codes 223 to 255 below only match
                ' the intended letters on a Latin-1 style code page. Characters that fall in
                ' no case are dropped, such as spaces and punctuation.
                Select Case Asc(chr)
                    Case Asc("0") To Asc("9")
                        akzent = akzent & chr
                    Case Asc("a") To Asc("z")
                        akzent = akzent & chr
                    Case 223                    ' ß
                        akzent = akzent & "ss"
                    Case 224 To 230             ' à - æ
                        ' ä lies inside 224 to 230, so it is handled here and not as a case of
                        ' its own.
                        If (Asc(chr) = 228) Then ' ä
                            akzent = akzent & "ae"
                        Else
                            akzent = akzent & "a"
                        End If
                    Case 231                    ' ç
                        akzent = akzent & "c"
                    Case 232 To 235             ' è - ë
                        akzent = akzent & "e"
                    Case 236 To 239             ' ì - ï
                        akzent = akzent & "i"
                    Case 241                    ' ñ
                        akzent = akzent & "n"
                    Case 240, 242 To 248        ' ð, ò - ø
                        If (Asc(chr) = 246) Then ' ö
                            akzent = akzent & "oe"
                        Else
                            akzent = akzent & "o"
                        End If
                    Case 249 To 252             ' ù - ü
                        If (Asc(chr) = 252) Then ' ü
                            akzent = akzent & "ue"
                        Else
                            akzent = akzent & "u"
                        End If
                    Case 253 To 255             ' ý - ÿ
                        akzent = akzent & "y"
                End Select
            End While
            textNormieren = akzent

        Catch ex As Exception
            showError(ex, ModulError.showError, "")
        End Try

    End Function


End Module
