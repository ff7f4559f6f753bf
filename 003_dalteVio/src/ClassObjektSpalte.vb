' Describes one output column of an object list and produces its cell value for a given record. A
' column reads a bound property, the record's short info, or a formula whose {placeholders} are
' filled from the record and then evaluated. For a property nested under a query condition,
' getAbfrageZeile first walks from the list's top record through the objects linked by the parent
' conditions to the record that actually holds the property. getText and getValue share this
' navigation and differ only in returning text or the raw value.
Option Compare Text

Imports elteTra

Public Class ClassObjektSpalte
    Public actSpalten As ClassObjektSpalten
    Public actBezeichnung As String
    Public actBedingung As ClassBedingung = Nothing
    Public actEigenschaft As ClassObjektEigenschaft = Nothing
    Public actFormel As String = ""
    Public actKurzinfoSpalte As Boolean = False

    ''' <summary>
    ''' Property column: bedingung is Nothing for form columns, which are read directly from the top
    ''' record.
    ''' </summary>
    Public Sub New(spalten As ClassObjektSpalten, def As ClassObjektDefinition, bedingung As ClassBedingung, eigenschaft As ClassObjektEigenschaft, bezeichnung As String)
        Try
            actSpalten = spalten
            actBezeichnung = bezeichnung
            actBedingung = bedingung
            actEigenschaft = eigenschaft
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Formula column; a non-empty actFormel takes precedence over the other column kinds in
    ''' getText and getValue.
    ''' </summary>
    Public Sub New(spalten As ClassObjektSpalten, def As ClassObjektDefinition, bezeichnung As String, formel As String)
        Try
            actSpalten = spalten
            actBezeichnung = bezeichnung
            actFormel = formel
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    Public Sub New(spalten As ClassObjektSpalten, def As ClassObjektDefinition, bezeichnung As String, kurzinfoSpalte As Boolean)
        Try
            actSpalten = spalten
            actBezeichnung = bezeichnung
            actBedingung = Nothing
            actEigenschaft = Nothing
            actKurzinfoSpalte = kurzinfoSpalte
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    Public Function getAbfrageZeile(zeile As ClassObjektRecord) As ClassObjektRecord
        getAbfrageZeile = Nothing
        Try
            ' Without a condition, or for a top-level condition, the property belongs to the top
            ' record itself, so no navigation is needed.
            If actBedingung Is Nothing OrElse actBedingung.actSelektion.actVaterBedingung Is Nothing Then
                getAbfrageZeile = zeile
                Exit Function
            End If
            'Liste aller Vater-Selektionsknoten von jetzigem Selektionsknoten "actBedingung" bis "Nothing" aufbauen:
            Dim vaterBedingungen As New Collection
            Dim vaterBedingung As ClassBedingung = actBedingung
            Do Until vaterBedingung Is Nothing
                If vaterBedingungen.Count = 0 Then
                    vaterBedingungen.Add(vaterBedingung)
                Else
                    ' Inserting at position 1 reverses the upward walk, so the list runs from the
                    ' root condition down to actBedingung.
                    vaterBedingungen.Add(vaterBedingung, Nothing, 1)
                End If
                vaterBedingung = vaterBedingung.actSelektion.actVaterBedingung
            Loop
            'Liste mit Vater-Selektionsknoten von oben nach unten durchlaufen und passende Knoten suchen:
            For Each vaterBedingung In vaterBedingungen
                ' Example: for root condition A with child condition B (this column), the list is
                ' A, B. A moves zeile to the object linked through A's property, then B is reached
                ' and that object is returned.
                If vaterBedingung Is actBedingung Then
                    getAbfrageZeile = zeile
                    Exit Function
                End If
                Dim vaterEigenschaft As ClassObjektEigenschaft = zeile.actDefinition.findEigenschaft(vaterBedingung.actGebundenAn, True)
                ' A missing property or linked record leaves the result Nothing, so getText yields
                ' an empty string and getValue Nothing.
                If vaterEigenschaft Is Nothing Then Exit Try
                zeile = zeile.getObjektZeile(vaterEigenschaft, True, True, False, ModulObjTypConst.deleteAuswahl.nurAktive)
                If zeile Is Nothing Then Exit Try
            Next
        Catch ex As Exception
            showError(ex)
        End Try
    End Function

    Public Function getText(topZeile As ClassObjektRecord) As String
        getText = ""
        Try
            Dim zeile As ClassObjektRecord = getAbfrageZeile(topZeile)
            If zeile Is Nothing Then Exit Try
            If actFormel <> "" Then
                getText = nzStr(getFormelWert(zeile))
            Else
                If actKurzinfoSpalte Then
                    getText = zeile.getKurzinfo
                Else
                    getText = zeile.getText(actEigenschaft, False)
                End If
            End If
        Catch ex As Exception
            showError(ex)
        End Try
    End Function

    Private Function getFormelWert(zeile As ClassObjektRecord) As Object
        getFormelWert = Nothing
        Try
            Dim formel As String = actFormel
            ' Placeholders are replaced in a local copy, so actFormel stays intact for the next
            ' record; failures return a readable error string in place of a value.
            If Not actSpalten.actPlatzhalter.platzhalterErsetzenFormel(formel, zeile, Nothing, "{", "}", False, Nothing) Then Return "<Ungültiger Formel-Platzhalter: " & actFormel & ">"
            If Not eval(actSpalten.actPlatzhalter.actApplikation, formel, getFormelWert) Then Return "<Ungültige Formel: " & formel & ">"
        Catch ex As Exception
            showError(ex)
        End Try
    End Function

    Public Function getValue(topZeile As ClassObjektRecord) As Object
        getValue = Nothing
        Try
            Dim zeile As ClassObjektRecord = getAbfrageZeile(topZeile)
            If zeile Is Nothing Then Exit Try
            If actFormel <> "" Then
                getValue = getFormelWert(zeile)
            Else
                If actKurzinfoSpalte Then
                    getValue = zeile.getKurzinfo
                Else
                    getValue = zeile.getValue(actEigenschaft)
                End If
            End If
        Catch ex As Exception
            showError(ex)
        End Try
    End Function
End Class
