Option Compare Text

''' <summary>
''' Option Compare Text is in force for the whole module. Every `=` and `&lt;&gt;` between strings
''' here ignores case, as do checks such as `sortierung = ""` and `wort = "{"`. Only the explicit
''' InStr calls pass CompareMethod.Text themselves.
''' </summary>
Public Module ModulSelektionEx

#Region "Records laden abhängig von Selektion und mehr"


    ''' <summary>
    ''' Converts a ClassSelektion into WHERE text through getSelektion, then hands off to the string
    ''' overload. The deletion filter passed on is the selection's own actDelAuswahl rather than the
    ''' default nurAktive. The result is Nothing when the selection cannot be built or an exception
    ''' has already been reported.
    ''' </summary>
    Public Function loadRecordsKurzinfo(ByVal applikation As ClassApplikation, ByVal def As elteTra.ClassObjektDefinition, ByVal gruppenFeld As String, ByVal selektion As ClassSelektion, _
    Optional ByVal sortierung As String = "", Optional ByVal maxRecords As Integer = 0, Optional ByVal inclKlartext As Boolean = True) As ClassObjektRecordset
        Dim sql As String = ""
        Dim recordset As ClassObjektRecordset = Nothing

        Try
            ' sql starts empty and is filled ByRef. A False result means a callee has already
            ' shown a message box or error, so this method only returns Nothing without reporting
            ' again.
            If Not getSelektion(applikation, def, selektion, sql) Then
                Return recordset
            End If
            recordset = loadRecordsKurzinfo(applikation, def, gruppenFeld, sql, sortierung, maxRecords, inclKlartext, selektion.actDelAuswahl)
        Catch ex As Exception
            elteTra.ModulMeldung.showError(ex, 0, "")
        End Try
        Return recordset

    End Function

    ''' <summary>
    ''' Fills an empty sort order and group field from the definition, then puts the group field in
    ''' front of the sort order. The combined order goes to applikation.loadRecordsKurzinfo, and any
    ''' list that comes back is wrapped in a ClassObjektRecordset.
    ''' </summary>
    Public Function loadRecordsKurzinfo(ByVal applikation As ClassApplikation, ByVal def As elteTra.ClassObjektDefinition, ByVal gruppenFeld As String, ByVal selektion As String, Optional ByVal sortierung As String = "" _
    , Optional ByVal maxRecords As Integer = 0, Optional ByVal inclKlartext As Boolean = True, Optional ByVal delAuswahl As elteTra.ModulObjTypConst.deleteAuswahl = elteTra.ModulObjTypConst.deleteAuswahl.nurAktive) As ClassObjektRecordset
        Dim recordList As elteTra.ClassDbRecordList
        Dim recordset As ClassObjektRecordset = Nothing

        Try
            If sortierung = "" Then sortierung = def.actSortierung
            If gruppenFeld = "" Then gruppenFeld = def.actGruppeFeld
            ' Example: gruppenFeld "Ort" with sortierung "Name" gives "Ort,Name". With an empty
            ' sortierung it gives just "Ort". With no group field the sort order is left
            ' unchanged.
            If Not gruppenFeld = "" Then ' If gruppenFeld existiert, das in die Sortierung mit aufnehmen
                If Not sortierung = "" Then sortierung = "," & sortierung
                sortierung = gruppenFeld & sortierung
            End If
            recordList = applikation.loadRecordsKurzinfo(def.actIDObjekt, gruppenFeld, selektion, sortierung, maxRecords, inclKlartext, delAuswahl)
            ' A missing record list is passed on as Nothing rather than as an empty recordset, so
            ' callers must check for Nothing.
            If recordList Is Nothing Then Return recordset
            recordset = New ClassObjektRecordset(applikation, def, recordList)
        Catch ex As Exception
            elteTra.ModulMeldung.showError(ex, 0, "")
        End Try
        Return recordset
    End Function


#End Region

