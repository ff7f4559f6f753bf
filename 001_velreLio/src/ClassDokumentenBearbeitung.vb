' Keeps track of documents that are open for editing and writes them back once the user has
' finished with them. The Boolean insertDokument either hands a document without placeholders to
' the application's insert dialog, or lets the user pick the record for the placeholders, opens
' the filled copy through ClassDokumentInArbeit and registers it. editArchivDokument locks a
' draft's record, copies the archived file into a temp folder and registers that copy. Registered
' documents sit in actEditDokumente, keyed by their edit file path and guarded by SyncLock on the
' collection. The timer polls each entry, saves the ones no longer in use, releases their record
' lock and drops them. The placeholder object raises events for picking records, and the dialogs
' here answer them.
Option Compare Text
Imports System.Windows.Forms
Imports System.Windows
Imports DalteVio.ModulObjektRecordset
Imports dalteVio
Imports elteTra

''' <summary>
''' Klasse zur Bearbeitung von Dokumenten in Erstellung/Änderung inclusive Platzhalterumsetzung
''' </summary>
Public Class ClassDokumentenBearbeitung
    Public actApplikationUI As ClassApplikationUI
    ''' <summary>
    ''' Declared WithEvents so the two handlers at the end can answer its record-selection events.
    ''' </summary>
    Public WithEvents actPlatzhalterObj As ClassPlatzhalterErsetzen
    ''' <summary>
    ''' Keyed by edit file path, so one path can be registered only once. Positions are 1-based, and
    ''' the timer walks them that way.
    ''' </summary>
    Public actEditDokumente As New Collection
    ''' <summary>
    ''' The timer fires every 2000 ms. The Elapsed handler stops it before it works through the
    ''' list, and a tick that starts while another still runs returns at once, so ticks never
    ''' overlap. insertDokument restarts it.
    ''' </summary>
    Private WithEvents actTimer As New Timers.Timer(2000)
    ''' <summary>
    ''' Lock used only by Monitor.TryEnter in the Elapsed handler; it is kept apart from the
    ''' collection lock so that adding or finding documents is not blocked while a tick saves.
    ''' </summary>
    Private ReadOnly actTimerSperre As New Object

    Public Sub New(ByVal applikationUI As ClassApplikationUI)
        Try
            actApplikationUI = applikationUI
            actPlatzhalterObj = New ClassPlatzhalterErsetzen(applikationUI.actApplikation, applikationUI.actWindow)
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    ''' <summary>
    ''' Returns True once the document has gone to the dialog or has been registered. It returns
    ''' False when the user cancels the record choice, the template fails to open, or an exception
    ''' occurs. dokuArbeit hands the created work object back to the caller.
    ''' </summary>
    Public Function insertDokument(ByVal lokaleDatei As String, ByVal bezugRecord As ClassObjektRecord, ByVal typ As ModulArchiv.dokumentTyp, _
                                   Optional ByVal anlagen As Collection = Nothing, Optional ByVal info As String = "",
                                   Optional ByVal typBeschreibung As String = "", Optional ByVal status As String = "",
                                   Optional ByVal zusatzWerte As Dictionary(Of String, Object) = Nothing, Optional ByRef dokuArbeit As ClassDokumentInArbeit = Nothing) As Boolean
        insertDokument = False
        Dim abstractionHauptObj As ClassObjektRecord = Nothing
        Try
            ' Without an info text, one is built from the file name after the last backslash,
            ' passed through cutExtension.
            If info = "" Then info = cutExtension(getName(lokaleDatei, "\"))
            ' Documents without placeholders skip the edit list and the timer entirely; the dialog
            ' gets the application's default draft status.
            If typ = ModulArchiv.dokumentTyp.dokumentOhnePlatzhalter Then
                Dim entwurf As Boolean = actApplikationUI.actApplikation.getStandardEntwurfStatus
                actApplikationUI.insertDokumentInclDialog(actApplikationUI.actWindow, lokaleDatei, bezugRecord, info, entwurf, Nothing, "", False, Nothing, Nothing, typBeschreibung, status, zusatzWerte)
            Else
                actPlatzhalterObj.startDoku()
                ' bezugRecord is ByRef and may be replaced by the record the user picks, while
                ' abstractionHauptObj receives the chosen sub-record.
                If selectPlatzhalterDatensatz(bezugRecord, abstractionHauptObj, info, False) = False Then Exit Function
                ' This temp path becomes the key under which the document is registered.
                Dim editDatei As String = actApplikationUI.actApplikation.getTempEditDatei(lokaleDatei)
                dokuArbeit = New ClassDokumentInArbeit(Me, info, bezugRecord, editDatei, typBeschreibung, status)
                dokuArbeit.actZusatzWerte = zusatzWerte
                If dokuArbeit.openDokumentPlatzhalter(lokaleDatei, editDatei, typ, bezugRecord, abstractionHauptObj) = False Then Exit Function
                ' For Outlook mails, each recipient is resolved against the address book, and
                ' every path in anlagen is added as an attachment.
                If dokuArbeit.actOutlookMail IsNot Nothing Then
                    For Each obj As Outlook.Recipient In dokuArbeit.actOutlookMail.Recipients
                        obj.Resolve()
                    Next
                    If anlagen IsNot Nothing Then
                        For Each anl As String In anlagen
                            dokuArbeit.actOutlookMail.Attachments.Add(anl)
                        Next
                    End If
                End If
                actPlatzhalterObj.endDoku()
                ' Registering starts the timer, which later saves the document and removes it from
                ' the list.
                insertDokument(dokuArbeit)
            End If
            insertDokument = True
            Exit Function
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Function

    ''' <summary>
    ''' Drafts whose record can be locked are edited as a temp copy. Anything else, including a
    ''' draft locked elsewhere, is only opened through openDokument.
    ''' </summary>
    Public Sub editArchivDokument(ByVal dokument As ClassDokument)
        Dim archivDatei As String = ""
        Dim editObj As ClassObjektRecord = Nothing
        Dim sperreFreigeben As Boolean = False
        Try
            If dokument Is Nothing Then Exit Sub
            archivDatei = dokument.getDatei(Nothing)
            If archivDatei = "" Then Exit Sub
            editObj = dokument.actDokuZeile
            ' AndAlso makes beginEdit run only for drafts. actIgnoreEndEdit stays True until the
            ' timer or the Finally block resets it right before endEdit.
            If CBool(editObj.getValue("entwurf")) AndAlso editObj.beginEdit(True) Then
                editObj.actIgnoreEndEdit = True
                ' True while the lock still belongs to this method, so that Finally releases it on
                ' an early exit or an exception.
                sperreFreigeben = True
                ' One folder per record instance; for example, instance ID 42 gives "<temp
                ' folder>\42Edit".
                Dim tempOrdner As String = actApplikationUI.actApplikation.getTempApplOrdner & "\" & editObj.actIDInstanz & "Edit"
                If createOrdner(tempOrdner, False) = False Then Exit Sub
                Dim editDatei As String = tempOrdner & "\" & getName(archivDatei, "\")
                Dim dokumentInArbeit = findDokument(editDatei)
                ' If the copy is already registered, the existing entry keeps its lock and the
                ' file is only reopened through the shell's file association.
                If dokumentInArbeit IsNot Nothing Then
                    sperreFreigeben = False
                    System.Diagnostics.Process.Start(editDatei)
                    Exit Sub
                End If
                ' Any stale copy is deleted, then the archive file is copied fresh and made
                ' writable.
                If existDatei(editDatei) Then deleteFile(editDatei, True, False)
                If copyFile(archivDatei, editDatei, True) = False Then Exit Sub
                setSchreibschutz(editDatei, False)
                dokumentInArbeit = New ClassDokumentInArbeit(Me, dokument, editDatei)
                dokumentInArbeit.openDokumentInArbeit()
                ' From here on, the registered document owns the lock; the timer releases it after
                ' saving or deletion.
                sperreFreigeben = False
                insertDokument(dokumentInArbeit)
            Else
                openDokument(archivDatei)
            End If
        Catch ex As Exception
            showError(ex, 0, "")
        Finally
            If sperreFreigeben Then
                editObj.actIgnoreEndEdit = False
                editObj.endEdit()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Returns Nothing for an empty path, an unknown key or an error.
    ''' </summary>
    Public Function findDokument(ByVal editDatei As String) As ClassDokumentInArbeit
        findDokument = Nothing
        Try
            If editDatei = "" Then Exit Function
            SyncLock actEditDokumente
                If actEditDokumente.Contains(editDatei) = False Then Exit Function
                findDokument = CType(actEditDokumente.Item(editDatei), ClassDokumentInArbeit)
            End SyncLock
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Function

    ''' <summary>
    ''' index is the 1-based position that the timer passes in. The entry is taken out of the list
    ''' before free is called on it.
    ''' </summary>
    Public Sub removeDokument(ByVal index As Integer)
        Try
            SyncLock actEditDokumente
                Dim dokument As ClassDokumentInArbeit = CType(actEditDokumente.Item(index), ClassDokumentInArbeit)
                If dokument Is Nothing Then Exit Sub
                actEditDokumente.Remove(index)
                dokument.free()
            End SyncLock
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    ''' <summary>
    ''' Removes by the document's key. If the key is absent, Remove throws, the error is shown, and
    ''' free is skipped.
    ''' </summary>
    Public Sub removeDokument(ByVal doku As ClassDokumentInArbeit)
        Try
            If doku.actEditDatei = "" Then Exit Sub
            SyncLock actEditDokumente
                actEditDokumente.Remove(doku.actEditDatei)
            End SyncLock
            doku.free()
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    ''' <summary>
    ''' Adding a path that is already registered throws inside Add. The error is then shown, and
    ''' neither the registration nor the timer start takes place.
    ''' </summary>
    Public Sub insertDokument(ByVal dokument As ClassDokumentInArbeit)
        Try
            If dokument.actEditDatei = "" Then
                aBMsgBox("Erwarte Dokumenten-Pfad", "", "", "", False, MessageBoxImage.None, False)
                Exit Sub
            End If
            SyncLock actEditDokumente
                actEditDokumente.Add(dokument, dokument.actEditDatei)
            End SyncLock
            actTimer.Start()
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    ''' <summary>
    ''' Joins the file names of documents still in use with CRLF; for example, two open files give
    ''' "A.docx" &amp; vbCrLf &amp; "B.xlsx". Returns "" when none are in use.
    ''' </summary>
    Public Function getOpenDocuments() As String
        getOpenDocuments = ""
        Try
            SyncLock actEditDokumente
                For Each obj As ClassDokumentInArbeit In actEditDokumente
                    If obj.getBenutzung = ClassDokumentInArbeit.typInBenutzung.benutzungJa Then
                        If getOpenDocuments <> "" Then getOpenDocuments = getOpenDocuments & vbCrLf
                        getOpenDocuments = getOpenDocuments & getName(obj.actEditDatei, "\")
                    End If
                Next
            End SyncLock
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Function

    ''' <summary>
    ''' Drops only the placeholder object; documents still in actEditDokumente are left untouched.
    ''' </summary>
    Public Sub free()
        Try
            actPlatzhalterObj = Nothing
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    Private Sub actTimer_TimerElapsed() Handles actTimer.Elapsed
        ' pos advances only when an entry stays in the list. After a removal, the next entry moves
        ' into the same position; for example, with three entries, removing the first makes the
        ' old second entry number 1.
        Dim pos As Integer = 1
        Dim dokument As ClassDokumentInArbeit
        Dim benutzung As ClassDokumentInArbeit.typInBenutzung
        ' A tick that starts while another one still runs returns at once. The list is locked only
        ' while it is read or changed, not while save waits for the dispatcher thread.
        If Not System.Threading.Monitor.TryEnter(actTimerSperre) Then Exit Sub
        Try
            actTimer.Stop()
            If actEditDokumente.Count > 0 Then
                While True
                    SyncLock actEditDokumente
                        ' The count is checked again on every pass, because other threads may add
                        ' or remove entries between passes.
                        If pos > actEditDokumente.Count Then Exit While
                        dokument = CType(actEditDokumente.Item(pos), ClassDokumentInArbeit)
                        benutzung = dokument.getBenutzung
                    End SyncLock
                    Select Case benutzung
                        ' A deleted document only has its record lock released; it is not saved.
                        Case ClassDokumentInArbeit.typInBenutzung.benutzungGelöscht
                            If dokument.actDokument IsNot Nothing Then
                                dokument.actDokument.actDokuZeile.actIgnoreEndEdit = False
                                dokument.actDokument.actDokuZeile.endEdit()
                            End If
                            removeDokument(pos)
                        Case ClassDokumentInArbeit.typInBenutzung.benutzungNein
                            ' A document no longer in use is saved. On success its lock is
                            ' released and the entry removed; on failure it stays and is tried
                            ' again on the next tick.
                            If dokument.save Then
                                If dokument.actDokument IsNot Nothing Then
                                    Dim editObj As ClassObjektRecord = dokument.actDokument.actDokuZeile
                                    editObj.actIgnoreEndEdit = False
                                    editObj.endEdit()
                                End If
                                removeDokument(pos)
                            Else
                                pos = pos + 1
                            End If
                        Case ClassDokumentInArbeit.typInBenutzung.benutzungJa
                            pos = pos + 1
                        ' With an unknown state, the document is saved but kept in the list.
                        Case ClassDokumentInArbeit.typInBenutzung.benutzungUnbekannt
                            dokument.save()
                            pos = pos + 1
                    End Select
                End While
            End If
            SyncLock actEditDokumente
                ' The timer restarts only while entries remain; otherwise insertDokument starts it
                ' again.
                If actEditDokumente.Count > 0 Then actTimer.Start()
            End SyncLock
        Catch ex As Exception
            showError(ex, 0, "")
        Finally
            System.Threading.Monitor.Exit(actTimerSperre)
        End Try
    End Sub

    ''' <summary>
    ''' Without a dialog, it returns True when checkShowAdressAuswahl says no choice is needed and
    ''' none is forced; "And" evaluates both sides. With a dialog, cancelling returns False;
    ''' otherwise both ByRef rows are replaced by the user's choice.
    ''' </summary>
    Function selectPlatzhalterDatensatz(ByRef hauptZeile As ClassObjektRecord, _
                                        ByRef unterZeile As ClassObjektRecord, _
                                        ByVal info As String, _
                                        ByVal immerAlternativeObjAuswahl As Boolean) As Boolean
        selectPlatzhalterDatensatz = False
        Try
            If checkShowAdressAuswahl(hauptZeile) = False And immerAlternativeObjAuswahl = False Then
                selectPlatzhalterDatensatz = True
                Exit Function
            End If
            Dim form As New FormularAdressAuswahl(actApplikationUI, hauptZeile, info)
            openForm(form, actApplikationUI.actWindow, True)
            If form.actErg = False Then Exit Function
            hauptZeile = form.actHauptZeile
            unterZeile = form.actUnterZeile
            ' If the same row is picked for both, the sub-record is cleared so that only the main
            ' record is used.
            If unterZeile Is hauptZeile Then unterZeile = Nothing
            selectPlatzhalterDatensatz = True
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Function

    ''' <summary>
    ''' Passes the event's request on to the method above and returns its result through the ByRef
    ''' erg to the object that raised it.
    ''' </summary>
    Private Sub actPlatzhalterObj_selectPlatzhalterDatensatz(ByRef hauptZeile As DalteVio.ClassObjektRecord, ByRef unterZeile As DalteVio.ClassObjektRecord, ByVal info As String, ByVal immerAlternativeObjAuswahl As Boolean, ByRef erg As Boolean) Handles actPlatzhalterObj.selectPlatzhalterDatensatz
        Try
            erg = selectPlatzhalterDatensatz(hauptZeile, unterZeile, info, immerAlternativeObjAuswahl)
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    ''' <summary>
    ''' The chosen row and the success flag go back to the raiser through the ByRef parameters.
    ''' </summary>
    Private Sub actPlatzhalterObj_selectRelationsDatensatz(ByVal abfrage As ClassAbfrage, ByVal info As String, ByRef relationsZeile As ClassObjektRecord, ByRef erg As Boolean) Handles actPlatzhalterObj.selectRelationsDatensatz
        Try
            erg = selectRelationsDatensatz(actApplikationUI, abfrage, info, relationsZeile)
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

End Class
