' Shows the rows of one database table as a table view and keeps it in step with the database. The
' constructor only stores the table name, selection, field list, sort order, ID field and optional
' column formats. `init` loads the records, builds columns if asked, adds one row per record and
' raises `dataLoaded`. `setSortierung` reuses `init` to reload the data in the new order, then
' restores the checkbox marks by ID. `Option Compare Text` makes string comparisons such as the
' empty-string checks case-insensitive.
Option Compare Text

Imports elteTra
Imports dalteVio

Public Class ClassTabelleRecords
    Inherits ClassTabelle

#Region "Member-Variablen"
    ''' <summary>
    ''' Optional preset column formats. When Nothing, `init` derives the columns from the first
    ''' loaded record.
    ''' </summary>
    Private actFormatierungen As Collection

    Private actRecords As ClassDbRecordList
    Private actDB As ClassDatenbank
    Private actFelder As String
    Private actSelektion As String
    Private actSortierung As String
    Private actDbTabelle As String
    Private actIDFeld As String

    Public Event dataLoaded()

#End Region

#Region "Konstruktor-Deklaration"
    Sub New(ByVal applikationUI As ClassApplikationUI,
            ByVal datenbank As ClassDatenbank,
            ByVal tabelle As String,
            Optional ByVal maxDatensätze As Integer = 0,
            Optional ByVal showCheckboxes As Boolean = False,
            Optional ByVal inclZeilenNr As Boolean = True,
            Optional ByVal formatierungen As Collection = Nothing,
            Optional ByVal idfeld As String = "system_id",
            Optional sortierung As String = "",
            Optional selektion As String = "",
            Optional felder As String = "*")

        ' The base table gets fixed settings. The values stored below are only used once `init`
        ' runs.
        MyBase.New("", applikationUI, False, inclZeilenNr, "Marke", 0, showCheckboxes, 0)
        Try
            ' Parameterübergabe
            actFormatierungen = formatierungen
            actDB = datenbank
            actFelder = felder
            actSelektion = selektion
            actSortierung = sortierung
            actDbTabelle = tabelle
            actIDFeld = idfeld
        Catch ex As Exception
            showError(ex, 0, "")
        End Try

    End Sub
#End Region

