Option Compare Text

Imports System.Windows
Imports elteTra

Public Class FormularLogin

    Public Sub New(titel As String, benutzer As String)
        Try
            Me.InitializeComponent()

            Me.Title = titel
            Me.txtUser.Text = benutzer
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    Private Sub FormularLogin_ContentRendered(sender As Object, e As System.EventArgs) Handles Me.ContentRendered
        Try
            ' When the user name is already filled in, the cursor goes straight to the password
            ' field.
            If Me.txtUser.Text = "" Then
                Me.txtUser.Focus()
            Else
                Me.txtPassword.Focus()
            End If
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    Private Sub btnCancel_aBButtonClick(sender As System.Object, e As System.EventArgs) Handles btnCancel.Click
        Try
            ' False tells the ShowDialog caller that the login was cancelled.
            Me.DialogResult = False
            Me.Close()
        Catch ex As Exception
            showError(ex, 0, "")
        End Try

    End Sub

    Private Sub btnOK_aBButtonClick(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnOK.Click
        Try
            ' Both fields must be non-empty. If either check fails, a message is shown and the
            ' dialog stays open.
            If Me.txtUser.Text = "" Then
                Call aBMsgBox("Bitte geben Sie einen Benutzernamen ein!", "", "", "", False, MessageBoxImage.None, False)
                Exit Sub
            End If

            If Me.txtPassword.Password = "" Then
                Call aBMsgBox("Bitte geben Sie ein Kennwort ein!", "", "", "", False, MessageBoxImage.None, False)
                Exit Sub
            End If

            ' The caller gets True from ShowDialog only after both checks have passed.
            Me.DialogResult = True
            Me.Close()
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub
End Class
