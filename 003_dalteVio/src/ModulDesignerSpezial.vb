Imports elteTra
Imports elteTra.ModulMeldung
Imports elteTra.ModulDatentypenSystem

''' <summary>
''' enthält individuelle Sonderfunktionen speziell für einzelne Entwicklerkunden:
''' </summary>
Public Module ModulDesignerSpezial
#Region "Funktionen Kunde:"

#End Region

#Region "Basisfunktionen:"
    ''' <summary>
    ''' prüft, ob Eigenschaft inkl. Ableitungen definiert ist
    ''' </summary>
    ''' <param name="def"></param>
    ''' <param name="gebundenAn"></param>
    ''' <returns></returns>
    Public Function eigenschaftInAbleitungenDefiniert(def As ClassObjektDefinition, gebundenAn As String) As Boolean
        ' Searches recursively: True if this definition or a derivation at any depth finds a
        ' property bound to gebundenAn. A missing derivation list or an exception gives False.
        Dim result As Boolean = False

        Try
            If Not def.findEigenschaft(gebundenAn) Is Nothing Then
                result = True
            Else
                Dim liste As Collection = def.getAbleitungen
                If liste Is Nothing Then Exit Try
                For Each defAbleit As ClassObjektDefinition In liste
                    If eigenschaftInAbleitungenDefiniert(defAbleit, gebundenAn) Then
                        result = True : Exit Try
                    End If
                Next
            End If
        Catch ex As Exception
            showError(ex)
        End Try

        Return result
    End Function

    ''' <summary>die gesuchte Eigenschaft ist user-definierbar</summary>
    Public Function isUserDefinableField(db As ClassDatenbank, IDObjekt As String, gebundenAn As String) As Boolean
        Dim result As Boolean
        Dim where As String
        Dim wert As Object = Nothing
        result = False
        Try
            ' Doubling single quotes keeps the value inside the SQL string literal.
            where = "system_ID='" + Replace(IDObjekt, "'", "''") + "'"
            ' PATINDEX returns the 1-based position of the first match, or 0. Wildcard characters
            ' in gebundenAn are bracketed, and the name must be bounded by non-name characters.
            Dim field As String = "PATINDEX('%[^A-Za-z0-9_]" + Replace(Replace(Replace(Replace(gebundenAn, "'", "''"), "[", "[[]"), "_", "[_]"), "%", "[%]") + "[^A-Za-z0-9_]%', ' ' + not_userdefineable_fields + ' ')"
            ' If the lookup fails, result stays False, meaning "not user-definable".
            If db.dLookupSel("Objects", field, where, wert, Nothing) = False Then Exit Try
            result = nzInt(wert) = 0 'eigenschaft in not_userdefineable_fields nicht gefunden
        Catch ex As Exception
            showError(ex)
        End Try

        Return result
    End Function
#End Region
End Module
