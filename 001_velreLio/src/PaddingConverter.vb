' Scales a Thickness by a factor passed as the converter parameter, usable directly in XAML
' because the converter is also a markup extension. ProvideValue hands every XAML use the same
' shared instance, which is created on first use.
Imports System.Windows
Imports System.Windows.Markup
Imports elteTra

''' <summary>
''' Konvertiert ein Padding abhängig vom Parameter.
''' </summary>
Public Class PaddingConverter
    Inherits MarkupExtension
    Implements System.Windows.Data.IValueConverter

    ''' <summary>
    ''' Created lazily in ProvideValue and shared by all uses; the converter keeps no per-use state.
    ''' </summary>
    Private Shared actConverterInstanz As PaddingConverter

    Public Overrides Function ProvideValue(ByVal serviceProvider As IServiceProvider) As Object
        Dim objekt As Object = Nothing

        Try

            'Überprüfen, ob Instanz schon erstellt wurde
            If (actConverterInstanz Is Nothing) Then
                actConverterInstanz = New PaddingConverter
            End If

            objekt = actConverterInstanz

        Catch ex As Exception
            showError(ex)
        End Try

        Return objekt

    End Function

    Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
        Dim objekt As Object = Nothing

        Try

            Dim borderThickness As Thickness = CType(value, Thickness)
            ' Each side is multiplied by the parameter, so Thickness 1,2,1,2 with parameter 2
            ' becomes 2,4,2,4. A value that is not a Thickness, or a parameter CDbl cannot
            ' convert, is reported via showError, and Nothing is returned.
            objekt = New Thickness(borderThickness.Left * CDbl(parameter), borderThickness.Top * CDbl(parameter), borderThickness.Right * CDbl(parameter), borderThickness.Bottom * CDbl(parameter))

        Catch ex As Exception
            showError(ex)
        End Try

        Return objekt

    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        Dim objekt As Object = Nothing

        Try

            Dim borderThickness As Thickness = CType(value, Thickness)
            ' This is the inverse of Convert: dividing by the same parameter turns 2,4,2,4 back
            ' into 1,2,1,2.
            objekt = New Thickness(borderThickness.Left / CDbl(parameter), borderThickness.Top / CDbl(parameter), borderThickness.Right / CDbl(parameter), borderThickness.Bottom / CDbl(parameter))

        Catch ex As Exception
            showError(ex)
        End Try

        Return objekt

    End Function

End Class
