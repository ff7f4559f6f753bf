Option Compare Text

Public Module ModulSortierung

    ''' <summary>
    ''' Returns "" for an empty sort string. Otherwise it splits the string into fields and joins
    ''' their SQL sort expressions with commas. Exceptions go to showError and leave the result as
    ''' it stood.
    ''' </summary>
    Public Function getFullSortierungServer(def As ClassObjektDefinition, sortierung As String) As String
        Dim res As String = ""

        Try

            If sortierung <> "" Then
                Dim sortObj = stringToSortList(sortierung)
                res = getOrderBy(def, sortObj)
            End If
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
        Return res
    End Function

    ''' <summary>
    ''' erzeugt einen string mit sortierausdruck
    ''' </summary>
    Private Function getOrderBy(def As ClassObjektDefinition, sortierungen As Collection) As String
        Dim res As String = ""

        Try
            If sortierungen IsNot Nothing Then
                ' Each entry becomes one ORDER BY term. Keys are unique, so a field never appears
                ' twice.
                For Each feld As ClassOrderByFeld In sortierungen
                    If res <> "" Then res &= ","
                    res &= getSortAusdruck(def, feld)
                Next
            End If
        Catch ex As Exception
            showError(ex, 0, "")
        End Try

        Return res

    End Function

    Private Function getSortAusdruck(def As ClassObjektDefinition, sortierung As ClassOrderByFeld) As String
        Dim feldDef As ClassObjektEigenschaft = Nothing
        Dim prefix = ""
        Dim postFix = ""
        Dim feldObjekt As ClassObjektDefinition
        Dim feldSort As String
        Dim kodierungsWhere As String
        Dim descName As String = ""
        getSortAusdruck = ""

        Try
            ' prefix and postFix are filled by getQuote and wrap the column name.
            getQuote(prefix, postFix)

            If sortierung.actDesc Then descName = " DESC"

            ' A name not found in the definition is passed through unchanged with its DESC. This
            ' covers an already aggregated expression such as "(a,b)".
            feldDef = def.findEigenschaft(sortierung.actFeld, False)
            If feldDef Is Nothing Then
                ' auch leeren ausdruck zurückgeben (ann.: es ist ein Kodierung, nach Kodierungsnamen sortieren)!
                getSortAusdruck = sortierung.actFeld & descName
            Else

                ' Default expression: the quoted column, converted by typeKonvertCommand. The
                ' object and coding branches below may replace it.
                getSortAusdruck = typeKonvertCommand(prefix & sortierung.actFeld & postFix, feldDef.actDatentypUser, feldDef.actDatentypDb, True) & descName
                If feldDef.actTyp = ModulObjTypConst.eigenschaftTyp.Objekt Then
                    'einfacher Lookup
                    feldObjekt = feldDef.getUnterObjektDefinition(Nothing)
                    ' Without a sub-object definition, the jump keeps the default expression built
                    ' above.
                    If feldObjekt Is Nothing Then GoTo esGehtNicht

                    feldSort = feldObjekt.getSQLKurzinfoFelder(False)
                    If feldSort = "" Then
                        ' nichts tun es kann nicht aufgelöst werden
                    Else
                        ' die Felder Kurzinfo zusammenengefaset ergeben die Sortierung
                        ' order by subQuery, Objektfeld
                        getSortAusdruck = getSubSort(def.actTableName, feldDef.actGebundenAn, feldObjekt.actTableName, feldSort) & descName & ", " & prefix & sortierung.actFeld & postFix & descName
                    End If
                ElseIf feldDef.actTyp = ModulObjTypConst.eigenschaftTyp.Kodierung Then
                    If feldDef.actIDListe = "" Then
                        ' keine Kodierung möglich
                    Else
                        ' den Kodierungswert erzeugen, wenn vorhanden
                        kodierungsWhere = "List_Values.system_delete_at IS NULL AND List_Values.IDList='" & feldDef.actIDListe & "' AND List_Values.value=" _
                            & def.actTableName & "." & feldDef.actGebundenAn
                        ' Sorts by the display name of the coded value in List_Values. Rows with
                        ' system_delete_at set are skipped.
                        getSortAusdruck = "(SELECT List_Values.name FROM List_Values WHERE " & kodierungsWhere & ")" & descName
                    End If
                End If


            End If
        Catch ex As Exception
            showError(ex, 0, "")
        End Try

esGehtNicht:

        Return getSortAusdruck

    End Function

    Public Function getSubSort(ByVal tabelle As String, ByVal objFeld As String, ByVal objTabelle As String, ByVal objSortFelder As String) As String
        getSubSort = ""
        Try
            ' Teil 1 das rausprojektieren des Zusammengesetzten Feldes
            Dim sortSub = "SortTabelle.system_ID=" & tabelle & "." & objFeld
            ' A correlated subquery that links the sort table's system_ID to the foreign-key
            ' column of the outer table.
            getSubSort = "(SELECT " & objSortFelder & " AS Sort FROM " & objTabelle & " AS SortTabelle WHERE " & sortSub & ")"


        Catch ex As Exception
            showError(ex, 0, "")
        End Try

    End Function

    ''' <summary>
    ''' prüft einen Sort-String, teilt ihn in eine Collection
    ''' </summary>
    Public Function stringToSortList(sortierung As String) As Collection
        Dim sortname As String = ""
        Dim sortFeld As ClassOrderByFeld
        Dim [char] As String
        Dim klammerAufZu As Integer = 0
        stringToSortList = New Collection

        Try

            ' Commas split fields only at bracket depth 0. A comma right after a split is dropped,
            ' because sortname is then empty. Example: "name,(a,b) desc,name" yields "name" and
            ' "(a,b)" marked DESC. The second "name" is skipped as a duplicate key.
            For Each [char] In sortierung
                Select Case [char]
                    Case "("
                        klammerAufZu += 1
                    Case ")"
                        klammerAufZu -= 1
                    Case ","
                        ' erst abfüllen der bisherigen Sortierung
                        If klammerAufZu = 0 Then
                            sortFeld = New ClassOrderByFeld(sortname)
                            If Not stringToSortList.Contains(sortFeld.actFeld) Then stringToSortList.Add(sortFeld, sortFeld.actFeld)
                            sortname = ""
                        End If
                End Select
                If [char] <> "," Or sortname <> "" Then sortname = sortname & [char]
            Next
            ' The last field has no trailing comma, so it is added here.
            If sortname <> "" Then
                sortFeld = New ClassOrderByFeld(sortname)
                If Not stringToSortList.Contains(sortFeld.actFeld) Then stringToSortList.Add(sortFeld, sortFeld.actFeld)
            End If
        Catch ex As Exception
            showError(ex, 0, "")
        End Try

    End Function

End Module

Public Class ClassOrderByFeld

    Public actFeld As String
    Public actDesc As Boolean

    Public Sub New(feld As String)
        Try

            feld = Trim(feld)
            ' The check needs a space before "desc", and it ignores case. "Name DESC" becomes
            ' "Name" with actDesc True, since Length 9 minus 5 leaves 4 characters. A bare "desc"
            ' stays a field name.
            If feld.EndsWith(" desc", StringComparison.CurrentCultureIgnoreCase) Then
                ' Sortierung reduzieren auf feldnamen
                actFeld = Trim(Left(feld, feld.Length - 5))
                actDesc = True
            Else
                actFeld = feld
                actDesc = False
            End If
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub
End Class
