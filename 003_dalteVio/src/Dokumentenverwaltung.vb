' Wraps archived document records in ClassDokument objects and caches them by document ID in
' ClassDokumentenVerwaltung. The manager looks a document up by ID or by record and builds and
' stores a wrapper the first time it is asked for. insertDokument creates a record for a local
' file, uploads the file and caches the result. Each wrapper fetches its file from the archive
' through the application only when first asked, and keeps that path until an update succeeds and
' raises dokumentChanged. Errors go to ModulMeldung.showError and come back as empty or Nothing
' results instead of exceptions.
Option Compare Text
Imports elteTra

Public Class ClassDokument
    Public actDokumentenVerwaltung As ClassDokumentenVerwaltung
    Public actDokuZeile As ClassObjektRecord
    ''' <summary>
    ''' Path returned by the archive on the first getDatei call; an empty value means it has not
    ''' been fetched yet.
    ''' </summary>
    Private actTempDatei As String = ""
    Public Event dokumentChanged()

    ''' <summary>
    ''' Drops the references to the manager and the record, so getDatei afterwards returns an empty
    ''' string.
    ''' </summary>
    Public Sub free()
        Try
            actDokumentenVerwaltung = Nothing
            actDokuZeile = Nothing
        Catch ex As Exception
            ModulMeldung.showError(ex)
        End Try
    End Sub

    Public Function getDatei(Optional fortschritt As ClassFortschritt = Nothing) As String
        getDatei = ""
        Try
            If actDokuZeile Is Nothing Then Exit Function
            ' Locking on the instance makes simultaneous first calls share one archive fetch
            ' instead of each one downloading.
            SyncLock Me
                If actTempDatei = "" Then actTempDatei = actDokumentenVerwaltung.actApplikation.getArchivDokument(actDokuZeile, fortschritt)
            End SyncLock
            getDatei = actTempDatei
        Catch ex As Exception
            ModulMeldung.showError(ex)
        End Try
    End Function
    ''' <summary>
    ''' Returns False for an empty path, a failed archive insert or an error, and in those cases the
    ''' cached path stays as it was.
    ''' </summary>
    Public Function updateDokument(lokaleDatei As String, Optional fortschritt As ClassFortschritt = Nothing, Optional protokollInfo As String = "", Optional internalFileName As String = "") As Boolean
        updateDokument = False
        Try
            If lokaleDatei = "" Then Exit Function
            SyncLock Me
                updateDokument = actDokumentenVerwaltung.actApplikation.insertUpdateArchivDokument(actDokuZeile, lokaleDatei, fortschritt, protokollInfo, internalFileName)
                ' Exit Function inside SyncLock still releases the lock.
                If updateDokument = False Then Exit Function
            End SyncLock
            ' Clearing the cached path makes the next getDatei fetch the version just stored.
            actTempDatei = ""
            RaiseEvent dokumentChanged()
        Catch ex As Exception
            ModulMeldung.showError(ex)
        End Try
    End Function
End Class

