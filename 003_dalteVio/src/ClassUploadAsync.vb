' Uploads a local file on a background thread and reports success through the fertig event. As
' with the download, the constructor stores its arguments and starts the worker immediately.
' actNachServer first holds the target passed in, and the worker then overwrites it with the
' result of uploadFileSync, which the completion handler checks.
Option Compare Text
Option Explicit On
Imports System.ComponentModel
Imports elteTra

Public Class ClassUploadAsync

    Private actApplikation As ClassApplikation
    Private actVonLokal As String
    Private actNachServer As String
    Private actNurFallsNeuer As Boolean
    Private actFortschritt As ClassFortschritt
    Private WithEvents actBw As New BackgroundWorker
    Public Event fertig(erg As Boolean)

    Public Sub New( _
                applikation As ClassApplikation, _
                vonLokal As String, _
                nachServer As String, _
                nurFallsNeuer As Boolean, _
                fortschritt As ClassFortschritt _
             )
        Try
            actApplikation = applikation
            actVonLokal = vonLokal
            actNachServer = nachServer
            actNurFallsNeuer = nurFallsNeuer
            actFortschritt = fortschritt

            actBw.RunWorkerAsync()

        Catch ex As Exception
            ModulMeldung.showError(ex)
        End Try
    End Sub

    Private Sub actBw_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) Handles actBw.DoWork
        Try
            ' The returned server path replaces the constructor value, and an empty string means
            ' the upload failed.
            actNachServer = actApplikation.uploadFileSync(actVonLokal, actFortschritt, actNurFallsNeuer)
        Catch ex As Exception
            ' Clearing the field is needed because otherwise the non-empty target name from the
            ' constructor would make fertig report success after an exception.
            actNachServer = ""
            ModulMeldung.showError(ex)
        End Try
    End Sub

    Private Sub actBw_RunWorkerCompleted(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles actBw.RunWorkerCompleted
        Try
            ' Raised after DoWork ends and reports True only when a server path remains in the
            ' field.
            RaiseEvent fertig(actNachServer <> "")
        Catch ex As Exception
            ModulMeldung.showError(ex)
        End Try
    End Sub

End Class
