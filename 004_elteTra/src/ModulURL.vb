Imports System.Web

''' <summary>
''' Allgemeine Sachen zum URL-Handling
''' </summary>
Public Module ModulURL

    ''' <summary>
    ''' URL-Encode-Funktion
    ''' </summary>
    ''' <param name="daten">Daten, die URL-kodiert werden sollen</param>
    Function URLEncodeEx(ByVal daten As String) As String
        URLEncodeEx = ""
        Try
            ' Spaces become "+" rather than "%20", and text is encoded as UTF-8. Nothing input
            ' gives Nothing.
            URLEncodeEx = System.Web.HttpUtility.UrlEncode(daten)
        Catch err As Exception
            showError(err, 0, "")
        End Try
    End Function

End Module
