' Opens Excel workbooks through COM automation, fills placeholders written in curly braces in
' their page headers, footers and cells with values from data records, and exports a workbook to
' PDF. openExcelDokument attaches to a running Excel instance or starts one, and returns the
' opened workbook, which is the input that excelPlatzhalterErsetzen and saveExcelAsPDF take.
' excelPlatzhalterErsetzen walks the visible sheets, expands sub-list template rows into one row
' per loaded record, hands every other found cell to doExcelPlatzhalterErsetzenZellen, and finally
' saves the workbook. Option Compare Text makes the = comparisons in this module, such as the
' '.#}' suffix test, ignore case.
Option Compare Text

Imports dalteVio
Imports elteTra
Imports dalteVio.ModulExtensions
Imports elteTra.ModulObjektExtensions
Imports elteTra.ModulDatentypenSystem
Imports elteTra.ModulDatentypen
Imports elteTra.ModulObjTypConst
Imports dalteVio.ClassCommandControl
Imports dalteVio.ModulStandardLibrary
Imports elteTra.ModulMeldung
Imports elteTra.ClassObjekt
Imports dalteVio.ClassObject
Imports elteTra.ModulCOM
Imports elteTra.ClassObjektDefinition
Imports dalteVio.ModulObjektDefinitionEx
Imports dalteVio.ClassObjektRecordset
Imports elteTra.ClassObjektEigenschaft
Imports dalteVio.ClassObjektAuswahl
Imports dalteVio.ClassObjektRecord

Imports System.Reflection.Missing
Imports System.Runtime.InteropServices.Marshal

