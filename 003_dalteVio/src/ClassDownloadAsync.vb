' Downloads a server file on a background thread and reports success through the fertig event. The
' constructor stores its arguments and starts the worker at once; there is no separate start call.
' The worker fills actNachLokal, and the completion handler turns that field into the Boolean
' result.
Option Compare Text
Option Explicit On
Imports System.ComponentModel
Imports elteTra

Public Class ClassDownloadAsync

    Private actApplikation As ClassApplikation
    Private actVonServer As String
    Private actNurFallsNeuer As Boolean
    Private actFortschritt As ClassFortschritt
    ''' <summary>
    ''' Starts empty and keeps that value if the download throws, which the completion handler reads
    ''' as failure.
    ''' </summary>
    Private actNachLokal As String = ""
    Private WithEvents actBw As New BackgroundWorker
    Public Event fertig(erg As Boolean)

    Public Sub New( _
                applikation As ClassApplikation, _
                vonServer As String, _
                nurFallsNeuer As Boolean, _
                fortschritt As ClassFortschritt _
             )
        Try
            actApplikation = applikation
            actVonServer = vonServer
            actNurFallsNeuer = nurFallsNeuer
            actFortschritt = fortschritt

            actBw.RunWorkerAsync()

        Catch ex As Exception
            ModulMeldung.showError(ex)
        End Try
    End Sub

    Private Sub actBw_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) Handles actBw.DoWork
        Try
            ' downloadFileSync returns the local path, and an empty string counts as failure.
            actNachLokal = actApplikation.downloadFileSync(actVonServer, actFortschritt, actNurFallsNeuer)
        Catch ex As Exception
            ModulMeldung.showError(ex)
        End Try
    End Sub

    Private Sub actBw_RunWorkerCompleted(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles actBw.RunWorkerCompleted
        Try
            ' Runs after DoWork has finished and raises True only if a local path was produced.
            RaiseEvent fertig(actNachLokal <> "")
        Catch ex As Exception
            ModulMeldung.showError(ex)
        End Try
    End Sub

End Class
