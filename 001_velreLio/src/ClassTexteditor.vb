' A DockPanel that hosts either a RichTextBox with a formatting toolbar or a plain wrapping
' TextBox, chosen once by rtfFormat in the constructor. Only the chosen control is created and the
' other field stays Nothing, so setText, getText and setFocus branch on actRtfFormat to reach the
' right one. The toolbar buttons are declared WithEvents, so their Handles clauses take effect as
' soon as the constructor assigns them. In plain-text mode no buttons exist, so none of those
' click handlers can run. Loading and saving notes go through ModulTexteditor, with getText
' supplying the current content for saving.
Option Compare Text

Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Windows.Media

Imports elteTra
Imports dalteVio
Public Class ClassTexteditor
    Inherits System.Windows.Controls.DockPanel

    Public actToolBar As StackPanel
    Public actTextBox As TextBox
    Public actRichTextBox As RichTextBox
    ''' <summary>
    ''' Fixed by the constructor; it decides for the object's whole lifetime which of actTextBox or
    ''' actRichTextBox exists.
    ''' </summary>
    Public actRtfFormat As Boolean

    Private WithEvents actFett As Button
    Private WithEvents actKursiv As Button
    Private WithEvents actUnterstrichen As Button
    Private WithEvents actFarbe As Button
    Private WithEvents actSchrift As Button
    Private WithEvents actNotizenLaden As Button
    Private WithEvents actNotizenSpeichern As Button
    ''' <summary>
    ''' Application context handed on to the notes load and save dialogs.
    ''' </summary>
    Private actApplikationEx As ClassApplikationUI


    '#################################################################################################################################
    Sub New(ByVal applikationEx As ClassApplikationUI, _
            ByVal imageSize As Integer, _
            ByVal schreibschutz As Boolean, _
            ByVal rtfFormat As Boolean, _
            Optional ByVal maxLen As Integer = 0)

        Try

            Me.actApplikationEx = applikationEx
            actRtfFormat = rtfFormat

            If actRtfFormat Then
                '===> Textelement
                actRichTextBox = New RichTextBox
                actRichTextBox.AcceptsTab = True
                actRichTextBox.IsReadOnly = schreibschutz
                ' Starts from an empty FlowDocument; content arrives later through setText or
                ' through loading notes.
                actRichTextBox.Document = New FlowDocument
                actRichTextBox.VerticalScrollBarVisibility = ScrollBarVisibility.Auto

                '===> ToolBar
                actToolBar = New StackPanel
                actToolBar.Orientation = Orientation.Horizontal
                actToolBar.VerticalAlignment = VerticalAlignment.Top
                actToolBar.Margin = New Thickness(0, 0, 0, 4)
                Dim d As System.Windows.Controls.Dock

                ' This check sits inside the RTF branch, where actRtfFormat is already True, so
                ' here the toolbar is always docked at the top.
                If actRtfFormat Then
                    d = Dock.Top
                Else
                    d = Dock.Right
                End If
                System.Windows.Controls.DockPanel.SetDock(actToolBar, d)

                ' Assigning the WithEvents fields here is what connects the Click handlers further
                ' down.
                actFett = insertTbButton(actToolBar, "Fett", "text_bold.ico", imageSize)
                actKursiv = insertTbButton(actToolBar, "Kursiv", "text_italics.ico", imageSize)
                actUnterstrichen = insertTbButton(actToolBar, "Unterstrichen", "text_underlined.ico", imageSize)
                actFarbe = insertTbButton(actToolBar, "Textfarbe", "palette_text.ico", imageSize)
                actSchrift = insertTbButton(actToolBar, "Schriftart und Schriftgröße", "font.ico", imageSize)
                actNotizenLaden = insertTbButton(actToolBar, "Notizen aus Text-Datei laden", "note_add.ico", imageSize)
                actNotizenSpeichern = insertTbButton(actToolBar, "Notizen in Text-Datei speichern", "disk_green.ico", imageSize)
                ' By default a DockPanel fills its remaining space with the last child, so adding
                ' the toolbar first leaves the rich text box stretched below it.
                Me.Children.Add(actToolBar)
                Me.Children.Add(actRichTextBox)

            Else
                actTextBox = New TextBox
                actTextBox.IsReadOnly = schreibschutz
                actTextBox.TextWrapping = TextWrapping.Wrap
                actTextBox.AcceptsReturn = True
                actTextBox.AcceptsTab = True
                ' A maxLen of 0 or less leaves MaxLength unset, so the length is unlimited; a
                ' limit exists only in plain-text mode.
                If maxLen > 0 Then actTextBox.MaxLength = maxLen
                Me.Children.Add(actTextBox)
            End If

        Catch ex As Exception
            Call showError(ex)
        End Try

    End Sub

    '#################################################################################################################################
    Private Sub actFett_Click(sender As Object, e As RoutedEventArgs) _
      Handles actFett.Click

        Try
            ' Runs the built-in command against the rich text box's current selection; with an
            ' empty selection WPF applies it to text typed next at the caret.
            EditingCommands.ToggleBold.Execute(Nothing, Me.actRichTextBox)

        Catch ex As Exception
            Call showError(ex)
        End Try

    End Sub
    Private Sub actKursiv_Click(sender As Object, e As RoutedEventArgs) _
        Handles actKursiv.Click

        Try
            EditingCommands.ToggleItalic.Execute(Nothing, Me.actRichTextBox)

        Catch ex As Exception
            Call showError(ex)
        End Try

    End Sub
    Private Sub actUnterstrichen_Click(sender As Object, e As RoutedEventArgs) _
        Handles actUnterstrichen.Click

        Try
            EditingCommands.ToggleUnderline.Execute(Nothing, Me.actRichTextBox)

        Catch ex As Exception
            Call showError(ex)
        End Try

    End Sub
    Private Sub actFarbe_Click(sender As Object, e As RoutedEventArgs) _
        Handles actFarbe.Click

        ' Black is the starting value handed to FarbAuswahl; the brush is applied only when the
        ' dialog reports True.
        Dim farbe As Color = Colors.Black

        Try
            Dim fenster As Window = Window.GetWindow(Me.actFarbe)
            If Not FarbAuswahl(fenster, farbe) Then Exit Sub
            ' Only the selected text gets the new foreground brush.
            Me.actRichTextBox.Selection.ApplyPropertyValue(TextElement.ForegroundProperty, New SolidColorBrush(farbe))

        Catch ex As Exception
            Call showError(ex)
        End Try

    End Sub
    Private Sub actSchrift_Click(sender As Object, e As RoutedEventArgs) _
        Handles actSchrift.Click

        Dim schriftart As String = ""
        Dim schriftgröße As Single = 0

        Try
            '===> Font und Fontsize reinholen
            getFont(Me.actRichTextBox, schriftart, schriftgröße)

            ' The selection's current font, read by getFont, is the dialog's starting point; a
            ' False result from the dialog changes nothing.
            If Not SchriftAuswahl(Window.GetWindow(Me.actSchrift), schriftart, schriftgröße) Then Exit Sub


            ' An empty family name or a size of 0 leaves that property untouched, so the dialog
            ' can change just one of the two.
            If schriftart <> "" Then
                Dim schriftFamilie As FontFamily = New FontFamily(schriftart)
                Me.actRichTextBox.Selection.ApplyPropertyValue(TextElement.FontFamilyProperty, schriftFamilie)
            End If

            If schriftgröße <> 0 Then
                ' FontSizeProperty holds a Double, so the Single size is converted before it is
                ' applied.
                Me.actRichTextBox.Selection.ApplyPropertyValue(TextElement.FontSizeProperty, CDbl(schriftgröße))
            End If
            ' Returns focus from the dialog to the editor so typing continues in the text.
            Me.actRichTextBox.Focus()

        Catch ex As Exception
            Call showError(ex)
        End Try

    End Sub
    Private Sub actNotizenLaden_Click(sender As Object, e As RoutedEventArgs) _
        Handles actNotizenLaden.Click

        Dim txt As String = ""

        Try
            ' In RTF mode the loaded notes are inserted into the current selection; in plain mode
            ' they replace the whole text.
            If Me.actRtfFormat Then
                '===> als RTF
                If Not notizenLaden(Window.GetWindow(Me.actNotizenLaden), Me.actApplikationEx, actRichTextBox) Then Exit Sub
            Else
                '===> als reinen Text
                If Not notizenLaden(Window.GetWindow(Me.actNotizenLaden), Me.actApplikationEx, txt) Then Exit Sub
                Me.actTextBox.Text = txt
            End If

            ' For the plain TextBox this also moves the caret to the end of the loaded text.
            Call setFocus()

        Catch ex As Exception
            Call showError(ex)
        End Try

    End Sub
    Private Sub actNotizenSpeichern_Click(sender As Object, e As RoutedEventArgs) _
        Handles actNotizenSpeichern.Click

        Try
            ' getText supplies RTF or plain text depending on the mode; notizenSpeichern then
            ' decides the stored form from the chosen file extension.
            Call notizenSpeichern(Window.GetWindow(Me.actNotizenSpeichern), Me.actApplikationEx, getText)

        Catch ex As Exception
            Call showError(ex)
        End Try

    End Sub

    '#################################################################################################################################
    Public Sub setFocus()

        Try

            If actRtfFormat Then
                actRichTextBox.Focus()
            Else
                ' Places the caret at the end of the text with nothing selected; for example, for
                ' a 12-character text SelectionStart becomes 12.
                actTextBox.SelectionStart = actTextBox.Text.Length
                actTextBox.SelectionLength = 0
                actTextBox.Focus()
            End If

        Catch ex As Exception
            Call showError(ex)
        End Try

    End Sub
    Public Sub setText(ByVal text As String)

        Try
            If actRtfFormat Then
                ' Replaces the rich document's whole content from the given string; in plain mode
                ' the string is shown as it is.
                asciiOrRtfToDoc(text, Me.actRichTextBox.Document)
            Else
                actTextBox.Text = text
            End If
        Catch ex As Exception
            Call showError(ex)
        End Try

    End Sub
    Public Function getText() As String
        Dim ret As String = ""

        Try
            If actRtfFormat Then
                ' Returns RTF from the rich editor; if an exception occurs, the caller gets an
                ' empty string after showError.
                ret = docToRtf(actRichTextBox.Document, True)
            Else
                ret = actTextBox.Text
            End If

        Catch ex As Exception
            Call showError(ex)
        End Try

        Return ret
    End Function


'#################################################################################################################################
End Class
