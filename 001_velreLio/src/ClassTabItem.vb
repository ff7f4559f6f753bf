' A tab whose header may carry an image that is animated when the mouse enters or leaves the tab.
' The image is tracked in actImage, which each constructor and setter keeps in step with the
' header. The mouse handlers pass it to ModulControl for the animation.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports dalteVio
Imports elteTra

Public Class ClassTabItem
    Inherits TabItem
    Private actImage As ClassImage

    ''' <summary>
    ''' Leaves actImage as Nothing until setKopfImage is called.
    ''' </summary>
    Public Sub New()
        Try

        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub
    Public Sub New(kopf As Object, bild As ClassImage)
        Try
            Header = kopf
            actImage = bild

        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub
    ''' <summary>
    ''' Builds the header as a ClassLabelImage using the style set's register text style, with
    ''' bildIndex selecting the image, and takes that label's image for the hover animation.
    ''' </summary>
    Public Sub New(styleSet As ClassStyleSet, text As String, Optional bildIndex As String = "55", Optional inhalt As FrameworkElement = Nothing)
        Try
            Dim text1 As ClassTextStyle
            text1 = styleSet.getTextStylex(ClassStyleSet.typTextStyles.styleRegister)
            Dim labelImage As New ClassLabelImage(text, HorizontalAlignment.Left, text1, bildIndex, Nothing, False, True)
            Header = labelImage
            Content = inhalt
            actImage = labelImage.actImage
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub
    ''' <summary>
    ''' Lets a caller pair any header object with the image to animate.
    ''' </summary>
    Public Sub setKopfImage(kopf As Object, bild As ClassImage)
        Try
            Header = kopf
            actImage = bild

        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub
    ''' <summary>
    ''' Works only when the header is a ClassLabelImage, as the styled constructor builds it; other
    ''' headers are left unchanged. actImage is read again after the index change so the animation
    ''' uses the new image.
    ''' </summary>
    Public Sub setImage(bild As String)
        Try
            Dim labelImage As ClassLabelImage = TryCast(Header, ClassLabelImage)
            If labelImage Is Nothing Then Exit Sub
            labelImage.setBildIndex(bild)
            actImage = labelImage.actImage
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub
    Private Sub ExpanderAnimation_MouseEnter(sender As Object, e As MouseEventArgs) Handles MyBase.MouseEnter
        Try
            dalteVio.ModulControl.animateMouseEnter(actImage)
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub
    Private Sub ExpanderAnimation_MouseLeave(sender As Object, e As MouseEventArgs) Handles MyBase.MouseLeave
        Try
            dalteVio.ModulControl.animateMouseLeave(actImage)
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub


End Class
