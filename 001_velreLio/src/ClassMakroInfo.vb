Imports elteTra

''' <summary>
''' Pairs a macro file with the image shown for it in the macro menu; both values are stored as
''' given.
''' </summary>
Public Class ClassMakroInfo
    Public actDatei As String
    Public actBildIndex As String
    Sub New(datei As String, bildIndex As String)
        Try
            actDatei = datei
            actBildIndex = bildIndex
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub
End Class
