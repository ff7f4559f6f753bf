' Writes a table cell by cell into a text or CSV file, an Excel workbook driven through Office
' interop, or an HTML file built with ClassHtml, picking the branch from the chosen export format.
' Callers set the file path, quoting and separator fields, call startExport once, then for each
' row call startZeile, exportZelle once per cell and endZeile, and finish with endExport. The row
' and column counters are shared state: exportZelle moves to the next column and endZeile moves to
' the next row and back to column 1. exportListe in ModulExport drives this sequence from a
' recordset and its column list, with an optional header row, the user's export limit and extra
' age cells after date columns.
Option Compare Text
Option Explicit On
Option Strict Off


Imports System.IO
Imports Microsoft.Office.Interop
Imports elteTra


''' <summary>
''' Klasse zum Schreiben in verschiedene Ausgabe-Tabellen
''' </summary>
Public Class ClassExportTabelle

    ''' <summary>
    ''' Set once by the constructor; every method branches on it, and only txt, html and xls have
    ''' branches.
    ''' </summary>
    Public actFormat As ModulExport.exportTyp      ' Txt, xls, html, doc
    ''' <summary>
    ''' 1-based row number; only the Excel branch uses it, as the row of the target cell.
    ''' </summary>
    Private actZeile As Integer = 1                ' Aktuelle Zeile
    ''' <summary>
    ''' 1-based column number within the current row; Excel uses it as the cell column, and the text
    ''' branch writes the separator only when it is greater than 1.
    ''' </summary>
    Private actSpalte As Integer = 1               ' Aktuelle Spalte
    ''' <summary>
    ''' Path used by the text and HTML branches; the Excel branch ignores it.
    ''' </summary>
    Public actDatei As String                      ' Ausgabedatei
    ''' <summary>
    ''' When True, each text or CSV cell is wrapped in double quotes after its inner quotes have
    ''' been doubled.
    ''' </summary>
    Public actMitHochkomma As Boolean              ' Feldinhalte in Hochkomma setzen ?
    ''' <summary>
    ''' Written in front of every text cell except the first one of a row.
    ''' </summary>
    Public actTrennzeichen As String               ' Trennzeichen des Ausgabe-Formats
    ''' <summary>
    ''' Opened in startExport and closed in endExport; used only for txt.
    ''' </summary>
    Private actTextWriter As StreamWriter          ' TextWriter (Txt und csv-Format)
    ''' <summary>
    ''' Created in startExport for xls; cells are written to its active sheet.
    ''' </summary>
    Private actExcel As Excel.Application          ' Excel-Instanz
    Private actArbeitsblatt As Excel.Workbook      ' Arbeitsblatt
    ''' <summary>
    ''' Created with the instance and created again in startExport for html, so every export gets a
    ''' fresh document.
    ''' </summary>
    Private actHtml As ClassHtml = New ClassHtml

    ''' <summary>
    ''' Neues ExportTabelle-Instanz erzeugen
    ''' </summary>
    ''' <param name="exportFormat">Das Ausgabeformat (txt, html, xls, doc)</param>
    Sub New(ByVal exportFormat As ModulExport.exportTyp)

        Try

            ' Only the format is stored here; actDatei, actMitHochkomma and actTrennzeichen must
            ' be set on the public fields before startExport, because startExport opens the file.
            actFormat = exportFormat

        Catch ex As Exception
            showError(ex, 0, "")
        End Try

    End Sub


    ''' <summary>
    ''' Export starten
    ''' </summary>
    ''' <returns>True oder False</returns>
    Function startExport() As Boolean

        Dim ok As Boolean

        startExport = False

        Try

            'Export starten
            Select Case actFormat


                ' Any existing file is deleted first, then a new writer is opened in overwrite
                ' mode with Encoding.Default.
                Case ModulExport.exportTyp.txt
                    ' *** Löschen: Alte Datei löschen
                    If existDatei(actDatei) Then Call deleteFile(actDatei, True, False)

                    ' *** Text.File öffnen
                    actTextWriter = New StreamWriter(actDatei, False, System.Text.Encoding.Default)

                ' Starts a new Excel instance with one added workbook; no file path is involved.
                Case ModulExport.exportTyp.xls
                    actExcel = New Excel.Application
                    actArbeitsblatt = actExcel.Workbooks.Add

                ' The HTML document is created with a font family and a size, and the table is
                ' opened only if creation succeeded; otherwise the method returns False.
                Case ModulExport.exportTyp.html
                    actHtml = New ClassHtml
                    ok = actHtml.create("", actDatei, "Arial, Verdana, Helvetica", "10pt")
                    If Not ok Then Exit Function
                    actHtml.startTabelle(100)

            End Select

            ' Also reached for formats without a branch, so those count as started.
            startExport = True

        Catch ex As Exception
            showError(ex, 0, "")
        End Try


    End Function


    ''' <summary>
    ''' Aktuelle Zelle ausgeben
    ''' </summary>
    ''' <param name="daten">Werte</param>
    ''' <param name="datentyp">Datentyp des Wertes</param>
    ''' <param name="ausrichtung">Ausrichtung des Feldinhaltes</param>
    ''' <returns>True oder False</returns>
    Function exportZelle(ByVal daten As Object, ByVal datentyp As ModulDatentypen.dbFeldTyp, ByVal ausrichtung As Windows.HorizontalAlignment, Optional ByVal fett As Boolean = False) As Boolean

        Dim wert As String
        Dim feld As Excel.Range

        exportZelle = False

        Try

            Select Case actFormat
                ' The value is turned into display text, and embedded quotes are doubled as CSV
                ' requires; with quoting on, ab"c becomes "ab""c".
                Case ModulExport.exportTyp.txt
                    ' *** TEXT-DATEI und CSV-Datei 
                    wert = dataToString(daten, datentyp, True, False)
                    wert = textErsetzen(wert, Chr(34), Chr(34) & Chr(34), CompareMethod.Text)       ' *** Chr(34) und Chr$(34) sind gleich
                    If actMitHochkomma Then
                        wert = Chr(34) & wert & Chr(34)
                    End If
                    ' With separator ";", the cells a and b of one row come out as a;b.
                    If actSpalte > 1 Then wert = actTrennzeichen & wert
                    actTextWriter.Write(wert)

                ' The HTML branch passes the display text, alignment and bold flag and the same
                ' fixed values for the remaining options.
                Case ModulExport.exportTyp.html
                    ' *** HTML-Datei
                    wert = dataToString(daten, datentyp, True, False)
                    actHtml.insertTabellenSpalte(wert, ausrichtung, fett, 1, True, True, True, True, "")

                ' Writes into the active sheet at (actZeile, actSpalte), so the third cell of the
                ' second row goes to row 2, column 3.
                Case ModulExport.exportTyp.xls
                    ' *** Excel-Datei
                    feld = actExcel.ActiveSheet.Cells(actZeile, actSpalte)
                    Select Case datentyp
                        ' The text format "@" is set before the value is assigned, so Excel keeps
                        ' the content as text; for example 007 keeps its leading zeros.
                        Case ModulDatentypen.dbFeldTyp.typText, ModulDatentypen.dbFeldTyp.typMemo
                            ' *** keine automatische Format-Konvertierung
                            feld.NumberFormat = "@"
                        Case ModulDatentypen.dbFeldTyp.typWährung
                            ' Currency cells get two decimals and thousands separators; other
                            ' types keep Excel's default format.
                            feld.NumberFormat = "#,##0.00 $;-#,##0.00 $"
                    End Select
                    ' Excel receives the raw value, not the display string used by the text and
                    ' HTML branches.
                    feld.Value = daten

                    ' Bold and alignment are applied through actExcel.Selection, so the cell is
                    ' selected only when one of them has to change; left alignment needs no
                    ' change.
                    If fett Or ausrichtung <> Windows.HorizontalAlignment.Left Then
                        feld.Select()
                    End If

                    If fett Then
                        actExcel.Selection.Font.Bold = True
                    End If

                    Select Case ausrichtung
                        Case Windows.HorizontalAlignment.Center
                            actExcel.Selection.HorizontalAlignment = Excel.XlHAlign.xlHAlignCenter

                        Case Windows.HorizontalAlignment.Right
                            actExcel.Selection.HorizontalAlignment = Excel.XlHAlign.xlHAlignRight
                    End Select

            End Select

            ' *** Nächste Spalte
            actSpalte += 1

            exportZelle = True

        Catch ex As Exception
            showError(ex, 0, "")
        End Try

    End Function


    ''' <summary>
    ''' Neue Zeile
    ''' </summary>
    ''' <returns>True oder False</returns>
    Function startZeile() As Boolean

        startZeile = False

        Try

            ' Only HTML needs an explicit row start; text and Excel rows come from the counters
            ' alone.
            Select Case actFormat
                Case ModulExport.exportTyp.html
                    ' *** HTML-Datei
                    actHtml.startZeile()
            End Select

            startZeile = True

        Catch ex As Exception
            showError(ex, 0, "")
        End Try

    End Function


    ''' <summary>
    ''' Zeile abschließen
    ''' </summary>
    ''' <returns>True oder False</returns>
    Function endZeile() As Boolean

        endZeile = False

        Try

            Select Case actFormat
                Case ModulExport.exportTyp.txt
                    ' A line break ends each text row.
                    actTextWriter.Write(vbCrLf)

                Case ModulExport.exportTyp.html
                    ' *** HTML-Datei
                    actHtml.endZeile()
            End Select
            ' Resetting the column means the next row's first cell gets no separator and lands in
            ' Excel column 1 of the next row.
            actZeile += 1  ' Nächste Zeile
            actSpalte = 1

            endZeile = True


        Catch ex As Exception
            showError(ex, 0, "")
        End Try

    End Function


    ''' <summary>
    ''' Export beenden
    ''' </summary>
    Sub endExport()

        Try
            Select Case actFormat

                ' Closing the writer flushes the buffered text to actDatei.
                Case ModulExport.exportTyp.txt
                    ' *** TEXT-DATEI
                    actTextWriter.Close()

                ' Selects A1, aligns all cells to the top and autofits columns and rows, then
                ' makes the Excel instance visible so the user sees the filled workbook.
                Case ModulExport.exportTyp.xls
                    ' *** Excel-DATEI
                    actExcel.Range("A1").Select()
                    actExcel.Cells.VerticalAlignment = Excel.XlVAlign.xlVAlignTop
                    actExcel.Columns.AutoFit()
                    actExcel.Rows.AutoFit()
                    actExcel.Visible = True

                ' The table has to be closed before the document itself.
                Case ModulExport.exportTyp.html
                    ' *** HTML-DATEI
                    actHtml.endTabelle()
                    actHtml.close()
            End Select

        Catch ex As Exception
            showError(ex, 0, "")
        End Try


    End Sub


