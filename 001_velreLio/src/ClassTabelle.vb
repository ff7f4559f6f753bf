' Implements a WPF table control with a fixed header row of column labels, a left marker column
' for row numbers or checkboxes, and a scrollable body of rows. Callers add columns with addColumn
' and rows with addZeile, and both are kept in actColumns and actZeilen in display order. Row
' controls are built lazily: on every vertical scroll or resize, doCreateSichtbareZeilen builds
' controls for rows near the viewport and may clear rows far from it. Three ClassScrollGrid panes
' are kept aligned by the scroll handlers. Selection lives in actTabellenZeile and actZelle, and
' events report selection, opening, marker changes and newly visible rows to the owner.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Input
Imports System.Windows.Media
Imports elteTra
Imports elteTra.ModulDatentypen
Imports dalteVio

''' <summary>
''' Shares the base class's actRecord and actApplikationUI with the rows and cells, which reach back
''' into this table through its public fields and raise helpers.
''' </summary>
Public Class ClassTabelle
    Inherits ClassRecordControl

    Public Event openTabellenZeile(tabellenZeile As ClassTabellenZeile)
    Public Event newSelectedRow()
    Public Event newSelectedZelle()
    Public Event freeData()
    Public Event markeChanged(IDInstanz As String)
    ''' <summary>
    ''' Default marker column width, used whenever markeDx is passed as 0.
    ''' </summary>
    Public Const nummerWidth = 60
    ''' <summary>
    ''' Raised by createSichtbareZeilen only when actCreateZeilenAsGroup is set; it carries the data
    ''' rows that just became visible without controls, so the handler can build them as one batch
    ''' instead of through createZellen.
    ''' </summary>
    Public Event createZeilen(zeilen As Collection)

    Public WithEvents actLabelMarkeInfo As ClassColLabel
    ''' <summary>
    ''' Header pane: one row of column labels and splitters; its horizontal scrollbar is hidden
    ''' because the body pane drives its offset.
    ''' </summary>
    Public WithEvents actColumnsCtl As ClassScrollGrid = New ClassScrollGrid
    ''' <summary>
    ''' Marker pane in the lower left, showing row labels; its vertical scrollbar is hidden and its
    ''' offset follows the body pane.
    ''' </summary>
    Public WithEvents actMarkierer As ClassScrollGrid = New ClassScrollGrid
    ''' <summary>
    ''' Body pane holding the cells; its scroll offsets drive the other two panes.
    ''' </summary>
    Public WithEvents actZeilenCtl As ClassScrollGrid = New ClassScrollGrid
    Public WithEvents actSplitter As GridSplitter = New GridSplitter
    Public actInfo As String
    Public actColumns As Collection = New Collection
    ''' <summary>
    ''' 1-based Collection of all rows, group rows included; a row's actInterneZeilenNr must equal
    ''' its position here, and addZeile and moveZeilen keep the grid row indexes in step with it.
    ''' </summary>
    Public actZeilen As Collection = New Collection
    Public actAutoNummerierung As Boolean
    Public actCreateZeilenAsGroup As Boolean
    Public actMarkeInfo As String
    Public actMarkeDx As Double
    Public actMarkeAusrichtung As HorizontalAlignment
    Public actShowCheckboxes As Boolean
    Public actDefaultMarke As Boolean
    ''' <summary>
    ''' Requested row height; the visibility window in doCreateSichtbareZeilen is computed from
    ''' actStyleHöhe instead.
    ''' </summary>
    Public actZeileDy As Double
    Private actInitZeilenGrid As Boolean = True
    Private actStyleHöhe As Double
    Public actDummyCol As Boolean = False
    ''' <summary>
    ''' Currently selected data row; doCreateSichtbareZeilen and sucheWiederverwendbareZeile never
    ''' clear or reuse it, even when it lies off screen.
    ''' </summary>
    Public actTabellenZeile As ClassTabellenZeile = Nothing
    Public WithEvents actZelle As ClassTabellenZelle = Nothing
    Public actColumn As ClassTabellenColumn = Nothing
    ''' <summary>
    ''' When set, a left click on a cell opens its row instead of reaching the cell.
    ''' </summary>
    Public actSelectZeileOnClick As Boolean = False
    Public actGruppeFormatierung As ClassTextelementFormatierung

    Public actMarkierteZeilen As Collection = New Collection
    Public actNichtMarkierteZeilen As Collection = New Collection

    ''' <summary>
    ''' Last vertical offset seen by the body scroll handler, so visible rows are rebuilt only when
    ''' the vertical position really changes.
    ''' </summary>
    Private actLastOffsetStandardFelder As Double = 0
    Private actLastOffsetAlleFelder As Double = 0

