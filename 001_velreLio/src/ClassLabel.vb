Option Compare Text
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports elteTra
Imports dalteVio

Public Class ClassLabel
    Inherits Label


    ''' -------------------------------------------------------------------------------------
    ''' <summary>
    ''' Erzeugt ein Label aufgrund des definierten Textstils
    ''' </summary>
    ''' <param name="text"></param>
    ''' <param name="ausrichtungX"></param>
    ''' <param name="style"></param>
    ''' <param name="textfarbe">falls Nothing, wird die Textfarbe des Style verwendet</param>
    ''' <remarks></remarks>
    ''' -------------------------------------------------------------------------------------
    Public Sub New(text As String,
                   ausrichtungX As HorizontalAlignment,
                   style As ClassTextStyle, Optional textfarbe As Brush = Nothing)
        MyBase.New()
        Try
            ' Without textfarbe, the style's font brush is used.
            If textfarbe Is Nothing Then textfarbe = style.actSchriftBrush

            ' Default padding is 2 on the left and right. ClassExpander overwrites it after
            ' construction.
            Padding = New Thickness(2, 0, 2, 0)
            VerticalContentAlignment = VerticalAlignment.Center
            setTextFormat(Me, ausrichtungX, style, textfarbe)
            setText(text)

        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    ''' -------------------------------------------------------------------------------------
    ''' <summary>
    ''' setzt den Text des Labels
    ''' </summary>
    ''' <param name="Text"></param>
    ''' -------------------------------------------------------------------------------------
    Public Sub setText(ByVal Text As String)
        Try
            ' The text passes through checkLabelText before it is shown.
            Content = checkLabelText(Text)

        Catch ex As Exception
            showError(ex)
        End Try

    End Sub

    '''-------------------------------------------------------------------------------------------
    ''' <summary>
    ''' gibt den Text des Labels aus
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    '''-------------------------------------------------------------------------------------------
    Public Overloads Function getText() As String
        Dim erg = ""
        Try
            ' Turns each "__" back into "_". A WPF Label shows an underscore only when it is
            ' doubled, because a single one marks an access key. Example: content "A__B"
            ' returns "A_B".
            erg = Replace(nzStr(Content), "__", "_")

        Catch ex As Exception
            showError(ex)
        End Try
        Return erg
    End Function


End Class
