' Builds a printable table from a record set. getPrintPara asks for printer settings and
' preselects orientation from the table width, and tabelleDrucken derives a zoom factor and hands
' everything to a document object. insertZeilenInDokument fills such a document row by row: each
' data row is a horizontal StackPanel of labels built by walking the selection conditions
' recursively into sub-objects. The header, value, counting and sum routines all walk the
' conditions in the same order, so the 1-based column index and the sum index stay in step. Group
' subtotals and grand totals are kept in parallel arrays sized by getAnzahlSummenSpalten and drawn
' as positioned labels in a Grid.
Option Compare Text

Imports dalteVio
Imports elteTra
Imports System.Windows.Controls
Imports System.Windows
Imports System.Printing
Imports System.Windows.Media

Public Module ModulPrintRecordSet

    ''' <summary>
    ''' Returns True when every record up to the page limit was written, and False when the group
    ''' field is unknown, the progress object cancels or an exception is reported. Row width mirrors
    ''' the label layout, where each column adds its width plus a 2-unit right margin: widths 100
    ''' and 50 with nrDx 20 give (150 + 20 + 4) * zoom = 174 at zoom 1.
    ''' </summary>
    Public Function insertZeilenInDokument(ByVal doku As ClassFixedDokument, _
                                           ByVal nrDx As Double, _
                                           ByVal spaltenBreiten As Collection, _
                                           ByVal objektInstanz As ClassObjektRecordset, _
                                           ByVal selektion As ClassBedingungen, _
                                           ByVal gruppenFeld As String, _
                                           ByVal styleSet As ClassStyleSet, _
                                           ByVal printPara As ClassPrintPara, _
                                           ByVal fortschritt As ClassFortschritt, _
                                           ByVal zoom As Double) As Boolean
        Dim stack As StackPanel

        insertZeilenInDokument = False

        Try

            Dim applikation As ClassApplikation = objektInstanz.actApplikation
            Dim zeileHöhe As Double = styleSet.actHöhe * zoom
            Dim summenTextStyle As ClassTextStyle = styleSet.getTextStylex(ClassStyleSet.typTextStyles.styleSpaltenFuß)
            Dim gruppenStyle As ClassTextStyle = styleSet.getTextStylex(ClassStyleSet.typTextStyles.styleGruppeTitel)
            Dim zeilenBreite As Double = (getBreite(spaltenBreiten) + nrDx + spaltenBreiten.Count * 2) * zoom

            ' The number of summable displayed columns fixes the array size; with zero, no arrays
            ' are allocated and every sum step below is skipped.
            Dim summenAnzahl As Integer = getAnzahlSummenSpalten(applikation, objektInstanz.actDef, selektion, gruppenFeld)
            Dim zwischenSummen(), gesamtSummen() As Double

            If summenAnzahl > 0 Then
                ReDim zwischenSummen(summenAnzahl - 1)
                ' Both arrays start at zero; zwischenSummen is reset again at each group change,
                ' while gesamtSummen runs over the whole set.
                initZwischenSummen(zwischenSummen, summenAnzahl)
                ReDim gesamtSummen(summenAnzahl - 1)
                initZwischenSummen(gesamtSummen, summenAnzahl)
            End If

            Dim gruppenFeldDef As ClassObjektEigenschaft

            ' An empty group field disables grouping; a name that cannot be resolved aborts with a
            ' message before any row is written.
            If gruppenFeld = "" Then
                gruppenFeldDef = Nothing
            Else
                gruppenFeldDef = objektInstanz.actDef.findEigenschaft(gruppenFeld, True)
                If gruppenFeldDef Is Nothing Then
                    aBMsgBox("Gruppe '{Info1}' nicht gefunden!", gruppenFeld)
                    Return False
                End If
            End If

            Dim label As ClassLabel
            Dim nrLabel As ClassLabel
            ' Holds the group value of the previous record, starting as Nothing; values are
            ' compared through nzStr of both sides.
            Dim zeileObject As Object = Nothing
            Dim neueObject As Object
            Dim stringZeile As String
            Dim summenStyle As ClassTextStyle

            For i = 1 To objektInstanz.Count

                ' Stops once the document has passed the last requested page unless all pages were
                ' chosen; with actBisSeite 3 the loop ends when the current page number reaches 4.
                If Not printPara.actAlleSeiten And doku.actSeitenNr > printPara.actBisSeite Then Exit For

                Dim rec As ClassObjektRecord = objektInstanz.getRecord(i)

                If Not gruppenFeldDef Is Nothing Then

                    neueObject = rec.getValue(gruppenFeldDef)

                    ' Group change: the previous group's subtotal is written first (but not before
                    ' the very first record), then a header label spanning the full row width,
                    ' then the subtotals restart from zero.
                    If nzStr(neueObject) <> nzStr(zeileObject) Then

                        If summenAnzahl > 0 And i > 1 Then
                            insertSummen(applikation, styleSet, objektInstanz.actDef, selektion, gruppenFeld, doku, nrDx, spaltenBreiten, zwischenSummen, summenTextStyle, 1, zoom)
                        End If

                        ' The header text is the group value formatted for this property by the
                        ' data folder access.
                        stringZeile = applikation.actDatenordnerBenutzer.actDatenordnerZugriff.eigenschaftToString(gruppenFeldDef, neueObject, True, False, Nothing)
                        label = New ClassLabel(stringZeile, HorizontalAlignment.Left, gruppenStyle, Nothing)
                        label.Width = zeilenBreite
                        label.Height = zeileHöhe
                        ' FontSize is multiplied after the style has set it, so zoom scales text
                        ' together with widths and heights.
                        label.FontSize *= zoom

                        doku.insertZeile(label, zeilenBreite)

                        zeileObject = neueObject
                        initZwischenSummen(zwischenSummen, summenAnzahl)

                    End If

                End If

                If Not fortschritt Is Nothing Then

                    ' A False result from the progress object ends the whole job with False; rows
                    ' already inserted stay in the document.
                    If Not fortschritt.update(i, "Seite " & doku.actSeitenNr & " - Datensatz " & i & "/" & objektInstanz.Count) Then
                        Return False
                    End If

                End If

                stack = New StackPanel
                stack.Orientation = Orientation.Horizontal
                stack.Width = zeilenBreite
                stack.Height = zeileHöhe

                ' The numbering column appears only when nrDx is positive; its 2 * zoom right
                ' margin matches the gap that insertSummen adds before the first sum column.
                If nrDx > 0 Then
                    Dim zeilenStyle As ClassTextStyle = styleSet.getTextStylex(ClassStyleSet.typTextStyles.styleNummerierung)

                    nrLabel = New ClassLabel(i & ".", HorizontalAlignment.Right, zeilenStyle, Nothing)
                    nrLabel.Width = nrDx * zoom
                    nrLabel.Height = zeileHöhe
                    nrLabel.Margin = New Thickness(0, 0, 2 * zoom, 0)
                    nrLabel.FontSize *= zoom

                    stack.Children.Add(nrLabel)
                End If

                ' Styles alternate by record index: even i takes the even-row style, so record 1
                ' gets the odd-row style.
                If i Mod 2 = 0 Then
                    summenStyle = styleSet.getTextStylex(ClassStyleSet.typTextStyles.styleGeradeZeile)
                Else
                    summenStyle = styleSet.getTextStylex(ClassStyleSet.typTextStyles.styleUngeradeZeile)
                End If

                ' spalte is passed ByRef and advanced by the recursion, so nested sub-object
                ' columns keep consuming entries of spaltenBreiten from 1 onward.
                Dim spalte As Integer = 1
                insertPrintTextElemente(applikation, styleSet, stack, rec, summenStyle, selektion, gruppenFeld, spaltenBreiten, spalte, zoom)

                doku.insertZeile(stack, zeilenBreite)

                If summenAnzahl > 0 Then
                    spalte = 1
                    ' Adds this record's values after it is printed, into both arrays at once, in
                    ' the same condition order used by getAnzahlSummenSpalten.
                    updateSummen(applikation, rec, zwischenSummen, gesamtSummen, objektInstanz.actDef, selektion, gruppenFeld, spalte)
                End If

            Next

            ' After the loop the last group's subtotal is still open and is written here; grand
            ' totals follow with a 2-unit top line and a 2-unit top offset, against a 1-unit line
            ' for subtotals.
            If summenAnzahl > 0 Then

                If Not gruppenFeldDef Is Nothing Then
                    insertSummen(applikation, styleSet, objektInstanz.actDef, selektion, gruppenFeld, doku, nrDx, spaltenBreiten, zwischenSummen, summenTextStyle, 1, zoom)
                End If

                insertSummen(applikation, styleSet, objektInstanz.actDef, selektion, gruppenFeld, doku, nrDx, spaltenBreiten, gesamtSummen, summenTextStyle, 2, zoom, 2)
            End If

            Return True

        Catch ex As Exception
            elteTra.ModulMeldung.showError(ex) 'Fehler-Message

        End Try

    End Function

    ''' <summary>
    ''' Appends one label per displayed field of a record to zeilenPanel and recurses into
    ''' sub-objects with their sub-selection. When zeile is Nothing, defFallsKeineZeile supplies the
    ''' definition and empty labels are emitted, so a missing sub-object still occupies its columns
    ''' and later columns stay aligned.
    ''' </summary>
    Public Sub insertPrintTextElemente(ByVal applikation As ClassApplikation, _
                                       ByVal styleSet As ClassStyleSet, _
                                       ByVal zeilenPanel As StackPanel, _
                                       ByVal zeile As ClassObjektRecord, _
                                       ByVal textStyle As ClassTextStyle, _
                                       ByVal selektion As ClassBedingungen, _
                                       ByVal gruppenFeld As String, _
                                       ByVal spaltenBreiten As Collection, _
                                       ByRef spalte As Integer, _
                                       ByVal zoom As Double, _
                                       Optional ByVal defFallsKeineZeile As ClassObjektDefinition = Nothing)

        Try

            ' Nothing is added without conditions, or when neither a record nor a fallback
            ' definition gives a definition to work from.
            If selektion.actBedingungen Is Nothing OrElse (zeile Is Nothing And defFallsKeineZeile Is Nothing) Then Exit Sub
            Dim zeileHöhe As Double = styleSet.actHöhe * zoom

            Dim def As ClassObjektDefinition

            If zeile Is Nothing Then
                def = defFallsKeineZeile
            Else
                def = zeile.actDefinition
            End If

            For Each condi As ClassBedingung In selektion.actBedingungen

                Dim eigenschaft As ClassObjektEigenschaft = ModulObjektDefinitionEx.getBedingungEigenschaft(def, condi)

                ' An unresolved condition ends this level at once, skipping all later conditions
                ' and their columns.
                If eigenschaft Is Nothing Then Exit Sub

                If applikation.feldAnzeigen(def, eigenschaft, condi, gruppenFeld) Then

                    Dim align As HorizontalAlignment = getAusrichtungEigenschaft(eigenschaft)
                    Dim wert As String

                    If zeile Is Nothing Then
                        wert = ""
                    Else
                        wert = zeile.getText(eigenschaft, eigenschaft.actAlterAnzeigen)
                    End If

                    Dim label As ClassLabel = New ClassLabel(wert, align, textStyle, Nothing)
                    ' Width comes from the 1-based spalte entry, so spaltenBreiten must hold one
                    ' width per displayed column in this traversal order.
                    label.Width = CDbl(spaltenBreiten(spalte)) * zoom
                    label.Height = zeileHöhe
                    label.Margin = New Thickness(0, 0, 2 * zoom, 0)
                    label.FontSize *= zoom

                    zeilenPanel.Children.Add(label)
                    spalte = spalte + 1

                End If

                'jetzt Unterobjekt einfügen

                If applikation.objektAnzeigen(def, eigenschaft, condi) Then

                    Dim unterZeile As ClassObjektRecord

                    If zeile Is Nothing Then
                        unterZeile = Nothing
                    Else
                        unterZeile = zeile.getObjektZeile(eigenschaft.actGebundenAn, True, False, ModulObjTypConst.deleteAuswahl.nurAktive)
                    End If

                    ' The sub-object definition is handed down so the recursion can still lay out
                    ' empty columns when unterZeile is Nothing; the group field is passed empty,
                    ' so it filters only the top level.
                    defFallsKeineZeile = eigenschaft.getUnterObjektDefinition()

                    insertPrintTextElemente(applikation, styleSet, zeilenPanel, unterZeile, textStyle, condi.actUnterselektion, "", spaltenBreiten, spalte, zoom, defFallsKeineZeile)

                End If

            Next

        Catch ex As Exception
            elteTra.ModulMeldung.showError(ex) 'Fehler-Message

        End Try

    End Sub

    ''' <summary>
    ''' Builds the header row with the same traversal as insertPrintTextElemente, so header and
    ''' value labels get the same widths through the shared spalte counter. Header captions are
    ''' centred.
    ''' </summary>
    Public Sub insertColumControls(ByVal applikation As ClassApplikation, _
                                   ByVal styleSet As ClassStyleSet, _
                                   ByVal zeilenPanel As StackPanel, _
                                   ByVal textStyle As ClassTextStyle, _
                                   ByVal def As ClassObjektDefinition, _
                                   ByVal selektion As ClassBedingungen, _
                                   ByVal gruppenFeld As String, _
                                   ByVal bezeichnungVorsatz As String, _
                                   ByVal spaltenBreiten As Collection, _
                                   ByRef spalte As Integer, _
                                   ByVal zoom As Double)

        Try

            If selektion.actBedingungen Is Nothing Then Exit Sub
            Dim zeileHöhe As Double = styleSet.actHöhe * zoom

            For Each condi As ClassBedingung In selektion.actBedingungen

                Dim eigenschaft As ClassObjektEigenschaft = ModulObjektDefinitionEx.getBedingungEigenschaft(def, condi)
                Dim wert As String

                If eigenschaft Is Nothing Then Exit Sub

                If condi.actAlternativeBezeichnung <> "" Then         'Benutzerdefinierten Spaltenname verwenden?
                    wert = condi.actAlternativeBezeichnung
                Else
                    ' Without an alternative name, the caption is the accumulated prefix plus the
                    ' full property name.
                    wert = bezeichnungVorsatz & eigenschaft.getFullName()
                End If

                If applikation.feldAnzeigen(def, eigenschaft, condi, gruppenFeld) Then
                    Dim label As ClassLabel = New ClassLabel(wert, HorizontalAlignment.Center, textStyle, Nothing)
                    label.Width = CDbl(spaltenBreiten(spalte)) * zoom
                    label.Height = zeileHöhe
                    label.Margin = New Thickness(0, 0, 2 * zoom, 0)
                    label.FontSize *= zoom

                    zeilenPanel.Children.Add(label)
                    spalte = spalte + 1

                End If

                'jetzt Unterobjekt einfügen

                If applikation.objektAnzeigen(def, eigenschaft, condi) Then

                    ' Nested captions carry the parent caption plus a dot: a parent shown as Order
                    ' with a field Date gives Order.Date. An alternative parent name becomes the
                    ' prefix instead, and the prefix grows with each level.
                    insertColumControls(applikation, styleSet, zeilenPanel, textStyle, eigenschaft.getUnterObjektDefinition(), condi.actUnterselektion, "", wert & ".", spaltenBreiten, spalte, zoom)

                End If

            Next

        Catch ex As Exception
            elteTra.ModulMeldung.showError(ex) 'Fehler-Message

        End Try

    End Sub

    ''' <summary>
    ''' Writes one sum line as a Grid whose labels are positioned by left margin rather than by
    ''' panel flow, so columns that are not summable stay blank. summenLinieHeight is the top border
    ''' thickness of each sum label, and topOffset pushes the whole line down.
    ''' </summary>
    Public Sub insertSummen(ByVal applikation As ClassApplikation, _
                            ByVal styleset As ClassStyleSet, _
                            ByVal def As ClassObjektDefinition, _
                            ByVal selektion As ClassBedingungen, _
                            ByVal gruppenFeld As String, _
                            ByVal doku As ClassFixedDokument, _
                            ByVal nrDx As Double, _
                            ByVal spaltenBreiten As Collection, _
                            ByVal zwischenSummen() As Double, _
                            ByVal summeTextStyle As ClassTextStyle, _
                            ByVal summenLinieHeight As Double, _
                            ByVal zoom As Double, _
                            Optional ByVal topOffset As Double = 0)

        Try

            Dim spalte As Integer = 1
            Dim anzSummen As New Grid
            anzSummen.Height = doku.actStyleSet.actHöhe * zoom
            anzSummen.Margin = New Thickness(0, topOffset, 0, 0)

            Dim x As Double = nrDx * zoom               'Platz für die Nummerierung

            ' The 2 * zoom gap after the number column is added only when numbering exists,
            ' matching the data rows; nrDx 20 at zoom 1 starts the first column at x = 22.
            If x <> 0 Then
                x += 2 * zoom
            End If

            ' summenIndex and spalte both start at 1 and are advanced ByRef through the recursion.
            Dim summenIndex As Integer = 1

            doInsertSummen(applikation, styleset, zwischenSummen, gruppenFeld, anzSummen, summeTextStyle, def, selektion, summenIndex, x, summenLinieHeight, spaltenBreiten, spalte, zoom)
            doku.insertZeile(anzSummen)

        Catch ex As Exception
            elteTra.ModulMeldung.showError(ex) 'Fehler-Message

        End Try

    End Sub

    ''' <summary>
    ''' Walks the conditions in the same order as getAnzahlSummenSpalten and updateSummen.
    ''' summenIndex advances only for summable displayed fields, while x and spalte advance for
    ''' every displayed field.
    ''' </summary>
    Public Sub doInsertSummen(ByVal applikation As ClassApplikation, _
                              ByVal styleset As ClassStyleSet, _
                              ByVal zwischenSummen() As Double, _
                              ByVal gruppenFeld As String, _
                              ByVal summenGrid As Grid, _
                              ByVal textStyle As ClassTextStyle, _
                              ByVal def As ClassObjektDefinition, _
                              ByVal selektion As ClassBedingungen, _
                              ByRef summenIndex As Integer, _
                              ByRef x As Double, _
                              ByVal summenLinieHeight As Double, _
                              ByVal spaltenBreiten As Collection, _
                              ByRef spalte As Integer, _
                              ByVal zoom As Double)

        Try

            If selektion.actBedingungen Is Nothing Then Exit Sub
            Dim zeileHöhe As Double = styleset.actHöhe * zoom

            For Each condi As ClassBedingung In selektion.actBedingungen

                Dim eigenschaft As ClassObjektEigenschaft = def.findEigenschaft(condi.actGebundenAn)

                If eigenschaft Is Nothing Then Exit Sub

                If applikation.feldAnzeigen(def, eigenschaft, condi, gruppenFeld) Then

                    Dim spaltenBreite As Double = CDbl(spaltenBreiten(spalte)) * zoom
                    Dim zeichenfolge As String
                    Dim sumLabel As ClassLabel

                    If eigenschaft.isSummierbar Then
                        ' summenIndex is 1-based, hence the - 1 into the 0-based array; the value
                        ' is formatted with the field's user data type.
                        zeichenfolge = dataToString(zwischenSummen(summenIndex - 1), eigenschaft.actDatentypUser, True)
                        sumLabel = New ClassLabel(zeichenfolge, HorizontalAlignment.Right, textStyle, Nothing)
                        ' The text is right-aligned inside the label, while the label itself is
                        ' anchored left in the grid so its margin acts as an absolute x position.
                        sumLabel.HorizontalAlignment = HorizontalAlignment.Left
                        sumLabel.Margin = New Thickness(x, 0, 0, 0)

                        sumLabel.Width = spaltenBreite
                        sumLabel.Height = zeileHöhe
                        sumLabel.FontSize *= zoom
                        sumLabel.BorderBrush = Brushes.Black
                        sumLabel.BorderThickness = New Thickness(0, summenLinieHeight, 0, 0)

                        summenGrid.Children.Add(sumLabel)
                        summenIndex = summenIndex + 1

                    End If

                    ' Each displayed column moves x by its width plus the same 2 * zoom gap used
                    ' as right margin in data rows; with x = 22 and a width of 100, the next
                    ' column starts at 124.
                    x += spaltenBreite + 2 * zoom
                    spalte += 1

                End If

                'jetzt Unterobjekt einfügen

                If applikation.objektAnzeigen(def, eigenschaft, condi) Then
                    doInsertSummen(applikation, styleset, zwischenSummen, "", summenGrid, textStyle, eigenschaft.getUnterObjektDefinition(), condi.actUnterselektion, summenIndex, x, summenLinieHeight, spaltenBreiten, spalte, zoom)
                End If

            Next

        Catch ex As Exception
            elteTra.ModulMeldung.showError(ex) 'Fehler-Message

        End Try

    End Sub

    ''' <summary>
    ''' Adds one record's summable values into the subtotal and the grand total at the same index.
    ''' summenIndex advances for every summable displayed field even when the record or sub-record
    ''' is Nothing, which keeps the index in step with doInsertSummen.
    ''' </summary>
    Public Sub updateSummen(ByVal applikation As ClassApplikation, _
                            ByVal zeile As ClassObjektRecord, _
                            ByVal zwischenSummen() As Double, _
                            ByVal gesamtSummen() As Double, _
                            ByVal def As ClassObjektDefinition, _
                            ByVal selektion As ClassBedingungen, _
                            ByVal gruppenFeld As String, _
                            ByRef summenIndex As Integer)

        Dim feldDef As ClassObjektEigenschaft

        Try

            If selektion.actBedingungen Is Nothing OrElse (zeile Is Nothing And def Is Nothing) Then Exit Sub

            If Not zeile Is Nothing Then
                def = zeile.actDefinition                           'Objekt hat Vorrang vor Def (bei Unterobjekten hat Objekt einen Wert, Def nicht)
            End If

            For Each condi As ClassBedingung In selektion.actBedingungen

                feldDef = def.findEigenschaft(condi.actGebundenAn)

                If feldDef Is Nothing Then Exit Sub

                If applikation.feldAnzeigen(def, feldDef, condi, gruppenFeld) Then

                    If feldDef.isSummierbar Then
                        If Not zeile Is Nothing Then
                            ' The value is converted to Double implicitly; a value that cannot be
                            ' converted raises an exception that the catch block reports, and the
                            ' remaining fields of this record are not added.
                            Dim wert As Double = zeile.getValue(feldDef)
                            zwischenSummen(summenIndex - 1) += wert            'Summen bilden
                            gesamtSummen(summenIndex - 1) += wert            'Summen bilden
                        End If
                        summenIndex = summenIndex + 1
                    End If

                End If

                'jetzt Unterobjekt beachten

                If applikation.objektAnzeigen(def, feldDef, condi) Then
                    Dim uZeile As ClassObjektRecord

                    If zeile Is Nothing Then
                        uZeile = Nothing
                    Else
                        ' Only active sub-records are requested here; the recursion accepts
                        ' Nothing and then only advances the index.
                        uZeile = zeile.getObjektZeile(feldDef, True, True, False, ModulObjTypConst.deleteAuswahl.nurAktive)
                    End If

                    updateSummen(applikation, uZeile, zwischenSummen, gesamtSummen, feldDef.getUnterObjektDefinition(), condi.actUnterselektion, "", summenIndex)
                End If

            Next

        Catch ex As Exception
            elteTra.ModulMeldung.showError(ex) 'Fehler-Message

        End Try

    End Sub

    ''' <summary>
    ''' Counts the summable displayed fields, including those in displayed sub-objects, which gives
    ''' the size of both sum arrays; two summable top-level fields plus one in a sub-object give 3.
    ''' </summary>
    Public Function getAnzahlSummenSpalten(ByVal applikation As ClassApplikation, _
                                           ByVal def As ClassObjektDefinition, _
                                           ByVal selektion As ClassBedingungen, _
                                           ByVal gruppenFeld As String) As Integer

        getAnzahlSummenSpalten = 0

        Try

            If selektion.actBedingungen Is Nothing Then Exit Function

            For Each condi As ClassBedingung In selektion.actBedingungen

                Dim feldDef As ClassObjektEigenschaft = def.findEigenschaft(condi.actGebundenAn)

                ' An unresolved property stops counting at this level and returns what has been
                ' counted so far.
                If feldDef Is Nothing Then Exit Function

                If applikation.feldAnzeigen(def, feldDef, condi, gruppenFeld) Then
                    If feldDef.isSummierbar Then getAnzahlSummenSpalten += 1
                End If

                If applikation.objektAnzeigen(def, feldDef, condi) Then                'jetzt Unterobjekt einfügen. nur das ist hilfreich.
                    'Selektion in Unterobjekten

                    getAnzahlSummenSpalten += getAnzahlSummenSpalten(applikation, feldDef.getUnterObjektDefinition(), condi.actUnterselektion, "")

                End If

            Next

        Catch ex As Exception
            elteTra.ModulMeldung.showError(ex) 'Fehler-Message

        End Try

    End Function

    ''' <summary>
    ''' Zeroes the first anzahl entries in place; arrays are reference types, so the caller's array
    ''' is reset. With anzahl 0 the loop does nothing.
    ''' </summary>
    Public Sub initZwischenSummen(ByVal zwischenSummen() As Double, ByVal anzahl As Integer)

        Try

            For i = 0 To anzahl - 1
                zwischenSummen(i) = 0
            Next

        Catch ex As Exception
            elteTra.ModulMeldung.showError(ex) 'Fehler-Message

        End Try

    End Sub

    ''' <summary>
    ''' Shows the print dialog with page ranges enabled and orientation preselected from the table
    ''' width. Returns the chosen settings wrapped in ClassPrintPara, or Nothing when the dialog is
    ''' not confirmed or an error is reported.
    ''' </summary>
    Public Function getPrintPara(ByVal dx As Double) As ClassPrintPara
        Dim paraForm As PrintDialog = New PrintDialog

        getPrintPara = Nothing

        Try

            paraForm.UserPageRangeEnabled = True
            paraForm.PageRangeSelection = PageRangeSelection.AllPages

            Dim capabilities As PrintCapabilities = paraForm.PrintQueue.GetPrintCapabilities(paraForm.PrintTicket)

            ' Portrait is kept when the table width dx fits the oriented page width, otherwise
            ' landscape is preselected. The capability value is nullable, so reading Value when it
            ' is empty throws and ends in the catch block with Nothing returned.
            If dx <= capabilities.OrientedPageMediaWidth.Value Then
                paraForm.PrintTicket.PageOrientation = PageOrientation.Portrait
            Else
                paraForm.PrintTicket.PageOrientation = PageOrientation.Landscape
            End If

            If Not paraForm.ShowDialog() Then Exit Function

            getPrintPara = New ClassPrintPara(paraForm)

        Catch ex As Exception
            elteTra.ModulMeldung.showError(ex) 'Fehler-Message

        End Try

    End Function

    ''' <summary>
    ''' Runs a complete print: computes the table width, gets printer settings, chooses a zoom
    ''' factor, builds the document behind a wait window and prints it. An empty record set or an
    ''' unconfirmed dialog ends it without printing.
    ''' </summary>
    Public Sub tabelleDrucken(ByVal styleset As ClassStyleSet, _
                              ByVal vaterWindow As Window, _
                              ByVal objektInstanz As ClassObjektRecordset, _
                              ByVal nrDx As Double, _
                              ByVal spaltenBreiten As Collection, _
                              ByVal info As String, _
                              ByVal selektion As ClassBedingungen, _
                              ByVal gruppenFeld As String, _
                              Optional ByVal fortschritt As ClassFortschritt = Nothing)

        Dim fixedDokument As ClassPrintRecordSet
        Dim printPara As ClassPrintPara
        Dim tabellenBreite As Double
        Dim scale As Double = 1
        Dim wait As FormularWait

        Try

            If objektInstanz.count = 0 Then Exit Sub

            tabellenBreite = nrDx

            ' Same width formula as the rows, nrDx plus each column and its 2-unit gap: 20 + (100
            ' + 2) + (50 + 2) = 174.
            For Each d As Double In spaltenBreiten
                tabellenBreite += 2 + d
            Next

            printPara = getPrintPara(tabellenBreite)
            If printPara Is Nothing Then Exit Sub

            ' Without a scaling factor in the ticket, wider tables shrink to the printable width:
            ' 174 against 150 gives scale 150 / 174 ≈ 0.862. Narrower tables, or a printable width
            ' of 0, keep scale 1. A user-set factor is read as a percent instead and then cleared
            ' from the ticket, so it reaches the layout only through scale.
            If printPara.actDruckTicket.PageScalingFactor Is Nothing Then
                If tabellenBreite > printPara.actDruckDx And printPara.actDruckDx <> 0 Then scale = printPara.actDruckDx / tabellenBreite
            Else
                scale = printPara.actDruckTicket.PageScalingFactor / 100
                printPara.actDruckTicket.PageScalingFactor = Nothing
            End If

            fixedDokument = New ClassPrintRecordSet(styleset, objektInstanz, printPara, nrDx, spaltenBreiten, info, selektion, gruppenFeld, scale)

            wait = openWait(vaterWindow, "Liste drucken", objektInstanz.count)

            Dim erstellt As Boolean = fixedDokument.create(fortschritt)
            wait.closeWait()

            ' When creation reports failure, the wait window is already closed and nothing is
            ' printed.
            If Not erstellt Then Exit Sub

            fixedDokument.print("Liste drucken")

        Catch ex As Exception
            elteTra.ModulMeldung.showError(ex) 'Fehler-Message

        End Try

    End Sub

    ''' <summary>
    ''' Sums the raw column widths without gaps or numbering, converting each collection item to
    ''' Double; insertZeilenInDokument adds those parts itself.
    ''' </summary>
    Public Function getBreite(ByVal spaltenBreiten As Collection) As Double
        Dim s As Double

        getBreite = 0

        Try

            For Each s In spaltenBreiten
                getBreite = getBreite + s
            Next

        Catch ex As Exception
            elteTra.ModulMeldung.showError(ex) 'Fehler-Message

        End Try

    End Function

End Module
