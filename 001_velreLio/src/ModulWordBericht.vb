' Fills Word reports. Sections whose text starts with "Relationstabelle" mark tables, and
' berichtErzeugen hands each such section to its own ClassWordBericht, which is initialised from
' the section text and then builds the table. Further helpers sum table widths and strip cell-end
' markers.
Option Compare Text

Imports dalteVio
Imports elteTra

Public Module ModulWordBericht

    ''' <summary>
    ''' gruppe starts at 1, so the later members are 2 to 5.
    ''' </summary>
    Public Enum typWordZeile
        gruppe = 1
        gruppenSumme
        gesamtSumme
        leerZeile
        löschZeile
    End Enum

    Public Function isNewBericht(ByVal wordDoku As Word.Document) As Boolean
        Dim erg As Boolean

        erg = False
        Try
            ' Sections are 1-based and scanned backward from Count - 1, so a one-section document
            ' runs no iterations and returns False.
            For n As Integer = wordDoku.Sections.Count - 1 To 1 Step -1
                If CType(wordDoku.Sections(n), Word.Section).Range.Text.StartsWith("Relationstabelle") Then
                    erg = True
                    Exit For
                End If
            Next
        Catch ex As Exception
            showError(ex, 0, "")
        End Try

        Return erg
    End Function

    Public Function berichtErzeugen(ByVal wordDoku As Word.Document, _
                                    ByVal applikation As ClassApplikation, _
                                    ByVal record As ClassObjektRecord, _
                                    ByVal recordAlternativ As ClassObjektRecord) As Boolean
        Dim relationenCollection As New Collection
        Dim section As Word.Section
        Dim text As String
        Dim berichtHelp As ClassWordBericht
        Dim erg As Boolean

        erg = False
        Try
            For n As Integer = wordDoku.Sections.Count - 1 To 1 Step -1
                section = CType(wordDoku.Sections(n), Word.Section)
                text = section.Range.Text
                If text.StartsWith("Relationstabelle") Then
                    berichtHelp = New ClassWordBericht(applikation, record, recordAlternativ)

                    ' A failed init or tabelleErzeugen returns False at once. Sections already
                    ' processed stay changed, and lower-numbered ones are left untouched.
                    If berichtHelp.init(text) Then
                        If Not berichtHelp.tabelleErzeugen(section) Then
                            Exit Function
                        End If
                    Else
                        Exit Function
                    End If
                End If
            Next

            erg = True
        Catch ex As Exception
            showError(ex, 0, "")
        End Try

        Return erg
    End Function

    Public Function getTabellenBreite(ByVal tabelle As Word.Table) As Single
        Dim erg As Single
        Dim spalte As Word.Column

        erg = 0

        Try

            For n As Integer = 1 To tabelle.Columns.Count
                spalte = CType(tabelle.Columns(n), Word.Column)
                ' On an error, the width summed so far is returned.
                erg += spalte.Width
            Next

        Catch ex As Exception
            showError(ex, 0, "")
        End Try

        Return erg
    End Function

    Public Function datenAnpassen(daten As String) As String
        Dim erg As String

        erg = daten
        Try
            ' Word ends cell text with Chr(13) followed by Chr(7). Removing the pair turns "abc" &
            ' Chr(13) & Chr(7) into "abc", while a lone Chr(13) stays.
            daten = Replace(daten, Chr(13) & Chr(7), "")
            erg = daten
        Catch ex As Exception
            showError(ex, 0, "")
        End Try

        Return erg
    End Function
End Module
