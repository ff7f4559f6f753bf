Option Compare Text
Imports elteTra
Imports dalteVio

Public Module ModulMakro
    ''' <summary>
    ''' Loads the macro text through the application, returning Nothing for empty content or any
    ''' extension other than "abm" (case ignored under Option Compare Text).
    ''' </summary>
    Public Function newMakro(applikation As ClassApplikation, datei As String) As ClassMakro

        Dim mk As ClassMakro = Nothing
        Try
            Dim inhalt As String = applikation.loadTextServer(datei, False)
            If inhalt = "" Then Exit Function

            If getExtension(datei) = "abm" Then
                mk = New ClassMakro(inhalt)
            End If
            Return mk
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Function

End Module
