' Lets the user edit how a remote data folder is reached, either as a full-version server
' connection or as a demo account identified by an e-mail address, on two tabs. The constructor
' copies the passed ClassDatenOrdnerPfad into the controls and picks the tab from its type. OK or
' Enter validates the active tab, writes the controls back into that same object, stores the
' save-passwords option, sets actErg and closes. Export and import move the control contents to
' and from .abr files without touching the passed object, and window size handling runs under the
' key "RemoteData" on open and on close.
Option Compare Text

Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports elteTra
Imports elteTra.ModulSystem
Imports elteTra.ModulDatentypenSystem
Imports elteTra.ModulMeldung
Imports elteTra.ModulDialoge
Imports elteTra.ModulDatenordnerPfad
Imports dalteVio.ModulWindow

''' <summary>
''' Interaction logic for FormularRemoteDaten.xaml
''' </summary>
Public Class FormularRemoteDaten

    ''' <summary>
    ''' The caller's object: it is filled into the controls at construction and overwritten by
    ''' anmelden only after validation succeeds.
    ''' </summary>
    Dim actDatenordner As ClassDatenOrdnerPfad
    ''' <summary>
    ''' Rückgabeergebnis bei True
    ''' </summary>
    Public actErg As Boolean = False

    Public Sub New(datenordner As ClassDatenOrdnerPfad)

        Try

            ' Dieser Aufruf ist erforderlich für den Windows Form-Designer.
            InitializeComponent()

            checkWindowSize(Me,
                            "RemoteData",
                            True,
                            False,
                            0)

            actDatenordner = datenordner

            ' Read with a default of False; it decides below whether stored passwords are put into
            ' the password boxes.
            optionVollversionSavePasswords.IsChecked = CBool(actOptionsAllgemein.getOption("System",
                                                                                            "SaveRemotePasswords",
                                                                                            ModulDatentypen.dbFeldTyp.typJaNein,
                                                                                            False))

            ' Must run before the focus logic below, because it selects the tab that logic checks.
            showDatenOrdnerPfad(actDatenordner,
                                optionVollversionSavePasswords.IsChecked.Value)

            If hauptTabControl.SelectedItem Is tabVollversion Then
                If txtVollversionIPAdresse.Text = "0.0.0.0" Then
                    txtInfo.SelectAll()
                    txtInfo.Focus()
                Else
                    If txtVollversionWindowsKennwort.Password = "" Then
                        txtVollversionWindowsKennwort.Focus()
                    End If
                End If
            Else
                If txtDemoMailadresse.Text = "" Then
                    txtDemoMailadresse.Focus()
                End If
            End If

        Catch ex As Exception
            showError(ex, 0, "")
        End Try

    End Sub

    Private Sub FormularRemoteDaten_Closed(sender As Object,
                                     e As EventArgs) Handles Me.Closed
        Try

            ' Same key as in the constructor, called here with the flag False.
            checkWindowSize(Me,
                            "RemoteData",
                            False,
                            False,
                            0)

        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    Private Sub btnOk_Click() Handles btnOk.Click
        Try

            anmelden()

        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub
    Private Sub btnAbbruch_Click() Handles btnAbbruch.Click
        Try

            Me.Close()

        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub
    Private Sub btnHilfe_Click() Handles btnHilfe.Click
        Try

            openHelp("aBServer_Manual_German.pdf",
                     "remoteDatenordner")

        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