End Class


''' <summary>
''' Modul zum Exportieren von Daten in verschiedene Formate
''' </summary>
Public Module ModulExport


    ''' <summary>
    ''' Only txt, html and xls are handled by ClassExportTabelle.
    ''' </summary>
    Public Enum exportTyp
        kein
        txt
        html
        xls
        doc
    End Enum


    ''' <summary>
    ''' Liste mittels Html, Txt oder Excel exportieren
    ''' </summary>
    ''' <param name="typ">Ausgabe-Format</param>
    ''' <param name="datei">Ausgabe-Datei-Pfad</param>
    ''' <param name="mitHochkomma">Bei Txt und CSV soll der Inhalt zwischen Anführungszeichen stehen.</param>
    ''' <param name="trennzeichen">Bei Txt oder CSV ein Trennzeichen verwenden</param>
    Function exportListe( _
        ByVal typ As exportTyp, ByVal datei As String, ByVal mitHochkomma As Boolean, ByVal trennzeichen As String, _
        ByVal fortschritt As ClassFortschritt, _
        ByVal records As ClassObjektRecordset, ByVal spalten As ClassObjektSpalten, _
        ByVal flagÜberschriften As Boolean) As Boolean

        ' Starts as Nothing so the Finally block can tell whether an exporter was created.
        Dim export As ClassExportTabelle = Nothing
        Dim record As ClassObjektRecord
        Dim spalte As ClassObjektSpalte
        Dim z As Integer
        Dim i As Integer
        Dim ok As Boolean
        Dim feldName As String
        Dim feldInhalt As Object
        Dim eigenschaft As ClassObjektEigenschaft
        Dim typ2 As ModulDatentypen.dbFeldTyp
        Dim ausrichtung As System.Windows.HorizontalAlignment
        Dim maxUser As Integer

        exportListe = False

        Try


            ' *** Export starten
            export = New ClassExportTabelle(typ)
            ' These fields have to be set before startExport, which opens the file.
            export.actDatei = datei
            export.actMitHochkomma = mitHochkomma
            export.actTrennzeichen = trennzeichen

            ok = export.startExport
            If Not ok Then Exit Function

            ' The header row puts each column title in bold, centered text; a date column that
            ' shows age gets a second title "<name> (Alter)", so the header lines up with the
            ' extra age cell written in data rows.
            If flagÜberschriften Then

                ok = export.startZeile
                If Not ok Then Exit Function

                For Each spalte In spalten.actSpalten
                    feldName = spalte.actBezeichnung
                    ok = export.exportZelle(feldName, ModulDatentypen.dbFeldTyp.typText, Windows.HorizontalAlignment.Center, True)
                    If Not ok Then Exit Function
                    If Not spalte.actEigenschaft Is Nothing Then
                        Select Case spalte.actEigenschaft.actDatentypUser
                            Case ModulDatentypen.dbFeldTyp.typDatum, ModulDatentypen.dbFeldTyp.typDatumUhrzeit
                                If spalte.actEigenschaft.actAlterAnzeigen Then
                                    ' *** Überschrift für Alter
                                    ok = export.exportZelle(feldName & " (Alter)", ModulDatentypen.dbFeldTyp.typText, Windows.HorizontalAlignment.Center, True)
                                    If Not ok Then Exit Function
                                End If
                        End Select
                    End If

                Next spalte

                ok = export.endZeile
                If Not ok Then Exit Function
            End If

            ' *** Exportlimit beachten falls gesetzt
            z = records.Count
            maxUser = records.actApplikation.actBenutzer.actExportLimit
            If maxUser >= 0 And z > maxUser Then z = maxUser


            ' Records are 1-based in getRecord.
            For i = 1 To z

                ' *** Fortschrittsanzeige
                If Not fortschritt Is Nothing Then
                    ' The progress text shows the full record count as the total even when the
                    ' limit applies, for example "Datensatz: 3/500"; a False result from update
                    ' ends the export, and Finally still closes it.
                    ok = fortschritt.update(i, "Datensatz: " & i & "/" & records.Count, 0)
                    If Not ok Then Exit Function
                End If

                ' *** Zeile
                record = records.getRecord(i)

                ' *** Eine neue Zeile des Export-Files starten
                ok = export.startZeile
                If Not ok Then Exit Function

                For Each spalte In spalten.actSpalten

                    ' *** Zelle
                    If spalte.actFormel <> "" OrElse spalte.actKurzinfoSpalte Then
                        ' totalisierung / Formel
                        feldInhalt = spalte.getText(record)
                        typ2 = ModulDatentypen.dbFeldTyp.typText
                        ausrichtung = Windows.HorizontalAlignment.Left
                    Else
                        eigenschaft = spalte.actEigenschaft
                        ' Relation and object properties are exported as their display text rather
                        ' than their stored value.
                        If eigenschaft.actTyp = ModulObjTypConst.eigenschaftTyp.relation Or eigenschaft.actTyp = ModulObjTypConst.eigenschaftTyp.Objekt Then
                            feldInhalt = spalte.getText(record)
                            typ2 = ModulDatentypen.dbFeldTyp.typText
                        Else
                            ' Standard properties pass the raw value together with the property's
                            ' user data type, so exportZelle can format it.
                            feldInhalt = spalte.getValue(record)
                            typ2 = eigenschaft.actDatentypUser
                            Select Case typ2
                                ' Memo content is reduced to plain text; line breaks become a
                                ' space in text files, so a record stays on one line, and become
                                ' <br> in HTML.
                                Case ModulDatentypen.dbFeldTyp.typMemo
                                    feldInhalt = asciiOrRtfToString(nzStr(feldInhalt))
                                    Select Case export.actFormat
                                        Case ModulExport.exportTyp.txt
                                            feldInhalt = textErsetzen(feldInhalt, vbCrLf, " ", CompareMethod.Text)
                                        Case ModulExport.exportTyp.html
                                            feldInhalt = textErsetzen(feldInhalt, vbCrLf, "<br>", CompareMethod.Text)
                                    End Select

                                ' Currency values are rounded with betragRunden; yes/no values are
                                ' turned into their display string.
                                Case ModulDatentypen.dbFeldTyp.typWährung
                                    feldInhalt = betragRunden(nzDbl(feldInhalt))

                                Case ModulDatentypen.dbFeldTyp.typJaNein
                                    feldInhalt = dataToString(feldInhalt, typ2, True, False)
                            End Select
                            ausrichtung = getAusrichtungEigenschaft(eigenschaft)
                        End If
                    End If

                    ok = export.exportZelle(feldInhalt, typ2, ausrichtung, False)
                    If Not ok Then Exit Function

                    ' Each date column that shows age is followed by a right-aligned decimal cell
                    ' with the age computed from the date; a null date is passed on unchanged.
                    If Not spalte.actEigenschaft Is Nothing Then
                        Select Case spalte.actEigenschaft.actDatentypUser
                            Case ModulDatentypen.dbFeldTyp.typDatum, ModulDatentypen.dbFeldTyp.typDatumUhrzeit
                                If spalte.actEigenschaft.actAlterAnzeigen Then
                                    If Not isNullObj(feldInhalt) Then
                                        feldInhalt = alterBestimmen(feldInhalt)
                                    End If
                                    ok = export.exportZelle(feldInhalt, ModulDatentypen.dbFeldTyp.typDezimalzahl, Windows.HorizontalAlignment.Right, False)
                                    If Not ok Then Exit Function
                                End If
                        End Select
                    End If
                Next spalte
                ok = export.endZeile
                If Not ok Then Exit Function

                ' *** Transiente Felder touchieren
                record.reset()
            Next i

            ' Exit Function still runs the Finally block, so endExport is called on success, on
            ' every early exit and after an exception.
            exportListe = True


            Exit Function

        Catch ex As Exception
            showError(ex, 0, "")

        Finally
            ' *** Export-Datei speichern
            If export IsNot Nothing Then export.endExport()
        End Try

    End Function


    '''--------------------------------------------------------------------------------------------------
    ''' <summary>
    '''   Die Ausrichtung eines Feldes aufgrund des Datentyps bestimmen </summary>
    '''--------------------------------------------------------------------------------------------------
    Public Function getAusrichtungEigenschaft(ByVal eigenschaft As ClassObjektEigenschaft) As System.Windows.HorizontalAlignment

        ' Left is the default; only Standard properties are checked, with numbers and currency
        ' right-aligned and yes/no centered.
        getAusrichtungEigenschaft = System.Windows.HorizontalAlignment.Left

        Try

            If eigenschaft.actTyp = eigenschaftTyp.Standard Then
                ' *** Feldausrichtung bestimmen
                Select Case eigenschaft.actDatentypUser
                    Case ModulDatentypen.dbFeldTyp.typDezimalzahl, ModulDatentypen.dbFeldTyp.typGanzeZahl, ModulDatentypen.dbFeldTyp.typWährung
                        getAusrichtungEigenschaft = System.Windows.HorizontalAlignment.Right
                    Case ModulDatentypen.dbFeldTyp.typJaNein
                        getAusrichtungEigenschaft = System.Windows.HorizontalAlignment.Center
                End Select
            End If

        Catch ex As Exception
            showError(ex, 0, "")
        End Try

    End Function

End Module
