' Reads the records that match a selection in batches of a set size, so a caller can walk a large
' result one record at a time. The server is queried again only when the current batch is used up.
' Each batch is sorted by system_ID and limited to IDs greater than the last record delivered, so
' the position lives in actRecord and nextRecord must be called in order. The record count is
' fetched once in the constructor and can be refreshed through count.
Imports elteTra
Public Class ClassObjektRecordStreamerDb
    '----------------------------------------------------------------------------------------------------------------------------------------
    'Streamt die Objekte angegebener Selektion immer nur bestimmte Anzahl und macht die Server-Db-Zugriffe bis alles durchgelesen ist
    '----------------------------------------------------------------------------------------------------------------------------------------

    Private actApplikation As ClassApplikation
    Private actDef As elteTra.ClassObjektDefinition
    Private actPaketGroesse As Integer
    ''' <summary>
    ''' Current batch; Nothing before the first load, or after a load that returned Nothing.
    ''' </summary>
    Private actPaket As elteTra.ClassDbRecordList = Nothing
    ''' <summary>
    ''' One-based read position inside actPaket; a value above actPaket.Count means the next batch
    ''' must be loaded.
    ''' </summary>
    Private actPaketIndex As Integer
    ''' <summary>
    ''' Number of records delivered so far across all batches; it is never reset.
    ''' </summary>
    Public actGesamtIndex As Integer
    ''' <summary>
    ''' Holds the result of the last nextRecord call. Once it is ergEof, no further server queries
    ''' are made.
    ''' </summary>
    Private actErgStatus As elteTra.ClassRecordStreamer.ergNext
    Private actFelder As String
    Private actSel As String
    Private actDelAuswahl As elteTra.ModulObjTypConst.deleteAuswahl
    ''' <summary>
    ''' Cached record count for the selection; stays 0 if the query in the constructor fails.
    ''' </summary>
    Private actCount As Integer = 0
    ''' <summary>
    ''' Last record delivered; its system_ID is where the next batch starts.
    ''' </summary>
    Private actRecord As elteTra.ClassDbRecord

    Public Sub New(ByVal applikation As ClassApplikation, ByVal def As elteTra.ClassObjektDefinition, ByVal sel As String, ByVal felder As String, Optional ByVal paketGroesse As Integer = 500, Optional ByVal delAuswahl As elteTra.ModulObjTypConst.deleteAuswahl = elteTra.ModulObjTypConst.deleteAuswahl.nurAktive)
        Try
            Me.actApplikation = applikation
            Me.actDef = def
            Me.actPaketGroesse = paketGroesse
            Me.actFelder = felder
            Me.actSel = sel
            Me.actDelAuswahl = delAuswahl
            ' The count is taken at construction, so later changes on the server show only after
            ' count(True).
            Me.actCount = applikation.getCount(def, sel, delAuswahl, "")

        Catch ex As Exception
            elteTra.ModulMeldung.showError(ex, 0, "")
        End Try
    End Sub

    ''' <summary>
    ''' Returns the cached count unless anzahlNeuBestimmen is True; if the new query throws, the
    ''' error is shown and 0 is returned.
    ''' </summary>
    Function count(Optional anzahlNeuBestimmen As Boolean = False) As Integer
        Dim functionReturnValue As Integer

        Try
            If anzahlNeuBestimmen Then
                actCount = actApplikation.getCount(actDef, actSel, actDelAuswahl, "")
            End If

            functionReturnValue = actCount
        Catch ex As Exception
            elteTra.ModulMeldung.showError(ex, 0, "")
        End Try
        Return functionReturnValue
    End Function

    ''' <summary>
    ''' Hands out the next record through datensatz and returns ergDatensatz, ergEof once the
    ''' selection is used up, or ergError if the load returns Nothing or something throws.
    ''' </summary>
    Public Function nextRecord(ByRef datensatz As elteTra.ClassDbRecord) As elteTra.ClassRecordStreamer.ergNext
        Dim functionReturnValue As elteTra.ClassRecordStreamer.ergNext = elteTra.ClassRecordStreamer.ergNext.ergError
        Try
            If Me.actErgStatus = elteTra.ClassRecordStreamer.ergNext.ergEof Then
                functionReturnValue = elteTra.ClassRecordStreamer.ergNext.ergEof
                Exit Try
            End If

            ' For example, with batch size 500, after the 500th record actPaketIndex is 501, so
            ' the next call loads a new batch.
            If actPaket Is Nothing OrElse actPaketIndex > actPaket.Count Then
                Dim sel As String = Me.actSel
                If Me.actRecord IsNot Nothing Then
                    ' Continues after the last delivered ID rather than using an offset, since the
                    ' load below sorts by system_ID with the same condition added.
                    sel = elteTra.ModulSql.appendBedingung(sel, "system_ID>'" & elteTra.ModulDatentypenSystem.nzStr(Me.actRecord.getValue("system_ID", True)) & "'", "AND")
                End If

                ' Example with batch size 500 and 1200 records: the loads return 500, 500 and 200
                ' records, and a fourth, empty load gives ergEof.
                Me.actPaket = actApplikation.loadRecords(Me.actDef.actIDObjekt, Me.actFelder, sel, "system_ID", Me.actPaketGroesse, False, Me.actDelAuswahl)
                ' actPaket is now Nothing, so the next call tries this load again and does not hit
                ' EOF.
                If actPaket Is Nothing Then
                    Exit Try
                End If

                If actPaket.Count = 0 Then
                    functionReturnValue = elteTra.ClassRecordStreamer.ergNext.ergEof
                    Exit Try
                End If

                ' getRecord is addressed from 1, so a fresh batch starts at 1.
                actPaketIndex = 1
            End If
            actRecord = Me.actPaket.getRecord(Me.actPaketIndex)
            actPaketIndex += 1
            actGesamtIndex += 1
            datensatz = actRecord
            functionReturnValue = elteTra.ClassRecordStreamer.ergNext.ergDatensatz
        Catch ex As Exception
            elteTra.ModulMeldung.showError(ex, 0, "")
        Finally
            ' Set in Finally, so errors and EOF are kept too; only ergEof stops later queries.
            Me.actErgStatus = functionReturnValue
        End Try
        Return functionReturnValue
    End Function

    ''' <summary>
    ''' Returns the record last given out by nextRecord, or Nothing after EOF or before the first
    ''' call.
    ''' </summary>
    Public Function getActRecord() As elteTra.ClassDbRecord
        Dim functionReturnValue As elteTra.ClassDbRecord = Nothing
        Try
            If Me.actErgStatus = elteTra.ClassRecordStreamer.ergNext.ergEof Then
                Exit Try
            End If
            functionReturnValue = actRecord
        Catch ex As Exception
            elteTra.ModulMeldung.showError(ex, 0, "")
        End Try
        Return functionReturnValue
    End Function

End Class
