''' <summary>
''' Restricts records to owners from a user list. With filtering off, hatSchnittmenge accepts any
''' owner string and getUserSelektion returns an empty condition. With filtering on, an owner list
''' matches when any of its IDs is a key in the user list. The selection is built by
''' doGetUserSelektion on system_IDUserGroupOwner and, if asked, also lets records without an owner
''' through. A Nothing list becomes an empty Collection, so with filtering on and no list,
''' hatSchnittmenge matches nothing.
''' </summary>
Public Class ClassUserFilter
    Public actUseFilter As Boolean
    Public actShowRecordsOhneUser As Boolean
    Public actUserListe As Collection
    Sub New(useFilter As Boolean, liste As Collection, ShowRecordsOhneUser As Boolean)
        Try
            actUseFilter = useFilter
            actShowRecordsOhneUser = ShowRecordsOhneUser
            If liste Is Nothing Then
                actUserListe = New Collection
            Else
                actUserListe = liste
            End If

        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    Public Function hatSchnittmenge(besitzerIDs As String) As Boolean
        hatSchnittmenge = False
        Try
            If Not actUseFilter Then
                hatSchnittmenge = True
                Exit Function
            End If
            ' Owner IDs here are separated by semicolons, while ClassBenutzer reads its user list
            ' with commas.
            Dim colBesitzer As Collection = listeToCollection(besitzerIDs, ";", False, dbFeldTyp.typText, True)
            For Each besitzerID As String In colBesitzer
                If actUserListe.Contains(besitzerID) Then
                    hatSchnittmenge = True
                    Exit Function
                End If
            Next


        Catch ex As Exception
            showError(ex)
        End Try
    End Function

    Public Function getUserListe() As Collection
        getUserListe = actUserListe

    End Function

    Public Function getUserSelektion(IDBenutzer As String) As String
        getUserSelektion = ""
        Try
            If Not actUseFilter Then Exit Function
            getUserSelektion = doGetUserSelektion(IDBenutzer, actUserListe, "system_IDUserGroupOwner")
            If actShowRecordsOhneUser Then
                getUserSelektion = getUserSelektion & " OR system_IDUserGroupOwner is null"
            End If


        Catch ex As Exception
            showError(ex)
        End Try
    End Function
End Class
