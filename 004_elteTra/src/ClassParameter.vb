' Holds an INI-style text in memory as one string and reads and writes single fields in it, split
' into lines by a configurable break (CRLF unless another is given). A section starts with a line
' "[name]" followed by the break, and lines before the first header form the unnamed section,
' addressed as "". All lookups are case-insensitive. getPara and setPara find a field by searching
' for break + name + "=" between the section start and the next break followed by "[". setPara
' rebuilds the string in place, and savePara writes it out.
Option Compare Text

Public Class ClassParameter

    Public actParaString As String
    Private actUmbruchZeichen As String = vbCrLf

    ''' <summary>
    ''' An empty umbruchZeichen keeps CRLF as the break.
    ''' </summary>
    Sub New(ByVal paraString As String, Optional ByVal umbruchZeichen As String = "")
        Try
            actParaString = paraString
            If umbruchZeichen <> "" Then actUmbruchZeichen = umbruchZeichen

        Catch ex As Exception
            showError(ex, 0)
        End Try
    End Sub

    ReadOnly Property getParaString() As String
        Get
            Return actParaString
        End Get
    End Property
    ''' <summary>
    ''' Prüft, ob ein Parameter-Abschnitt existiert
    ''' </summary>
    ''' <param name="abschnitt">Name des Abschnitts (ohne "[]")</param>
    Function existAbschnitt(ByVal abschnitt As String) As Boolean
        Dim flagErg As Boolean = False
        Try
            ' The header counts only when the break follows it, so a header on the last line with
            ' no trailing break is not found.
            flagErg = InStr(actParaString, "[" & abschnitt & "]" & actUmbruchZeichen, CompareMethod.Text) <> 0
        Catch ex As Exception
            showError(ex, 0)
        End Try
        Return flagErg
    End Function

    ''' <summary>
    ''' Gibt eine Liste aller vorhandener Abschnitte zurück
    ''' - den Wert des Abschnittsfelds bilden die Abschnittsnamen selbst (ohne "[]")
    ''' </summary>
    Public Function getAbschnitte(Optional ByVal prefix As String = "") As Microsoft.VisualBasic.Collection
        Dim auflist As New Microsoft.VisualBasic.Collection
        Try

            Dim tmpList As String = actParaString
            ' Splits the text line by line; the last line may lack a trailing break.
            While tmpList <> ""

                Dim pos As Integer = InStr(tmpList, actUmbruchZeichen)
                Dim tmp As String
                If pos = 0 Then
                    tmp = tmpList
                    tmpList = ""
                Else
                    tmp = Left(tmpList, pos - 1)
                    tmpList = Mid(tmpList, pos + actUmbruchZeichen.Length)
                End If

                If tmp.StartsWith("[") Then
                    ' Drops the first and last character, so "[abc]" gives "abc".
                    Dim abschnitt As String = Mid(tmp, 2, Len(tmp) - 2)
                    ' Compared case-insensitively under Option Compare Text; an empty prefix
                    ' matches every section.
                    If Left(abschnitt, Len(prefix)) = prefix Then
                        ' The name is also the key. A second section with the same name makes Add
                        ' throw, which is reported through showError, and the sections collected
                        ' so far are returned.
                        auflist.Add(abschnitt, abschnitt)
                    End If
                End If
            End While
        Catch ex As Exception
            showError(ex, 0)
        End Try
        Return auflist
    End Function

    ''' <summary>
    ''' Lesen eines Parameters
    ''' </summary>
    ''' <param name="abschnitt">Abschnitt ("" bedeutet kein Abschnitt)</param>
    ''' <param name="feld">Feldname</param>
    ''' <param name="typ">Feldtyp</param>
    ''' <param name="standard">Standardwert</param>
    Function getPara(ByVal abschnitt As String, ByVal feld As String, ByVal typ As dbFeldTyp, ByVal standard As Object) As Object
        ' Every early Exit Try below leaves this default as the result.
        getPara = standard

        Try
            Dim data As Object = Nothing

            Dim abschnittbeginn As Integer
            Dim paraString As String = actParaString
            If abschnitt = "" Then
                abschnittbeginn = 1
                ' The leading break lets a field on the first line match the break-prefixed
                ' search. If the text starts with a header, it also puts that header's break at
                ' position 1, so the header bounds the unnamed section.
                paraString = actUmbruchZeichen & paraString
            Else
                ' Points at the "[" of the header, and the searches below start there.
                abschnittbeginn = InStr(actParaString, "[" & abschnitt & "]" & actUmbruchZeichen, CompareMethod.Text)
                If abschnittbeginn = 0 Then Exit Try
            End If

            Dim start As Integer = InStr(abschnittbeginn, paraString, actUmbruchZeichen & feld & "=", CompareMethod.Text)
            If start = 0 Then Exit Try

            ' The first break followed by "[" after the section start is the next section; a field
            ' found beyond it belongs there.
            Dim abschnittende As Integer = InStr(abschnittbeginn, paraString, actUmbruchZeichen & "[", CompareMethod.Text)
            If abschnittende <> 0 And abschnittende < start Then
                Exit Try
            End If

            ' Skips the break, the field name and "=" to reach the first value character. Example:
            ' for "[s]" & vbCrLf & "x=7" & vbCrLf, start is 4 and becomes 4 + 1 + 2 + 1 = 8; the
            ' value runs to the break found at 9, giving "7".
            start += feld.Length + actUmbruchZeichen.Length + 1
            Dim ende As Integer = InStr(start, paraString, actUmbruchZeichen, CompareMethod.Text)
            Dim ergStr As String
            If ende = 0 Then
                ergStr = Mid(paraString, start)
            Else
                ergStr = Mid(paraString, start, ende - start)
            End If

            'wenn Feld ein Text oder Memo ist, Returns decodieren
            Select Case typ
                Case dbFeldTyp.typText, dbFeldTyp.typMemo
                    returnsKodieren(ergStr, True, False)
            End Select

            ' A value that cannot be converted to typ yields the default.
            If Not stringToDataNeutral(ergStr, typ, data) Then Exit Try
            getPara = data

        Catch ex As Exception
            showError(ex, 0)
        End Try
    End Function

    ''' <summary>
    ''' Schreiben eines Parameters
    ''' </summary>
    ''' <param name="abschnitt">Abschnitt ("" bedeutet kein Abschnitt)</param>
    ''' <param name="feld">Feldname</param>
    ''' <param name="typ">Feldtyp</param>
    ''' <param name="obj">zu schreibender Wert</param>
    Function setPara(ByVal abschnitt As String, ByVal feld As String, ByVal typ As dbFeldTyp, ByVal obj As Object) As Boolean
        ' Stays False if any step throws.
        setPara = False
        Try
            Dim abschnittbeginn As Integer
            Dim start As Integer
            Dim ende As Integer

            Dim Data As String = dataToStringNeutral(obj, typ)
            'wenn Feld ein Text oder Memo ist, Returns kodieren
            Select Case typ
                Case dbFeldTyp.typText, dbFeldTyp.typMemo
                    returnsKodieren(Data, False, False)
            End Select

            'Abschnitt suchen
            If abschnitt = "" Then
                abschnittbeginn = 1
            Else
                abschnittbeginn = InStr(actParaString, "[" & abschnitt & "]" & actUmbruchZeichen, CompareMethod.Text)
                ' A missing section is appended at the end, after a break if the text is not
                ' empty, and abschnittbeginn then points at its "[".
                If abschnittbeginn = 0 Then
                    If actParaString <> "" Then
                        actParaString = actParaString & actUmbruchZeichen
                    End If
                    abschnittbeginn = Len(actParaString) + 1
                    actParaString = actParaString & "[" & abschnitt & "]" & actUmbruchZeichen
                End If
            End If

            'Feldanfang suchen
            start = InStr(abschnittbeginn, actParaString, actUmbruchZeichen & feld & "=", CompareMethod.Text)
            ' A field on the first line has no break before it; it belongs to the unnamed section.
            If abschnitt = "" AndAlso Left(actParaString, Len(feld) + 1) = feld & "=" Then start = 1 - actUmbruchZeichen.Length
            ' With CRLF, a first-line match sets start to -1, which the next line turns into 1.
            ' Other matches point at the break and are moved past it to the field name.
            If start <> 0 Then
                start += actUmbruchZeichen.Length
                Dim abschnittende As Integer
                If abschnitt <> "" Then
                    ' The search starts at this header's own "[", so it skips that header and
                    ' finds the next one.
                    abschnittende = InStr(abschnittbeginn, actParaString, actUmbruchZeichen & "[")
                Else
                    ' The unnamed section ends at the first header, which may be the first line.
                    abschnittende = InStr(actUmbruchZeichen & actParaString, actUmbruchZeichen & "[")
                End If
                ' In the unnamed case, the break prefix shifts positions so that the result equals
                ' the original position of the header's "[", which can be compared directly with
                ' start. A field lying past the section end is treated as absent.
                If abschnittende <> 0 And abschnittende < start Then start = 0
            End If

            ' Removes the old line together with its break, so the field is re-inserted at the top
            ' of its section rather than in place.
            If start <> 0 Then
                ende = InStr(start, actParaString, actUmbruchZeichen, CompareMethod.Text)
                If ende = 0 Then
                    actParaString = Left(actParaString, start - 1)
                Else
                    actParaString = Left(actParaString, start - 1) & Mid(actParaString, ende + actUmbruchZeichen.Length)
                End If
            End If

            'Zeile anhaengen
            If abschnitt = "" Then
                ' Fields without a section are inserted before the first header, or appended at
                ' the very end of the text when there is none.
                abschnittbeginn = InStr(actUmbruchZeichen & actParaString, actUmbruchZeichen & "[")
                ' The header position is searched again after the removal, because removing a line
                ' before it shifts it. As with the end search, the break prefix makes the result
                ' the position of the header's "[" in the text itself.
                If abschnittbeginn = 0 Then
                    ' Adds a break if the text does not already end with one, so the new line
                    ' starts a line of its own.
                    If Right(actParaString, actUmbruchZeichen.Length) <> actUmbruchZeichen Then
                        actParaString = actParaString & actUmbruchZeichen
                    End If
                    actParaString = actParaString & feld & "=" & Data & actUmbruchZeichen
                Else
                    actParaString = Left(actParaString, abschnittbeginn - 1) _
                                    & feld & "=" & Data & actUmbruchZeichen _
                                    & Mid(actParaString, abschnittbeginn)
                End If
            Else
                ' Moves past "[", the name, "]" and the break to the first line of the section.
                ' The removed line lay after the header, so the header position found earlier is
                ' still valid. Example: "[s]" & vbCrLf at 1 gives 1 + 1 + 2 + 2 = 6.
                abschnittbeginn += Len(abschnitt) + actUmbruchZeichen.Length + 2
                actParaString = Left(actParaString, abschnittbeginn - 1) _
                                & feld & "=" & Data & actUmbruchZeichen _
                                & Mid(actParaString, abschnittbeginn)
            End If

            setPara = True

        Catch ex As Exception
            showError(ex, 0)
        End Try
    End Function

    Function savePara(ByVal datei As String, ByVal kodieren As Boolean) As Boolean
        Dim flagErg As Boolean = False
        Try
            ' Writes the whole current text through saveText, passing kodieren on and returning
            ' saveText's result.
            flagErg = saveText(datei, actParaString, kodieren)
        Catch ex As Exception
            showError(ex, 0)
        End Try
        Return flagErg
    End Function

End Class
