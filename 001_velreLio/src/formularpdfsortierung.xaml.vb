' Dialog that lets the user reorder the PDF files of an attachment collection. The constructor
' lists only entries whose extension is pdf, and the up and down buttons move the selected entry
' one place through updateSortierung. OK copies the final list order into actAnlagen. Option
' Compare Text makes the extension check case-insensitive, so "PDF" also matches.
Option Compare Text

Imports elteTra
Imports dalteVio
Imports System.Windows
Imports System.Windows.Controls

Public Partial Class FormularPDFSortierung
    ''' <summary>
    ''' Stays Nothing when the dialog closes without OK, which dokumenteSortieren treats as a
    ''' cancel.
    ''' </summary>
    Public actAnlagen As Collection = Nothing

    Public Sub New(anlagen As Collection)

        Dim aktuell As String

        Try
            InitializeComponent()

            For Each aktuell In anlagen
                ' Non-PDF attachments are dropped here, so the result can hold fewer files than
                ' were passed in.
                If getExtension(aktuell) = "pdf" Then
                    actListboxSortierung.Items.Add(New ClassSortierungsEintrag(aktuell))
                End If
            Next
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    Private Sub btnOk_Click(sender As Object, e As RoutedEventArgs) Handles btnOk.Click

        Dim item As ClassSortierungsEintrag

        Try
            actAnlagen = New Collection

            ' The listbox order at this moment becomes the returned order.
            For Each item In actListboxSortierung.Items
                actAnlagen.Add(item.actDatei)
            Next

            Close()
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    Private Sub btnAbbruch_Click(sender As Object, e As RoutedEventArgs) Handles btnAbbruch.Click

        Try
            Close()
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    Private Sub btnAbwärts_Click(sender As Object, e As RoutedEventArgs) Handles btnAbwärts.Click

        Try
            updateSortierung(False)
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    Private Sub btnAufwärts_Click(sender As Object, e As RoutedEventArgs) Handles btnAufwärts.Click

        Try
            updateSortierung(True)
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    Private Sub updateSortierung(aufwärts As Boolean)

        Dim index As Integer
        Dim neuerIdx As Integer

        Try
            index = actListboxSortierung.SelectedIndex
            ' With no selection, or when moving the last entry down or the first entry up, the
            ' list stays unchanged.
            If index = -1 Or _
                (Not aufwärts And index = actListboxSortierung.Items.Count - 1) Or _
                (aufwärts And index = 0) Then Exit Sub

            If aufwärts Then
                neuerIdx = index - 1
            Else
                neuerIdx = index + 1
            End If

            Dim tmp As ClassSortierungsEintrag = actListboxSortierung.Items(index)
            ' The entry is removed and then reinserted. With three entries and the second
            ' selected, moving down removes index 1 and reinserts it at index 2. Reselecting it
            ' lets repeated clicks keep moving the same entry.
            actListboxSortierung.Items.Remove(tmp)
            actListboxSortierung.Items.Insert(neuerIdx, tmp)
            actListboxSortierung.SelectedIndex = neuerIdx
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

End Class
