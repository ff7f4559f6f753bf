Option Compare Text

Imports dalteVio.ModulWindow
Imports elteTra

''' <summary>
''' Interaktionslogik für FormularKontaktdaten.xaml
''' </summary>
Public Class FormularKontaktdaten

    ''' <summary>
    ''' Serves as the dialog's result. Closing the dialog without OK sets it to Nothing, which tells the
    ''' caller to discard the record; after OK it holds the filled-in record.
    ''' </summary>
    Public actRecord As ClassDbRecord = Nothing

    Private okBestaetigt As Boolean = False

    Public Sub New(record As ClassDbRecord)

        Try

            ' Dieser Aufruf ist für den Designer erforderlich.
            InitializeComponent()

            '--- Position und Größe des Fensters prüfen / evtl. ändern
            checkWindowSize(Me, "SetupKontaktdaten", True, True, 0)

            ' Der record wird zugewiesen
            actRecord = record

            'Fenster mit Daten füllen, sofern existent
            initFelder()

        Catch ex As Exception
            ' Errors are shown, not rethrown, so the dialog may still open with some fields
            ' unfilled.
            showError(ex, 0, "")
        End Try
    End Sub

    Private Sub FormularKontaktdaten_Closed(sender As Object, e As EventArgs) Handles Me.Closed
        Try

            ' Abbruchkennzeichen, wenn das Fenster ohne OK geschlossen wurde
            If Not okBestaetigt Then actRecord = Nothing

            ' Must use the same key as the call in the constructor.
            checkWindowSize(Me, "SetupKontaktdaten", False, True, 0)

        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    Private Sub btnAbbruch_Click(sender As Object, e As Windows.RoutedEventArgs) Handles btnAbbruch.Click
        Try

            ' Abbruchkennzeichen
            actRecord = Nothing

            Me.Close()
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    Private Sub btnOK_Click(sender As Object, e As Windows.RoutedEventArgs) Handles btnOK.Click
        Try
            ' Der Record actRecord wird mit den entsprechenden Felder der Form vom Typ Kontaktdaten gefüllt
            Dim strName = Trim(txtName.Text)
            Dim strAnrede = Trim(comboboxAnrede.Text)
            Dim strStraße = Trim(txtStraße.Text)
            Dim strPLZ = Trim(txtPLZ.Text)
            Dim strOrt = Trim(txtOrt.Text)
            Dim strTelefon = Trim(txtTelefon.Text)
            Dim strEMail = Trim(txtEMail.Text)
            Dim strAufmerksamDurch = Trim(comboboxAufmerksamDurch.Text)

            ' Wenn ein Pflichtfeld leer ist -> Meldung
            If (strAnrede = "" Or strName = "" Or strStraße = "" Or strPLZ = "" Or strOrt = "" Or strTelefon = "" Or strEMail = "" Or strAufmerksamDurch = "") Then
                aBMsgBox("Bitte füllen Sie alle Pflichtfelder aus!", "", "", "", False, Windows.MessageBoxImage.None, False)
                ' Leaves the dialog open with the entered data intact.
                Return
            End If

            ' The e-mail doubles as the record ID, so editing the e-mail here also changes the ID.
            actRecord.setValue("ID", strEMail, True)  ' Die ID soll die EMail sein!
            actRecord.setValue("Kundennummer", Trim(txtKundennummer.Text), True)
            actRecord.setValue("Anrede", strAnrede, True)

            actRecord.setValue("Name", strName, True)
            actRecord.setValue("Vorname", Trim(txtVorname.Text), True)
            actRecord.setValue("Ansprechpartner", Trim(txtAnsprechpartner.Text), True)
            actRecord.setValue("Straße", strStraße, True)
            actRecord.setValue("PLZ", strPLZ, True)
            actRecord.setValue("Ort", strOrt, True)
            actRecord.setValue("Telefon", strTelefon, True)
            actRecord.setValue("EMail", strEMail, True)

            actRecord.setValue("Nachricht", Trim(txtNachricht.Text), True)
            actRecord.setValue("MVP", Trim(txtMVP.Text), True)
            actRecord.setValue("AufmerksamDurch", strAufmerksamDurch, True)

            actRecord.setValue("ZusatzAngaben", Trim(txtZusätzlicheAngaben.Text), True)
            ' IsChecked is a nullable Boolean. The checkbox is not three-state, so this is True or
            ' False.
            actRecord.setValue("Newsletter", checkboxNewsletter.IsChecked, True)

            okBestaetigt = True
            Me.Close()

        Catch ex As Exception
            showError(ex, 0, "")
            Return
        End Try
    End Sub

    ' initialisiert die Felder nach aktuellem Dokument
    Private Sub initFelder()
        Try
            ' Fields are filled in this order. An exception stops the remaining fields from being
            ' filled.
            txtKundennummer.Text = nzStr(actRecord.getValue("Kundennummer", True))
            comboboxAnrede.Text = nzStr(actRecord.getValue("Anrede", True))
            txtName.Text = nzStr(actRecord.getValue("Name", True))
            txtVorname.Text = nzStr(actRecord.getValue("Vorname", True))
            txtAnsprechpartner.Text = nzStr(actRecord.getValue("Ansprechpartner", True))
            txtStraße.Text = nzStr(actRecord.getValue("Straße", True))
            txtPLZ.Text = nzStr(actRecord.getValue("PLZ", True))
            txtOrt.Text = nzStr(actRecord.getValue("Ort", True))
            txtTelefon.Text = nzStr(actRecord.getValue("Telefon", True))
            txtEMail.Text = nzStr(actRecord.getValue("EMail", True))
            txtNachricht.Text = nzStr(actRecord.getValue("Nachricht", True))
            txtMVP.Text = nzStr(actRecord.getValue("MVP", True))

            comboboxAufmerksamDurch.Text = nzStr(actRecord.getValue("AufmerksamDurch", True))
            txtZusätzlicheAngaben.Text = nzStr(actRecord.getValue("ZusatzAngaben", True))
            checkboxNewsletter.IsChecked = CBool(actRecord.getValue("Newsletter", True))

        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

End Class
