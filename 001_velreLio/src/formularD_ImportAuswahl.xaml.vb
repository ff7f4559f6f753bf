' Shows one checkbox per key of a caller-supplied name-to-flag dictionary, lets the user toggle
' them singly or all at once, and on OK writes the states back into that dictionary and closes
' with a true result.
Imports System.Windows
Imports System.Windows.Controls
Imports elteTra

Public Class FormularDÜImportAuswahl
    ''' <summary>
    ''' Same object the caller passed in, so OK updates it in place while Cancel leaves it
    ''' untouched.
    ''' </summary>
    Private actAuswahl As Dictionary(Of String, Boolean)

    Public Sub New(auswahl As Dictionary(Of String, Boolean))
        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        actAuswahl = auswahl
    End Sub

    Private Sub Objektauswahl_ContentRendered(sender As Object, e As EventArgs) Handles Me.ContentRendered
        Try
            Dim cb As CheckBox
            Dim allChecked As Boolean = True

            For Each eintrag As String In actAuswahl.Keys
                cb = New CheckBox
                cb.Content = eintrag
                cb.IsChecked = actAuswahl.Item(eintrag)

                ' One false entry is enough to leave the master box unticked, and an empty
                ' dictionary keeps allChecked true.
                If Not cb.IsChecked Then
                    allChecked = False
                End If

                listBox.Items.Add(cb)
            Next

            If allChecked Then
                ' This raises checkAlle_Checked, which re-ticks every box, which has no effect
                ' here since all are already ticked.
                checkAlle.IsChecked = True
            End If
        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")
        End Try
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs) Handles btnCancel.Click
        DialogResult = False
    End Sub

    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs) Handles btnOK.Click
        For Each chk As CheckBox In listBox.Items
            ' Content holds the dictionary key, so each state maps back to its own entry.
            actAuswahl.Item(CStr(chk.Content)) = chk.IsChecked.Value
        Next

        DialogResult = True
    End Sub

    Private Sub checkAlle_Checked(sender As Object, e As RoutedEventArgs) Handles checkAlle.Checked
        For Each chk As CheckBox In listBox.Items
            chk.IsChecked = True
        Next
    End Sub

    Private Sub checkAlle_Unchecked(sender As Object, e As RoutedEventArgs) Handles checkAlle.Unchecked
        For Each chk As CheckBox In listBox.Items
            chk.IsChecked = False
        Next
    End Sub
End Class
