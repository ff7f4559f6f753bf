' Provides two WPF controls: a combo box that filters its list as the user types, and a label that
' shows the image of a document linked to a text element. The combo box gets the editable text box
' from its template and hands it to the shared ClassTextBoxBefehl object. PreviewKeyDown records
' the text before a key takes effect, and KeyUp compares it with the new text and refreshes the
' collection's default view, whose Filter predicate istImFilter reads the live Text. The image
' label looks up a document from the element's value and accepts new images by drop or file
' dialog, storing the new document's instance id back into the element. Option Compare Text makes
' the = and <> string comparisons below case-insensitive; Contains, StartsWith and EndsWith are
' not affected.
Option Compare Text

Imports System.ComponentModel
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Input
Imports System.Windows.Media


''' <summary>
''' Editable combo box that can open its list on typing (autoOpenOnKeyUp) and restrict the items to
''' those matching the typed text (autoFilter).
''' </summary>
Public Class ClassComboBox : Inherits ComboBox
    Private actAutoOpenOnKeyUp As Boolean
    Private actAutoFilter As Boolean
    ''' <summary>
    ''' Shared with the text-box logic: this class fills in its actTextBox and sets its
    ''' actIgnoreLostKeyboardFocus flag.
    ''' </summary>
    Private WithEvents actTextBoxBefehl As ClassTextBoxBefehl

    ''' <summary>
    ''' Text as it stood at the end of the last PreviewKeyDown; KeyUp compares against it to tell
    ''' whether the key changed the text.
    ''' </summary>
    Private actAlterFilter As String = ""
    ''' <summary>
    ''' Text as of the last KeyUp that reached the filtering branch; Escape restores it,
    ''' filterLöschen empties it.
    ''' </summary>
    Private actAktuellerFilter As String = ""

    Public Sub New(textBoxBefehl As ClassTextBoxBefehl, Optional autoOpenOnKeyUp As Boolean = False, Optional autoFilter As Boolean = False)
        MyBase.New()

        Try
            actTextBoxBefehl = textBoxBefehl
            actAutoOpenOnKeyUp = autoOpenOnKeyUp
            actAutoFilter = autoFilter
            ' With filtering on, the built-in item search that selects matching items while typing
            ' is switched off so it does not compete with the filter.
            Me.IsTextSearchEnabled = Not autoFilter

            'this gives better performances (throttling)
            Me.SetValue(ScrollViewer.CanContentScrollProperty, True)
            'this is the visualization (default is a normal stackpanel)
            Dim panel As FrameworkElementFactory = New FrameworkElementFactory(GetType(VirtualizingStackPanel), "actPanel")
            panel.SetValue(VirtualizingStackPanel.IsItemsHostProperty, True)
            panel.SetValue(VirtualizingStackPanel.IsVirtualizingProperty, True)
            Me.ItemsPanel = New ItemsPanelTemplate(panel)
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub


    Public Overrides Sub OnApplyTemplate()
        Try
            MyBase.OnApplyTemplate()

            ' The template part exists only once the template is applied, so the link to the inner
            ' text box is made here; if it is missing, the following lines throw and the error
            ' goes to showError.
            actTextBoxBefehl.actTextBox = CType(Template.FindName("PART_EditableTextBox", Me), TextBox)
            setTextboxZoom(actTextBoxBefehl.actTextBox)

            With actTextBoxBefehl.actTextelement.actFormatierung
                If Not .actMenu Is Nothing Then _
                    actTextBoxBefehl.actTextBox.ContextMenu = .actMenu
                ' A field length of zero or less leaves MaxLength at its default, meaning no
                ' limit.
                If .actFeldlänge > 0 Then _
                    actTextBoxBefehl.actTextBox.MaxLength = .actFeldlänge
                ' Multi-line fields stretch vertically, wrap text, start at the top and scroll
                ' when the text is taller than the box.
                If .actZeilenumbruch Then
                    Me.VerticalAlignment = VerticalAlignment.Stretch
                    actTextBoxBefehl.actTextBox.TextWrapping = TextWrapping.Wrap
                    actTextBoxBefehl.actTextBox.VerticalScrollBarVisibility = ScrollBarVisibility.Auto
                    actTextBoxBefehl.actTextBox.VerticalContentAlignment = VerticalAlignment.Top
                End If
            End With
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    ''' <summary>
    ''' Moves the filter from the old collection to the new one. GetDefaultView returns one view per
    ''' collection, so other controls bound to the same collection see the same filter.
    ''' </summary>
    Protected Overrides Sub OnItemsSourceChanged(oldValue As IEnumerable, newValue As IEnumerable)
        Try
            If Not actAutoFilter Then Exit Sub

            If Not newValue Is Nothing Then
                Dim view As ICollectionView = CollectionViewSource.GetDefaultView(newValue)
                view.Filter = AddressOf istImFilter
                view.Culture = CultureInfo.CurrentCulture
            End If
            If Not oldValue Is Nothing Then
                Dim oldView As ICollectionView = CollectionViewSource.GetDefaultView(oldValue)
                oldView.Filter = Nothing
            End If
            MyBase.OnItemsSourceChanged(oldValue, newValue)
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    ''' <summary>
    ''' Tab and Enter only close the list and are not passed to the base control. Escape also
    ''' discards the highlighted item and puts back the text typed before browsing. Down opens the
    ''' list before normal handling.
    ''' </summary>
    Protected Overrides Sub OnPreviewKeyDown(e As Input.KeyEventArgs)
        Try
            Select Case e.Key
                Case Input.Key.Tab, Input.Key.Enter
                    If IsDropDownOpen Then IsDropDownOpen = False

                Case Input.Key.Escape
                    IsDropDownOpen = False
                    If actAutoFilter Then
                        ' Clearing the selection first stops the selected item from overwriting
                        ' the restored text.
                        SelectedIndex = -1
                        Text = actAktuellerFilter
                    End If

                Case Else
                    If e.Key = Input.Key.Down Then IsDropDownOpen = True
                    MyBase.OnPreviewKeyDown(e)
            End Select

            ' In the preview phase a typed character is not yet in Text, so this is the text
            ' before the key; KeyUp then sees the changed text.
            actAlterFilter = Text
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    Protected Overrides Sub OnKeyUp(e As Input.KeyEventArgs)
        Try
            ' Arrow keys only move within the list and must not refilter, so they leave before the
            ' Select.
            If e.Key = Input.Key.Up Or e.Key = Input.Key.Down Then Exit Sub

            Select Case e.Key
                Case Input.Key.Enter
                    filterLöschen()

                ' Navigation and modifier keys do nothing here: no refilter, no base call, and
                ' actAktuellerFilter keeps its value.
                Case Input.Key.Tab, Input.Key.Escape, Input.Key.Home, Input.Key.End, Input.Key.Up, Input.Key.Left, Input.Key.Right,
                     Input.Key.Insert, Input.Key.Delete, Input.Key.LWin, Input.Key.RWin, Input.Key.Apps,
                     Input.Key.LeftShift, Input.Key.RightShift, Input.Key.LeftCtrl, Input.Key.RightCtrl, Input.Key.LeftAlt, Input.Key.RightAlt

                Case Else
                    ' Example: text "ab", the user types "c"; actAlterFilter is "ab", Text is
                    ' "abc", so the view is refreshed. Under Option Compare Text, a change that
                    ' only alters letter case does not count.
                    If Text <> actAlterFilter Then
                        filterAktualisieren()

                        ' Only plain or Shift-modified typing opens the list, so shortcuts such as
                        ' Ctrl+C do not. Opening the list disturbs the text box selection, so it
                        ' is restored afterwards. With filtering, Integer.MaxValue puts the caret
                        ' at the end of the text.
                        If Not IsDropDownOpen AndAlso actAutoOpenOnKeyUp AndAlso
                            (CBool(Keyboard.Modifiers = ModifierKeys.None) Or CBool(Keyboard.Modifiers = ModifierKeys.Shift)) Then
                            Dim startStart As Integer
                            Dim startLength As Integer
                            If actAutoFilter Then
                                startStart = Integer.MaxValue
                                startLength = 0
                            Else
                                startStart = actTextBoxBefehl.actTextBox.SelectionStart
                                startLength = actTextBoxBefehl.actTextBox.SelectionLength
                            End If
                            IsDropDownOpen = True
                            actTextBoxBefehl.actTextBox.SelectionStart = startStart
                            actTextBoxBefehl.actTextBox.SelectionLength = startLength
                        End If
                    End If

                    MyBase.OnKeyUp(e)
                    ' Stored after base handling so that Escape can later bring back exactly this
                    ' text.
                    actAktuellerFilter = Text
            End Select
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    ''' <summary>
    ''' When focus moves into the combo box's own parts (its text box or list items) or into another
    ''' window, the filter is kept and the shared flag is set. Otherwise the filter is reset.
    ''' NewFocus is cast to FrameworkElement; any other element type throws to showError.
    ''' </summary>
    Protected Overrides Sub OnPreviewLostKeyboardFocus(e As Input.KeyboardFocusChangedEventArgs)
        Try
            'focus lost in textbox or listbox
            '================================
            If Not e.NewFocus Is Nothing Then
                Dim element = CType(e.NewFocus, FrameworkElement)

                'when new focused element is a child of Combobox then ignore focus lost
                If element.IsDescendantOf(Me) OrElse Window.GetWindow(element) IsNot Window.GetWindow(Me) Then
                    actTextBoxBefehl.actIgnoreLostKeyboardFocus = True
                    Exit Sub
                End If
            End If
            filterLöschen()
            MyBase.OnPreviewLostKeyboardFocus(e)
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    '************************************************************
    '* Prozeduren und Funktionen fuer das Filtern der Combobox
    '************************************************************
    Private Sub filterAktualisieren()
        Try
            ' Refresh re-runs istImFilter for every item. A refresh can change Text through the
            ' selection, so while the list is open the typed text is put back and the caret moved
            ' to the end.
            If ItemsSource Is Nothing OrElse Not actAutoFilter Then Exit Sub

            Dim aktText As String = Text
            CollectionViewSource.GetDefaultView(ItemsSource).Refresh()
            If IsDropDownOpen Then
                Text = aktText
                actTextBoxBefehl.actTextBox.SelectionStart = Integer.MaxValue
            End If
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    ''' <summary>
    ''' istImFilter reads Text, not actAktuellerFilter, so the refresh filters against the text
    ''' currently in the box.
    ''' </summary>
    Private Sub filterLöschen()
        Try
            actAktuellerFilter = ""
            filterAktualisieren()
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    ''' <summary>
    ''' Filter predicate: matches the lower-cased typed text against an item's info (for
    ''' ClassListeEintrag items) or against the item itself (for strings). Exact type checks are
    ''' used, so subclasses and other types get an empty name and are hidden. On an exception or
    ''' with filtering off, the Boolean default False is returned.
    ''' </summary>
    Private Function istImFilter(value As Object) As Boolean
        Dim nameValue As String

        Try
            If Not actAutoFilter Then Exit Function

            ' Text that is empty or consists only of asterisks shows every item.
            If Text.Replace("*", "") = "" Then
                Return True
            ElseIf value.GetType Is GetType(ClassListeEintrag) Then
                nameValue = CType(value, ClassListeEintrag).info.ToLower
            ElseIf value.GetType Is GetType(String) Then
                nameValue = nzStr(value).ToLower
            Else
                nameValue = ""
            End If

            If nameValue = "" Then
                Return False

            ElseIf Text.Contains("*") Then
                If Text.StartsWith("*") And Text.EndsWith("*") Then
                    Return nameValue.Contains(Text.Replace("*", "").ToLower)
                ElseIf Text.StartsWith("*") Then
                    Return nameValue.EndsWith(Text.Replace("*", "").ToLower)
                ElseIf Text.EndsWith("*") Then
                    Return nameValue.StartsWith(Text.Replace("*", "").ToLower)
                Else
                    ' For "ab*yz" the parts are "ab" and "yz". With more asterisks, as in "a*b*c",
                    ' only the first and last parts are checked.
                    Dim teile() As String = Text.ToLower.Split("*"c)
                    ' The length check stops prefix and suffix from overlapping. Example: "aba"
                    ' starts with "ab" and ends with "ba", but its length 3 is less than 2+2, so
                    ' "ab*ba" does not match it.
                    Return nameValue.Length >= teile(0).Length + teile(teile.Length - 1).Length AndAlso
                        nameValue.StartsWith(teile(0)) AndAlso nameValue.EndsWith(teile(teile.Length - 1))
                End If
            Else
                ' Without asterisks, the typed text must be a prefix of the name.
                Return nameValue.StartsWith(Text.ToLower)
            End If
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Function