''' <summary>
''' Builds a 2x2 layout: row 1 is fixed to the style height and row 2 fills the rest; column 1 has
''' the marker width and column 2 the rest. With autoNummerierung the marker header is always "Nr."
''' and right aligned, and markeInfo and markeAusrichtung are ignored.
''' </summary>
Public Sub New(info As String, applikationUI As ClassApplikationUI, createZeilenAsGroup As Boolean, autoNummerierung As Boolean, markeInfo As String, Optional markeDx As Double = 0, Optional showCheckboxes As Boolean = False, Optional zeileDy As Double = 0, Optional defaultMarke As Boolean = False, Optional markeAusrichtung As HorizontalAlignment = HorizontalAlignment.Left)
    MyBase.New(applikationUI, Nothing, True)

    Try
        ' A zeileDy of 0 means one style height per row.
        If zeileDy = 0 Then zeileDy = applikationUI.actStyleset.actHöhe
        actStyleHöhe = applikationUI.actStyleset.actHöhe
        actZeileDy = zeileDy
        actInfo = info
        actCreateZeilenAsGroup = createZeilenAsGroup
        actAutoNummerierung = autoNummerierung
        actShowCheckboxes = showCheckboxes
        actDefaultMarke = defaultMarke
        actMarkeDx = markeDx
        ' Example: markeDx 0 gives a 60 wide marker column; markeDx 80 keeps 80.
        If actMarkeDx = 0 Then actMarkeDx = nummerWidth

        If actAutoNummerierung Then
            actMarkeInfo = "Nr."
            actMarkeAusrichtung = HorizontalAlignment.Right
        Else
            actMarkeInfo = markeInfo
            actMarkeAusrichtung = markeAusrichtung
        End If

        ' Group titles get a read-only Yes/No formatting in the group title style.
        Dim gruppeStyle = applikationUI.actStyleset.getTextStylex(ClassStyleSet.typTextStyles.styleGruppeTitel)
        actGruppeFormatierung = New ClassTextelementFormatierung(applikationUI, gruppeStyle, dbFeldTyp.typJaNein)
        actGruppeFormatierung.actSchreibschutz = True

        Background = Brushes.LightGray

        Dim row As RowDefinition
        row = New RowDefinition()
        row.MinHeight = applikationUI.actStyleset.actHöhe
        row.Height = New GridLength(applikationUI.actStyleset.actHöhe)
        RowDefinitions.Add(row)
        row = New RowDefinition()
        RowDefinitions.Add(row)

        Dim col As ColumnDefinition
        col = New ColumnDefinition()
        col.MinWidth = actMarkeDx
        col.Width = New GridLength(actMarkeDx)
        ColumnDefinitions.Add(col)
        col = New ColumnDefinition()
        ColumnDefinitions.Add(col)

        actLabelMarkeInfo = New ClassColLabel(Me, actMarkeInfo)
        actLabelMarkeInfo.Focusable = True

        actColumnsCtl.HorizontalScrollBarVisibility = ScrollBarVisibility.Hidden
        actMarkierer.VerticalScrollBarVisibility = ScrollBarVisibility.Hidden
        actMarkierer.HorizontalScrollBarVisibility = ScrollBarVisibility.Visible

        actMarkierer.Margin = New Thickness(0, 1, 0, 0)
        actZeilenCtl.HorizontalScrollBarVisibility = ScrollBarVisibility.Visible
        actZeilenCtl.Margin = New Thickness(0, 1, 0, 0)

        gridZeilenAnlegen(actColumnsCtl.actGrid, 1, applikationUI.actStyleset.actHöhe)

        actSplitter.Width = 4
        actSplitter.Background = Brushes.Transparent
        actSplitter.IsTabStop = False
        actSplitter.Focusable = False

        ' insertGridItem takes 1-based row and column: the label and the splitter share the
        ' top-left cell so the splitter can resize the marker column, the header sits top right,
        ' the marker pane bottom left and the body bottom right.
        insertGridItem(Me, actLabelMarkeInfo, 1, 1, 1)
        insertGridItem(Me, actSplitter, 1, 1, 1)
        insertGridItem(Me, actColumnsCtl, 1, 2, 1)
        insertGridItem(Me, actMarkierer, 2, 1, 1)
        insertGridItem(Me, actZeilenCtl, 2, 2, 1)

    Catch ex As Exception
        showError(ex)
    End Try

End Sub

    ''' <summary>
    ''' Same layout as the other constructor, built from a style set without an application UI. Here
    ''' actMarkeAusrichtung is never assigned, so it keeps its default, Left, even with
    ''' autoNummerierung.
    ''' </summary>
    Public Sub New(info As String, styleSet As ClassStyleSet, createZeilenAsGroup As Boolean, autoNummerierung As Boolean, markeInfo As String, Optional markeDx As Double = 0, Optional showCheckboxes As Boolean = False, Optional zeileDy As Double = 0, Optional defaultMarke As Boolean = False)
        MyBase.New(Nothing, Nothing, True)

        Try
        If zeileDy = 0 Then zeileDy = styleSet.actHöhe
        actStyleHöhe = styleSet.actHöhe
        actZeileDy = zeileDy
        actInfo = info
        actCreateZeilenAsGroup = createZeilenAsGroup
        actAutoNummerierung = autoNummerierung
        actShowCheckboxes = showCheckboxes
        actDefaultMarke = defaultMarke
        actMarkeDx = markeDx
        If actMarkeDx = 0 Then actMarkeDx = nummerWidth

        If actAutoNummerierung Then
            actMarkeInfo = "Nr."
        Else
            actMarkeInfo = markeInfo
        End If

        Dim gruppeStyle = styleSet.getTextStylex(ClassStyleSet.typTextStyles.styleGruppeTitel)
        actGruppeFormatierung = New ClassTextelementFormatierung(Nothing, gruppeStyle, dbFeldTyp.typJaNein)
        actGruppeFormatierung.actSchreibschutz = True

        Background = Brushes.LightGray

        Dim row As RowDefinition
        row = New RowDefinition()
        row.MinHeight = styleSet.actHöhe
        row.Height = New GridLength(styleSet.actHöhe)
        RowDefinitions.Add(row)
        row = New RowDefinition()
        RowDefinitions.Add(row)

        Dim col As ColumnDefinition
        col = New ColumnDefinition()
        col.MinWidth = actMarkeDx
        col.Width = New GridLength(actMarkeDx)
        ColumnDefinitions.Add(col)
        col = New ColumnDefinition()
        ColumnDefinitions.Add(col)

        actLabelMarkeInfo = New ClassColLabel(Me, actMarkeInfo)
        actLabelMarkeInfo.Focusable = True

        actColumnsCtl.HorizontalScrollBarVisibility = ScrollBarVisibility.Hidden
        actMarkierer.VerticalScrollBarVisibility = ScrollBarVisibility.Hidden
        actMarkierer.HorizontalScrollBarVisibility = ScrollBarVisibility.Visible

        actMarkierer.Margin = New Thickness(0, 1, 0, 0)
        actZeilenCtl.HorizontalScrollBarVisibility = ScrollBarVisibility.Visible
        actZeilenCtl.Margin = New Thickness(0, 1, 0, 0)

        gridZeilenAnlegen(actColumnsCtl.actGrid, 1, styleSet.actHöhe)

        actSplitter.Width = 4
        actSplitter.Background = Brushes.Transparent
        actSplitter.IsTabStop = False
        actSplitter.Focusable = False

        insertGridItem(Me, actLabelMarkeInfo, 1, 1, 1)
        insertGridItem(Me, actSplitter, 1, 1, 1)
        insertGridItem(Me, actColumnsCtl, 1, 2, 1)
        insertGridItem(Me, actMarkierer, 2, 1, 1)
        insertGridItem(Me, actZeilenCtl, 2, 2, 1)

    Catch ex As Exception
        showError(ex)
    End Try

