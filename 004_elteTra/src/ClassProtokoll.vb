' Keeps the change history of one record of a table and converts it to and from tab-separated
' text. ClassProtokollDatensatz holds a list of saves (date, milliseconds, user, info) and, for
' each bound field name, a list of changes; each change points to one save and carries the field's
' text. The constructor parses the text that getChangeList produces, in which changes refer to
' saves by their 1-based line number. getChangeList renumbers the saves through actIndex so that
' only referenced saves are written. addSave puts new saves at the front and addChange keeps each
' field's changes newest first, which is why the reading methods look at item 1.
Option Compare Text

''' <summary>
''' actIndex is scratch state that getChangeList uses to number the saves it writes. actTempNew is
''' only changed through setTempNew.
''' </summary>
Public Class ClassProtokollSave
    Public actDatum As Date
    Public actMillisekunden As Integer
    Public actIDBenutzer As String
    Public actInfo As String
    Public actIndex As Integer
    Public actTempNew As Boolean = False
End Class

Public Class ClassProtokollChange
    Public actSave As ClassProtokollSave
    Public actText As String
End Class

Public Class ClassProtokollFeld
    Public actGebundenesFeld As String
    ''' <summary>
    ''' Holds ClassProtokollChange items, ordered newest first when filled through addChange.
    ''' </summary>
    Public actÄnderungen As New Collection
    ''' <summary>
    ''' Number of older changes already dropped from the history. It is read from the text, and
    ''' getChangeList writes it out increased by the changes that call leaves out.
    ''' </summary>
    Public actCountDel As Integer

    Public Sub New(ByVal gebundenAn As String)
        actGebundenesFeld = gebundenAn
    End Sub

End Class

Public Class ClassProtokollDatensatz
    Public actTabelle As String
    Public actSaves As New Collection 'As ClassProtokollSave
    Public actFelder As New Collection 'As ClassProtokollFeld

    ''' <summary>
    ''' Written as the first line of the text. The constructor accepts versions 0 up to this value
    ''' and converts the older formats.
    ''' </summary>
    Private Const actProtokollVersion As Integer = 3

    Public Sub New(ByVal tabelle As String, ByVal liste As String)
        Dim lines As System.IO.StringReader
        Dim line As String
        Dim pos As Integer
        Dim part As String

        Dim value As Object

        Try

            actTabelle = tabelle
            ' Layout: a version line; one line per save (date, milliseconds from version 1, user
            ' and info, separated by tabs) up to the first empty line; then one line per field
            ' with its name, the deleted count from version 1, and pairs of save number and
            ' encoded text. An empty liste leaves the history empty.
            If liste = "" Then Exit Sub

            lines = New System.IO.StringReader(liste)
            line = lines.ReadLine

            'Versionsprüfung
            If Not istGanzeZahl(line, True) Then
                aBMsgBox("Ungültiger Protokoll-Eintrag", "", "", "", False, System.Windows.MessageBoxImage.None, False)
                Exit Sub
            End If
            Dim version As Integer = CInt(line)
            If version < 0 Or version > actProtokollVersion Then
                aBMsgBox("Ungültige Protokoll-Version", "", "", "", False, System.Windows.MessageBoxImage.None, False)
                Exit Sub
            End If

            'Umstellung Version 2 => Version 3
            If version < 3 Then
                ' For older versions a lone LF inside a value becomes ¶, while CRLF line ends are
                ' kept. CRLF is swapped for a marker, bare LF is replaced, and the marker is
                ' turned back. The reader is then reopened and the version line read again, so
                ' parsing restarts right after it.
                Dim esc = "</n>"
                liste = Replace(liste, vbCrLf, esc)
                liste = Replace(liste, vbLf, "¶")
                liste = Replace(liste, esc, vbCrLf)
                lines = New System.IO.StringReader(liste)
                line = lines.ReadLine
            End If


            'Datenverarbeitung
            'Protokolleinträge lesen
            Do
                ' The first empty line (or the end of the text) ends the save lines. A save's
                ' position in this loop is the 1-based number that change entries refer to.
                line = lines.ReadLine
                If line = "" Then Exit Do

                Dim actSave As New ClassProtokollSave
                actSave.actIndex = 0
                pos = InStr(line, vbTab)
                ' A save line with too few tabs or an unreadable date ends the whole constructor.
                ' Saves read up to that point are kept, and no field lines are read.
                If pos = 0 Then Exit Sub
                part = Left(line, pos - 1)
                line = Mid(line, pos + 1)
                If Not stringToDataNeutralSystem(part, actSave.actDatum.GetType, value) Then
                    Exit Sub
                End If
                actSave.actDatum = value

                If version >= 1 Then
                    pos = InStr(line, vbTab)
                    If pos = 0 Then Exit Sub
                    part = Left(line, pos - 1)
                    line = Mid(line, pos + 1)
                    ' The string is converted implicitly. Version 0 lines have no milliseconds
                    ' column, so the value stays 0.
                    actSave.actMillisekunden = part
                End If

                pos = InStr(line, vbTab)
                If pos = 0 Then Exit Sub
                part = Left(line, pos - 1)
                line = Mid(line, pos + 1)
                actSave.actIDBenutzer = part

                ' Everything after the user column, tabs included, becomes the info.
                actSave.actInfo = line

                actSaves.Add(actSave)


            Loop


            'Feldinformationen lesen
            Dim feldname As String
            Dim actFeld As ClassProtokollFeld
            Dim actChange As ClassProtokollChange

            ' Field lines run to the end of the text; empty lines and lines without a tab are
            ' skipped. A name that appears twice adds its changes to the same ClassProtokollFeld.
            Do While lines.Peek <> -1
                line = lines.ReadLine
                If line = "" Then Continue Do

                pos = InStr(line, vbTab)
                If pos = 0 Then Continue Do
                feldname = Left(line, pos - 1)
                line = Mid(line, pos + 1)
                If actFelder.Contains(feldname) Then
                    actFeld = actFelder(feldname)
                Else
                    actFeld = New ClassProtokollFeld(feldname)
                    actFelder.Add(actFeld, feldname)
                End If

                If version >= 1 Then
                    pos = InStr(line, vbTab)
                    If pos = 0 Then Continue Do
                    part = Left(line, pos - 1)
                    line = Mid(line, pos + 1)
                    If Not IsNumeric(part) Then
                        Continue Do
                    End If
                    ' A count that is not numeric skips the whole line, including its changes.
                    actFeld.actCountDel = CInt(part)
                End If

                ' Each pass reads one pair of save number and text; before version 2 an extra
                ' column between them is skipped. The last text has no trailing tab, so pos 0
                ' takes the rest of the line. Example: 3, tab, abc, tab, 1, tab, xyz yields abc
                ' for save 3 and xyz for save 1.
                Do While line <> ""


                    actChange = New ClassProtokollChange

                    pos = InStr(line, vbTab)
                    If pos = 0 Then Exit Do
                    part = Left(line, pos - 1)
                    line = Mid(line, pos + 1)
                    If Not IsNumeric(part) Then Exit Do
                    Dim actSaveNr As Integer = CInt(part)
                    ' Item is 1-based over the saves read above. A number outside that range
                    ' throws, and the catch ends the parse.
                    actChange.actSave = CType(actSaves.Item(actSaveNr), ClassProtokollSave)

                    If version < 2 Then
                        pos = InStr(line, vbTab)
                        If pos = 0 Then Exit Do
                        part = Left(line, pos - 1)
                        line = Mid(line, pos + 1)
                    End If

                    pos = InStr(line, vbTab)
                    If pos = 0 Then
                        part = line
                        line = ""
                    Else
                        part = Left(line, pos - 1)
                        line = Mid(line, pos + 1)
                    End If
                    ' Called with True here and with False in getChangeList before writing, so the
                    ' two calls must stay paired.
                    returnsAndTabsKodieren(part, True)
                    actChange.actText = part


                    actFeld.actÄnderungen.Add(actChange)


                Loop


            Loop

        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    Function addSave(ByVal datum As DateTime, ByVal millisekunden As Integer, ByVal IDBenutzer As String, ByVal info As String) As ClassProtokollSave
        Dim actSave As New ClassProtokollSave
        Dim result As ClassProtokollSave = Nothing

        Try
            actSave.actDatum = datum
            actSave.actMillisekunden = millisekunden
            actSave.actIDBenutzer = IDBenutzer
            actSave.actInfo = info

            ' Saves are inserted before item 1, so item 1 is the save added most recently. Using
            ' Before on an empty Collection raises an error, hence the Count test.
            If actSaves.Count = 0 Then
                actSaves.Add(actSave)
            Else
                actSaves.Add(actSave, Nothing, 1)
            End If
            result = actSave

        Catch ex As Exception
            showError(ex, 0, "")
        End Try

        Return result
    End Function

    Sub addChange(ByVal save As ClassProtokollSave, ByVal gebundenAn As String, ByVal text As String, Optional ByVal oldText As String = "")
        Dim actChange As New ClassProtokollChange

        Try
            Dim actFeld As ClassProtokollFeld = findFeld(gebundenAn)
            If actFeld Is Nothing Then
                actFeld = New ClassProtokollFeld(gebundenAn)
                actFelder.Add(actFeld, gebundenAn)
            End If

            ' The first change to a field can record the previous text. A save with a fixed early
            ' date, 0 ms and empty user and info is put at the front of actSaves, and the old text
            ' becomes the field's oldest change.
            If actFeld.actÄnderungen.Count = 0 And oldText <> "" Then
                Dim oldSave As ClassProtokollSave = addSave(#01/01/1900#, 0, "", "")
                Dim oldChange As New ClassProtokollChange
                oldChange.actSave = oldSave
                oldChange.actText = oldText
                actFeld.actÄnderungen.Add(oldChange)
            End If

            actChange = New ClassProtokollChange
            actChange.actSave = save
            actChange.actText = text

            ' Finds where to insert so changes stay newest first by date, then milliseconds. With
            ' changes at 10:00 and 09:00, a 09:30 change stops at the second, i is 2, and it goes
            ' before 09:00. If none is older, i ends at Count+1 and the change is appended; an
            ' equal time goes after existing entries.
            Dim i As Integer = 1
            For Each aktChangeV As ClassProtokollChange In actFeld.actÄnderungen
                If aktChangeV.actSave.actDatum < save.actDatum OrElse (aktChangeV.actSave.actDatum = save.actDatum And aktChangeV.actSave.actMillisekunden < save.actMillisekunden) Then Exit For
                i += 1
            Next

            If i > actFeld.actÄnderungen.Count Then
                actFeld.actÄnderungen.Add(actChange)
            Else
                actFeld.actÄnderungen.Add(actChange, , i)
            End If

        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    Function findFeld(ByVal gebundenAn As String) As ClassProtokollFeld
        Dim actFeld As ClassProtokollFeld = Nothing

        Try

            If gebundenAn = "" Then GoTo exiast
            ' The collection key is the bound name as passed, without lowercasing.
            If Not actFelder.Contains(gebundenAn) Then GoTo exiast
            actFeld = actFelder.Item(gebundenAn)

exiast:
            Return actFeld

        Catch ex As Exception
            showError(ex, 0, "")
        End Try

        Return actFeld
    End Function

    Function getLastText(ByVal gebundenAn As String) As String
        Dim text As String = ""

        Try
            Dim actFeld As ClassProtokollFeld = findFeld(gebundenAn)
            If actFeld Is Nothing Then GoTo exiast
            If actFeld.actÄnderungen.Count = 0 Then GoTo exiast
            ' Item 1 is the newest change, as ordered by addChange or as read from the text.
            text = CType(actFeld.actÄnderungen.Item(1), ClassProtokollChange).actText

exiast:
            Return text

        Catch ex As Exception
            showError(ex, 0, "")
        End Try

        Return text
    End Function

    Function getLastChange(ByVal gebundenAn As String) As Object
        Dim lastChange As Object = Nothing

        Try
            Dim actFeld As ClassProtokollFeld = findFeld(gebundenAn)
            If actFeld Is Nothing Then GoTo exiast
            If actFeld.actÄnderungen.Count = 0 Then GoTo exiast
            ' Returns the save date boxed as Object, or Nothing when the field has no history.
            lastChange = CType(actFeld.actÄnderungen.Item(1), ClassProtokollChange).actSave.actDatum

exiast:
            Return lastChange

        Catch ex As Exception
            showError(ex, 0, "")
        End Try

        Return lastChange
    End Function

    Function getChangeList(ByVal maxHistorie As Integer) As String
        Dim result As String = ""

        Dim strWriter As New System.IO.StringWriter
        Dim actFeld As ClassProtokollFeld
        Dim actChange As ClassProtokollChange
        Dim i As Integer

        Dim result2 As String

        Dim actSave As ClassProtokollSave

        Dim actNr As Integer

        Try

            ' A maxHistorie of 0 or less writes every change. Otherwise only each field's first
            ' maxHistorie changes, the newest, are written.
            strWriter.WriteLine(CStr(actProtokollVersion))

            ' The saves are numbered in three passes: all are reset to 0, every save used by a
            ' change that will be written is marked -1, and the marked saves are numbered 1, 2, …
            ' in collection order. Example: with saves A, B, C and only A and C referenced, they
            ' get 1 and 2, and B is not written.
            For Each actSave In actSaves
                actSave.actIndex = 0
            Next

            For Each actFeld In actFelder
                i = 0
                For Each actChange In actFeld.actÄnderungen
                    actChange.actSave.actIndex = -1
                    i += 1
                    ' This cut matches the writing loop below, so every save number written in a
                    ' field line points to a written save line.
                    If maxHistorie > 0 And i >= maxHistorie Then
                        Exit For
                    End If
                Next
            Next

            actNr = 1
            For Each actSave In actSaves
                If actSave.actIndex <> 0 Then
                    actSave.actIndex = actNr
                    actNr += 1
                End If
            Next

            For Each actSave In actSaves
                If actSave.actIndex <> 0 Then
                    ' Milliseconds are always written because the output is version 3.
                    result2 = dataToStringNeutralSystem(actSave.actDatum) & vbTab & CStr(actSave.actMillisekunden)
                    strWriter.WriteLine(result2 & vbTab & actSave.actIDBenutzer & vbTab & actSave.actInfo)
                End If
            Next

            ' The empty line separates saves from fields; the constructor stops reading saves at
            ' it.
            strWriter.WriteLine()

            For Each actFeld In actFelder
                i = 0
                ' Writes the stored count plus the number of changes cut from the output: 5 changes
                ' with maxHistorie 3 adds 2. The list in memory is not shortened.
                Dim countDel As Integer = actFeld.actCountDel
                If maxHistorie > 0 And actFeld.actÄnderungen.Count > maxHistorie Then
                    countDel += actFeld.actÄnderungen.Count - maxHistorie
                End If
                strWriter.Write(actFeld.actGebundenesFeld & vbTab & CStr(countDel))
                For Each actChange In actFeld.actÄnderungen
                    result2 = actChange.actText
                    returnsAndTabsKodieren(result2, False)
                    strWriter.Write(vbTab & actChange.actSave.actIndex & vbTab & result2)
                    i += 1
                    If maxHistorie > 0 And i >= maxHistorie Then
                        Exit For
                    End If
                Next
                strWriter.WriteLine()
            Next

            result = strWriter.ToString

        Catch ex As Exception
            showError(ex, 0, "")
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Sets the flag on every save, including those loaded from text.
    ''' </summary>
    Sub setTempNew(ByVal flag As Boolean)

        Try

            For Each actSave As ClassProtokollSave In actSaves
                actSave.actTempNew = flag
            Next

        Catch ex As Exception
            showError(ex, 0, "")
        End Try

    End Sub

    ''' <summary>
    ''' Returns the first save whose date compareDatumZeit accepts and whose milliseconds match, or
    ''' Nothing.
    ''' </summary>
    Function findSave(ByVal datum As DateTime, ByVal millisekunden As Integer) As ClassProtokollSave
        Dim result As ClassProtokollSave = Nothing

        Try

            For Each actSave As ClassProtokollSave In actSaves
                If compareDatumZeit(actSave.actDatum, datum) And actSave.actMillisekunden = millisekunden Then
                    result = actSave
                    GoTo exiast
                End If
            Next

