' Shows a progress window with a status line and a progress bar driven by a ClassFortschrittEx,
' and disables the content of its owner window while it is open. The constructor records whether
' it disabled the owner, so the Closed handler re-enables only content it switched off itself.
' closeWait stops the progress object before closing the window.
Imports System.Windows
Imports elteTra
Imports dalteVio

Public Class FormularWait

    Public WithEvents actFortschritt As ClassFortschritt
    Private actDisabledVater As Boolean = False

    Public Sub New(vaterFrm As Window, info As String, anzahl As Integer)
        Try
            'Dieser Aufruf ist erforderlich für den Designer.
            InitializeComponent()

            actFortschritt = New ClassFortschrittEx(actStatusZeile, actProgBar, Me, anzahl)

            Title = info

            ' The window only gets its own taskbar entry when it has no owner.
            ShowInTaskbar = vaterFrm Is Nothing

            If vaterFrm IsNot Nothing Then
                Dim win As UIElement = vaterFrm.Content

                ' Content that is already disabled is left alone and stays disabled after this
                ' window closes.
                If win IsNot Nothing AndAlso win.IsEnabled = True Then
                    win.IsEnabled = False
                    actDisabledVater = True
                End If

                Owner = vaterFrm
            End If

        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    Private Sub FormularWait_Closed(sender As Object, e As EventArgs) Handles Me.Closed
        Try
            If actDisabledVater Then DirectCast(Owner.Content, UIElement).IsEnabled = True

        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    Public Sub closeWait()
        Try
            stopFortschritt(actFortschritt)
            Close()

        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

End Class
