' Collects the license choice for an installation. The choices are a demo of a product taken from
' the setup database, an original license given by customer and serial number, or an original
' license given as a license file. The constructor fills the product list and preselects the mode
' and fields from its arguments. The radio and option handlers keep the panels in step through
' enableMenu, and btnNext checks the input for the chosen mode and passes it to
' ModulMain.downloadLizenz. The caller reads the result from actLizenz after the window closes,
' and Option Compare Text makes the string comparisons here ignore case.
Option Compare Text

Imports System.Windows
Imports System.Windows.Controls

Imports System.Net
Imports System.ServiceModel

Imports elteTra
Imports dalteVio

''' <summary>
''' Lizenzinformation eingeben
''' </summary>
Public Class FormularLizenz

    ''' <summary>
    ''' Result of the dialog; only btnNext sets it, so it stays Nothing after Cancel or when
    ''' downloadLizenz returns Nothing.
    ''' </summary>
    Public actLizenz As ClassLizenz = Nothing

    ''' <summary>
    ''' Source folder of the installation; it decides whether the download is an internet download
    ''' and is the base of the contract path.
    ''' </summary>
    Private actSourceOrdner As String
    Private actProxy As IWebProxy
    Private actSetupDatabase As ClassDatenbank
    ''' <summary>
    ''' Online-demo choice passed in by the caller; radioDemo_Checked resets the option buttons to
    ''' this value, and nothing in this class changes it afterwards.
    ''' </summary>
    Private actOnlineDemo As Boolean

    Public Sub New(proxy As IWebProxy, sourceOrdner As String, setupDatabase As ClassDatenbank, _
                   internetOriginalKundennummer As String, internetOriginalSeriennummer As String, cdOriginalLizenzDatei As String, demoIDApplikation As String, isInternetLizenz As Boolean, demoMailAdresse As String, onlineDemo As Boolean)
        Try


            ' Dieser Aufruf ist für Designer erforderlich.
            InitializeComponent()


            ' Fenstergröße
            ModulWindow.checkWindowSize(Me, "LicenceInformation", True, True, 0)

            actProxy = proxy
            actSetupDatabase = setupDatabase
            actSourceOrdner = sourceOrdner
            actOnlineDemo = onlineDemo

            Dim listDemoProdukte As New ClassListeSource(True)

            Dim idApplikation As String
            Dim produktName As String
            Dim recordList As ClassDbRecordList
            ' Only applications with a demo licence file are offered, sorted by name; each entry
            ' shows the name as "info" and carries the ID as "wert", matching the paths set on the
            ' combobox below.
            recordList = actSetupDatabase.loadRecords("applications", "not demo_licence_file is null", "ID, name", "name", 0)
            If recordList IsNot Nothing Then
                For Each actRecord As ClassDbRecord In recordList
                    idApplikation = nzStr(actRecord.getValue("ID", True))
                    produktName = nzStr(actRecord.getValue("name", True))
                    Dim produktEintrag As New ClassListeEintrag(produktName, idApplikation, False)
                    listDemoProdukte.addEintrag(produktEintrag, False)
                Next actRecord
            End If
            comboboxProdukt.DisplayMemberPath = "info"
            comboboxProdukt.SelectedValuePath = "wert"
            comboboxProdukt.ItemsSource = listDemoProdukte
            ' Preselects the product whose ID equals demoIDApplikation; if no entry matches, the
            ' combobox has no selection and btnNext asks for a product.
            comboboxProdukt.SelectedValue = demoIDApplikation

            ' MailAdresse
            txtDemoMailadresse.Text = demoMailAdresse

            ' An empty customer number selects demo mode, any other value original mode; setting
            ' IsChecked raises the Checked handlers, which set the option buttons and enable the
            ' matching panel.
            If internetOriginalKundennummer = "" Then
                radioDemo.IsChecked = True
            Else
                radioOriginal.IsChecked = True
            End If

            ' btnNext tests the visibility of txtKundennummer to choose between number entry and
            ' license file, so the Visibility settings made here also steer the later checks.
            If isInternetLizenz Then
                txtKundennummer.Text = internetOriginalKundennummer
                txtSeriennummer.Text = internetOriginalSeriennummer

                txtLizenzdatei.Visibility = System.Windows.Visibility.Hidden
                btnLizenzdatei.Visibility = System.Windows.Visibility.Hidden
            Else
                txtKundennummer.Visibility = System.Windows.Visibility.Hidden
                txtSeriennummer.Visibility = System.Windows.Visibility.Hidden

                txtLizenzdatei.Text = cdOriginalLizenzDatei
                ' A given license file overrides the demo mode chosen above, so a CD license with
                ' an empty customer number still opens in original mode.
                If cdOriginalLizenzDatei <> "" Then radioOriginal.IsChecked = True

                lblKundennummer.Content = "Lizenzdatei"
                lblSeriennummer.Visibility = System.Windows.Visibility.Hidden
            End If


        Catch ex As System.Exception
            showError(ex, 0, "")
        End Try

    End Sub


    Private Sub FormularLizenz_Closed(sender As Object, e As System.EventArgs) Handles Me.Closed
        Try

            ' Fenstergröße
            ModulWindow.checkWindowSize(Me, "LicenceInformation", False, True, 0)

        Catch ex As System.Exception
            showError(ex, 0, "")
        End Try
    End Sub

    Private Sub btnNext_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnNext.Click
        Dim demoIDApplikation As String = ""
        Dim demoMail As String = ""
        ' This local hides the field of the same name, so the demo choice made here never changes
        ' the constructor value that radioDemo_Checked uses.
        Dim actOnlineDemo As Boolean
        Dim demoKundennummer As String = ""
        Dim demoSeriennummer As String = ""
        Dim demoLizenzDatei As String = ""
        Dim internetDownload As Boolean

        Dim actFortschritt As ClassFortschritt = Nothing
        Try
            ' Each branch fills the arguments for downloadLizenz; any failed check shows a message
            ' and leaves without a download, and actLizenz keeps its value.
            If radioDemo.IsChecked.Value Then
                If comboboxProdukt.SelectedValue Is Nothing Then
                    aBMsgBox("Produkt noch auswählen", "", "", "", False, MessageBoxImage.None, False)
                    Exit Sub
                End If
                ' The address is only checked while the field is enabled, that is for an internet
                ' source or an online demo; the check needs only an "@", so "a@b" passes and "ab"
                ' is rejected.
                If txtDemoMailadresse.IsEnabled Then
                    demoMail = txtDemoMailadresse.Text
                    If demoMail = "" Or Not demoMail.Contains("@") Then
                        aBMsgBox("Bitte geben Sie zur Installation der Demo-Version eine korrekte E-Mail Adresse an!", "", "", "", False, MessageBoxImage.None, False)
                        Exit Sub
                    End If
                End If

                demoIDApplikation = nzStr(comboboxProdukt.SelectedValue)
                actOnlineDemo = optionOnlineDemo.IsChecked.Value
                demoKundennummer = ""
                demoSeriennummer = ""
                demoLizenzDatei = ""
                ' An internet source always downloads; a local source downloads only for an online
                ' demo, so a local source with the offline demo gives False.
                If isInternetDownload(actSourceOrdner) Then
                    internetDownload = True
                Else
                    internetDownload = actOnlineDemo
                End If
            Else
                demoIDApplikation = ""
                actOnlineDemo = False
                ' The visibility set in the constructor tells the internet license (numbers) apart
                ' from the license-file case.
                If txtKundennummer.Visibility = System.Windows.Visibility.Visible Then
                    demoKundennummer = txtKundennummer.Text
                    demoSeriennummer = txtSeriennummer.Text
                    demoLizenzDatei = ""
                    If demoKundennummer = "" Or demoSeriennummer = "" Then
                        aBMsgBox("Kunden- und Seriennummer angeben", "", "", "", False, MessageBoxImage.None, False)
                        Exit Sub
                    End If
                    internetDownload = True
                Else
                    demoKundennummer = ""
                    demoSeriennummer = ""
                    demoLizenzDatei = txtLizenzdatei.Text
                    If demoLizenzDatei = "" Then
                        aBMsgBox("Lizenz-Datei auswählen", "", "", "", False, MessageBoxImage.None, False)
                        Exit Sub
                    End If
                    ' The file is checked here, so downloadLizenz is only reached with a path that
                    ' exists.
                    If Not existDatei(demoLizenzDatei) Then
                        aBMsgBox("Lizenz-Datei nicht gefunden", "", "", "", False, MessageBoxImage.None, False)
                        Exit Sub
                    End If
                    internetDownload = False
                End If
            End If
            ' Fortschrittsbalken einrichten
            actFortschritt = New ClassFortschrittEx(actStatusLabel, actProgressBar, Me, 0)

            actLizenz = ModulMain.downloadLizenz(actProxy, actSourceOrdner, demoIDApplikation, actOnlineDemo, actSetupDatabase, internetDownload, demoKundennummer, demoSeriennummer, demoLizenzDatei, actFortschritt)

            ' With no license the window stays open for another try; the Finally block still stops
            ' the progress bar.
            If actLizenz Is Nothing Then
                Exit Sub
            End If
            ' The mail address is stored only for a demo and may be empty when the mail field was
            ' disabled.
            If radioDemo.IsChecked.Value Then
                actLizenz.acteMail = demoMail
            End If

            ' Fortschrittsbalken stoppen
            stopFortschritt(actFortschritt)

            Me.Close()
        Catch ex As System.Exception
            showError(ex, 0, "")
        Finally
            ' Fortschrittsbalken stoppen
            stopFortschritt(actFortschritt)
        End Try
    End Sub

    Private Sub btnCancel_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnCancel.Click
        Try

            Me.Close()
        Catch ex As System.Exception
            showError(ex, 0, "")
        End Try
    End Sub

    Private Sub btnLizenzdatei_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnLizenzdatei.Click
        Try
            Dim lizenzDatei As String

            ' Choosing a file switches to original mode, so btnNext reads the file field instead
            ' of the demo settings.
            If Not radioOriginal.IsChecked Then
                radioOriginal.IsChecked = True
            End If

            ' Dialog zum eingegebenen Pfad öffnen
            lizenzDatei = DateiAuswahl(False, "Lizenzdatei auswählen", "", "*.liz", "Lizenz-Dateien|*.liz", 0, True, Nothing)
            ' An empty result leaves the field and the previous file unchanged.
            If lizenzDatei = "" Then
                Exit Sub
            End If

            ' einsetzen
            txtLizenzdatei.Text = lizenzDatei

        Catch ex As System.Exception
            showError(ex, 0, "")
        End Try
    End Sub


    Private Sub btnHelp_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnHelp.Click
        Try

            ' The help file is looked up in the installation folder under the name held in
            ' ModulMain.actHilfeDatei.
            openHelp(InstallPfad(True) & "\" & ModulMain.actHilfeDatei, "")
        Catch ex As System.Exception
            showError(ex, 0, "")
        End Try
    End Sub

    ''' <summary>
    ''' Recomputes the hint colour and the enabled states from the current radio and option buttons;
    ''' every Checked handler calls it, so the panels need no Unchecked handlers. The hint turns red
    ''' only while the online demo is chosen, and only the border of the checked mode accepts input.
    ''' </summary>
    Private Sub enableMenu()
        Try
            If optionOnlineDemo.IsChecked Then
                lblHinweisDemoDaten.Foreground = New System.Windows.Media.SolidColorBrush(System.Windows.Media.Color.FromRgb(175, 51, 61))
            Else
                lblHinweisDemoDaten.Foreground = System.Windows.SystemColors.InactiveCaptionTextBrush
            End If
            borderDemo.IsEnabled = radioDemo.IsChecked.Value
            borderOriginal.IsEnabled = radioOriginal.IsChecked.Value

            txtDemoMailadresse.IsEnabled = isInternetDownload(actSourceOrdner) Or optionOnlineDemo.IsChecked.Value

        Catch ex As System.Exception
            showError(ex, 0, "")
        End Try
    End Sub

    Private Sub radioDemo_Checked(sender As Object, e As System.Windows.RoutedEventArgs) Handles radioDemo.Checked
        Try
            ' Each time demo mode is chosen again, the options return to the caller's value, so an
            ' earlier change of option is discarded.
            optionOfflineDemo.IsChecked = Not actOnlineDemo
            optionOnlineDemo.IsChecked = actOnlineDemo
            enableMenu()
        Catch ex As System.Exception
            showError(ex, 0, "")
        End Try
    End Sub

    Private Sub radioOriginal_Checked(sender As Object, e As System.Windows.RoutedEventArgs) Handles radioOriginal.Checked
        Try
            ' Clearing both options in original mode keeps the hint grey and lets the mail field
            ' depend only on the source folder.
            optionOfflineDemo.IsChecked = False
            optionOnlineDemo.IsChecked = False
            enableMenu()
        Catch ex As System.Exception
            showError(ex, 0, "")
        End Try
    End Sub

    ''' <summary>
    ''' Handles both Checked and Unchecked, so Next is enabled only while the contract box is
    ''' ticked.
    ''' </summary>
    Private Sub checkBoxContract_UnChecked(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles checkBoxContract.Unchecked, checkBoxContract.Checked
        Try
            btnNext.IsEnabled = checkBoxContract.IsChecked.Value
        Catch ex As System.Exception
            showError(ex, 0, "")
        End Try
    End Sub

    Private Sub linkAGBs_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles linkAGBs.Click
        Try
            Dim lizenzVertrag As String
            ' The separator is taken from the source folder itself, so the contract path is built
            ' in the same form as that folder.
            Dim ordnerTrennzeichen = getOrdnerTrennzeichen(actSourceOrdner)

            lizenzVertrag = ModulSetup.loadLizenzvertrag(Nothing, actSourceOrdner & ordnerTrennzeichen & "ProgramZipFiles", Nothing)
            ' An empty text means no contract was loaded, so no window is opened.
            If lizenzVertrag = "" Then
                Exit Sub
            End If

            openForm(New FormularAGBs(lizenzVertrag), Me, True)
        Catch ex As System.Exception
            showError(ex, 0, "")
        End Try
    End Sub

    ''' <summary>
    ''' Both demo options share this handler, so either choice recomputes the hint colour and the
    ''' mail field.
    ''' </summary>
    Private Sub optionOfflineDemo_Checked(sender As Object, e As System.Windows.RoutedEventArgs) Handles optionOfflineDemo.Checked, optionOnlineDemo.Checked
        Try

            enableMenu()
        Catch ex As System.Exception
            showError(ex, 0, "")
        End Try
    End Sub

End Class
