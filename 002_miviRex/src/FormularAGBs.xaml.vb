Option Compare Text

Imports System.Windows
Imports System.Windows.Controls
Imports elteTra
Imports dalteVio

''' <summary>
''' Shows a license text in a rich-text box. The same "AGBs" key is passed to checkWindowSize both
''' on construction and on Closed, so the two calls must keep that key in step.
''' </summary>
Public Class FormularAGBs
    Public actLizenz As ClassLizenz = Nothing
    Private actSourceOrdner As String
    Private actProxy As Net.WebProxy
    Private actSetupDatabase As ClassDatenbank
    Private actIsInternet As Boolean = True

    Public Sub New(lizenzVertrag As String)

        Try
            ' Dieser Aufruf ist für den Designer erforderlich.
            InitializeComponent()

            ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
            checkWindowSize(Me, "AGBs", True, True, 0D)
            ' With Option Compare Text, a Nothing argument also equals "", so both an empty and a
            ' missing license text skip the conversion and leave the designer's document in place.
            If lizenzVertrag <> "" Then
                asciiOrRtfToDoc(lizenzVertrag, txtLizenz.Document)
            End If
        Catch ex As Exception
            ' Errors are shown, not rethrown, so the window is still constructed even when the
            ' text could not be loaded.
            showError(ex, 0, "")
        End Try
    End Sub

    Private Sub FormularAGBs_Closed(sender As Object, e As EventArgs) Handles Me.Closed
        Try
            ' Runs on every close path, including the one started by btnExit.
            checkWindowSize(Me, "AGBs", False, True, 0D)
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    Private Sub btnExit_Click(ByVal sender As System.Object, e As Windows.RoutedEventArgs) Handles btnExit.Click
        Try
            ' Close raises Closed, so the window-size call in FormularAGBs_Closed follows this.
            Me.Close()
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub
End Class
