' Builds a group box whose header is either an object the caller supplies or a label with an icon
' made from a style set. It keeps that header's image so that hovering anywhere over the box
' animates the icon through the dalteVio module.
Imports System.Windows
Imports System.Windows.Controls
Imports elteTra
Imports dalteVio
Imports System.Windows.Input

Public Class ClassGroupBox
    Inherits GroupBox


    ''' <summary>
    ''' This is the icon animated on hover. It is set by both constructors: taken as passed in the
    ''' first, or taken from the generated header label in the second.
    ''' </summary>
    Private actImage As ClassImage

    ''' <summary>
    ''' This constructor sets the header as given and stores the image without touching content or
    ''' width.
    ''' </summary>
    Sub New(ByVal kopf As Object, ByVal bild As ClassImage)
        Try
            Header = kopf
            actImage = bild

        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    Sub New(ByVal styleSet As ClassStyleSet, ByVal text As String,
            Optional ByVal bildIndex As String = "55",
            Optional ByVal textStyle As ClassTextStyle = Nothing,
            Optional ByVal inhalt As FrameworkElement = Nothing,
            Optional dx As Double = 0,
            Optional ByVal ausrichtungX As HorizontalAlignment = Windows.HorizontalAlignment.Left)
        Try
            ' If no text style is given, the highlighted text style of the style set is used. A
            ' content element gets a 2-unit margin on every side. The width is only fixed when dx
            ' is not 0.
            If textStyle Is Nothing Then textStyle = styleSet.getTextStylex(ClassStyleSet.typTextStyles.styleTextHervorgehoben)
            If inhalt IsNot Nothing Then inhalt.Margin = New Thickness(2, 2, 2, 2)
            Dim kopf As New ClassLabelImage(text, ausrichtungX, textStyle, bildIndex, Nothing, False, True)
            Header = kopf
            Content = inhalt
            If dx <> 0.0 Then
                Width = dx
            End If
            actImage = kopf.actImage
        Catch ex As Exception
            showError(ex)
        End Try

    End Sub

    Private Sub GroupBox_MouseEnter(ByVal sender As System.Object, e As Input.MouseEventArgs) Handles MyBase.MouseEnter
        Try
            dalteVio.ModulControl.animateMouseEnter(actImage)

        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    Private Sub GroupBox_MouseLeave(ByVal sender As System.Object, ByVal e As Input.MouseEventArgs) Handles MyBase.MouseLeave
        Try
            dalteVio.ModulControl.animateMouseLeave(actImage)

        Catch ex As Exception
            showError(ex)
        End Try

    End Sub

End Class
