' Permanently purges the trash on the server. It reads the usable object definitions of the given
' applications from Objects. For each one it deletes the rows in that object's table whose
' system_delete_at is set and falls on or before bisDatum. For the documents object it also
' removes the matching files from dokuOrdner. Any failed step ends the run with False, and objects
' handled before that stay purged.
Option Compare Text

Imports elteTra
Imports elteTra.ModulMeldung
Imports elteTra.ModulDatei
Imports elteTra.ModulSql
Imports elteTra.ModulDatentypenSystem

Public Module ModulPapierkorb
    ''' <summary>
    ''' führt serverseitiges Papierkorb Löschen aus
    ''' </summary>
    ''' <param name="dbInterface"></param>
    ''' <param name="applListe">Liste der Applikationen (Liste der Objektdefinitionen des Classics)</param>
    ''' <param name="dokuOrdner"></param>
    ''' <param name="bisDatum"></param>
    ''' <param name="fortschritt"></param>
    ''' <returns>true, falls OK, sonst false</returns>
    Public Function serverPapierkorbLoeschen _
        (dbInterface As ClassDatenbank, applListe As String, dokuOrdner As String, bisDatum As Date, fortschritt As ClassFortschritt) _
        As Boolean
        Dim felder As String
        Dim where As String
        Dim actId As String, actName As String, actTable As String
        Dim actSql As String
        Dim liste As ClassDbRecordList
        Dim record As ClassDbRecord

        Dim listeDokuDateien As ClassDbRecordList = Nothing
        Dim rec As ClassDbRecord
        Dim actFileInfo As String, actPass As String, actPathName As String
        Dim i As Integer

        Dim result As Boolean = False

        Try
            felder = "system_ID,name,table_name"
            ' applListe is inserted unquoted into IN(...), so it must already be a valid SQL value
            ' list; '4' is added to it on every call.
            where = "internal_object=0 AND deactivated=0 AND write_protection=0 AND " _
                  + getVersionsSelektion() _
                  + " AND IDApplication IN(" + applListe + ", '4')"
            liste = dbInterface.loadRecords("Objects", where, felder, "name")
            If liste Is Nothing Then Exit Try
            If Not fortschritt Is Nothing Then fortschritt.setCount(liste.Count)
            For i = 1 To liste.Count 'Schleife über Liste der nutzbaren Objekte:
                record = liste.getRecord(i)
                actId = nzStr(record.getValue("system_ID"))
                actName = nzStr(record.getValue("name"))
                actTable = nzStr(record.getValue("table_name"))
                If Not fortschritt Is Nothing Then
                    ' A False from update stops the loop, and the function returns False.
                    If Not fortschritt.update(i, "Papierkorb löschen: " + actName) Then Exit Try
                End If

                ' Only rows marked as deleted no later than bisDatum qualify; the document query
                ' and the DELETE both use this same condition, so they cover the same rows.
                where = "system_IDObject='" + Replace(actId, "'", "''") + "' AND not system_delete_at is null AND system_delete_at<=" + sqlDateKonst(bisDatum)
                If actId = ModulObjTypConst.IDObjektDokumente Then
                    ' The file names have to be read before the DELETE, because the rows holding
                    ' them are gone afterwards.
                    listeDokuDateien = dbInterface.loadRecords(actTable, where, "Dateninfo,password")
                    If listeDokuDateien Is Nothing Then Exit Try
                End If
                actSql = "DELETE " + actTable + " WHERE " + where 'Papierkorb löschen
                If dbInterface.execute(actSql) = False Then Exit Try

                If actId = ModulObjTypConst.IDObjektDokumente Then 'Dokumente-Dateien löschen
                    If Not fortschritt Is Nothing Then
                        If Not fortschritt.update(i, "Dokumente-Dateien") Then Exit Try
                    End If
                    ' listeDokuDateien is only filled in the documents branch above, and the same
                    ' ID check guards this loop.
                    For Each rec In listeDokuDateien
                        actPass = nzStr(rec.getValue("password"))
                        actFileInfo = nzStr(rec.getValue("Dateninfo"))
                        actPathName = dokuOrdner + "\" + actFileInfo
                        ' Files missing on disk are skipped, and write protection is cleared
                        ' before deleteFile is called.
                        If existDatei(actPathName) Then
                            setSchreibschutz(actPathName, False)
                            deleteFile(actPathName)
                        End If
                    Next
                End If
            Next

            result = True
        Catch ex As Exception
            showError(ex)
        End Try
        Return result
    End Function

End Module