exiast:
            Return result

        Catch ex As Exception
            showError(ex, 0, "")
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Picks the greatest date and ignores milliseconds. On a tie the earlier item in the
    ''' collection wins, because the comparison is strict.
    ''' </summary>
    Function getLastSave() As ClassProtokollSave
        Dim result As ClassProtokollSave = Nothing

        Try

            If actSaves.Count = 0 Then GoTo exiast

            result = actSaves.Item(1)

            For Each save As ClassProtokollSave In actSaves
                If save.actDatum > result.actDatum Then
                    result = save
                End If
            Next

exiast:
            Return result

        Catch ex As Exception
            showError(ex, 0, "")
        End Try

        Return result

    End Function

    ''' <summary>
    ''' True only when the newest change's save date is strictly later than abDatum; milliseconds
    ''' are ignored, and a field with no history gives False.
    ''' </summary>
    Function istGeändertAb(ByVal gebundenAn As String, ByVal abDatum As DateTime) As Boolean
        Dim result As Boolean = False

        Try

            Dim feld As ClassProtokollFeld = findFeld(gebundenAn)
            If feld Is Nothing Then GoTo exiast
            If feld.actÄnderungen.Count = 0 Then GoTo exiast
            result = (CType(feld.actÄnderungen.Item(1), ClassProtokollChange).actSave.actDatum > abDatum)

exiast:
            Return result

        Catch ex As Exception
            showError(ex, 0, "")
        End Try

        Return result
    End Function

End Class
