' Runs a dialog for editing the code assignments of one field. The constructor stores the field
' assignment and a section prefix and restores the window size. The Loaded handler then builds the
' code table and places it in the grid. Closing stores the window size again under the same key.
' OK and Cancel report their choice through DialogResult.
Imports System.Windows
Imports dalteVio
Imports elteTra

Public Class FormularKodierungen
    Public actFeldZuordnung As ClassFeldZuordnung
    Public actChanged As Boolean

    Private actApplikationUI As ClassApplikationUI
    Private actVorsatzRegAbschnitt As String

    ''' <summary>
    ''' vorsatzRegAbschnitt is only a prefix; every key this form uses is built from it by
    ''' getRegAbschnitt.
    ''' </summary>
    Public Sub New(ByVal applikationUI As ClassApplikationUI, ByVal feldZuordnung As ClassFeldZuordnung, ByVal vorsatzRegAbschnitt As String)
        Try
            ' Dieser Aufruf ist erforderlich.
            InitializeComponent()
            ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
            actApplikationUI = applikationUI
            actFeldZuordnung = feldZuordnung
            actVorsatzRegAbschnitt = vorsatzRegAbschnitt
            Title = "Kodierung bearbeiten: " & feldZuordnung.actFeld
            ' The True here and the False in the Closed handler are the only difference between
            ' the two calls; both must use the same key so they address the same stored entry.
            Call ModulWindow.checkWindowSize(Me, getRegAbschnitt(), True, True, 0)

        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub


    Private Sub FormularKodierungen_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Try
            'Tabelle
            Dim tabelle As New ClassTabelleKodierung("Kodierungs-Zuordnungen", actApplikationUI, actFeldZuordnung, False, True)
            Call tabelle.update(True)
            actGrid.Children.Add(tabelle)
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    Private Sub FormularKodierungen_Closed(sender As Object, e As EventArgs) Handles Me.Closed
        Try
            Call ModulWindow.checkWindowSize(Me, getRegAbschnitt(), False, True, 0)
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    Private Function getRegAbschnitt() As String
        ' For example, a prefix "Import" gives "Import_Codes", which serves both as the
        ' window-size key and as the help topic.
        getRegAbschnitt = actVorsatzRegAbschnitt & "_Codes"
    End Function

    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs) Handles btnOK.Click
        Try
            ' In WPF, DialogResult may only be set on a window opened with ShowDialog; otherwise
            ' the exception goes to showError.
            DialogResult = True
            Close()
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    Private Sub btnAbbruch_Click(sender As Object, e As RoutedEventArgs) Handles btnAbbruch.Click
        Try
            DialogResult = False
            Close()
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    Private Sub btnHilfe_Click(sender As Object, e As RoutedEventArgs) Handles btnHilfe.Click
        Try
            Call ModulWindow.openHelp(actApplikationUI.actApplikation.actApplHilfeDatei(), getRegAbschnitt)
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

End Class
