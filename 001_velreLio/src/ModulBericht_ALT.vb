' Renders a record and its related records into a Word result document, driven by an older
' template format in which the first cell of each template table holds parameters such as
' Formular=, Relation=, Objekt-Feld= or NurText. The entry point berichtsDatenEinfügen hands off
' to doBerichtsDatenEinfügen. That method first places the record's own form table through
' insertFormular, then walks every template table: it copies plain-text tables, fills list tables
' one row per related record, or recurses into itself for form-based relations. Placeholders of
' the form {…} are replaced cell by cell by wordZeilePlatzhalterErsetzen. Nearly all Word work
' goes through the application's single Selection and the clipboard (Copy/Paste, Find), so each
' helper moves the cursor and overwrites the clipboard, and callers rely on the document position
' those calls leave behind. Every routine catches its own exceptions, reports them through
' showError and returns False, Nothing or a partial value instead of throwing.
Option Compare Text

Imports dalteVio
Imports elteTra
Imports elteTra.ModulDatentypen
Imports elteTra.ModulDatentypenSystem
Imports Word = Microsoft.Office.Interop.Word
Imports Excel = Microsoft.Office.Interop.Excel
Imports dalteVio.ModulApplikationExt

''' <summary>
''' Mit diesem Modul kann ein Objekt (mit mehreren Relationen) in Word ausgegeben werden
''' </summary>
Public Module ModulBericht_ALT

    ''' <summary>
    ''' Number of table cells that form one logical column (label cell plus value cell);
    ''' leereFelderEinfügen steps through the label cells with it.
    ''' </summary>
    Private Const ZELLEN_PRO_SPALTE As Integer = 2

    ''' <summary>
    ''' One entry of the sums row. actSpaltenOffset counts the non-summable report columns that lie
    ''' between the previous summable column and this one. wordSummenZeileEinfügen merges that many
    ''' cells into a filler cell before it writes the sum.
    ''' </summary>
    Private Class ClassSummenEigenschaft
        Public actEigenschaft As ClassObjektEigenschaft
        Public actSpaltenOffset As Integer
        Public Sub New(ByVal eigenschaft As ClassObjektEigenschaft, ByVal spaltenOffset As Integer)
            Try
                Me.actEigenschaft = eigenschaft
                Me.actSpaltenOffset = spaltenOffset

            Catch ex As Exception
                showError(ex, 0, "")
            End Try
        End Sub

    End Class

    ''' <summary>
    ''' One end of a planned cell merge, in logical coordinates. The column is a logical column,
    ''' later translated with getSpaltenNr. The row is already shifted for the later deletion of
    ''' template row 2, and -1 means "the last row at merge time". wordFormularDynamischFüllen
    ''' always stores these in pairs: start cell, then end cell.
    ''' </summary>
    Private Class ClassMergeCell
        Public actZeilenNr As Integer
        Public actSpaltenNr As Integer
        Public Sub New(ByVal zeilenNr As Integer, ByVal spaltenNr As Integer)
            Try
                Me.actZeilenNr = zeilenNr
                Me.actSpaltenNr = spaltenNr

            Catch ex As Exception
                showError(ex, 0, "")
            End Try
        End Sub

    End Class

    ''' <summary>
    ''' Prüft, ob es sich um eine alte Berichtsvorlage handelt
    ''' </summary>
    ''' <remarks>Berichtsvorlage hat in der Tabelle(n) versteckte Formulare</remarks>
    Public Function istAlteBerichtsVorlage(ByVal wordDoku As Word.Document) As Boolean
        ' A template counts as old as soon as one table's cell (1,1) contains "Formular=" or
        ' "Relation="; the first hit leaves the loop through Exit Try with True. A document
        ' without tables returns False. An exception, for example when Cell(1,1) cannot be
        ' reached, is reported and returns whatever was found up to then.
        Dim text As String
        Dim eig As Word.Cell
        Dim istalt As Boolean = False
        Try
            For Each wordTabelle As Word.Table In wordDoku.Tables
                eig = wordTabelle.Cell(1, 1)
                If eig IsNot Nothing Then
                    ' Line breaks are normalised from CR to CRLF, the same way getZellText does
                    ' it, before the text is searched.
                    text = Replace(eig.Range.Text, vbCr, vbCrLf, , , CompareMethod.Text)
                    If InStr(text, "Formular=", CompareMethod.Text) > 0 OrElse InStr(text, "Relation=", CompareMethod.Text) > 0 Then
                        istalt = True
                        Exit Try
                    End If
                End If
            Next

        Catch ex As Exception
            showError(ex, 0, "")
        End Try

        Return istalt

    End Function

    ''' <summary>
    ''' Public entry point for one record. The empty section name makes the record's definition name
    ''' select the form table. All three flags are True, so plain-text tables, child relations and
    ''' object fields are output, and there is no row number or relation context.
    ''' </summary>
    Public Function berichtsDatenEinfügen(ByVal wordDokuDef As Word.Document, _
                                          ByVal wordDokuErg As Word.Document, _
                                          ByVal platzhalterObj As ClassPlatzhalterErsetzen, _
                                          ByVal zeile As ClassObjektRecord, _
                                          ByVal zeileAlternative As ClassObjektRecord) As Boolean
        Dim blnOK As Boolean = False

        Try
            ' zeileAlternative is only passed on to insertFormular for the top-level form; nested
            ' calls always pass Nothing for it.
            blnOK = doBerichtsDatenEinfügen(wordDokuDef, wordDokuErg, platzhalterObj, "", zeile, zeileAlternative, True, True, True)

        Catch ex As Exception
            showError(ex, 0, "")
        End Try

        Return blnOK

    End Function

    ''' <summary>
    ''' Recursive worker. inklVater decides whether NurText tables are copied and inklSöhne whether
    ''' relation tables are processed. verweisZeilenNr, relationsName, relationsEigenschaft and
    ''' tabelle only reach insertFormular, where they feed the {#} and {Relations-Name} placeholders
    ''' and the choice of form table. The recursive call passes inklVater False, so static text
    ''' tables appear once and are not repeated for every child record.
    ''' </summary>
    Private Function doBerichtsDatenEinfügen(ByVal wordDokuDef As Word.Document, _
                                             ByVal wordDokuErg As Word.Document, _
                                             ByVal platzhalterObj As ClassPlatzhalterErsetzen, _
                                             ByVal abschnitt As String, _
                                             ByVal zeile As ClassObjektRecord, _
                                             ByVal zeileAlternative As ClassObjektRecord, _
                                             ByVal inklVater As Boolean, _
                                             ByVal inklSöhne As Boolean, _
                                             ByVal inklObjektFelder As Boolean, _
                                             Optional ByVal verweisZeilenNr As Integer = 0, _
                                             Optional ByVal relationsName As String = "", _
                                             Optional ByVal relationsEigenschaft As ClassObjektEigenschaft = Nothing, _
                                             Optional ByVal tabelle As Word.Table = Nothing) As Boolean

        Dim blnOK As Boolean = False

        Try
            Dim abschnittBez As String
            Dim objDefinition As ClassObjektDefinition
            Dim eigenschaft As ClassObjektEigenschaft
            Dim feldZeile As ClassObjektRecord
            Dim wordZeile As Word.Row, wordZelle As Word.Cell
            Dim objektinstanz As ClassObjektRecordset
            Dim wordTabelle As Word.Table, wordTabelleRes As Word.Table
            Dim relation As ClassRelation
            Dim objektZeile As ClassObjektRecord, i1 As Integer

            Dim zeilenNr As Integer

            Dim startZeilenNr As Integer, endeZeilenNr As Integer
            Dim wert As String, accessVis As String, sql As String
            Dim minKopien As Integer
            Dim seitenNr As Integer
            Dim selection As Word.Selection


            Dim apl As ClassApplikation = platzhalterObj.actApplikation

            objDefinition = zeile.actDefinition

            ' With no explicit section, the definition's display name is the name insertFormular
            ' looks for when it chooses the form table.
            If abschnitt = "" Then
                abschnittBez = objDefinition.actBezeichnung
            Else
                abschnittBez = abschnitt
            End If

            ' The record's own form comes first. If no matching form table exists, insertFormular
            ' returns False, which aborts the whole call, so none of this record's relations or
            ' object fields are output either.
            If Not insertFormular(wordDokuDef, wordDokuErg, platzhalterObj, abschnittBez, zeile, zeileAlternative, verweisZeilenNr, relationsName, relationsEigenschaft, tabelle) Then
                Exit Try
            End If

            ' Every template table is classified again by the parameters in its first cell. A
            ' table carrying only Formular= matches none of the branches below and is skipped
            ' here, because insertFormular has already placed it.
            For Each wordTabelle In wordDokuDef.Tables

                wordZeile = wordTabelle.Rows.First
                Dim para As ClassParameter = getWordPara(wordZeile.Cells.Item(1))
                Dim nurText As String = nzStr(para.getPara("", "NurText", dbFeldTyp.typText, ""))
                Dim formular As String = nzStr(para.getPara("", "Formular", dbFeldTyp.typText, ""))
                Dim objektfeld As String = nzStr(para.getPara("", "Objekt-Feld", dbFeldTyp.typText, ""))
                Dim relationName As String = nzStr(para.getPara("", "Relation", dbFeldTyp.typText, ""))
                ' The flag comparisons use "=" under Option Compare Text, so "ja", "Ja" and "JA"
                ' all switch a flag on; the same holds for nurText = "Ja" below.
                Dim ueberschriftWiederholen As Boolean = (nzStr(para.getPara("", "Überschrift wiederholen", dbFeldTyp.typText, "")) = "ja") ' Seiten-Umbruch nach jedem Datensatz
                Dim kopfWiederholen As Boolean = (nzStr(para.getPara("", "Kopf wiederholen", dbFeldTyp.typText, "")) = "ja") ' Kopfzeile bei jeder Seite
                Dim keinKopf As Boolean = (nzStr(para.getPara("", "keinKopf", dbFeldTyp.typText, "")) = "ja") ' kein Kopf egal welcher Verweis
                Dim keinFuss As Boolean = (nzStr(para.getPara("", "keinFuss", dbFeldTyp.typText, "")) = "ja") ' Fiktiver Fuss bei Verwendung von Kopf wiederholen
                Dim seitenUmbruch As Boolean = (nzStr(para.getPara("", "Neue Seite", dbFeldTyp.typText, "")) = "ja") ' Seiten-Umbruch vor jedem Formular / Relation / Objekt-Feld
                If nurText = "Ja" Then
                    If inklVater Then
                        ' Only at the top level, so a NurText table appears once per report and
                        ' not once per child record.
                        wordTabelleRes = tabelleKopieren(wordTabelle, wordDokuErg)
                    End If

                ElseIf relationName <> "" Then

                    ' Each relation returned for this table gets its own freshly copied result
                    ' table, or its own series of recursive forms.
                    Dim relListe As Collection = getRelationen(para, objDefinition)
                    For Each relation In relListe

                        ' Reset per relation so that the row deletion and header repetition
                        ' further down only touch a table created for this relation.
                        wordTabelleRes = Nothing

                        ' Relations without a relation property are skipped, and so are all
                        ' relations when the caller passed inklSöhne False (the nested form calls
                        ' pass True).
                        If Not relation.actRelationsEigenschaft Is Nothing And inklSöhne Then

                            'wenn es einen Formular-Namen gibt, wird keine neue Tabelle eingesetzt, sondern die alte erweitert!!!!!!!!!!!

                            'Objektinstanz laden und Felder einsetzen:
                            If apl.getRechtÖffnen(relation.actRelationsDefinition) Then

                                ' Loads the child records for the parent's ID, with the relation's
                                ' sorting and extra selection applied (see
                                ' getRelationsObjektinstanz).
                                objektinstanz = getRelationsObjektinstanz(apl, relation, zeile.actIDInstanz) 'begründen als der IDKey in der With-Bedingung -> siehe Accessmodul
                                ' Nothing means the load failed, and the whole call ends with
                                ' False. An empty but valid recordset only skips this relation,
                                ' because everything below requires Count > 0.
                                If objektinstanz Is Nothing Then
                                    Exit Try
                                End If


                                'Formular für Sohn-Relation kopieren und füllen:

                                If objektinstanz.Count > 0 Then

                                    ' Without Formular= the table is a list: it is copied once and
                                    ' gets one row per record. With Formular=, every record gets a
                                    ' complete form of its own through recursion.
                                    If formular = "" Then
                                        If seitenUmbruch Then
                                            umbruchEinfügen(wordDokuErg, Word.WdBreakType.wdPageBreak)
                                        End If
                                        wordTabelleRes = tabelleKopieren(wordTabelle, wordDokuErg)

                                        ' List mode runs backwards, from Count down to 1 with step
                                        ' -1, because every new row is pasted directly below the
                                        ' template row and pushes earlier copies down. With 3
                                        ' records, record 3 lands at i1+1, then record 2 at i1+1
                                        ' pushes it to i1+2, then record 1, giving the order 1, 2,
                                        ' 3.
                                        startZeilenNr = objektinstanz.Count
                                        endeZeilenNr = 1
                                        minKopien = -1
                                        ' tabelleKopieren has already removed the parameter row,
                                        ' so row 1 of the result is the header. It is filled from
                                        ' the parent record and receives the relation property's
                                        ' display name as relation name.
                                        If Not keinKopf Then
                                            wordZeile = wordTabelleRes.Rows.Item(1)
                                            wordZeilePlatzhalterErsetzen(wordZeile, platzhalterObj, zeile, para, , , relation.actRelationsEigenschaft.actBezeichnung)

                                        End If
                                        ' "Daten=dynamisch" builds the columns from the child
                                        ' definition instead of fixed template placeholders. The
                                        ' relation's link field actRelationNachFeld is left out of
                                        ' the generated columns.
                                        If nzStr(para.getPara("", "Daten", dbFeldTyp.typText, Nothing)) = "dynamisch" Then

                                            Dim ohneFelder As New Collection
                                            ' The field name serves as both item and key, so
                                            ' getListeEigenschaftenBericht can iterate the keys
                                            ' and remove exactly that field.
                                            ohneFelder.Add(relation.actRelationsEigenschaft.actRelationNachFeld, relation.actRelationsEigenschaft.actRelationNachFeld)

                                            If keinKopf Then
                                                ' Without a header, a dummy row is put in front so
                                                ' that the column-title row and the placeholder row
                                                ' sit at rows 2 and 3, where
                                                ' wordTabelleDynamischFüllen expects them; row 211
                                                ' removes it again.
                                                wordZeileEinfügen(wordTabelleRes, 1, False, False)
                                            End If
                                            wordTabelleDynamischFüllen(wordTabelleRes, relation.actRelationsDefinition, relation.actRelationsEigenschaft.getUnterObjektDefinition(Nothing).actIsGroup, relation.actRelationsEigenschaft.actRelationShowAbleitungsInfo, ohneFelder)
                                            If keinKopf Then
                                                wordTabelleRes.Rows.Item(1).Delete()
                                            End If

                                        End If
                                    Else
                                        ' Form mode runs forwards, because each recursive call
                                        ' appends its form at the end of the result document, so
                                        ' appending in ascending order keeps the record order.
                                        startZeilenNr = 1
                                        endeZeilenNr = objektinstanz.Count
                                        minKopien = 1
                                    End If


                                    ' i1 is the index of the template data row in the result
                                    ' table: row 2 without a header, row 3 with one, since the
                                    ' header takes row 1 and the column titles row 2.
                                    If keinKopf Then
                                        i1 = 2
                                    Else
                                        i1 = 3
                                    End If
                                    ' i runs from Count down to 1 in list mode and from 1 up to
                                    ' Count in form mode. It is both the recordset index and the
                                    ' 1-based row number shown by the {#} placeholder.
                                    For i = startZeilenNr To endeZeilenNr Step minKopien

                                        objektZeile = objektinstanz.getRecord(i)
                                        If formular = "" Then
                                            ' The template row is copied below itself and only the
                                            ' copy is filled, so the untouched template stays at
                                            ' i1 until row 263 deletes it.
                                            wordZeile = wordZeileKopieren(wordTabelleRes, i1)
                                            If Not wordZeilePlatzhalterErsetzen(wordZeile, platzhalterObj, objektZeile, para, , i) Then
                                                Exit Try
                                            End If
                                        Else
                                            If seitenUmbruch Then
                                                umbruchEinfügen(wordDokuErg, Word.WdBreakType.wdPageBreak)
                                            End If
                                            ' Recursion for one child record. There is no
                                            ' alternative record, inklVater is False, i is the row
                                            ' number, and the relation name and property are
                                            ' passed along. The current template table is passed
                                            ' as the form source, so insertFormular skips its
                                            ' table search.
                                            If Not doBerichtsDatenEinfügen(wordDokuDef, wordDokuErg, platzhalterObj, "", objektZeile, Nothing, False, True, True, i, relation.actName, relation.actRelationsEigenschaft, wordTabelle) Then
                                                Exit Try
                                            End If
                                        End If

                                    Next


                                    ' The footer is the result table's last row after all copies
                                    ' were inserted; it only exists in list mode and unless
                                    ' keinFuss is set.
                                    If formular = "" And Not keinFuss Then
                                        wordZeile = wordTabelleRes.Rows.Last
                                        If nzStr(para.getPara("", "Daten", dbFeldTyp.typText, Nothing)) = "dynamisch" Then
                                            Dim ohneFelder As New Collection
                                            ohneFelder.Add(relation.actRelationsEigenschaft.actRelationNachFeld, relation.actRelationsEigenschaft.actRelationNachFeld)
                                            ' In dynamic mode the footer is rebuilt as a generated
                                            ' sums row, without the link field, matching the
                                            ' generated data columns.
                                            wordSummenZeileEinfügen(wordZeile, objektinstanz, relation.actRelationsEigenschaft.getUnterObjektDefinition(Nothing).actIsGroup, relation.actRelationsEigenschaft.actRelationShowAbleitungsInfo, ohneFelder)
                                        Else
                                            ' A static footer is filled without a record but with
                                            ' the recordset, which is what {Summe(…)} placeholders
                                            ' need (see wordZeilePlatzhalterErsetzen).
                                            wordZeilePlatzhalterErsetzen(wordZeile, platzhalterObj, Nothing, para, objektinstanz)
                                        End If
                                    End If

                                End If
                            End If

                            ' After all rows were produced, the unfilled template row at i1 is
                            ' removed. When the recordset was empty, no table was copied, so
                            ' nothing is deleted.
                            If Not wordTabelleRes Is Nothing And formular = "" Then
                                wordZeile = wordTabelleRes.Rows.Item(i1)
                                wordZeile.Delete()
                                wordZeile = Nothing

                                ' Repeats the header and/or column-title row at page changes.
                                ' These rows are copied to the clipboard, then every row from 3
                                ' onward is checked: when a row ends on a later page than the
                                ' previous row, a next-page section break is inserted before it
                                ' and the copied rows are pasted there.
                                If ueberschriftWiederholen Or kopfWiederholen Then
                                    'funktioniert wegen Tabelle beim Umbruch nur, wenn selektiert:

                                    If kopfWiederholen Then

                                        'die Kopfzeile kopieren
                                        wordZeile = wordTabelleRes.Rows.Item(1)
                                        wordZeile.Select()
                                    End If

                                    ' With only ueberschriftWiederholen set, the title row 2 alone
                                    ' is selected. With both flags set, the selection on row 1 is
                                    ' extended down by one line so that it covers rows 1 and 2.
                                    If ueberschriftWiederholen Then
                                        If wordZeile Is Nothing Then
                                            wordZeile = wordTabelleRes.Rows.Item(2)
                                            wordZeile.Select()
                                        Else
                                            wordZeile.Application.Selection.MoveDown(Word.WdUnits.wdLine, 1, Word.WdMovementType.wdExtend)
                                        End If
                                    End If


                                    With wordZeile.Application.Selection

                                        ' The clipboard now holds the rows that will be repeated.
                                        ' Nothing below copies anything else until the loop ends,
                                        ' so every Paste inserts these rows.
                                        .Copy()

                                        'Seitenzahl des letzten Datensatzes merken:
                                        seitenNr = nzInt(.Information(Word.WdInformation.wdActiveEndPageNumber))

                                        ' The check starts at row 3. The page of the selection's
                                        ' end, taken just before, is the reference for the first
                                        ' comparison.
                                        wordZeile = wordTabelleRes.Rows.Item(3)
                                        Do

                                            wordZeile.Select()
                                            selection = wordZeile.Application.Selection

                                            ' wdActiveEndPageNumber gives the page on which the
                                            ' selected row ends. A larger number than for the
                                            ' previous row means this row starts a new page.
                                            If nzInt(selection.Information(Word.WdInformation.wdActiveEndPageNumber)) > seitenNr Then
                                                'Umbruch vor den neuen Datensatz einfügen :
                                                selection.InsertBreak(Word.WdBreakType.wdSectionBreakNextPage)
                                                wordZeile.Select()
                                                selection = wordZeile.Application.Selection
                                                ' The row is reselected after the break and the
                                                ' copied header rows are pasted at its position, so
                                                ' they stand at the top of the new page section.
                                                selection.Paste()

                                            End If

                                            'Seitenzahl des letzten Datensatzes merken:
                                            seitenNr = nzInt(selection.Information(Word.WdInformation.wdActiveEndPageNumber))

                                            ' Row.Next is Nothing at the table's last row, which
                                            ' is the only way out of this loop.
                                            If wordZeile.Next Is Nothing Then
                                                Exit Do
                                            Else
                                                wordZeile = wordZeile.Next
                                            End If

                                        Loop

                                    End With

                                End If


                            End If

                        End If

                    Next

                ElseIf objektfeld <> "" Then
                    ' Object-field tables: the field is looked up by its placeholder text. When
                    ' the property or its record is missing, the table is silently left out.
                    eigenschaft = objDefinition.findEigenschaftPlatzhalter(objektfeld)
                    If Not eigenschaft Is Nothing Then
                        ' The record obtained for the field is output with its own form; the field
                        ' name is passed as the name, which getFormularTabelle matches against
                        ' Objekt-Feld=.
                        feldZeile = zeile.getObjektZeile(eigenschaft, True, True, False, ModulObjTypConst.deleteAuswahl.nurAktive)
                        If Not feldZeile Is Nothing Then
                            If Not insertFormular(wordDokuDef, wordDokuErg, platzhalterObj, objektfeld, feldZeile, Nothing) Then
                                Exit Try
                            End If
                        End If
                    End If
                End If

            Next


            ' Fields in the whole result document are updated at the end of every call, nested
            ' calls included.
            wordDokuErg.Fields.Update()

            blnOK = True

        Catch ex As Exception
            showError(ex, 0, "")

        End Try

        Return blnOK

    End Function

    ''' <summary>
    ''' Replaces the footer row of a dynamic list with a sums row. The footer is deleted, a copy of
    ''' row 3 takes its index so that it has the same cell split as the data rows, and its content
    ''' is cleared. Then each summable column gets its total, right-aligned and bold, and cells that
    ''' hold no sum are merged into filler cells.
    ''' </summary>
    Private Sub wordSummenZeileEinfügen(ByVal wordZeile As Word.Row, _
                                        ByVal objektInstanz As ClassObjektRecordset, _
                                        ByVal inklObjektTyp As Boolean, _
                                        ByVal inklAbleitungsInfo As Boolean, _
                                        ByVal ohneFelder As Collection)

        Try
            Dim i1, i2 As Integer
            Dim wordTabelle As Word.Table
            Dim seSummen As Collection
            Dim objinstanzSumme As ClassObjektRecordset
            Dim sumEig As ClassSummenEigenschaft
            Dim selection As Word.Selection


            ' The index is taken before deletion, so the copy returned by wordZeileKopieren lands
            ' exactly where the footer was.
            i1 = wordZeile.Index
            wordTabelle = wordZeile.Parent

            selection = wordZeile.Application.Selection

            wordZeile.Delete()
            wordZeile = wordZeileKopieren(wordTabelle, 3, i1)
            wordZeile.Select()
            wordZeile.Application.Selection.Delete(Word.WdUnits.wdCharacter, 1)

            ' i1 is the next unused cell. Every merge renumbers the cells to its right, which is
            ' why the sum cell is always i1 + 1 after a merge and not i1 + offset.
            i1 = 1
            seSummen = getSummenEigenschaften(getListeEigenschaftenBericht(objektInstanz.actDef, inklObjektTyp, inklAbleitungsInfo, ohneFelder))

            If seSummen.Count > 0 Then
                For Each sumEig In seSummen
                    i2 = i1
                    If sumEig.actSpaltenOffset > 0 Then
                        i2 += 1
                        ' Worked example with the columns Name, Datum, Menge (summable), Preis
                        ' (summable), Notiz. Menge has offset 2: cells 1 and 2 are merged, Menge's
                        ' cell becomes cell 2 and receives the sum, and i1 becomes 3. Preis has
                        ' offset 0, so its sum goes into cell 3 and i1 becomes 4. With 4 cells
                        ' left, 4 < 4 is False and the Notiz cell stays empty.
                        wordZeile.Cells.Item(i1).Merge(wordZeile.Cells.Item(i1 + sumEig.actSpaltenOffset - 1))
                    End If
                    ' Selection is used to format the cell after its text is written; the
                    ' selection variable refers to the same application Selection that Select()
                    ' moves.
                    wordZeile.Cells.Item(i2).Range.Text = summeAlsTextBestimmen(objektInstanz, sumEig.actEigenschaft)

                    wordZeile.Cells.Item(i2).Select()
                    selection.ParagraphFormat.Alignment = Word.WdParagraphAlignment.wdAlignParagraphRight
                    selection.Font.Bold = True


                    i1 = i2 + 1
                Next

                ' Cells after the last sum are merged into one trailing filler cell, but only when
                ' more than one cell remains.
                If i1 < wordZeile.Cells.Count Then
                    wordZeile.Cells.Item(i1).Merge(wordZeile.Cells.Item(wordZeile.Cells.Count))
                End If
            End If

        Catch ex As Exception
            showError(ex, 0, "")
        End Try

    End Sub

    ''' <summary>
    ''' Adds up the property's value over all records with nzDbl and formats the total with the
    ''' property's user data type. An empty recordset gives the formatted value of 0.
    ''' </summary>
    Private Function summeAlsTextBestimmen(ByVal objektinstanz As ClassObjektRecordset, ByVal eigenschaft As ClassObjektEigenschaft) As String
        Dim text As String = ""

        Try
            Dim i1 As Integer
            Dim wertDouble As Double = 0
            Dim objektSumme As ClassObjektRecord

            For i1 = 1 To objektinstanz.Count
                objektSumme = objektinstanz.getRecord(i1)
                wertDouble += nzDbl(objektSumme.getValue(eigenschaft))
            Next

            text = dataToString(wertDouble, eigenschaft.actDatentypUser, True, False)

        Catch ex As Exception
            showError(ex, 0, "")

        End Try

        Return text
    End Function


    ''' <summary>
    ''' kopiert ein Formular einer Bericht-Vorlage und trägt die Werte in das Ergebnis-Dokument ein
    ''' </summary>
    Private Function insertFormular(ByVal wordDokuDef As Word.Document, _
                                    ByVal wordDokuErg As Word.Document, _
                                    ByVal platzhalterObj As ClassPlatzhalterErsetzen, _
                                    ByVal bezeichnung As String, _
                                    ByVal zeile As ClassObjektRecord, _
                                    ByVal zeileAlternative As ClassObjektRecord, _
                                    Optional ByVal zeilenNr As Integer = 0, _
                                    Optional ByVal relationsName As String = "", _
                                    Optional ByVal relationsEigenschaft As ClassObjektEigenschaft = Nothing, _
                                    Optional ByVal quellTabelle As Word.Table = Nothing) As Boolean

        Dim blnOK As Boolean = False

        Try


            ' The recursive relation path supplies its template table directly. Otherwise the
            ' table is searched by name, and a missing table returns False, which stops the
            ' caller.
            If quellTabelle Is Nothing Then
                quellTabelle = getFormularTabelle(wordDokuDef, zeile.actDefinition, bezeichnung, relationsEigenschaft)
                If quellTabelle Is Nothing Then
                    Exit Try
                End If
            End If

            Dim eingabeTabelle As Word.Table
            Dim para As ClassParameter = getWordPara(quellTabelle.Cell(1, 1))
            ' "sichtbar" defaults to "ja". A hidden form produces no output but still returns
            ' True, so the caller goes on with relations and object fields.
            If nzStr(para.getPara("", "sichtbar", dbFeldTyp.typText, "ja")) = "ja" Then

                'Formular kopieren:
                eingabeTabelle = tabelleKopieren(quellTabelle, wordDokuErg)

                ' Dynamic forms have their field grid generated. Static forms get their
                ' placeholders replaced row by row, and the first failing row stops with False.
                If nzStr(para.getPara("", "Daten", dbFeldTyp.typText, Nothing)) = "dynamisch" Then
                    If Not wordFormularDynamischFüllen(eingabeTabelle, zeile, para, platzhalterObj, relationsName) Then
                        Exit Try
                    End If
                Else
                    ' Every row receives the same record, row number and relation name, so {#}
                    ' shows the record's position within its relation in any row of the form.
                    For Each zeilewordFormular As Word.Row In eingabeTabelle.Rows
                        If Not wordZeilePlatzhalterErsetzen(zeilewordFormular, platzhalterObj, zeile, para, , zeilenNr, relationsName) Then
                            Exit Try
                        End If
                    Next

                End If

            End If

            blnOK = True

        Catch ex As Exception
            showError(ex, 0, "")
        End Try

        Return blnOK

    End Function

    ''' <summary>
    ''' kopiert eine Zeile
    ''' </summary>
    ''' <param name="wordTabelle"></param>
    ''' <param name="kopieZeilenNr"></param>
    ''' <param name="zielZeilenNr"></param>
    Private Function wordZeileKopieren(ByVal wordTabelle As Word.Table, ByVal kopieZeilenNr As Integer, _
                                       Optional ByVal zielZeilenNr As Integer = 0) As Word.Row

        Dim wordZeile As Word.Row = Nothing

        Try
            Dim selection As Word.Selection

            ' Without a target, the copy goes directly below the source row.
            If zielZeilenNr = 0 Then
                zielZeilenNr = kopieZeilenNr + 1
            End If


            ' The source row is copied through the clipboard, which replaces whatever the
            ' clipboard held before.
            wordZeile = wordTabelle.Rows.Item(kopieZeilenNr)

            wordZeile.Select()

            selection = wordZeile.Application.Selection
            selection.Copy()

            ' The row before the target is selected, the selection is collapsed to its end and the
            ' clipboard is pasted there, so the pasted row becomes row zielZeilenNr. The target
            ' must be at least 2 and the row above it must exist; a target of Rows.Count + 1
            ' appends at the end, as wordFormularDynamischFüllen does.
            wordTabelle.Rows.Item(zielZeilenNr - 1).Select()
            selection.Start = selection.End
            selection.Paste()

            ' The row object is fetched again after pasting because the table's rows have been
            ' renumbered. On an exception the return value is Nothing or the source row, depending
            ' on where it failed.
            wordZeile = wordTabelle.Rows.Item(zielZeilenNr)

        Catch ex As Exception
            showError(ex, 0, "")
        End Try

        Return wordZeile

    End Function

    ''' <summary>
    ''' Inserts one row below or above row zeilenNr through the Selection. When formatierungLöschen
    ''' is set, the row at zeilenNr + offset loses bold text, shading and alignment.
    ''' </summary>
    Private Sub wordZeileEinfügen(ByVal wordTabelle As Word.Table, ByVal zeilenNr As Integer, ByVal unterhalb As Boolean, ByVal formatierungLöschen As Boolean)
        Dim selection As Word.Selection
        Dim wordZeile As Word.Row
        Dim offset As Integer

        Try
            wordZeile = wordTabelle.Rows.Item(zeilenNr)
            wordZeile.Select()

            selection = wordZeile.Application.Selection

            If unterhalb Then
                selection.InsertRowsBelow(1)
                offset = 1
            Else
                selection.InsertRowsAbove(1)
                offset = -1
            End If

            If formatierungLöschen Then
                wordZeile = wordTabelle.Rows.Item(zeilenNr + offset)
                wordZeile.Select()
                wordZeile.Range.Font.Bold = 0
                wordZeile.Shading.Texture = Word.WdTextureIndex.wdTextureNone
                wordZeile.Shading.ForegroundPatternColor = Word.WdColor.wdColorAutomatic
                wordZeile.Shading.BackgroundPatternColor = Word.WdColor.wdColorAutomatic
                wordZeile.Range.ParagraphFormat.Alignment = Word.WdParagraphAlignment.wdAlignParagraphLeft
            End If


        Catch ex As Exception
            showError(ex, 0, "")
        End Try

    End Sub

    ''' <summary>
    ''' Copies cell texts by column index, each passed through ModulWordBericht.datenAnpassen. The
    ''' target row needs a cell for every column index found in the source row, otherwise an
    ''' exception ends the copy with False.
    ''' </summary>
    Private Function wordZellenInhaltKopieren(ByVal quellZeile As Word.Row, ByVal zielZeile As Word.Row) As Boolean
        Dim blnOK As Boolean = False

        Try
            Dim wert As String

            For Each quellZelle As Word.Cell In quellZeile.Cells

                wert = ModulWordBericht.datenAnpassen(quellZelle.Range.Text)
                zielZeile.Cells.Item(quellZelle.ColumnIndex).Range.Text = wert
            Next
            blnOK = True

        Catch ex As Exception
            showError(ex, 0, "")

        End Try

        Return blnOK
    End Function


    ''' <summary>
    ''' Replaces every {…} placeholder in the row's cells. The placeholder kinds are: {#} for the
    ''' row number, {Summe(…)} for totals over the recordset or a table column, {Relations-Name},
    ''' {Objekt-Name}, and all other names, which go to wordPlatzhalterSetzen. Search happens with
    ''' Word's Find on the shared Selection, so each hit is selected and then overwritten.
    ''' </summary>
    Private Function wordZeilePlatzhalterErsetzen(ByVal wordZeile As Word.Row, _
                                                  ByVal platzhalterObj As dalteVio.ClassPlatzhalterErsetzen, _
                                                  ByVal zeile As dalteVio.ClassObjektRecord, _
                                                  ByVal para As ClassParameter, _
                                                  Optional ByVal objektinstanz As dalteVio.ClassObjektRecordset = Nothing, _
                                                  Optional ByVal zeilenNr As Integer = 0, _
                                                  Optional ByVal relationsName As String = "") As Boolean


        Dim blnOK As Boolean = False
        Dim zelle As Word.Cell
        Dim summenZelle As Word.Cell
        Dim wordTabelle As Word.Table
        Dim wordZeileSumme As Word.Row
        Dim spalte As Integer
        Dim x As Integer, y As Integer
        Dim wert As String
        Dim eigenschaft As ClassObjektEigenschaft
        Dim formel As String
        Dim wertDouble As Double
        Dim anzahl As Integer
        Dim bookMark As Word.Bookmark
        Dim bookMarkListe As New Collection
        Dim bookMarkName As String
        Dim StartPos As Integer, EndPos As Integer
        Dim selection As Word.Selection
        Dim datentyp As dbFeldTyp

        Try

            selection = wordZeile.Application.Selection

            With selection.Find
                .ClearFormatting()
                ' With wildcards, "\{*\}" matches a literal opening brace, the shortest run of
                ' characters and the closing brace, so each {…} is found on its own.
                .Text = "\{*\}"
                .Replacement.Text = ""

                .Forward = True
                ' wdFindContinue lets the search run past the cell and wrap. Leaving the cell is
                ' caught by the range check below, which is what ends the search for that cell.
                .Wrap = Word.WdFindWrap.wdFindContinue
                .Format = False
                .MatchCase = False
                .MatchWholeWord = False
                .MatchWildcards = True
                .MatchSoundsLike = False
                .MatchAllWordForms = False
            End With



            ' datentyp is reset per cell, so a type taken from a column definition does not carry
            ' over into the next cell.
            For Each zelle In wordZeile.Cells


                datentyp = dbFeldTyp.typUnbekannt

                'Cursor an Zellenbeginn stellen, um gleich den Bookmark in dieser Zelle durch den Suchbegriff zu finden:
                zelle.Select()
                ' Selecting the cell puts the search start at the cell's beginning, so
                ' Find.Execute first finds the placeholders of this cell.
                StartPos = selection.Start
                EndPos = selection.End - 1

                Do While selection.Find.Execute

                    ' A hit outside the current cell, which can happen with merged cells or after
                    ' the search wrapped, ends the work on this cell and moves on to the next one.
                    If Not selection.Cells.Item(1).Range.InRange(zelle.Range) Then
                        Continue For 'wenn Zellen verbunden sind, kann der Cursor in die falsche Zelle fahren
                    End If

                    ' Strips the braces: "{Menge}" gives "Menge".
                    wert = Mid(selection.Text, 2, Len(selection.Text) - 2)

                    ' Replacing selection.Text removes bookmarks lying inside the placeholder, so
                    ' their names are kept here and added again around the replacement text at row
                    ' 765.
                    bookMarkListe.Clear()
                    For Each bookMark In selection.Bookmarks
                        bookMarkListe.Add(bookMark.Name)
                    Next

                    ' {#} shows the 1-based record number passed in by the caller; 0, meaning no
                    ' list context, leaves it empty.
                    If wert = "#" Then
                        'Modulzeilen-Nummer
                        If zeilenNr > 0 Then
                            selection.Text = nzStr(zeilenNr)
                        Else
                            selection.Text = ""
                        End If

                    ElseIf wert.StartsWith("Summe(") Then
                        If Not objektinstanz Is Nothing Then

                            ' Extracts the argument between "Summe(" and the first ")". For
                            ' "Summe(Spalte:Betrag)": the start is 1 + 6 = 7 and the length is 20
                            ' - 7 = 13, giving "Spalte:Betrag". This only holds while "Summe("
                            ' stands at position 1, which the StartsWith test above ensures.
                            formel = Mid(wert, InStr(wert, "Summe(", CompareMethod.Text) + 6, InStr(wert, ")", CompareMethod.Text) - 7)

                            ' "Spalte:Name" sums the visible cells of a table column instead of
                            ' record values, so it also works for columns filled by placeholders.
                            If formel.StartsWith("Spalte:") Then

                                formel = Mid(formel, InStr(formel, "Spalte:", CompareMethod.Text) + 7)

                                wordTabelle = wordZeile.Parent

                                ' x is the column-title row and y the first data row. With a
                                ' header, row 1 is the header, row 2 the titles, row 3 the
                                ' template row still present, and data begins at row 4. With
                                ' keinKopf everything moves up by one.
                                spalte = 0
                                wertDouble = 0
                                'von Zeile 1 bis vorletzte ermitteln bis die Formelzelle gefunden wird
                                'kalt mitlaufen lassen, ob die Zeile unserer Modulzeile entspricht

                                If nzStr(para.getPara("", "keinKopf", dbFeldTyp.typText, Nothing)) = "ja" Then
                                    x = 1
                                    y = 3
                                Else
                                    x = 2
                                    y = 4
                                End If
                                wordZeileSumme = wordTabelle.Rows.Item(x)

                                ' The column is found by the first title cell whose text starts
                                ' with the name. StartsWith is a .NET method, so Option Compare
                                ' Text does not apply and case must match; a prefix test is used
                                ' because cell text ends with the end-of-cell marker.
                                For i = 1 To wordZeileSumme.Cells.Count
                                    summenZelle = wordZeileSumme.Cells.Item(i)
                                    If summenZelle.Range.Text.StartsWith(formel) Then
                                        spalte = i
                                        Exit For
                                    End If
                                Next

                                ' No matching title leaves the total at 0, which is still written
                                ' out.
                                If spalte > 0 Then
                                    ' Sums from the first data row up to the second-to-last row,
                                    ' because the last row is the footer that holds this
                                    ' placeholder. Cells that are not numeric after datenAnpassen,
                                    ' such as the template row's placeholders, are skipped.
                                    For j = y To wordTabelle.Rows.Count - 1
                                        wordZeileSumme = wordTabelle.Rows.Item(j)
                                        summenZelle = wordZeileSumme.Cells.Item(spalte)
                                        wert = ModulWordBericht.datenAnpassen(summenZelle.Range.Text)
                                        If IsNumeric(wert) Then
                                            wertDouble += nzDbl(wert)
                                        End If
                                    Next

                                End If
                                ' The format comes from the "Spalte n" parameter of the column
                                ' holding the placeholder, not from the summed column.
                                datentyp = getDatentypFromDef(para, selection.Cells.Item(1).ColumnIndex)

                                selection.Text = dataToString(wertDouble, datentyp, True, False)

                            Else
                                ' "Summe(Feld)" looks up a property of the recordset's definition
                                ' and adds up its values over all records; an unknown name shows a
                                ' message and empties the placeholder.
                                eigenschaft = objektinstanz.actDef.findEigenschaftPlatzhalter(formel)
                                If eigenschaft Is Nothing Then
                                    aBMsgBox("Summen-Feld konnte nicht bestimmt werden!", "", "", "", False, System.Windows.MessageBoxImage.None, False)
                                    selection.Text = ""

                                Else
                                    wertDouble = 0
                                    For i = 1 To objektinstanz.Count
                                        wertDouble += nzDbl(objektinstanz.getRecord(i).getValue(eigenschaft))
                                    Next

                                    selection.Text = dataToString(wertDouble, eigenschaft.actDatentypUser, True, False)

                                End If
                            End If

                        Else
                            ' Without a recordset, Summe placeholders are blanked, so they only
                            ' produce values in list footers.
                            selection.Text = ""
                        End If


                    ElseIf wert = "Relations-Name" Then
                        ' The relation name passed by the caller, or an empty string outside
                        ' relation output.
                        selection.Text = relationsName

                    ElseIf wert = "Objekt-Name" Then
                        selection.Text = zeile.actDefinition.actBezeichnung

                    Else

                        'Datentyp ermitteln:
                        If Left(wert, 1) = "=" Then

                            ' Only placeholders starting with "=" take their data type from the
                            ' column definition; all others are passed to wordPlatzhalterSetzen
                            ' with typUnbekannt.
                            datentyp = getDatentypFromDef(para, selection.Cells.Item(1).ColumnIndex)

                        End If

                        ' wordPlatzhalterSetzen replaces the text of the selected placeholder; a
                        ' failure stops the whole row and returns False, which list callers treat
                        ' as fatal.
                        If Not wordPlatzhalterSetzen(selection.Range, wert, platzhalterObj, zeile, Nothing, typWordDokument.wordBerichtAlt, "", "", datentyp) Then
                            Exit Try
                        End If

                    End If

                    ' Adds each remembered bookmark name again on the current selection, so the
                    ' bookmarks end up on the inserted value.
                    For Each bookMarkName In bookMarkListe
                        bookMark = selection.Bookmarks.Add(bookMarkName)
                    Next

                Loop
            Next

            blnOK = True

        Catch ex As Exception
            showError(ex, 0, "")

        End Try

        Return blnOK

    End Function

    ''' <summary>
    ''' Reads the "Spalte n" parameter, for example "Spalte 3" for column 3, as a list separated by
    ''' ";". The first "Datentyp=" entry wins; without one the result is dbFeldTyp.typUnbekannt.
    ''' </summary>
    Private Function getDatentypFromDef(ByVal para As ClassParameter, ByVal spaltenNr As Integer) As dbFeldTyp
        Dim datentyp As dbFeldTyp = dbFeldTyp.typUnbekannt
        Dim typ As dbFeldTyp = dbFeldTyp.typUnbekannt

        Try
            Dim spalteDef As String = nzStr(para.getPara("", "Spalte " & spaltenNr, dbFeldTyp.typText, Nothing))

            ' An empty or missing "Spalte n" parameter gives an empty list and leaves
            ' typUnbekannt.
            Dim daten As Collection = listeToCollection(spalteDef, ";", False, dbFeldTyp.typText, True)
            If daten.Count = 0 Then
                Exit Try
            End If
            Dim i1 As String

            For Each i1 In daten
                ' StartsWith matches "Datentyp=" case-sensitively, while the Replace below removes
                ' the prefix under text comparison.
                If i1.StartsWith("Datentyp=") Then
                    i1 = Trim(Replace(i1, "Datentyp=", "", , , CompareMethod.Text))
                    typ = getTypFromName(i1)
                    Exit For
                End If
            Next
            datentyp = typ

        Catch ex As Exception
            showError(ex, 0, "")

        End Try

        Return datentyp
    End Function

    ''' <summary>
    ''' kopiert eine Tabelle und fügt sie im Zieldokument ein
    ''' </summary>
    ''' <param name="wordTabelle">zu kopierende Tabelle</param>
    ''' <param name="wordDokuZiel">Zieldokument</param>
    Private Function tabelleKopieren(ByVal wordTabelle As Word.Table, ByVal wordDokuZiel As Word.Document) As Word.Table
        Dim table As Word.Table = Nothing

        Try
            Dim selection As Word.Selection
            Dim startPos As Integer, endePos As Integer, i1 As Integer

            ' Copies the template table through the clipboard and appends it at the end of the
            ' target document.
            wordTabelle.Select()
            selection = wordTabelle.Application.Selection
            selection.Copy()

            wordDokuZiel.Select()
            selection = wordDokuZiel.Application.Selection
            selection.EndKey(Word.WdUnits.wdStory)    'Auf Ende gehen

            ' When the document is not empty, a new paragraph is started first, so the pasted
            ' table begins in its own paragraph after the existing content.
            If selection.Start > 0 Then
                selection.TypeParagraph()
            End If

            ' The positions before and after the paste span the pasted content, and the first
            ' table in that range is the new copy.
            startPos = selection.Start
            selection.Paste()
            endePos = selection.Start

            selection.Start = startPos
            selection.End = endePos

            ' Row 1 of the copy, the parameter row with Formular=, Relation= and so on, is always
            ' removed afterwards. All callers therefore count the header as row 1 and the template
            ' data row as row 2 or 3.
            table = selection.Tables.Item(1)

            'auf jeden Fall die erste Zeile wegmachen:

            table.Rows.Item(1).Delete()

        Catch ex As Exception
            showError(ex, 0, "")
        End Try

        Return table

    End Function

    ''' <summary>
    ''' Sucht eine angepasste Formular-Tabelle auf Basis eines Bezeichnungs-Strings
    ''' bzw. Template-String als Datenquelle
    ''' </summary>
    Private Function getFormularTabelle(ByVal wordDokuDef As Word.Document, _
                                        ByVal def As ClassObjektDefinition, _
                                        ByVal bezeichnung As String, _
                                        Optional ByVal relationsEigenschaft As ClassObjektEigenschaft = Nothing) As Word.Table


        Dim wordTabelleFormular As Word.Table = Nothing

        Try
            Dim para As ClassParameter
            Dim formular As String, objektfeld As String, relationsName As String


            'gibt es eine Relation mit exakt diesem Namen, dann sollen keine Platzhalter aufgelöst werden
            If Not relationsEigenschaft Is Nothing Then
                ' A table whose Formular= equals the relation's name has priority over the general
                ' match by definition.
                wordTabelleFormular = getRelationsTabelle(wordDokuDef, relationsEigenschaft)
                If Not wordTabelleFormular Is Nothing Then
                    Exit Try
                End If
            End If


            ' The first table in template order that matches wins. A table matches when its
            ' Objekt-Feld equals the searched name, or when its Formular names the definition or
            ' one of its derivation ancestors.
            For Each wordTabelle As Word.Table In wordDokuDef.Tables

                'Formular-Namen aus Tabelle holen:
                para = getWordPara(wordTabelle.Cell(1, 1))
                formular = nzStr(para.getPara("", "Formular", dbFeldTyp.typText, Nothing))
                objektfeld = nzStr(para.getPara("", "Objekt-Feld", dbFeldTyp.typText, Nothing))

                ' Tables without Formular= and Objekt-Feld=, such as pure relation tables or
                ' NurText tables, are never picked as forms.
                If formular <> "" Or objektfeld <> "" Then
                    'Wenn nicht gibt es im Word-Dokument kein passendes Formular
                    If objektfeld = bezeichnung Or bezeichnungPasst(def, formular) Then
                        'wenn nicht, passt keine Tabelle (aus Word-Dokument)
                        wordTabelleFormular = wordTabelle
                        Exit Try
                    End If
                End If

            Next

        Catch ex As Exception
            showError(ex, 0, "")

        End Try

        Return wordTabelleFormular

    End Function

    Private Function getRelationsTabelle(ByVal wordDokuDef As Word.Document, ByVal relationsEigenschaft As ClassObjektEigenschaft) As Word.Table

        Dim wordTabelleFormular As Word.Table = Nothing

        Try
            Dim para As ClassParameter
            Dim formular As String


            ' Matches Formular= against the relation property's display name and against its bound
            ' name; without a property the result is Nothing.
            If Not relationsEigenschaft Is Nothing Then
                For Each wordTabelle As Word.Table In wordDokuDef.Tables

                    'Formular-Namen aus Tabelle holen:
                    para = getWordPara(wordTabelle.Cell(1, 1))
                    formular = nzStr(para.getPara("", "Formular", dbFeldTyp.typText, Nothing))

                    ' Tables without Formular= are skipped, so a relation's own Relation= table is
                    ' not returned here.
                    If formular <> "" Then

                        ' gibt es eine Relation mit exakt diesem Namen, dann sollen keine Platzhalter aufgelöst werden
                        If formular = relationsEigenschaft.actBezeichnung Or formular = relationsEigenschaft.actGebundenAn Then
                            wordTabelleFormular = wordTabelle
                            Exit Try
                        End If

                    End If

                Next

            End If

        Catch ex As Exception
            showError(ex, 0, "")
        End Try

        Return wordTabelleFormular

    End Function


    ''' <summary>
    ''' gibt zurück, ob die Bezeichnung bei der Definition oder einem der Ableitungs-Väter passt
    ''' </summary>
    Private Function bezeichnungPasst(ByVal def As ClassObjektDefinition, ByVal bezeichnung As String) As Boolean

        Dim passt As Boolean = False

        Try
            Dim defVater As ClassObjektDefinition

            ' Walks up the derivation chain recursively until a display name or internal name
            ' matches. An empty name never matches. For example, a form named after a base
            ' definition also serves every definition derived from it.
            If bezeichnung <> "" Then
                If bezeichnung = def.actBezeichnung Or bezeichnung = def.actInterneBezeichnung Then

                    passt = True

                Else
                    defVater = def.actAbleitungVater

                    If Not defVater Is Nothing Then
                        passt = bezeichnungPasst(defVater, bezeichnung)
                    End If
                End If
            End If

        Catch ex As Exception
            showError(ex, 0, "")

        End Try
        Return passt

    End Function

    Public Function getZellText(ByVal wordZelle As Word.Cell) As String
        Dim wert As String = ""

        Try
            ' Word returns cell text with CR paragraph marks followed by the end-of-cell
            ' character; each CR is turned into CRLF, and the end-of-cell character remains in the
            ' text.
            wert = Replace(wordZelle.Range.Text, vbCr, vbCrLf, , , CompareMethod.Text)

        Catch ex As Exception
            showError(ex, 0, "")

        End Try

        Return wert
    End Function

    Private Function getOption(ByVal optionen As Collection, ByVal name As String) As String
        Dim option1 As String = ""

        Try
            Dim opt As String

            ' Returns the text after "name=" in the first matching entry. For example, "Breite=5"
            ' with the name "Breite" gives Mid(opt, 8) = "5". No match gives an empty string.
            ' StartsWith is case-sensitive here.
            For Each opt In optionen
                If opt.StartsWith(name & "=") Then
                    option1 = Mid(opt, name.Length + 2)
                    Exit For
                End If
            Next

        Catch ex As Exception
            showError(ex, 0, "")

        End Try

        Return option1

    End Function

    Public Function getRelationsObjektinstanz(ByVal applikation As ClassApplikation, _
                                               ByVal relation As ClassRelation, _
                                               ByVal IDVater As String) As ClassObjektRecordset

        Dim objektinstanz As ClassObjektRecordset = Nothing

        Try
            Dim Sort As String = ""
            Dim Bed As String
            Dim recordset As ClassObjektRecordset

            ' Sort names from the relation are first translated to bound column names; if that
            ' fails the result is Nothing.
            If Not sortierungAnpassen(relation.actRelationsDefinition, relation.actSortierung, Sort) Then
                Exit Try
            End If

            ' The condition joins the relation property's selection for the parent ID with the
            ' relation's own extra selection, using AND.
            Bed = relation.actRelationsEigenschaft.getRelationSelektion(IDVater)
            Bed = appendBedingung(Bed, relation.actSelektion, "AND")

            ' Only active records are loaded; a Nothing result is passed on as Nothing.
            recordset = applikation.loadRecords(relation.actRelationsDefinition, "*", Bed, Sort, 0, True, ModulObjTypConst.deleteAuswahl.nurAktive, Nothing, Nothing)

            If recordset Is Nothing Then
                Exit Try
            End If

            objektinstanz = recordset

        Catch ex As Exception
            showError(ex, 0, "")

        End Try

        Return objektinstanz

    End Function

    ''' <summary>
    ''' Translates a comma-separated sort list from property names to bound names and appends the
    ''' result to sortierungAngepasst. For example, "Name DESC, Datum" becomes "&lt;bound Name&gt;
    ''' DESC, &lt;bound Datum&gt;". Names without a matching property are kept as written. ASC is
    ''' dropped because it is the default order.
    ''' </summary>
    Public Function sortierungAnpassen(ByVal def As ClassObjektDefinition, ByVal sortierung As String, ByRef sortierungAngepasst As String) As Boolean
        Dim blnOK As Boolean = False
        Try
            Dim eigenschaft As ClassObjektEigenschaft
            Dim sort As String
            Dim desc As Boolean

            ' An empty sort list leaves sortierungAngepasst unchanged and succeeds.
            If sortierung = "" Then
                blnOK = True
                Exit Try
            End If


            ' Splits off one comma-separated entry per pass, trimmed, until the rest is empty.
            While sortierung <> ""
                Dim pos As Integer = InStr(sortierung, ",", CompareMethod.Text)

                If pos = 0 Then
                    sort = Trim(sortierung)
                    sortierung = ""
                Else
                    sort = Trim(Microsoft.VisualBasic.Left(sortierung, pos - 1))
                    sortierung = Trim(Mid(sortierung, pos + 1))
                End If

                ' A DESC anywhere in the entry marks it descending; both direction words are
                ' removed before the name is looked up.
                desc = (InStr(sort, " DESC", CompareMethod.Text) > 0)

                sort = textErsetzen(sort, " DESC", "", CompareMethod.Text)
                sort = textErsetzen(sort, " ASC", "", CompareMethod.Text)

                eigenschaft = def.findEigenschaftPlatzhalter(sort)

                Dim text As String

                If eigenschaft Is Nothing Then
                    text = sort
                Else
                    text = eigenschaft.actGebundenAn
                End If

                ' The output is appended to what the caller passed in. getRelationsObjektinstanz
                ' starts with an empty string, so the first entry gets no leading comma.
                If sortierungAngepasst <> "" Then
                    sortierungAngepasst = sortierungAngepasst & ", "
                End If

                sortierungAngepasst = sortierungAngepasst & text

                If desc Then
                    sortierungAngepasst = sortierungAngepasst & " DESC"
                End If


            End While
            blnOK = True

        Catch ex As Exception
            showError(ex, 0, "")

        End Try

        Return blnOK

    End Function

    ''' <summary>
    ''' Generates a form grid. Row 1 is the header, and row 2 is a template line whose cells become
    ''' label/value pairs. Fields are placed top-down in column pairs, and a section may move to the
    ''' next pair when the current one holds its share. Row-spanning and filler merges are only
    ''' collected in pairs in verbindenListe and carried out at the end, after template row 2 is
    ''' gone, so cell indices stay stable while the layout is built.
    ''' </summary>
    Private Function wordFormularDynamischFüllen(ByVal wordTabelle As Word.Table, _
                                                 ByVal zeile As ClassObjektRecord, _
                                                 ByVal para As ClassParameter, _
                                                 ByVal platzhalterObj As ClassPlatzhalterErsetzen, _
                                                 Optional ByVal relationsName As String = "") As Boolean
        Dim blnOK As Boolean = False

        Try
            Dim wordZeile As Word.Row, wordZelle As Word.Cell, wordZelleP As Word.Cell, wordZelleF As Word.Cell
            Dim einfügen As String
            Dim ohneKopf As Boolean, zeilenzähler As Integer
            Dim nurDaten As Boolean, abschnitte As Boolean
            Dim anzahlSpalten As Integer = 0, spaltenZähler As Integer = 0, offset As Integer = 0
            Dim minRestIndex As Integer = 0, avgRestZellen As Double = 0
            Dim restZellen As Integer = 0
            Dim actEigenschaft As ClassObjektEigenschaft
            Dim verbindenListe As New Collection
            Dim verbindenGruppe As Collection
            Dim verbinden1 As ClassMergeCell, verbinden2 As ClassMergeCell
            Dim dict As Collection, abschnittEig As ClassObjektEigenschaft
            Dim zeilenNrEig As Integer
            Dim abschnitteZeile As New Collection
            Dim i1 As Integer, spaltenNr As Integer
            Dim abschnittSpalte As Integer

            'Tabelle muss im Platzhalter (den 3 ersten Spalten) gefüllt sein!!!!

            nurDaten = (nzStr(para.getPara("", "Einfügen", dbFeldTyp.typText, Nothing)) = "Nur Daten")
            ' "Abschnitte=ja" gives each section a heading row, which both passes must count the
            ' same way.
            abschnitte = nzStr(para.getPara("", "Abschnitte", dbFeldTyp.typText, Nothing)) = "ja"


            'Dictionary mit Eigenschaften, die ausgegeben werden (Key Gruppierungsfelder, Items versteckte Felder nach Gruppierungen)
            dict = zeile.actDefinition.getFormularEigenschaften()

            ' Without the definition's form properties there is nothing to lay out and the call
            ' fails.
            If dict Is Nothing Then
                Exit Try
            End If

            'Struktur kopieren:
            wordZeile = wordTabelle.Rows.Item(1)
            ' The header row is filled like a static row, with placeholders from the current
            ' record.
            wordZeilePlatzhalterErsetzen(wordZeile, platzhalterObj, zeile, para)

            ' Row 2 is the template line copied for every output line and deleted before merging.
            wordZeile = wordTabelle.Rows.Item(2)

            'Zeile erhält zuerst die Gruppierungs-Eigenschaften und nach Bedarf alle Datenfelder, damit die Zeilenzahl passt
            'jede ausgegebene Gruppierung wird in der Collection abschnitteZeile vermerkt mit der Start-Zeilennummer

            'diesen Schritt benötige ich, um die Params in den Eigenschaften sort und allRecordFields bzw. Liste der Relations-Eigenschaften zu befüllen, die ausgegeben werden müssen!

            abschnittEig = Nothing
            ' First pass: counts the total lines (field heights plus one heading per section when
            ' abschnitte is set). It also records per section how many field lines it has, keyed
            ' by the bound name of the section's first property.
            zeilenNrEig = 0 : zeilenzähler = 0
            For Each actEigenschaft In dict
                ' A new section starts with the first property, or with a property that has a
                ' non-empty section name different from the current one. A property with an empty
                ' section name stays in the current section.
                If abschnittEig Is Nothing OrElse (actEigenschaft.actAbschnitt <> "" And actEigenschaft.actAbschnitt <> abschnittEig.actAbschnitt) Then
                    If zeilenNrEig > 0 Then
                        abschnitteZeile.Add(zeilenNrEig, abschnittEig.actGebundenAn)
                        If abschnitte Then
                            zeilenzähler += 1
                        End If
                        zeilenNrEig = 0
                    End If

                    abschnittEig = actEigenschaft
                End If


                ' Only properties that isFormularFeld accepts take lines. A section without any
                ' such field is not recorded and gets no heading in the second pass.
                If isFormularFeld(zeile, actEigenschaft, nurDaten, True, True) Then
                    zeilenzähler += actEigenschaft.actHöheInZeilen
                    zeilenNrEig += actEigenschaft.actHöheInZeilen
                End If

            Next

            ' Closes the last section, which the loop itself never reaches a boundary for.
            If zeilenNrEig > 0 Then
                abschnitteZeile.Add(zeilenNrEig, abschnittEig.actGebundenAn)
                If abschnitte Then
                    zeilenzähler += 1
                End If
            End If

            'Tabelle so oft teilen, bis sie passt,
            'dabei bei den Spaltenanzahl verdoppeln
            'passen wenn Zeilenzahl = Restzellenzahl
            'dabei soll der Rest gleichmäßig verteilt werden
            'Zusammenfügen der Zellen merken und im Anschluß Zellen in Collection sammeln und dann verbinden....

            anzahlSpalten = wordZeile.Cells.Count 'der Anzahl-Spalten in der ersten Zeile
            ' avgRestZellen is the lines per column pair if they were spread evenly. For example,
            ' 12 lines with 2 template cells give 6. offset counts the lines still to place, and
            ' minRestIndex counts the column pairs left after the current one.
            avgRestZellen = zeilenzähler / anzahlSpalten
            offset = zeilenzähler
            minRestIndex = anzahlSpalten - 1

            spaltenZähler = 1
            ' Output starts at row 3 because row 2 is the template; every stored merge row is
            ' given as RowIndex - 1 to match the table after row 2 is removed.
            zeilenzähler = 3

            'es passen immer 2 Tabellen nebeneinander:
            wordZeile.Cells.Split(1, 2)

            ' Second pass: row 2 now has anzahlSpalten * 2 cells, because Split(1, 2) turned each
            ' cell into a label cell and a value cell.
            abschnittEig = Nothing
            For Each actEigenschaft In dict
                If abschnittEig Is Nothing OrElse (actEigenschaft.actAbschnitt <> "" And actEigenschaft.actAbschnitt <> abschnittEig.actAbschnitt) Then

                    abschnittEig = actEigenschaft
                    'abschnittsZeile holen
                    If abschnitteZeile.Contains(actEigenschaft.actGebundenAn) Then
                        ' The first test moves a section to the next column pair. This happens
                        ' when the remaining lines per remaining pair, rounded down, are at most
                        ' the average and the section no longer fits into the rows already
                        ' present. Example: 12 lines, 2 pairs, first section of 6 placed, offset
                        ' 6, zeilenzähler 9, 8 rows: 6/1 = 6 ≤ 6 and 7 < 15, so the next section
                        ' starts the second pair.
                        zeilenNrEig = abschnitteZeile(actEigenschaft.actGebundenAn)
                        'Passt die restliche Fläche:
                        If (Math.Floor(offset / minRestIndex) <= avgRestZellen And wordTabelle.Rows.Count - 1 < zeilenzähler + zeilenNrEig) _
                            Or ((abschnitteZeile.Count - abschnittSpalte + 1 <= minRestIndex And abschnittSpalte > 1)) Then
                            ' Before switching, the empty rest of the filled pair is marked for
                            ' merging: from the first unused row down to the last row (-1), across
                            ' label and value cell.
                            verbinden1 = New ClassMergeCell(zeilenzähler - 1, spaltenZähler)
                            verbindenListe.Add(verbinden1)
                            verbinden1 = New ClassMergeCell(-1, spaltenZähler + 1)
                            verbindenListe.Add(verbinden1)

                            spaltenZähler += 2

                            minRestIndex -= 1

                            zeilenzähler = 3
                        End If

                        ' A heading row: the row is made to exist, it gets exact height, both
                        ' cells of the pair are shaded, and they are marked to merge into one cell
                        ' that carries the section name.
                        If abschnitte Then
                            If wordTabelle.Rows.Count < zeilenzähler Then
                                Call wordZeileKopieren(wordTabelle, 2, zeilenzähler)
                            End If
                            wordZeile = wordTabelle.Rows.Item(zeilenzähler)
                            wordZeile.HeightRule = Word.WdRowHeightRule.wdRowHeightExactly

                            ' Rows with merged cells have fewer cells, so the logical column is
                            ' translated with getSpaltenNr before the cell is addressed.
                            spaltenNr = getSpaltenNr(wordZeile.Cells.Count, anzahlSpalten * 2, spaltenZähler)
                            wordZelle = wordZeile.Cells.Item(spaltenNr)
                            setAbschnittFormat(wordZelle)
                            verbinden1 = New ClassMergeCell(wordZelle.RowIndex - 1, wordZelle.ColumnIndex)
                            verbindenListe.Add(verbinden1)

                            wordZelle = wordZelle.Next
                            setAbschnittFormat(wordZelle)
                            verbinden1 = New ClassMergeCell(wordZelle.RowIndex - 1, wordZelle.ColumnIndex)
                            verbindenListe.Add(verbinden1)

                            ' The heading text goes into the second cell of the pair; after the
                            ' pair is merged it sits in the combined cell.
                            wordZelle.Range.Text = abschnittEig.actAbschnitt

                            ' The heading takes one line, and it is also taken off offset because
                            ' the first pass counted it among the lines.
                            zeilenzähler += 1  'die Abschnitts-Zeile
                            offset -= 1 'wird vom Offset abgezogen, da es sich nicht um ein Feld handelt
                        End If

                    End If

                End If


                If isFormularFeld(zeile, actEigenschaft, nurDaten, True, True) Then
                    ' Ensures the table has rows down to the field's last line by appending copies
                    ' of template row 2. A field of height 3 starting at row 9 needs rows up to
                    ' 11.
                    If wordTabelle.Rows.Count < zeilenzähler + actEigenschaft.actHöheInZeilen - 1 Then
                        'mehrere Zeilen zu ergänzen:
                        If actEigenschaft.actHöheInZeilen > 1 Then
                            For r As Integer = wordTabelle.Rows.Count + 1 To zeilenzähler + actEigenschaft.actHöheInZeilen - 1 'weil eine Zeile existiert!!!!!!
                                Call wordZeileKopieren(wordTabelle, 2, r)
                            Next
                        Else
                            Call wordZeileKopieren(wordTabelle, 2, zeilenzähler)
                        End If

                    End If
                    wordZeile = wordTabelle.Rows.Item(zeilenzähler)
                    'formatierung löschen:
                    wordZeile.HeightRule = Word.WdRowHeightRule.wdRowHeightExactly

                    ' Label cell of the current pair on this line; the value cell is the one after
                    ' it.
                    spaltenNr = getSpaltenNr(wordZeile.Cells.Count, anzahlSpalten * 2, spaltenZähler)

                    wordZelleP = wordZeile.Cells.Item(spaltenNr)

                    ' With a hidden label, the value takes the whole pair: the label cell is
                    ' merged with the value cell of the field's last line, and the value is
                    ' written into the label cell.
                    If actEigenschaft.actBezeichnungAusblenden Then
                        verbinden1 = New ClassMergeCell(wordZelleP.RowIndex - 1, wordZelleP.ColumnIndex)
                        verbindenListe.Add(verbinden1)

                        If actEigenschaft.actHöheInZeilen > 1 Then
                            wordZelleF = wordTabelle.Rows.Item(zeilenzähler + actEigenschaft.actHöheInZeilen - 1).Cells.Item(spaltenNr + 1)
                        Else
                            wordZelleF = wordZelleP.Next
                        End If

                        verbinden1 = New ClassMergeCell(wordZelleF.RowIndex - 1, wordZelleF.ColumnIndex)
                        verbindenListe.Add(verbinden1)

                        wordZelle = wordZelleP

                    Else

                        ' A visible label is shown as "Bezeichnung:", right-aligned and bold only
                        ' when actBezeichnungHervorgehoben is set, with the value in the next
                        ' cell.
                        wordZelleP.Range.Text = actEigenschaft.actBezeichnung & ":"
                        wordZelleP.Range.ParagraphFormat.Alignment = Word.WdParagraphAlignment.wdAlignParagraphRight

                        If actEigenschaft.actBezeichnungHervorgehoben Then
                            wordZelleP.Range.Font.Bold = True
                        Else

                            wordZelleP.Range.Font.Bold = False
                        End If


                        wordZelle = wordZelleP.Next
                        ' A field spanning several lines merges the label column and the value
                        ' column each from the first to the last line, which gives two vertically
                        ' merged cells.
                        If actEigenschaft.actHöheInZeilen > 1 Then
                            wordZelleF = wordTabelle.Rows.Item(zeilenzähler + actEigenschaft.actHöheInZeilen - 1).Cells.Item(spaltenNr)

                            verbinden1 = New ClassMergeCell(wordZelleP.RowIndex - 1, wordZelleP.ColumnIndex)
                            verbindenListe.Add(verbinden1)

                            verbinden1 = New ClassMergeCell(wordZelleF.RowIndex - 1, wordZelleF.ColumnIndex)
                            verbindenListe.Add(verbinden1)

                            wordZelleF = wordZelleF.Next
                            verbinden1 = New ClassMergeCell(wordZelle.RowIndex - 1, wordZelle.ColumnIndex)
                            verbindenListe.Add(verbinden1)

                            verbinden1 = New ClassMergeCell(wordZelleF.RowIndex - 1, wordZelleF.ColumnIndex)
                            verbindenListe.Add(verbinden1)

                        End If

                    End If

                    ' The value text comes from the record; its alignment and boldness are set
                    ' explicitly because copied template rows may carry other formatting.
                    wordZelle.Range.Text = zeile.getText(actEigenschaft, False)
                    wordZelle.Range.ParagraphFormat.Alignment = Word.WdParagraphAlignment.wdAlignParagraphLeft

                    If actEigenschaft.actDatenHervorgehoben Then
                        wordZelle.Range.Font.Bold = True
                    Else
                        wordZelle.Range.Font.Bold = False
                    End If

                    'zeilenweise auffüllen:
                    zeilenzähler += actEigenschaft.actHöheInZeilen
                    ' offset must fall by exactly what the first pass counted, otherwise the
                    ' column-switch test above drifts.
                    offset -= actEigenschaft.actHöheInZeilen

                End If

            Next

            ' Rows left empty below the last field in the current pair are marked for merging down
            ' to the last row.
            If zeilenzähler < wordTabelle.Rows.Count Then
                verbinden1 = New ClassMergeCell(zeilenzähler - 1, spaltenZähler)
                verbindenListe.Add(verbinden1)
                verbinden1 = New ClassMergeCell(-1, spaltenZähler + 1)
                verbindenListe.Add(verbinden1)

            End If

            'erase der Differenzzellen: alle bis auf unten erste:
            If minRestIndex > 0 Then
                ' Column pairs that received no section are merged over the whole grid, from row 2
                ' (the first data line after deletion) down to the last row after deletion, which
                ' is Rows.Count - 1.
                spaltenZähler += 2
                While spaltenZähler < anzahlSpalten * 2
                    verbinden1 = New ClassMergeCell(2, spaltenZähler)
                    verbindenListe.Add(verbinden1)
                    verbinden2 = New ClassMergeCell(wordTabelle.Rows.Count - 1, spaltenZähler + 1)
                    verbindenListe.Add(verbinden2)

                    spaltenZähler += 2
                End While
            End If

            'Felder zusammenfügen:
            wordTabelle.Rows.Item(2).Delete()

            ' At this point the template row is already deleted, so the stored row numbers, all
            ' recorded as RowIndex - 1, now point at the intended rows.
            If verbindenListe.Count > 0 Then
                verbindenGruppe = New Collection
                ' Entries come in start/end pairs. All pairs are first resolved to Cell objects
                ' against the still unmerged rows, and only then merged, so earlier merges cannot
                ' move the indices of later ones.
                For i1 = 1 To verbindenListe.Count Step 2
                    verbinden1 = verbindenListe(i1)
                    verbinden2 = verbindenListe(i1 + 1)

                    ' -1 stands for the last row as it is now, after all rows were added and row 2
                    ' was removed.
                    If verbinden1.actZeilenNr = -1 Then
                        zeilenzähler = wordTabelle.Rows.Count
                    Else
                        zeilenzähler = verbinden1.actZeilenNr
                    End If
                    ' A pair whose start row lies beyond the table is dropped, so verbindenGruppe
                    ' still holds complete pairs.
                    If zeilenzähler <= wordTabelle.Rows.Count Then
                        wordZeile = wordTabelle.Rows.Item(zeilenzähler)

                        spaltenNr = getSpaltenNr(wordZeile.Cells.Count, anzahlSpalten * 2, verbinden1.actSpaltenNr)
                        wordZelleP = wordTabelle.Cell(zeilenzähler, spaltenNr)

                        verbindenGruppe.Add(wordZelleP)

                        If verbinden2.actZeilenNr = -1 Then
                            zeilenzähler = wordTabelle.Rows.Count
                        Else
                            zeilenzähler = verbinden2.actZeilenNr
                        End If
                        wordZeile = wordTabelle.Rows.Item(zeilenzähler)
                        spaltenNr = getSpaltenNr(wordZeile.Cells.Count, anzahlSpalten * 2, verbinden2.actSpaltenNr)
                        wordZelleP = wordTabelle.Cell(zeilenzähler, spaltenNr)

                        verbindenGruppe.Add(wordZelleP)

                    End If
                Next


                ' Each start cell is merged with its end cell, which merges the rectangle between
                ' them.
                For i1 = 1 To verbindenGruppe.Count Step 2
                    wordZelleP = verbindenGruppe(i1)
                    wordZelleF = verbindenGruppe(i1 + 1)

                    wordZelleP.Merge(wordZelleF)

                Next

            End If

            blnOK = True

        Catch ex As Exception
            showError(ex, 0, "")
        End Try

        Return blnOK

    End Function

    ''' <summary>
    ''' Formats a section heading cell: bold, centred, with a 35% grey background and no texture.
    ''' </summary>
    Private Sub setAbschnittFormat(ByVal wordZelle As Word.Cell)

        Try
            wordZelle.Range.Font.Bold = True
            wordZelle.Range.ParagraphFormat.Alignment = Word.WdParagraphAlignment.wdAlignParagraphCenter
            wordZelle.Range.Shading.Texture = Word.WdTextureIndex.wdTextureNone
            wordZelle.Range.Shading.ForegroundPatternColor = Word.WdColor.wdColorAutomatic
            wordZelle.Range.Shading.BackgroundPatternColor = Word.WdColor.wdColorGray35

        Catch ex As Exception
            showError(ex, 0, "")
        End Try

    End Sub


    ''' <summary>
    ''' Builds the columns of a dynamic list from the definition's report properties. It splits the
    ''' last cell of row 2 (titles) and of row 3 (placeholder row) into one cell per property, then
    ''' writes the display names into row 2 and "{bound name}" placeholders into row 3. The
    ''' placeholders are later filled per record by wordZeilePlatzhalterErsetzen.
    ''' </summary>
    Private Function wordTabelleDynamischFüllen(ByVal wordTabelle As Word.Table, _
                                                ByVal def As ClassObjektDefinition, _
                                                ByVal inklObjektTyp As Boolean, _
                                                ByVal inklAbleitungsInfo As Boolean, _
                                                ByVal ohneFelder As Collection) As Boolean
        Dim blnOK As Boolean = False

        Try
            Dim fehler As Integer = 0
            Dim listenEigenschaften As Collection
            Dim wordZeile As Word.Row

            listenEigenschaften = getListeEigenschaftenBericht(def, inklObjektTyp, inklAbleitungsInfo, ohneFelder)

            'break in zeile 2:
            wordZeile = wordTabelle.Rows.Item(2)
            ' The cell count is read before splitting, so the last cell is split. A row with 2
            ' cells and 4 properties ends up with 5 cells.
            zelleTeilen(wordZeile, wordZeile.Cells.Count, listenEigenschaften.Count)

            wordZeile = wordTabelle.Rows.Item(3)
            zelleTeilen(wordZeile, wordZeile.Cells.Count, listenEigenschaften.Count)

            ' Titles are centred; the placeholder row is aligned by data type.
            zellenFüllen(wordTabelle.Rows.Item(2), listenEigenschaften, False, True)
            zellenFüllen(wordTabelle.Rows.Item(3), listenEigenschaften, True, False)
            blnOK = True
        Catch ex As Exception
            showError(ex, 0, "")
        End Try

        Return blnOK

    End Function

    ''' <summary>
    ''' Splits cell zellenNr of the row into anzahlZellen columns in one row; errors are reported
    ''' and the function returns its default value.
    ''' </summary>
    Private Function zelleTeilen(ByVal wordZeile As Word.Row, ByVal zellenNr As Integer, ByVal anzahlZellen As Object) As Boolean

        Try
            Dim wordZelle As Word.Cell

            wordZelle = wordZeile.Cells.Item(zellenNr)

            wordZelle.Split(1, anzahlZellen)

        Catch ex As Exception
            showError(ex, 0, "")
        End Try

    End Function

    ''' <summary>
    ''' Fills the rightmost cells of the row, one per property. Title rows get display names and
    ''' placeholder rows get "{bound name}". Alignment is applied through the Selection after each
    ''' cell is selected.
    ''' </summary>
    Private Function zellenFüllen(ByVal wordZeile As Word.Row, _
                                  ByVal listenEigenschaften As Collection, _
                                  ByVal platzhalter As Boolean, _
                                  ByVal datenZentrieren As Boolean) As Boolean

        Dim i1 As Integer, i2 As Integer = 0
        Dim wordZelle As Word.Cell
        Dim wordZelleLeiste As Word.Cells
        Dim eigenschaft As ClassObjektEigenschaft
        Dim selection As Word.Selection

        Try
            selection = wordZeile.Application.Selection
            wordZelleLeiste = wordZeile.Cells
            ' i2 is the number of leading cells left untouched. With 5 cells and 4 properties, i2
            ' = 1 and the properties go into cells 2 to 5.
            i2 = wordZelleLeiste.Count - listenEigenschaften.Count

            For i1 = 1 To listenEigenschaften.Count
                'aber erstmal die Zellnummer berechnen......

                eigenschaft = listenEigenschaften.Item(i1)
                wordZelle = wordZelleLeiste.Item(i1 + i2)
                If platzhalter Then
                    wordZelle.Range.Text = "{" & eigenschaft.actGebundenAn & "}"
                Else
                    wordZelle.Range.Text = eigenschaft.actBezeichnung
                End If
                wordZelle.Select()

                Dim alignment As Word.WdParagraphAlignment
                ' Centred for titles. In data rows, yes/no, currency and decimal columns are
                ' right-aligned and all others left-aligned.
                If datenZentrieren Then
                    alignment = Word.WdParagraphAlignment.wdAlignParagraphCenter
                Else
                    If eigenschaft.actDatentypUser = dbFeldTyp.typJaNein Or eigenschaft.actDatentypUser = dbFeldTyp.typWährung Or eigenschaft.actDatentypUser = dbFeldTyp.typDezimalzahl Then
                        alignment = Word.WdParagraphAlignment.wdAlignParagraphRight
                    Else
                        alignment = Word.WdParagraphAlignment.wdAlignParagraphLeft
                    End If
                End If

                selection.ParagraphFormat.Alignment = alignment

            Next

        Catch ex As Exception
            showError(ex, 0, "")
        End Try

    End Function

    ''' <summary>
    ''' Ermittelt die Spaltenummer einer Zelle
    ''' hat die Zeile zuwenige Zellen, dann werden die verdoppelt und es werden die Zellen berücksichtigt
    ''' </summary>
    Private Function getSpaltenNr(ByVal anzahlZellen As Integer, ByVal gesamtSpalten As Integer, ByVal actSpalte As Integer) As Integer

        ' Maps a logical column to a cell index in a row that lost cells through merging, assuming
        ' the missing cells lie before the target. For example, a row with 6 of 8 cells and
        ' logical column 5 gives 5 - (8 - 6) = 3.
        Return actSpalte - (gesamtSpalten - anzahlZellen)

    End Function

    ''' <summary>
    ''' Einfügen der Leerfelder - dabei wird nicht in der ersten Zeile angefangen, um zu prüfen, sondern in der letzten
    ''' ab der ersten leeren Zeile können gepaart Zellen zusammengefügt werden
    ''' </summary>
    Private Sub leereFelderEinfügen(ByVal wordTabelle As Word.Table, _
                                    ByVal gesamtSpalten As Integer, _
                                    ByRef zuVerbindendeZellen As Collection)

        ' For every label column, walks the rows upward from the last row while label cells stay
        ' empty and stops at the first row with content; rows 1 and 2 are never examined.
        Dim zelleP As Word.Cell = Nothing
        Dim zelleF As Word.Cell = Nothing
        Dim zelle As Word.Cell
        Dim wordZeile As Word.Row
        Dim i As Integer
        Dim offset As Integer
        Dim wert As String

        Try
            ' i1 visits the label cells 1, 3, 5 and so on, because each logical column spans
            ' ZELLEN_PRO_SPALTE cells.
            For i1 As Integer = 1 To gesamtSpalten * ZELLEN_PRO_SPALTE Step ZELLEN_PRO_SPALTE 'jede 2. Zelle ist auch eine Spalte
                zelleP = Nothing
                zelleF = Nothing
                ' Walking upward stops before row 3, so the header and title rows never take part.
                For i2 As Integer = wordTabelle.Rows.Count To 3 Step -1 'noch eine Überschrift
                    wordZeile = wordTabelle.Rows.Item(i2)
                    offset = getSpaltenNr(wordZeile.Cells.Count, gesamtSpalten * ZELLEN_PRO_SPALTE, i1)
                    zelle = wordZeile.Cells.Item(offset)    '1. Zelle - Feldbezeichnung

                    wert = ""
                    If Not zelle Is Nothing Then
                        wert = ModulWordBericht.datenAnpassen(zelle.Range.Text)
                    End If

                    ' The first non-empty label ends the upward walk, so only the block of empty
                    ' rows at the bottom is collected.
                    If wert <> "" Then
                        Exit For
                    Else
                        ' zelleP stays the bottom-most empty label cell, while zelleF moves up
                        ' with each empty row to that row's value cell, so the pair spans the
                        ' whole empty block.
                        If zelleP Is Nothing Then
                            zelleP = zelle
                            zelleF = zelle.Next
                        Else
                            zelleF = zelle.Next
                        End If
                    End If
                Next

                ' Adds the two corners as consecutive items in the caller's collection, so they
                ' can be merged as a pair; a column whose last row has content adds nothing.
                If Not zelleP Is Nothing And Not zelleF Is Nothing Then
                    'es soll bis zur Anfang Überschriftenzeile aufgerückt werden
                    zuVerbindendeZellen.Add(zelleP)
                    zuVerbindendeZellen.Add(zelleF)
                End If

            Next

        Catch ex As Exception
            showError(ex, 0, "")
        End Try


    End Sub

    ''' <summary>
    ''' Turns the report columns into sum entries. Each summable column records how many columns
    ''' since the previous summable one precede it. Example for Name, Datum, Menge (summable), Preis
    ''' (summable): Menge gets 3 - 1 = 2 and lastPos becomes 4, then Preis gets 4 - 4 = 0.
    ''' </summary>
    Private Function getSummenEigenschaften(ByVal eigenschaften As Collection) As Collection
        'für jede Eigenschaft entfernung zur letzten eigenschaft
        Dim eigenschaft As ClassObjektEigenschaft
        Dim eigenschaften2 As Collection
        Dim lastPos As Integer = 1, i1 As Integer

        eigenschaften2 = New Collection


        Try
            For i1 = 1 To eigenschaften.Count
                eigenschaft = eigenschaften.Item(i1)

                ' Columns after the last summable one produce no entry; wordSummenZeileEinfügen
                ' merges them into one trailing cell.
                If eigenschaft.isSummierbar Then
                    'Felder Zwischen Lastpos und I1 können an diese Eigenschaft gehängt werden
                    eigenschaften2.Add(New ClassSummenEigenschaft(eigenschaft, i1 - lastPos))
                    lastPos = i1 + 1
                End If

            Next

        Catch ex As Exception
            showError(ex, 0, "")

        End Try

        Return eigenschaften2


    End Function


    ''' <summary>
    ''' Collects the definition's properties that are not marked actNoReport, keyed by bound name.
    ''' It then removes the keys listed in ohneFelder and, on request, puts the object-type property
    ''' first. The collection's order is the column order of dynamic lists and sums rows.
    ''' </summary>
    Public Function getListeEigenschaftenBericht(ByVal def As ClassObjektDefinition, _
                                                 ByVal inklObjektTyp As Boolean, _
                                                 ByVal inklAbleitungsInfo As Boolean, _
                                                 ByVal ohneFelder As Collection) As Collection
        Dim eigenschaft As ClassObjektEigenschaft, i1 As Integer

        Dim eigenschaften As New Collection

        ' An exception leaves the result as Nothing, and dynamic-list callers use .Count on it
        ' without checking.
        getListeEigenschaftenBericht = Nothing

        Try
            Dim listEigenschaften As Collection, actKey As String

            ' Properties are taken in the definition's list order; addCollection is given the
            ' bound name as key.
            listEigenschaften = def.getListeEigenschaften()

            For Each eigenschaft In listEigenschaften
                If Not eigenschaft.actNoReport Then
                    addCollection(eigenschaften, eigenschaft, eigenschaft.actGebundenAn)
                End If
            Next

            ' ohneFelder is keyed by bound name, the same key used here, so the link field of a
            ' relation can be removed directly.
            If Not ohneFelder Is Nothing AndAlso ohneFelder.Count > 0 Then
                'alle Felder entfernen, die hier ignoriert werden sollen
                For Each actKey In ohneFelder
                    If eigenschaften.Contains(actKey) Then
                        eigenschaften.Remove(actKey)
                    End If
                Next

            End If

            ' The object-type property is added at position 1 unless a property with that bound
            ' name is already in the list.
            If inklObjektTyp Then
                eigenschaft = def.findEigenschaft("system_idObject", True)
                If Not eigenschaft Is Nothing Then
                    If Not eigenschaften.Contains(eigenschaft.actGebundenAn) Then
                        eigenschaften.Add(eigenschaft, eigenschaft.actGebundenAn, 1)
                    End If
                End If
            End If

            getListeEigenschaftenBericht = eigenschaften

        Catch ex As Exception
            showError(ex, 0, "")
        End Try

    End Function

    ''' <summary>
    ''' Moves the shared Selection to the end of the document and inserts the break there; later
    ''' appends by tabelleKopieren land after it.
    ''' </summary>
    Private Sub umbruchEinfügen(ByVal wordDoku As Word.Document, ByVal umbruch As Word.WdBreakType)

        Try
            Dim selection As Word.Selection

            selection = wordDoku.Application.Selection

            ' EndKey with wdStory jumps to the end of the whole main text, regardless of where the
            ' cursor was left by earlier copy steps.
            selection.EndKey(Word.WdUnits.wdStory)    'Auf Ende gehen
            selection.InsertBreak(umbruch)

        Catch ex As Exception
            showError(ex, 0, "")
        End Try

    End Sub


End Module