#Region "Datenbankselektion und mehr"

    ''' <summary>
    ''' Combines the SQL built from the selection's conditions with its base selection
    ''' actGrundSelektion. sel is only reset inside getBedingungenSelektion, so when actBedingungen
    ''' is Nothing, whatever text the caller passed in is what gets combined with the base
    ''' selection.
    ''' </summary>
    Public Function getSelektion(ByVal applikation As ClassApplikation, ByVal def As elteTra.ClassObjektDefinition, ByVal selektion As ClassSelektion, ByRef sel As String) As Boolean
        Dim success As Boolean = False

        Try
            If Not selektion.actBedingungen Is Nothing Then
                ' A failing condition stops the build before the base selection is added, and the
                ' method returns False.
                If Not getBedingungenSelektion(applikation, def, selektion.actBedingungen, sel) Then Return success
            End If
            ' The base selection is the first operand and the condition text the second, so the
            ' base selection stands first in the resulting AND expression.
            sel = elteTra.ModulSql.appendBedingung(selektion.actGrundSelektion, sel, "AND")
            success = True
        Catch ex As Exception
            elteTra.ModulMeldung.showError(ex, 0, "")
        End Try
        Return success

    End Function

    ''' <summary>Liefert erweiterte Selektion für Bedingungen mit Inhalten (ohne Inhalte wird ignoriert).</summary>
    Public Function getBedingungenSelektion(ByVal applikation As ClassApplikation, ByVal def As elteTra.ClassObjektDefinition, ByVal bedingungen As ClassBedingungen, ByRef selektion As String, _
    Optional ByVal inclUnterselektion As Boolean = True, Optional ByVal tabellenName As String = "", Optional ByVal platzhalterErsetzen As ClassPlatzhalterErsetzen = Nothing) As Boolean
        Dim bedingungSel As String
        Dim bedingung As ClassBedingung
        Dim success As Boolean = False

        Try
            ' Clears the ByRef output first, so both top-level and nested callers always start
            ' from an empty expression.
            selektion = ""
            ' Only the top-level call creates the placeholder replacer and allows user
            ' placeholders without rights checks. Nested calls for sub-selections receive this
            ' same instance from getBedingungSelektion.
            If platzhalterErsetzen Is Nothing Then ' wird bei Aufruf mit Unterselektion vorgegeben
                platzhalterErsetzen = New ClassPlatzhalterErsetzen(applikation, Nothing)
                platzhalterErsetzen.actBenutzerPlatzhalterOhneRechte = True
            End If
            ' Each condition is ANDed in collection order. The first condition that fails aborts
            ' the loop and returns False, leaving the partly built text in selektion.
            For Each bedingung In bedingungen.actBedingungen
                bedingungSel = ""
                If Not getBedingungSelektion(platzhalterErsetzen, def, bedingung, bedingungSel, inclUnterselektion, tabellenName) Then Return success
                selektion = elteTra.ModulSql.appendBedingung(selektion, bedingungSel, "AND")
            Next
            ' The free additional condition is ANDed last. Its {Feldname} placeholders are first
            ' rewritten by userFelderErsetzen into bracketed column names or the values of special
            ' placeholders.
            If Not bedingungen.actZusatzBedingung = "" Then
                Dim formel As String
                formel = bedingungen.actZusatzBedingung
                If Not userFelderErsetzen(applikation, def, formel) Then Return success
                selektion = elteTra.ModulSql.appendBedingung(selektion, formel, "AND")
            End If
            success = True
        Catch ex As Exception
            elteTra.ModulMeldung.showError(ex, 0, "")
        End Try
        Return success

    End Function

    ''' <summary>
    ''' Builds the SQL for one condition from two parts. The first is a direct comparison on the
    ''' column, made by getBedingungAusdruck. The second is an optional COUNT subquery over the
    ''' sub-object table that represents the condition's sub-selection. The two parts are ANDed into
    ''' the ByRef ausdruck. When tabellenName is given, it is used as the table qualifier in place
    ''' of def.actTableName; sub-selections rely on this.
    ''' </summary>
    Private Function getBedingungSelektion(ByVal platzhalterErsetzen As ClassPlatzhalterErsetzen, ByVal def As elteTra.ClassObjektDefinition, ByVal bedingung As ClassBedingung, ByRef ausdruck As String, _
    ByVal inclUnterselektion As Boolean, ByVal tabellenName As String) As Boolean
        Dim quot As String = ""
        Dim quotE As String = ""
        Dim feld As String = ""
        Dim quotUnter As String = ""
        Dim unterSelektion As String = ""
        Dim bedingungSel As String

        Dim eigenschaft As elteTra.ClassObjektEigenschaft
        Dim unterDef As elteTra.ClassObjektDefinition
        Dim success As Boolean = False
        Dim tabellenNameIDs As String
        Dim tabellenName2 As String
        Dim abgeleiteteId As String = ""

        Try
            eigenschaft = def.findEigenschaft(bedingung.actGebundenAn, True) ' wegen <Function> und @zahlTage{RE}
            ' An unknown property shows a message and returns False. That False propagates up
            ' through getBedingungenSelektion and getSelektion, so no records are loaded.
            If eigenschaft Is Nothing Then
                elteTra.ModulMeldung.aBMsgBox("Ungültige Bedingung '{Info1}' innerhalb der Selektion", bedingung.actGebundenAn, "", "", False, System.Windows.MessageBoxImage.None, False)
                Return success
            End If
            ' getQuote fills the opening and closing identifier quote characters. These are used
            ' for table and column names and are separate from the apostrophe used for constants.
            elteTra.ModulSql.getQuote(quot, quotE)
            ' Ausdruck selbst:
            If tabellenName = "" Then tabellenName = def.actTableName
            ausdruck = ""
            ' Relation properties get no direct comparison here. They are filtered only through
            ' the subquery, where getRelationSelektionSql links the sub table's
            ' actRelationNachFeld to this table's system_ID.
            If Not eigenschaft.actTyp = elteTra.ModulObjTypConst.eigenschaftTyp.Relation And Not bedingung.actArt = ClassBedingung.selektionsArt.keineSelektion Then
                ' Gives quot + table + quotE + "." + quot + column + quotE. For example, when both
                ' quote characters are a double quote, the result is "Kunde"."Name".
                feld = quot & tabellenName & quotE & "." & quot & eigenschaft.actGebundenAn & quotE
                ausdruck = getBedingungAusdruck(platzhalterErsetzen, eigenschaft, bedingung.actArt, feld, bedingung.actVon, bedingung.actBis, True)
            End If
            ' Ausdruck mit Unterselektion:
            If inclUnterselektion Then
                If Not bedingung.actUnterselektion Is Nothing Then
                    If Not eigenschaft.getUnterObjektDefinition(Nothing) Is Nothing Then
                        ' A relationship value of 0 means no relationship was chosen, and the
                        ' whole sub-selection is ignored.
                        If Not bedingung.actUnterSelektionBeziehung = 0 Then
                            unterDef = eigenschaft.getUnterObjektDefinition(Nothing)
                            ' The alias combines the sub table name and the property column, for
                            ' example Adresse_Kunde. This keeps the subquery's table distinct from
                            ' the outer table, even when both refer to the same table or several
                            ' properties point to one sub table.
                            quotUnter = unterDef.actTableName & "_" & eigenschaft.actGebundenAn
                            unterSelektion = ""
                            ' The sub-selection's conditions are built against the sub-object
                            ' definition with the alias as table qualifier. They reuse the shared
                            ' placeholder replacer, and the call has no subqueries of its own.
                            If Not getBedingungenSelektion(platzhalterErsetzen.actApplikation, eigenschaft.getUnterObjektDefinition(Nothing), bedingung.actUnterselektion, unterSelektion, False, quotUnter, platzhalterErsetzen) Then Return success
                            ' If every condition of the sub-selection is empty, no subquery is
                            ' added, so such a sub-selection does not restrict the outer rows.
                            If Not unterSelektion = "" Then
                                ' Soft-deleted sub-objects are excluded automatically unless the
                                ' sub-selection itself already has a condition on
                                ' system_delete_at.
                                If bedingung.actUnterselektion.findBedingung("system_delete_at") Is Nothing Then
                                    bedingungSel = quot & quotUnter & quotE & "." & quot & "system_delete_at" & quotE & " IS NULL"
                                    unterSelektion = elteTra.ModulSql.appendBedingung(unterSelektion, bedingungSel, "AND")
                                End If
                                ' This yields a list of the sub definition's type ID and all
                                ' derived type IDs, for example 'A','B'. Sub-objects stored under
                                ' derived types therefore match too.
                                abgeleiteteId = getAbleitungsTypen(eigenschaft.getUnterObjektDefinition(Nothing))
                                bedingungSel = quot & quotUnter & quotE & "." & quot & "system_idObject" & quotE & " IN (" & abgeleiteteId & ")"
                                unterSelektion = elteTra.ModulSql.appendBedingung(unterSelektion, bedingungSel, "AND")
                                ' Adds the join between outer and sub table in front of the
                                ' collected sub conditions. For Objekt the outer column holds the
                                ' sub row's system_ID; for Relation the sub row points back to the
                                ' outer system_ID.
                                Select Case eigenschaft.actTyp
                                    Case elteTra.ModulObjTypConst.eigenschaftTyp.Objekt
                                        unterSelektion = getObjektSelektionSql(eigenschaft, unterSelektion, tabellenName, quotUnter)
                                    Case elteTra.ModulObjTypConst.eigenschaftTyp.Relation
                                        unterSelektion = getRelationSelektionSql(eigenschaft, unterSelektion, tabellenName, quotUnter)
                                End Select
                                tabellenNameIDs = quot & quotUnter & quotE & "." & quot & "system_ID" & quotE
                                tabellenName2 = getTableNamePrefixSuffix(unterDef) & " AS " & quot & quotUnter & quotE
                                ' The result looks like (SELECT Count("A_K"."system_ID") FROM
                                ' "Adresse" AS "A_K" WHERE <join> AND (<conditions>)). The table
                                ' name in the FROM clause comes quoted from
                                ' getTableNamePrefixSuffix.
                                unterSelektion = "(SELECT Count(" & tabellenNameIDs & ") FROM " & tabellenName2 & " WHERE " & unterSelektion & ")"
                                ' zutreffend keeps outer rows that have at least one matching
                                ' sub-object; nichtZutreffend keeps those that have none.
                                Select Case bedingung.actUnterSelektionBeziehung
                                    Case ClassBedingung.selektionBeziehung.zutreffend
                                        unterSelektion = unterSelektion & ">0"
                                    Case ClassBedingung.selektionBeziehung.nichtZutreffend
                                        unterSelektion = unterSelektion & "=0"
                                End Select
                                ausdruck = elteTra.ModulSql.appendBedingung(ausdruck, unterSelektion, "AND")
                            End If
                        End If
                    End If
                End If
            End If
            success = True
        Catch ex As Exception
            elteTra.ModulMeldung.showError(ex, 0, "")
        End Try
        Return success

    End Function

    ''' <summary>
    ''' Produces one SQL comparison for a property in three stages. Stage one handles leer,
    ''' nichtLeer and formel for non-boolean properties and returns at once. Stage two handles
    ''' Ja/Nein properties, depending on whether they are stored as text or as a number. Stage three
    ''' compares every remaining case against constants formatted by objToSqlConst. It returns ""
    ''' for keineSelektion, for unmatched cases and after a reported exception.
    ''' </summary>
    Public Function getBedingungAusdruck(ByVal platzhalterErsetzen As ClassPlatzhalterErsetzen, ByVal eigenschaft As elteTra.ClassObjektEigenschaft, ByVal art As ClassBedingung.selektionsArt, ByVal feld As String _
    , ByVal von As Object, ByVal bis As Object, ByVal isSql As Boolean) As String
        Dim vergleichsConst As String
        Dim vergleichsConstBis As String
        Dim vergleichsWert As String
        ' The apostrophe here delimits string constants. It is passed to objToSqlConst and is not
        ' the identifier quote from getQuote.
        Dim quot As String = "'"
        Dim pzProzent As String = "%"
        Dim vergleichstyp As elteTra.ModulDatentypen.dbFeldTyp
        Dim selektionsListe As Collection
        Dim selDaten As String
        Dim formel2 As String
        Dim selektion As String = ""

        Try
            If art = ClassBedingung.selektionsArt.keineSelektion Then Return selektion
            ' 1. Fall formel ausdruck ersetzen:
            If eigenschaft.actDatentypUser <> elteTra.ModulDatentypen.dbFeldTyp.typJaNein Then
                Select Case art
                    Case ClassBedingung.selektionsArt.leer
                        selektion = feld & " is null"
                    Case ClassBedingung.selektionsArt.nichtLeer
                        selektion = "not " & feld & " is null"
                    Case ClassBedingung.selektionsArt.formel
                        selektion = elteTra.ModulDatentypenSystem.nzStr(von)
                        ' An empty formula adds no condition.
                        If selektion = "" Then Return selektion
                        formel2 = "[" & eigenschaft.actBezeichnung & "]"
                        ' Example: with property label Preis, the formula "> 100" becomes feld + "
                        ' > 100". The formula "[Preis] > 10 AND [Preis] < 20" instead has every
                        ' [Preis] replaced by the qualified column, matched without regard to
                        ' case.
                        If InStr(selektion, formel2, CompareMethod.Text) = 0 Then
                            selektion = feld & " " & selektion
                        Else
                            selektion = elteTra.ModulString.textErsetzen(selektion, formel2, feld, CompareMethod.Text)
                        End If
                        If Not platzhalterErsetzen.platzhalterErsetzenFormel(selektion, Nothing, Nothing, "{", "}", True, Nothing) Then Return selektion
                End Select
                ' Every other art for a non-boolean property leaves selektion empty here and falls
                ' through to stage three.
                If Not selektion = "" Then Return selektion
            End If
            ' 2. Fall Leer-character abprüfen
            If eigenschaft.actDatentypUser = elteTra.ModulDatentypen.dbFeldTyp.typJaNein Then
                ' A Ja/Nein value stored as text counts as false when it is '', '0', 'nein',
                ' 'false' or NULL. ja is the negation of that set.
                If nichtTextAlsTextSpeichern(eigenschaft) Then ' wenn 0 oder 1 als text gespeichert wird:
                    selektion = "(" & feld & " IN ('', '0', 'nein', 'false') OR " & feld & " is null)"
                    ' auswertung:
                    Select Case art
                        Case ClassBedingung.selektionsArt.nein
                            selektion = selektion
                        Case ClassBedingung.selektionsArt.ja
                            selektion = "not " & selektion
                        Case ClassBedingung.selektionsArt.gleich
                            ' von is converted to Boolean implicitly. gleich with a true value
                            ' therefore behaves like ja, and ungleich with a true value behaves
                            ' like nein.
                            If von Then
                                selektion = "not " & selektion
                            Else
                                selektion = selektion
                            End If
                        Case ClassBedingung.selektionsArt.ungleich
                            If von Then
                                selektion = selektion
                            Else
                                selektion = "not " & selektion
                            End If
                    End Select
                Else
                    ' For numeric storage, NULL counts as false for ja and nein. gleich and
                    ' ungleich compare with "=" and "<>" directly, so under SQL rules rows with
                    ' NULL match neither of them.
                    selektion = "(" & feld & "=0 OR " & feld & " IS null)" ' Issue #25030
                    ' auswertung:
                    Select Case art
                        Case ClassBedingung.selektionsArt.nein
                            selektion = selektion
                        Case ClassBedingung.selektionsArt.ja
                            selektion = "not " & selektion
                        Case ClassBedingung.selektionsArt.gleich
                            selektion = feld & "=" & elteTra.ModulSql.objToSqlConst(von, elteTra.ModulDatentypen.dbFeldTyp.typJaNein, isSql, quot)
                        Case ClassBedingung.selektionsArt.ungleich
                            selektion = feld & "<>" & elteTra.ModulSql.objToSqlConst(von, elteTra.ModulDatentypen.dbFeldTyp.typJaNein, isSql, quot)
                    End Select
                End If
                ' Ja/Nein properties always return from this branch and never reach stage three.
                Return selektion
            Else
                If nichtTextAlsTextSpeichern(eigenschaft) Then ' wenn text boolean als text gespreichert wird, wird die boolean-umwandlung an dieser Stelle gemacht (als Text soll der Wert nicht verglichen werden)
                    ' A non-text value kept in a text column is converted in SQL to its user type.
                    ' Comparisons and ranges then work on values rather than on character order,
                    ' and constants are formatted in the user type to match.
                    feld = elteTra.ModulSql.typeKonvertCommand(feld, eigenschaft.actDatentypUser, eigenschaft.actDatentypDb, isSql)
                    vergleichstyp = eigenschaft.actDatentypUser
                Else
                    If eigenschaft.actDatentypUser = elteTra.ModulDatentypen.dbFeldTyp.typDatum And eigenschaft.actDatentypDb = elteTra.ModulDatentypen.dbFeldTyp.typText Then
                        vergleichstyp = eigenschaft.actDatentypUser
                    Else
                        ' Otherwise constants are formatted for the column's database type.
                        vergleichstyp = eigenschaft.actDatentypDb
                    End If
                End If
                ' 3. Fall den Rest pauschal abprüfen
                ' vergleichswerte
                If vonIstCollection(art) Then
                    selektionsListe = von
                    vergleichsWert = ""
                    vergleichsConst = ""
                ElseIf art = ClassBedingung.selektionsArt.formel Then
                    selektionsListe = Nothing
                    vergleichsWert = elteTra.ModulSql.objToSqlConst(von, elteTra.ModulDatentypen.dbFeldTyp.typText, isSql, quot)
                    vergleichsConst = elteTra.ModulDatentypenSystem.nzStr(von)
                Else
                    selektionsListe = Nothing
                    vergleichsWert = elteTra.ModulSql.objToSqlConst(von, vergleichstyp, isSql, quot)
                    ' vergleichsWert is the SQL constant used for =, <, > and BETWEEN.
                    ' vergleichsConst is the plain text form, used to build LIKE patterns.
                    vergleichsConst = elteTra.ModulDatentypen.dataToString(von, eigenschaft.actDatentypUser, True, False)
                End If
                ' auswerten:
                Select Case art
                    Case ClassBedingung.selektionsArt.gleich
                        If elteTra.ModulDatentypen.isNull(von, eigenschaft.actDatentypUser) Then
                            selektion = feld & " is null"
                        Else
                            selektion = feld & "=" & vergleichsWert
                        End If
                    Case ClassBedingung.selektionsArt.ungleich
                        If elteTra.ModulDatentypen.isNull(von, eigenschaft.actDatentypUser) Then
                            selektion = "not " & feld & " is null"
                        Else
                            ' SQL "<>" never matches NULL, so NULL rows are added explicitly. A
                            ' value of "unequal 5" therefore also keeps rows where the field is
                            ' empty.
                            selektion = feld & "<>" & vergleichsWert & " OR " & feld & " is null"
                        End If
                    Case ClassBedingung.selektionsArt.ab
                        selektion = feld & ">=" & vergleichsWert
                    Case ClassBedingung.selektionsArt.bis
                        selektion = feld & "<=" & vergleichsWert
                    Case ClassBedingung.selektionsArt.größer
                        selektion = feld & ">" & vergleichsWert
                    Case ClassBedingung.selektionsArt.kleiner
                        selektion = feld & "<" & vergleichsWert
                    Case ClassBedingung.selektionsArt.bereich
                        ' BETWEEN includes both ends. bis is formatted with the same comparison
                        ' type as von.
                        vergleichsConstBis = elteTra.ModulSql.objToSqlConst(bis, vergleichstyp, isSql, quot)
                        selektion = feld & " between " & vergleichsWert & " and " & vergleichsConstBis
                    Case ClassBedingung.selektionsArt.prefix
                        ' LIKE patterns are always built as text constants with apostrophes,
                        ' whatever isSql says. For example, vergleichsConst "Mü" gives like 'Mü%';
                        ' suffix gives '%Mü' and teilausdruck gives '%Mü%'.
                        selektion = feld & " like " & elteTra.ModulSql.objToSqlConst(vergleichsConst & pzProzent, elteTra.ModulDatentypen.dbFeldTyp.typText, True, "'")
                    Case ClassBedingung.selektionsArt.suffix
                        selektion = feld & " like " & elteTra.ModulSql.objToSqlConst(pzProzent & vergleichsConst, elteTra.ModulDatentypen.dbFeldTyp.typText, True, "'")
                    Case ClassBedingung.selektionsArt.teilausdruck
                        selektion = feld & " like " & elteTra.ModulSql.objToSqlConst(pzProzent & vergleichsConst & pzProzent, elteTra.ModulDatentypen.dbFeldTyp.typText, True, "'")
                    Case ClassBedingung.selektionsArt.keinTeilausdruck
                        ' Rows whose field is NULL also count as "not containing" the text.
                        selektion = "not " & feld & " like " & elteTra.ModulSql.objToSqlConst(pzProzent & vergleichsConst & pzProzent, elteTra.ModulDatentypen.dbFeldTyp.typText, True, "'") & " OR " & feld & " is null"
                    Case ClassBedingung.selektionsArt.inListe
                        selDaten = listeToSqlIn(selektionsListe, vergleichstyp, isSql, quot)
                        ' An empty list yields "1=0", which matches no row, instead of an invalid
                        ' IN ().
                        If selDaten = "" Then
                            selektion = "1=0"
                        Else
                            selektion = feld & " IN (" & selDaten & ")"
                            ' A blank entry in the list also matches NULL fields. The blank
                            ' entry's constant remains in the IN list as well.
                            If hatLeerenEintrag(selektionsListe) Then selektion = selektion & " OR " & feld & " is null"
                        End If
                    Case ClassBedingung.selektionsArt.nichtInListe
                        selDaten = listeToSqlIn(selektionsListe, vergleichstyp, isSql, quot)
                        ' An empty list for nichtInListe leaves selektion empty, so it does not
                        ' restrict anything.
                        If Not selDaten = "" Then selektion = "not " & feld & " IN (" & selDaten & ") OR " & feld & " is null"
                End Select
            End If
        Catch ex As Exception
            elteTra.ModulMeldung.showError(ex, 0, "")
        End Try
        Return selektion

    End Function

    ''' <summary>
    ''' Returns True at the first entry that nzStr turns into "". An empty collection gives False. A
    ''' Nothing list throws inside the loop, which is reported and also gives False.
    ''' </summary>
    Public Function hatLeerenEintrag(ByVal liste As Collection) As Boolean
        Dim ok As Boolean = False
        Dim eintrag As Object

        Try
            For Each eintrag In liste
                If elteTra.ModulDatentypenSystem.nzStr(eintrag) = "" Then
                    ok = True
                    Return ok
                End If
            Next
        Catch ex As Exception
            elteTra.ModulMeldung.showError(ex, 0, "")
        End Try
        Return ok

    End Function

    ''' <summary>
    ''' Joins the entries in collection order, each formatted as an SQL constant of the given type,
    ''' separated by commas. Duplicates are kept, and an empty collection gives "".
    ''' </summary>
    Private Function listeToSqlIn(ByVal liste As Collection, ByVal vergleichstyp As elteTra.ModulDatentypen.dbFeldTyp, ByVal isSql As Boolean, ByVal strChar As String) As String
        Dim eintrag As Object
        Dim selektion As String = ""

        Try
            For Each eintrag In liste
                If Not selektion = "" Then selektion = selektion & ","
                selektion = selektion & elteTra.ModulSql.objToSqlConst(eintrag, vergleichstyp, isSql, strChar)
            Next
        Catch ex As Exception
            elteTra.ModulMeldung.showError(ex, 0, "")
        End Try

        Return selektion

    End Function

    ''' <summary>Ersetzen von benutzerfelder in der ZusatzBedingungen. Feldname muss {Feldname} entsprechen.</summary>
    Public Function userFelderErsetzen(ByVal applikation As ClassApplikation, ByVal def As elteTra.ClassObjektDefinition, ByRef formel As String) As Boolean
        ' Scanning resumes after each inserted replacement, so text produced by a replacement is
        ' never scanned again in this loop.
        Dim startPosition As Integer = 1
        Dim wort As String
        Dim positions As Integer
        Dim positione As Integer
        Dim eigenschaft As elteTra.ClassObjektEigenschaft
        Dim txt As String
        Dim success As Boolean = False

        Try
            Do
                positions = InStr(startPosition, formel, "{", CompareMethod.Text)
                If positions = 0 Then Exit Do
                positione = InStr(positions + 1, formel, "}", CompareMethod.Text)
                ' An opening brace without a closing brace ends the scan. The rest of the formula
                ' stays as it is, and the result still counts as success.
                If positione = 0 Then Exit Do
                wort = Mid$(formel, positions + 1, positione - positions - 1)
                ' "{{}" is an escape for a literal brace. wort is "{", the three characters become
                ' "{", and startPosition then moves past it.
                If wort = "{" Then
                    txt = "{"
                Else
                    ' Special placeholders are tried first. An empty result means the word is not
                    ' special and is looked up as a property name instead.
                    txt = ModulPlatzhalter.getSpezialPlatzhalter(applikation, def, wort, True)
                    If txt = "" Then
                        eigenschaft = def.findEigenschaftPlatzhalter(wort)
                        If eigenschaft Is Nothing Then
                            elteTra.ModulMeldung.aBMsgBox("Ungültige Bezeichnung '{Info1}'", wort, "", "", False, System.Windows.MessageBoxImage.None, False)
                            Return success
                        Else
                            ' A property placeholder becomes its bound column in square brackets,
                            ' for example {Preis} becomes [preis_netto].
                            txt = "[" & eigenschaft.actGebundenAn & "]" ' Issue #25275 mit matchtext wenn z.B. heute als username angelegt ist aber der wert aus der physischen eigenschaft übernommen ist ("[bennennung]").
                        End If
                    Else
                        ' A leading "=" is dropped from a special placeholder's value. The value
                        ' is then processed recursively, so it may itself contain {…}
                        ' placeholders.
                        If txt.StartsWith("=") Then txt = Mid(txt, 2)
                        If Not userFelderErsetzen(applikation, def, txt) Then Return success
                    End If
                End If
                ' Example: in "{Preis} > 10" with Preis bound to preis_netto, positions = 1 and
                ' positione = 7. The formula becomes "[preis_netto] > 10", and startPosition = 1 +
                ' 13 = 14.
                formel = Left$(formel, positions - 1) & txt & Mid$(formel, positione + 1)
                startPosition = positions + txt.Length
            Loop
            success = True
        Catch ex As Exception
            elteTra.ModulMeldung.showError(ex, 0, "")
        End Try
        Return success

    End Function

    Public Function nichtTextAlsTextSpeichern(ByVal eigenschaft As elteTra.ClassObjektEigenschaft) As Boolean
        Dim man As Boolean = False

        Try
            ' True when the database column is text but the user-facing type is not, for example a
            ' number or a Ja/Nein value stored as text. An exception yields False.
            man = eigenschaft.actDatentypDb = elteTra.ModulDatentypen.dbFeldTyp.typText And Not eigenschaft.actDatentypUser = elteTra.ModulDatentypen.dbFeldTyp.typText
        Catch ex As Exception
            elteTra.ModulMeldung.showError(ex, 0, "")
        End Try
        Return man

    End Function

    ''' <summary>
    ''' Builds the join for a Relation property: the sub table's actRelationNachFeld equals the
    ''' outer table's system_ID. The extra selection and the property's own actRelationSelektion are
    ''' each ANDed in parentheses. Any other property type gives "".
    ''' </summary>
    Public Function getRelationSelektionSql(ByVal eigenschaft As elteTra.ClassObjektEigenschaft, ByVal zusatzSelektion As String, ByVal vonTabName As String, ByVal nachTabName As String) As String
        Dim quot As String = ""
        Dim quotE As String = ""
        Dim selektion As String = ""
        Dim feldVon As String
        Dim feldNach As String

        Try
            If Not eigenschaft.actTyp = elteTra.ModulObjTypConst.eigenschaftTyp.Relation Then Return selektion
            elteTra.ModulSql.getQuote(quot, quotE)
            feldVon = quot & vonTabName & quotE & "." & quot & "system_ID" & quotE
            feldNach = quot & nachTabName & quotE & "." & quot & eigenschaft.actRelationNachFeld & quotE
            selektion = feldNach & "=" & feldVon
            If Not zusatzSelektion = "" Then selektion = selektion & " AND (" & zusatzSelektion & ")"
            If Not eigenschaft.actRelationSelektion = "" Then selektion = selektion & " AND (" & eigenschaft.actRelationSelektion & ")"
        Catch ex As Exception
            elteTra.ModulMeldung.showError(ex, 0, "")
        End Try
        Return selektion

    End Function

    ''' <summary>
    ''' Builds the join for an Objekt property: the sub table's system_ID equals the outer table's
    ''' bound column. The extra selection is ANDed in parentheses. Any other property type gives "".
    ''' </summary>
    Public Function getObjektSelektionSql(ByVal eigenschaft As elteTra.ClassObjektEigenschaft, ByVal zusatzSelektion As String, ByVal vonTabName As String, ByVal nachTabName As String) As String
        Dim quot As String = ""
        Dim quotE As String = ""
        Dim selektion As String = ""
        Dim feldVon As String
        Dim feldNach As String
        Dim unterDef As elteTra.ClassObjektDefinition

        Try
            If Not eigenschaft.actTyp = elteTra.ModulObjTypConst.eigenschaftTyp.Objekt Then Return selektion
            elteTra.ModulSql.getQuote(quot, quotE)
            feldVon = quot & vonTabName & quotE & "." & quot & eigenschaft.actGebundenAn & quotE
            unterDef = eigenschaft.getUnterObjektDefinition(Nothing)
            feldNach = quot & nachTabName & quotE & "." & quot & "system_ID" & quotE
            selektion = feldNach & "=" & feldVon
            If Not zusatzSelektion = "" Then selektion = selektion & " AND (" & zusatzSelektion & ")"
        Catch ex As Exception
            elteTra.ModulMeldung.showError(ex, 0, "")
        End Try
        Return selektion

    End Function

    ''' <summary>
    ''' Returns def.actTableName wrapped in the identifier quotes from getQuote. After an exception
    ''' it returns "".
    ''' </summary>
    Public Function getTableNamePrefixSuffix(ByVal def As elteTra.ClassObjektDefinition) As String
        Dim quot As String = ""
        Dim quotE As String = ""
        Dim table As String = ""

        Try
            elteTra.ModulSql.getQuote(quot, quotE)
            table = quot & def.actTableName & quotE
        Catch ex As Exception
            elteTra.ModulMeldung.showError(ex, 0, "")
        End Try
        Return table

    End Function

    ''' <summary>
    ''' Returns a comma-separated, apostrophe-quoted list of the definition's type ID and,
    ''' recursively, the IDs of all its derived definitions in depth-first order. For example, A
    ''' with derived B, and B with derived C, gives 'A','B','C'.
    ''' </summary>
    Public Function getAbleitungsTypen(ByVal def As elteTra.ClassObjektDefinition) As String
        Dim liste As String = ""

        Try
            insertAbleitungsTypen(def, liste)
        Catch ex As Exception
            elteTra.ModulMeldung.showError(ex, 0, "")
        End Try
        Return liste

    End Function

    Private Sub insertAbleitungsTypen(ByVal def As elteTra.ClassObjektDefinition, ByRef liste As String)
        Dim abl As Collection
        Dim ableitung As elteTra.ClassObjektDefinition

        Try
            ' liste is shared across the recursion ByRef. The comma is added only when something
            ' is already present, so the first ID has no leading comma.
            If Not liste = "" Then liste = liste & ","
            liste = liste & "'" & def.actIDObjekt & "'"
            abl = def.getAbleitungen
            If Not abl Is Nothing Then
                For Each ableitung In abl
                    insertAbleitungsTypen(ableitung, liste)
                Next
            End If
        Catch ex As Exception
            elteTra.ModulMeldung.showError(ex, 0, "")
        End Try

    End Sub