End Sub

''' <summary>
''' Keeps the field and the displayed header label in step.
''' </summary>
Public Sub setMarkeInfo(info As String)

    Try
    actMarkeInfo = info
    actLabelMarkeInfo.setText(info)

    Catch ex As Exception
        showError(ex)
    End Try

End Sub


''' <summary>
''' Frees each row, clears each column and drops the pane and selection references, then raises
''' freeData. Afterwards isFree returns True, and the pane fields used by the other methods are
''' Nothing, so their errors go to showError.
''' </summary>
Public Sub free()

    Try

        Dim zeile As ClassTabellenZeileBasis
        For Each zeile In actZeilen
            zeile.free()
        Next

        Dim col As ClassTabellenColumn
        For Each col In actColumns
            col.clear()
        Next

        actLabelMarkeInfo = Nothing
        actMarkierer = Nothing
        actZeilenCtl = Nothing
        actSplitter = Nothing
        actApplikationUI = Nothing
        actTabellenZeile = Nothing

        RaiseEvent freeData()

    Catch ex As Exception
        showError(ex)
    End Try

End Sub

''' <summary>
''' True once actApplikationUI is Nothing, which free ensures.
''' </summary>
Public Function isFree() As Boolean

        Return actApplikationUI Is Nothing

End Function


''' <summary>
''' The column number is its 1-based position after adding, e.g. the third column added gets
''' actSpaltenNr 3. Its column definitions go into both the header and body grids so titles and
''' cells line up, and its label and splitter go into header row 1 at that column. A duplicate key
''' makes Collection.Add throw, so nothing after it runs for that column.
''' </summary>
Public Sub addColumn(col As ClassTabellenColumn, Optional key As String = Nothing)

    Try
        actColumns.Add(col, key)

        col.actSpaltenNr = actColumns.Count

        actColumnsCtl.actGrid.ColumnDefinitions.Add(col.actColDefTitle)
        actZeilenCtl.actGrid.ColumnDefinitions.Add(col.actColDefZeilen)

        insertGridItem(actColumnsCtl.actGrid, col.actLabel, 1, col.actSpaltenNr, 1)
        insertGridItem(actColumnsCtl.actGrid, col.actSplitter, 1, col.actSpaltenNr, 1)

    Catch ex As Exception
        showError(ex)
    End Try

End Sub

''' <summary>
''' Removes every row and all marker and body grid rows and children, and resets the selection and
''' actRecord; the columns and header stay.
''' </summary>
Public Sub deleteZeilen()

        Try
            Dim zeile As ClassTabellenZeileBasis
            For Each zeile In actZeilen
                zeile.free()
            Next
            actZeilen.Clear()

            actMarkierer.actGrid.RowDefinitions.Clear()
            actMarkierer.actGrid.Children.Clear()
            actZeilenCtl.actGrid.RowDefinitions.Clear()
            actZeilenCtl.actGrid.Children.Clear()

            actTabellenZeile = Nothing
            actZelle = Nothing
            actRecord = Nothing
            actColumn = Nothing

        Catch ex As Exception
            showError(ex)
        End Try

End Sub

''' <summary>
''' Without nachZeile the row is appended: its grid rows go last and its internal number is the new
''' count. With nachZeile, e.g. after internal row 3 of 5, the new row gets 4, its row definitions
''' are inserted at 0-based index 3, old rows 4 and 5 become 5 and 6, and the collection inserts it
''' after position 3. moveZeilen must run before the collection insert, because it reads old rows by
''' their old positions.
''' </summary>
Public Sub addZeile(neueZeile As ClassTabellenZeileBasis, Optional nachZeile As ClassTabellenZeileBasis = Nothing)

        Try
            Dim row As ClassTabellenZeile
            Dim vorhergehendeZeile As ClassTabellenZeile
            If nachZeile Is Nothing Then
                actMarkierer.actGrid.RowDefinitions.Add(neueZeile.actRowDefMarkierer)
                actZeilenCtl.actGrid.RowDefinitions.Add(neueZeile.actRowDefZeilen)
                neueZeile.actInterneZeilenNr = actZeilen.Count + 1
                actZeilen.Add(neueZeile)
            Else
                neueZeile.actInterneZeilenNr = nachZeile.actInterneZeilenNr + 1
                actMarkierer.actGrid.RowDefinitions.Insert(neueZeile.actInterneZeilenNr - 1, neueZeile.actRowDefMarkierer)
                actZeilenCtl.actGrid.RowDefinitions.Insert(neueZeile.actInterneZeilenNr - 1, neueZeile.actRowDefZeilen)
                moveZeilen(nachZeile.actInterneZeilenNr + 1, actZeilen.Count, +1)
                actZeilen.Add(neueZeile, Nothing, , nachZeile.actInterneZeilenNr)
            End If

            ' A data row given number 0 is numbered on from the previous data row, or gets 1 if
            ' there is none; a non-zero number is kept.
            Select Case neueZeile.actTyp
                Case ClassTabellenZeileBasis.typZeile.zeile
                    row = neueZeile
                    If row.actZeilenNr = 0 Then
                        vorhergehendeZeile = row.getPrevZeile()
                        If vorhergehendeZeile Is Nothing Then
                            row.actZeilenNr = 1
                        Else
                            row.actZeilenNr = vorhergehendeZeile.actZeilenNr + 1
                        End If
                    End If
            End Select

        Catch ex As Exception
            showError(ex)
        End Try