End Class

''' <summary>
''' Label showing the image of the document whose instance id is the text element's value; it
''' supports drop, file dialog, opening, dragging out and copying.
''' </summary>
Public Class ClassImageTextElement : Inherits Label

    Public WithEvents actImage As Image
    Public actTextelement As ClassTextelement
    Public actDokument As ClassDokument

    ''' <summary>
    ''' Both flags are true only while dragDokument runs. actIsDrag makes this element refuse a drop
    ''' of its own image, and actDrag stops further MouseMove events from starting a second drag.
    ''' </summary>
    Private actIsDrag As Boolean
    Private actDrag As Boolean

    Public Sub New(textelement As ClassTextelement)
        MyBase.New()

        actImage = Nothing
        actIsDrag = False
        actDrag = False

        Try
            Me.actTextelement = textelement
            With textelement.actFormatierung
                VerticalAlignment = VerticalAlignment.Stretch
                HorizontalAlignment = HorizontalAlignment.Stretch
                HorizontalContentAlignment = HorizontalAlignment.Center
                VerticalContentAlignment = VerticalAlignment.Center
                Padding = New Thickness(1)
                ' Read-only fields are disabled and take no drops.
                IsEnabled = Not actTextelement.actFormatierung.actSchreibschutz
                Background = Brushes.White
                If .actTooltip <> "" Then ToolTip = .actTooltip

                If Not .actSchreibschutz Then AllowDrop = True

                Focusable = True
                showDaten()
            End With
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    ''' <summary>
    ''' Clears the image and document first, so an empty id or an unknown document leaves the label
    ''' empty. The image is shown only if the document yields a non-empty file path.
    ''' </summary>
    Public Sub showDaten()
        Try
            Dim datei As String
            Dim idinstanz As String

            showImage("")
            actDokument = Nothing
            idinstanz = nzStr(actTextelement.getValueX)
            If idinstanz = "" Then Exit Sub
            With actTextelement.actFormatierung
                actDokument = .actApplikationUI.actApplikation.actDokumentenVerwaltung.getDokument(idinstanz)
                If Not actDokument Is Nothing Then
                    datei = actDokument.getDatei(Nothing)
                    If datei <> "" Then showImage(datei)
                End If
            End With
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    ''' <summary>
    ''' Drops the image source and the document reference.
    ''' </summary>
    Public Sub free()
        Try
            If Not actImage Is Nothing Then
                actImage.Source = Nothing
                actImage = Nothing
            End If
            actDokument = Nothing
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    ''' <summary>
    ''' An empty path sets Content to Nothing. BitmapCacheOption.OnLoad reads the whole file during
    ''' loading, so the file is not held open afterwards.
    ''' </summary>
    Private Sub showImage(datei As String)
        Try
            If datei = "" Then
                actImage = Nothing
            Else
                actImage = New Image
                actImage.Source = loadBitmap(datei, UriKind.Absolute, Imaging.BitmapCacheOption.OnLoad, False)
                actImage.HorizontalAlignment = HorizontalAlignment.Center
                actImage.VerticalAlignment = VerticalAlignment.Center
            End If
            Content = actImage
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    Public Sub openImage()
        Try
            Dim datei As String
            If actDokument Is Nothing Then Exit Sub
            datei = actDokument.getDatei(Nothing)
            If datei <> "" Then openDokument(datei)
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    ''' <summary>
    ''' Requires beginEdit to succeed and a record to exist. It then stores the file as a new
    ''' document of the record, shows it, and writes the new instance id as the field value.
    ''' </summary>
    Public Function insertBild(datei As String) As Boolean
        Try
            Dim bez As String
            Dim doku As ClassDokument
            Dim record As ClassObjektRecord
            With actTextelement
                If .beginEdit Then
                    record = .actRecord
                    If Not record Is Nothing Then
                        ' Example: "C:\x\Urlaub.jpg" becomes the name "Urlaub", cut to 128
                        ' characters.
                        bez = Left(cutExtension(ModulDatei.getName(datei, "\")), 128)
                        doku = record.actApplikation.actDokumentenVerwaltung.insertDokument(datei, record, bez, False, Nothing, "", Nothing, Nothing, "", "", "", Nothing)
                        If Not doku Is Nothing Then
                            'hier werden die Events für die Applikation ausgelöst, falls beim Instanzieren nicht geschehen
                            raiseInsertEvents(actTextelement.actFormatierung.actApplikationUI, doku.actDokuZeile)

                            showImage(datei)
                            actTextelement.doSetValue(doku.actDokuZeile.actIDInstanz)
                        End If
                    End If
                End If
            End With
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Function

    ''' <summary>
    ''' Copy is offered only for image data, when this element is not the drag source and the record
    ''' is not new. Handled is set so that the default handling does not override the chosen effect.
    ''' </summary>
    Private Sub ClassTextElement_DragEnterOver(sender As Object, e As DragEventArgs) Handles Me.DragEnter, Me.DragOver
        Try
            If Not actIsDrag AndAlso Not actTextelement.actRecord.isNew AndAlso isDragDropImage(e.Data) Then
                e.Effects = DragDropEffects.Copy
            Else
                e.Effects = DragDropEffects.None
            End If
            e.Handled = True
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    Private Sub ClassTextElement_Drop(sender As Object, e As DragEventArgs) Handles Me.Drop
        Try
            Dim datei As String

            ' The same conditions are checked again on drop. saveDragDropDatei yields the file
            ' path, and an empty result means there is nothing to insert.
            If e.Effects = DragDropEffects.None Or actIsDrag Then Exit Sub
            datei = saveDragDropDatei(e.Data)
            If datei <> "" Then insertBild(datei)
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    Private Sub ClassImageTextElement_MouseDown(sender As Object, e As Input.MouseButtonEventArgs) Handles Me.PreviewMouseDown
        Try
            ' Clicking gives the label keyboard focus, which the Delete key handling and the focus
            ' highlight depend on.
            Focus()
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    Private Sub ClassImageTextElement_GotFocus(sender As Object, e As RoutedEventArgs) Handles Me.GotFocus
        Try
            ' The focus highlight comes from the application's style set, and LostFocus resets it
            ' to white.
            Background = actTextelement.actFormatierung.actApplikationUI.actStyleset.getTextStylex(ClassStyleSet.typTextStyles.styleSelectedAktiv).actBackgroundBrush
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    Private Sub ClassImageTextElement_LostFocus(sender As Object, e As RoutedEventArgs) Handles Me.LostFocus
        Try
            Background = Brushes.White
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    Private Sub ClassImageTextElement_PreviewKeyDown(sender As Object, e As Input.KeyEventArgs) Handles Me.PreviewKeyDown
        Try
            Select Case e.Key
            ' Delete empties the field value only if editing can begin, and only then marks the
            ' key as handled.
            Case Input.Key.Delete
                With actTextelement
                    If Not .beginEdit Then Exit Sub
                    .setValueX("")
                End With
                e.Handled = True
            End Select
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    Private Sub ClassImageTextElement_MouseDoubleClick(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles Me.MouseDoubleClick
        Try
            ' Without an image, double-click asks for a file to insert; with one, it opens the
            ' document's file.
            If actImage Is Nothing Then
                Dim bild As String = DateiAuswahl(False, "Bild auswählen", "",
                                                 "*.jpg",
                                                 "JPG|*.jpg|TIF|*.tif|PNG|*.png|BMP|*.bmp|GIF|*.gif|ICO|*.ico",
                                                 0, True, Nothing)
                If bild = "" Then Exit Sub
                insertBild(bild)
            Else
                openImage()
            End If
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    Private Sub actImage_MouseMove(sender As Object, e As Input.MouseEventArgs) Handles actImage.MouseMove
        Try
            ' Dragging with the left button held hands the document to dragDokument, with the
            ' flags set around that call.
            If e.LeftButton = Input.MouseButtonState.Pressed Then
                If actDokument Is Nothing Then Exit Sub
                If actDrag Then Exit Sub
                actDrag = True
                actIsDrag = True
                dragDokument(actImage, actDokument)
                actIsDrag = False
                actDrag = False
            End If
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    Public Sub doCopy()
        Try
            If actImage Is Nothing Then Exit Sub
            ' Copies the displayed bitmap to the clipboard.
            Clipboard.SetImage(CType(actImage.Source, Imaging.BitmapImage))
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

End Class
