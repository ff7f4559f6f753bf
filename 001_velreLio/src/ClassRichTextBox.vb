' A WPF RichTextBox bound to one ClassTextelement. The constructor styles the box from the
' element's actFormatierung and loads the element's value through showDaten, and edits flow back
' only through save. actChanged is the shared dirty flag: TextChanged and the double-click editor
' set it, while showDaten and save clear it. Every attempt to alter content, whether by key, drop,
' double-click, cut or paste, first asks actTextelement.beginEdit. save runs whenever the box is
' about to lose keyboard focus. Each handler catches its own exceptions and reports them through
' showError instead of letting them escape.
Option Compare Text

Imports elteTra
Imports dalteVio
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Controls
Public Class ClassRichTextBox
    Inherits System.Windows.Controls.RichTextBox


    Sub New(ByVal textelement As ClassTextelement)

        Try

            ' Must be set before showDaten at the end of the constructor, because showDaten reads
            ' the value from this element.
            Me.actTextelement = textelement
            With textelement.actFormatierung

                '===> Styling
                Dim selStyle As ClassTextStyle = .actApplikationUI.actStyleset.getTextStylex(ClassStyleSet.typTextStyles.styleSelectedAktiv)

                Me.BorderThickness = New Thickness(0)

                Me.Padding = New Thickness(2, 0, 2, 0)

                '[1.5.2018] actSchreibschutz wird jetzt nur in richedit gandhabt
                Me.IsReadOnly = .actSchreibschutz

                Me.HorizontalContentAlignment = .actAusrichtung
                Me.HorizontalScrollBarVisibility = System.Windows.Controls.ScrollBarVisibility.Auto
                Me.VerticalScrollBarVisibility = System.Windows.Controls.ScrollBarVisibility.Auto

                ' With no brush the box paints no background of its own, so whatever lies behind
                ' it shows through.
                Me.Background = Nothing

                '===> Tooltip
                If .actTooltip <> "" Then
                    Me.ToolTip = .actTooltip
                End If

                '===> ContextMenu
                If .actMenu IsNot Nothing Then
                    Me.ContextMenu = .actMenu
                End If

            End With
            ' Lets Tab insert a tab character into the text instead of moving focus to the next
            ' control.
            Me.AcceptsTab = True

            Call setTextboxZoom(Me)

            Call showDaten()

        Catch ex As Exception
            Call showError(ex)
        End Try

    End Sub

    '#################################################################################################################################
    Public Sub showDaten()

        Try

            asciiOrRtfToDoc(nzStr(actTextelement.getValueX), Me.Document)
            ' Loading the document can raise TextChanged, which sets actChanged; clearing it
            ' afterwards keeps freshly shown data from being written back by save as if it were an
            ' edit.
            actChanged = False

        Catch ex As Exception
            Call showError(ex)
        End Try

    End Sub
    Public actTextelement As ClassTextelement
    Public actChanged As Boolean

    '#################################################################################################################################
    Private Sub ClassRichTextBox_MouseDoubleClick(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) _
        Handles Me.MouseDoubleClick

        Try

            e.Handled = True
            ' beginEdit only decides whether the external editor opens writable; a False result
            ' makes it read-only but does not stop the dialog from opening.
            Dim schreibschutz As Boolean = Not actTextelement.beginEdit
            Dim editText As ClassTextelementFormatierung = actTextelement.actFormatierung
            ' The current content goes to the dialog as RTF and comes back in the same variable,
            ' and it replaces the whole document only when the dialog reports True.
            Dim neuerText As String = docToRtf(Me.Document, True)
            If openTextEditor(Window.GetWindow(Me), editText.actApplikationUI, neuerText, editText.actBezeichnung, schreibschutz, editText.actFeldlänge, editText.actIsRtfMemo) = False Then Exit Sub
            asciiOrRtfToDoc(neuerText, Me.Document)
            If Not Me.IsKeyboardFocusWithin Then Me.Focus()
            ' Marks the reloaded content as dirty, so the next save, at the latest when focus
            ' leaves the box, writes it back to actTextelement.
            actChanged = True

        Catch ex As Exception
            Call showError(ex)
        End Try

    End Sub
    Private Sub ClassRichTextBox_PreviewKeyDown(sender As Object, e As System.Windows.Input.KeyEventArgs) _
        Handles Me.PreviewKeyDown

        Try

            ' beginEdit is asked again on every key press; when it refuses, handling the event in
            ' the preview stage keeps the key, navigation keys included, from reaching the editor.
            If Not actTextelement.beginEdit Then e.Handled = True

        Catch ex As Exception
            Call showError(ex)
        End Try

    End Sub
    Private Sub ClassRichTextBox_PreviewDrop(sender As Object, e As System.Windows.DragEventArgs) _
        Handles Me.PreviewDrop

        Try

            ' The same gate for drag and drop, so dropped content cannot get past a refused
            ' beginEdit.
            If Not actTextelement.beginEdit Then e.Handled = True

        Catch ex As Exception
            Call showError(ex)
        End Try

    End Sub
    Private Sub ClassRichTextBox_TextChanged(sender As Object, e As System.Windows.Controls.TextChangedEventArgs) _
        Handles Me.TextChanged

        Try

            actChanged = True

        Catch ex As Exception
            Call showError(ex)
        End Try

    End Sub
    Private Sub ClassRichTextBox_PreviewLostKeyboardFocus(sender As Object, e As System.Windows.Input.KeyboardFocusChangedEventArgs) _
        Handles Me.PreviewLostKeyboardFocus

        Try

            ' Handling the preview event cancels the focus change, so a failed save keeps focus
            ' here instead of leaving the unsaved text behind.
            If Not save() Then e.Handled = True

        Catch ex As Exception
            Call showError(ex)
        End Try

    End Sub
    '#################################################################################################################################
    Public Function save() As Boolean
        ' Returns True when nothing was dirty or the write succeeded, and False only when
        ' converting or storing threw; in that case actChanged stays True, so a later save tries
        ' again.
        Dim ret As Boolean = True

        Try

            If actChanged Then
                Dim neuerText As String = docToRtf(Me.Document, True)
                actTextelement.doSetValue(neuerText)
                actChanged = False
            End If

        Catch ex As Exception
            Call showError(ex)
            ret = False
        End Try

        Return ret
    End Function

    '#################################################################################################################################
    Public Sub doCopy()

        Try

            ' Copying does not change the content, so it needs no beginEdit check.
            Me.Copy()

        Catch ex As Exception
            Call showError(ex)
        End Try

    End Sub
    Public Sub doCut()

        Try

            If Not actTextelement.beginEdit Then Exit Sub
            ' With nothing selected, cut takes the whole content; for example, an empty selection
            ' in a three-line text cuts all three lines.
            If Selection.IsEmpty Then Me.SelectAll()
            Me.Cut()

        Catch ex As Exception
            Call showError(ex)
        End Try

    End Sub
    Public Sub doPaste(Optional ByVal zielformatierungBeibehalten As Boolean = False)

        Try
            If Not actTextelement.beginEdit Then Exit Sub

            If zielformatierungBeibehalten Then
                ' Inserts only the clipboard's plain text, so the pasted text takes the formatting
                ' at the target instead of its own.
                Selection.Text = Windows.Clipboard.GetText(TextDataFormat.Text)
                ' Collapses the selection to its end, leaving the caret after the inserted text
                ' rather than leaving that text selected.
                Selection.Select(Selection.End, Selection.End)
            Else
                ' The standard paste keeps the clipboard's own formatting when the clipboard
                ' offers rich content.
                Me.Paste()
            End If

        Catch ex As Exception
            Call showError(ex)
        End Try

    End Sub
    Public Sub doUndo()

        Try
            If Not Me.CanUndo Then Exit Sub
            Me.Undo()

        Catch ex As Exception
            Call showError(ex)
        End Try

    End Sub

'#################################################################################################################################
End Class