End Sub


    ''' <summary>
    ''' Adds offset to the internal numbers of rows at positions von to bis. For data rows the
    ''' displayed number shifts too and is redrawn. Grid.SetRow is 0-based, so each label and cell
    ''' moves to internal number minus 1; e.g. with offset +1, the row at position 4 moves from grid
    ''' row 3 to grid row 4. Rows without controls only get new numbers.
    ''' </summary>
    Public Sub moveZeilen(von As Integer, bis As Integer, offset As Integer)

        Try
            Dim i As Integer
            Dim row As ClassTabellenZeileBasis
            Dim zeile As ClassTabellenZeile
            For i = von To bis
                row = actZeilen(i)
                row.actInterneZeilenNr += offset
                If row.actTyp = ClassTabellenZeileBasis.typZeile.zeile Then
                    zeile = row
                    zeile.actZeilenNr += offset
                    zeile.showZeilenNr()
                    zeile.updateSelektion()
                End If
                If row.actLabel IsNot Nothing Then Grid.SetRow(row.actLabel, row.actInterneZeilenNr - 1)
                If row.actZellenx IsNot Nothing Then
                    Dim zelle As ClassTabellenZelle
                    For Each zelle In row.actZellenx
                        If zelle IsNot Nothing Then Grid.SetRow(zelle, row.actInterneZeilenNr - 1)
                    Next
                End If
            Next

        Catch ex As Exception
            showError(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Returns the first data row whose controls exist but which is outside the visible window,
    ''' skipping ausnahme and the selected row; returns Nothing if there is no such row.
    ''' </summary>
    Public Function sucheWiederverwendbareZeile(ausnahme As ClassTabellenZeile) As ClassTabellenZeile

        Dim rowNext As ClassTabellenZeile = Nothing

        Try
            For Each tabellenZeile As ClassTabellenZeileBasis In actZeilen
                If tabellenZeile.actTyp = ClassTabellenZeileBasis.typZeile.zeile And tabellenZeile.actCtlAngelegt And Not tabellenZeile.actIstSichtbar And tabellenZeile IsNot ausnahme And tabellenZeile IsNot actTabellenZeile Then
                    rowNext = tabellenZeile
                    Exit For
                End If
            Next
        Catch ex As Exception
            showError(ex)
        End Try

        Return rowNext

    End Function

    ''' <summary>
    ''' zeilenNr is the 1-based internal number; an out-of-range number goes to showError and yields
    ''' Nothing.
    ''' </summary>
    Public Function getZeile(zeilenNr As Integer) As ClassTabellenZeileBasis

        Dim zeile As ClassTabellenZeileBasis = Nothing

        Try
            zeile = actZeilen(zeilenNr)
        Catch ex As Exception
            showError(ex)
        End Try

        Return zeile

    End Function


''' <summary>
''' Copies the body's vertical offset to the marker pane and its horizontal offset to the header;
''' the comparisons stop the panes from scrolling each other in a loop. A purely horizontal scroll
''' leaves VerticalOffset unchanged, so visible rows are rebuilt only on vertical moves.
''' </summary>
Private Sub actZeilenCtl_ScrollChanged(sender As Object, e As ScrollChangedEventArgs) Handles actZeilenCtl.ScrollChanged

        Try
        If e.HorizontalChange = 0 And e.VerticalChange = 0 Then Exit Sub

        If actMarkierer.ContentVerticalOffset <> actZeilenCtl.ContentVerticalOffset Then actMarkierer.ScrollToVerticalOffset(actZeilenCtl.ContentVerticalOffset)
        If actColumnsCtl.ContentHorizontalOffset <> actZeilenCtl.ContentHorizontalOffset Then actColumnsCtl.ScrollToHorizontalOffset(actZeilenCtl.ContentHorizontalOffset)

        If actLastOffsetStandardFelder = actZeilenCtl.VerticalOffset Then Exit Sub
        actLastOffsetStandardFelder = actZeilenCtl.VerticalOffset


            createSichtbareZeilen()

        Catch ex As Exception
            showError(ex)
        End Try

End Sub

    ''' <summary>
    ''' Dragging or resizing in the header moves the body horizontally; the body handler then finds
    ''' the offsets equal and does not scroll back.
    ''' </summary>
    Private Sub actColumnsCtl_ScrollChanged(sender As Object, e As ScrollChangedEventArgs) Handles actColumnsCtl.ScrollChanged

        Try
        If e.HorizontalChange = 0 Then Exit Sub

        If actZeilenCtl.ContentHorizontalOffset <> actColumnsCtl.ContentHorizontalOffset Then
            actZeilenCtl.ScrollToHorizontalOffset(actColumnsCtl.ContentHorizontalOffset)
        End If

        Catch ex As Exception
            showError(ex)
        End Try

    End Sub


    ''' <summary>
    ''' Scrolling the marker pane moves the body, whose own handler then rebuilds the visible rows.
    ''' </summary>
    Private Sub actMarkierer_ScrollChanged(sender As Object, e As ScrollChangedEventArgs) Handles actMarkierer.ScrollChanged

        Try
        If e.HorizontalChange = 0 And e.VerticalChange = 0 Then Exit Sub

        If actMarkierer.ContentVerticalOffset = actZeilenCtl.ContentVerticalOffset Then Exit Sub

        actZeilenCtl.ScrollToVerticalOffset(actMarkierer.ContentVerticalOffset)

        Catch ex As Exception
            showError(ex)
        End Try

    End Sub

    ''' <summary>
    ''' A new size can show more or fewer rows, so the visible window is computed again.
    ''' </summary>
    Private Sub ClassTabelle_SizeChanged(sender As Object, e As SizeChangedEventArgs) Handles Me.SizeChanged

        Try
            createSichtbareZeilen()

        Catch ex As Exception
            showError(ex)
        End Try

End Sub

''' <summary>
''' Builds the visible rows and, in group mode, passes the collected new data rows to createZeilen
''' handlers; the event is raised even when the collection is empty.
''' </summary>
Public Sub createSichtbareZeilen()

    Dim neueZeilen As New Collection

        Try

            doCreateSichtbareZeilen(neueZeilen)

            If actCreateZeilenAsGroup Then RaiseEvent createZeilen(neueZeilen)

        Catch ex As Exception
            showError(ex)
        End Try

End Sub

    ''' <summary>
    ''' Assumes each row is actStyleHöhe tall. Example: style height 20, body scrolled by 400,
    ''' viewport 300 high: the first row is 400/20 = 20, minus the buffer gives 5; the last row is
    ''' (400+300)/20 + 1 = 36, plus the buffer gives 51, capped at the row count. Assigning the
    ''' Double quotients to Integer rounds them. Rows 5 to 51 get controls, and discardable rows
    ''' outside that range lose theirs.
    ''' </summary>
    Private Sub doCreateSichtbareZeilen(neueZeilen As Collection)

    Try
        Dim actZeile As ClassTabellenZeileBasis
        Const dyPuffer As Integer = 15
        Const dyPufferNachUnten As Integer = 15

        Dim anzZeilen As Integer = actZeilen.Count
        Dim anfangsZeile As Integer
        Dim endZeile As Integer

        Dim ptTopLeft As New Point(0, 0)
        ptTopLeft = actZeilenCtl.actGrid.TranslatePoint(ptTopLeft, actZeilenCtl)
        anfangsZeile = -ptTopLeft.Y / actStyleHöhe
        anfangsZeile -= dyPuffer
        If anfangsZeile < 1 Then anfangsZeile = 1
        endZeile = (-ptTopLeft.Y + actZeilenCtl.ActualHeight) / actStyleHöhe + 1
        endZeile += dyPufferNachUnten
        If endZeile > anzZeilen Then endZeile = anzZeilen

        ' Counts only rows with non-zero height, so hidden rows neither take a slot in the window
        ' nor shift the rows below them.
        Dim controlIndex As Integer = 1
        For Each actZeile In actZeilen
            ' Rows of height 0 are skipped completely: their visibility flag and controls stay as
            ' they were.
            If actZeile.actRowDefZeilen.Height.Value > 0 Then
                actZeile.actIstSichtbar = (controlIndex >= anfangsZeile And controlIndex <= endZeile)
                If actZeile.actIstSichtbar Then
                    ' createLabel is called on every pass for each visible row, not only when it
                    ' first appears.
                    actZeile.createLabel()
                    If Not actZeile.actCtlAngelegt Then
                        ' In group mode only data rows are deferred to the createZeilen event;
                        ' other row types build their cells at once.
                        If actCreateZeilenAsGroup And actZeile.actTyp = ClassTabellenZeileBasis.typZeile.zeile Then
                            neueZeilen.Add(actZeile)
                        Else
                            actZeile.createZellen()
                        End If
                    End If
                Else
                    ' The selected row keeps its controls even when off screen, and rows not
                    ' marked discardable are never cleared.
                    If actZeile.actIstVerwerfbar And actZeile.actCtlAngelegt And actZeile IsNot actTabellenZeile Then actZeile.clear()
                End If
                controlIndex += 1
            End If
        Next
    Catch ex As Exception
        showError(ex)
    End Try

End Sub

''' <summary>
''' Empties actColumns and the column definitions of the header and body grids; rows and header
''' children are not touched.
''' </summary>
Public Sub resetColumns()

        Try
            actColumns.Clear()

            actColumnsCtl.actGrid.ColumnDefinitions.Clear()
            actZeilenCtl.actGrid.ColumnDefinitions.Clear()

        Catch ex As Exception
            showError(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Columns with actAutoSizeOnStart start at their header text width and grow to the widest cell
    ''' text among rows that already have controls, so rows not yet built are not measured. With
    ''' inklMarke the marker column becomes the widest of the header label and the row number labels
    ''' (plus checkbox width when shown), plus the splitter width and 2; e.g. a widest width of 40
    ''' gives 40 + 4 + 2 = 46.
    ''' </summary>
    Public Sub initSpalten(Optional inklMarke As Boolean = False)

        Try
            Dim width As Double

            Dim maxMarkeDx As Double = 0
            If inklMarke Then
                width = getTextWidth(actLabelMarkeInfo, actLabelMarkeInfo.getText())
                maxMarkeDx = width
            End If

            Dim col As ClassTabellenColumn
            For Each col In actColumns
                If col.actAutoSizeOnStart Then
                    width = getTextWidth(col.actLabel, col.actLabel.getText)
                    col.actDx = width
                End If

            Next

            Dim tabellenZeile As ClassTabellenZeileBasis
            Dim zeile As ClassTabellenZeile
            For Each tabellenZeile In actZeilen
                If tabellenZeile.actTyp = ClassTabellenZeileBasis.typZeile.zeile Then
                    zeile = tabellenZeile
                    If zeile.actCtlAngelegt Then
                        If inklMarke Then
                            width = getTextWidth(zeile.actLabelNr, nzStr(zeile.actLabelNr.Content))
                            If actShowCheckboxes Then width += zeile.actCheckBox.Width
                            If width > maxMarkeDx Then maxMarkeDx = width
                        End If
                        For Each col In actColumns
                            If col.actAutoSizeOnStart Then
                                Dim zelle = zeile.getZelle(col.actSpaltenNr)
                                If zelle IsNot Nothing Then
                                    width = zelle.getTextDx
                                    If width > col.actDx Then
                                        col.actDx = width
                                    End If
                                End If
                            End If
                        Next
                    End If
                End If
            Next
            If inklMarke Then
                actMarkeDx = maxMarkeDx + actSplitter.Width + 2
                ColumnDefinitions(0).Width = New GridLength(actMarkeDx)
            End If

            ' Widths are only applied after all rows were measured, so each auto-size column gets
            ' its final maximum at once.
            For Each col In actColumns
                If col.actAutoSizeOnStart Then
                    col.setDx(col.actDx)
                End If
            Next

        Catch ex As Exception
            showError(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Walks forward from abInterneZeilenNr and returns the last data row before the first row of
    ''' another type; e.g. with data rows at 3, 4, 5 and a group at 6, a start of 3 gives row 5.
    ''' Returns Nothing if the start row is not a data row or lies beyond the count.
    ''' </summary>
    Public Function getLastZeile(abInterneZeilenNr As Integer) As ClassTabellenZeile

        Dim zeile As ClassTabellenZeile = Nothing

        Try
            Dim row As ClassTabellenZeileBasis
            Dim i As Integer
            For i = abInterneZeilenNr To actZeilen.Count
                row = getZeile(i)
                If row.actTyp <> ClassTabellenZeileBasis.typZeile.zeile Then Exit For
                zeile = row
            Next

        Catch ex As Exception
            showError(ex)
        End Try

        Return zeile

    End Function

    ''' <summary>
    ''' Returns the first data row in display order, skipping group rows, or Nothing if there is
    ''' none.
    ''' </summary>
    Public Function getFirstZeile() As ClassTabellenZeile

        Dim zeile As ClassTabellenZeile = Nothing

        Try
            Dim row As ClassTabellenZeileBasis
            For Each row In actZeilen
                If row.actTyp = ClassTabellenZeileBasis.typZeile.zeile Then
                    zeile = row
                    Exit For
                End If
            Next

        Catch ex As Exception
            showError(ex)
        End Try

        Return zeile

    End Function

    ''' <summary>
    ''' Widths are returned in column order, matching actSpaltenNr.
    ''' </summary>
    Public Function getSpaltenBreiten() As Collection

        Dim breiten As New Collection

        Try
            Dim col As ClassTabellenColumn
            For Each col In actColumns
                breiten.Add(col.actDx)
            Next

        Catch ex As Exception
            showError(ex)
        End Try

        Return breiten

    End Function

    ''' <summary>
    ''' Total width is the marker column plus each column's actDx.
    ''' </summary>
    Public Function getBreite() As Double

        Dim breite As Double = actMarkeDx
        Try
            Dim col As ClassTabellenColumn
            For Each col In actColumns
                breite += col.actDx
            Next

        Catch ex As Exception
            showError(ex)
        End Try

        Return breite

    End Function

''' <summary>
''' Double-clicking the marker header toggles all checkboxes: if no enabled row is marked, every row
''' gets marked, otherwise every row is unmarked. Without checkboxes getMarkierteZeilen returns
''' Nothing and nothing happens.
''' </summary>
Private Sub actLabelMarkeInfo_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs) Handles actLabelMarkeInfo.MouseDoubleClick

        Try
        Dim markierteZeilen = getMarkierteZeilen(True)
        If markierteZeilen Is Nothing Then Exit Sub

        markiereZeilen(markierteZeilen.Count = 0)

        actLabelMarkeInfo.Focus()
        Catch ex As Exception
            showError(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Returns Nothing when checkboxes are not shown, and an empty collection when none are marked,
    ''' so callers can tell the two apart. With nurAktivierteCheckboxes, marked rows whose checkbox
    ''' is disabled are left out.
    ''' </summary>
    Public Function getMarkierteZeilen(Optional nurAktivierteCheckboxes As Boolean = False) As Collection

        Dim markierteZeilen As Collection = Nothing

        Try
            If Not actShowCheckboxes Then Exit Function

            markierteZeilen = New Collection
            For Each tabellenZeile As ClassTabellenZeileBasis In actZeilen
                If tabellenZeile.actTyp = ClassTabellenZeileBasis.typZeile.zeile Then
                    Dim zeile As ClassTabellenZeile = tabellenZeile
                    If zeile.actMarke And (Not nurAktivierteCheckboxes Or zeile.markeEnabled) Then
                        markierteZeilen.Add(zeile)
                    End If
                End If
            Next

        Catch ex As Exception
            showError(ex)
        End Try

        Return markierteZeilen

    End Function

    ''' <summary>
    ''' Calls setMarke with flag on every data row, whether or not it has controls; does nothing
    ''' without checkboxes.
    ''' </summary>
    Public Sub markiereZeilen(flag As Boolean)

        Try
            If Not actShowCheckboxes Then Exit Sub

            For Each tabellenZeile As ClassTabellenZeileBasis In actZeilen
                If tabellenZeile.actTyp = ClassTabellenZeileBasis.typZeile.zeile Then
                    CType(tabellenZeile, ClassTabellenZeile).setMarke(flag)
                End If
            Next

        Catch ex As Exception
            showError(ex)
        End Try

    End Sub


''' <summary>
''' Up and Down move focus to the previous or next data row, passing the bound field of the current
''' cell so focus lands in the same column. An open combo box dropdown keeps the arrow keys for
''' itself. The key is marked handled only when a target row exists, so at the first or last row it
''' passes through.
''' </summary>
Private Sub ClassTabelle_PreviewKeyDown(sender As Object, e As KeyEventArgs) Handles Me.PreviewKeyDown

        Dim newZeile As ClassTabellenZeile = Nothing
        Dim ctl As FrameworkElement
        Dim gebundenAn As String = ""

        Try
        If actTabellenZeile Is Nothing Then Exit Sub
        If actZelle IsNot Nothing Then
            ctl = actZelle.getControl()
            If isAbleitung(ctl.GetType, GetType(ComboBox)) Then
                If CType(ctl, ComboBox).IsDropDownOpen Then Exit Sub
            End If
            gebundenAn = actZelle.actFormatierung.actGebundenAn
        End If

        Select Case e.Key
            Case Key.Up
                newZeile = actTabellenZeile.getPrevZeile()
            Case Key.Down
                newZeile = actTabellenZeile.getNextZeile()
        End Select

        If newZeile Is Nothing Then Exit Sub

        e.Handled = True

        newZeile.focus(gebundenAn)

        Catch ex As Exception
            showError(ex)
        End Try

    End Sub

''' <summary>
''' Builds a print document from this table and prints it only if building succeeded; a zeilenHöhe
''' of 0 is passed on unchanged.
''' </summary>
Public Sub print(info As String, fortschritt As ClassFortschritt, Optional zeilenHöhe As Double = 0)

    Try
        Dim printTabelle As New ClassPrintTabelle(Me, zeilenHöhe)
        If Not printTabelle.dokumentErzeugen(info, fortschritt) Then Exit Sub

        printTabelle.drucken(info)

    Catch ex As Exception
        showError(ex)
    End Try

End Sub

''' <summary>
''' Deselects the old row and selects the new one, then raises newSelectedRow; selecting the current
''' row again does nothing. actTabellenZeile itself is not assigned here.
''' </summary>
Public Sub doSelectZeile(newZeile As ClassTabellenZeile)
    Try

    If actTabellenZeile Is newZeile Then Exit Sub
    If actTabellenZeile IsNot Nothing Then actTabellenZeile.doSelected(False)
    If newZeile IsNot Nothing Then newZeile.doSelected(True)
    RaiseEvent newSelectedRow()

    Catch ex As Exception
        showError(ex)
    End Try

End Sub
''' <summary>
''' Passing Nothing deselects the current row; the record and cell references are dropped after it.
''' </summary>
Public Sub clearActZeile()
    Try
        doSelectZeile(Nothing)

        actRecord = Nothing
        actZelle = Nothing
    Catch ex As Exception
        showError(ex)
    End Try
End Sub

''' <summary>
''' Redraws the selected row whenever the table gains or loses focus, so its selection look can
''' follow the focus state.
''' </summary>
Private Sub ClassTabelle_LostGotFocus(sender As Object, e As RoutedEventArgs) Handles Me.LostFocus, Me.GotFocus

    Try
    If actTabellenZeile Is Nothing Then Exit Sub

    actTabellenZeile.updateSelektion()
    Catch ex As Exception
        showError(ex)
    End Try

End Sub

    ''' <summary>
    ''' Lets rows and cells raise this table's events, which only the declaring class can do
    ''' directly.
    ''' </summary>
    Public Sub raiseOpenTabellenZeile(tabellenZeile As ClassTabellenZeile)

        Try
            RaiseEvent openTabellenZeile(tabellenZeile)

        Catch ex As Exception
            showError(ex)
        End Try

    End Sub

    Public Sub raiseNewSelectedZelle()

        Try
            RaiseEvent newSelectedZelle()

        Catch ex As Exception
            showError(ex)
        End Try

    End Sub

    Public Sub raiseMarkeChanged(markeId As String)

        Try
            RaiseEvent markeChanged(markeId)

        Catch ex As Exception
            showError(ex)
        End Try

    End Sub

''' <summary>
''' Runs in the preview phase, so with actSelectZeileOnClick a click on a cell is swallowed before
''' the cell sees it and opens the cell's row instead. The row must be a ClassTabellenZeileDb; any
''' other row type makes the cast fail and goes to showError.
''' </summary>
Private Sub ClassTabelle_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs) Handles Me.PreviewMouseLeftButtonDown

    Try
        If Not actSelectZeileOnClick Then Exit Sub

        Dim zelle As ClassTabellenZelle = getTextelement(e.Source)
        If zelle Is Nothing Then Exit Sub

        e.Handled = True

        raiseOpenTabellenZeile(CType(zelle.actTabellenZeile, ClassTabellenZeileDb))

    Catch ex As Exception
        showError(ex)
    End Try

End Sub

''' <summary>
''' Enables or disables the checkbox of each data row without changing whether it is marked.
''' </summary>
Public Sub markenDeAktivieren(aktivieren As Boolean)

    Try
        For Each row As ClassTabellenZeileBasis In actZeilen
            If row.actTyp = ClassTabellenZeileBasis.typZeile.zeile Then
                CType(row, ClassTabellenZeile).markeEnabled = aktivieren
            End If
        Next
    Catch ex As Exception
        showError(ex)
    End Try

End Sub

''' <summary>
''' Opens or closes each group row; data rows are left alone.
''' </summary>
Public Sub alleGruppenSchließenÖffnen(öffnen As Boolean)

    Try
        Dim row As ClassTabellenZeileBasis
        Dim gruppe As ClassTabellenGruppe
        For Each row In actZeilen
            If row.actTyp = ClassTabellenZeileBasis.typZeile.gruppe Then
                gruppe = row
                If öffnen Then
                    gruppe.open()
                Else
                    gruppe.close()
                End If
            End If
        Next
    Catch ex As Exception
        showError(ex)
    End Try

End Sub

End Class
