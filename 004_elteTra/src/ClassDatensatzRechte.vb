' Turns a semicolon-separated rights text into a collection of ClassDatensatzRecht entries keyed
' by user-group ID, writes that collection back out as text, and looks up one group's ClassRecht.
' Each entry has the form ID, colon, then four single digits, e.g. "G1:1203".
Option Compare Text

Public Class ClassDatensatzRechte

    Public actRights As New Collection

    Public Sub New(ByVal rechte As String)
        Dim recht As String
        Dim i As Integer
        Dim IDBenutzerGruppe As String
        Dim aktRecht As ClassRecht
        Dim aktListe As Collection
        Dim neuerDatensatzRecht As ClassDatensatzRecht

        Try
            aktListe = listeToCollection(rechte, ";", False, dbFeldTyp.typText, True)
            For Each recht In aktListe
                i = InStr(recht, ":")
                If i > 0 Then
                    IDBenutzerGruppe = Mid(recht, 1, i - 1)
                    ' InStr is 1-based and Substring is 0-based, so for "G1:1203" i is 3, the ID
                    ' is "G1" and Substring(3..6) yields 1, 2, 0, 3. Fewer than four characters or
                    ' a non-digit throws, which ends parsing.
                    aktRecht = New ClassRecht(CInt(recht.Substring(i, 1)), CInt(recht.Substring(i + 1, 1)), CInt(recht.Substring(i + 2, 1)), CInt(recht.Substring(i + 3, 1)))
                    neuerDatensatzRecht = New ClassDatensatzRecht(IDBenutzerGruppe, aktRecht)
                    ' A repeated group ID keeps only its last entry, which then sits at the end of
                    ' the order.
                    If actRights.Contains(neuerDatensatzRecht.actIDBenutzerGruppe) Then
                        actRights.Remove(neuerDatensatzRecht.actIDBenutzerGruppe)
                    End If
                    actRights.Add(neuerDatensatzRecht, neuerDatensatzRecht.actIDBenutzerGruppe)
                End If
            Next
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub


    Public Function toText() As String
        Dim recht As ClassDatensatzRecht
        Dim rechteText As String = ""

        Try
            ' Entries come out in insertion order joined by ";", and an empty collection gives "".
            For Each recht In actRights
                If rechteText <> "" Then rechteText &= ";"
                rechteText &= recht.toText
            Next
        Catch ex As Exception
            showError(ex)
        End Try

        Return rechteText
    End Function


    Public Function getRecht(ByVal IDBenutzerGruppe As String) As ClassRecht
        Dim aktRecht As ClassRecht = Nothing

        Try
            ' Returns Nothing when the group has no entry.
            If actRights.Contains(IDBenutzerGruppe) Then
                aktRecht = CType(actRights(IDBenutzerGruppe), ClassDatensatzRecht).actRecht
            End If
        Catch ex As Exception
            showError(ex)
        End Try

        Return aktRecht
    End Function

End Class
