' Pairs a source and a target encoding value, both held untyped as Object; kopie builds a new
' instance from the same two values.
Imports elteTra

Public Class ClassKodierung
    Public actQuellKodierung
    Public actZielKodierung
    Public Sub New(ByVal quellKodierung, ByVal zielKodierung)
        Try
            actQuellKodierung = quellKodierung
            actZielKodierung = zielKodierung
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Passes the two values to the constructor as they are, so a reference-type value is shared
    ''' between original and copy.
    ''' </summary>
    Public Function kopie() As ClassKodierung
        Dim retKodierung As ClassKodierung = Nothing

        Try
            retKodierung = New ClassKodierung(actQuellKodierung, actZielKodierung)
        Catch ex As Exception
            showError(ex)
        End Try

        Return retKodierung
    End Function
End Class