Public Class ClassDokumentenVerwaltung
    Public actApplikation As ClassApplikation
    ''' <summary>
    ''' Wrappers keyed by document ID, which equals the record's actIDInstanz, so both getDokument
    ''' overloads and insertDokument share one set of entries.
    ''' </summary>
    Public actDokumente As New Collection
    Public Sub New(applikation As ClassApplikation)
        Try
            actApplikation = applikation
        Catch ex As Exception
            ModulMeldung.showError(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Returns Nothing for an empty ID, a missing document definition or a missing record, and
    ''' leaves the cache untouched.
    ''' </summary>
    Public Function newDokument(IDDokument As String, Optional inclMeldung As Boolean = True) As ClassDokument
        Dim neuesDokuVerweis As New ClassDokument
        newDokument = Nothing
        Try
            If IDDokument = "" Then Exit Function
            Dim dokuDef As ClassObjektDefinition = actApplikation.getObjektDefinition(ModulObjTypConst.IDObjektDokumente, True)
            If dokuDef Is Nothing Then Exit Function
            Dim dokuZeile As ClassObjektRecord = newObjektRecord(actApplikation, dokuDef, IDDokument, ModulObjTypConst.deleteAuswahl.alle, "*", True, inclMeldung)
            If dokuZeile Is Nothing Then Exit Function
            neuesDokuVerweis.actDokumentenVerwaltung = Me
            neuesDokuVerweis.actDokuZeile = dokuZeile
            newDokument = neuesDokuVerweis
        Catch ex As Exception
            ModulMeldung.showError(ex)
        End Try
    End Function
    Public Function newDokument(zeile As ClassObjektRecord) As ClassDokument
        newDokument = Nothing
        Try
            If zeile Is Nothing Then Exit Function
            newDokument = New ClassDokument()
            newDokument.actDokumentenVerwaltung = Me
            newDokument.actDokuZeile = zeile
        Catch ex As Exception
            ModulMeldung.showError(ex)
        End Try
    End Function
    Public Function getDokument(IDDokument As String) As ClassDokument
        getDokument = Nothing
        Try
            If IDDokument = "" Then Exit Function
            ' Keeping the lock across both the lookup and the Add stops two threads from creating
            ' a wrapper for the same ID; the second Add would fail on the duplicate key.
            SyncLock actDokumente
                getDokument = findDokument(IDDokument)
                If getDokument Is Nothing Then
                    ' Passes False for inclMeldung, while a direct newDokument call defaults to
                    ' True.
                    getDokument = newDokument(IDDokument, False)
                    If getDokument Is Nothing Then Exit Function
                    actDokumente.Add(getDokument, IDDokument)
                End If
            End SyncLock
        Catch ex As Exception
            ModulMeldung.showError(ex)
        End Try
    End Function
    Public Function getDokument(dokuZeile As ClassObjektRecord) As ClassDokument
        getDokument = Nothing
        Try
            If dokuZeile Is Nothing Then Exit Function
            SyncLock actDokumente
                ' Using actIDInstanz as the key means a wrapper created from an ID and one created
                ' from the same record end up in the same entry.
                getDokument = findDokument(dokuZeile.actIDInstanz)
                If getDokument Is Nothing Then
                    getDokument = newDokument(dokuZeile)
                    If getDokument Is Nothing Then Exit Function
                    actDokumente.Add(getDokument, dokuZeile.actIDInstanz)
                End If
            End SyncLock
        Catch ex As Exception
            ModulMeldung.showError(ex)
        End Try
    End Function
    Private Function findDokument(IDDokument As String) As ClassDokument
        findDokument = Nothing
        Try
            If IDDokument = "" Then Exit Function
            ' Checking Contains first avoids the exception that indexing a Collection with a
            ' missing key raises.
            If actDokumente.Contains(IDDokument) = False Then Exit Function
            findDokument = actDokumente(IDDokument)
        Catch ex As Exception
            ModulMeldung.showError(ex)
        End Try
    End Function
    'Archiviert ein angelegte Dokument zu einem Bezugsdokument
    Public Function insertDokument(lokaleDatei As String, bezugZeile As ClassObjektRecord, Optional info As String = "", Optional entwurf As Boolean = False, Optional erstellungsDatum As Date? = Nothing, Optional protokollInfo As String = "", Optional fortschritt As ClassFortschritt = Nothing, Optional masterZeile As ClassObjektRecord = Nothing, Optional typ As String = "", Optional externeID As String = "", Optional daten As String = "", Optional zusatzwerte As Dictionary(Of String, Object) = Nothing) As ClassDokument
        insertDokument = Nothing
        Try
            ' If the document record cannot be created, nothing is archived or cached.
            Dim dokuZeile As ClassObjektRecord = getDokumentRecord(actApplikation, lokaleDatei, bezugZeile, info, entwurf, erstellungsDatum, masterZeile, typ, "", externeID, "", daten)
            If dokuZeile Is Nothing Then Exit Function
            If zusatzwerte IsNot Nothing Then
                ' Extra values are set on the record before the upload, so the record already
                ' holds them when updateDokument hands it to the archive.
                For Each key As String In zusatzwerte.Keys
                    Dim wert As Object
                    wert = zusatzwerte(key)
                    dokuZeile.setValue(key, wert, True)
                Next
            End If
            insertDokument = newDokument(dokuZeile)
            If insertDokument Is Nothing Then Exit Function
            ' A failed upload returns Nothing and keeps the wrapper out of the cache.
            If insertDokument.updateDokument(lokaleDatei, fortschritt, protokollInfo) = False Then insertDokument = Nothing : Exit Function
            SyncLock actDokumente
                ' The wrapper is cached only after a successful upload, keyed by the new record's
                ' actIDInstanz.
                actDokumente.Add(insertDokument, dokuZeile.actIDInstanz)
            End SyncLock
        Catch ex As Exception
            ModulMeldung.showError(ex)
        End Try
    End Function
End Class
