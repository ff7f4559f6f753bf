Option Compare Text

Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports elteTra


Public Class aBNumericUpDown


#Region "Eigenschaften"

    Public Property textAlignment As HorizontalAlignment
        Get
            ' The alignment is stored on the inner text box itself, so no separate field holds it.
            Return Me.txtValue.HorizontalAlignment
        End Get
        Set(value As HorizontalAlignment)
            Me.txtValue.HorizontalAlignment = value
        End Set
    End Property

    Public Property aBFlowDirection As FlowDirection
        Get
            ' The direction is derived from the docking side of the spin bar: docked left reads as
            ' LeftToRight, and any other side reads as RightToLeft.
            If (DockPanel.GetDock(Me.actScrollUpDown) = Dock.Left) Then
                Return FlowDirection.LeftToRight
            Else
                Return FlowDirection.RightToLeft
            End If
        End Get
        Set(value As FlowDirection)
            ' Any value other than LeftToRight docks the spin bar on the right.
            If value = FlowDirection.LeftToRight Then
                DockPanel.SetDock(Me.actScrollUpDown, Dock.Left)
            Else
                DockPanel.SetDock(Me.actScrollUpDown, Dock.Right)
            End If
        End Set
    End Property

    Public Property maximum As Double
        Get
            ' Maximum and minimum are kept on the spin bar, and the scrollValue setter clamps
            ' against them.
            Return Me.actScrollUpDown.Maximum
        End Get
        Set(value As Double)
            Me.actScrollUpDown.Maximum = value
        End Set
    End Property

    Public Property minimum As Double
        Get
            Return Me.actScrollUpDown.Minimum
        End Get
        Set(value As Double)
            Me.actScrollUpDown.Minimum = value
        End Set
    End Property

    Public Property scrollValue As Double
        Get
            Return Me.actScrollUpDown.Value
        End Get
        Set(value As Double)
            ' The value is clamped into the spin bar range before it is stored. For example, with
            ' minimum 0 and maximum 10, setting 15 stores 10 and the box shows the text of 10.
            If value < Me.actScrollUpDown.Minimum Then
                value = Me.actScrollUpDown.Minimum
            ElseIf value > Me.actScrollUpDown.Maximum Then
                value = Me.actScrollUpDown.Maximum
            End If

            Me.actScrollUpDown.Value = value
            ' Writing the text raises txtValue_TextChanged again. That handler stops there because
            ' the parsed text now equals scrollValue.
            Me.txtValue.Text = nzStr(value)
            ' Clearing the selection and placing the caret after the last character keeps further
            ' typing appended at the end after the text is replaced.
            Me.txtValue.SelectionLength = 0
            Me.txtValue.SelectionStart = Me.txtValue.Text.Length
        End Set
    End Property

#End Region


#Region "Ereignisse"
    Private Sub actScrollUpDown_Scroll(sender As Object, e As System.Windows.Controls.Primitives.ScrollEventArgs) Handles actScrollUpDown.Scroll
        Try
            ' The spin bar's new position goes through the setter, so the value is clamped and the
            ' text box shows it.
            Me.scrollValue = e.NewValue
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    Private Sub txtValue_PreviewTextInput(sender As Object, e As System.Windows.Input.TextCompositionEventArgs) Handles txtValue.PreviewTextInput
        Try
            ' Setting Handled to True rejects the typed characters before they reach the box.
            e.Handled = Not checkTextInput(e.Text)
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    Private Sub txtValue_TextChanged(sender As Object, e As System.Windows.Controls.TextChangedEventArgs) Handles txtValue.TextChanged
        Try
            Dim text As String = Me.txtValue.Text
            ' A lone sign is not parsed yet, so the user can type the sign first and the digits
            ' after it.
            If (text = Globalization.NumberFormatInfo.CurrentInfo.NegativeSign) Or (text = Globalization.NumberFormatInfo.CurrentInfo.PositiveSign) Then
                Exit Sub
            ElseIf scrollValue = CDblX(text) Then
                Exit Sub
            End If
            scrollValue = CDblX(text)
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

#End Region

#Region "Funktionen"

    ''' <summary>
    ''' Input is accepted if it is exactly one negative sign, positive sign or decimal separator of
    ''' the current culture, or if it holds only digits. An empty string also passes, because the
    ''' loop never runs.
    ''' </summary>
    Private Function checkTextInput(input As String) As Boolean
        Dim result As Boolean = False

        Try

            If (input = Globalization.NumberFormatInfo.CurrentInfo.NegativeSign) Or (input = Globalization.NumberFormatInfo.CurrentInfo.NumberDecimalSeparator) Or (input = Globalization.NumberFormatInfo.CurrentInfo.PositiveSign) Then
                result = True
                Return result
            Else
                For Each ch In input
                    If Not Char.IsDigit(ch) Then
                        Return result
                    End If
                Next

                result = True
            End If

        Catch ex As Exception
            showError(ex, 0, "")
        End Try

        Return result
    End Function


#End Region

#Region "Konstruktor"

    Public Sub New()

        ' Dieser Aufruf ist für den Designer erforderlich.
        Try
            InitializeComponent()

            '// Standardwerte setzen
            maximum = Double.MaxValue
            minimum = Double.MinValue

            ' Minimum and maximum default to the full Double range above, so no value is clamped
            ' until a caller narrows them. The design-time text becomes the start value only if it
            ' passes the same input check.
            If checkTextInput(Me.txtValue.Text) Then
                scrollValue = CIntX(txtValue.Text)
            End If
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.

    End Sub

#End Region

End Class
