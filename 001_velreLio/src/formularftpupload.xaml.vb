' Lets the user pick one archive, by file dialog or by dragging it onto the window, and upload it
' over FTP into a folder named after the customer number. The constructor stores the customer
' number and the file filter. enableMenu keeps the upload button disabled until the customer
' number, the file and the upload ID are all filled in, and the dialog, password and drop handlers
' call it after each change. The upload checks the file, its extension and the upload ID, sends
' the archive, and then sends a timestamp marker file to the same folder. Option Compare Text
' makes every string comparison here ignore case.
Option Compare Text

Imports System.Windows
Imports dalteVio
Imports elteTra

Public Class FormularFtpUpload
    Dim actHilfeDatei As String
    Dim actDateiFilter As String

    Sub New(ByVal knr As String, ByVal hilfeDatei As String, Optional ByVal dateiFilter As String = "")
        Try
            ' Dieser Aufruf ist für den Designer erforderlich.
            InitializeComponent()
            ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
            checkWindowSize(Me, "FTP-Upload", True)

            actHilfeDatei = hilfeDatei

            ' An empty filter argument falls back to a filter for zip, rar and 7z, the same
            ' extensions btnUpload_Click accepts.
            If dateiFilter = "" Then
                actDateiFilter = "Komprimierte Dateien (*.zip,*.rar,*.7z)|*.zip;*.rar;*.7z|ZIP-Dateien (*.zip)|*.zip|RAR-Dateien (*.rar)|*.rar|7-ZIP-Dateien (*.7z)|*.7z"
            Else
                actDateiFilter = dateiFilter
            End If

            txtKNR.Text = knr

            enableMenu()
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    Private Sub FormularFtpUpload_Closed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Closed
        Try
            checkWindowSize(Me, "FTP-Upload", False)
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    Private Sub btnDatei_Click(sender As Object, e As RoutedEventArgs) Handles btnDatei.Click
        Try
            ' An empty result leaves the current selection and button state unchanged.
            Dim actDatei As String = DateiAuswahl(False, "Upload-Datei auswählen", "", "", actDateiFilter)

            If actDatei = "" Then
                Exit Sub
            End If

            txtDatei.Text = actDatei

            enableMenu()
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    Private Sub btnUpload_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnUpload.Click
        Dim actSubFtp As String
        Dim actFortschritt As ClassFortschritt = Nothing
        Dim ftpServer As String
        Dim ftpUser As String
        Dim ftpPassword As String
        Dim ftpFolder As String = ""

        Try
            ' The path can also come from typing or drag-and-drop, so it is checked again here
            ' before anything is sent.
            If Not existDatei(txtDatei.Text) Then
                Exit Sub
            End If

            Dim exten As String = getExtension(txtDatei.Text)

            ' Because comparison ignores case, a file such as "Backup.ZIP" passes this check.
            If Not (exten = "zip" OrElse exten = "rar" OrElse exten = "7z") Then
                aBMsgBox("Es dürfen nur ZIP-, RAR- und 7-ZIP-Dateien auf den Server hochgeladen werden!")

                Exit Sub
            End If

            Dim dPassword As String = txtPassword.Password
            ' Two upload IDs are accepted: the adjusted fixed password, or the one
            ' getTagesKennwort derives from today's date.
            If dPassword <> kennwortAnpassen("{database-password}") AndAlso dPassword <> getTagesKennwort(Today()) Then
                aBMsgBox("Die Upload-ID ist ungültig!")

                Exit Sub
            End If

            ' A customer number of "" or "0" uploads into "Demo", and "12345" uploads into
            ' "12345", since ftpFolder is empty.
            If txtKNR.Text = "" Or txtKNR.Text = "0" Then
                actSubFtp = "Demo"
            Else
                actSubFtp = txtKNR.Text
            End If

            ' The progress object is created only after all checks pass. The Finally block hands
            ' stopFortschritt this object, or Nothing if the handler left earlier.
            actFortschritt = New ClassFortschrittEx(actStatuszeile, actProgBar, Me)

            ftpServer = "upload-server.example"
            ftpUser = "support"
            ftpPassword = kennwortAnpassen("{ftp-password}")

            ftpFolder = ""

            ' If the archive upload fails, the marker file is never written or sent.
            If Not ftpUpload(txtDatei.Text, ftpFolder & actSubFtp, ftpServer, ftpUser, ftpPassword, actFortschritt) Then Exit Sub

            ' The marker holds the current time and is uploaded after the archive, so it arrives
            ' in the folder only once the archive has gone through.
            Dim actInfoFile As String = getTempOrdner() & "\" & "fertig.txt"

            saveText(actInfoFile, Now.ToString)

            ftpUpload(actInfoFile, ftpFolder & actSubFtp, ftpServer, ftpUser, ftpPassword, actFortschritt)

            deleteFile(actInfoFile)

            aBMsgBox("Upload der Datei erfolgreich.")
        Catch ex As Exception
            showError(ex)
            Exit Sub
        Finally
            stopFortschritt(actFortschritt)
        End Try
    End Sub

    Private Sub btnExit_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnExit.Click
        Try
            Close()
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    Private Sub enableMenu()
        Try
            ' This only requires a non-empty upload ID; whether the ID is valid is checked when
            ' the button is clicked.
            btnUpload.IsEnabled = txtKNR.Text <> "" And txtDatei.Text <> "" And txtPassword.Password <> ""
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The button state is re-evaluated after each key release, so it follows the upload ID as it
    ''' is typed.
    ''' </summary>
    Private Sub txtPassword_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles txtPassword.KeyUp
        Try
            enableMenu()
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    Private Sub FormularFtpUpload_PreviewDragOver(sender As Object, e As DragEventArgs) Handles Me.PreviewDragOver
        Try
            ' The effect starts at None, so copying is offered only for exactly one dragged .zip
            ' file. Rar and 7z files are not offered here.
            e.Effects = DragDropEffects.None

            If e.Data.GetDataPresent(DataFormats.FileDrop) Then
                Dim actDateien As String() = CType(e.Data.GetData(DataFormats.FileDrop), String())

                If actDateien.Count <> 1 Then
                    Exit Sub
                End If

                If getExtension(nzStr(actDateien(0))) = "zip" Then
                    e.Effects = System.Windows.DragDropEffects.Copy
                End If
            End If

            ' Marking the event handled stops it from routing further, so the effect chosen here
            ' is the one reported.
            e.Handled = True
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    Private Sub FormularFtpUpload_Drop(sender As Object, e As DragEventArgs) Handles Me.PreviewDrop
        Try
            ' A drop is ignored when the source does not allow copying.
            If (e.AllowedEffects And DragDropEffects.Copy) <> DragDropEffects.Copy Then
                Exit Sub
            End If

            If e.Data.GetDataPresent(DataFormats.FileDrop) Then
                Dim actDateien As String() = CType(e.Data.GetData(DataFormats.FileDrop), String())

                If actDateien.Count <> 1 Then
                    Exit Sub
                End If

                ' The dropped path is taken without an extension check; btnUpload_Click performs
                ' that check.
                txtDatei.Text = nzStr(actDateien(0))

                enableMenu()
            End If

            e.Handled = True
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub
End Class
