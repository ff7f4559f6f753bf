' Fills placeholders in an RTF template by editing the raw RTF text. openRtfPlatzhalter loads the
' template, platzhalterErsetzenRtf replaces the placeholders, and the result is saved to the
' target path. Because braces are RTF syntax, placeholders appear in the file as escaped braces,
' and names can contain hex-escaped umlauts and line breaks that must be undone before lookup. For
' fax and email documents, the address text met during replacement is returned through the ByRef
' fax or mail argument.
Option Compare Text

Imports dalteVio
Imports elteTra
Imports elteTra.ModulDatei
Imports elteTra.ModulMeldung
Imports elteTra.ModulString

Public Module ModulRTF

    Public Function openRtfPlatzhalter(ByVal platzhalterObj As ClassPlatzhalterErsetzen, ByVal vorlage As String, ByVal ziel As String, ByVal zeileOrg As ClassObjektRecord, ByVal zeileAlternative As ClassObjektRecord, ByVal typ As ModulWord.typWordDokument, ByRef mail As String, ByRef fax As String) As Boolean
        Dim ergebnis As Boolean = False

        Try
            Dim text As String
            text = loadText(vorlage)
            ' An empty template text ends here, and nothing is written to the target.
            If text = "" Then Exit Try

            If Not platzhalterErsetzenRtf(platzhalterObj, text, zeileOrg, zeileAlternative, typ, mail, fax) Then Exit Try

            If Not saveText(ziel, text) Then Exit Try

            ergebnis = True

        Catch ex As Exception
            showError(ex, 0, "")
        End Try

        Return ergebnis
    End Function

    Private Function platzhalterErsetzenRtf(ByVal platzhalterObj As ClassPlatzhalterErsetzen, ByRef Text As String, ByVal zeileOrg As ClassObjektRecord, ByVal zeileAlternative As ClassObjektRecord, ByVal typ As ModulWord.typWordDokument, ByRef mail As String, ByRef fax As String) As Boolean
        Dim ergebnis As Boolean = False

        Try

            Dim zeilenumbruch As String = "\par"
            Dim ersetzterText As String = ""
            Dim bis As Integer
            Dim n As Integer

            Dim vonStr As String = "\{"
            Dim bisStr As String = "\}"
            Dim lg1 As Integer = Len(vonStr)
            Dim lg2 As Integer = Len(bisStr)

            Dim start As Integer = 1
            Dim einfuegenStart As String
            While 1 = 1
                ' start points at an escaped opening brace and bis at the next escaped closing
                ' brace. If another opening brace comes in between, the inner one is used: in
                ' \{a\{b\} the name taken is b.
                start = InStr(start, Text, vonStr)
                If start = 0 Then Exit While
                bis = InStr(start + 1, Text, bisStr)
                If bis = 0 Then Exit While

                n = InStr(start + 1, Text, vonStr)
                If n <> 0 And n < bis Then start = n

                einfuegenStart = Mid(Text, start + lg1, bis - start - lg1)
                ' A literal brace in the name means the placeholder spans RTF groups. It is left
                ' unchanged, and the search continues after its closing brace.
                If InStr(einfuegenStart, "{") <> 0 Or InStr(einfuegenStart, "}") <> 0 Then
                    start = bis + lg2
                    Continue While
                End If

                ' The RTF hex escapes for ß, ä, ö and ü are turned back into letters, and line
                ' breaks inside the name are removed, so the name can be looked up.
                einfuegenStart = textErsetzen(einfuegenStart, "\'df", "ß")
                einfuegenStart = textErsetzen(einfuegenStart, "\'e4", "ä")
                einfuegenStart = textErsetzen(einfuegenStart, "\'f6", "ö")
                einfuegenStart = textErsetzen(einfuegenStart, "\'fc", "ü")
                einfuegenStart = textErsetzen(einfuegenStart, vbCrLf, "")
                einfuegenStart = Trim(einfuegenStart)

                ersetzterText = ""
                ' Multi-line values use \par as the line break so they stay valid RTF.
                ' ersetzterTextText is the same value without \par, used for fax and mail.
                If Not platzhalterObj.getPlatzhalterStr(einfuegenStart, ersetzterText, zeileOrg, zeileAlternative, Nothing, True, zeilenumbruch) Then Exit Try

                Dim ersetzterTextText As String = textErsetzen(ersetzterText, zeilenumbruch, "")

                If ersetzterText = "" Then
                    If Mid(Text, start - 9, 8) = "\noproof" Or Mid(Text, start - 20, 8) = "\noproof" Then
                        ersetzterText = "\u8194\'20\u8194\'20\u8194\'20\u8194\'20\u8194\'20"
                    Else
                        ersetzterText = vonStr & bisStr
                    End If
                End If

                Text = Left(Text, start - 1) & ersetzterText & Mid(Text, bis + lg2)
                ' The scan resumes after the inserted text, so a value that itself contains
                ' placeholders is not replaced again.
                start = start + Len(ersetzterText)

                ' Fax oder Mail extra
                Select Case typ
                    Case ModulWord.typWordDokument.wordFax
                        ' Option Compare Text makes "fax" match case-insensitively. The first
                        ' matching value fills an empty fax, and later names without a dot
                        ' overwrite it. For example, after a.fax has set it, fax replaces it but
                        ' b.fax does not.
                        If InStr(einfuegenStart, "fax") <> 0 And (fax = "" Or InStr(einfuegenStart, ".") = 0) Then
                            fax = ersetzterTextText
                        End If

                    Case ModulWord.typWordDokument.wordEMail
                        If InStr(einfuegenStart, "mail") <> 0 And (mail = "" Or InStr(einfuegenStart, ".") = 0) Then
                            mail = ersetzterTextText
                        End If

                End Select

            End While

            ' Empty markers are removed first together with a preceding \par and space, so no
            ' blank paragraph remains, and then on their own.
            Text = textErsetzen(Text, "\par " & vonStr & bisStr, "")
            Text = textErsetzen(Text, vonStr & bisStr, "")

            ergebnis = True

        Catch ex As Exception
            showError(ex, 0, "")
        End Try

        Return ergebnis
    End Function

End Module
