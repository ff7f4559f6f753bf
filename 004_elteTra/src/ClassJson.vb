' A dictionary filled from a JSON object string: JavaScriptSerializer parses it and each top-level
' pair is copied in. Parse or cast failures go to showError and leave the dictionary empty.
Imports System.Web.Script.Serialization
Imports System.Collections.Generic

Public Class ClassJson

    Inherits Dictionary(Of String, Object)

    Public Sub New(jsonstring As String)
        Try
            Dim jss = New JavaScriptSerializer()
            Dim d As Dictionary(Of String, Object) = CType(jss.DeserializeObject(jsonstring), Dictionary(Of String, Object))
            For Each item As KeyValuePair(Of String, Object) In d
                Add(item.Key, item.Value)
            Next
        Catch ex As Exception
            showError(ex, 0)
        End Try
    End Sub

End Class
