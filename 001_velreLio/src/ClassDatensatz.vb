' Abstract base for one data record that keeps its field values in a dictionary keyed by field
' name, together with the object definition describing those fields. Each constructor seeds a
' fresh GUID under system_ID and the definition's object ID under system_idObject. insertValue
' never overwrites, so setValue removes an entry before inserting it again. copyToRecord maps
' stored fields through the definition onto a target record's bound columns, and werteVorhanden
' reports whether any real data is present. Every member catches its own exceptions and reports
' them through showError, so callers get default return values instead of exceptions.
Option Compare Text

Public MustInherit Class ClassDatensatz
    Public actSatz As ClassSatz
    ''' <summary>
    ''' Parent record; stays Nothing unless a caller assigns it.
    ''' </summary>
    Public actVaterDatensatz As ClassDatensatz = Nothing
    Public actDefinition As elteTra.ClassObjektDefinition
    Public actQuellID As String

    Public actDatensatzNr As Integer

    ''' <summary>
    ''' getValue and del read or remove an entry under the lowercased name once ContainsKeyEx has
    ''' matched it.
    ''' </summary>
    Protected werte As New Dictionary(Of String, Object)


    ''' <summary>
    ''' Leaves the record number at 0; the overload below takes it from the caller.
    ''' </summary>
    Sub New(def As elteTra.ClassObjektDefinition)
        Try

            Me.actDefinition = def

            Me.actDatensatzNr = 0

            insertValue("system_ID", elteTra.ModulSystem.newGUID())
            insertValue("system_idObject", def.actIDObjekt)

        Catch ex As Exception
            elteTra.ModulMeldung.showError(ex, 0, "")
        End Try
    End Sub
    Sub New(def As elteTra.ClassObjektDefinition, datensatzNr As Integer)
        Try

            Me.actDefinition = def

            Me.actDatensatzNr = datensatzNr

            insertValue("system_ID", elteTra.ModulSystem.newGUID())
            insertValue("system_idObject", def.actIDObjekt)

        Catch ex As Exception
            elteTra.ModulMeldung.showError(ex, 0, "")
        End Try
    End Sub
    ''' <summary>
    ''' The first value wins: if the field already exists, the call changes nothing and still
    ''' returns True. It returns False only when an exception occurs.
    ''' </summary>
    Public Function insertValue(feld As String, wert As Object) As Boolean
        insertValue = False

        Try

            If Not werte.ContainsKeyEx(feld) Then
                werte.AddEx(feld, wert)
            End If

            insertValue = True

        Catch ex As Exception
            elteTra.ModulMeldung.showError(ex, 0, "")
        End Try
    End Function

    ''' <summary>
    ''' Prefers the import destination ID and falls back to the generated system_ID when the nzStr
    ''' form of that ID is empty.
    ''' </summary>
    Public Function getDbKeyWert() As String
        getDbKeyWert = ""

        Try
            getDbKeyWert = elteTra.ModulDatentypenSystem.nzStr(getValue("system_ImportDestID"))
            If getDbKeyWert = "" Then getDbKeyWert = elteTra.ModulDatentypenSystem.nzStr(getValue("system_ID"))
        Catch ex As Exception
            elteTra.ModulMeldung.showError(ex, 0, "")
        End Try
    End Function

    Public Function getValue(feld As String) As Object
        getValue = Nothing

        Try

            If werte.ContainsKeyEx(feld) Then getValue = werte.Item(feld.ToLower())

        Catch ex As Exception
            elteTra.ModulMeldung.showError(ex, 0, "")
        End Try
    End Function

    ''' <summary>
    ''' Deleting first is what makes this an overwrite, because insertValue skips existing keys.
    ''' </summary>
    Public Sub setValue(feld As String, wert As Object)
        Try

            del(feld)

            insertValue(feld, wert)

        Catch ex As Exception
            elteTra.ModulMeldung.showError(ex, 0, "")
        End Try
    End Sub

    Public Sub del(feld As String)
        Try

            If werte.ContainsKeyEx(feld) Then werte.Remove(feld.ToLower())

        Catch ex As Exception
            elteTra.ModulMeldung.showError(ex, 0, "")
        End Try
    End Sub

    ''' <summary>
    ''' Matched values are written even when the result is False. For example, with 5 entries of
    ''' which 4 match a property, anz is 4, the result is False and the warning box appears. The
    ''' seeded system entries count toward the total too.
    ''' </summary>
    Public Function copyToRecord(record As dalteVio.ClassObjektRecord) As Boolean
        Dim anz As Integer = 0

        copyToRecord = False

        Try

            For Each p As KeyValuePair(Of String, Object) In werte
                Dim eig As elteTra.ClassObjektEigenschaft = Me.actDefinition.findEigenschaft(p.Key, False)
                If eig IsNot Nothing Then
                    record.setValue(eig.actGebundenAn, p.Value, True)

                    anz = anz + 1
                End If
            Next


            copyToRecord = (anz = Me.werte.Count)

            If copyToRecord = False Then elteTra.ModulMeldung.aBMsgBox("Einige Werte wurden nicht kopiert!", "", "", "", True, System.Windows.MessageBoxImage.None, False)
        Catch ex As Exception
            elteTra.ModulMeldung.showError(ex, 0, "")
        End Try
    End Function

    Public Function existFeld(feld As String) As Boolean
        existFeld = False

        Try

            existFeld = werte.ContainsKeyEx(feld)

        Catch ex As Exception
            elteTra.ModulMeldung.showError(ex, 0, "")
        End Try
    End Function

    ''' <summary>
    ''' The loop stops at the first entry that counts as a value, so an empty dictionary returns
    ''' False. Entries without a property count when they are not null. Entries with a property
    ''' count only if it is not a standard system field and the value is not null for the property's
    ''' user data type.
    ''' </summary>
    Public Function werteVorhanden() As Boolean
        werteVorhanden = False

        Try

            For Each p As KeyValuePair(Of String, Object) In werte
                Dim eig As elteTra.ClassObjektEigenschaft = Me.actDefinition.findEigenschaft(p.Key, False)

                If eig Is Nothing Then
                    werteVorhanden = Not elteTra.ModulDatentypenSystem.isNullObj(p.Value)
                Else
                    werteVorhanden = Not eig.actIsStandardSystemFeld AndAlso Not elteTra.ModulDatentypen.isNull(p.Value, eig.actDatentypUser)
                End If

                If werteVorhanden Then Exit For
            Next


        Catch ex As Exception
            elteTra.ModulMeldung.showError(ex, 0, "")
        End Try
    End Function

End Class
