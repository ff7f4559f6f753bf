''' <summary>
''' Pairs a user-group ID with its rights. copy builds a new instance around actRecht.copy, so
''' changing one copy's rights leaves the other unchanged. toText joins the ID, a colon and the
''' rights text.
''' </summary>
Public Class ClassDatensatzRecht
    Public actIDBenutzerGruppe As String = ""
    Public actRecht As ClassRecht

    Public Sub New(ByVal IDBenutzerCruppe As String, ByVal recht As ClassRecht)
        Try
            actIDBenutzerGruppe = IDBenutzerCruppe
            actRecht = recht
        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")
        End Try
    End Sub

    Public Function copy() As ClassDatensatzRecht
        copy = New ClassDatensatzRecht(actIDBenutzerGruppe, actRecht.copy)
    End Function

    Public Function toText() As String
        toText = ""
        Try
            toText = actIDBenutzerGruppe & ":" & actRecht.toText
        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")
        End Try
    End Function
End Class
