Option Compare Text
Imports elteTra
Imports dalteVio

Public Module ModulMakroInfo

    ''' <summary>
    ''' A non-empty info text wins; otherwise a path such as "a\b\Report.abm" gives "Report".
    ''' </summary>
    Public Function getInfo(datei As String, info As String) As String
        getInfo = ""
        Try
            If info <> "" Then
                getInfo = info
            Else
                getInfo = cutExtension(getName(datei, "\"))
            End If
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Function

    ''' <summary>
    ''' Collects macros from the given definition upward through each actAbleitungVater, using that
    ''' level's image, then adds the general macros with "cpu_run.ico"; the most specific entries
    ''' come first.
    ''' </summary>
    Public Function getMakroInfos(applikation As ClassApplikation, def As ClassObjektDefinition) As Collection
        getMakroInfos = New Collection
        Try
            While Not def Is Nothing
                Dim mks = applikation.getMakros(def)
                ' If any level returns Nothing, collection stops there and the general macros are
                ' skipped too, so the list holds only the levels gathered so far.
                If mks Is Nothing Then Exit Function
                For Each mk As String In mks
                    Dim mkInfo As New ClassMakroInfo(mk, def.actBildIndex)
                    getMakroInfos.Add(mkInfo)
                Next
                def = def.actAbleitungVater
            End While
            Dim mks2 = applikation.getMakros(Nothing)
            If mks2 Is Nothing Then Exit Function
            For Each mk As String In mks2
                Dim mkInfo As New ClassMakroInfo(mk, "cpu_run.ico")
                getMakroInfos.Add(mkInfo)
            Next

        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Function

End Module
