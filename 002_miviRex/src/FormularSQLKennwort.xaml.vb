' Provides a WPF dialog that asks for a SQL Server password twice and hands the outcome to its
' caller through two public fields. The OK button or Enter runs kennwortÜbernehmen, which checks
' that both entries match, then runs checkSqlKennwort for complexity, and only then stores the
' password, sets actErg and closes. The Cancel button or Escape runs abbruch, which clears the
' password and closes. The caller should read actKennwort and actErg after the window has closed.
Option Compare Text
Imports elteTra.ModulMeldung
Imports dalteVio.aBModulLibrary.aBConstants
Imports System.Windows.Input
Imports System.Text.RegularExpressions

''' <summary>
''' Interaction logic for FormularSQLKennwort.xaml
''' </summary>
''' <remarks>
''' 
''' Legt das SQL Kennwort fest
''' (Ergebnis in "actErg" und Passwort in "actKennwort"). 
''' </remarks>
Partial Public Class FormularSQLKennwort
    Public actKennwort As String
    ''' <summary>
    ''' Stays False unless kennwortÜbernehmen accepted a password, so closing the window any other
    ''' way reads as a cancel.
    ''' </summary>
    Public actErg As Boolean = False

#Region "Sub Außen"

    ''' <summary>
    ''' Focus is set only once the content is rendered, so the first password box can take it.
    ''' </summary>
    Private Sub FormularSQLKennwort_ContentRendered(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.ContentRendered
        Try
            txtPasswort.Focus()
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnOK.Click
        Try
            kennwortÜbernehmen()
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    Private Sub kennwortÜbernehmen()
        Try
            Dim pw1 As String = txtPasswort.Password
            Dim pw2 As String = txtBestätigung.Password
            ' String.Equals compares case-sensitively, so Option Compare Text does not apply to
            ' this match check.
            If Not String.Equals(pw1, pw2) Then
                aBMsgBox("Das Passwort und die Bestätigung stimmen nicht überein!")
                txtBestätigung.Focus()
                txtBestätigung.SelectAll()
                Exit Sub
            End If
            ' checkSqlKennwort shows its own message and moves focus, so this only needs to stop.
            If checkSqlKennwort(pw1) = False Then
                Exit Sub
            End If
            actKennwort = pw1
            actErg = True
            Me.Close()
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnCancel.Click
        Try
            abbruch()
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    Private Sub abbruch()
        Try
            actKennwort = ""
            actErg = False
            Me.Close()
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Accepts a password only if it has at least 8 characters, does not contain the Windows user
    ''' name (ignoring case), and has at least three of the four character classes. For example,
    ''' "Abcdefg1" has upper case, lower case and a digit, so anz is 3 and it passes. "abcdefg1"
    ''' reaches only 2 and is rejected. An exception returns False.
    ''' </summary>
    Private Function checkSqlKennwort(ByVal sqlKennwort As String) As Boolean
        Dim anz As Integer = 0
        checkSqlKennwort = False
        Try
            If Regex.IsMatch(sqlKennwort, "[!@#%&_~;:\.\$\^\{\}\[\]\(\)\|\*\+\-\?\\]") = True Then anz += 1
            If Regex.IsMatch(sqlKennwort, "[0-9]") = True Then anz += 1
            If Regex.IsMatch(sqlKennwort, "[a-z]") = True Then anz += 1
            If Regex.IsMatch(sqlKennwort, "[A-Z]") = True Then anz += 1
            If sqlKennwort.Length < 8 Or
               InStr(sqlKennwort, Environment.UserName, CompareMethod.Text) > 0 Or
               anz < 3 Then
                aBMsgBox("Das eingegebene SQL-Server Kennwort entspricht nicht den Komplexitätsvoraussetzungen!")
                txtPasswort.Focus()
                txtPasswort.SelectAll()
                Exit Function
            Else
                checkSqlKennwort = True
            End If
        Catch ex As Exception
            showError(ex)
        End Try
    End Function

    ''' <summary>
    ''' Handling keys in the preview phase catches Enter and Escape before the password boxes can
    ''' handle them.
    ''' </summary>
    Private Sub FormularSQLKennwort_PreviewKeyDown(ByVal sender As System.Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles Me.PreviewKeyDown
        Try
            Select Case e.Key
                Case Key.Enter
                    kennwortÜbernehmen()
                Case Key.Escape
                    abbruch()
            End Select
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Clearing the confirmation means it has to be typed again after any change to the first
    ''' password.
    ''' </summary>
    Private Sub txtPasswort_PasswordChanged(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles txtPasswort.PasswordChanged
        Try
            If txtBestätigung.Password <> "" Then
                txtBestätigung.Password = ""
            End If
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub
#End Region

End Class
