' Builds the WPF elements for printing a table: one bordered horizontal row per table row, and one
' column header. Both builders scale column widths and font sizes by the document's zoom. Both
' also lay out the same sequence, the marker column's width followed by each column's width, so
' header and rows line up. ClassProtokollZeile is a table row whose cells come from a database
' record. It fills them when the base class raises eventCreate: one cell per history entry, then a
' final count cell in the last column.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports elteTra
Imports dalteVio

Public Module ModulPrintTabelle

    Public Function createPrintZeile(ByVal tabelle As ClassTabelle, ByVal zeile As ClassTabellenZeileBasis, ByVal maxBreite As Double, ByVal fixedDokument As ClassFixedDokument, Optional ByVal zeilenHöhe As Double = 0.0) As Border
        Dim newCtl As Border = Nothing
        Dim panZeile As StackPanel
        Dim borderZeile As Border
        Dim zelle As ClassTabellenZelle
        Dim column As ClassTabellenColumn
        Dim px As Double = 0.0
        Dim spaltenNr As Integer = 1
        Dim newLabel As ClassLabel
        Dim fensterLabel As New Label
        Dim textStyle As ClassTextStyle
        Dim styleName As ClassStyleSet.typTextStyles
        Dim factor As Double
        Dim labelCheckbox As ClassLabel

        Try

            ' Cells must exist before actZellenx is enumerated below.
            zeile.createZellen()

            'StackPanel erstellen
            panZeile = New StackPanel
            panZeile.Orientation = Orientation.Horizontal

            factor = fixedDokument.actZoom

            ' A caller-supplied height is used as is; only the style-derived default is multiplied
            ' by the zoom.
            If zeilenHöhe = 0 Then
                zeilenHöhe = fixedDokument.actStyleSet.actHöhe * factor
            End If

            'Hauptborder erstellen
            borderZeile = New Border
            borderZeile.Width = maxBreite * factor
            borderZeile.Height = zeilenHöhe
            borderZeile.BorderBrush = Brushes.DarkGray
            borderZeile.Child = panZeile

            ' Footer rows get no marker label and no frame; instead the marker width is carried in
            ' px, so the first footer cell is shifted past that column.
            If zeile.actTyp = ClassTabellenZeileBasis.typZeile.fuss Then

                px += tabelle.actMarkeDx * factor

            Else
                ' Data and group rows get left, right and bottom border lines but no top line, so
                ' stacked rows share one line between them.
                borderZeile.BorderThickness = New Thickness(1, 0, 1, 1)

                If zeile.actTyp = ClassTabellenZeileBasis.typZeile.gruppe Then
                    styleName = ClassStyleSet.typTextStyles.styleGruppeTitel
                Else
                    styleName = ClassStyleSet.typTextStyles.styleNummerierung
                End If
                textStyle = fixedDokument.actStyleSet.getTextStylex(styleName)
                ' The row's number label is right-aligned; group rows use the group-title style,
                ' all others the numbering style.
                newLabel = New ClassLabel(nzStr(zeile.actLabelNr.Content), HorizontalAlignment.Right, textStyle, Nothing)
                newLabel.FontSize *= factor

                ' Only plain data rows of a table with checkboxes get the two-part marker cell;
                ' group rows keep only their number.
                If tabelle.actShowCheckboxes And zeile.actTyp = ClassTabellenZeileBasis.typZeile.zeile Then

                    Dim marke As Char
                    Dim panDock As New DockPanel

                    'Spaltenmarkierung einfügen
                    If CType(zeile, ClassTabellenZeile).actMarke Then
                        ' The character shown in the Wingdings font depends on the row's actMarke
                        ' flag.
                        marke = Chr(254)
                    Else
                        marke = Chr(168)
                    End If
                    labelCheckbox = New ClassLabel(marke, HorizontalAlignment.Right, textStyle, Nothing)
                    labelCheckbox.FontFamily = New FontFamily("Wingdings")
                    labelCheckbox.FontSize *= factor
                    labelCheckbox.VerticalAlignment = VerticalAlignment.Stretch
                    ' The marker is as wide as the row is high and sits docked before the number
                    ' label.
                    labelCheckbox.Width = zeilenHöhe
                    panDock.Children.Add(labelCheckbox)
                    panDock.Children.Add(newLabel)
                    fensterLabel.VerticalContentAlignment = VerticalAlignment.Stretch
                    fensterLabel.HorizontalContentAlignment = HorizontalAlignment.Stretch
                    fensterLabel.Content = panDock
                    fensterLabel.Padding = New Thickness(0)
                Else
                    ' Without checkboxes, the number label itself fills the marker column, and the
                    ' Label created above is discarded.
                    fensterLabel = newLabel
                End If
                fensterLabel.Width = tabelle.actMarkeDx * factor
                fensterLabel.Height = zeilenHöhe
                panZeile.Children.Add(fensterLabel)

            End If

            'Zellen einfügen
            For Each zelle In zeile.actZellenx

                ' A missing cell is skipped, but its column width is added to px so that the next
                ' present cell starts in its own column. Extra entries beyond the column count end
                ' the loop.
                If zelle Is Nothing Then
                    If spaltenNr > tabelle.actColumns.Count Then Exit For
                    column = tabelle.actColumns.Item(spaltenNr)
                    px += column.actDx * factor
                Else

                    'Testline, erste Zellen-Spalte muss 1 sein:
                    If spaltenNr <> zelle.actSpaltenNr Then
                        ModulMeldung.aBMsgBox("Unerwarteter Spalten-Index", "", "", "", False, MessageBoxImage.None, False)
                        Exit Try
                    End If

                    column = tabelle.actColumns.Item(zelle.actSpaltenNr)
                    newLabel = New ClassLabel(zelle.getText(False), zelle.actFormatierung.actAusrichtung, zelle.actFormatierung.actTextStyle, Nothing)
                    newLabel.Width = column.actDx * factor
                    newLabel.Height = zeilenHöhe
                    newLabel.FontSize *= factor
                    ' The accumulated gap becomes this cell's left margin and is then reset.
                    ' Example: at zoom 1, a footer with a marker width of 30 and empty columns of
                    ' widths 100 and 80 gives the next cell a margin of 210.
                    If Not px = 0 Then
                        newLabel.Margin = New Thickness(px, 0, 0, 0)
                        px = 0
                    End If
                    ' Footer cells are underlined individually, since the footer border has no
                    ' thickness.
                    If zeile.actTyp = ClassTabellenZeileBasis.typZeile.fuss Then
                        newLabel.BorderThickness = New Thickness(0, 0, 0, 1)
                        newLabel.BorderBrush = Brushes.DarkGray
                    End If
                    panZeile.Children.Add(newLabel)

                End If
                spaltenNr += 1
            Next
            ' Only set after all cells were added, so any early exit yields Nothing.
            newCtl = borderZeile

        Catch ex As Exception
            ModulMeldung.showError(ex)
        End Try

        Return newCtl

    End Function

    Public Function createPrintKopf(ByVal tabelle As ClassTabelle, ByVal fixedDokument As ClassFixedDokument) As FrameworkElement
        Dim kopf As FrameworkElement = Nothing

        Try

            Dim panZeile As New StackPanel
            Dim border As Border
            Dim textStyleSpaltenÜberschrift As ClassTextStyle
            Dim nr As Integer
            Dim column As ClassTabellenColumn
            Dim newLabel As ClassLabel
            Dim px As Double = 0.0
            Dim factor As Double = fixedDokument.actZoom
            Dim zeilenHöhe As Double = fixedDokument.actStyleSet.actHöhe * factor

            panZeile.Orientation = Orientation.Horizontal

            ' The header is as wide as the whole table, matching the maxBreite passed to
            ' createPrintZeile for each row.
            px = tabelle.getBreite * factor

            border = New Border
            border.Margin = New Thickness(0, 6, 0, 0)
            border.BorderThickness = New Thickness(1)
            border.Width = px
            ' The two extra units leave room for the 1-unit top and bottom border, so the labels
            ' keep the full row height.
            border.Height = zeilenHöhe + 2
            border.BorderBrush = Brushes.DarkGray

            border.Child = panZeile

            ' The marker heading and all column titles share the column-heading style, drawn bold
            ' and centred.
            textStyleSpaltenÜberschrift = fixedDokument.actStyleSet.getTextStylex(ClassStyleSet.typTextStyles.styleSpaltenÜberschrift)

            'Spaltenmarkierung einfügen
            newLabel = New ClassLabel(tabelle.actMarkeInfo, HorizontalAlignment.Center, textStyleSpaltenÜberschrift, Nothing)
            newLabel.FontWeight = FontWeights.Bold
            newLabel.Width = tabelle.actMarkeDx * factor
            newLabel.Height = zeilenHöhe
            newLabel.FontSize *= factor
            ' Column titles follow the same 1-based column order and widths that createPrintZeile
            ' uses for cells.
            panZeile.Children.Add(newLabel)

            'Spaltentitel generieren
            For nr = 1 To tabelle.actColumns.Count
                column = tabelle.actColumns.Item(nr)
                newLabel = New ClassLabel(column.actBezeichnung, HorizontalAlignment.Center, textStyleSpaltenÜberschrift, Nothing)
                newLabel.FontWeight = FontWeights.Bold
                newLabel.Width = column.actDx * factor
                newLabel.Height = zeilenHöhe
                newLabel.FontSize *= factor
                panZeile.Children.Add(newLabel)
            Next

            kopf = border

        Catch ex As Exception
            ModulMeldung.showError(ex)
        End Try

        Return kopf

    End Function

