' Caches command descriptions loaded from the commands table, keyed by the command ID as a string.
' getBefehl checks the cache, loads a missing entry through loadBefehl and stores it. findBefehl
' only looks up, and loadBefehl always reads from the database without touching the cache.
Option Compare Text

Imports elteTra
Imports elteTra.ModulObjTypConst

Public Module ModulBefehl
    Public actBefehle As New Collection

    Public Function getBefehl(applikation As ClassApplikation, IDBefehl As typBefehl) As ClassBefehl
        getBefehl = Nothing
        Try
            ' ID 0 yields Nothing and is never cached; the test wizard does the same unless the
            ' application ID equals IDApplikationAustria.
            If IDBefehl = 0 OrElse (IDBefehl = typBefehl.TestWizard AndAlso applikation.actApplIDApplikation <> ModulProvision.IDApplikationAustria) Then Exit Function
            ' Lookup, load and Add run under one lock because Collection.Add throws on a duplicate
            ' key if two threads load the same command.
            SyncLock actBefehle
                getBefehl = findBefehl(IDBefehl)
                If getBefehl IsNot Nothing Then Exit Try
                getBefehl = loadBefehl(applikation, IDBefehl)
                If getBefehl Is Nothing Then Exit Try
                actBefehle.Add(getBefehl, CStr(IDBefehl))
            End SyncLock
        Catch ex As Exception
            showError(ex)
        End Try
    End Function

    Private Function findBefehl(IDBefehl As typBefehl) As ClassBefehl
        findBefehl = Nothing
        Try
            If IDBefehl = typBefehl.befehlKeiner Then Exit Function
            Dim key As String = CStr(IDBefehl)
            If Not actBefehle.Contains(key) Then Exit Try
            findBefehl = actBefehle(key)
        Catch ex As Exception
            showError(ex)
        End Try
    End Function

    Public Function loadBefehl(applikation As ClassApplikation, IDBefehl As typBefehl) As ClassBefehl
        Dim befehl As New ClassBefehl
        loadBefehl = Nothing
        Try
            If IDBefehl = typBefehl.befehlKeiner Then Exit Function
            Dim fields As String = "info, image_index, modification_right_needed"
            Dim criteria As String = "ID='" & nzStr(IDBefehl) & "'"
            Dim befehlListe As ClassDbRecordList
            ' With no application, the command is read through the program database's interface,
            ' which takes criteria before fields.
            If applikation Is Nothing And actProgrammDatenbank IsNot Nothing Then
                befehlListe = actProgrammDatenbank.actPrgDbInterface.loadRecords("commands", criteria, fields, "", 1)
            Else
                befehlListe = applikation.loadSystemRecords("commands", fields, criteria, "", 1)
            End If
            If befehlListe Is Nothing Then Exit Try
            befehl.actID = IDBefehl
            ' A command without a row still gets an object with empty info and no required
            ' modification right; only a failed load returns Nothing, which getBefehl does not
            ' cache.
            If befehlListe.Count = 0 Then
                befehl.actÄnderungsrecht = False
                befehl.actBildIndex = ""
                befehl.actInfo = ""
            Else
                Dim record As ClassDbRecord = befehlListe.getRecord(1)
                befehl.actInfo = nzStr(record.getValue("info", True))
                befehl.actBildIndex = nzStr(record.getValue("image_index", True))
                befehl.actÄnderungsrecht = CBool(record.getValue("modification_right_needed", True))
            End If
            loadBefehl = befehl
        Catch ex As Exception
            showError(ex)
        End Try
    End Function
End Module
