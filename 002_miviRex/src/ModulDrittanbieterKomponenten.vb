Imports System.Net
Imports System.Windows
Imports elteTra

''' <summary>
''' Each third-party component is either downloaded into the temporary setup folder or taken from
''' the "Drittanbieter-Komponenten" subfolder of the source, depending on
''' isInternetDownload(sourceOrdner). Download failures show a message and return False. Installers
''' are started as processes and awaited before returning.
''' </summary>
Public Module ModulDrittanbieterKomponenten
    ''' <summary>
    ''' Returns True once Setup.exe has exited, whatever its exit code; only a failed folder
    ''' creation, download or start, or an exception, gives False.
    ''' </summary>
    Public Function installAdobeReader(proxy As WebProxy, sourceOrdner As String, fortschritt As ClassFortschritt) As Boolean
        Dim downloadOrdner As String = "", dateiPath As String
        Dim result As Boolean

        result = False
        Try
            If isInternetDownload(sourceOrdner) Then
                fortschritt.update(0, "Die Installations-Datei wird aus dem Internet geladen ...", 0)

                ' Unlike the b-tix files, this component gets its own subfolder under the
                ' temporary setup folder.
                downloadOrdner = getTempSetupOrdner() + "\Adobe Reader"
                ' A failed folder creation ends the run with False and no message.
                If Not createOrdner(downloadOrdner, True) Then Exit Try

                dateiPath = downloadOrdner + "\AdbeRdr11000_mui_Std.zip"
                ' An archive already in the folder is reused, so repeated runs skip the download.
                If Not existDatei(dateiPath) Then
                    If Not downloadFile("https://ardownload.adobe.com/pub/adobe/reader/win/11.x/11.0.00/misc", proxy, _
                                        "AdbeRdr11000_mui_Std.zip", downloadOrdner, fortschritt, 0, True, True, False, True) Then
                        aBMsgBox("Der Download der Adobe Reader Installations-Datei konnte nicht erfolgreich beendet werden. Bitte starten Sie den Vorgang erneut.", "", "", "", False, MessageBoxImage.None, False)
                        Exit Try
                    End If
                End If
                ' Unpacking happens on every run, even with a cached archive, and Setup.exe must
                ' sit at the archive's root, because it is started from downloadOrdner directly.
                unzipAll(dateiPath, downloadOrdner, "", True)
            Else
                ' From a local source nothing is unpacked; Setup.exe is expected ready in this
                ' folder.
                downloadOrdner = sourceOrdner + "\Drittanbieter-Komponenten\Adobe Reader"
            End If

            fortschritt.update(0D, "Installation des Adobe Reader wird durchgeführt (dies kann einige Minuten dauern) ...", 0)
            ' Prozeß starten und beenden abwarten
            Using adobeSetupProcess As Process = Process.Start(downloadOrdner + "\Setup.exe")
                adobeSetupProcess.WaitForExit()
            End Using

            result = True
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Gets the help PDF and opens it with its associated program. When the file could not be got,
    ''' nothing is opened; the getter has already shown any download message.
    ''' </summary>
    Public Sub biproClientInstallationshilfeÖffnen(proxy As IWebProxy, sourceOrdner As String, fortschritt As ClassFortschritt)
        Dim dateiName As String = "", ordnerName As String = ""

        Try
            If Not getBiproClientInstallationshilfeDatei(proxy, sourceOrdner, ordnerName, dateiName, fortschritt) Then Exit Try
            openDokumentShell(ordnerName + "\" + dateiName, AppWinStyle.NormalFocus, "")
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    ''' <summary>
    ''' Returns the folder and file name via ByRef. The file name is set before any download, so
    ''' callers get it even on failure. The internet case saves straight into the temporary setup
    ''' folder and downloads again on each call, with no check for an existing copy.
    ''' </summary>
    Private Function getBiproClientInstallationshilfeDatei(proxy As IWebProxy, sourceOrdner As String, ByRef ordner As String, ByRef hilfeDatei As String, fortschritt As ClassFortschritt) As Boolean
        Dim result As Boolean = False

        Try
            hilfeDatei = "Installation_b-tix_Client.pdf"
            If isInternetDownload(sourceOrdner) Then
                fortschritt.update(0, "Die Hilfe-Datei wird aus dem Internet geladen ...", 0)

                ordner = getTempSetupOrdner()
                ' The help file comes from the same download location as the b-tix installer.
                If Not downloadFile("http://downloads.example/download/b-tix", proxy, hilfeDatei, ordner, fortschritt, 0, True, True, False, True) Then
                    aBMsgBox("Der Download der Hilfe-Datei konnte nicht erfolgreich beendet werden. Bitte starten Sie den Vorgang erneut.", "", "", "", False, MessageBoxImage.None, False)
                    Exit Try
                End If
            Else
                ordner = sourceOrdner + "\Drittanbieter-Komponenten\b-tix Client"
            End If

            result = True
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Unlike installAdobeReader, success depends on the installer's result: it must exit with code
    ''' 0.
    ''' </summary>
    Public Function installBiproClient(proxy As IWebProxy, sourceOrdner As String, fortschritt As ClassFortschritt) As Boolean
        Dim biproClientInstallDatei As String = "", ordnerName As String = ""
        Dim setupProcess As Process
        Dim result As Boolean

        result = False
        Try
            If Not getBiproClientInstallDatei(proxy, sourceOrdner, ordnerName, biproClientInstallDatei, fortschritt) Then Exit Try

            fortschritt.update(0D, "Installation des b-tix Client wird durchgeführt (dies kann einige Minuten dauern) ...", 0)
            setupProcess = Process.Start(ordnerName + "\" + biproClientInstallDatei)
            setupProcess.WaitForExit()
            ' Exit code 0 gives True; any other code gives False with no message to the user.
            result = setupProcess.ExitCode = 0

        Catch ex As Exception
            showError(ex, 0, "")
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Works like getBiproClientInstallationshilfeDatei but for the installer: a fresh download
    ''' into the temporary setup folder, or the local b-tix Client folder.
    ''' </summary>
    Private Function getBiproClientInstallDatei(proxy As IWebProxy, sourceOrdner As String, ByRef ordner As String, ByRef biproClientInstallDatei As String, fortschritt As ClassFortschritt) As Boolean
        Dim result As Boolean = False

        Try
            biproClientInstallDatei = "Setup-btix-client.exe"
            If isInternetDownload(sourceOrdner) Then
                fortschritt.update(0, "Die Installations-Datei wird aus dem Internet geladen ...", 0)

                ordner = getTempSetupOrdner()
                If Not downloadFile("http://downloads.example/download/b-tix", proxy, biproClientInstallDatei, ordner, fortschritt, 0, True, True, False, True) Then
                    aBMsgBox("Der Download der Installations-Datei konnte nicht erfolgreich beendet werden. Bitte starten Sie den Vorgang erneut.", "", "", "", False, MessageBoxImage.None, False)
                    Exit Try
                End If
            Else
                ordner = sourceOrdner + "\Drittanbieter-Komponenten\b-tix Client"
            End If

            result = True
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
        Return result
    End Function

End Module
