' Reads a table's rows in batches using keyset paging, so no single query has to return the whole
' table. The constructor stores the query parts and counts the matching rows once. After that,
' nextRecord hands out one row per call and loads the next batch only when the current one is used
' up. Each batch after the first adds a condition that the selection key be greater than the key
' of the last row returned. The batch, the position in it, the overall row index and the last key
' are kept as fields between calls. The prefix and suffix are wrapped around every table and field
' name put into SQL.
Option Compare Text

''' <summary>
''' liest die Datensätze einer Tabelle paketweise
''' </summary>
Public Class ClassRecordStreamer

    ''' <summary>
    ''' Result of nextRecord: ergDatensatz means the ByRef record was filled, ergEof means no
    ''' further rows or the limit was reached, and ergError means the load failed or threw.
    ''' </summary>
    Public Enum ergNext As Integer
        ergDatensatz = 1
        ergEof = 2
        ergError = 3
    End Enum

    Private actDbInterface As ClassDatenbank
    Private actPaketGroesse As Integer
    Private actPaket As ClassDbRecordList = Nothing
    Private actPaketIndex As Integer
    Private actTabelle As String
    Private actFelder As String
    Private actKeyFeld As String
    Private actSelKeyFeld As String
    Private actMaxDatensätze As Integer
    Private actKeyDatentyp As ModulDatentypen.dbFeldTyp
    Private actSel As String
    ''' <summary>
    ''' Last key handed out; Nothing until the first row, which is why the first batch is loaded
    ''' with the plain selection only.
    ''' </summary>
    Private actLastID As Object = Nothing
    Private actCountFeld As String
    Private actCount As Integer = 0
    ''' <summary>
    ''' One-based number of the next row to return, counted over all batches and used only for the
    ''' maxDatensätze limit.
    ''' </summary>
    Private actIndex As Integer = 1
    Private actPrefix As String = ""
    Private actSuffix As String = ""

    Public Sub New(ByVal datenbank As ClassDatenbank,
                   ByVal tabelle As String,
                   ByVal sel As String,
                   ByVal felder As String,
                   ByVal keyFeld As String,
                   Optional ByVal keyDatentyp As ModulDatentypen.dbFeldTyp = ModulDatentypen.dbFeldTyp.typText,
                   Optional ByVal paketGroesse As Integer = 500,
                   Optional ByVal maxDatensätze As Integer = 0,
                   Optional ByVal countFeld As String = "",
                   Optional ByVal selKeyFeld As String = "",
                   Optional ByVal prefix As String = "",
                   Optional ByVal suffix As String = "")

        Dim anzahl As Object = Nothing

        Try

            actDbInterface = datenbank
            actPaketGroesse = paketGroesse
            actTabelle = tabelle
            actFelder = felder
            actKeyFeld = keyFeld
            actMaxDatensätze = maxDatensätze
            actKeyDatentyp = keyDatentyp
            actSel = sel
            actCountFeld = countFeld
            actSelKeyFeld = selKeyFeld
            actPrefix = prefix
            actSuffix = suffix

            ' The count field and the selection key field default to the key field, so a caller
            ' usually only passes keyFeld.
            If actCountFeld = "" Then actCountFeld = keyFeld
            If actSelKeyFeld = "" Then actSelKeyFeld = keyFeld

            ' Counts the rows matching sel once, at construction. If the lookup fails or throws,
            ' count() stays 0. This count ignores maxDatensätze and does not change while
            ' streaming.
            If Not datenbank.dLookupSel(actPrefix & tabelle & actSuffix,
                                        "count(" & actPrefix & actCountFeld & actSuffix & ")",
                                        sel,
                                        anzahl, 0, "") Then Exit Sub

            actCount = nzInt(anzahl)

        Catch ex As Exception
            showError(ex, 0, "")
        End Try

    End Sub

    ''' <summary>
    ''' liefert die Anzahl der Datensätze
    ''' </summary>
    Public Function count() As Integer

        count = actCount

    End Function

    ''' <summary>
    ''' liefert den nächsten Datensatz
    ''' </summary>
    Public Function nextRecord(ByRef datensatz As ClassDbRecord) As ergNext

        nextRecord = ergNext.ergError

        Try

            ' maxDatensätze 0 means no limit. With 3, the fourth call sees actIndex 4 and returns
            ' ergEof without loading anything.
            If actMaxDatensätze > 0 AndAlso actIndex > actMaxDatensätze Then
                nextRecord = ergNext.ergEof
                Exit Function
            End If

            'nächstes Paket laden
            If actPaket Is Nothing OrElse actPaketIndex > actPaket.Count Then

                ' A new batch is needed before the first row and whenever actPaketIndex has run
                ' past the end of the batch. Example: with batch size 500 and 1200 rows, batches
                ' of 500, 500 and 200 are loaded. The fourth load finds nothing above the last key
                ' and yields ergEof.
                Dim bed As String = actSel

                ' The comparison uses actSelKeyFeld, while the stored last value comes from
                ' actKeyFeld. Both must therefore denote the same ordering column. Paging
                ' continues correctly only if each batch arrives in ascending key order.
                If actLastID IsNot Nothing Then
                    bed = ModulSql.appendBedingung(bed,
                                                   actPrefix & actSelKeyFeld & actSuffix & ">" & ModulSql.objToSqlConst(actLastID, actKeyDatentyp, True, "'"),
                                                   "AND")
                End If

                ' The key field is passed as the fourth argument and the batch size as the limit.
                ' Every batch is a fresh query, so rows inserted or deleted meanwhile are seen
                ' according to their key.
                actPaket = actDbInterface.loadRecords(actPrefix & actTabelle & actSuffix,
                                                      bed,
                                                      actFelder,
                                                      actPrefix & actKeyFeld & actSuffix,
                                                      actPaketGroesse)

                ' A failed load leaves the result at ergError; the old batch has already been
                ' replaced by Nothing, so the next call tries to load again.
                If actPaket Is Nothing Then Exit Function

                If actPaket.Count = 0 Then
                    nextRecord = ergNext.ergEof
                    Exit Function
                End If

                ' Record positions in ClassDbRecordList are one-based, matching getRecord below.
                actPaketIndex = 1

            End If

            datensatz = actPaket.getRecord(actPaketIndex)

            actPaketIndex += 1
            actIndex += 1

            ' This key becomes the lower bound for the next batch load. The row must contain
            ' actKeyFeld, so felder has to include the key field.
            actLastID = datensatz.getValue(actKeyFeld, True)

            nextRecord = ergNext.ergDatensatz

        Catch ex As Exception
            showError(ex, 0, "")
        End Try

    End Function

End Class