#Region "Methoden-Deklarationen"

    ''' <summary>
    ''' Returns True only if loading, building columns, adding rows and raising `dataLoaded` all
    ''' finish without an exception. Any failure goes to `showError` and the result stays False.
    ''' </summary>
    Public Function init(ByVal inklSpalten As Boolean) As Boolean
        init = False
        Try
            ' The record list is replaced on each call, so a later `init` reflects the current
            ' `actSortierung` and `actSelektion`.
            actRecords = actDB.loadRecords(actDbTabelle, actSelektion, actFelder, actSortierung, 0)
            ' Vorlage-Formatierung holen
            Dim vorlageFormatierungLabel As ClassTextStyle = actApplikationUI.actStyleset.getTextStylex(ClassStyleSet.typTextStyles.styleDatenfeld)
            ' Pass False when columns already exist, as `setSortierung` does, so that reloading
            ' does not add duplicate columns.
            If inklSpalten Then
                ' Spalten-Formatierung noch nicht vorhanden
                If (actFormatierungen Is Nothing) Then
                    ' Records holen
                    If actRecords.Count > 0 Then
                        ' Columns come from the first record alone. If the table returns no
                        ' records, no columns are created.
                        Dim record As ClassDbRecord = actRecords.getRecord(1)
                        Dim vorlageFormatierung As ClassTextelementFormatierung
                        ' Felder durchiterieren
                        For Each feldValue As ClassDbFeld In record.actFelder.Values
                            ' Formatierung ableiten
                            Dim datentyp As ModulDatentypen.dbFeldTyp
                            ' A field that holds no value gives no runtime type, so its column
                            ' falls back to text type.
                            If feldValue.actWert Is Nothing Then
                                datentyp = ModulDatentypen.dbFeldTyp.typText
                            Else
                                datentyp = ModulSonstiges3.getObjektTyp(feldValue.actWert.GetType)
                            End If
                            vorlageFormatierung = New ClassTextelementFormatierung(actApplikationUI, vorlageFormatierungLabel, datentyp)
                            ' GebundenAn und Bezeichnung entspricht dem Feldnamen
                            vorlageFormatierung.actGebundenAn = feldValue.actGebundenAn
                            vorlageFormatierung.actBezeichnung = feldValue.actGebundenAn
                            ' Spalten erstellen
                            Dim spalte As New ClassTabellenColumnRecords(Me, vorlageFormatierung, 100, True)
                            ' The label stays the field name; setSortierung sorts by the bound
                            ' field.
                            spalte.actBezeichnung = feldValue.actGebundenAn
                            addColumn(spalte, Nothing)
                        Next
                    End If
                    ' Spalten-Formatierung ist vorgegeben
                Else
                    Dim vorlageFormatierung As ClassTextelementFormatierung
                    ' One 100-wide column is built per preset format, in the order of the
                    ' collection.
                    For Each vorlageFormatierung In actFormatierungen
                        Dim spalte As New ClassTabellenColumnRecords(Me, vorlageFormatierung, 100, True)
                        addColumn(spalte, Nothing)
                    Next
                End If
            End If
            insertZeilen()
            RaiseEvent dataLoaded()
            init = True
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
        Return init
    End Function

    Private Sub insertZeilen()
        Try
            For Each record As ClassDbRecord In actRecords
                Dim neueZeile As New ClassTabellenZeileRecords(Me, record)
                addZeile(neueZeile, Nothing)
            Next
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    ''' <summary>
    ''' A row is marked exactly when the string form of its `IDFeld` value is a key in `IDListe`.
    ''' For example, with keys "7" and "9", rows whose ID is 7 or 9 get marked and all others are
    ''' cleared. If `IDListe` is Nothing, every record row is unmarked.
    ''' </summary>
    Public Sub markiereZeilenAllgemein(IDListe As Collection, IDFeld As String)
        Try
            For Each abstractZeile As ClassTabellenZeileBasis In actZeilen
                ' Only plain record rows are cast and marked. Other row kinds in `actZeilen` are
                ' skipped.
                If abstractZeile.actTyp = ClassTabellenZeileBasis.typZeile.zeile Then
                    Dim zeile As ClassTabellenZeileRecords = CType(abstractZeile, ClassTabellenZeileRecords)
                    Dim zuMarkieren As Boolean
                    If IDListe Is Nothing Then
                        zuMarkieren = False
                    Else
                        zuMarkieren = IDListe.Contains(nzStr(zeile.actRecord.getValue(IDFeld, True)))
                    End If
                    zeile.setMarke(zuMarkieren)
                End If
            Next
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub
    Public Function setSortierung(ByVal tabellenSpalte As ClassTabellenColumnRecords) As Boolean
        Dim markierte As Collection = Nothing
        Try
            ' Zuerst die markierten Zeilen merken (wenn Markierungen aktiviert sind)
            If Not actDB Is Nothing And actDbTabelle <> "" Then

                ' Marks are saved only when checkboxes are shown and an ID field is set. Otherwise
                ' `markierte` stays Nothing and no marks are restored.
                If actShowCheckboxes And actIDFeld <> "" Then
                    markierte = New Collection
                    For Each zeile As ClassTabellenZeileRecords In actZeilen
                        If zeile.actMarke Then
                            Dim system_id As String = nzStr(zeile.actRecord.getValue(actIDFeld, True))
                            ' Each marked ID is stored as both item and key, so `Contains` can
                            ' find it by key later.
                            markierte.Add(system_id, system_id)
                        End If
                    Next
                End If

                ' Alle Zeilen löschen
                deleteZeilen()

                ' Sortierung setzen
                actSortierung = tabellenSpalte.actFormatierung.actGebundenAn

                ' Sorting is done by reloading from the database with the new order, not by
                ' reordering rows in memory. Existing columns are kept.
                init(False)

                createSichtbareZeilen()

            End If

            ' Alle markierten Zeilen wieder auswählen
            If Not markierte Is Nothing Then
                ' Marks are matched by ID, not by row position, because the reload has put the
                ' rows in a new order.
                For Each zeile As ClassTabellenZeileRecords In actZeilen
                    Dim system_id As String = nzStr(zeile.actRecord.getValue(actIDFeld, True))
                    If markierte.Contains(system_id) Then
                        zeile.actMarke = True
                    End If
                Next
            End If

        Catch ex As Exception
            showError(ex, 0, "")
        End Try

    End Function

    ''' <summary>
    ''' Calls `remove` on each row in `actZeilen`. Unlike `deleteZeilen` in `setSortierung`, it does
    ''' not reload anything.
    ''' </summary>
    Private Sub removeZeilen()
        Try
            For Each zeile As ClassTabellenZeileRecords In actZeilen
                zeile.remove()
            Next
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub
#End Region

End Class
