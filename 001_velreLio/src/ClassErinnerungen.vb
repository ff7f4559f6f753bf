' Periodically counts the records that ModulAufgabenTermine.getSelektionErinnerungen selects for
' the current actIDMitarbeiter, and when the count is positive it shows or refreshes a reminder
' window and plays an optional WAV sound. The timer tick starts a BackgroundWorker that runs the
' count query off the calling thread. When the worker completes, it dispatches the window update
' onto the main window's dispatcher. The worker field doubles as a busy flag, and the form field
' is cleared on close so a later reminder builds a fresh window.
Option Compare Text

Imports dalteVio
Imports elteTra
Imports elteTra.ModulObjTypConst
Imports dalteVio.ModulKonstanten
Imports elteTra.ModulDatentypen
Imports elteTra.ModulDatentypenSystem
Imports elteTra.ModulDatei
Imports elteTra.ModulMeldung
Imports dalteVio.ModulAusnahmeBehandlung
Imports elteTra.ModulBerechtigung

Public Class ClassErinnerungen

    Public Event datensatzAnzeigen(ByVal record As ClassObjektRecord)

    Public actApplikationUI As ClassApplikationUI

    WithEvents actErinnerungsTimer As System.Timers.Timer
    WithEvents actFormErinnerungen As FormularErinnerungen
    Private actSoundPlayer As System.Media.SoundPlayer
    WithEvents actBwErinnerungenBestimmen As ComponentModel.BackgroundWorker
    ''' <summary>
    ''' Written by DoWork on the worker thread and read by RunWorkerCompleted; if the query throws,
    ''' it keeps its previous value.
    ''' </summary>
    Private actAnzahlErinnerungen As Integer

    Public Sub New(ByVal applikationUI As ClassApplikationUI)
        Try
            actApplikationUI = applikationUI

            initReminderTimer()
            initReminderSound()
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub


    Private Sub actErinnerungsTimer_TimerElapsed() Handles actErinnerungsTimer.Elapsed
        Try
            ' Stopping first keeps ticks from piling up; the next interval counts from the
            ' restart, and erinnerungenBestimmen returns at once because the query runs
            ' asynchronously.
            actErinnerungsTimer.Stop()
            erinnerungenBestimmen()
            actErinnerungsTimer.Start()
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    Public Sub initReminderSound()
        Dim soundDatei As String

        Try
            soundDatei = nzStr(actApplikationUI.actApplikation.getLokalOption("Scheduler", "ReminderSound", dbFeldTyp.typText, "", False))

            If soundDatei <> "" Then
                ' Under Option Compare Text this match ignores case, so "WAV" passes too; a
                ' non-WAV or missing file leaves no player and playback is skipped.
                If ModulDatei.getExtension(soundDatei) = "wav" Then
                    If ModulDatei.existDatei(soundDatei) Then
                        actSoundPlayer = New System.Media.SoundPlayer(soundDatei)
                    End If
                End If
            End If
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    Public Sub initReminderTimer()
        Dim interval As Integer

        Try
            ' The option is in minutes, with 5 as the default.
            interval = nzInt(actApplikationUI.actApplikation.getGlobalUserOption("Scheduler", "ReminderInterval", dbFeldTyp.typGanzeZahl, 5, False))

            If interval > 0 Then
                If Not actErinnerungsTimer Is Nothing Then actErinnerungsTimer.Stop()
                ' Five minutes gives 5 * 60000 = 300000 ms; assigning the WithEvents field moves
                ' the Elapsed handler to the new timer.
                actErinnerungsTimer = New System.Timers.Timer(interval * 60000)
                actErinnerungsTimer.Start()
            Else
                ' Zero or a negative interval turns reminders off, and erinnerungenBestimmen then
                ' does nothing because the timer is Nothing.
                If Not actErinnerungsTimer Is Nothing Then
                    actErinnerungsTimer.Stop()
                    actErinnerungsTimer = Nothing
                End If
            End If

        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    Public Sub playReminderSound()
        Try
            If Not actSoundPlayer Is Nothing Then
                actSoundPlayer.Play()
            End If
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    Public Sub erinnerungenBestimmen()
        Try
            If Not actErinnerungsTimer Is Nothing Then
                ' A non-Nothing worker means a count is still running, so extra requests are
                ' dropped, not queued, until RunWorkerCompleted clears the field.
                If actBwErinnerungenBestimmen Is Nothing Then
                    ' Assigning the WithEvents field wires DoWork and RunWorkerCompleted before
                    ' RunWorkerAsync starts the work.
                    actBwErinnerungenBestimmen = New ComponentModel.BackgroundWorker()
                    actBwErinnerungenBestimmen.RunWorkerAsync()
                End If
            End If
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    Private Sub actBwErinnerungenBestimmen_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) Handles actBwErinnerungenBestimmen.DoWork
        Dim objektDefinition As ClassObjektDefinition
        Dim selektion As String
        Dim selektionObj As ClassSelektion

        Try
            objektDefinition = actApplikationUI.actApplikation.getObjektDefinition(ModulObjTypConst.IDObjektAufgabenTermine, True)
            selektion = ModulAufgabenTermine.getSelektionErinnerungen("", actApplikationUI.actApplikation.actIDMitarbeiter)
            selektionObj = New ClassSelektion(selektion, Nothing, deleteAuswahl.nurAktive)
            actAnzahlErinnerungen = actApplikationUI.actApplikation.getCount(objektDefinition, selektionObj, "")
        Catch ex As Exception
            showError(ex)
        End Try

    End Sub

    Private Sub actBwErinnerungenBestimmen_RunWorkerCompleted(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles actBwErinnerungenBestimmen.RunWorkerCompleted
        Try
            ' The form must be touched on the window's dispatcher thread, whatever thread raises
            ' this event.
            If actAnzahlErinnerungen > 0 And Not Me.actApplikationUI.actWindow Is Nothing Then
                Me.actApplikationUI.actWindow.Dispatcher.Invoke(New Action(AddressOf updateErinnerungen))
            End If

            ' Releasing the worker lets the next tick start a new count.
            actBwErinnerungenBestimmen = Nothing
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    Public Sub updateErinnerungen()
        Try

            ' An open form is reused; the Closed handler clears this field so a closed form is
            ' never shown again.
            If actFormErinnerungen Is Nothing Then actFormErinnerungen = New FormularErinnerungen(Me)

            ' Restoring a minimized window makes Activate bring it visibly to the front.
            If actFormErinnerungen.WindowState = Windows.WindowState.Minimized Then actFormErinnerungen.WindowState = Windows.WindowState.Normal

            actFormErinnerungen.Show()
            actFormErinnerungen.Activate()
            actFormErinnerungen.updateErinnerungen()
            playReminderSound()

        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    Public Sub raiseDatensatzAnzeigen(ByVal record As ClassObjektRecord)
        Try
            ' Lets the reminder form pass a chosen record on to whoever subscribes to this class.
            RaiseEvent datensatzAnzeigen(record)
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    Public Sub beenden()
        Try

            If Not actErinnerungsTimer Is Nothing Then
                actErinnerungsTimer.Stop()
            End If

            ' Close raises Closed, which clears actFormErinnerungen.
            If Not actFormErinnerungen Is Nothing Then actFormErinnerungen.Close()
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    Private Sub actFormErinnerungen_Closed(sender As Object, e As EventArgs) Handles actFormErinnerungen.Closed
        ' The next update then creates a new form instead of showing a closed one.
        actFormErinnerungen = Nothing
    End Sub


End Class
