' Provides an Image that loads its picture from an icon key through ModulIcons.getIcon. By default
' it is 16 by 16 with the shared shadow effect, and it animates on mouse enter and leave only
' while animate is True.
Imports dalteVio
Imports elteTra
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Input


Public Class ClassImage
    Inherits Image

    Public Const twSymbolGroesse As Integer = 16

    Private actAnimate As Boolean

    Public Property animate As Boolean
        Get
            Return actAnimate
        End Get
        Set(value As Boolean)
            actAnimate = value
        End Set
    End Property

    Private actImageSource As String

    ''' <summary>
    ''' Each set stores the key and reloads Source from ModulIcons.getIcon, so the key and the
    ''' picture stay paired.
    ''' </summary>
    Public Property imageSource As String
        Get
            Return actImageSource
        End Get
        Set(value As String)
            actImageSource = value
            Source = ModulIcons.getIcon(value)
        End Set
    End Property

    ''' <summary>
    ''' This constructor leaves Source unset and animate False, so the image does not animate until
    ''' animate is set.
    ''' </summary>
    Sub New()
        MyBase.New()
    End Sub

    Sub New(bildIndex As String, Optional ByVal dx As Double = twSymbolGroesse, Optional ByVal dy As Double = twSymbolGroesse,
            Optional ByVal animieren As Boolean = True)
        Try
            ' The key is set first. If loading the icon throws, the jump to the catch block skips
            ' animate, Width, Height and Effect.
            imageSource = bildIndex
            animate = animieren
            Width = dx
            Height = dy

            Effect = ModulControlAllgemein.shadowEffect

        Catch ex As Exception
            showError(ex)
        End Try
    End Sub


    Private Sub TreeViewItemAnimation_MouseEnter(ByVal sender As System.Object, e As MouseEventArgs) Handles MyBase.MouseEnter
        Try
            If actAnimate Then dalteVio.ModulControl.animateMouseEnter(Me)

        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    Private Sub TreeViewItemAnimation_MouseLeave(ByVal sender As System.Object, ByVal e As Input.MouseEventArgs) Handles MyBase.MouseLeave
        Try
            If actAnimate Then dalteVio.ModulControl.animateMouseLeave(Me)

        Catch ex As Exception
            showError(ex)
        End Try
    End Sub
End Class
