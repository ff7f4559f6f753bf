' Builds an SQL IN condition on feld that limits records to the listed user IDs plus the given
' user.
Option Compare Text

Public Module ModulUserFilter
    Public Function doGetUserSelektion(IDBenutzer As String, userListe As Collection, feld As String) As String
        Dim i As Integer
        Dim idList As String = ""
        Dim id As String
        doGetUserSelektion = ""

        Try
            ' An empty list yields 1=0, which matches no rows, not even the user's own.
            If userListe.Count = 0 Then
                doGetUserSelektion = "1=0"
                Exit Function
            End If

            For i = 1 To userListe.Count
                id = nzStr(userListe(i))
                If idList <> "" Then idList = idList & ","
                idList = idList & "'" & Replace(id, "'", "''") & "'"
            Next

            ' The user's own ID is appended when the collection lacks it, so their own records
            ' stay included.
            If userListe.Contains(IDBenutzer) = False Then
                If idList <> "" Then idList = idList & ","
                idList = idList & "'" & Replace(IDBenutzer, "'", "''") & "'"
            End If


            doGetUserSelektion = doGetUserSelektion & feld & " IN (" & idList & ")"

        Catch ex As Exception
            showError(ex)
        End Try

    End Function
End Module