End Module

Public Class ClassProtokollZeile
    Inherits ClassTabellenZeile

    Public actRecord As ClassDbRecord

    Public Sub New(ByVal tabelle As ClassProtokoll, ByVal record As ClassDbRecord)
        ' The record's "info" value is passed to the base row as its text.
        MyBase.New(tabelle, nzStr(record.getValue("info", True)), False, True, "")

        actRecord = record

    End Sub

    Private Sub ClassProtokollZeile_eventCreate() Handles MyBase.eventCreate
        Dim protokoll As ClassProtokoll
        Dim nr As Integer
        Dim daten As String
        Dim datum As String
        Dim benutzer As String
        Dim info As String
        Dim anzahl As Integer
        Dim eintrag As ClassTabellenZelle


        Try

            protokoll = CType(actTabelle, ClassProtokoll)
            ' The number of history entries is capped by actMaxHistorie only when that is
            ' positive, e.g. 5 entries with a maximum of 3 give columns 1 to 3.
            anzahl = nzInt(actRecord.getValue("anzahl", True))
            If protokoll.actMaxHistorie > 0 Then
                If anzahl > protokoll.actMaxHistorie Then anzahl = protokoll.actMaxHistorie
            End If
            For nr = 1 To anzahl
                getTextStyle()
                ' Fields are named with the entry number as a suffix, such as "daten1" and
                ' "datum1"; the four values are stacked on separate lines in one cell.
                daten = nzStr(actRecord.getValue("daten" & nr, True))
                datum = nzStr(actRecord.getValue("datum" & nr, True))
                benutzer = nzStr(actRecord.getValue("benutzer" & nr, True))
                info = nzStr(actRecord.getValue("info" & nr, True))
                daten = daten & vbNewLine & datum & vbNewLine & benutzer & vbNewLine & info
                ' Entry nr goes into column nr.
                eintrag = New ClassTabellenZelle(Me, nr, protokoll.actFormatierung, Nothing, daten, "")
                Me.addZelle(eintrag, Nothing, 1, Nothing)
            Next

            ' The "delCount" value always goes into the last column, using the count formatting.
            anzahl = nzInt(actRecord.getValue("delCount", True))
            eintrag = New ClassTabellenZelle(Me, protokoll.actColumns.Count, protokoll.actFormatierungAnzahl, Nothing, anzahl, "")
            Me.addZelle(eintrag, Nothing, 1, Nothing)

        Catch ex As Exception
            ModulMeldung.showError(ex)
        End Try

    End Sub

End Class
