Option Compare Text
Imports System.Windows
Imports elteTra
Imports dalteVio

Public Class ClassMakro

    Public Event makroShell(datei As String)

    Dim actMakro As String = ""
    Public actBildIndex As String
    Public actShortCut As String

    Sub New(makroStr As String)
        Try
            actMakro = makroStr
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    ''' <summary>
    ''' Runs the macro text line by line and stops at the first line that fails, returning False; it
    ''' returns True only when every non-empty line succeeded or the text is empty.
    ''' </summary>
    Function execute(applikation As ClassApplikation, objZeile As ClassObjektRecord) As Boolean
        Dim i As Integer = 1
        execute = False
        Try
            If actMakro <> "" Then
                Dim sr As New System.IO.StringReader(actMakro)
                While sr.Peek <> -1
                    Dim zeile As String = sr.ReadLine
                    If zeile <> "" Then
                        If Not executeZeile(applikation, objZeile, zeile, i) Then
                            Exit Function
                        End If
                    End If
                    ' The counter also advances on blank lines, so the number passed on matches
                    ' the line's position in the macro text and shows up in formula error messages
                    ' as "Makro-Zeile n".
                    i += 1
                End While
            End If
            execute = True
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Function

    ''' <summary>
    ''' Parses one line of the form command(arg1, arg2, ...) and runs it; a line without "(" or
    ''' without a closing ")" falls through to the ungueltig message and returns False.
    ''' </summary>
    Private Function executeZeile(applikation As ClassApplikation, objZeile As ClassObjektRecord, makroZeile As String, zeilenNr As Integer) As Boolean
        Dim neuerTyp As dbFeldTyp
        Dim col As New Collection
        Dim l As Integer
        Dim [char] As String
        Dim offeneVarianble As Integer = 0
        Dim i As Integer
        Dim u As Integer

        Dim neuerWert As Object = Nothing
        Dim platzhalterErsetzen As ClassPlatzhalterErsetzen
        Dim datei As String
        Dim pfad As String
        Dim befehl As String
        Dim args As String
        Dim feldHinweis As ClassPlatzhalterZelle

        Dim getArg0 As String = ""
        Dim getArg1 As String = ""
        Dim getArg2 As String = ""
        Dim getArg3 As String = ""
        Dim getArg4 As String = ""

        Dim def As ClassObjektDefinition = Nothing
        Dim eig As ClassObjektEigenschaft = Nothing
        executeZeile = False
        Try
            platzhalterErsetzen = New ClassPlatzhalterErsetzen(applikation, Nothing)
            ' Only the first "(" separates the command name from the arguments, so nested
            ' parentheses stay part of the argument text.
            i = InStr(makroZeile, "(", CompareMethod.Text)
            If i <> 0 Then
                befehl = Trim(Left(makroZeile, i - 1))
                args = Trim(Mid(makroZeile, i + 1))
                ' The final ")" is dropped before splitting, so "copyField(1+2, {Summe})" yields
                ' befehl "copyField" and args "1+2, {Summe}".
                If Right(args, 1) = ")" Then
                    args = Trim(Left(args, args.Length - 1))
                    i = 1
                    l = args.Length
                    ' Splits args at top-level commas: open parentheses raise the depth and close
                    ' ones lower it, and commas are ignored while depth is above zero, so "f(a,b),
                    ' c" gives the two arguments "f(a,b)" and "c".
                    Do While i <= l
                        [char] = Mid(args, i, 1)
                        Select Case [char]
                            Case "("
                                offeneVarianble += 1
                                i += 1
                            Case ")"
                                offeneVarianble -= 1
                                i += 1
                            ' A quote skips ahead to the next matching quote of the same kind, so
                            ' commas and parentheses inside quoted text never split; an unclosed
                            ' quote makes the whole line invalid.
                            Case "'", Chr(34)
                                i = InStr(i + 1, args, [char], CompareMethod.Text)
                                If i = 0 Then GoTo ungueltig
                                i += 1
                            Case ","
                                If offeneVarianble > 0 Then
                                    i += 1
                                Else
                                    ' Each found argument is cut off the front of args and the
                                    ' scan restarts at position 1 of the shorter remainder, so l
                                    ' has to be refreshed along with i.
                                    col.Add(Trim(Left(args, i - 1)))
                                    args = Mid(args, i + 1)
                                    i = 1
                                    l = args.Length
                                End If
                            Case Else
                                i += 1
                        End Select
                    Loop
                    ' Whatever follows the last top-level comma is the final argument; with empty
                    ' parentheses nothing is added, and a later col(1) then raises an exception
                    ' that the Catch reports, which fails the line.
                    If args <> "" Then
                        col.Add(Trim(args))
                    End If
                    Select Case befehl
                        Case "copyField"
                            ' copyField(formula, target): the first argument is evaluated as a
                            ' formula and the result is written into the target field.
                            getArg0 = nzStr(col(1))
                            getArg1 = nzStr(col(2))
                            If Not objZeile Is Nothing Then
                                def = objZeile.actDefinition
                            End If
                            ' A target in braces such as "{Summe}" loses its first and last
                            ' characters and is resolved as a placeholder, which can point to a
                            ' field of another record; a missing field is reported.
                            If InStr(getArg1, "{", CompareMethod.Text) > 0 Then
                                getArg1 = Mid(getArg1, 2, getArg1.Length - 2)
                                feldHinweis = platzhalterErsetzen.getPlatzhalter(objZeile, Nothing, getArg1, def)
                                If feldHinweis Is Nothing Then
                                    aBMsgBox("Datenfeld '{Info1}' nicht gefunden", getArg1, "", "", False, MessageBoxImage.None, False)
                                    Exit Function
                                End If
                            Else
                                ' A plain target name is looked up only in the current record's
                                ' definition; if there is no record or no such field, the line
                                ' fails without a message.
                                If Not def Is Nothing Then
                                    eig = def.findEigenschaft(getArg1, True)
                                End If
                                If eig Is Nothing Then
                                    Exit Function
                                End If
                                feldHinweis = New ClassPlatzhalterZelle(objZeile, eig)
                            End If
                            ' The formula is evaluated with the target field's user data type, so
                            ' the value comes back already converted for that field.
                            If Not feldHinweis.actZeile Is Nothing Then
                                If Not platzhalterErsetzen.evalFeldFormel("=" & getArg0, objZeile, Nothing, feldHinweis.actEigenschaft.actDatentypUser, neuerTyp, neuerWert, _
                                                          "Makro-Zeile " & zeilenNr, "{", "}") Then
                                    Exit Function
                                End If
                                Dim feldZeile = feldHinweis.actZeile
                                ' The record is switched to edit mode only when needed; if
                                ' beginEdit is refused the record is treated as locked and the
                                ' line fails.
                                If feldZeile.getEditStatus <> ModulObjTypConst.typEditStatus.edit Then
                                    If Not feldZeile.beginEdit(False) Then
                                        aBMsgBox("Datensatz ist gesperrt", "", "", "", False, MessageBoxImage.None, False)
                                        Exit Function
                                    End If
                                End If
                                ' An unknown result type leaves the field unchanged, but the line
                                ' still counts as successful.
                                If neuerTyp <> dbFeldTyp.typUnbekannt Then
                                    feldHinweis.setValue(neuerWert)
                                End If
                                If feldZeile.isChanged Then
                                    feldZeile.recalcFormeln(feldHinweis.actEigenschaft.actGebundenAn, False)
                                    ' Only a record other than the macro's own row is saved here,
                                    ' tagged "MAKRO"; the macro's row keeps its pending edit.
                                    If Not feldZeile Is objZeile Then
                                        feldZeile.update("MAKRO", True, False, False, False)
                                    End If
                                End If
                            End If

                        Case "shell"
                            ' shell(file, arguments): the first argument is split at the last
                            ' backslash into folder and file name.
                            datei = getName(nzStr(col(1)), "\")
                            pfad = cutName(nzStr(col(1)), "\")
                            ' With no folder in the argument, the name and folder parts come out
                            ' equal and the installation folder is used instead.
                            If pfad = datei Then
                                pfad = InstallPfad(False)
                            End If
                            ' A folder written as %NAME% is replaced by the value of that
                            ' environment variable.
                            If Left(pfad, 1) = "%" And Right(pfad, 1) = "%" Then
                                pfad = Environment.GetEnvironmentVariable(textErsetzen(pfad, "%", "", CompareMethod.Text))
                            End If
                            datei = pfad & "\" & datei
                            If existDatei(datei) Then
                                ' The second argument is expanded into args, reusing that variable
                                ' because the original argument text is no longer needed.
                                platzhalterErsetzen.platzhalterErsetzenText(nzStr(col(2)), args, objZeile, Nothing, Nothing, False, True)
                                If Not openDokumentShell(datei, AppWinStyle.NormalFocus, args) Then
                                    Exit Function
                                End If
                            End If
                            ' The event fires with the composed path whether or not the file
                            ' existed; it is skipped only when opening an existing file fails.
                            RaiseEvent makroShell(datei)

                        Case "openMail"
                            ' openMail takes five arguments; the first is expanded with the
                            ' encoding flag off, while the other four are expanded with it on.
                            platzhalterErsetzen.platzhalterErsetzenText(nzStr(col(1)), getArg0, objZeile, Nothing, Nothing, False, True)
                            platzhalterErsetzen.platzhalterErsetzenText(nzStr(col(2)), getArg1, objZeile, Nothing, Nothing, True, True)
                            platzhalterErsetzen.platzhalterErsetzenText(nzStr(col(3)), getArg2, objZeile, Nothing, Nothing, True, True)
                            platzhalterErsetzen.platzhalterErsetzenText(nzStr(col(4)), getArg3, objZeile, Nothing, Nothing, True, True)
                            platzhalterErsetzen.platzhalterErsetzenText(nzStr(col(5)), getArg4, objZeile, Nothing, Nothing, True, True)
                            OpenMail(getArg0, getArg1, getArg2, getArg3, getArg4)

                        Case "openLink", "postRequest"
                            ' openLink/postRequest(text, arg1, arg2, ...): the first argument is a
                            ' template whose {argN} markers are filled from the later arguments.
                            platzhalterErsetzen.actDatenEntschlüsseln = True
                            getArg0 = getString(nzStr(col(1)))
                            If getArg0 = "" Then
                                aBMsgBox("Für die Funktion '{Info1}' wurde keine URL angegeben", befehl, "", "", False, MessageBoxImage.None, False)
                                GoTo weiter
                            End If
                            Dim urlencode As Boolean = False
                            If col.Count > 1 Then
                                getArg3 = getString(nzStr(col(2)))
                                ' A second argument of exactly "urlencode=1" switches on encoding
                                ' for the template and for every argument expansion.
                                If getArg3 = "urlencode=1" Then
                                    urlencode = True
                                End If
                            End If
                            platzhalterErsetzen.platzhalterErsetzenText(getArg0, getArg0, objZeile, Nothing, Nothing, urlencode, True)
                            ' Argument u replaces {arg(u-1)}, so col(2) always fills {arg1}; when
                            ' col(2) is "urlencode=1", that text itself lands in {arg1}, and the
                            ' first real value goes into {arg2}.
                            For u = 2 To col.Count
                                getArg3 = getString(nzStr(col(u)))
                                If getArg3 <> "" Then
                                    platzhalterErsetzen.platzhalterErsetzenText(getArg3, getArg3, objZeile, Nothing, Nothing, urlencode, True)
                                End If
                                getArg0 = Replace(getArg0,
                                                  "{arg" & u - 1 & "}",
                                                  getArg3, 1, -1, CompareMethod.Text)
                            Next
                            ' Under Option Compare Text this comparison ignores case, so it
                            ' matches "openLink"; for postRequest the substitution runs, but
                            ' nothing is opened.
                            If befehl = "openlink" Then
                                If Not openDokument(getArg0) Then
                                    Exit Function
                                End If
                            End If
' An empty template jumps here, which ends this case with a message but still counts the line as
' successful.
weiter:

                        Case "copyClipboard"
                            getArg0 = getString(nzStr(col(1)))
                            If getArg0 = "" Then
                                aBMsgBox("Für die Funktion '{Info1}' wurde keine Formel angegeben", befehl, "", "", False, MessageBoxImage.None, False)
                                GoTo weiter2
                            End If
                            ' copyClipboard(formula): the formula is evaluated as text, and a
                            ' failed evaluation fails the line before the clipboard is touched.
                            If Not platzhalterErsetzen.evalFeldFormel("=" & getArg0, objZeile, Nothing, dbFeldTyp.typText, neuerTyp, neuerWert, _
                                                      "Makro-Zeile " & zeilenNr, "{", "}") Then
                                Exit Function
                            End If
                            Clipboard.SetText(nzStr(neuerWert))
weiter2:

                        Case Else
                            ' An unknown command is reported but does not fail the line, so the
                            ' macro continues with the next line.
                            aBMsgBox("Ungültiger Makro-Befehl '{Info1}'", befehl, "", "", False, MessageBoxImage.None, False)
                    End Select
                    executeZeile = True
                    Exit Function
                End If
            End If
ungueltig:
            ' Reached by falling through when "(" or the closing ")" is missing, or by the jump
            ' from an unclosed quote.
            aBMsgBox("Ungültige Makro-Zeile '{Info1}'", makroZeile, "", "", False, MessageBoxImage.None, False)
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Function

    ''' <summary>
    ''' Removes exactly one pair of surrounding double quotes and leaves single-quoted or unquoted
    ''' text as it is; a lone quote character gives a length of -1 for Mid, whose exception is
    ''' reported, and the result stays "".
    ''' </summary>
    Private Function getString(str As String) As String
        getString = ""
        Try
            If Left(str, 1) = Chr(34) And Right(str, 1) = Chr(34) Then
                getString = Mid(str, 2, str.Length - 2)
            Else
                getString = str
            End If
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Function

End Class
