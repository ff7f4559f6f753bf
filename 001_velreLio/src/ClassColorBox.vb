' Shows a colour value held by a text element as an integer, inside a dock panel made of a
' read-only text box and a picker button docked to the right. showDaten reads the element's value
' and hands it to showFarbe. showFarbe either paints the text box with that colour or, when it
' matches the placeholder, clears the background and writes "Standard". The button appears on
' focus or mouse-over while the element is not write-protected. The button or a double-click opens
' the colour dialog, and a chosen colour is written back through the text element; the Delete key
' resets the value to black.
Option Compare Text

Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media

Imports dalteVio
Imports elteTra

''' <summary>
''' Text-Element zum Anzeigen von Farben
''' </summary>
Public Class ClassColorBox
    Inherits DockPanel


    Public WithEvents actTextelement As ClassTextelement
    Public WithEvents actBefehl As Button
    Public WithEvents actTextbox As New TextBox
    ''' <summary>
    ''' When True, a colour equal to actStandardColorPlatzhalter is displayed as the word "Standard"
    ''' with no background instead of as a colour swatch.
    ''' </summary>
    Public actStandardColorCheck As Boolean
    Public actStandardColorPlatzhalter As Color


#Region "Initialisierung"

    ''' <summary>
    ''' Takes all layout settings from the text element's actFormatierung. Any exception is passed
    ''' to showError, so the panel may be left only partly built.
    ''' </summary>
    Public Sub New(ByVal textelement As ClassTextelement)

        Try

            actTextelement = textelement

            Dim formatierung As ClassTextelementFormatierung = textelement.actFormatierung

            Dim style As ClassTextStyle = formatierung.actApplikationUI.actStyleset.getTextStylex(ClassStyleSet.typTextStyles.styleSelectedAktiv)

            actStandardColorCheck = True
            If actStandardColorCheck Then
                actStandardColorPlatzhalter = Colors.Black
            End If

            If formatierung.actTooltip <> "" Then Me.ToolTip = formatierung.actTooltip

            If Not formatierung.actMenu Is Nothing Then Me.ContextMenu = formatierung.actMenu

            ' The button starts collapsed and is only shown by the focus and mouse handlers below;
            ' its height is one unit less than the style set's row height.
            actBefehl = createBefehl("78", formatierung.actApplikationUI.actStyleset.actHöhe, "Farbe auswählen")
            actBefehl.Visibility = Windows.Visibility.Collapsed
            actBefehl.Height = actTextelement.actFormatierung.actApplikationUI.actStyleset.actHöhe - 1

            ' The button is added before the text box because a DockPanel lets its last child fill
            ' the remaining space by default, so the text box takes all width left of the button.
            DockPanel.SetDock(actBefehl, Dock.Right)
            Me.Children.Add(actBefehl)

            actTextbox.BorderThickness = New Thickness(0)
            actTextbox.Padding = New Thickness(2, 0, 2, 0)
            ' Read-only, so the text box only displays; the value is changed through selectColor
            ' or the Delete key.
            actTextbox.IsReadOnly = True

            Me.Children.Add(actTextbox)

            showDaten()


        Catch ex As Exception
            showError(ex)
        End Try

    End Sub

#End Region

#Region "Anzeigen"

    Public Sub showDaten()
        Try

            ' nzInt turns the element's stored value into the integer colour number that showFarbe
            ' converts back into a Color.
            Me.showFarbe(nzInt(Me.actTextelement.getValueX))

        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    Private Sub showFarbe(ByVal nummer As Integer)

        Try
            Dim rgb As Color = fromArgbInt(nummer)

            Dim bg As Brush
            Dim text As String

            ' If the number converts to black (the placeholder), the background becomes Nothing
            ' and the text "Standard"; any other colour gets a SolidColorBrush and empty text.
            ' selectColor relies on this: empty text means the background is a SolidColorBrush.
            If actStandardColorCheck AndAlso isEqualColor(rgb, actStandardColorPlatzhalter) Then
                bg = Nothing
                text = "Standard"
            Else
                bg = New SolidColorBrush(rgb)
                text = ""
            End If

            Me.actTextbox.Background = bg
            Me.actTextbox.Text = text


        Catch ex As Exception
            showError(ex)
        End Try

    End Sub

#End Region

    Private Sub actTextelement_GotFocus(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles actTextelement.GotFocus
        Try
            ' Editing is offered only when the element is not write-protected.
            If Not Me.actTextelement.actFormatierung.actSchreibschutz Then Me.actBefehl.Visibility = Windows.Visibility.Visible
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    Private Sub actTextelement_LostFocus(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles actTextelement.LostFocus
        Try
            ' Keeps the button visible while keyboard focus is still somewhere inside the panel,
            ' such as on the button itself, so moving focus to it does not hide it.
            If Not Me.IsKeyboardFocusWithin Then Me.actBefehl.Visibility = Windows.Visibility.Collapsed
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    Private Sub ClassColorBox_MouseEnter(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs) Handles Me.MouseEnter
        Try
            If Not Me.actTextelement.actFormatierung.actSchreibschutz Then Me.actBefehl.Visibility = Windows.Visibility.Visible
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    Private Sub ClassColorBox_MouseLeave(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs) Handles Me.MouseLeave
        Try
            ' The same rule as on focus loss: mouse-out hides the button only when no keyboard
            ' focus is inside the panel.
            If Not Me.IsKeyboardFocusWithin Then Me.actBefehl.Visibility = Windows.Visibility.Collapsed
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub


    Private Sub actBefehl_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles actBefehl.Click

        Try

            Me.selectColor()

        Catch ex As Exception
            showError(ex)
        End Try


    End Sub

    Private Sub actLabel_MouseDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles actTextbox.MouseDoubleClick
        Try
            ' Marks the double-click as handled so it does not travel further up the element tree.
            e.Handled = True

            Me.selectColor()
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub


    Private Sub selectColor()
        Try
            Dim nummer As Integer
            Dim rgb As Color
            Dim customColors() As Integer = Nothing

            ' Nothing happens unless the text element agrees to enter edit mode.
            If Not Me.actTextelement.beginEdit Then Exit Sub

            ' Empty text means showFarbe set a SolidColorBrush, so the cast is valid; "Standard"
            ' means the dialog starts from the placeholder colour instead.
            If Me.actTextbox.Text = "" Then
                rgb = DirectCast(Me.actTextbox.Background, SolidColorBrush).Color
            Else
                rgb = actStandardColorPlatzhalter
            End If

            customColors = getCustomColorsFarbDialog()

            ' When FarbAuswahl returns False nothing is stored; otherwise rgb is read as the
            ' chosen colour. The custom colour list is saved only after a successful choice.
            If Not FarbAuswahl(Window.GetWindow(Me), rgb, customColors) Then Exit Sub

            nummer = toArgbInt(rgb)
            Me.showFarbe(nummer)

            Me.actTextelement.doSetValue(nummer)

            saveCustomColorsFarbDialog(customColors)

        Catch ex As Exception
            showError(ex)

        Finally
            ' Finally also runs after either Exit Sub inside the Try, so focus returns to the text
            ' element after a cancel, a refused edit or an error.
            Me.actTextelement.Focus()

        End Try

    End Sub

    Private Sub ClassColorBox_PreviewKeyDown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles Me.PreviewKeyDown

        Try

            'Löschen
            Select Case e.Key
                ' Delete stores the integer for black, which equals the placeholder colour;
                ' PreviewKeyDown tunnels, so the key is seen here before the child controls.
                Case Input.Key.Delete

                    If Not Me.actTextelement.beginEdit Then Exit Sub
                    Me.actTextelement.setValueX(toArgbInt(Colors.Black))
                    e.Handled = True

            End Select

        Catch ex As Exception
            showError(ex)

        End Try

    End Sub


End Class
