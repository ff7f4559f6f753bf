' Shows a dialog for editing a list of template file paths to attach. The constructor fills the
' list box from the passed collection. The add and delete buttons change only the list box. OK
' copies the list box into the public actAnhänge and closes, while cancel sets it to Nothing. The
' caller reads actAnhänge after the window closes to get the result. Window size is restored on
' open and saved on close under the same key.
Option Compare Text
Imports System.Windows
Imports dalteVio
Imports elteTra

Public Class FormularAnhangVorlagenAuswahl
    Dim actApplikationUI As ClassApplikationUI
    ''' <summary>
    ''' Holds the result after the dialog closes. The constructor never assigns it, so it stays
    ''' Nothing unless OK was pressed.
    ''' </summary>
    Public actAnhänge As Collection

    Public Sub New(ByVal applikationUI As ClassApplikationUI, ByVal anhänge As Collection)
        Dim anhang As String

        Try
            ' Dieser Aufruf ist erforderlich.
            InitializeComponent()

            ' Fügen Sie nach dem Aufruf InitializeComponent() Initialisierungen hinzu.
            checkWindowSize(Me, "SerienmailAnhangVorlagenAuswahl", True, True)
            actApplikationUI = applikationUI

            ' A Nothing collection simply leaves the list empty.
            If Not anhänge Is Nothing Then
                For Each anhang In anhänge
                    listeAnhänge.Items.Add(anhang)
                Next
            End If
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    Private Sub FormularMain_Closed(sender As System.Object, e As System.EventArgs) Handles MyBase.Closed
        Try
            checkWindowSize(Me, "SerienmailAnhangVorlagenAuswahl", False)
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    Private Sub btnOK_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnOK.Click
        Dim anhang As String

        Try
            ' The result is rebuilt from the list box, so it reflects every addition and deletion
            ' made in the dialog.
            actAnhänge = New Collection
            For Each anhang In listeAnhänge.Items
                actAnhänge.Add(anhang)
            Next

            Me.Close()
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    Private Sub btnAnhängeHinzufügen_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnAnhängeHinzufügen.Click
        Dim datei As String

        Try
            datei = DateiAuswahlEx(actApplikationUI, False, "Vorlage wählen ...", actApplikationUI.actApplikation.getVorlagenPfad(True), "", getVorlagenFilter(dokumentTyp.dokumentWord), 0, True, Me, "")
            ' An empty string means no file was chosen, and the list stays unchanged.
            If datei = "" Then Exit Sub
            listeAnhänge.Items.Add(datei)
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    Private Sub btnAnhängeLöschen_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnAnhängeLöschen.Click
        Dim index As Integer
        Dim anhang As String

        Try
            ' This walks the selection from the end, because removing an item also drops it from
            ' SelectedItems and shifts the later indices.
            For index = listeAnhänge.SelectedItems.Count - 1 To 0 Step -1
                anhang = nzStr(listeAnhänge.SelectedItems(index))
                ' Removal is by value, so if the same path appears twice, the first equal entry is
                ' removed.
                listeAnhänge.Items.Remove(anhang)
            Next

        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    Private Sub btnAbbruch_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnAbbruch.Click
        Try
            ' Clearing the result lets the caller tell a cancel apart from an OK with an empty
            ' list.
            actAnhänge = Nothing
            Me.Close()
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

End Class
