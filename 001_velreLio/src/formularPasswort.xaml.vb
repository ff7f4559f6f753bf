' A WPF login dialog that fills a combo box with user names from ClassApplikation and logs the
' chosen user in with the entered password. With no users, it keeps a confirmation field, and the
' first login creates the user before logging in. Otherwise it hides that field and shrinks the
' window by its height. A successful login sets actErg, stores the name as a local option and
' closes. A failed check sets actSchließenAbbrechen so that the next Closing event is cancelled
' once.
Option Compare Text

Imports System.ComponentModel
Imports System.Windows

Imports dalteVio.ModulWindow
Imports dalteVio.ModulPasswords
Imports elteTra
Imports elteTra.ModulDatentypenSystem
Imports elteTra.ModulDatentypen
Imports elteTra.ModulMeldung
Imports dalteVio

Public Class FormularPasswort
    Public actApplikation As ClassApplikation
    Public actErg As Boolean = False
    Dim actSchließenAbbrechen As Boolean = False
    Dim actKeineBenutzer As Boolean

    Sub New(applikation As ClassApplikation, benutzerName As String)
        ' Dieser Aufruf ist für den Designer erforderlich.
        Dim title As String


        Dim index As Integer = -1

        Try

            InitializeComponent()
            checkWindowSize(Me, "Login", True)

            actApplikation = applikation
            Dim dbBenutzerListe As ClassDbRecordList = applikation.getBenutzerListe()
            ' A Nothing list leaves the title and info fields unset and actKeineBenutzer False, so
            ' the dialog behaves as a normal login.
            If dbBenutzerListe Is Nothing Then Exit Sub

            For Each dbBenutzer As ClassDbRecord In dbBenutzerListe
                Dim item As String = nzStr(dbBenutzer.getValue("name"))
                Dim n As Integer

                n = comboBoxBenutzer.Items.Add(item)
                ' Only the first matching name is kept; under Option Compare Text this match
                ' ignores case.
                If item = benutzerName And index = -1 Then index = n
            Next
            If index <> -1 Then comboBoxBenutzer.SelectedIndex = index

            actKeineBenutzer = dbBenutzerListe.Count = 0
            If actKeineBenutzer Then
                title = "Administrator definieren"
            Else
                txtBestätigung.Visibility = Visibility.Hidden
                LabelBestätigung.Visibility = Visibility.Hidden
                ' The window and the group box shrink by the hidden box's height, so no empty gap
                ' remains.
                Me.Height -= txtBestätigung.Height
                With GroupBoxBenutzer
                    .Height -= txtBestätigung.Height
                End With
                title = "Datenbank-Anmeldung"
            End If
            Me.Title = title

            txtProdukt.Text = applikation.actApplBezeichnung
            txtLizenz.Text = applikation.actLizenzNehmer

            txtDatenPfad.Text = applikation.actDatenordnerPfad.actPfad

        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    Private Sub FormularPasswort_ContentRendered(sender As Object, e As EventArgs) Handles Me.ContentRendered
        Try

            ' The dialog gets its own taskbar entry only when it has no owner window.
            ShowInTaskbar = Owner Is Nothing
            Activate()

            ' A preselected user means focus can go straight to the password.
            If comboBoxBenutzer.Text = "" Then
                comboBoxBenutzer.Focus()
            Else
                txtPasswort.Focus()
            End If
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    Private Sub FormularPasswort_Closed(sender As Object, e As EventArgs) Handles Me.Closed
        Try

            checkWindowSize(Me, "Login", False)
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    Private Sub FormularPasswort_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
        Try


            ' The flag cancels just one close attempt and is then reset, so a later close goes
            ' through.
            If actSchließenAbbrechen Then
                e.Cancel = True
                actSchließenAbbrechen = False
            End If
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    Private Sub btnAnmelden_Click() Handles btnAnmelden.Click
        Try

            anmelden()

        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    Private Sub anmelden()
        Dim masterPassword As String

        Try

            ' Reset first so a flag left over from an earlier failed attempt does not block this
            ' one.
            actSchließenAbbrechen = False
            masterPassword = kennwortAnpassen("{database-password}")
            ' An empty password is always refused. An empty user name is refused unless the
            ' password equals the value from kennwortAnpassen.
            If (comboBoxBenutzer.Text = "" And txtPasswort.Password <> masterPassword) Or txtPasswort.Password = "" Then
                aBMsgBox("Bitte Benutzer und Kennwort eintragen.", "", "", "", False, MessageBoxImage.None, False)
                actSchließenAbbrechen = True
                Exit Sub
            End If

            If txtBestätigung.IsVisible Then
                ' Binary comparison makes the confirmation match exactly, including case, unlike
                ' the text comparison used elsewhere in the file.
                If StrComp(txtPasswort.Password, txtBestätigung.Password, CompareMethod.Binary) <> 0 Then
                    aBMsgBox("Ungültige Kennwort-Bestätigung", "", "", "", False, MessageBoxImage.None, False)
                    actSchließenAbbrechen = True
                    txtBestätigung.Focus()
                    Exit Sub
                End If
            End If

            ' Only when no users exist is the entered user created first; an empty return aborts
            ' before any login is tried.
            If actKeineBenutzer AndAlso actApplikation.benutzerEinfügen(comboBoxBenutzer.Text, txtPasswort.Password, True, actApplikation.actLizenz.actKundennummer) = "" Then
                Exit Sub

            End If

            ' On a failed login the password is cleared and the window stays open for another try.
            If Not actApplikation.benutzerLogin(comboBoxBenutzer.Text, txtPasswort.Password) Then

                txtPasswort.Password = ""
                txtPasswort.Focus()
                Exit Sub
            End If

            ' Saving the name lets a later dialog preselect this user through the constructor's
            ' benutzerName.
            actApplikation.setLokalOption("System", "User", dbFeldTyp.typText, comboBoxBenutzer.Text)
            actErg = True
            Me.Close()
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    Private Sub btnAbbruch_Click() Handles btnAbbruch.Click
        Try

            Me.Close()
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    Private Sub btnHilfe_Click() Handles btnHilfe.Click
        Try

            openHelp(actApplikation.actApplHilfeDatei(), "registration")
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    Private Sub FormularPasswort_PreviewKeyDown(sender As Object, e As Windows.Input.KeyEventArgs) Handles Me.PreviewKeyDown
        Try

            Select Case e.Key
                Case Windows.Input.Key.Enter, Windows.Input.Key.Return
                    ' Enter runs the same path as the button, and Handled stops the key from
                    ' reaching the focused control.
                    Call anmelden()
                    e.Handled = True

                Case Windows.Input.Key.Escape
                    Me.Close()

            End Select
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    Private Sub txtPasswort_PasswordChanged(sender As Object, e As RoutedEventArgs) Handles txtPasswort.PasswordChanged
        Try


            ' Changing the password empties the confirmation, so both must be typed again and
            ' match.
            If txtBestätigung.Visibility = Visibility.Visible AndAlso txtBestätigung.Password <> "" Then
                txtBestätigung.Password = ""
            End If
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

End Class
