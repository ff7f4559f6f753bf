Option Compare Text

Imports System.IO
Imports System.Data.SqlClient
Imports System.Windows
Imports System.Windows.Forms
Imports Newtonsoft

''' <summary>
''' Server-side data access for one user session. It builds SQL WHERE conditions from the user's
''' rights, owner filter, delete state and portal contact. It uses them through actDbInterface to
''' load, count, save, soft- or hard-delete, lock and log records. Each method with a Try block
''' passes exceptions to showError and returns its preset default (Nothing, False, 0 or "1=0")
''' instead of rethrowing. Because of Option Compare Text, every = and Select Case string comparison
''' here ignores case, while .NET calls such as StartsWith and Contains do not.
''' </summary>
Public Class ClassDatenordnerBenutzerServer
    Inherits ClassDatenordnerBenutzer
    ''' <summary>
    ''' Raised at the end of getObjektSelektionx with the finished condition passed ByRef. A handler
    ''' can replace or extend the WHERE text that every read, count and delete in this class then
    ''' uses.
    ''' </summary>
    Public Event checkObjSelektion(ByVal def As elteTra.ClassObjektDefinition, ByRef sel As String)
    ''' <summary>
    ''' True when the constructor's spezialOption is "isReplication", in any case. Then saveRecordEx
    ''' skips its record-level insert, change and delete checks, and doGetSelektion drops the rights
    ''' filter for definitions flagged actNoUserFilter.
    ''' </summary>
    Public actIstDatenabgleich As Boolean
    ''' <summary>
    ''' Switches openRecordsetEx to the web field rules. "*" is expanded by getFeldListe with this
    ''' instance passed in, and any text after it is dropped. Named fields are kept only if they map
    ''' to a property the user may open.
    ''' </summary>
    Public actIsWebApp As Boolean

    Sub New(ByVal datenordnerZugriff As ClassDatenordnerZugriffServer, _
            ByVal lizenzReadOnly As Boolean, _
            ByVal spezialOption As String, _
            ByVal isWebApp As Boolean, _
            ByVal benutzer As ClassBenutzerServer, _
            Optional ByVal IDPortalBenutzer As String = "")
        MyBase.New(datenordnerZugriff, lizenzReadOnly, benutzer, IDPortalBenutzer)
        ' konvertString normalizes the option before the case-insensitive comparison; any other
        ' value, including an empty one, leaves replication mode off.
        actIstDatenabgleich = konvertString(spezialOption) = "isReplication"
        actIsWebApp = isWebApp
    End Sub

    ''' <summary>
    ''' Database interface of the server access object; every SQL statement, lookup and update in
    ''' this class goes through it.
    ''' </summary>
    ReadOnly Property actDbInterface As ClassMSSQLDatenbank
        Get
            Return actDatenordnerZugriffServer.actDbInterface
        End Get
    End Property

    ''' <summary>
    ''' The access object held by the base class, returned as the server type; the constructor only
    ''' accepts a ClassDatenordnerZugriffServer for it.
    ''' </summary>
    ReadOnly Property actDatenordnerZugriffServer As elteTra.ClassDatenordnerZugriffServer
        Get
            Return actDatenordnerZugriff
        End Get
    End Property

    ''' <summary>
    ''' Base-class user returned as the server type, needed here for actUserFilter and
    ''' getDatensatzRecht.
    ''' </summary>
    ReadOnly Property actBenutzerServer As elteTra.ClassBenutzerServer
        Get
            Return actBenutzer
        End Get
    End Property

    ''' <summary>
    ''' Builds the WHERE fragment that limits a definition to the rows the user may reach for
    ''' aktion. doGetSelektion ORs together the rights of def and all derived definitions. The
    ''' delete-state condition and, for portal users, the portal condition are then ANDed on, and
    ''' checkObjSelektion handlers get the last word. Example: def A with derivation B, both
    ''' allowed, nurAktive gives (rights A AND owner AND system_idObject='A') OR (the same for B),
    ''' AND system_delete_at is null.
    ''' </summary>
    Function getObjektSelektionx(ByVal def As ClassObjektDefinition, _
                                Optional ByVal delAuswahl As deleteAuswahl = ModulObjTypConst.deleteAuswahl.alle, _
                                Optional aktion As typRechtAktion = typRechtAktion.öffnen, _
                                Optional checkRecht As typCheckRecht = typCheckRecht.checkAndFilter, _
                                Optional filterUmkehren As Boolean = False) As String
        Dim auswahlBeding As String = ""
        ' Returned unchanged if an exception occurs, so a failure yields a condition that matches
        ' no row.
        Dim selektion As String = "1=0"
        Dim userSel As String
        Dim selBenutzer As String
        Dim portalsel As String
        Try
            ' The current user's owner condition; doGetSelektion adds it only for definitions that
            ' use the user filter.
            userSel = actBenutzerServer.actUserFilter.getUserSelektion(actBenutzerServer.actID)
            selBenutzer = ""
            ' selBenutzer starts empty and is filled ByRef; each non-group definition in the tree
            ' appends one branch with OR.
            doGetSelektion(def, selBenutzer, aktion, userSel, checkRecht, filterUmkehren)

            ' Nothing was contributed, for example a group without derivations or a definition
            ' without a right object. 1=0 then keeps the result from matching any row.
            If selBenutzer = "" Then
                selBenutzer = "1=0"
            End If

            ' alle adds nothing; nurAktive and nurGelöschte split rows on whether system_delete_at
            ' is set, which is the mark the soft delete in deleteRecordsEx2 writes.
            Select Case delAuswahl
                Case ModulObjTypConst.deleteAuswahl.alle
                    auswahlBeding = ""
                Case ModulObjTypConst.deleteAuswahl.nurAktive
                    auswahlBeding = "system_delete_at is null"
                Case ModulObjTypConst.deleteAuswahl.nurGelöschte
                    auswahlBeding = "not system_delete_at is null"
            End Select
            ' The delete-state condition is ANDed onto the whole OR chain, so it holds for every
            ' derived type at once.
            selBenutzer = appendBedingung(selBenutzer, auswahlBeding, "AND")

            'Portal prüfen: nur Records mit übereinstimmendem Kunden-Kontakt ausgeben
            If Not actIDAdressePortalUser = "" Then
                ' The portal condition comes from the definition's main group, keyed by the portal
                ' user's address ID from the base class.
                portalsel = def.actHauptGruppe.getPortalSelektion(actIDAdressePortalUser)
                selBenutzer = appendBedingung(selBenutzer, portalsel, "AND")
            End If

            ' Handlers receive the final text ByRef, so whatever they leave in selBenutzer is what
            ' gets returned.
            RaiseEvent checkObjSelektion(def, selBenutzer)

            selektion = selBenutzer
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
        Return selektion
    End Function

    ''' <summary>
    ''' Recursive helper for getObjektSelektionx. A non-group definition contributes one branch: its
    ''' rights condition, restricted to its own system_idObject and ORed into rechteSelektion. Then
    ''' every derivation in def.getAbleitungen is visited the same way, depth first. Groups add
    ''' nothing themselves, but their derivations do. If a definition has no right object, the
    ''' method returns before reaching its derivations.
    ''' </summary>
    Private Sub doGetSelektion(ByVal def As ClassObjektDefinition, _
                               ByRef rechteSelektion As String, _
                               ByVal aktion As typRechtAktion, _
                               ByVal selBesitzer As String, _
                               ByVal checkRecht As typCheckRecht, _
                               ByVal filterUmkehren As Boolean)
        Dim recht As ClassRechtInclSel
        Dim rechteSel As String
        Dim objektSel As String
        Dim oneRecht As typRecht
        Dim ablTabs As Collection
        Dim abl As ClassObjektDefinition
        Dim i As Integer
        Try
            If Not def.actIsGroup Then
                ' There is no rights filter in two cases: replication mode on a definition flagged
                ' actNoUserFilter, or a caller asking for noCheckAndNoFilter. The empty condition
                ' then only receives the object-type test below. And is not short-circuiting, so
                ' both sides are evaluated.
                If (actIstDatenabgleich And def.actNoUserFilter) Or checkRecht = ModulObjTypConst.typCheckRecht.noCheckAndNoFilter Then
                    rechteSel = ""
                Else
                    recht = getDefRecht(def)
                    If recht Is Nothing Then
                        Exit Sub
                    End If
                    ' Rights are looked up per action, so the same definition can give different
                    ' conditions for öffnen and löschen.
                    oneRecht = recht.actRecht.getRecht(aktion)
                    Select Case oneRecht
                        Case ModulObjTypConst.typRecht.erlaubt
                            ' Allowed: the right's own row condition, plus the owner filter unless
                            ' the definition is excluded from user filtering.
                            rechteSel = recht.getRechtUserSelektion(Me)
                            If Not def.actNoUserFilter Then
                                rechteSel = appendBedingung(rechteSel, selBesitzer, "AND")
                            End If
                        Case Else
                            ' Every other right value gives a branch that matches nothing of this
                            ' type.
                            rechteSel = "1=0"
                    End Select
                End If

                ' Inverts the branch. An empty, unrestricted condition turns into 1=0. A forbidden
                ' 1=0 turns into NOT (1=0), which covers all rows of that type. The object-type
                ' test is appended after the inversion, so it is never negated.
                If filterUmkehren Then
                    If rechteSel = "" Then
                        rechteSel = "1=0"
                    Else
                        rechteSel = "NOT (" & rechteSel & ")"
                    End If
                End If

                ' Each branch is tied to its own object type, so in the OR chain one definition's
                ' rights never cover another type's rows.
                objektSel = "system_idObject='" & def.actIDObjekt & "'"
                rechteSel = appendBedingung(rechteSel, objektSel, "AND")

                rechteSelektion = appendBedingung(rechteSelektion, rechteSel, "OR")

            End If

            ' Derivations are visited for groups as well; the Collection is 1-based, so the loop
            ' runs from 1 to Count.
            ablTabs = def.getAbleitungen
            If Not ablTabs Is Nothing Then
                For i = 1 To ablTabs.Count
                    abl = ablTabs.Item(i)
                    doGetSelektion(abl, rechteSelektion, aktion, selBesitzer, checkRecht, filterUmkehren)
                Next
            End If

        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    ''' <summary>
    ''' Returns the first row matching sel, with read rights and delete state applied. It returns
    ''' Nothing only when the definition is missing, the query returns no list or an exception
    ''' occurs. When no row matches, an empty new record (actIstNeu True) is returned instead.
    ''' </summary>
    Public Function loadRecordSel(ByVal IDObjekt As String, _
                                ByVal felder As String, _
                                ByVal sel As String, _
                                Optional ByVal sortierung As String = "", _
                                Optional klartext As Boolean = False, _
                                Optional ByVal delAuswahl As deleteAuswahl = deleteAuswahl.nurAktive, _
                                Optional ByVal checkExist As Boolean = False) As ClassDbRecord
        Dim record As ClassDbRecord = Nothing
        Dim def As ClassObjektDefinition
        Dim values As ClassDbRecordList
        Dim val As String
        Try
            def = getObjektDefinition(IDObjekt, True)
            If def Is Nothing Then
                ' Exit Try skips the rest and returns the preset record, here Nothing.
                Exit Try
            End If
            ' At most one row is requested (maxRecords 1).
            values = openRecordsetEx(def, felder, sel, sortierung, 1, klartext, delAuswahl)
            If values Is Nothing Then
                Exit Try
            End If
            If values.Count > 0 Then
                record = values.getRecord(1)
            Else
                record = New ClassDbRecord(True)
                'Kann ein Record nicht geöffnet werden, so wird ein Dummy Record mit system-ID erzeugt:
                If checkExist Then
                    ' The same sel and delete state are run again through getWert, which also
                    ' applies the read rights. If that yields an ID, the dummy record carries it
                    ' as system_ID.
                    val = nzStr(getWert(def, sel, "system_ID", delAuswahl))
                    If Not val = "" Then
                        record.setValue("system_ID", val, False)
                    End If
                End If

            End If
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
        Return record
    End Function

    ''' <summary>
    ''' Resolves IDObjekt to its definition and passes everything else to openRecordsetEx; Nothing
    ''' when the definition is unknown.
    ''' </summary>
    Function loadRecords(ByVal IDObjekt As String, _
                            ByVal felder As String, _
                            ByVal selektion As String, _
                            ByVal sortierung As String, _
                            Optional ByVal maxRecords As Integer = 0, _
                            Optional ByVal inclKlartext As Boolean = False, _
                            Optional ByVal delAuswahl As deleteAuswahl = deleteAuswahl.nurAktive) As ClassDbRecordList
        Dim def As ClassObjektDefinition
        Dim dbRecordList As ClassDbRecordList = Nothing

        Try
            ' During shutdown an empty list is returned at once, without querying.
            If actProgrammDatenbank.actShutDown Then
                dbRecordList = New ClassDbRecordList ' dummy List, um Fehler wegen unveränderten Records zu vermeiden
                Exit Try
            End If

            def = getObjektDefinition(IDObjekt, True)
            If def Is Nothing Then
                Exit Try
            End If
            dbRecordList = openRecordsetEx(def, felder, selektion, sortierung, maxRecords, inclKlartext, delAuswahl)

        Catch ex As Exception
            showError(ex, 0, "")
        End Try
        Return dbRecordList
    End Function

    ''' <summary>
    ''' Rewrites the requested field list before reading. An empty list shows a message and returns
    ''' Nothing, and "*" expands to the full list. Otherwise each name is trimmed, checked and
    ''' quoted with getQuote's prefix and postfix, with system_ID and system_idObject put in front.
    ''' A leading "DISTINCT " selects only the named fields. Example: "Name, Ort" becomes
    ''' system_ID,system_idObject,&lt;q&gt;Name&lt;q&gt;,&lt;q&gt;Ort&lt;q&gt;; "DISTINCT Ort"
    ''' becomes DISTINCT &lt;q&gt;Ort&lt;q&gt;.
    ''' </summary>
    Function openRecordsetEx(ByVal def As ClassObjektDefinition, _
                             ByVal felder As String, _
                             ByVal selektion As String, _
                             ByVal sortierung As String, _
                             Optional ByVal maxRecords As Integer = 0, _
                             Optional ByVal inclKlartext As Boolean = False, _
                             Optional ByVal delAuswahl As deleteAuswahl = deleteAuswahl.nurAktive) As ClassDbRecordList
        Dim feldColl As Collection
        Dim eigenschaft As ClassObjektEigenschaft
        Dim feld As String
        Dim prefix As String = ""
        Dim postfix As String = ""
        Dim addFeld As Boolean = False
        Dim records As ClassDbRecordList = Nothing
        Dim editErlaubt As Boolean

        Try
            If felder = "" Then
                aBMsgBox("Erwarte Feldliste", "", "", "", False, MessageBoxImage.None, False)
                ' Exit Function inside Try returns the function's default value, Nothing.
                Exit Function
            End If
            If Left(felder, 1) = "*" Then
                ' In the web app any text after "*" is ignored. The desktop keeps the rest of the
                ' string after the full list, so "*,X AS Y" yields all fields followed by ,X AS Y.
                If actIsWebApp Then
                    felder = getFeldListe(def, Me, True)
                Else
                    'Liste aller Felder generieren:
                    felder = getFeldListe(def, Nothing, False) & Mid(felder, 2)
                End If
            Else

                'Feldliste prüfen:
                If felder.StartsWith("DISTINCT ") Then
                    ' "DISTINCT " is nine characters, so Mid from position 10 leaves only the
                    ' field names. StartsWith is case-sensitive, so only the uppercase keyword is
                    ' recognized.
                    felder = Mid(felder, 10)
                    addFeld = True
                End If

                feldColl = listeToCollection(felder, ",", False, dbFeldTyp.typText, True)

                If Not addFeld Then
                    ' In normal mode the two system fields always come first, unquoted, and
                    ' explicit requests for them are skipped in the loop so they appear once. In
                    ' distinct mode they are left out, since a unique system_ID would make every
                    ' row distinct.
                    felder = "system_ID,system_idObject" ' die muss immer mitkommen!
                Else
                    felder = ""
                End If

                getQuote(prefix, postfix)

                For Each feld In feldColl

                    feld = Trim(feld)
                    ' Case-insensitive under Option Compare Text, so SYSTEM_ID also hits this
                    ' branch.
                    Select Case feld
                        Case "system_ID", "system_idObject" 'eingefügt , da es hier zu Problem beim Zeichnen der Relationen kam. In Funktion WaWi, die system_ID zur Ermittlung derselben benötigte
                            ' Only in distinct mode are requested system fields added; in normal
                            ' mode they are already at the front.
                            If addFeld Then
                                If Not felder = "" Then
                                    felder = felder & ","
                                End If
                                If feld.Contains(" AS ") Then
                                    'Keine, bzw. eigene Felder:
                                    felder = felder & feld
                                Else
                                    'Systemfelder: Vollen Namen verwenden:
                                    felder = felder & prefix & feld & postfix
                                End If
                            End If
                        Case Else
                            ' May return Nothing for names that are not properties; on the desktop
                            ' such names are still selected.
                            eigenschaft = def.findEigenschaft(feld, False) ' es werden auch Feldnamen geprüft, die nicht zu Feldern gehören, um Auswertungsdateien zu öffnen. z.B. CreatedAt
                            ' Desktop clients may select any name. In the web app a name is kept
                            ' only if it maps to a property whose open right the user has; other
                            ' names are dropped from the SELECT without a message.
                            If Not actIsWebApp Then
                                editErlaubt = True
                            Else
                                If eigenschaft Is Nothing Then
                                    editErlaubt = False
                                Else
                                    editErlaubt = getEigenschaftRecht(def, eigenschaft).getRechtÖffnen
                                End If
                            End If

                            If editErlaubt Then
                                If Not felder = "" Then
                                    felder = felder & ","
                                End If

                                ' Text containing " AS " (uppercase, with spaces) is passed
                                ' through as an expression; anything else is treated as a column
                                ' name and quoted.
                                If feld.Contains(" AS ") Then
                                    'Keine, bzw. eigene Felder:
                                    felder = felder & feld
                                Else
                                    'Systemfelder: Vollen Namen verwenden:
                                    felder = felder & prefix & feld & postfix
                                End If
                                If Not eigenschaft Is Nothing Then
                                    'Relation zu Klartext: Refernzfeld mitnehmen!
                                    If inclKlartext AndAlso eigenschaft.actTyp = eigenschaftTyp.Objekt AndAlso Not eigenschaft.actObjektFeld = "" AndAlso Not feldColl.Contains(eigenschaft.actObjektFeld) Then
                                        felder = felder & "," & prefix & eigenschaft.actObjektFeld & postfix
                                    End If
                                End If

                            End If
                    End Select

                Next
                ' The keyword is put back only after all names are rebuilt, so it stays in front
                ' of the list.
                If addFeld Then
                    felder = "DISTINCT " & felder
                End If

            End If

            ' In plain-text mode getFullSortierungServer expands the sort before it reaches the
            ' query.
            If inclKlartext Then
                sortierung = getFullSortierungServer(def, sortierung)
            End If

            ' Named arguments, because openRecordset orders its parameters differently from this
            ' method.
            records = openRecordset(def:=def, selektion:=selektion, maxDatensätze:=maxRecords, inclKlartext:=inclKlartext, delAuswahl:=delAuswahl, feldListe:=felder, sortierung:=sortierung)
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
        Return records
    End Function

    ''' <summary>
    ''' The lowest read path of the class. It ANDs the read rights and delete-state condition from
    ''' getObjektSelektionx onto the caller's selektion and loads from def.actTableName. Each record
    ''' then passes through konvertToUserRecord. If any conversion fails the whole call returns
    ''' Nothing, never a partly converted list. The list returned is the loaded list object itself.
    ''' </summary>
    Function openRecordset(ByVal def As ClassObjektDefinition, _
                          ByVal selektion As String, _
                          ByVal sortierung As String, _
                          Optional ByVal feldListe As String = "", _
                          Optional ByVal maxDatensätze As Integer = 0, _
                          Optional ByVal inclKlartext As Boolean = False, _
                          Optional ByVal delAuswahl As deleteAuswahl = deleteAuswahl.nurAktive, _
                          Optional ByVal checkRecht As typCheckRecht = typCheckRecht.checkAndFilter) As ClassDbRecordList
        Dim dbRecords As ClassDbRecordList = Nothing
        Dim loadedRecords As ClassDbRecordList
        Dim dbRecord As ClassDbRecord
        Dim auswahlBeding As String

        Try
            ' An empty field list means all fields of the definition.
            If feldListe = "" Then
                feldListe = getFeldListe(def, Nothing, False)
            End If

            ' Action öffnen without inversion gives the rows the user may read. checkRecht comes
            ' from the caller: noCheckAndNoFilter lifts the rights part but keeps the type and
            ' delete-state tests.
            auswahlBeding = getObjektSelektionx(def, delAuswahl, typRechtAktion.öffnen, checkRecht, False)
            selektion = appendBedingung(selektion, auswahlBeding, "AND")

            loadedRecords = actDbInterface.loadRecords(def.actTableName, selektion, feldListe, sortierung, maxDatensätze)
            If loadedRecords Is Nothing Then
                Exit Try
            End If
            For Each dbRecord In loadedRecords
                If Not konvertToUserRecord(actDatenordnerZugriff, def, dbRecord, inclKlartext) Then
                    Exit Try
                End If
            Next
            dbRecords = loadedRecords

        Catch ex As Exception
            showError(ex, 0, "")
        End Try
        Return dbRecords
    End Function

    ''' <summary>
    ''' Deletes or restores the rows matching selektion that the user may delete. nichtInPapierkorb
    ''' without flagRestore issues a real DELETE over rows in any delete state. Otherwise an UPDATE
    ''' sets system_delete_at to now (soft delete of active rows) or to null (restore of deleted
    ''' rows); flagRestore wins over nichtInPapierkorb. Returns the result of execute, or False on a
    ''' missing definition, failed right check or exception.
    ''' </summary>
    Function deleteRecordsEx2(ByVal IDObjekt As String, _
                              ByVal selektion As String, _
                              Optional nichtInPapierkorb As Boolean = False, _
                              Optional flagRestore As Boolean = False, _
                              Optional maxDatensätze As Integer = 0, _
                              Optional checkRecht As typCheckRecht = typCheckRecht.checkAndFilter) As Boolean
        Dim flagOk As Boolean = False
        Dim def As ClassObjektDefinition
        Dim sqlstr As String
        Dim setBedingung As String
        Dim auswahlBeding As String
        Dim setWert As String
        Dim delAuswahl As ModulObjTypConst.deleteAuswahl
        Dim fehlerText As String

        Try
            def = getObjektDefinition(IDObjekt, True)
            If def Is Nothing Then Exit Try

            ' The definition-level delete right is checked only for checkAndFilter; other modes go
            ' straight to building the statement.
            If checkRecht = typCheckRecht.checkAndFilter AndAlso Not getRechtLöschen(def) Then
                aBMsgBox("Sie haben nicht die notwendigen Rechte, um '{Info1}' zu löschen!", def.actBezeichnung, "", "", False, MessageBoxImage.None, False)
                Exit Try
            End If

            If Not flagRestore And nichtInPapierkorb Then
                ' The hard delete uses deleteAuswahl.alle, so rows already in the recycle bin are
                ' removed too. The caller's checkRecht decides whether rights filter the rows.
                auswahlBeding = getObjektSelektionx(def, deleteAuswahl.alle, typRechtAktion.löschen, checkRecht, False)

                selektion = appendBedingung(selektion, auswahlBeding, "AND")

                sqlstr = "DELETE "

                If maxDatensätze > 0 Then
                    ' Example: maxDatensätze 5 gives "DELETE TOP (5) <table> WHERE <selektion> AND
                    ' <rights>"; 0 or less adds no TOP.
                    sqlstr = sqlstr & "TOP (" & maxDatensätze & ") "
                End If

                sqlstr = sqlstr & def.getTableNamePrefixSuffix & " WHERE " & selektion

            Else
                ' Restore only looks at deleted rows and clears the mark. Soft delete only looks
                ' at active rows and stamps them with the current time via sqlDateTime.
                If flagRestore Then
                    setWert = "null"
                    delAuswahl = deleteAuswahl.nurGelöschte
                Else
                    setWert = sqlDateTime(Now, True)
                    delAuswahl = deleteAuswahl.nurAktive
                End If

                ' The soft path always applies checkAndFilter, whatever checkRecht was passed.
                auswahlBeding = getObjektSelektionx(def, delAuswahl, typRechtAktion.löschen, ModulObjTypConst.typCheckRecht.checkAndFilter, False)
                selektion = appendBedingung(selektion, auswahlBeding, "AND")

                setBedingung = "system_delete_at=" & setWert

                sqlstr = "UPDATE "

                If maxDatensätze > 0 Then
                    sqlstr = sqlstr & "TOP (" & maxDatensätze & ") "
                End If

                ' Writes use getTableNamePrefixSuffix, while the read methods use actTableName.
                sqlstr = sqlstr & def.getTableNamePrefixSuffix & " SET " & setBedingung & " WHERE " & selektion

            End If

            fehlerText = ""
            flagOk = actDbInterface.execute(sqlstr, True, fehlerText, True)

        Catch ex As Exception
            showError(ex, 0, "")
        End Try
        Return flagOk
    End Function

    ''' <summary>
    ''' Counts the rows matching selektion that the user may read in the given delete state.
    ''' countFeld defaults to system_ID; with another column, SQL Count skips rows where that column
    ''' is null. Returns 0 when the definition is unknown or an exception occurs.
    ''' </summary>
    Public Function getCountEx(ByVal IDObjekt As String, _
                               ByVal selektion As String, _
                        Optional ByVal delAuswahl As deleteAuswahl = ModulObjTypConst.deleteAuswahl.nurAktive, _
                        Optional ByVal countFeld As String = "") As Integer
        Dim anzahl As Integer = 0
        Dim def As ClassObjektDefinition
        Dim feldListe As String
        Try
            def = getObjektDefinition(IDObjekt, True)
            If def Is Nothing Then
                Exit Try
            End If
            If countFeld = "" Then
                countFeld = "system_ID"
            End If
            feldListe = "Count(" & countFeld & ")"
            ' getWert adds the read rights, so the count covers only rows the user can open; nzInt
            ' turns the looked-up object into an Integer.
            anzahl = nzInt(getWert(def, selektion, feldListe, delAuswahl))
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
        Return anzahl
    End Function

    ''' <summary>
    ''' Evaluates one SQL expression, such as a column or Count(...), against def.actTableName under
    ''' selektion AND the user's read rights, always with checkAndFilter. The result is whatever
    ''' dLookupSel writes into wert; Nothing if an exception occurs first.
    ''' </summary>
    Function getWert(ByVal def As ClassObjektDefinition, _
                             ByVal selektion As String, _
                             ByVal ausdruck As String, _
                             Optional ByVal delAuswahl As deleteAuswahl = ModulObjTypConst.deleteAuswahl.nurAktive) As Object
        Dim wert As Object = Nothing
        Dim sel As String
        Try

            sel = getObjektSelektionx(def, delAuswahl, typRechtAktion.öffnen, typCheckRecht.checkAndFilter, False)
            selektion = appendBedingung(selektion, sel, "AND")

            actDbInterface.dLookupSel(def.actTableName, ausdruck, selektion, wert, Nothing, "")
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
        Return wert
    End Function

    ''' <summary>
    ''' Copies record's fields into a fresh ClassDbRecord, converting user values with userToDbWert
    ''' after the right checks. It adds system_ID, a sync key if needed, last-change user and info,
    ''' the owner and creation fields for new records. It writes this copy with
    ''' actDbInterface.update keyed on system_ID, then resets the row's short info. The passed
    ''' record is not changed. A field that maps to no property aborts the whole save.
    ''' </summary>
    Function saveRecordEx(ByVal record As ClassDbRecord, _
                          ByVal IDObjekt As String, _
                          Optional ByVal updateChangeBenutzer As Boolean = True, _
                          Optional ByVal updateLernfähigeListen As Boolean = False, _
                          Optional ByVal ignoreReadonlyFields As Boolean = False, _
                          Optional ByVal flagInitBesitzer As Boolean = True) As Boolean
        Dim flagOK As Boolean = False
        Dim def As ClassObjektDefinition
        Dim saveRecord As ClassDbRecord
        Dim feld As ClassDbFeld
        Dim wert As Object = Nothing
        Dim eigenschaft As ClassObjektEigenschaft = Nothing
        Dim auswahlliste As ClassAuswahlliste
        Dim syncKey As String
        Dim doEditRecht As Boolean
        Try

            If IDObjekt = "" Then
                Exit Try
            End If

            Dim IDRecord As String

            ' Read first because system_ID is skipped in the copy loop and set again from this
            ' value; it decides which row is updated.
            IDRecord = nzStr(record.getValue("system_ID", True))

            def = getObjektDefinition(IDObjekt, True)
            If def Is Nothing Then
                Exit Try
            End If

            ' Right checks are skipped entirely in replication mode and for chat objects.
            If Not actIstDatenabgleich AndAlso Not def.isChatObjekt Then
                If record.actIstNeu Then
                    If Not getRechtEinfügen(def) Then
                        aBMsgBox("Sie besitzen nicht die nötigen Rechte, um neue '{Info1}' einzufügen!", def.actBezeichnung, "", "", False, MessageBoxImage.None, False)
                        Exit Try
                    End If
                Else
                    ' Changing an existing row needs the ändern right on that specific row, judged
                    ' against its stored systemRights.
                    If Not checkRecordRecht(def, IDRecord, typRechtAktion.ändern) Then
                        aBMsgBox("Sie besitzen nicht die nötigen Rechte, um diesen Datensatz zu ändern!", "", "", "", False, MessageBoxImage.None, False)
                        Exit Try
                    End If
                    ' Sending a non-Nothing system_delete_at counts as deleting, so the löschen
                    ' right is required as well.
                    If record.existFeld("system_delete_at") AndAlso Not (record.getValue("system_delete_at", True) Is Nothing) AndAlso Not checkRecordRecht(def, IDRecord, typRechtAktion.löschen) Then
                        aBMsgBox("Sie besitzen nicht die nötigen Rechte, um diesen Datensatz zu löschen!", "", "", "", False, MessageBoxImage.None, False)
                        Exit Try
                    End If

                End If

            End If
            Dim userid As Integer

            ' The global option System/LearningListValues (10 if unset) is held in userid. A value
            ' above 0 turns on the choice-list updates in the loop; 0 leaves them off.
            If updateLernfähigeListen Then
                userid = nzInt(getGlobalDbOption("System", "LearningListValues", dbFeldTyp.typGanzeZahl, 10, False))
            Else
                userid = 0
            End If

            saveRecord = New ClassDbRecord(record.actIstNeu)

            ' Builds the record that is actually written; only fields with doEditRecht True reach
            ' it.
            For Each feld In record.actFelder.Values
                Select Case feld.actGebundenAn

                    Case "system_ID"
                        'WIrd automatisch inizialisiert bzw. vorgegeben

                        doEditRecht = False

                    ' The change log is copied as is, without property lookup or conversion.
                    ' eigenschaft is cleared so the choice-list step below is skipped.
                    Case "system_changes"
                        wert = feld.actWert
                        eigenschaft = Nothing
                        doEditRecht = True
                    Case Else
                        eigenschaft = def.findEigenschaft(feld.actGebundenAn, True)
                        If eigenschaft Is Nothing Then
                            aBMsgBox("Datensatz kann nicht gespeichert werden! Ungültiges Datenfeld '{Info1}' in '{Info2}'.", feld.actGebundenAn, def.actBezeichnung, "", False, MessageBoxImage.None, False)
                            Exit Try
                        End If
                        ' True turns the per-field change-right check on. Fields the user may not
                        ' change are reported and left out, while the rest is still saved. False
                        ' writes every field without a per-field check.
                        If ignoreReadonlyFields Then
                            doEditRecht = getEigenschaftRecht(def, eigenschaft).getRechtÄndern
                            If Not doEditRecht Then
                                aBMsgBox("'{Info1}' in '{Info2}' darf nicht geändert werden!", eigenschaft.actBezeichnung, def.actBezeichnung, "", False, MessageBoxImage.None, False)
                            End If
                        Else
                            doEditRecht = True
                        End If

                        ' Only property-bound fields go through conversion from the user
                        ' representation.
                        wert = userToDbWert(eigenschaft, feld.actWert)
                End Select

                If doEditRecht Then
                    saveRecord.add(feld.actGebundenAn, wert)

                    If userid > 0 And Not eigenschaft Is Nothing Then
                        auswahlliste = eigenschaft.getAuswahlliste
                        If Not auswahlliste Is Nothing Then
                            ' Only plain-text lists with actAutoInsert get the entered value
                            ' added, and the raw user value is passed rather than the converted
                            ' wert.
                            If Not auswahlliste.actKodiert Then
                                'Klartext -> kodiert:
                                If auswahlliste.actAutoInsert Then
                                    updateAuswahlWert(auswahlliste, actDbInterface, feld.actWert, userid, actBenutzer.actID)
                                End If
                            End If
                        End If
                    End If
                End If
            Next

            ' The original ID is put back after the loop, so the update targets the same row.
            saveRecord.setValueEx("system_ID", IDRecord)

            'Sync-Key berechnen:
            If Not def.actSyncField = "" AndAlso checkAbgleichfeldGeändert(def, saveRecord) Then
                syncKey = getSyncKey(actDbInterface, def, saveRecord, def.actEigenschaften.getSyncEigenschaften)
                saveRecord.setValue(def.actSyncField, syncKey, False)
            End If

            If updateChangeBenutzer Then
                feld = saveRecord.setValueEx("system_last_change_IDUser", actBenutzer.actID)
            End If
            ' An existing info value is kept; the field is only added empty when missing, so the
            ' update always contains it.
            feld = saveRecord.findFeldx("system_last_change_info")
            If feld Is Nothing Then
                feld = saveRecord.setValueEx("system_last_change_info", "")
            End If

            ' initBesitzer does nothing for existing records or when an owner is already set.
            If flagInitBesitzer Then
                initBesitzer(def, saveRecord)
            End If

            If record.actIstNeu Then
                ' A creation time sent by the caller is kept, but the creating user is always set
                ' to the current user.
                If isNullObj(saveRecord.getValue("system_created_at", True)) Then
                    saveRecord.setValueEx("system_created_at", Now)
                End If
                saveRecord.setValueEx("system_created_iduser", actBenutzer.actID)
                ' A missing object type defaults to IDObjekt; a present but empty one aborts the
                ' save with a message.
                If saveRecord.findFeldx("system_idObject") Is Nothing Then
                    saveRecord.setValueEx("system_idObject", IDObjekt)
                ElseIf nzStr(saveRecord.getValue("system_idObject", True)) = "" Then
                    aBMsgBox("Objekttyp nicht befüllt", "", "", "", False, MessageBoxImage.None, False)
                    Exit Try
                End If
            End If

            'Datenbank updaten:
            flagOK = actDbInterface.update(def.actTableName, "system_ID", saveRecord, dbFeldTyp.typText, False)

            'Kurzinfo reseten:
            actDatenordnerZugriff.resetKurzinfo(def, IDRecord)

        Catch ex As Exception
            showError(ex, 0, "")
        End Try
        Return flagOK
    End Function

    ''' <summary>
    ''' Returns verboten for unknown definitions, write-protected forms, a missing change right or a
    ''' failed read or write. Returns locked when another lockID holds the row and more than one
    ''' connection is reported, with lockInfo set to the holder's stored info. Returns edit when
    ''' this caller now holds the lock. Calling again with the same lockID refreshes the lock.
    ''' </summary>
    Function lockRecord(ByVal IDObjekt As String, _
                           ByVal IDInstanz As String, _
                           ByVal lockID As String, _
                           ByRef lockInfo As String) As ModulObjTypConst.typEditStatus
        'Prüft und setzt einen 'Soft-Lock' 
        'Parameters: lockID: muss hier mit dem aufrufenden Client abgestimmt werden, und sollte Computername und / oder Client Port idendifizieren
        Dim def As ClassObjektDefinition
        Dim dbRecord As ClassDbRecord = Nothing
        Dim anzFelder As String
        Dim lockedID As String
        Dim istLocked As ModulObjTypConst.typEditStatus = ModulObjTypConst.typEditStatus.verboten

        ' Cleared first so every failure returns an empty lockInfo.
        lockInfo = ""
        Try
            def = getObjektDefinition(IDObjekt, True)
            If def Is Nothing Then
                Exit Try
            End If
            If def.actSchreibschutzFormular Then
                'Kein Edit, kein Lock
                Exit Try
            End If

            If Not checkRecordRecht(def, IDInstanz, typRechtAktion.ändern) Then
                aBMsgBox("Sie besitzen nicht die nötigen Rechte, um diesen Datensatz zu ändern!", "", "", "", False, MessageBoxImage.None, False)
                Exit Try
            End If

            anzFelder = "system_ID, system_lock_IDcomputer, system_lock_info"

            ' Only the ID and the two lock columns are read and later written back, so the update
            ' touches nothing else.
            If Not actDbInterface.loadRecord(dbRecord, def.actTableName, IDInstanz, anzFelder, "system_ID", dbFeldTyp.typText, False) Then
                Exit Try
            End If

            'Zugriffstypbestimmen:
            lockedID = nzStr(dbRecord.getValue("system_lock_IDcomputer", True))

            'Anderer Client hat record bereits gelockt:
            If lockedID <> "" And lockedID <> lockID Then

                ' When getAnzahlVerbindungen reports a single connection, the foreign lock is not
                ' honored and is overwritten below.
                If getAnzahlVerbindungen(actDbInterface) = 1 Then
                    'nur die eigene verbindung: lock freigeben!
                Else
                    lockID = nzStr(dbRecord.getValue("system_lock_IDcomputer", True))
                    lockInfo = nzStr(dbRecord.getValue("system_lock_info", True))
                    istLocked = ModulObjTypConst.typEditStatus.locked

                    Exit Try
                End If
            End If

            'info aufbereiten:
            Dim pos As Integer = InStr(lockID, "/")

            ' Example: lockID "WS-7 /s2" has its slash at position 6, so lockInfo becomes "WS-7",
            ' then "WS-7/" plus the user name. Without a slash lockInfo is just the user name.
            If pos > 0 Then
                'Nur bis zum Schrägstrich mitnehmen (Session-Bezeichnung)
                lockInfo = Trim(Left(lockID, pos - 1))
            End If

            If Not lockInfo = "" Then
                lockInfo = lockInfo & "/"
            End If

            lockInfo = lockInfo & actBenutzer.actBenutzerName

            dbRecord.setValue("system_lock_info", lockInfo, True)
            ' The full lockID, including the part after the slash, is stored as holder ID and
            ' compared with lockedID on the next call.
            dbRecord.setValue("system_lock_IDcomputer", lockID, True)

            'anderer Client hat Zugriff Lock und Info aktualisieren:
            If Not actDbInterface.update(def.actTableName, "system_ID", dbRecord, dbFeldTyp.typText, False) Then
                Exit Try
            End If

            istLocked = ModulObjTypConst.typEditStatus.edit
        Catch ex As Exception
            showError(ex, 0, "")
        End Try

        Return istLocked
    End Function


    ''' <summary>
    ''' Clears both lock columns of the row, whichever lockID set them; no right check is made. The
    ''' record holds only the ID and the two columns and is marked as not new, so update writes just
    ''' these.
    ''' </summary>
    Public Function unlockRecord(ByVal IDObjekt As String, _
                             ByVal IDInstanz As String) As Boolean
        Dim def As ClassObjektDefinition
        Dim dbRecord As New ClassDbRecord(True)
        Dim flagOk As Boolean = False
        Try
            def = getObjektDefinition(IDObjekt, True)
            If def Is Nothing Then
                Exit Try
            End If

            With dbRecord
                .setValue("system_ID", IDInstanz, True)
                .setValue("system_lock_IDcomputer", "", True)
                .setValue("system_lock_info", "", True)
                .actIstNeu = False
            End With

            If Not actDbInterface.update(def.actTableName, "system_ID", dbRecord, dbFeldTyp.typText, False) Then
                Exit Try
            End If
            flagOk = True

        Catch ex As Exception
            showError(ex, 0, "")
        End Try
        Return flagOk

    End Function

    ''' <summary>
    ''' getMemoryStream turns text into a stream, which insertDokumentStream stores as a document;
    ''' returns its record or Nothing.
    ''' </summary>
    Public Function insertDokumentText(ByVal IDAdresse As String, ByVal bezugIDObjekt As String, ByVal bezugIDInstanz As String, ByVal orgDatei As String, ByVal changeDate As DateTime, ByVal text As String, ByVal info As String) As ClassDbRecord
        Dim memStream As System.IO.MemoryStream
        Dim newRecord As ClassDbRecord = Nothing

        Try
            memStream = getMemoryStream(text)
            newRecord = insertDokumentStream(IDAdresse, bezugIDObjekt, bezugIDInstanz, orgDatei, changeDate, memStream, info)

        Catch ex As Exception
            showError(ex, 0, "")
        End Try
        Return newRecord
    End Function

    ''' <summary>
    ''' Zips the stream into the archive folder and creates the document record. The path is
    ''' &lt;archive&gt;\&lt;year&gt;&lt;week&gt;\&lt;GUID&gt;.zip, and the zip gets a second,
    ''' separate GUID as password. The relative path and that password go to insertDokumentRecord.
    ''' Needs the insert right on documents; returns Nothing if that check, the zip step or any
    ''' other step fails.
    ''' </summary>
    Public Function insertDokumentStream(ByVal IDAdresse As String, ByVal bezugIDObjekt As String, ByVal bezugIDInstanz As String, ByVal orgDatei As String, ByVal changeDate As DateTime, ByVal memStream As System.IO.MemoryStream, ByVal info As String) As ClassDbRecord
        Dim complFilnameZip As String
        Dim complRelFilenameZip As String
        Dim kennwort As String
        Dim relPath As String
        Dim datum As String
        Dim newRecord As ClassDbRecord = Nothing
        Dim defDokument As ClassObjektDefinition
        Try
            'Zieldatei und Kennwort erzeugen:
            defDokument = getObjektDefinition(IDObjektDokumente, True)
            If defDokument Is Nothing Then
                Exit Try
            End If

            If Not getRechtEinfügen(defDokument) Then
                aBMsgBox("Sie besitzen keine Rechte, um Dokumente einzufügen", "", "", "", False, MessageBoxImage.None, False)
                Exit Try
            End If

            ' Weeks start on Monday, and week 1 is the first with at least four days in the year.
            ' The number is padded to two digits, so week 5 gives "<year>05".
            datum = DatePart(DateInterval.WeekOfYear, Today, FirstDayOfWeek.Monday, FirstWeekOfYear.FirstFourDays)
            If datum.Length = 1 Then datum = "0" & datum
            datum = Today.Year & datum

            kennwort = newGUID()
            relPath = datum & "\" & kennwort & ".zip"

            complRelFilenameZip = relPath

            ' Only the relative part is stored in the record; the full path depends on the access
            ' object's archive folder.
            complFilnameZip = actDatenordnerZugriff.getArchivOrdnerx & "\" & relPath

            'Verzeichnis anlegen
            createOrdner(cutName(complFilnameZip, "\"), True)

            'Vorhandene datei löschen, sonst gibt es Fehler:
            If existDatei(complFilnameZip) Then
                ' An existing file at the target would make the zip step fail, so it is removed
                ' first.
                deleteFile(complFilnameZip, True, False)
            End If

            Dim strPwd As String = newGUID()
            If Not zipFromStream(memStream, complFilnameZip, strPwd, orgDatei) Then
                Exit Try
            End If

            newRecord = insertDokumentRecord(IDAdresse, bezugIDObjekt, bezugIDInstanz, orgDatei, changeDate, info, strPwd, complRelFilenameZip)

        Catch ex As Exception
            showError(ex, 0, "")
        End Try
        Return newRecord
    End Function


    ''' <summary>
    ''' Builds and saves the document record with a new GUID as system_ID. An empty IDAdresse is
    ''' taken from the referenced record through getIDAdresse. When bezugIDInstanz is set, the
    ''' referenced row is loaded with all fields and setDokumentenBezug links it. Returns the record
    ''' built here, which lacks the owner, creation and last-change fields saveRecordEx adds to its
    ''' own copy; Nothing if saving fails.
    ''' </summary>
    Public Function insertDokumentRecord(ByVal IDAdresse As String, ByVal bezugIDObjekt As String, ByVal bezugIDInstanz As String, ByVal orgDatei As String, ByVal changeDate As DateTime, ByVal info As String, ByVal kennwort As String, ByVal relPath As String) As ClassDbRecord
        Dim IDDok As String
        Dim record As ClassDbRecord
        Dim newRecord As ClassDbRecord = Nothing
        Dim defBezug As ClassObjektDefinition
        Dim bezug As ClassDbRecord = Nothing
        Dim autoFelder As Collection
        Try

            IDDok = newGUID()

            'Dokument-Record:
            record = New ClassDbRecord(True)
            record.setValue("system_ID", IDDok, True)

            record.setValue("system_idObject", IDObjektDokumente, True)

            If IDAdresse = "" Then
                IDAdresse = actDatenordnerZugriffServer.getIDAdresse(bezugIDObjekt, bezugIDInstanz)
            End If
            record.setValue("IDAdresse", IDAdresse, True)

            'Lookups von Bezug holen:
            autoFelder = New Collection
            ' Key and value are both IDMitarbeiter; this collection is handed to
            ' setDokumentenBezug together with the referenced row.
            autoFelder.Add("IDMitarbeiter", "IDMitarbeiter")

            'Objekt zu dem das Dokument gehört
            If Not bezugIDInstanz = "" Then
                'Bezugsobjekt laden
                defBezug = getObjektDefinition(bezugIDObjekt, True)
                If actDbInterface.loadRecord(bezug, defBezug.actTableName, bezugIDInstanz, "*", "system_ID", dbFeldTyp.typText, False) Then
                    actDatenordnerZugriffServer.setDokumentenBezug(record, bezug, defBezug, autoFelder)
                End If
            End If

            record.setValue("info", info, True)
            record.setValue("datum", changeDate, True)
            record.setValue("orgFileName", orgDatei, True)
            record.setValue("datenInfo", relPath, True)
            ' This is the password the zip was created with in insertDokumentStream.
            record.setValue("password", konvertString(kennwort), True)
            record.setValue("StatusDatum", Now, True)

            ' Saved with the change-user update, no choice-list learning, no per-field right check
            ' and owner initialization.
            If Not saveRecordEx(record, IDObjektDokumente, True, False, False, True) Then
                Exit Try
            End If

            newRecord = record

        Catch ex As Exception
            showError(ex, 0, "")
        End Try
        Return newRecord
    End Function

    ''' <summary>
    ''' Lists the relations of one record that have related rows. For each relation property whose
    ''' sub-object definition the user may open, related rows are counted under read rights and
    ''' delAuswahl. A record with system_id (the relation property's ID) and anzahl is added when
    ''' the count is above 0. Returns an empty list when none qualify, and Nothing when a definition
    ''' is missing.
    ''' </summary>
    Public Function loadRecordRelationsEx(ByVal IDObjekt As String, _
                                          ByVal IDInstanz As String, _
                                          ByVal delAuswahl As deleteAuswahl) As ClassDbRecordList
        Dim relationen As Collection
        Dim relation As ClassObjektEigenschaft
        Dim def As ClassObjektDefinition
        Dim sel As String
        Dim anzahl As Integer
        Dim anzPath As String
        Dim dbList As New ClassDbRecordList
        Dim dbRec As ClassDbRecord
        Dim gruppenDef As ClassObjektDefinition
        Dim dbRecordList As ClassDbRecordList = Nothing
        Try
            def = getObjektDefinition(IDObjekt, True)
            If def Is Nothing Then Exit Try
            ' For a group, the record's concrete object type is read from the row and its
            ' definition used, so the relations of the actual type are listed.
            If def.actIsGroup Then

                IDObjekt = actDatenordnerZugriffServer.getRecordIDObjekt(def, IDInstanz)
                If IDObjekt = "" Then
                    Exit Try
                End If
                def = getObjektDefinition(IDObjekt, True)
                If def Is Nothing Then Exit Try

            End If

            relationen = def.actEigenschaften.getRelationenEigenschaften
            For Each relation In relationen
                gruppenDef = relation.getUnterObjektDefinition(Nothing)
                If Not gruppenDef Is Nothing Then
                    'Check ob Rechte bestehen Objekt zu öffnen:
                    If getRechtÖffnen(gruppenDef) Then

                        anzPath = "Count(system_ID)"
                        ' The relation supplies the condition linking sub-object rows to
                        ' IDInstanz; getWert then ANDs the user's rights onto it.
                        sel = relation.getRelationSelektion(IDInstanz)
                        anzahl = nzInt(getWert(gruppenDef, sel, anzPath, delAuswahl))
                        If anzahl > 0 Then
                            dbRec = New ClassDbRecord(False)
                            dbRec.add("system_id", relation.actID)
                            dbRec.add("anzahl", anzahl)
                            dbList.Add(dbRec)
                        End If
                    End If

                End If
            Next

            dbRecordList = dbList
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
        Return dbRecordList
    End Function

    ''' <summary>
    ''' Returns the change history of one record, one row per default property the user may open
    ''' that has log entries. Each row holds info, gebundenAn, anzahl, delCount and numbered columns
    ''' daten, datenObj, datum, benutzer and info from 1 to n. nurFeld limits the result to one
    ''' bound field. Portal users get an empty list; Nothing when a definition or the log lookup
    ''' fails.
    ''' </summary>
    Public Function loadProtokoll(ByVal IDObjekt As String, _
                                  ByVal IDInstanz As String, _
                                  ByVal maxHistorie As Integer, _
                                  Optional ByVal nurFeld As String = "") As ClassDbRecordList
        Dim protRecord As ClassProtokollDatensatz
        Dim eigenschaften As Collection
        Dim eigenschaft As ClassObjektEigenschaft
        Dim feld As ClassProtokollFeld
        Dim change As ClassProtokollChange
        Dim dbRow As ClassDbRecord
        Dim def As ClassObjektDefinition
        Dim dbprot As ClassDbRecordList
        Dim defBenutzer As ClassObjektDefinition
        Dim changes As Object = Nothing

        Dim recordList As ClassDbRecordList = Nothing
        Dim anzChanges As Integer
        Dim daten As String
        Dim dataObj As Object

        Try
            dbprot = New ClassDbRecordList
            If actIDAdressePortalUser = "" Then
                defBenutzer = getObjektDefinition(IDObjektBenutzer, True)
                If defBenutzer Is Nothing Then
                    Exit Try
                End If

                def = getObjektDefinition(IDObjekt, True)
                If def Is Nothing Then
                    Exit Try
                End If

                eigenschaften = def.actEigenschaften.getDefaultEigenschaften

                ' The whole history is stored in the record's system_changes column and parsed by
                ' ClassProtokollDatensatz.
                If Not actDbInterface.dLookup(def.actTableName, "system_changes", IDInstanz, changes, Nothing, "system_ID", dbFeldTyp.typText) Then
                    Exit Try
                End If

                protRecord = New ClassProtokollDatensatz(def.actTableName, nzStr(changes))

                For Each eigenschaft In eigenschaften
                    ' Or evaluates both sides, and the comparison with nurFeld ignores case.
                    If (nurFeld = "" Or eigenschaft.actGebundenAn = nurFeld) AndAlso getEigenschaftRecht(def, eigenschaft).getRechtÖffnen Then
                        feld = protRecord.findFeld(eigenschaft.actGebundenAn)
                        If Not feld Is Nothing Then
                            dbRow = New ClassDbRecord(False)
                            dbRow.add("info", eigenschaft.actBezeichnung)
                            dbRow.add("gebundenAn", eigenschaft.actGebundenAn)
                            ' anzahl is the total number of changes, even when maxHistorie cuts
                            ' off the numbered columns.
                            dbRow.add("anzahl", feld.actÄnderungen.Count)
                            dbRow.add("delCount", feld.actCountDel)
                            anzChanges = 1
                            For Each change In feld.actÄnderungen
                                dataObj = Nothing
                                ' Stored text that cannot be converted to the property's user type
                                ' is shown raw, with its datenObj column left Nothing. Otherwise
                                ' it is formatted with eigenschaftToString.
                                If Not stringToData(change.actText, eigenschaft.actDatentypUser, dataObj) Then
                                    daten = change.actText
                                Else
                                    daten = actDatenordnerZugriff.eigenschaftToString(eigenschaft, dataObj, True, False, Nothing)
                                End If

                                dbRow.add("daten" & anzChanges, daten)
                                dbRow.add("datenObj" & anzChanges, dataObj)
                                dbRow.add("datum" & anzChanges, change.actSave.actDatum)
                                ' The user column shows the short info of the user record rather
                                ' than the raw ID.
                                dbRow.add("benutzer" & anzChanges, actDatenordnerZugriff.getKurzinfo(defBenutzer, change.actSave.actIDBenutzer))
                                dbRow.add("info" & anzChanges, change.actSave.actInfo)
                                anzChanges = anzChanges + 1
                                ' maxHistorie 0 means no limit. Example: maxHistorie 2 stops after
                                ' the second change (counter 3 > 2), so only columns 1 and 2
                                ' exist.
                                If maxHistorie > 0 AndAlso anzChanges > maxHistorie Then
                                    Exit For
                                End If
                            Next
                            dbprot.Add(dbRow)
                        End If
                    End If
                Next
            End If
            recordList = dbprot
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
        Return recordList
    End Function


    ''' <summary>
    ''' Sets system_IDUserGroupOwner on new records that have none, using getNeueBesitzer; existing
    ''' records and records with an owner are left as they are.
    ''' </summary>
    Sub initBesitzer(ByVal def As ClassObjektDefinition, ByVal record As ClassDbRecord)
        Dim besitzer As String
        Try

            If Not record.actIstNeu Then
                Exit Try
            End If

            'Besitzer belegt?
            besitzer = nzStr(record.getValue("system_IDUserGroupOwner", True))

            If Not besitzer = "" Then
                Exit Try
            End If
            besitzer = getNeueBesitzer(def, record)

            record.setValue("system_IDUserGroupOwner", besitzer, True)

        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub
    ''' <summary>
    ''' Chooses the owner for a new record, starting from the user's standard new-owner IDs or, if
    ''' empty, the user's own ID. If the definition lists owner-transfer fields, the first field
    ''' whose referenced row yields a non-empty owner that passes the filter test wins. Otherwise,
    ''' with a parent field set, the parent row's owner is used when it passes its own test. If no
    ''' source passes, the start value is kept.
    ''' </summary>
    Private Function getNeueBesitzer(ByVal def As ClassObjektDefinition, ByVal record As ClassDbRecord) As String
        Dim besitzer As String = ""
        Dim feldstring As String
        Dim feld As String
        Dim feldObj As ClassObjektEigenschaft
        Dim wert As String
        Dim idObjektIn As String
        Dim defIn As ClassObjektDefinition
        Dim standardBesitzer As String
        Try
            'standardbesitzer setzen: Alle Filter-Gruppen eintragen
            standardBesitzer = actBenutzer.actStandardNeuBesitzerIDs
            If standardBesitzer = "" Then
                standardBesitzer = actBenutzer.actID
            End If
            If def.actReihenfolgeBesitzerÜbernahme.Count > 0 Then
                For Each feld In def.actReihenfolgeBesitzerÜbernahme
                    feldObj = def.findEigenschaft(feld, False)
                    If Not feldObj Is Nothing Then

                        ' getRecordIDObjekt resolves the referenced row's object type from the
                        ' field's sub-object and the value, so the owner is read with the concrete
                        ' definition.
                        wert = nzStr(record.getValue(feldObj.actGebundenAn, True))

                        idObjektIn = actDatenordnerZugriffServer.getRecordIDObjekt(feldObj.actIDUnterobjekt, wert)
                        defIn = getObjektDefinition(idObjektIn, True)
                        If Not defIn Is Nothing Then
                            feldstring = ModulDatenordnerServer.getBesitzer(actDbInterface, defIn, wert)
                            If Not feldstring = "" Then
                                ' An owner from a definition that uses the user filter is always
                                ' taken; from an unfiltered definition only if it shares an entry
                                ' with the user's filter.
                                If Not defIn.actNoUserFilter OrElse actBenutzerServer.actUserFilter.hatSchnittmenge(feldstring) Then
                                    'Quelle ist im Filter-Bereich
                                    standardBesitzer = nzStr(feldstring)
                                    ' The list is ordered, and the first accepted source ends the
                                    ' search.
                                    Exit For
                                End If
                            End If
                        End If
                    End If
                Next

            ElseIf Not def.actVaterFeld = "" Then
                feldObj = def.findEigenschaft(def.actVaterFeld, True)
                If Not feldObj Is Nothing Then

                    wert = nzStr(record.getValue(feldObj.actGebundenAn, True))
                    ' The parent branch only runs when the parent field is filled.
                    If Not wert = "" Then
                        idObjektIn = actDatenordnerZugriffServer.getRecordIDObjekt(feldObj.actIDUnterobjekt, wert)
                        defIn = getObjektDefinition(idObjektIn, True)
                        If Not defIn Is Nothing Then
                            feldstring = ModulDatenordnerServer.getBesitzer(actDbInterface, defIn, wert)
                            If Not feldstring Is Nothing Then
                                ' Accepted when the user's filter is off, when the parent
                                ' definition uses the user filter, or when the owner is in the
                                ' user's list.
                                If Not actBenutzerServer.actUserFilter.actUseFilter OrElse Not defIn.actNoUserFilter OrElse actBenutzerServer.actUserFilter.getUserListe.Contains(nzStr(feldstring)) Then
                                    standardBesitzer = nzStr(feldstring)
                                End If

                            End If
                        End If
                    End If

                End If
            End If

            besitzer = standardBesitzer
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
        Return besitzer

    End Function

    ''' <summary>
    ''' Checks an action on one row. The definition-level right for aktion is read first, and
    ''' immerVerboten ends with False. Otherwise the row's systemRights text is looked up and judged
    ''' by the overload below. Also False when the right object is missing or the lookup fails.
    ''' </summary>
    Function checkRecordRecht(ByVal def As ClassObjektDefinition, _
                              ByVal IDInstanz As String, _
                              ByVal aktion As typRechtAktion) As Boolean
        Dim flagOk As Boolean = False
        Dim w As Object = Nothing
        Dim recordRight As String
        Dim oneRecht As typRecht
        Dim recht As ClassRechtInclSel
        Try

            recht = getDefRecht(def)
            If recht Is Nothing Then
                Exit Try
            End If
            oneRecht = recht.actRecht.getRecht(aktion)
            If oneRecht = ModulObjTypConst.typRecht.immerVerboten Then
                Exit Try
            End If

            If Not actDbInterface.dLookup(def.actTableName, "systemRights", IDInstanz, w, "", "system_ID", dbFeldTyp.typText) Then
                Exit Try
            End If

            recordRight = nzStr(w)

            ' The string overload combines the row's own rights with the definition-level right.
            flagOk = checkRecordRecht(recordRight, aktion, oneRecht)
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
        Return flagOk
    End Function
    ''' <summary>
    ''' Judges an action from a row's rights text and the definition-level right. Without row
    ''' rights, only a definition-level erlaubt gives True. With row rights, getDatensatzRecht must
    ''' report erlaubt, or the definition must be erlaubt. The row must also report neither
    ''' immerVerboten nor nichtErlaubt. Example: definition nichtErlaubt with row erlaubt gives
    ''' True; definition erlaubt with row nichtErlaubt gives False.
    ''' </summary>
    Function checkRecordRecht(ByVal rechte As String, _
                              ByVal aktion As typRechtAktion, _
                              ByVal globaleRecht As typRecht) As Boolean
        Dim flagOk As Boolean = False
        Dim rechtDatensatz As ClassDatensatzRechte
        Try

            rechtDatensatz = getDatenatzRecht(rechte)
            If rechtDatensatz.actRights.Count = 0 Then
                flagOk = globaleRecht = ModulObjTypConst.typRecht.erlaubt
                Exit Try
            End If

            ' Or evaluates both sides of the first pair; the two row-level bans are checked only
            ' if that pair is True.
            flagOk = (actBenutzerServer.getDatensatzRecht(rechtDatensatz, aktion, typRecht.erlaubt) Or globaleRecht = ModulObjTypConst.typRecht.erlaubt) AndAlso Not actBenutzerServer.getDatensatzRecht(rechtDatensatz, aktion, typRecht.immerVerboten) AndAlso Not actBenutzerServer.getDatensatzRecht(rechtDatensatz, aktion, typRecht.nichtErlaubt)

        Catch ex As Exception
            showError(ex, 0, "")
        End Try
        Return flagOk
    End Function

End Class