#Region "Passworteingabe"
    ''' <summary>
    ''' Handled at window level, so Enter submits from any control and Escape closes from any
    ''' control; Escape leaves actErg False.
    ''' </summary>
    Private Sub FormularPasswort_PreviewKeyDown(sender As Object,
                                                e As System.Windows.Input.KeyEventArgs) Handles Me.PreviewKeyDown
        Try

            Select Case e.Key
                Case Key.Enter, Key.Return
                    anmelden()
                Case Key.Escape
                    Me.Close()
            End Select

        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    Private Sub anmelden()
        Try

            If hauptTabControl.SelectedItem Is tabVollversion Then
                ' The non-short-circuit Or evaluates every field. The domain and info fields are
                ' not required, and a port text that CIntX turns into 0 counts as missing, so
                ' "abc" or "0" fails just like an empty address.
                If txtVollversionIPAdresse.Text = "" Or
                    CIntX(txtVollversionPort.Text) = 0 Or
                    txtVollversionModulKennwort.Password = "" Or
                    txtVollversionWindowsBenutzer.Text = "" Or
                    txtVollversionWindowsKennwort.Password = "" Or
                    txtVollversionDatenpfad.Text = "" Then
                    aBMsgBox("Die Angaben sind unvollständig", "", "", "", False, MessageBoxImage.None, False)
                    Exit Sub
                End If
            Else
                If txtDemoMailadresse.Text = "" Then
                    aBMsgBox("Bitte E-Mail-Adresse angeben", "", "", "", False, MessageBoxImage.None, False)
                    Exit Sub
                End If
            End If

            ' Reached only after validation, so a rejected entry leaves the caller's object
            ' unchanged.
            getDatenOrdnerPfad(actDatenordner)

            ' The checkbox state is stored whether or not passwords were filled in, so it applies
            ' the next time the dialog opens.
            actOptionsAllgemein.setOption("System",
                                          "SaveRemotePasswords",
                                          ModulDatentypen.dbFeldTyp.typJaNein,
                                          optionVollversionSavePasswords.IsChecked)

            actErg = True

            Me.Close()

        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    ''' <summary>
    ''' Fills the given object from the controls. Info is copied for both tabs; in the demo branch
    ''' the full-version fields of the object are not cleared and keep their earlier values.
    ''' Passwords are always copied, independent of the save option.
    ''' </summary>
    Private Sub getDatenOrdnerPfad(datenordnerPfad As ClassDatenOrdnerPfad)
        Try

            datenordnerPfad.actInfo = txtInfo.Text

            If hauptTabControl.SelectedItem Is tabVollversion Then
                datenordnerPfad.actTyp = ModulDatenordnerPfad.typDatenordnerpfad.vollversionRemote

                datenordnerPfad.actPfad = txtVollversionDatenpfad.Text
                datenordnerPfad.actServerAddress = txtVollversionIPAdresse.Text
                datenordnerPfad.actServerPort = CIntX(txtVollversionPort.Text)
                datenordnerPfad.actWindowsBenutzer = txtVollversionWindowsBenutzer.Text
                datenordnerPfad.actWindowsDomäne = txtVollversionWindowsDomäne.Text
                datenordnerPfad.actModulKennwort = txtVollversionModulKennwort.Password
                datenordnerPfad.actWindowsKennwort = txtVollversionWindowsKennwort.Password

            Else
                datenordnerPfad.actTyp = ModulDatenordnerPfad.typDatenordnerpfad.demoRemote

                ' The demo path is derived from the mail address rather than entered.
                datenordnerPfad.actPfad = getDemoDatenordnerPfad(txtDemoMailadresse.Text)
                datenordnerPfad.actDemoMailadresse = txtDemoMailadresse.Text

            End If

        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    ''' <summary>
    ''' Fills the controls from the object. When flagPasswords is False the password boxes are not
    ''' written and keep what they hold, which is empty when called from the constructor.
    ''' </summary>
    Private Sub showDatenOrdnerPfad(datenordnerPfad As ClassDatenOrdnerPfad,
                                    flagPasswords As Boolean)
        Try

            txtInfo.Text = datenordnerPfad.actInfo
            txtVollversionIPAdresse.Text = datenordnerPfad.actServerAddress
            ' nzStr turns the numeric port into text for the box.
            txtVollversionPort.Text = nzStr(datenordnerPfad.actServerPort)
            txtVollversionWindowsBenutzer.Text = datenordnerPfad.actWindowsBenutzer
            txtVollversionWindowsDomäne.Text = datenordnerPfad.actWindowsDomäne
            txtVollversionDatenpfad.Text = datenordnerPfad.actPfad
            If flagPasswords Then
                txtVollversionWindowsKennwort.Password = datenordnerPfad.actWindowsKennwort
                txtVollversionModulKennwort.Password = datenordnerPfad.actModulKennwort
            End If
            txtDemoMailadresse.Text = datenordnerPfad.actDemoMailadresse

            ' Any type other than vollversionRemote opens the demo tab.
            If datenordnerPfad.actTyp = ModulDatenordnerPfad.typDatenordnerpfad.vollversionRemote Then
                hauptTabControl.SelectedItem = tabVollversion
            Else
                hauptTabControl.SelectedItem = tabDemo
            End If

        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub
#End Region

    ''' <summary>
    ''' One handler for both text and password boxes, so tabbing or clicking into a field selects
    ''' its whole content and typing replaces it.
    ''' </summary>
    Private Sub ctl_GotKeyboardFocus(sender As Object,
                                     e As System.Windows.RoutedEventArgs) Handles txtInfo.GotFocus, txtVollversionModulKennwort.GotFocus, txtVollversionPort.GotFocus, txtVollversionIPAdresse.GotFocus, txtVollversionWindowsKennwort.GotFocus, txtVollversionWindowsBenutzer.GotFocus, txtVollversionWindowsDomäne.GotFocus, txtDemoMailadresse.GotFocus
        Try

            ' Only an exact TextBox type takes the first branch; every other sender is cast to
            ' PasswordBox.
            If sender.GetType Is GetType(TextBox) Then
                CType(sender, TextBox).SelectAll()
            Else
                CType(sender, PasswordBox).SelectAll()
            End If

        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    Private Sub btnExport_Click(sender As Object,
                                e As RoutedEventArgs) Handles btnExport.Click
        Dim filterStr As String
        Dim pfad As String

        ' A fresh object, so exporting never changes actDatenordner or actErg.
        Dim datenordnerPfad As New ClassDatenOrdnerPfad

        Try

            ' Exports the current control contents, including both passwords even when the save
            ' option is off.
            getDatenOrdnerPfad(datenordnerPfad)

            filterStr = "Zugangsdaten|*.abr"

            pfad = DateiAuswahl(flagSave:=True,
                                title:="Zugangsdaten exportieren als",
                                verzeichnis:="",
                                dateiName:="*.abr",
                                DialogFilter:=filterStr,
                                filterIndex:=0)

            ' An empty path from the dialog ends without writing a file.
            If pfad = "" Then
                Exit Sub
            End If

            datenordnerPfad.saveDatenordnerPfad(datei:=pfad)

        Catch ex As Exception
            showError(ex:=ex)
        End Try
    End Sub
    Private Sub btnImport_Click(sender As Object,
                                e As RoutedEventArgs) Handles btnImport.Click
        Dim filterStr As String
        Dim pfad As String

        Try

            filterStr = "Zugangsdaten|*.abr"

            pfad = DateiAuswahl(flagSave:=False,
                                title:="Zugangsdaten laden",
                                verzeichnis:="",
                                dateiName:="*.abr",
                                DialogFilter:=filterStr,
                                filterIndex:=0)

            If pfad = "" Then
                Exit Sub
            End If

            ' Nothing from loadDatenordnerPfad leaves the controls as they were.
            Dim datenordnerPfad As ClassDatenOrdnerPfad = loadDatenordnerPfad(pfad)
            If datenordnerPfad Is Nothing Then
                Exit Sub
            End If

            ' Imported passwords are always shown; only the controls change, and the caller's
            ' object is updated only if the user then confirms with OK.
            showDatenOrdnerPfad(datenordnerPfad,
                                flagPasswords:=True)

        Catch ex As Exception
            showError(ex:=ex)
        End Try
    End Sub
End Class
