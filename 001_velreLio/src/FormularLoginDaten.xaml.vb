Option Compare Text

Imports dalteVio
Imports elteTra

Partial Public Class LoginFormular

    ''' <summary>
    ''' aktuelle Applikation
    ''' </summary>
    Private actApplikation As ClassApplikation

    ''' <summary>
    ''' aktuelles Hilfethema
    ''' </summary>
    Private actHilfeThema As String

    ''' <summary>
    ''' aktueller Registry-Abschnitt für User/Password
    ''' </summary>
    Private actRegAbschnittUserPassword As String

    ''' <summary>
    ''' aktuelle Flag, ob nach dem Pageloaded auch ein Activate der Form aufgerufen werden soll
    ''' </summary>
    Private actActivateAfterRendered As Boolean

    ''' <summary>
    ''' aktuelle Flag für Feldbezeichnung der Zusatzdaten
    ''' </summary>
    Private actFeldZusatzdaten As String

    ''' <summary>
    ''' initialisiert das Login-Formular
    ''' </summary>
    Public Sub New(ByVal applikation As ClassApplikation, ByVal titel As String, ByVal hilfeThema As String, ByVal regAbschnittUserPassword As String, Optional ByVal activateAfterRendered As Boolean = False, Optional ByVal infoZusatzdaten As String = "", Optional ByVal feldZusatzdaten As String = "")

        'Call the System-Defined Windows Sub New method
        MyBase.New()

        ' Errors during setup are only reported, not rethrown, so the window can still open with
        ' some fields unset.
        Try

            'set the resource, style, and themes of the Window
            Call InitializeComponent()

            'Breite und Höhe festnageln, falls Monitor-Einstellungen inzwischen geändert
            checkWindowSize(Me, "Login", True, False, 0)

            Me.Title = titel
            actApplikation = applikation
            actHilfeThema = hilfeThema
            actRegAbschnittUserPassword = regAbschnittUserPassword
            actActivateAfterRendered = activateAfterRendered
            actFeldZusatzdaten = feldZusatzdaten
            ' An empty field name hides the extra-data row. Loading below skips that box too, so
            ' the row stays empty when hidden.
            If Me.actFeldZusatzdaten = "" Then
                Me.gridZusatzdaten.Visibility = Windows.Visibility.Collapsed
            Else
                Me.lblZusatzdaten.Content = infoZusatzdaten
            End If


        Catch ex As Exception
            Call elteTra.showError(ex, 0, "")
        End Try

    End Sub

    ''' <summary>
    ''' schliesst diese Form
    ''' </summary>
    Private Sub FormularLoginDaten_Closed(sender As Object, e As EventArgs) Handles Me.Closed

        ' The key "Login" must match the one used in the constructor, so the size saved here is
        ' the one restored on the next open.
        Try

            'Breite und höhe auf Registry updaten
            Call checkWindowSize(Me, "Login", False, False, 0)

        Catch ex As Exception
            Call elteTra.showError(ex, 0, "")
        End Try

    End Sub

    ''' <summary>
    ''' lädt die gespeicherten Anmeldedaten in das Formular
    ''' </summary>
    Private Sub LoginFormular_ContentRendered(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.ContentRendered

        ' These start as empty strings, so the boxes show empty text if nothing is stored.
        Dim defaultUser As String = ""
        Dim defaultPassword As String = ""
        Dim defaultZusatzdaten As String = ""

        Try

            ' This runs after the first render, when the controls are already shown.
            Call ModulApplikationExt.getAnmeldedatenSchnittstelle(actApplikation, actRegAbschnittUserPassword, defaultUser, defaultPassword, actFeldZusatzdaten, defaultZusatzdaten)
            Me.txtUser.Text = defaultUser
            Me.txtPassword.Password = defaultPassword
            If Me.actFeldZusatzdaten <> "" Then
                Me.txtZusatzDaten.Text = defaultZusatzdaten
            End If

            ' This brings the dialog to the front only when the caller asked for it.
            If actActivateAfterRendered Then
                Me.Activate()
            End If

        Catch ex As Exception
            Call elteTra.showError(ex, 0, "")
        End Try

    End Sub

    ''' <summary>
    ''' verlässt den Dialog ohne Ergebnis
    ''' </summary>
    Private Sub btnCancel_aBButtonClick(sender As Object, e As EventArgs) Handles btnCancel.Click

        Try

            Me.DialogResult = False
            Me.Close()

        Catch ex As Exception
            Call elteTra.showError(ex, 0, "")
        End Try

    End Sub

    ''' <summary>
    ''' speichert die Anmeldedaten
    ''' </summary>
    Private Sub btnOK_aBButtonClick(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnOK.Click

        Try

            ' Under Option Compare Text, this check only catches a completely empty name.
            If Me.txtUser.Text = "" Then
                Call ModulMeldung.aBMsgBox("Bitte geben Sie einen Benutzernamen ein!", "", "", "", False, Windows.MessageBoxImage.None, False)
            ElseIf Not String.Equals(Me.txtPassword.Password, Me.txtBestätigung.Password) Then
                Call ModulMeldung.aBMsgBox("Kennwort und Bestätigung stimmen nicht überein!", "", "", "", False, Windows.MessageBoxImage.None, False)
            Else

                ' The dialog result is the return value of the save call. Setting DialogResult
                ' only works when the window was opened with ShowDialog; otherwise WPF throws, and
                ' the Catch reports it.
                Me.DialogResult = ModulApplikationExt.setAnmeldeDatenSchnittstelle(actApplikation, actRegAbschnittUserPassword, Me.txtUser.Text, Me.txtPassword.Password, actFeldZusatzdaten, Me.txtZusatzDaten.Text)

                Me.Close()

            End If

        Catch ex As Exception
            Call elteTra.showError(ex, 0, "")
        End Try

    End Sub

    ''' <summary>
    ''' öffnet die Hilfeseite
    ''' </summary>
    ''' <param name="sender">Objekt, von dem das event ausgeht</param>
    ''' <param name="e">Argumente des Events</param>
    Private Sub btnHelp_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnHelp.Click
        Try

            Call ModulWindow.openHelp(actApplikation.actApplHilfeDatei, actHilfeThema)

        Catch ex As Exception
            Call elteTra.showError(ex, 0, "")
        End Try
    End Sub
End Class
