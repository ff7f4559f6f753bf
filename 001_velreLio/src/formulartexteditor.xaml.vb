' Opens a text in a ClassTexteditor inside a window and hands the result back through actText and
' actOk. actText starts as the passed text and is replaced only by saveÄnderungen, which also sets
' actOk. The caller can therefore use actOk to tell an accepted result from untouched input. The
' OK and Cancel buttons clear actCheckClose before closing, so the Closing handler asks about
' unsaved changes only when the window is closed some other way. In read-only mode OK is disabled
' and no prompt appears.
Option Compare Text
Imports System.Windows
Imports System.ComponentModel
Imports elteTra
Imports dalteVio

Public Class FormularTexteditor
    Dim actApplikationUI As ClassApplikationUI
    Dim actSchreibschutz As Boolean
    Public actText As String 'Output : Ergebnis Texteditor
    Public actOk As Boolean = False
    Dim actTextEditor As ClassTexteditor
    ''' <summary>
    ''' Stays True only when the window is closed by other means than the two buttons, such as the
    ''' title bar; it enables the prompt in the Closing handler.
    ''' </summary>
    Dim actCheckClose As Boolean = True
    Dim init As Boolean = False

    Public Sub New(applikationUI As ClassApplikationUI, text As String, info As String, feldlänge As Integer, schreibschutz As Boolean, rtfFormat As Boolean)
        Try
            InitializeComponent()
            checkWindowSize(Me, "Texteditor", True, True)

            Title = info
            actText = text
            actApplikationUI = applikationUI
            actSchreibschutz = schreibschutz
            actTextEditor = New ClassTexteditor(applikationUI, 24, schreibschutz, rtfFormat, feldlänge)
            actTextEditor.setText(text)
            ctlTexteditor.Children.Add(actTextEditor)

            ' Read-only mode leaves no way to set actOk, so the caller always gets the original
            ' text back.
            btnOk.IsEnabled = Not schreibschutz
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub
    Private Sub FormularTexteditor_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Try
            actTextEditor.setFocus()
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub
    Private Sub FormularTexteditor_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
        Try
            ' The prompt needs both an editable text and a close that did not come through a
            ' button.
            If Not (actSchreibschutz) And (actCheckClose) Then
                Dim notizen As String = actTextEditor.getText
                ' Binary comparison, so edits that change only letter case also raise the prompt.
                If StrComp(notizen, actText, CompareMethod.Binary) <> 0 Then
                    ' Yes saves and lets the window close; No closes and drops the edits; Cancel
                    ' sets e.Cancel, so the window stays open with the edits kept.
                    Select Case aBMsgBoxX("Änderungen speichern?", MessageBoxButton.YesNoCancel, MessageBoxResult.Yes, "", "", "", "", False, MessageBoxImage.None, False)
                        Case MessageBoxResult.Yes
                            saveÄnderungen(notizen)
                        Case MessageBoxResult.No
                        Case MessageBoxResult.Cancel
                            e.Cancel = True
                    End Select
                End If
            End If
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub
    Private Sub FormularTexteditor_Closed(sender As Object, e As EventArgs) Handles Me.Closed
        Try
            checkWindowSize(Me, "Texteditor", False, True)
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub
    Private Sub btnAbbruch_Click() Handles btnAbbruch.Click
        Try
            ' Cancel drops edits silently, because clearing the flag skips the unsaved-changes
            ' prompt.
            actCheckClose = False
            Close()
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub
    Private Sub btnOk_Click() Handles btnOk.Click
        Try
            Dim notizen As String = actTextEditor.getText
            saveÄnderungen(notizen)
            ' Once saved, the prompt is skipped; at that point actText already equals the editor
            ' text anyway.
            actCheckClose = False
            Close()
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub
    Private Sub saveÄnderungen(notizen As String)
        Try
            actText = notizen
            actOk = True
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub
    Private Sub btnHilfe_Click() Handles btnHilfe.Click
        Try
            openHelp(actApplikationUI.actApplikation.actApplHilfeDatei(), "textEditor")
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub
    Private Sub btnExport_Click() Handles btnExport.Click
        Try
            Dim rtf As String = actTextEditor.getText()
            ' The file name is fixed, so each export overwrites the previous temp.rtf in the
            ' temporary folder.
            Dim pfad As String = actApplikationUI.actApplikation.getTempApplOrdner + "\temp.rtf"
            ' If saveText reports failure, the export stops and no document is opened.
            If Not (saveText(pfad, rtf, False)) Then Exit Sub
            openDokument(pfad)
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub
End Class
