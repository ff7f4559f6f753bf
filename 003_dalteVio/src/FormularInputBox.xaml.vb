Option Compare Text

Imports System.Windows
Imports elteTra

Public Class FormularInputBox

    ''' <summary>
    ''' The caller reads this result after the dialog closes. It stays empty when the dialog is
    ''' cancelled or no entry was accepted.
    ''' </summary>
    Public actEingabe As String = ""
    ''' <summary>
    ''' This is set to True only when a password dialog receives the password returned by
    ''' kennwortAnpassen.
    ''' </summary>
    Public actIsEntwickler As Boolean = False
    ''' <summary>
    ''' This optional list holds the accepted passwords. Nothing means any non-empty password is
    ''' accepted.
    ''' </summary>
    Private actGültigeKennwörter As Collection
    Private actIsPasswortDialog As Boolean

#Region "Konstruktor"
    Public Sub New(titel As String, info As String, Optional standardAntwort As String = "", Optional ByVal isPasswortDialog As Boolean = False, Optional gültigeKennwörter As Collection = Nothing)
        Try
            Me.InitializeComponent()
            checkWindowSize(Me, "InputBox", True, False, 0.0)

            ' An empty title or info keeps the texts already set for the window.
            If titel <> "" Then Me.Title = titel
            If info <> "" Then Me.txtInfo.Text = info
            Me.actIsPasswortDialog = isPasswortDialog

            ' Password mode shows the masked PasswordBox and hides the plain text box. The default
            ' answer is only filled into the plain box.
            If isPasswortDialog Then
                Me.Icon = getWindowIcon("204")
                Me.txtPasswortEingabe.Visibility = Visibility.Visible
                Me.txtEingabe.Visibility = Visibility.Collapsed
            Else
                Me.Icon = getWindowIcon("document_edit.ico")
                Me.txtPasswortEingabe.Visibility = Visibility.Collapsed
                Me.txtEingabe.Visibility = Visibility.Visible
                Me.txtEingabe.Text = standardAntwort
            End If

            actGültigeKennwörter = gültigeKennwörter
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

#End Region


#Region "EventHandler"
    Private Sub FormularInputBox_ContentRendered(sender As Object, e As System.EventArgs) Handles Me.ContentRendered
        Try
            Me.Activate()

            ' Focus is set after rendering because which input box is visible depends on the mode
            ' chosen in the constructor.
            If Me.actIsPasswortDialog Then
                Me.txtPasswortEingabe.Focus()
            Else
                Me.txtEingabe.Focus()
            End If


        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    Private Sub FormularInputBox_Closed(sender As Object, e As System.EventArgs) Handles Me.Closed
        Try
            checkWindowSize(Me, "InputBox", False, False, 0.0)
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    Private Sub btnCancel_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnCancel.Click
        Try
            ' Clearing the result tells the caller the dialog was cancelled.
            Me.actEingabe = ""
            Me.Close()
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    Private Sub btnOk_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnOk.Click
        Try
            fertig()
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    ''' <summary>
    ''' Keys are handled in the window's preview phase, so Enter confirms and Escape closes from
    ''' whichever control has focus. Escape closes without clearing actEingabe.
    ''' </summary>
    Private Sub FormularPasswort_PreviewKeyDown(sender As System.Object, e As System.Windows.Input.KeyEventArgs) Handles MyBase.PreviewKeyDown
        Try
            Select Case e.Key
                Case System.Windows.Input.Key.Enter, System.Windows.Input.Key.Return
                    'Enter
                    e.Handled = True
                    Me.fertig()
                Case System.Windows.Input.Key.Escape
                    'Escape
                    e.Handled = True
                    Me.Close()
            End Select
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub
#End Region

#Region "Funktionen"

    ''' <summary>
    ''' Empty input shows a message and keeps the dialog open. Otherwise the input is stored in
    ''' actEingabe and the window closes, unless the password is rejected.
    ''' </summary>
    Private Sub fertig()
        Try
            Dim eingabeStr As String
            If Me.actIsPasswortDialog Then
                eingabeStr = txtPasswortEingabe.Password
            Else
                eingabeStr = Me.txtEingabe.Text
            End If

            If eingabeStr = "" Then
                Call aBMsgBox("Bitte geben Sie einen Wert ein!", "", "", "", False, MessageBoxImage.None, False)
                Exit Sub
            End If

            If Me.actIsPasswortDialog Then
                '// Bei einem Kennwortdialog auch die Gültigkeit des Kennworts prüfen
                If StrComp(kennwortAnpassen("{database-password}"), eingabeStr, CompareMethod.Binary) = 0 Then
                    '// Entwickler-Anmeldung
                    actEingabe = eingabeStr
                    Me.actIsEntwickler = True
                ElseIf actGültigeKennwörter Is Nothing Then
                    '// Keine weiteren Kennwörter geliefert
                    actEingabe = eingabeStr
                Else
                    '// Check gelieferte Kennwörter
                    For Each str As String In actGültigeKennwörter
                        If StrComp(str, eingabeStr, CompareMethod.Binary) = 0 Then
                            actEingabe = eingabeStr
                            Exit For
                        End If
                    Next

                    ' If actEingabe is still empty, no entry matched. The box is cleared and
                    ' refocused, and the dialog stays open for another try.
                    If actEingabe = "" Then
                        Call aBMsgBox("Ungültiges Kennwort!", "", "", "", False, MessageBoxImage.None, False)
                        txtPasswortEingabe.Password = ""
                        txtPasswortEingabe.Focus()
                        Exit Sub
                    End If
                End If
            Else
                actEingabe = eingabeStr
            End If

            Me.Close()
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

#End Region
End Class
