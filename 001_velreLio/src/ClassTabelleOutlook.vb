' Fills a grid from the items of one Outlook folder. The constructor only stores the ClassOutlook
' wrapper and the folder, and nothing is shown until update runs. update clears the rows,
' optionally rebuilds the columns, reads the folder's items through getItems and adds one
' ClassTabellenZeileOutlook per kept item, keyed only by its entry ID. Each row builds its own
' cells and reports back through raiseZeileCreated, which raises zeileCreated; tabelleErzeugt
' follows once update has filled the table. Option Compare Text makes string comparisons here
' case-insensitive.
Option Compare Text

Imports System.Windows
Imports elteTra
Imports System.Collections.ObjectModel
Imports dalteVio

Public Class ClassTabelleOutlook
    Inherits ClassTabelle

    Public Event zeileCreated(tabellenzeile As ClassTabellenZeileOutlook)
    Public Event tabelleErzeugt()

    Public actOutlook As ClassOutlook
    Dim actFolder As Microsoft.Office.Interop.Outlook.MAPIFolder
    ''' <summary>
    ''' Shared with the rows: its keys are bound field names and its values are the defaults for
    ''' input columns.
    ''' </summary>
    Public actStandardWerte As Collection
    '
    ' -----------------------------------------------------------------------
    ' constructor
    ' -----------------------------------------------------------------------
    Public Sub New(ByVal applikationUI As ClassApplikationUI, info As String,
                   ByVal outlookClass As ClassOutlook,
                   ByVal folder As Microsoft.Office.Interop.Outlook.MAPIFolder,
                   Optional ByVal inclMarke As Boolean = False)

        MyBase.New(info, applikationUI, False, True, "Marke", 0, inclMarke, 0, False, System.Windows.HorizontalAlignment.Left)
        Try

            actOutlook = outlookClass
            actFolder = folder

        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub
    '
    ' -----------------------------------------------------------------------
    ' update
    ' -----------------------------------------------------------------------
    Public Sub update(filter As String, sortierung As String, absteigendSortieren As Boolean, inklSpalten As Boolean,
                      formatierungen As Collection, eingabeFormatierungen As Collection,
                      fortschritt As ClassFortschritt,
                      Optional standardWerte As Collection = Nothing, Optional checkTerminSerie As Boolean = False)
        Try

            ' Stored before any row is built, because rows read actStandardWerte when they create
            ' their input cells; passing Nothing leaves those cells empty.
            actStandardWerte = standardWerte
            deleteZeilen()
            ' Column definitions live in three places: the column list, the header grid and the
            ' row grid. All three are cleared so the new columns start fresh. With inklSpalten
            ' False, the existing columns are kept and only the rows are rebuilt.
            If inklSpalten Then
                actColumns.Clear()
                actColumnsCtl.actGrid.ColumnDefinitions.Clear()
                actZeilenCtl.actGrid.ColumnDefinitions.Clear()
                insertColumns(formatierungen, eingabeFormatierungen)

                ' Both the header view and the row view are scrolled back to the left so they stay
                ' aligned over the new columns.
                actColumnsCtl.ScrollToHorizontalOffset(0)
                actZeilenCtl.ScrollToHorizontalOffset(0)

            End If

            ' insertZeilen handles its own errors and cancellation, so tabelleErzeugt below is
            ' raised even when reading stopped early.
            insertZeilen(filter, sortierung, absteigendSortieren, fortschritt, checkTerminSerie)

            RaiseEvent tabelleErzeugt()

        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub
    ''' <summary>
    ''' Display columns are added first and input columns after them, so every input column has a
    ''' higher number than every display column; both kinds use the style set's data field width.
    ''' formatierungen is iterated without a check and must not be Nothing, while
    ''' eingabeFormatierungen may be Nothing.
    ''' </summary>
    Private Sub insertColumns(formatierungen As Collection, eingabeFormatierungen As Collection)
        Try

            For Each formatierung As ClassTextelementFormatierung In formatierungen
                Dim spalte As New ClassTabellenColumnOutlook(Me, formatierung, actApplikationUI.actStyleset.actBreiteDatenfeld, True, False)
                addColumn(spalte, Nothing)
            Next

            If Not eingabeFormatierungen Is Nothing Then
                For Each formatierung As ClassTextelementFormatierung In eingabeFormatierungen
                    Dim spalte As New ClassTabellenColumnOutlook(Me, formatierung, actApplikationUI.actStyleset.actBreiteDatenfeld, True, True)
                    addColumn(spalte, Nothing)
                Next
            End If

        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub
    Private Sub insertZeilen(ByVal filter As String, sortierung As String, absteigendSortieren As Boolean,
                             fortschritt As ClassFortschritt, Optional checkTerminSerie As Boolean = False)
        Try

            ' count is the 1-based number of the item being read and goes up for every item,
            ' skipped or not. Progress therefore counts items read, not rows added: 10 items with
            ' 3 recurring appointments give 7 rows while progress runs to 10.
            Dim count As Integer = 1

            Dim items As Microsoft.Office.Interop.Outlook.Items = actOutlook.getItems(actFolder, filter, sortierung, absteigendSortieren)
            If items Is Nothing Then Exit Sub
            fortschritt.setCount(items.Count)

            For Each itemObj As Object In items

                ' A False result from the progress update means reading was stopped; rows added so
                ' far stay in the table.
                If Not fortschritt.update(count, "Outlook-Datensatz einlesen: " & count & "/" & items.Count, 0) Then Exit Sub

                Dim insert As Boolean = True
                ' With checkTerminSerie, any appointment whose RecurrenceState is not
                ' olApptNotRecurring is left out. TypeName is compared case-insensitively under
                ' Option Compare Text.
                If checkTerminSerie AndAlso TypeName(itemObj) = "AppointmentItem" Then
                    'prüfen ob termin-serie
                    Dim termin As Microsoft.Office.Interop.Outlook.AppointmentItem = itemObj
                    If termin.RecurrenceState <> Microsoft.Office.Interop.Outlook.OlRecurrenceState.olApptNotRecurring Then insert = False
                End If


                If insert Then

                    ' Only the entry ID is kept; the row fetches the item again from it whenever
                    ' it needs it.
                    Dim entryID As String = getEntryID(itemObj)
                    Dim zeile As New ClassTabellenZeileOutlook(Me, entryID)
                    addZeile(zeile, Nothing)
                    ' Cells are created after addZeile, so the row is already in the table when
                    ' its cells are built.
                    zeile.createZellen()


                End If

                count += 1


            Next
            fortschritt.reset()

        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub
    ''' <summary>
    ''' Lets the rows raise zeileCreated, because Visual Basic only allows RaiseEvent inside the
    ''' class that declares the event.
    ''' </summary>
    Public Sub raiseZeileCreated(tabellenzeile As ClassTabellenZeileOutlook)
        Try

            RaiseEvent zeileCreated(tabellenzeile)

        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub
    ''' <summary>
    ''' Column numbers are 1-based, and numbers outside 1..actColumns.Count give False. With 4
    ''' display and 2 input columns, 5 and 6 give True, while 3 and 7 give False.
    ''' </summary>
    Public Function isEingabeZelle(spaltenNr As Integer) As Boolean
        isEingabeZelle = False
        Try
            If spaltenNr < 1 Or spaltenNr > actColumns.Count Then Exit Function
            Return CType(actColumns(spaltenNr), ClassTabellenColumnOutlook).actIsUserValue
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Function
    ''' <summary>
    ''' Linear search over all rows that returns the first row whose entry ID matches, compared
    ''' case-insensitively under Option Compare Text, or Nothing when none matches.
    ''' </summary>
    Public Function findZeile(outlookEntryID As String) As ClassTabellenZeileOutlook
        findZeile = Nothing
        Try
            For Each zeile As ClassTabellenZeileOutlook In actZeilen

                If outlookEntryID = zeile.entryID Then Return zeile

            Next

        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Function
End Class
