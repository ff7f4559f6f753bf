' Helpers for collections of property objects keyed by bound field name: sorting by name key,
' lookup, add, remove, and joining the bound fields into a comma list. Each helper catches its own
' exceptions and shows them instead of rethrowing.
Option Compare Text

Public Module ModulObjektEigenschaften

    ''' <summary>
    ''' Returns a new collection in ascending getNameKey order, and the input is left unchanged.
    ''' SortedList.Add throws on a duplicate name key. In that case the error is shown and the
    ''' still-empty result is returned.
    ''' </summary>
    Public Function sortEigenschaften(ByVal eigenschaften As Collection) As Collection
        Dim list As New SortedList

        Dim result As New Collection

        Try
            For Each eigenschaft As ClassObjektEigenschaft In eigenschaften
                list.Add(eigenschaft.getNameKey, eigenschaft)
            Next

            For Each eigenschaft As ClassObjektEigenschaft In list.Values
                addEigenschaft(result, eigenschaft)
            Next

        Catch ex As Exception

            showError(ex)

        End Try

        Return result

    End Function

    Public Function doFindEigenschaft(ByVal eigenschaften As Collection, ByVal key As String) As ClassObjektEigenschaft

        doFindEigenschaft = Nothing

        Try

            doFindEigenschaft = findCollection(eigenschaften, key)

        Catch ex As Exception

            showError(ex)

        End Try
    End Function

    Public Sub addEigenschaft(ByVal eigenschaften As Collection,
                                ByVal eigenschaft As ClassObjektEigenschaft,
                                Optional key As String = "")
        Try
            ' Without an explicit key, the bound field name becomes the key. removeEigenschaft and
            ' doFindEigenschaft look entries up by that key.
            If key = "" Then key = eigenschaft.actGebundenAn

            addCollection(eigenschaften, eigenschaft, key)

        Catch ex As Exception

            showError(ex)

        End Try
    End Sub

    Public Sub removeEigenschaft(ByVal eigenschaften As Collection, ByVal gebundenAn As String)

        Try
            'Wird innerhalb FOREACH LOOP verwendet wo Follower hinzugefügt werden, 
            'daher keine Exception wenn Feld nicht vorhanden
            If gebundenAn = "" Then Exit Sub

            eigenschaften.Remove(LCase(gebundenAn))

        Catch ex As Exception

            showError(ex)

        End Try
    End Sub

    ''' <summary>
    ''' Joins bound field names with commas, e.g. "Name,Ort", or "[Name],[Ort]" if getQuote yields
    ''' brackets. Returns "" for Nothing or an empty collection.
    ''' </summary>
    Public Function eigenschaftenToFelder(ByVal eigenschaften As Collection, ByVal inclPreSuffix As Boolean) As String

        Dim eigenschaft As ClassObjektEigenschaft
        Dim prefix, suffix As String

        eigenschaftenToFelder = ""


        Try

            If eigenschaften Is Nothing Then Exit Function

            If inclPreSuffix Then
                getQuote(prefix, suffix)
            Else
                prefix = ""
                suffix = ""
            End If

            For index As Integer = 1 To eigenschaften.Count
                eigenschaft = eigenschaften.Item(index)

                If eigenschaftenToFelder <> "" Then eigenschaftenToFelder &= ","

                eigenschaftenToFelder &= prefix & eigenschaft.actGebundenAn & suffix

            Next

        Catch ex As Exception

            showError(ex)

        End Try
    End Function


End Module
