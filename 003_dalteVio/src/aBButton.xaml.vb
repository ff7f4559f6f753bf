' A WPF button that shows an optional icon (actImage) and optional text (actText), and collapses
' each one when its value is empty. Most properties forward to those two child elements or to the
' base button's IsCancel, IsDefault and ToolTip. Icon keys are resolved through getIcon, and the
' key itself is kept in actImageIndex. Mouse enter and leave animate only the image. Option
' Compare Text makes string comparisons, including the empty checks, case-insensitive.
Option Compare Text

Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports elteTra

''' <summary>
''' Interaction logic for aBButton.xaml
''' </summary>
Partial Public Class aBButton
    Inherits Button
    ''' <summary>
    ''' Keeps the icon key last assigned, because actImage.Source holds only the resolved image and
    ''' imageSource must return the key.
    ''' </summary>
    Private actImageIndex As String

    Public Sub New()

        ' This call is required by the designer.
        Try
            InitializeComponent()

            ' Add any initialization after the InitializeComponent() call.
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub


    ''' <summary>
    ''' Assigns through the properties rather than the child elements so that empty values collapse
    ''' their element; for example, New("OK", "") shows only the text.
    ''' </summary>
    Public Sub New(ByVal btnText As String, ByVal bildIndex As String)

        ' This call is required by the designer.
        Try
            InitializeComponent()

            text = btnText
            imageSource = bildIndex
            ' Add any initialization after the InitializeComponent() call.
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    Public Property text() As String
        Get
            Return actText.Text
        End Get
        Set(ByVal value As String)
            actText.Text = value
            ' In VB, Nothing compares equal to "", so a null value also collapses the text block
            ' and it takes no layout space.
            If value = "" Then
                actText.Visibility = Visibility.Collapsed
            Else
                actText.Visibility = Visibility.Visible
            End If
        End Set

    End Property


    Public Property textWeight() As System.Windows.FontWeight
        Get
            Return actText.FontWeight
        End Get
        Set(ByVal value As System.Windows.FontWeight)
            actText.FontWeight = value
        End Set
    End Property

    Public Property textPadding() As Thickness
        Get
            Return actText.Margin
        End Get
        Set(ByVal value As Thickness)
            actText.Margin = value
        End Set
    End Property

    Public Property textWrapping() As TextWrapping
        Get
            Return actText.TextWrapping
        End Get
        Set(ByVal value As TextWrapping)
            actText.TextWrapping = value
        End Set
    End Property

    Public Property textColor() As Brush
        Get
            Return actText.Foreground
        End Get
        Set(ByVal value As Brush)
            actText.Foreground = value
        End Set
    End Property

    Public Property imageSource() As String
        Get
            Return actImageIndex
        End Get
        Set(ByVal value As String)
            actImageIndex = value
            ' getIcon is called even for an empty key; whatever it returns is hidden by the
            ' collapse below.
            actImage.Source = getIcon(actImageIndex)
            If value = "" Then
                actImage.Visibility = Visibility.Collapsed
            Else
                actImage.Visibility = Visibility.Visible
            End If

        End Set

    End Property

    ''' <summary>
    ''' A heavy button shows its text in bold.
    ''' </summary>
    Public Property isHeavy() As Boolean
        Get
            ' Reads True only for exactly Bold; a weight such as SemiBold or ExtraBold set through
            ' textWeight reads as not heavy.
            Return actText.FontWeight = FontWeights.Bold
        End Get
        Set(ByVal value As Boolean)
            actText.FontWeight = If(value, FontWeights.Bold, FontWeights.Normal)
        End Set
    End Property

    Public Property isCancelButton() As Boolean
        Get
            Return IsCancel
        End Get
        Set(ByVal value As Boolean)
            IsCancel = value
        End Set
    End Property

    ''' <summary>
    ''' Same as isCancelButton; both read and write the base IsCancel, so either name can be used
    ''' from XAML.
    ''' </summary>
    Public Property CancelButton() As Boolean
        Get
            Return IsCancel
        End Get
        Set(ByVal value As Boolean)
            IsCancel = value
        End Set
    End Property

    Public Property DefaultButton() As Boolean
        Get
            Return IsDefault
        End Get
        Set(ByVal value As Boolean)
            IsDefault = value
        End Set
    End Property

    ''' <summary>
    ''' The icon key, as for imageSource.
    ''' </summary>
    Public Property Icon() As String
        Get
            ' Goes through imageSource so that setting Icon also resolves the image and updates
            ' its visibility.
            Return imageSource
        End Get
        Set(ByVal value As String)
            imageSource = value
        End Set
    End Property

    Public Property ToolTipper() As String
        Get
            Return nzStr(ToolTip)
        End Get
        Set(ByVal value As String)
            ToolTip = value
        End Set
    End Property

    Private Sub aBButton_MouseEnter(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs) Handles Me.MouseEnter
        Try
            ' Only the image is animated; the text keeps its look on hover.
            animateMouseEnter(actImage)
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    Private Sub aBButton_MouseLeave(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs) Handles Me.MouseLeave
        Try
            animateMouseLeave(actImage)
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub
End Class