Public Module ModulExcel

    ''' <summary>
    ''' excelApp is ByRef: when the caller passes Nothing, it receives the instance that was used.
    ''' isNewExcel is set to True only when this call started Excel, and Quit is called on failure
    ''' only in that case. The result is Nothing when Open yields no workbook or throws.
    ''' </summary>
    Public Function openExcelDokument(ByRef excelApp As Excel.Application, ByVal Datei As String, Optional ByVal excelVisible As Boolean = True, Optional ByVal flagReadOnly As Boolean = False, Optional ByRef isNewExcel As Boolean = False) As Excel.Workbook
        Dim excelBook As Excel.Workbook = Nothing
        Try

            If excelApp Is Nothing Then
                excelApp = getRunningExcelApplication()
                ' A running Excel whose Visible state differs from the requested one is left
                ' alone, and a fresh instance is started instead.
                If excelApp Is Nothing OrElse excelApp.Visible <> excelVisible Then
                    excelApp = New Excel.ApplicationClass
                    isNewExcel = True
                End If
            End If

            excelBook = excelApp.Workbooks.Open(Datei, [ReadOnly]:=flagReadOnly)

            If excelBook Is Nothing Then
                If isNewExcel Then excelApp.Quit()
                GoTo ExitProc
            End If
            If excelVisible Then
                ' The window is minimized, shown, activated and then maximized, so a visible
                ' workbook ends up in a maximized, active window.
                excelApp.WindowState = Excel.XlWindowState.xlMinimized
                excelApp.Visible = True
                excelApp.ActiveWindow.Activate()
                excelApp.WindowState = Excel.XlWindowState.xlMaximized
            Else
                excelApp.Visible = False
            End If

        Catch ex As Exception
            showError(ex)
            ' excelBook keeps whatever it held when the error occurred, so a failure before or
            ' inside Open returns Nothing.
            If isNewExcel AndAlso Not excelApp Is Nothing Then excelApp.Quit()
        End Try
ExitProc:
        Return excelBook
    End Function

    Private Function getRunningExcelApplication() As Excel.Application
        Dim excelApp As Excel.Application = Nothing
        Try
            ' GetActiveObject throws when no Excel instance is registered as running; the empty
            ' Catch turns that into a Nothing result.
            excelApp = CType(GetActiveObject("Excel.Application"), Excel.Application)
        Catch ex As Exception
        End Try
        Return excelApp
    End Function

    ''' <summary>
    ''' Returns True only after every processed sheet is done and the workbook is saved. Any failed
    ''' replacement, a Nothing recordset or an unknown sub-list leaves it False and skips Save, but
    ''' the Finally block still releases the COM references.
    ''' </summary>
    Public Function excelPlatzhalterErsetzen(excelBook As Excel.Workbook, platzhalterObj As ClassPlatzhalterErsetzen, zeileOrg As ClassObjektRecord, zeileAlternative As ClassObjektRecord) As Boolean
        Dim bereichErsetzt As String = ""
        excelPlatzhalterErsetzen = False
        Dim bereich As Excel.Range = Nothing
        Dim sheet As Excel.Worksheet = Nothing
        Dim tplZeile As Excel.Range = Nothing
        Try
            ' The global option defaults to True and decides whether columns are auto-fitted after
            ' each sheet.
            Dim withAutoFitColumns As Boolean = CBool(platzhalterObj.actApplikation.getGlobalUserOption("System", "AutoFitColumns", dbFeldTyp.typJaNein, True))

            ' The original record's instance is later passed to the relation to build the
            ' selection for sub-list records.
            Dim defaultInstanz As String = zeileOrg.actIDInstanz
            Dim exceptionList As String = getLizenzKundennummer(platzhalterObj.actApplikation)
            Dim i As Integer
            Dim sheetCount As Integer
            If exceptionList = "15480" Or exceptionList = "11188" Then
                ' bei bestimmten Kunden nur die erste Seite bearbeiten
                sheetCount = 1
            Else
                sheetCount = excelBook.Worksheets.Count
            End If
            For i = 1 To sheetCount
                sheet = excelBook.Worksheets.Item(i)
                ' Hidden sheets are skipped. Selecting the sheet makes it active, which the later
                ' row Select and Selection.Copy calls need.
                If sheet.Visible = Excel.XlSheetVisibility.xlSheetVisible Then
                    sheet.Select()
                    ' nun werden Headers/Footers geholt und die Platzhalter ersetzt
                    Dim value As String
                    value = sheet.PageSetup.LeftFooter
                    ' Only texts containing '{' are passed on; the same variable serves as input
                    ' and output of the replacement.
                    If value.ContainsCI("{") Then
                        If Not platzhalterObj.platzhalterErsetzenText(value, value, zeileOrg, zeileAlternative) Then Exit Function
                        sheet.PageSetup.LeftFooter = value
                    End If
                    value = sheet.PageSetup.CenterFooter
                    If value.ContainsCI("{") Then
                        If Not platzhalterObj.platzhalterErsetzenText(value, value, zeileOrg, zeileAlternative) Then Exit Function
                        sheet.PageSetup.CenterFooter = value
                    End If
                    value = sheet.PageSetup.RightFooter
                    If value.ContainsCI("{") Then
                        If Not platzhalterObj.platzhalterErsetzenText(value, value, zeileOrg, zeileAlternative) Then Exit Function
                        sheet.PageSetup.RightFooter = value
                    End If
                    value = sheet.PageSetup.LeftHeader
                    If value.ContainsCI("{") Then
                        If Not platzhalterObj.platzhalterErsetzenText(value, value, zeileOrg, zeileAlternative) Then Exit Function
                        sheet.PageSetup.LeftHeader = value
                    End If
                    value = sheet.PageSetup.CenterHeader
                    If value.ContainsCI("{") Then
                        If Not platzhalterObj.platzhalterErsetzenText(value, value, zeileOrg, zeileAlternative) Then Exit Function
                        sheet.PageSetup.CenterHeader = value
                    End If
                    value = sheet.PageSetup.RightHeader
                    If value.ContainsCI("{") Then
                        If Not platzhalterObj.platzhalterErsetzenText(value, value, zeileOrg, zeileAlternative) Then Exit Function
                        sheet.PageSetup.RightHeader = value
                    End If

                    ' Taken once per sheet, before rows are inserted; it limits how many cells of
                    ' a sub-list template row are read.
                    Dim colCount As Integer = sheet.UsedRange.Columns.Count
                    bereich = sheet.Cells.Find("{")
                    If Not bereich Is Nothing Then
                        Dim row As Integer
                        Dim col As Integer
                        Do
                            Dim platzhalter As String
                            row = bereich.Row
                            col = bereich.Column
                            platzhalter = nzStr(bereich.Value)
                            ' A cell such as '{Pos.#}' marks a template row: its length is 7, so
                            ' Mid(p, 2, 7 - 4) yields 'Pos', the relation name.
                            If Left(platzhalter, 1) = "{" And Right(platzhalter, 3) = ".#}" Then
                                ' Ersetzung für Unterlisten

                                ' in Spalten 1 - n (vereinbarungsgemäß) steht die Unterliste, in Zeilen dann die einzelnen Zeilen der Unterliste

                                ' der erste Platzhalter muss folgendermassen aussehen: '{index.#}' wobei index als Zahl angegeben sein muss
                                Dim ersterPlatzhalter As String
                                ersterPlatzhalter = Mid(platzhalter, 2, Len(platzhalter) - 4)

                                Dim hierarchieDefinition As ClassObjektDefinition = Nothing
                                Dim hierarchie As ClassObjektEigenschaft

                                hierarchie = findRelationInclAbleitungen(zeileOrg.actDefinition, ersterPlatzhalter, hierarchieDefinition)
                                ' The relation and its definition must both be found; otherwise a
                                ' message is shown and the function leaves with False and without
                                ' saving.
                                If hierarchie Is Nothing Or hierarchieDefinition Is Nothing Then
                                    aBMsgBox("Ungültige Unterliste '{Info1}'", ersterPlatzhalter)
                                    GoTo ExitFunction
                                End If

                                Dim RowMax As Integer = row
                                ' RowMax starts at the template row, and bereichErsetzt keeps its
                                ' address, e.g. '5:5' for row 5, so that the same row is copied
                                ' for every record.
                                bereichErsetzt = CStr(RowMax) & ":" & CStr(RowMax)

                                Dim optionObjektAuswahlValue As New Collection

                                ' jetzt werden die weiteren Platzhalter geholt und zwischengespeichert
                                For j As Integer = 1 To colCount
                                    ' The raw texts of the template row are cached first, because
                                    ' the generated rows are overwritten cell by cell from these
                                    ' texts.
                                    bereich = sheet.Cells(RowMax, j)
                                    platzhalter = nzStr(bereich.Value)
                                    optionObjektAuswahlValue.Add(platzhalter)
                                Next

                                ' in die Zeile einen tiefer gehen
                                RowMax = RowMax + 1
                                Dim selektionsListe As String
                                ' Only active records of the related definition are loaded, with
                                ' all fields. With zero records the loop does nothing and the
                                ' template row is simply deleted.
                                selektionsListe = hierarchie.getRelationSelektion(defaultInstanz)
                                Dim unterlisten As ClassObjektRecordset
                                unterlisten = platzhalterObj.actApplikation.loadRecords(hierarchieDefinition, "*", selektionsListe, "", 0, True, deleteAuswahl.nurAktive)
                                If unterlisten Is Nothing Then Exit Function
                                For index As Integer = 1 To unterlisten.Count
                                    Dim zeileUntereList As ClassObjektRecord
                                    zeileUntereList = unterlisten.getRecord(index)
                                    bereich = sheet.Cells(RowMax, 1)
                                    tplZeile = sheet.Rows(bereichErsetzt)
                                    tplZeile.Select()
                                    ' The template row is copied on each pass. It stays in place
                                    ' because every insert happens below it.
                                    CType(excelBook.Application.Selection, Excel.Range).Copy()

                                    tplZeile = sheet.Rows(CStr(RowMax) & ":" & CStr(RowMax))
                                    tplZeile.Select()
                                    ' While Excel is in copy mode, EntireRow.Insert inserts the
                                    ' copied row, formats included, at RowMax and shifts lower
                                    ' rows down. With the template at row 5, records land in rows
                                    ' 6, 7 and so on.
                                    bereich.EntireRow.Insert(Shift:=Excel.XlInsertShiftDirection.xlShiftDown)

                                    ' nun die Werte holen und einsetzen
                                    For j As Integer = 1 To optionObjektAuswahlValue.Count
                                        platzhalter = optionObjektAuswahlValue.Item(j)
                                        Dim text As String
                                        text = ""
                                        Dim zellWert As Object = Nothing
                                        ' Cells of two characters or fewer keep the copied
                                        ' template content. Column 1 gets the running number
                                        ' instead, e.g. '3.' for the third record.
                                        If platzhalter.Length > 2 Then
                                            If j = 1 Then
                                                zellWert = CStr(index) & "."
                                            ElseIf Not (platzhalter.StartsWith("{") And platzhalter.EndsWith("}")) Or Mid(platzhalter, 2, platzhalter.Length - 2).Contains("{") Then
                                                If Not platzhalterObj.platzhalterErsetzenText(platzhalter, text, zeileUntereList, Nothing) Then Exit Function
                                                zellWert = Replace(text, vbCrLf, vbLf)
                                            Else
                                                ' A lone placeholder such as '{Menge}' is reduced to
                                                ' 'Menge', and its value object is written as it is
                                                ' rather than as text.
                                                platzhalter = Mid(platzhalter, 2, platzhalter.Length - 2)
                                                If Not platzhalterObj.getPlatzhalterValue(platzhalter, zellWert, zeileUntereList, Nothing, Nothing) Then Exit Function
                                            End If

                                            bereich = sheet.Cells(RowMax, j)
                                            bereich.Value = zellWert
                                        End If
                                    Next

                                    RowMax = RowMax + 1
                                Next

                                ' am Ende noch die Vorlagen-Zeile löschen
                                bereich = sheet.Cells(row, 1)
                                tplZeile = bereich.EntireRow
                                ' Deleting the template row shifts the generated rows up by one,
                                ' so the first of them now sits at the original row.
                                tplZeile.Delete()

                                ' das war's auch schon, weiter mit der nächsten Zieldefinition
                                bereich = sheet.Cells(row, 1)
                                ' col = 0 marks that a sub-list was expanded; the stop test below
                                ' then cannot treat (row, 1) as already processed.
                                col = 0
                            Else
                                If Not doExcelPlatzhalterErsetzenZellen(bereich, zeileOrg, zeileAlternative, platzhalterObj) Then Exit Function
                            End If

                            ' After a sub-list expansion, Find is skipped if cell (row, 1) still
                            ' contains '{', so the next pass processes that cell itself. Otherwise
                            ' the search goes on after the current cell.
                            If col > 0 OrElse Not nzStr(bereich.Value).Contains("{") Then
                                ' Find with After wraps around to the top of the range. The loop
                                ' stops once the hit lies at or before the last processed cell,
                                ' e.g. after (4, 2) a hit at (2, 1) ends it. Replaced cells
                                ' normally no longer contain '{' and are not found again.
                                bereich = sheet.UsedRange.Find("{", bereich)
                            End If
                        Loop While Not bereich Is Nothing AndAlso Not (bereich.Row < row Or bereich.Row = row And bereich.Column <= col)
                    End If
                    If withAutoFitColumns Then
                        excelSpaltenAnpassen(sheet)
                    End If
                End If
            Next
            ' The first sheet is selected again, if visible, before Save, so the file is stored
            ' with that sheet active.
            sheet = excelBook.Worksheets.Item(1)
            If sheet.Visible = Excel.XlSheetVisibility.xlSheetVisible Then sheet.Select()
            excelBook.Save()

            excelPlatzhalterErsetzen = True
        Catch ex As Exception
            showError(ex)
        Finally
            ' Runs on Exit Function, on the GoTo out of the Try block and on errors alike, and
            ' releases the last Range, Worksheet and row objects held here.
            releaseComObject(bereich)
            releaseComObject(sheet)
            releaseComObject(tplZeile)
        End Try
' Reached through GoTo when a sub-list is invalid; the return value is still False.
ExitFunction:
    End Function

    ' die Platzhalter aus dem Range werden gefunden und ersetzt
    Private Function doExcelPlatzhalterErsetzenZellen(zellen As Excel.Range, zeileOrg As ClassObjektRecord,
                                                      zeileAlternative As ClassObjektRecord,
                                                      platzhalterObj As ClassPlatzhalterErsetzen) As Boolean
        ' Processes each cell of the given range. excelPlatzhalterErsetzen passes a single found
        ' cell. Returns False on the first failed replacement or on an exception.
        Dim value As Object = Nothing
        doExcelPlatzhalterErsetzenZellen = False
        Try
            Dim platzhalter As String
            Dim bereich As Excel.Range
            Dim objPic As Excel.Picture
            For Each bereich In zellen.Cells
                platzhalter = nzStr(bereich.Value)
                ' The shortest possible placeholder, '{x}', has three characters, so shorter cell
                ' texts are left untouched.
                If platzhalter.Length > 2 Then
                    Dim text As String : text = ""
                    Dim pictures As New Collection
                    ' '{A} {B}' starts and ends with braces, but its inner part 'A} {B' still
                    ' contains '{', so it goes through text replacement. That path can also
                    ' collect picture file paths in pictures.
                    If Not (platzhalter.StartsWith("{") And platzhalter.EndsWith("}")) Or Mid(platzhalter, 2, platzhalter.Length - 2).Contains("{") Then
                        If Not platzhalterObj.platzhalterErsetzenText(platzhalter, text, zeileOrg, zeileAlternative, pictures) Then Exit Function
                        value = text
                    Else
                        Dim fPlatzhalter As ClassPlatzhalterZelle = Nothing
                        platzhalter = Mid(platzhalter, 2, platzhalter.Length - 2)
                        If Not platzhalterObj.getPlatzhalterValue(platzhalter, value, zeileOrg, zeileAlternative, fPlatzhalter) Then Exit Function
                        If Not fPlatzhalter Is Nothing Then
                            ' Yes/no values are turned into their display text through
                            ' dataToString instead of being written as raw values.
                            If fPlatzhalter.actDatentyp = dbFeldTyp.typJaNein Then
                                value = dataToString(value, dbFeldTyp.typJaNein, True)
                            End If
                        End If
                    End If

                    bereich.Value = value
                    If pictures.Count > 0 Then
                        For Each picFile As String In pictures
                            ' Each collected picture is inserted into the cell's worksheet and
                            ' stretched to the cell's position and size. Several pictures for one
                            ' cell therefore lie on top of each other.
                            objPic = CType(zellen.Worksheet.Pictures.Insert(picFile), Excel.Picture)
                            If Not objPic Is Nothing Then
                                objPic.Left = nzDbl(bereich.Left)
                                objPic.Top = nzDbl(bereich.Top)
                                objPic.Width = nzDbl(bereich.Width)
                                objPic.Height = nzDbl(bereich.Height)
                            End If
                        Next
                    End If
                End If
            Next
            objPic = Nothing

            doExcelPlatzhalterErsetzenZellen = True
        Catch ex As Exception
            showError(ex)
        End Try
ExitFunction:
    End Function

    Private Sub excelSpaltenAnpassen(ByVal sheet As Excel.Worksheet)
        Try
            ' Errors are only shown, not passed on, so a failed auto-fit does not make the
            ' placeholder replacement fail.
            sheet.UsedRange.Columns.AutoFit()
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    Public Function saveExcelAsPDF(ByVal excelDoku As Excel.Workbook, ByVal pdfDatei As String) As Boolean
        saveExcelAsPDF = False
        Try
            ' A late-bound call through CObj. Any exception is swallowed without a message and
            ' leaves the result False.
            CObj(excelDoku).ExportAsFixedFormat(0, pdfDatei)
            saveExcelAsPDF = True
        Catch ex As Exception
        End Try
    End Function

End Module