#End Region

#Region "Selektion"

    ''' <remarks>Gelöschte Eigenschaften aus der Selektion entfernen.</remarks>
    Public Sub checkSelektionEigenschaften(ByVal applikation As ClassApplikation, ByVal IDObjekt As String, ByVal bedingungen As ClassBedingungen)
        Dim def As elteTra.ClassObjektDefinition
        Dim eigenschaft As elteTra.ClassObjektEigenschaft
        Dim cnt As Integer = 1
        Dim bedingung As ClassBedingung

        Try
            ' Removes conditions whose property the definition no longer knows, and recurses into
            ' the sub-selections of conditions that point to a sub-object. A missing selection or
            ' definition makes it return without change.
            If bedingungen Is Nothing Then Exit Sub
            def = applikation.getObjektDefinition(IDObjekt, True)
            If def Is Nothing Then Exit Sub
            ' Walks from the last index down to 1 in the one-based Collection, so Remove(cnt) only
            ' shifts items that were already visited. For example, with three conditions where the
            ' second is missing, it visits 3, removes 2, then visits 1.
            cnt = bedingungen.actBedingungen.Count
            Do Until cnt < 1
                bedingung = bedingungen.actBedingungen.Item(cnt)
                eigenschaft = def.findEigenschaft(bedingung.actGebundenAn, False)
                If eigenschaft Is Nothing Then
                    bedingungen.actBedingungen.Remove(cnt)
                Else
                    If Not eigenschaft.actIDUnterobjekt = "" Then
                        ' The recursion passes the condition's actUnterselektion, which may be
                        ' Nothing. That case ends at the Nothing check at the top of the nested
                        ' call.
                        checkSelektionEigenschaften(applikation, eigenschaft.actIDUnterobjekt, bedingung.actUnterselektion)
                    End If
                End If
                cnt = cnt - 1
            Loop
        Catch ex As Exception
            elteTra.ModulMeldung.showError(ex, 0, "")
        End Try

    End Sub

#End Region

End Module
