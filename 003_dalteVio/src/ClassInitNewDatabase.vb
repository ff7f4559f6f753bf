' Runs the application's new-database initialisation on a BackgroundWorker, so the caller is not
' blocked, then reports the outcome through the vorgangAbgeschlossen event. The constructor only
' stores the parameters. start creates the worker. DoWork passes the stored values to
' initNewDatabase and keeps its Boolean result in actErg. RunWorkerCompleted optionally stops the
' shared progress object and then raises the event with that result.
Imports System.ComponentModel
Imports elteTra

Public Class ClassInitNewDatabase
    Public Event vorgangAbgeschlossen(erfolgreich As Boolean)
    Private WithEvents actBw As BackgroundWorker
    ''' <summary>
    ''' Set on the worker thread and read by the completion handler; if initNewDatabase throws
    ''' before returning, it keeps its earlier value, which is False on a first run.
    ''' </summary>
    Private actErg As Boolean
    'Initparameter:
    Private actApplikation As ClassApplikation
    Private actNewDatenbankZusatz As String
    Private actUnterordner As String
    Private actSaveAnmeldung As Boolean
    Private actResetBackup As Boolean
    Private actZielordnerLöschen As Boolean
    Private actCopyObjects As Collection
    ''' <summary>
    ''' When False, the progress object is left running after completion instead of being stopped.
    ''' </summary>
    Private actStopFortschritt As Boolean
    Public actFortschritt As ClassFortschritt

    Public Sub New(applikation As ClassApplikation, newDatenbankZusatz As String, unterOrdner As String, saveAnmeldung As Boolean, resetBackup As Boolean, zielOrdnerLöschen As Boolean, fortschritt As ClassFortschritt, Optional copyObjects As Collection = Nothing, Optional stopFortschritt As Boolean = True)
        Try
            actApplikation = applikation
            actNewDatenbankZusatz = newDatenbankZusatz
            actUnterordner = unterOrdner
            actSaveAnmeldung = saveAnmeldung
            actResetBackup = resetBackup
            actZielordnerLöschen = zielOrdnerLöschen
            actCopyObjects = copyObjects
            actFortschritt = fortschritt
            actStopFortschritt = stopFortschritt
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    Public Sub start()
        Try
            ' A new worker is created per call, and WithEvents attaches DoWork and
            ' RunWorkerCompleted to that fresh instance.
            actBw = New BackgroundWorker()
            actBw.RunWorkerAsync()
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    Private Sub actBw_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) Handles actBw.DoWork
        Try
            actFortschritt.update(0, "Temporäre Datenbank anlegen ...", 0)
            actErg = actApplikation.initNewDatabase(actNewDatenbankZusatz, actUnterordner, actSaveAnmeldung, actResetBackup, actZielordnerLöschen, actFortschritt, True, actCopyObjects)
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    Private Sub actBw_RunWorkerCompleted(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles actBw.RunWorkerCompleted
        Try
            If actStopFortschritt Then stopFortschritt(actFortschritt)
            RaiseEvent vorgangAbgeschlossen(actErg)
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub
End Class
