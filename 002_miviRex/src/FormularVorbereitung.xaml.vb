Imports System.Windows
Imports elteTra
Imports dalteVio

''' <summary>
''' A progress window for loading the setup database archive. The caller passes the proxy and
''' folders to the constructor, then calls startVorbereitung, which always closes the window itself.
''' </summary>
Public Class FormularVorbereitung
    Private actProxyServer As Net.IWebProxy = Nothing
    Private actSourceOrdner As String
    Private actDownloadOrdner As String
    Private WithEvents actFortschritt As ClassFortschritt

    Public Sub New(proxy As Net.IWebProxy, sourceOrdner As String, downloadOrdner As String)

        Try
            ' Dieser Aufruf ist für den Designer erforderlich.
            InitializeComponent()

            ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
            Me.Title = prgTitle
            actProxyServer = proxy
            actSourceOrdner = sourceOrdner
            actDownloadOrdner = downloadOrdner
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    Public Function startVorbereitung() As Boolean
        Dim result As Boolean = False

        Try
            ' A new progress object is created on each call and bound to this window's status
            ' label and progress bar.
            actFortschritt = New ClassFortschrittEx(actStatusLabel, actProgressBar, Me, 0)
            ' When the load returns False, the user gets a message and result stays False; Exit
            ' Try still runs the Finally block.
            If Not loadFiles(actProxyServer, actSourceOrdner, "aBSetupDatabase.zip", actDownloadOrdner, actFortschritt) Then
                aBMsgBox("Die Installations-Datenbank konnte nicht geladen werden!", "", "", "", False, MessageBoxImage.None, False)
                Exit Try
            End If

            result = True
        Catch ex As Exception
            showError(ex, 0, "")
        Finally
            ' Progress is stopped and the window closed on success, on failure and after an
            ' exception alike, so the return value is the only outcome the caller gets.
            stopFortschritt(actFortschritt)
            Close()
        End Try
        Return result
    End Function
End Class
