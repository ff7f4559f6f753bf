' Shows a 16x16 icon and a text label side by side in a horizontal panel. The constructor builds
' both parts and can put the text before the icon. Later calls can replace the icon through
' ModulIcons.getIcon or change the label text. A double-click on the label is passed on as this
' panel's own MouseDoubleClick event. Every member sends exceptions to ModulMeldung.showError
' instead of throwing them to the caller.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports dalteVio
Imports elteTra

Public Class ClassLabelImage
    Inherits StackPanel

    Public Event MouseDoubleClick(ByVal sender As Object, ByVal e As MouseButtonEventArgs)

    Public WithEvents actTextLabel As ClassLabel = Nothing
    Public actImage As ClassImage = Nothing

    Public Sub New(ByVal text As String, ByVal ausrichtungX As HorizontalAlignment, ByVal style As ClassTextStyle, ByVal bildIndex As String, Optional ByVal textfarbe As Brush = Nothing, Optional ByVal imagePositionRight As Boolean = False, Optional ByVal animateImage As Boolean = True)

        Try

            ' When no text brush is given, the font brush of the style is used.
            If textfarbe Is Nothing Then
                textfarbe = style.actSchriftBrush
            End If
            Me.Orientation = Orientation.Horizontal

            actImage = New ClassImage(bildIndex, 16, 16, animateImage)
            Me.Children.Add(actImage)

            actTextLabel = New ClassLabel(text, ausrichtungX, style, textfarbe)
            actTextLabel.Margin = New Thickness(8, 0, 0, 0)
            ' Only the label's own right padding is kept, so the text begins exactly at the 8-unit
            ' gap set by the margin.
            actTextLabel.Padding = New Thickness(0, 0, actTextLabel.Padding.Right, 0)
            If imagePositionRight Then
                ' Inserting at index 0 puts the label in front of the icon, because the icon was
                ' already added.
                Me.Children.Insert(0, actTextLabel)
            Else
                Me.Children.Add(actTextLabel)
            End If

        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")
        End Try

    End Sub

    Public Sub setBildIndex(ByVal bildIndex As String)

        Try

            actImage.Source = ModulIcons.getIcon(bildIndex)

        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")
        End Try

    End Sub

    Public Sub setText(ByVal Text As String)

        Try
            actTextLabel.setText(Text)
        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")
        End Try

    End Sub

    Public Function getText() As String

        Dim getText_Error As String = ""

        Try
            getText_Error = actTextLabel.getText()
        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")
        End Try

        ' Stays "" when the label call throws, so callers cannot tell a failure from empty text.
        Return getText_Error

    End Function

    Private Sub actTextLabel_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs) Handles actTextLabel.MouseDoubleClick

        Try
            ' The label is passed on as sender, not this panel.
            RaiseEvent MouseDoubleClick(sender, e)
        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")
        End Try

    End Sub

End Class
