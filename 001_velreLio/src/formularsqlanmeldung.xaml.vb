' WPF dialog for editing SQL Server login settings held in a ClassAnmeldung object supplied by the
' caller. The constructor loads that object's values into the controls through showSqlAnmeldung.
' The authentication choice switches the user and password fields on or off through the
' SelectionChanged handler. OK validates the input, writes it back into the same object and sets
' DialogResult to True; Cancel only closes, so the object stays unchanged. Window size is handled
' under the key "SQLAnmeldedaten" both on opening and on closing.
Option Compare Text

Imports elteTra
Imports elteTra.ModulDbVerbindungen
Imports dalteVio
Imports System.Windows
Imports System.Windows.Controls

Public Class FormularSqlAnmeldung
    ''' <summary>
    ''' Shared with the caller, which reads the edited values after the dialog returns. It is
    ''' changed in place, and only by btnOk_Click.
    ''' </summary>
    Public actSQLAnmeldung As ClassAnmeldung
    Private actHelpFile As String
    Private actDeaktivateBackup As Boolean


    Sub New(anmeldung As ClassAnmeldung, inklAuthentifizierung As Boolean, deaktivateBackup As Boolean, hilfeDatei As String, isEntwickler As Boolean)

        Try


            InitializeComponent()

            ' Paired with the call in the Closed handler, which uses the same key but passes False
            ' where this call passes True.
            checkWindowSize(CType(Me, Global.System.Windows.Window), "SQLAnmeldedaten", True, False, 0)

            actSQLAnmeldung = anmeldung
            actDeaktivateBackup = deaktivateBackup
            actHelpFile = hilfeDatei

            ' Kennwort
            If isEntwickler Then
                ' In developer mode the plain-text box replaces the password box. showSqlAnmeldung
                ' fills both boxes, and btnOk_Click reads whichever one is visible.
                txtKennwort.Visibility = System.Windows.Visibility.Collapsed
                txtKennwortKlartext.Visibility = System.Windows.Visibility.Visible
            End If

            If inklAuthentifizierung Then
                Me.comboboxAuthentifizierung.Visibility = Windows.Visibility.Visible
                Me.lblAuthentifizierung.Visibility = Windows.Visibility.Visible
                ' Grows the root grid by the combobox height plus 6 so the extra row fits. The
                ' cast requires the window content to be a Grid; otherwise the exception goes to
                ' showError.
                Dim myGrid As Grid = CType(Me.Content, Global.System.Windows.Controls.Grid)
                Dim actHeight As Double = myGrid.Height
                myGrid.Height = actHeight + (Me.comboboxAuthentifizierung.Height + 6)

            End If

            ' Runs after the visibility setup. Setting SelectedIndex inside it fires
            ' SelectionChanged, which enables or disables the user and password fields even when
            ' the combobox stays hidden.
            showSqlAnmeldung()

            ' Backup deaktivieren
            If deaktivateBackup Then
                ' Matches the validation in btnOk_Click, which skips the empty-backup check when
                ' backup is disabled.
                txtBackup.IsEnabled = False
                btnBackupPath.IsEnabled = False
            End If

        Catch ex As Exception
            showError(ex, 0, "")
        End Try

    End Sub


    Private Sub FormularSqlAnmeldung_Closed(sender As Object, e As System.EventArgs) Handles Me.Closed
        Try


            checkWindowSize(CType(Me, Global.System.Windows.Window), "SQLAnmeldedaten", False, False, 0)

        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub


    Private Sub FormularSqlAnmeldung_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded

        Try


            ' An empty server field gets focus first; otherwise focus goes to whichever password
            ' box is visible.
            If txtServer.Text = "" Then
                txtServer.Focus()
            ElseIf txtKennwortKlartext.Visibility = System.Windows.Visibility.Visible Then
                txtKennwortKlartext.Focus()
            Else
                txtKennwort.Focus()
            End If

        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    Private Sub btnOk_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnOk.Click

        Try


            Dim actKennwort As String
            Dim actAuthentifizierung As typAuthentifizierung
            ' The combobox index is cast directly to the enum, so the item order must match the
            ' enum values. When the combobox is hidden, sqlServer is forced, whatever value is
            ' stored.
            If comboboxAuthentifizierung.Visibility = System.Windows.Visibility.Visible Then
                actAuthentifizierung = CType(comboboxAuthentifizierung.SelectedIndex, typAuthentifizierung)
            Else
                actAuthentifizierung = typAuthentifizierung.sqlServer
            End If

            ' Database and data path are always required, and backup is required unless disabled.
            ' Server and user are required only for sqlServer authentication, so with any other
            ' choice an empty server and user pass.
            If (txtDatenbank.Text = "") Or (txtPfad.Text = "") Or (txtBackup.Text = "" And Not actDeaktivateBackup) Or ((txtServer.Text = "" Or txtBenutzer.Text = "") And actAuthentifizierung = typAuthentifizierung.sqlServer) Then
                aBMsgBox("Unvollständige Angaben", "", prgTitle, "", False, MessageBoxImage.None, False)

                Exit Sub
            End If

            If txtKennwortKlartext.Visibility = System.Windows.Visibility.Visible Then
                actKennwort = txtKennwortKlartext.Text
            Else
                actKennwort = txtKennwort.Password
            End If

            ' Values are written only after validation succeeds. For non-sqlServer authentication,
            ' the disabled user and password contents are still copied.
            actSQLAnmeldung.actServer = txtServer.Text
            actSQLAnmeldung.actBenutzer = txtBenutzer.Text
            actSQLAnmeldung.actKennwort = actKennwort
            actSQLAnmeldung.actDatenbank = txtDatenbank.Text
            actSQLAnmeldung.actDatenPfadServer = txtPfad.Text
            actSQLAnmeldung.actBackupPfadServer = txtBackup.Text
            actSQLAnmeldung.actAuthentifizierung = actAuthentifizierung

            Me.DialogResult = True ' damit die parent überprüfen kann, ob ok oder abbruch geklickt wurden.

            Me.Close()

        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub


    Private Sub btnDataPath_aBButtonClick(sender As Object, e As EventArgs) Handles btnDataPath.Click

        Try


            Dim datenverzeichnis As String
            datenverzeichnis = datenordnerAuswahl(Me, Me.txtPfad.Text)

            ' An empty result means no folder was chosen, so the existing path is kept.
            If datenverzeichnis = "" Then
                Exit Sub
            End If

            Me.txtPfad.Text = datenverzeichnis

        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub


    Private Sub btnBackupPath_aBButtonClick(sender As Object, e As EventArgs) Handles btnBackupPath.Click

        Try


            Dim actBackupVerzeichnis As String
            actBackupVerzeichnis = getFolder(Me, "Backup-Ordner auswählen", Me.txtBackup.Text)

            ' As with the data path, an empty result leaves the current backup path untouched.
            If actBackupVerzeichnis = "" Then
                Exit Sub
            End If

            Me.txtBackup.Text = actBackupVerzeichnis

        Catch ex As Exception
            showError(ex, 0, "")
        End Try

    End Sub



    Private Sub btnHilfe_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnHilfe.Click
        Try


            ' Opens the topic "sqlManager_registration" in the help file passed to the
            ' constructor.
            openHelp(actHelpFile, "sqlManager_registration")

        Catch ex As Exception
            showError(ex, 0, "")
        End Try

    End Sub

    Private Sub btnAbbruch_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnAbbruch.Click

        Try


            ' Closes without setting DialogResult, so the caller sees no confirmation and
            ' actSQLAnmeldung keeps its values.
            Me.Close()

        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    Private Sub showSqlAnmeldung()

        Try


            txtServer.Text = actSQLAnmeldung.actServer
            txtBenutzer.Text = actSQLAnmeldung.actBenutzer
            txtKennwort.Password = actSQLAnmeldung.actKennwort
            txtKennwortKlartext.Text = actSQLAnmeldung.actKennwort
            txtDatenbank.Text = actSQLAnmeldung.actDatenbank
            txtPfad.Text = actSQLAnmeldung.actDatenPfadServer
            txtBackup.Text = actSQLAnmeldung.actBackupPfadServer
            ' Converts the enum to its index, which also triggers
            ' comboboxAuthentifizierung_SelectionChanged.
            comboboxAuthentifizierung.SelectedIndex = CInt(actSQLAnmeldung.actAuthentifizierung)

        Catch ex As Exception
            showError(ex, 0, "")
        End Try

    End Sub

    Private Sub comboboxAuthentifizierung_SelectionChanged(sender As Object, e As Controls.SelectionChangedEventArgs) Handles comboboxAuthentifizierung.SelectionChanged

        Try


            Dim actAuthentifizierung As typAuthentifizierung
            actAuthentifizierung = CType(comboboxAuthentifizierung.SelectedIndex, typAuthentifizierung)

            ' Only sqlServer authentication needs user and password, so every other choice
            ' disables both password boxes and the user field.
            If actAuthentifizierung = typAuthentifizierung.sqlServer Then
                txtBenutzer.IsEnabled = True
                txtKennwort.IsEnabled = True
                txtKennwortKlartext.IsEnabled = True
            Else
                txtBenutzer.IsEnabled = False
                txtKennwort.IsEnabled = False
                txtKennwortKlartext.IsEnabled = False
            End If

        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub


End Class
