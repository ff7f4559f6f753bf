' Makes list box entries whose hover animation plays on an icon. The entry's content is either a
' header object from the caller with a separately supplied image, or a ClassLabelImage built from
' a text and an icon key. In both cases the stored image is the one that the MouseEnter and
' MouseLeave handlers animate.
Imports System.Windows
Imports System.Windows.Controls
Imports dalteVio
Imports elteTra

Public Class ClassListBoxItem
    Inherits ListBoxItem

    Private actImage As ClassImage

    ''' <summary>
    ''' The image is only stored as the animation target and is not added to the content, so the
    ''' caller must place it inside kopf if it should be visible.
    ''' </summary>
    Public Sub New(ByVal kopf As Object, ByVal bild As ClassImage)
        Try
            Me.Content = kopf
            actImage = bild
        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")
        End Try
    End Sub

    Public Sub New(ByVal style As ClassTextStyle, ByVal text As String, Optional ByVal bildIndex As String = "")

        Try
            Dim LI As ClassLabelImage

            ' Text is left-aligned, the style's brush is used, the icon comes before the text, and
            ' icon animation is turned on.
            LI = New ClassLabelImage(text, HorizontalAlignment.Left, style, bildIndex, Nothing, False, True)

            Me.Content = LI
            actImage = LI.actImage
        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")
        End Try

    End Sub


    ''' <summary>
    ''' Hovering animates the icon held in actImage; leaving the item runs the matching reverse call
    ''' below.
    ''' </summary>
    Private Sub ExpanderAnimation_MouseEnter(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles Me.MouseEnter

        Try
            dalteVio.ModulControl.animateMouseEnter(actImage)
        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")
        End Try

    End Sub

    Private Sub ExpanderAnimation_MouseLeave(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles Me.MouseLeave

        Try
            dalteVio.ModulControl.animateMouseLeave(actImage)
        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")
        End Try

    End Sub

End Class
