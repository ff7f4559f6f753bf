' Shows the rows of a system table as a grid. The constructor loads records through the
' application's loadSystemRecords with the given table, fields, filter, sort order and limit,
' builds the columns, then adds one ClassTabellenZeileDbProgramm per record. Columns come from the
' passed formatting collection when there is one, otherwise one column per field of the first
' record. markiereZeilenAllgemein can later set each data row's mark from a list of IDs.
Imports elteTra
Imports dalteVio

Public Class ClassTabelleDbProgramm
    Inherits ClassTabelle

    Dim actTabellenName As String
    '
    ' ------------------------------------------------------------------------------------------
    ' constructor
    ' ------------------------------------------------------------------------------------------
    Public Sub New(ByVal applikationUI As ClassApplikationUI,
                   ByVal tabelle As String,
                   ByVal sel As String,
                   ByVal felder As String,
                   Optional ByVal sortierung As String = "",
                   Optional ByVal maxDatensätze As Integer = 0,
                   Optional ByVal showCheckboxes As Boolean = False,
                   Optional ByVal inclZeilenNr As Boolean = True,
                   Optional ByVal formatierungen As Collection = Nothing)

        MyBase.New("", applikationUI, False, inclZeilenNr, "Marke", 0, showCheckboxes, 0, False, System.Windows.HorizontalAlignment.Left)
        actTabellenName = tabelle

        Dim textStyle As ClassTextStyle = actApplikationUI.actStyleset.getTextStylex(ClassStyleSet.typTextStyles.styleDatenfeld)

        ' Records are loaded before any column exists because, without formatierungen, the columns
        ' are derived from the loaded data.
        Dim records As ClassDbRecordList = actApplikationUI.actApplikation.loadSystemRecords(tabelle, felder, sel, sortierung, maxDatensätze)

        ' With no formatierungen and no records, neither branch runs, so the table gets no columns
        ' and insertZeilen adds no rows.
        If Not formatierungen Is Nothing Then
            'Spalten offensichtlich festgelegt, ökay, dann mal machen
            For Each formatierung As ClassTextelementFormatierung In formatierungen
                ' Given formatting wins even when no records came back, so the grid still gets its
                ' headers; each column starts 100 wide.
                Dim spalte As ClassTabellenColumn = New ClassTabellenColumn(Me, formatierung, 100, True, False, "")
                addColumn(spalte, Nothing)
            Next

        ElseIf records.Count > 0 Then

            'dann nehmen wir erst mal ersten datensatz

            Dim record As ClassDbRecord = records.getRecord(1)

            'und basierend auf diesem Datensatz: Formatierungen festlegen für die Tabelle

            For Each feld As ClassDbFeld In record.actFelder.Values

                ' The first record decides the whole layout: one column per field in the order of
                ' actFelder.Values, typed from the runtime type of that record's value. For
                ' example, a first record with three fields gives three columns of width 100.
                Dim datenTyp As ModulDatentypen.dbFeldTyp = getObjektTyp(feld.actWert.GetType)
                Dim formatierung As New ClassTextelementFormatierung(actApplikationUI, textStyle, datenTyp)
                ' Binding the formatting to the field's actGebundenAn lets each row look up its
                ' cell value by this name when its cells are built.
                formatierung.actGebundenAn = feld.actGebundenAn

                Dim spalte As ClassTabellenColumn = New ClassTabellenColumn(Me, formatierung, 100, True, False, "")
                addColumn(spalte, Nothing)

            Next
        End If

        'und nun die Tabelle erzeugen:
        insertZeilen(records)

    End Sub
    '
    ' ------------------------------------------------------------------------------------------
    '
    ' ------------------------------------------------------------------------------------------
    Private Sub insertZeilen(ByVal records As ClassDbRecordList)
        ' An error while adding rows is reported through showError and ends the loop, and rows
        ' added before it stay in the table.
        Try

            For Each record As ClassDbRecord In records

                Dim zeile As New ClassTabellenZeileDbProgramm(Me, record)
                addZeile(zeile, Nothing)

            Next

        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub
    ''' <summary>
    ''' Handles each data row, meaning rows of type zeile; other row kinds are skipped. The row is
    ''' marked when its ID field value, passed through nzStr, is a key of IDListe, and unmarked
    ''' otherwise. IDListe is a Visual Basic Collection, so Contains tests keys, not items: a list
    ''' filled with Add(x, "42") marks the row whose ID field reads "42". Passing Nothing clears the
    ''' mark of every data row.
    ''' </summary>
    Public Sub markiereZeilenAllgemein(IDListe As Collection, IDFeld As String)
        Try

            For Each zeile As ClassTabellenZeileBasis In actZeilen

                If zeile.actTyp = ClassTabellenZeileBasis.typZeile.zeile Then
                    Dim tabellenzeile As ClassTabellenZeileDbProgramm = zeile

                    Dim markieren As Boolean
                    If IDListe Is Nothing Then
                        markieren = False
                    Else
                        markieren = IDListe.Contains(nzStr(tabellenzeile.actRecord.getValue(IDFeld, True)))
                    End If

                    tabellenzeile.setMarke(markieren)

                End If
            Next

        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub
End Class
