' Groups the records of a query by one statistics field and shows each group as a row with its
' count, its percent share and a proportional bar. An optional sum field adds a sum, a sum percent
' and a second bar to each row. calcWerte must run first: it loads the records sorted by that
' field, cuts them into groups of consecutive equal values and fills actBalken and the totals.
' createGrafik then builds the screen rows from actBalken, drucken lays out the same rows in a
' printable document, and exportStatistik writes them to a tab-separated file. Option Compare Text
' makes the string comparison that detects a group change case-insensitive, so values differing
' only in case fall into one group.
Option Compare Text
Imports System.Windows.Media
Imports System.Windows
Imports Microsoft.Win32
Imports Microsoft.VisualBasic
Imports dalteVio
Imports elteTra
Imports System.Windows.Controls

''' <summary>
''' Klasse ClassStatistik
''' </summary>
Public Class ClassStatistik
    Inherits ClassScrollTable
    ''' <summary>
    ''' Width of the label column holding each group's text, used on screen, in print and as the
    ''' left indent of the printed footer.
    ''' </summary>
    Const statInfoDx As Integer = 300
    ''' <summary>
    ''' Width of the count column; the footer's total count uses the same width so it lines up
    ''' beneath.
    ''' </summary>
    Const statAnzahlDx As Integer = 70
    ''' <summary>
    ''' Width of the sum column; it is also the factor in the count percentage, where its value of
    ''' 100 turns a fraction into percent.
    ''' </summary>
    Const statSummenDx As Integer = 100
    ''' <summary>
    ''' Width of each percent column; it is the 60 added to several width sums below.
    ''' </summary>
    Const statProzentDx As Integer = 60
    ''' <summary>
    ''' Full bar width in pixels, given to the group with the largest count or sum; smaller groups
    ''' get a proportional share.
    ''' </summary>
    Const statBalkenDx As Integer = 150

    ''' <summary>
    ''' Horizontal gap used only in the printed layout, between label and data and as extra page
    ''' width.
    ''' </summary>
    Const statOffsetX As Integer = 8
    Const statOffsetY As Integer = 8

    ''' <summary>
    ''' Raised only through raiseOpenEintrag, so handler exceptions are reported instead of reaching
    ''' the caller.
    ''' </summary>
    Public Event openEintrag(abfrage As ClassAbfrage)

    Public actApplikationUI As ClassApplikationUI
    Public actAbfrage As ClassAbfrage
    Public actDatumTyp As ModulStatistik.statDatumTyp
    ''' <summary>
    ''' Bars keyed by the sort key built in insertBalken, so their order here is the display order;
    ''' createGrafik walks it forward or backward depending on the descending flag.
    ''' </summary>
    Public actBalken As ClassSortedList = New ClassSortedList
    ''' <summary>
    ''' Sum over all groups, added up by insertBalken through ByRef; it is the base of each sum
    ''' percentage and the total in the footer.
    ''' </summary>
    Public actGesamtSumme As Double
    ''' <summary>
    ''' Largest single group sum; the sum bars are scaled against it, so the largest group fills
    ''' statBalkenDx.
    ''' </summary>
    Public actMaxSumme As Double

    ''' <summary>
    ''' Number of loaded records, the base of each count percentage and the total count in the
    ''' footer.
    ''' </summary>
    Public actGesamtAnzahl As Integer
    ''' <summary>
    ''' Largest group count; the count bar of that group is exactly statBalkenDx wide.
    ''' </summary>
    Public actMaxAnzahl As Integer
    Public actSummenEigenschaft As ClassObjektEigenschaft
    Public actStatistikEigenschaft As ClassObjektEigenschaft
    ''' <summary>
    ''' WithEvents so the document's createKopf event reaches actFixedDokument_insertKopf, which
    ''' supplies the column header for each printed page.
    ''' </summary>
    Dim WithEvents actFixedDokument As ClassFixedDokument

    ''' <summary>
    ''' Stores the context and resolves both field names against the query definition; the widget
    ''' layout is ready even when a field cannot be found.
    ''' </summary>
    Public Sub New(applikationUI As ClassApplikationUI, abfrage As ClassAbfrage, datumTyp As ModulStatistik.statDatumTyp)
        Try
            actApplikationUI = applikationUI
            actAbfrage = abfrage
            actDatumTyp = datumTyp

            ' Equal margins on the header, data and footer parts keep the info and data columns of
            ' all three areas aligned.
            actKopf.Margin = New Thickness(0, 8, 0, 0)
            actFuss.Margin = New Thickness(0, 8, 0, 0)
            actKopf.actInfoPanel.Margin = New Thickness(0, 0, 8, 8)
            actDaten.actInfoPanel.Margin = New Thickness(0, 0, 8, 8)
            actFuss.actInfoPanel.Margin = New Thickness(0, 0, 8, 8)
            actKopf.actDatenPanel.Margin = New Thickness(0, 0, 8, 8)
            actDaten.actDatenPanel.Margin = New Thickness(0, 0, 8, 8)
            actFuss.actDatenPanel.Margin = New Thickness(0, 0, 8, 8)

            ' The statistics field is mandatory: if it is not found, a message is shown and the
            ' constructor returns, leaving actStatistikEigenschaft as Nothing, which makes
            ' calcWerte return False.
            Dim def = ModulApplikationExt.getAbfrageDef(actApplikationUI.actApplikation, abfrage)
            actStatistikEigenschaft = def.findEigenschaft(abfrage.actStatistikFeld, True)
            If actStatistikEigenschaft Is Nothing Then
                ModulMeldung.aBMsgBox("Statistik-Feld '{Info1}' nicht gefunden", abfrage.actStatistikFeld, "", "", False, MessageBoxImage.None, False)
                Return
            End If
            ' An empty sum field name means a statistics without sums; every sum column is then
            ' left out.
            If abfrage.actSummenFeld = "" Then
                actSummenEigenschaft = Nothing
            Else
                actSummenEigenschaft = def.findEigenschaft(abfrage.actSummenFeld, True)
                ' An unknown sum field is only reported; construction goes on with
                ' actSummenEigenschaft as Nothing, exactly like a statistics without sums.
                If actSummenEigenschaft Is Nothing Then
                    ModulMeldung.aBMsgBox("Summen-Feld '{Info1}' nicht gefunden", abfrage.actSummenFeld, "", "", False, MessageBoxImage.None, False)
                End If
            End If
        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")
        End Try
    End Sub

    ''' <summary>
    ''' Returns Nothing when resolving the definition throws, after the error has been shown.
    ''' </summary>
    Public Function getDef() As ClassObjektDefinition
        Dim objDef As ClassObjektDefinition = Nothing
        Try
            objDef = ModulApplikationExt.getAbfrageDef(actApplikationUI.actApplikation, actAbfrage)

        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")
        End Try
        Return objDef
    End Function

    Public Sub raiseOpenEintrag(abfrage As ClassAbfrage)
        Try
            RaiseEvent openEintrag(abfrage)
        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")
        End Try
    End Sub

    ''' <summary>
    ''' Ermittelt alle Werte der Statistik
    ''' </summary>
    Public Function calcWerte(fortschritt As ClassFortschritt) As Boolean
        ' Walks the sorted records once and closes a group whenever the group value changes, so
        ' equal values must arrive next to each other; the last* variables hold the open group
        ' until insertBalken receives it.
        Dim flagOk As Boolean = False
        Dim records As ClassObjektRecordset
        Dim record As ClassObjektRecord
        Dim i As Integer
        Dim lastWert As Object = Nothing
        Dim lastInfo As String = ""
        Dim lastSortKey As String = ""
        Dim lastAnzahl As Integer = 0
        Dim lastSumme As Double = 0
        Dim val As Double
        Dim wert As Object

        Try
            ' Without a statistics field there is nothing to group by, and the result stays False.
            If actStatistikEigenschaft Is Nothing Then Exit Try
            Dim groupBy As String = actAbfrage.actStatistikFeld
            ' The selection holds only the id, the statistics field and, when set, the sum field,
            ' which is all the grouping reads.
            Dim select1 = "system_ID," & actAbfrage.actStatistikFeld
            If actAbfrage.actSummenFeld <> "" Then select1 &= "," & actAbfrage.actSummenFeld

            If fortschritt IsNot Nothing Then
                ' A False from the progress object means the user cancelled; the method then
                ' returns False without building any bar.
                If fortschritt.update(0, "Daten für Statistik laden ...", 0) = False Then Exit Try
            End If
            ' Rekorde auf Server sortiert laden
            records = actApplikationUI.actApplikation.loadRecords(ModulApplikationExt.getAbfrageDef(actApplikationUI.actApplikation, actAbfrage), select1, actAbfrage.actSelektion, groupBy, 0, True, Nothing)
            ' A load that returns Nothing also gives False and leaves the totals from any earlier
            ' run untouched.
            If records Is Nothing Then Exit Try
            actGesamtSumme = 0
            actMaxSumme = 0
            actMaxAnzahl = 0
            ' Total count is the number of records, not of groups; the percent columns use it as
            ' their base.
            actGesamtAnzahl = records.Count
            If fortschritt IsNot Nothing Then
                fortschritt.setCount(actGesamtAnzahl)
            End If
            Dim val1 As String
            Dim gruppenWert As String

            For i = 1 To actGesamtAnzahl
                If fortschritt IsNot Nothing Then
                    If fortschritt.update(i, "", 0) = False Then Exit Try
                End If
                record = records.getRecord(i)
                wert = record.getValue(actStatistikEigenschaft)
                val1 = record.getText(actStatistikEigenschaft, False)
                ' Numeric values get a sort key zero-padded to twelve digits so text order matches
                ' numeric order, e.g. 42 becomes "000000000042" and sorts before "000000000100";
                ' all other types sort by their display text.
                Select Case actStatistikEigenschaft.actDatentypUser
                    Case dbFeldTyp.typGanzeZahl, dbFeldTyp.typDezimalzahl, dbFeldTyp.typGanzeZahl
                        gruppenWert = CInt(wert).ToString("000000000000")
                    Case Else
                        gruppenWert = val1
                End Select
                ' For date fields the value is coarsened to the chosen granularity before
                ' comparison, so all records in the same year, month or day share one group value,
                ' and the label and sort key are rebuilt to match.
                If wert IsNot Nothing Then
                    Select Case actStatistikEigenschaft.actDatentypUser
                        Case dbFeldTyp.typDatum, dbFeldTyp.typDatumUhrzeit
                            Dim tag As DateTime
                            Select Case actDatumTyp
                                Case ModulStatistik.statDatumTyp.jahr
                                    ' Year mode replaces the date by the year number, so the group
                                    ' key compares as that number.
                                    wert = CDate(wert).Year
                                    val1 = nzStr(wert)
                                Case ModulStatistik.statDatumTyp.monat
                                    tag = CDate(wert)
                                    ' Month mode moves every date to the first of its month and
                                    ' labels it year "/" two-digit month, e.g. month 3 becomes
                                    ' "03".
                                    wert = New DateTime(tag.Year, tag.Month, 1)
                                    val1 = tag.Year & "/" & tag.Month.ToString("00")
                                Case ModulStatistik.statDatumTyp.tag
                                    ' Day mode drops the time part, so date-time values from the
                                    ' same day fall into one group.
                                    wert = CDate(wert).Date
                                    val1 = dataToString(wert, dbFeldTyp.typDatum, True, False)
                            End Select
                            gruppenWert = val1
                    End Select
                End If
                ' Without a sum field every record adds 0, so all group sums and actGesamtSumme
                ' stay 0.
                If actSummenEigenschaft Is Nothing Then
                    val = 0
                Else
                    val = nzDbl(record.getValue(actSummenEigenschaft))
                End If

                ' ** Sind wir schon in einer neuen Gruppe ?
                If Trim(nzStr(wert)) <> Trim(nzStr(lastWert)) Then  ' Neue Gruppe
                    insertBalken(lastWert, lastAnzahl, lastInfo, lastSortKey, lastSumme, actMaxAnzahl, actMaxSumme, actGesamtSumme)
                    lastWert = wert
                    lastInfo = val1
                    lastSortKey = gruppenWert
                    lastAnzahl = 1
                    lastSumme = val
                Else
                    lastAnzahl += 1
                    lastSumme += val
                End If
            Next
            ' Closes the group that was still open when the loop ended; with zero records
            ' lastAnzahl is 0 and no bar is added.
            insertBalken(lastWert, lastAnzahl, lastInfo, lastSortKey, lastSumme, actMaxAnzahl, actMaxSumme, actGesamtSumme)
            flagOk = True
        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")
        End Try
        Return flagOk
    End Function

    ''' <summary>
    ''' Turns one finished group into a bar in actBalken and updates the maxima and total sum that
    ''' the caller passes ByRef.
    ''' </summary>
    Private Function insertBalken(gruppenWert As Object, anzahl As Integer, gruppenInfo As String, gruppeSortKey As String, summe As Double,
                             ByRef maxAnzahl As Integer, ByRef maxSumme As Double, ByRef gesamtSumme As Double) As ClassStatistikBalken
        Dim sortKey As String = ""
        Dim balken As ClassStatistikBalken = Nothing

        Try
            ' A group with count 0 only occurs for the placeholder before the first record and is
            ' skipped, returning Nothing.
            If anzahl = 0 Then Exit Try
            ' The sort key prefix depends on the sort mode: the group's own sort key, or count or
            ' sum padded to twelve digits, e.g. count 7 gives "000000000007".
            Select Case actAbfrage.actStatistikSortierung
                Case ClassAbfrage.typStatistikSortierung.Statistikfeld
                    sortKey = gruppeSortKey
                Case ClassAbfrage.typStatistikSortierung.Anzahl
                    sortKey = anzahl.ToString("000000000000")
                Case ClassAbfrage.typStatistikSortierung.Summe
                    sortKey = summe.ToString("000000000000")
            End Select

            ' Eindeutiger Sortierschlüssel
            sortKey = sortKey & "/" & nzStr(gruppenWert)

            balken = New ClassStatistikBalken(Me, gruppenWert, gruppenInfo, anzahl, summe)
            actBalken.addx(balken, sortKey)

            ' Maxima and total are updated only for bars that were actually created.
            If anzahl > maxAnzahl Then maxAnzahl = anzahl
            If summe > maxSumme Then maxSumme = summe
            gesamtSumme = gesamtSumme + summe
        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")
        End Try
        Return balken
    End Function

    ''' <summary>
    ''' Erzeugt die Grafik der gesamten Statistik
    ''' </summary>
    Public Sub createGrafik()
        Dim showFarbe As New ClassStatistikFarbe
        Dim offsetY As Double = 0
        Dim color As Color
        Dim styleSet As ClassStyleSet
        Dim balken As ClassStatistikBalken
        Dim panel As StackPanel
        Dim zeileBrush As Brush
        Try
            styleSet = actApplikationUI.actStyleset
            insertKopfZeile(actKopf.actInfoPanel, actKopf.actDatenPanel, 0, styleSet, actStatistikEigenschaft.actBezeichnung, actSummenEigenschaft)
            zeileBrush = Brushes.LightGray
            Dim index As Integer
            Dim von As Integer
            Dim bis As Integer
            Dim step1 As Integer
            ' Descending order walks the sorted list from its last index down to 0; with an empty
            ' list the ascending loop runs from 0 to -1 and creates no rows.
            If actAbfrage.actStatistikSortierungAbsteigend = True Then
                von = actBalken.Count - 1
                bis = 0
                step1 = -1
            Else
                von = 0
                bis = actBalken.Count - 1
                step1 = 1
            End If

            For index = von To bis Step step1
                balken = DirectCast(actBalken.Values(index), ClassStatistikBalken)
                panel = New StackPanel
                panel.Height = styleSet.actHöhe
                panel.Orientation = Orientation.Horizontal
                ' Labels and data rows sit in separate panels, so both get the same top margin: 0
                ' for the first row and 2 for every row after it.
                panel.Margin = New Thickness(0, offsetY, 0, 0)
                ' Each row takes the next color from the cycle, lightened with 50 by
                ' farbeHelligkeit, so neighbouring bars differ in color.
                color = showFarbe.getFarbe
                color = farbeHelligkeit(color, 50)
                showFarbe.nextFarbe()
                insertDaten(actDaten.actInfoPanel, panel, 0, styleSet, balken, actSummenEigenschaft, zeileBrush, color, offsetY)
                actDaten.actDatenPanel.Children.Add(panel)
                offsetY = 2
            Next
            insertFuss(actFuss.actDatenPanel, styleSet, actSummenEigenschaft)
        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")
        End Try
    End Sub

    ''' <summary>
    ''' Creates the column headers: the field name over the label column, "Anzahl" and, with a sum
    ''' field, a "Summe:" caption. On screen info and data are separate panels; for print both are
    ''' the same panel.
    ''' </summary>
    Private Sub insertKopfZeile(infoPanel As StackPanel, datenPanel As StackPanel, bezeichnungOffset As Double, styleSet As ClassStyleSet, feldBezeichnung As String, summenEigenschaft As ClassObjektEigenschaft)
        Dim label As ClassLabelImage
        Dim textStyle As ClassTextStyle
        Dim summenText As String
        Try
            textStyle = styleSet.getTextStylex(ClassStyleSet.typTextStyles.styleSpaltenÜberschrift)
            label = New ClassLabelImage(feldBezeichnung, HorizontalAlignment.Center, textStyle, "", Nothing, False, True)
            label.Width = statInfoDx
            label.Height = styleSet.actHöhe
            label.Effect = ModulControlAllgemein.shadowEffect
            label.Margin = New Thickness(0, 0, bezeichnungOffset, 0)
            infoPanel.Children.Add(label)

            label = New ClassLabelImage("Anzahl", HorizontalAlignment.Center, textStyle, "", Nothing, False, True)
            ' The count header spans count, percent and bar columns: 70 + 150 + 60 = 280.
            label.Width = statAnzahlDx + statBalkenDx + 60
            label.Height = styleSet.actHöhe
            label.Effect = ModulControlAllgemein.shadowEffect
            datenPanel.Children.Add(label)

            If summenEigenschaft IsNot Nothing Then
                summenText = "Summe: " & summenEigenschaft.getFullName
                label = New ClassLabelImage(summenText, HorizontalAlignment.Center, textStyle, "", Nothing, False, True)
                ' The sum header likewise spans sum, percent and bar: 100 + 60 + 150 = 310; its
                ' left margin of 8 matches the gap before the sum column in the data rows.
                label.Width = statSummenDx + 60 + 150
                label.Height = styleSet.actHöhe
                label.Margin = New Thickness(8, 0, 0, 0)
                label.Effect = ModulControlAllgemein.shadowEffect
                datenPanel.Children.Add(label)
            End If
        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")
        End Try
    End Sub

    ''' <summary>
    ''' Writes the totals row: the record count under the count column and, with a sum field,
    ''' actGesamtSumme under the sum column.
    ''' </summary>
    Public Sub insertFuss(datenPanel As StackPanel, styleSet As ClassStyleSet, summenEigenschaft As ClassObjektEigenschaft)
        Dim label As ClassLabel
        Dim balkenZusatzText As String
        Dim textStyle As ClassTextStyle
        ' 210 equals percent width 60 plus bar width 150, so the right margin skips those two
        ' columns and the sum total starts where the sum column starts.
        Dim zusatzInfoDx As Double = 210
        Dim zusatzInfoText As String
        Try
            actFuss.actInfoPanel.Width = statInfoDx
            textStyle = styleSet.getTextStylex(ClassStyleSet.typTextStyles.styleSpaltenFuß)

            zusatzInfoText = dataToString(actGesamtAnzahl, dbFeldTyp.typGanzeZahl, False, False)
            label = New ClassLabel(zusatzInfoText, HorizontalAlignment.Right, textStyle, Nothing)
            label.Width = statAnzahlDx
            label.Height = styleSet.actHöhe
            label.Margin = New Thickness(0, 0, zusatzInfoDx, 0)
            label.Effect = ModulControlAllgemein.shadowEffect
            datenPanel.Children.Add(label)

            If summenEigenschaft IsNot Nothing Then
                balkenZusatzText = dataToString(actGesamtSumme, summenEigenschaft.actDatentypUser, False, False)
                label = New ClassLabel(balkenZusatzText, HorizontalAlignment.Right, textStyle, Nothing)
                label.Width = statSummenDx
                label.Height = styleSet.actHöhe
                label.Margin = New Thickness(8, 0, zusatzInfoDx, 0)
                label.Effect = ModulControlAllgemein.shadowEffect
                datenPanel.Children.Add(label)

            End If
        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")
        End Try
    End Sub

    ''' <summary>
    ''' Adds one group's row: label, count, count percent, count bar and, with a sum field, sum, sum
    ''' percent and sum bar. The label goes into infoPanel and everything else into datenPanel,
    ''' which may be the same panel. The label is remembered in balken.actInfoLbl.
    ''' </summary>
    Public Sub insertDaten(infoPanel As StackPanel, datenPanel As StackPanel, bezeichnungOffset As Double, styleSet As ClassStyleSet, balken As ClassStatistikBalken, summenEigenschaft As ClassObjektEigenschaft, zeileBrush As Brush, farbe As Color, infoYOffset As Double)
        Dim label As ClassLabel
        Dim wert As Double
        Dim zusatzInfoText As String
        Dim balkenZusatzText As String
        Dim textStyle As ClassTextStyle
        Try
            textStyle = styleSet.getTextStylex(ClassStyleSet.typTextStyles.styleBezeichnungHervorgehoben)
            label = New ClassLabel(balken.actInfo, HorizontalAlignment.Right, textStyle, Nothing)
            label.Width = 300
            label.Height = styleSet.actHöhe
            label.Background = zeileBrush
            label.Effect = ModulControlAllgemein.shadowEffect
            label.Margin = New Thickness(0, infoYOffset, bezeichnungOffset, 0)
            infoPanel.Children.Add(label)
            balken.actInfoLbl = label

            textStyle = styleSet.getTextStylex(ClassStyleSet.typTextStyles.styleDatenfeldHervorgehoben)
            zusatzInfoText = dataToString(balken.actAnzahl, dbFeldTyp.typGanzeZahl, False, False)
            label = New ClassLabel(zusatzInfoText, HorizontalAlignment.Right, textStyle, Nothing)
            label.Width = statAnzahlDx
            label.Height = styleSet.actHöhe
            label.Background = zeileBrush
            label.Effect = ModulControlAllgemein.shadowEffect
            datenPanel.Children.Add(label)

            textStyle = styleSet.getTextStylex(ClassStyleSet.typTextStyles.styleDatenfeld)
            ' Count percentage of all records, e.g. 5 of 20 records gives 5 * 100 / 20 = 25.00%.
            ' actGesamtAnzahl is at least 1 whenever a bar exists.
            wert = (balken.actAnzahl * statSummenDx) / actGesamtAnzahl
            balkenZusatzText = wert.ToString("0.00") & "%"
            label = New ClassLabel(balkenZusatzText, HorizontalAlignment.Right, textStyle, Nothing)
            label.Width = statProzentDx
            label.Height = styleSet.actHöhe
            label.Background = zeileBrush
            label.Effect = ModulControlAllgemein.shadowEffect
            datenPanel.Children.Add(label)

            label = New ClassLabel("", HorizontalAlignment.Right, textStyle, Nothing)
            ' Bar width proportional to the largest group, e.g. count 3 with maximum 12 gives 150
            ' * 3 / 12 = 37.5.
            label.Width = (statBalkenDx * balken.actAnzahl) / actMaxAnzahl
            label.Height = styleSet.actHöhe
            label.Background = New SolidColorBrush(farbe)
            label.Effect = ModulControlAllgemein.shadowEffect
            ' The right margin fills up to the full bar width (150 - 37.5 = 112.5), so the
            ' following columns start at the same x in every row.
            label.Margin = New Thickness(0, 0, statBalkenDx - label.Width, 0)
            datenPanel.Children.Add(label)

            If summenEigenschaft IsNot Nothing Then
                textStyle = styleSet.getTextStylex(ClassStyleSet.typTextStyles.styleDatenfeldHervorgehoben)
                balkenZusatzText = dataToString(balken.actSumme, summenEigenschaft.actDatentypUser, False, False)
                label = New ClassLabel(balkenZusatzText, HorizontalAlignment.Right, textStyle, Nothing)
                label.Width = statSummenDx
                label.Height = styleSet.actHöhe
                label.Background = zeileBrush
                label.Effect = ModulControlAllgemein.shadowEffect
                label.Margin = New Thickness(8, 0, 0, 0)
                datenPanel.Children.Add(label)

                ' A total sum of 0 (for example all values 0) gives 0% instead of dividing by
                ' zero.
                If actGesamtSumme = 0 Then
                    wert = 0
                Else
                    wert = (balken.actSumme * 100) / actGesamtSumme
                End If
                textStyle = styleSet.getTextStylex(ClassStyleSet.typTextStyles.styleDatenfeld)
                balkenZusatzText = wert.ToString("0.00") & "%"
                label = New ClassLabel(balkenZusatzText, HorizontalAlignment.Right, textStyle, Nothing)
                label.Width = statProzentDx
                label.Height = styleSet.actHöhe
                label.Background = zeileBrush
                label.Effect = ModulControlAllgemein.shadowEffect
                datenPanel.Children.Add(label)

                ' Negative sums would give negative widths, so they are drawn as empty bars; the
                ' margin then covers the full 150.
                If actMaxSumme = 0 Then
                    wert = 0
                Else
                    wert = (statBalkenDx * balken.actSumme) / actMaxSumme
                    If wert < 0 Then wert = 0
                End If
                label = New ClassLabel("", HorizontalAlignment.Right, textStyle, Nothing)
                label.Width = wert
                label.Height = styleSet.actHöhe
                label.Background = New SolidColorBrush(farbe)
                label.Effect = ModulControlAllgemein.shadowEffect
                label.Margin = New Thickness(0, 0, statBalkenDx - wert, 0)
                datenPanel.Children.Add(label)
            End If
        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")
        End Try
    End Sub

    ''' <summary>
    ''' Prints the statistics: page width from the visible columns, then bars and footer, the
    ''' optional selection table, page close and print request. It returns early if no print
    ''' parameters or print style set are available.
    ''' </summary>
    Public Sub drucken(Optional selektionsTabelle As ClassStatistikSelektion = Nothing)
        Dim breite As Double
        Dim printPara As ClassPrintPara
        Dim printStyleSet As ClassStyleSet
        Try

            ' Page width without sums: 300 + 70 + 60 + 150 + 8 = 588; with a sum field 328 more is
            ' added, giving 916.
            breite = statInfoDx + statAnzahlDx + 60 + statBalkenDx + statOffsetX
            If actAbfrage.actSummenFeld <> "" Then breite += statSummenDx + statBalkenDx + 60 + statOffsetX + statOffsetX + 2
            printPara = ModulPrintRecordSet.getPrintPara(breite)
            If printPara Is Nothing Then Exit Sub

            printStyleSet = actApplikationUI.getPrintStyleSet()
            If printStyleSet Is Nothing Then Exit Sub

            Dim titel As String = actAbfrage.getInfo & " vom " & Today.ToShortDateString
            ' Assigning the WithEvents field hooks createKopf before any row is inserted, so page
            ' headers come from actFixedDokument_insertKopf.
            actFixedDokument = New ClassFixedDokument(titel, printPara, printStyleSet, 1)

            ' If either insert step returns False, the page is not closed and nothing is printed.
            If insertBalkenInDokument() = False Then Exit Try

            If insertSelektion(selektionsTabelle) = False Then Exit Try

            actFixedDokument.seiteAbschließen()

            ' ** Ausdruck anfordern
            actFixedDokument.print("Statistik drucken")
        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")
        End Try
    End Sub

    ''' <summary>
    ''' Appends the selection table below the bars: a gap of two line heights, a bold title, the
    ''' table head and one row per selection line. Returns True with no output when no table is
    ''' given and False when any row cannot be built.
    ''' </summary>
    Private Function insertSelektion(selektionsTabelle As ClassStatistikSelektion) As Boolean
        Dim flagOk As Boolean = False
        Dim tabellenBreite As Double
        Dim printLbl As ClassLabel
        Dim headPanel As FrameworkElement
        Dim zeile As ClassSelektionsZeile
        Dim dataPanel As FrameworkElement
        Dim textStyle As ClassTextStyle

        Try
            If selektionsTabelle Is Nothing Then flagOk = True : Exit Try

            actFixedDokument.insertOffset(actFixedDokument.actStyleSet.actHöhe * 2)
            textStyle = actFixedDokument.actStyleSet.getTextStylex(ClassStyleSet.typTextStyles.styleText)
            printLbl = New ClassLabel("Selektion", HorizontalAlignment.Left, textStyle, Nothing)
            printLbl.FontWeight = FontWeights.Bold
            ' Height and font size are scaled by the document zoom, so the title grows with the
            ' printed rows.
            printLbl.Height = actFixedDokument.actStyleSet.actHöhe * actFixedDokument.actZoom
            printLbl.Width = actFixedDokument.actDx
            With printLbl
                .FontSize *= actFixedDokument.actZoom
            End With
            actFixedDokument.insertZeile(printLbl, 0)

            ' Breite der Tabelle
            tabellenBreite = selektionsTabelle.getBreite

            ' Kopfzeile. Bestimmt auch die Breite der Tabelle, d. h. den Offset pro Spalte
            headPanel = ModulPrintTabelle.createPrintKopf(selektionsTabelle, actFixedDokument)
            ' A missing head or row ends the method with False, which stops drucken before
            ' printing.
            If headPanel Is Nothing Then Exit Try
            actFixedDokument.insertZeile(headPanel, 0)

            ' Detailzeilen
            For Each zeile In selektionsTabelle.actZeilen
                ' Datenfelder der Spalten erzeugen
                dataPanel = ModulPrintTabelle.createPrintZeile(selektionsTabelle, zeile, tabellenBreite, actFixedDokument, 0)
                If dataPanel Is Nothing Then Exit Try

                actFixedDokument.insertZeile(dataPanel, 0)
            Next
            flagOk = True
        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")
        End Try
        Return flagOk
    End Function


    ''' <summary>
    ''' Fügt die Balken der Statistik in das Dokument ein
    ''' </summary>
    Private Function insertBalkenInDokument() As Boolean
        Dim showFarbe As New ClassStatistikFarbe
        Dim flagOk As Boolean = False
        Dim color As Color
        Dim styleSet As ClassStyleSet
        Dim balken As ClassStatistikBalken
        Dim panel1 As StackPanel
        Dim zeileBrush As Brush

        Try
            styleSet = actApplikationUI.actStyleset
            zeileBrush = Brushes.LightGray
            If actBalken.Values.Count > 0 Then
                Dim von As Integer
                Dim bis As Integer
                Dim step1 As Integer
                Dim offset As Double
                If actAbfrage.actStatistikSortierungAbsteigend = True Then
                    von = actBalken.Count - 1
                    bis = 0
                    step1 = -1
                Else
                    von = 0
                    bis = actBalken.Count - 1
                    step1 = 1
                End If

                For index As Integer = von To bis Step step1
                    ' The last row gets a bottom margin of 8 to set it apart from the totals; all
                    ' others get 2.
                    If index = bis Then
                        offset = 8
                    Else
                        offset = 2
                    End If

                    balken = DirectCast(actBalken.Values(index), ClassStatistikBalken)
                    panel1 = New StackPanel
                    panel1.Height = styleSet.actHöhe
                    panel1.Orientation = Orientation.Horizontal
                    panel1.Margin = New Thickness(0, 0, 0, offset)
                    color = showFarbe.getFarbe
                    color = farbeHelligkeit(color, 50)
                    showFarbe.nextFarbe()
                    ' Passing the same panel twice puts label and data on one line; statOffsetX as
                    ' right margin of the label sets the 8-pixel gap between them.
                    insertDaten(panel1, panel1, statOffsetX, styleSet, balken, actSummenEigenschaft, zeileBrush, color, 0)
                    actFixedDokument.insertZeile(panel1, 0)
                Next
            End If

            panel1 = New StackPanel
            panel1.Height = styleSet.actHöhe
            panel1.Orientation = Orientation.Horizontal
            ' Indenting by 300 + 8 = 308 puts the totals under the count column of the printed
            ' rows.
            panel1.Margin = New Thickness(statInfoDx + statOffsetX, 0, 0, 0)
            insertFuss(panel1, styleSet, actSummenEigenschaft)
            actFixedDokument.insertZeile(panel1, 0)
            flagOk = True
        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")
        End Try
        Return flagOk
    End Function

    ''' <summary>
    ''' Answers the document's createKopf request by filling the ByRef control with a header row
    ''' built like the screen header but on a single panel. On an exception ctl keeps whatever it
    ''' held before.
    ''' </summary>
    Private Sub actFixedDokument_insertKopf(ByRef ctl As System.Windows.FrameworkElement) Handles actFixedDokument.createKopf
        Dim stackPanel As StackPanel
        stackPanel = New StackPanel
        Try
            stackPanel.Width = actFixedDokument.actDx
            stackPanel.Height = actFixedDokument.actStyleSet.actHöhe
            stackPanel.Orientation = Orientation.Horizontal
            stackPanel.Margin = New Thickness(0, 8, 0, 8)

            insertKopfZeile(stackPanel, stackPanel, statOffsetX, actFixedDokument.actStyleSet, actStatistikEigenschaft.actBezeichnung, actSummenEigenschaft)
            ctl = stackPanel
        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")
        End Try
    End Sub

    ''' <summary>
    ''' Writes one tab-separated line per bar, optionally after a header line, and can open the file
    ''' afterwards. Any step that returns False stops the export with result False.
    ''' </summary>
    Public Function exportStatistik(typ As ModulExport.exportTyp, datei As String, flagÜberschriften As Boolean, flagHochKomma As Boolean, dateiÖffnen As Boolean) As Boolean
        Dim flagOk As Boolean = False
        Dim exportDatei As New ClassExportTabelle(typ)
        Dim balken As ClassStatistikBalken
        Dim prozentAnzahl As Double
        Dim prozentSumme As Double

        Try
            exportDatei.actDatei = datei
            exportDatei.actMitHochkomma = flagHochKomma
            exportDatei.actTrennzeichen = vbTab
            ' ** Öffnen der Datei
            If exportDatei.startExport() = False Then Exit Try

            ' ** Kopf bauen
            If flagÜberschriften = True Then
                ' The header matches the data columns: label, count, count percent and, with a sum
                ' field, sum and sum percent.
                If exportDatei.startZeile() = False Then Exit Try
                If exportDatei.exportZelle(actStatistikEigenschaft.actBezeichnung, dbFeldTyp.typText, HorizontalAlignment.Center, True) = False Then Exit Try
                If exportDatei.exportZelle("Anzahl", dbFeldTyp.typText, HorizontalAlignment.Center, True) = False Then Exit Try
                If exportDatei.exportZelle("Anzahl-Prozent", dbFeldTyp.typText, HorizontalAlignment.Center, True) = False Then Exit Try
                If actSummenEigenschaft IsNot Nothing Then
                    If exportDatei.exportZelle("Summe", dbFeldTyp.typText, HorizontalAlignment.Center, True) = False Then Exit Try
                    If exportDatei.exportZelle("Summe-Prozent", dbFeldTyp.typText, HorizontalAlignment.Center, True) = False Then Exit Try
                End If
                If exportDatei.endZeile() = False Then Exit Try
            End If

            ' Balken rausschreiben
            For Each balken In actBalken.Values
                If exportDatei.startZeile() = False Then Exit Try
                If exportDatei.exportZelle(balken.actInfo, dbFeldTyp.typText, HorizontalAlignment.Left, False) = False Then Exit Try

                If exportDatei.exportZelle(balken.actAnzahl, dbFeldTyp.typGanzeZahl, HorizontalAlignment.Right, False) = False Then Exit Try
                ' Exported as a plain decimal, not as text with "%", e.g. 5 of 20 records gives
                ' 25.
                prozentAnzahl = (balken.actAnzahl * statSummenDx) / actGesamtAnzahl
                If exportDatei.exportZelle(prozentAnzahl, dbFeldTyp.typDezimalzahl, HorizontalAlignment.Right, False) = False Then Exit Try
                If actSummenEigenschaft IsNot Nothing Then
                    If exportDatei.exportZelle(balken.actSumme, dbFeldTyp.typDezimalzahl, HorizontalAlignment.Right, False) = False Then Exit Try
                    ' Same zero guard as on screen: a total sum of 0 writes 0 for every group.
                    If actGesamtSumme = 0 Then
                        prozentSumme = 0
                    Else
                        prozentSumme = (balken.actSumme * 100) / actGesamtSumme
                    End If
                    If exportDatei.exportZelle(prozentSumme, dbFeldTyp.typDezimalzahl, HorizontalAlignment.Right, False) = False Then Exit Try
                End If
                If exportDatei.endZeile() = False Then Exit Try
            Next
            exportDatei.endExport()

            ' ** Datei im Client öffnen
            If dateiÖffnen = True Then
                Select Case typ
                    Case ModulExport.exportTyp.txt
                        openDokument(datei)
                    Case ModulExport.exportTyp.xls
                        openDokument(datei)
                End Select
            End If

            flagOk = True
        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")
        End Try
        Return flagOk
    End Function
End Class
