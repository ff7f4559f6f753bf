''' <summary>
''' loadPara reads a file through loadText, optionally decoded, into a CRLF-separated
''' ClassParameter, and returns Nothing on failure.
''' </summary>
Public Module ModulParameter

    Public Function loadPara(ByVal datei As String, ByVal dekodieren As Boolean) As ClassParameter
        loadPara = Nothing
        Try
            Dim inhalt As String = loadText(datei, dekodieren)
            loadPara = New ClassParameter(inhalt)
        Catch ex As Exception
            showError(ex, 0)
        End Try
    End Function

End Module
