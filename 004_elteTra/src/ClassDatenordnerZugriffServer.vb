Option Compare Text

''' <summary>
''' Server-side data folder access that answers the base class's overridable queries from a SQL
''' database through actDbInterface. These queries cover options, selection lists, object and
''' property definitions, and rights. It also caches the user and group objects it loads from
''' Users_Groups.
''' </summary>
Public Class ClassDatenordnerZugriffServer
    Inherits ClassDatenordnerZugriff

    ''' <summary>
    ''' Set once by the constructor and used by almost every method. close closes it and sets it to
    ''' Nothing; after that, database calls here throw, and each Try block reports the error and
    ''' returns its default result.
    ''' </summary>
    Public actDbInterface As ClassMSSQLDatenbank
    ''' <summary>
    ''' Cache of users and groups already built by getBenutzer, keyed by their ID; Collection keys
    ''' ignore case. Only getBenutzer adds to it, and only resetBenutzer replaces it. The ID "root"
    ''' is never stored here, because findBenutzer answers it from actBasisBenutzer.
    ''' </summary>
    Dim actBenutzerGruppen As New Collection

    ''' <summary>
    ''' Built by initBenutzer without a database record and returned by findBenutzer for the ID
    ''' "root", so that user never causes a Users_Groups query.
    ''' </summary>
    Public actBasisBenutzer As ClassBenutzerServer

    ''' <summary>
    ''' A right in which all four parts are immerVerboten and whose selection is "1=0", a SQL
    ''' condition no row satisfies, so a query filtered by it returns nothing.
    ''' </summary>
    Public actRechtVerboten As ClassRechtInclSel

    Sub New(ByVal dbInterface As ClassMSSQLDatenbank, ByVal datenOrdner As String _
            , ByVal applDef As ClassApplDef _
            , ByVal sqlAnmeldung As ClassAnmeldung _
            , ByVal IDData As String _
            , ByVal MasterBestand As Boolean _
            , ByVal objectVersion As Date _
            , ByVal dbVersion As Date _
            , ByVal sqlAssemblyVersion As Date _
            , ByVal IDDataMasterbestand As String)
        ' The base class receives every argument except dbInterface, which is kept only in this
        ' class.
        MyBase.New(datenOrdner, applDef, sqlAnmeldung, IDData, MasterBestand, objectVersion, dbVersion, sqlAssemblyVersion, IDDataMasterbestand)

        Try
            actDbInterface = dbInterface


            Dim basisRecht As New ClassRecht(ModulObjTypConst.typRecht.immerVerboten _
                                             , ModulObjTypConst.typRecht.immerVerboten _
                                             , ModulObjTypConst.typRecht.immerVerboten _
                                             , ModulObjTypConst.typRecht.immerVerboten)
            ' The empty first argument is the ID slot that getExplizitRecht fills with a
            ' User_Rights system_ID.
            actRechtVerboten = New ClassRechtInclSel("", basisRecht, "1=0")

            ' The base user is created last, after the database interface is stored. Errors are
            ' reported and not rethrown, so a caller can receive an object that is only partly set
            ' up.
            initBenutzer()

        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")
        End Try

    End Sub

    Sub close()
        Try
            ' After this call actDbInterface is Nothing, so any later query, including a second
            ' close, throws inside its Try block and is reported.
            actDbInterface.close()
            actDbInterface = Nothing

        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")
        End Try
    End Sub

    Public Sub resetBenutzer()
        ' Dropping the cache makes every later getBenutzer call rebuild users and groups from
        ' Users_Groups; the base user is rebuilt immediately.
        actBenutzerGruppen = New Collection

        initBenutzer()
    End Sub

    Public Sub initBenutzer()
        Try
            ' A new base user instance replaces the old one on each call, so objects that still
            ' hold the previous instance keep it. It has no database record, the name
            ' "Basis-Gruppe", an empty password, and a user filter built from False, Nothing,
            ' False.
            actBasisBenutzer = New ClassBenutzerServer(Me, "root", Nothing)
            actBasisBenutzer.actBenutzerName = "Basis-Gruppe"
            actBasisBenutzer.actKennwort = ""
            actBasisBenutzer.actUserFilter = New ClassUserFilter(False, Nothing, False)
            actBasisBenutzer.actExportLimit = -1
            actBasisBenutzer.actIDMitarbeiter = "00000000-0000-0000-0000-00000000000"

        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")
        End Try
    End Sub

    ''' <summary>
    ''' Resolves the definition first; an unknown IDObjekt gives "" instead of an error, and
    ''' otherwise the overload below does the lookup.
    ''' </summary>
    Function getRecordIDObjekt(ByVal IDObjekt As String, ByVal IDInstanz As String) As String
        Dim ergebnis As String
        ergebnis = ""


        Try
            Dim def As ClassObjektDefinition
            def = getObjektDefinition(IDObjekt, True)

            If def Is Nothing Then Return ergebnis

            ergebnis = getRecordIDObjekt(def, IDInstanz)

        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")

        End Try

        Return ergebnis
    End Function

    ''' <summary>
    ''' Reads the system_idObject column of the row in def's table whose system_ID is IDInstanz,
    ''' which is the object type stored on that record. It returns "" when the lookup fails or the
    ''' column is empty, because nzStr turns a missing value into "". getKurzinfo uses it to swap a
    ''' group definition for the record's derived one.
    ''' </summary>
    Function getRecordIDObjekt(ByVal def As ClassObjektDefinition, ByVal IDInstanz As String) As String
        Dim ergebnis As String

        Dim wert As Object

        ergebnis = ""
        wert = Nothing

        Try
            If actDbInterface.dLookup(def.actTableName, "system_idObject", IDInstanz, wert, "", "system_ID", dbFeldTyp.typText) Then
                ergebnis = nzStr(wert)
            End If

        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")

        End Try

        Return ergebnis
    End Function

    ''' <summary>
    ''' Builds a one-line summary from the definition's Kurzinfo properties in collection order.
    ''' Each value is formatted by the owning data folder access, shortened by cutString, and joined
    ''' with ", ". Example: the values "Meier", "" and "Bonn" give "Meier, Bonn", because empty
    ''' texts are skipped and no double separators appear. The record must contain every Kurzinfo
    ''' column plus system_delete_at, and getKurzinfo loads exactly these.
    ''' </summary>
    Function recordToKurzinfo(ByVal def As ClassObjektDefinition, ByVal IDInstanz As String, ByVal record As ClassDbRecord, ByVal flagUserRecord As Boolean) As String
        Dim ergebnis As String
        ergebnis = ""

        Try

            Dim eigenschaften As Collection
            eigenschaften = def.actEigenschaften.getKurzinfoEigenschaften()


            For Each eigenschaft As ClassObjektEigenschaft In eigenschaften
                Dim wert As Object
                Dim text As String

                wert = record.getValue(eigenschaft.actGebundenAn, True)
                ' Values loaded from the database are in the database type. When flagUserRecord is
                ' False and the property's user type differs from its database type, the value is
                ' converted first so that formatting sees the user form.
                If Not flagUserRecord AndAlso eigenschaft.actDatentypUser <> eigenschaft.actDatentypDb Then
                    wert = dbToUserWert(wert, eigenschaft)
                End If

                text = def.actMasken.actDatenordnerZugriff.doEigenschaftToString(eigenschaft, wert, True, False, Nothing)

                If text <> "" Then
                    If ergebnis <> "" Then
                        ergebnis += ", "
                    End If
                    ergebnis += cutString(text)

                End If

            Next


            ' When no text is produced, the instance ID is used instead, so a found record never
            ' yields an empty summary.
            If ergebnis = "" Then ergebnis = IDInstanz


            ' A filled system_delete_at marks a soft-deleted row; the example above would then
            ' read "Gelöscht: Meier, Bonn".
            If nzStr(record.getValue("system_delete_at", True)) <> "" Then
                ergebnis = "Gelöscht: " + ergebnis
            End If


        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")

        End Try

        Return ergebnis
    End Function

    ''' <summary>
    ''' Walks from a record up its parent chain until some record yields an address ID. Each pass
    ''' loads the row and asks getAdresse; on no result, getIDVater replaces both IDObjekt (ByRef)
    ''' and IDInstanz with the parent's type and ID. Example: record X has no address field but a
    ''' parent field pointing at address record Y. Pass one finds nothing, getIDVater returns Y's
    ''' type and ID, and pass two returns Y's system_ID. The walk returns "" when an ID becomes "",
    ''' a definition is unknown, or a load fails.
    ''' </summary>
    Function getIDAdresse(ByVal IDObjekt As String, ByVal IDInstanz As String) As String
        Dim ergebnis As String
        ergebnis = ""

        Dim record As ClassDbRecord = Nothing

        Try
            While IDObjekt <> "" And IDInstanz <> ""
                Dim def As ClassObjektDefinition
                def = getObjektDefinition(IDObjekt, True)
                If def Is Nothing Then Return ergebnis

                ' The whole row is loaded because getAdresse and getIDVater read columns that
                ' differ per definition.
                If Not actDbInterface.loadRecord(record, def.actTableName, IDInstanz, "*", "system_ID", ModulDatentypen.dbFeldTyp.typText, False) Then
                    Return ergebnis
                End If

                ergebnis = getAdresse(def, record)
                ' getAdresse can return Nothing, and in VB string comparison Nothing equals "", so
                ' that case also moves on to the parent.
                If ergebnis = "" Then
                    'Ein Vaterobjekt suchen

                    IDInstanz = getIDVater(def, record, IDObjekt)
                Else
                    Return ergebnis
                End If
            End While

        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")

        End Try

        Return ergebnis
    End Function

    ''' <summary>
    ''' For definitions whose root object is IDObjektAdressen, the record itself is the address, so
    ''' its own system_ID is returned. Otherwise the function returns the value of the definition's
    ''' address field, or Nothing when no address field is configured.
    ''' </summary>
    Function getAdresse(ByVal def As ClassObjektDefinition, ByVal record As ClassDbRecord) As String
        getAdresse = Nothing

        Try
            If def.actIDRootObjekt = IDObjektAdressen Then
                'identisch

                getAdresse = nzStr(record.getValue("system_ID", True))
                Exit Function
            End If

            If def.actAdressFeld = "" Then
                Exit Function
            End If

            getAdresse = nzStr(record.getValue(def.actAdressFeld, True))
        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")

        End Try

        Return getAdresse
    End Function

    ''' <summary>
    ''' Follows the parent reference configured in actVaterFeld. IDObjekt is cleared first, so every
    ''' early exit leaves it "", which ends the loop in getIDAdresse. On success, IDObjekt becomes
    ''' the object type the parent property points to (actIDUnterobjekt), and the result is the
    ''' parent's ID taken from the property's bound column.
    ''' </summary>
    Function getIDVater(ByVal def As ClassObjektDefinition, ByVal record As ClassDbRecord, ByRef IDObjekt As String) As String
        Dim ergebnis As String
        ergebnis = ""

        IDObjekt = ""

        Try
            If def.actVaterFeld = "" Then
                Return ergebnis
            End If

            Dim eigenschaft As ClassObjektEigenschaft
            eigenschaft = def.findEigenschaft(def.actVaterFeld, True)
            If eigenschaft Is Nothing Then Return ergebnis

            IDObjekt = eigenschaft.actIDUnterobjekt
            ergebnis = nzStr(record.getValue(eigenschaft.actGebundenAn, True))


        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")

        End Try

        Return ergebnis
    End Function

    ''' <summary>
    ''' Fills link fields of a document record from the record it refers to. Only object-type
    ''' properties of the document definition are touched, and only when they are not listed in
    ''' ausschlussFelder and are still empty, so values already present are never overwritten.
    ''' ausschlussFelder is read for every object-type property and so has to be a Collection, not
    ''' Nothing.
    ''' </summary>
    Sub setDokumentenBezug(ByVal dokuRecord As ClassDbRecord, bezugRecord As ClassDbRecord, ByVal bezugDef As ClassObjektDefinition, ByVal ausschlussFelder As Collection)
        'DokumentFields
        Dim isMainDoc As Boolean
        isMainDoc = True

        Dim dokuEigenschaften As Collection


        Try
            ' The document definition is looked up by the constant IDObjektDokumente, and its
            ' default properties are the candidate link fields.
            dokuEigenschaften = actMasken.getObjektDefinition(IDObjektDokumente, True, "").getDefaultEigenschaften()
            If dokuEigenschaften Is Nothing Then Exit Sub

            For Each eigenschaft As ClassObjektEigenschaft In dokuEigenschaften
                'katalogFields
                'dokuFields
                Dim wert As Object
                wert = Nothing

                If eigenschaft.actTyp = ModulObjTypConst.eigenschaftTyp.Objekt Then
                    If Not ausschlussFelder.Contains(eigenschaft.actGebundenAn) Then
                        'Nur auf leerfelder schreiben
                        If isNull(dokuRecord.getValue(eigenschaft.actGebundenAn, True), eigenschaft.actDatentypUser) Then

                            Dim dokuDef As ClassObjektDefinition
                            dokuDef = eigenschaft.getUnterObjektDefinition(Nothing)
                            'KatalogDef

                            If Not dokuDef Is Nothing Then
                                ' If the referenced record's definition derives from the field's
                                ' target type, the field points straight at that record's
                                ' system_ID, and the generic Bezug fields are then not written.
                                If bezugDef.istAbleitung(dokuDef) Then
                                    wert = bezugRecord.getValue("system_ID", True)
                                    isMainDoc = False
                                Else
                                    Dim dokuEig As ClassObjektEigenschaft
                                    ' Otherwise the field is filled indirectly.
                                    ' findEigenschaftRelation looks for a relation of the target
                                    ' type that leads to bezugDef, and the referenced record's
                                    ' value in that relation's actRelationNachFeld column is
                                    ' copied. This path leaves isMainDoc True.
                                    dokuEig = dokuDef.findEigenschaftRelation(bezugDef, True)

                                    If Not dokuEig Is Nothing Then
                                        wert = bezugRecord.getValue(dokuEig.actRelationNachFeld, True)
                                    End If
                                End If

                                ' Empty values are not written, so the field stays empty when
                                ' neither path finds a value.
                                If Not isNull(wert, eigenschaft.actDatentypUser) Then
                                    dokuRecord.setValue(eigenschaft.actGebundenAn, wert, True)
                                End If
                            End If
                        End If
                    End If
                End If

            Next

            ' When no field pointed straight at the referenced record, the pair
            ' BezugIDObjekt/BezugIDInstanz stores the link instead. It uses the definition's main
            ' group ID rather than its own ID. Definitions whose root is IDObjektAdressen are left
            ' out.
            If isMainDoc And bezugDef.actIDRootObjekt <> IDObjektAdressen Then
                'adressen werden über die Relation erschossen...
                dokuRecord.setValue("BezugIDObjekt", bezugDef.actIDHauptGruppe, True)
                dokuRecord.setValue("BezugIDInstanz", nzStr(bezugRecord.getValue("system_ID", True)), True)

            End If


        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")

        End Try

    End Sub

    ''' <summary>
    ''' Deletes the Preferences row for key. Single quotes in the key are doubled so the key stays
    ''' one SQL string literal. The result is what execute reports, or False after an exception.
    ''' </summary>
    Public Overrides Function doDelOption(ByVal key As String) As Boolean
        doDelOption = False

        Try
            doDelOption = actDbInterface.execute("DELETE Preferences WHERE ID='" + Replace(key, "'", "''") + "'", True, "", True)

        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")

        End Try

        Return doDelOption
    End Function


    ''' <summary>
    ''' Reads the Value column of the Preferences row whose ID is key and turns the stored text into
    ''' typ with stringToData, the counterpart of dataToString in doSetOption. standard is returned
    ''' when the load fails, no row exists, or an error occurs.
    ''' </summary>
    Public Overrides Function doGetOption(ByVal key As String, ByVal typ As ModulDatentypen.dbFeldTyp, ByVal standard As Object) As Object
        Dim record As ClassDbRecord = Nothing
        doGetOption = standard

        Try
            If actDbInterface.loadRecord(record, "Preferences", key, "Value", "ID", dbFeldTyp.typText, True) Then
                If record Is Nothing Then Exit Function

                stringToData(nzStr(record.getValue("Value", True)), typ, doGetOption)
            End If

        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")

        End Try

    End Function

    ''' <summary>
    ''' Stores an option as text. The existing Preferences row is loaded and changed, the value is
    ''' serialized by dataToString, and the row is saved through update keyed on ID. The result is
    ''' update's return value; it is False if loading, creating or saving fails.
    ''' </summary>
    Public Overrides Function doSetOption(ByVal key As String, ByVal typ As ModulDatentypen.dbFeldTyp, ByVal daten As Object) As Boolean
        Dim record As ClassDbRecord = Nothing
        doSetOption = False

        Try
            If actDbInterface.loadRecord(record, "Preferences", key, "ID, Value", "ID", dbFeldTyp.typText, True) Then
                'record ist möglicherweise nothing

                If record Is Nothing Then
                    ' When the load succeeds but finds no row, a fresh record carrying ID = key is
                    ' built and then saved by the same update call.
                    record = createNewDbRecord("ID", key)
                    If record Is Nothing Then Exit Function
                End If

                record.setValue("Value", dataToString(daten, typ, True, False), True)

                doSetOption = actDbInterface.update("Preferences", "ID", record, dbFeldTyp.typText, False)
            End If

        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")

        End Try
    End Function

    ''' <summary>
    ''' Reads the header of a selection list (name, data type, auto-insert flag, encoded flag) from
    ''' its non-deleted row in lists. A placeholder named "unbekannt" with data type typUnbekannt is
    ''' created before the query. It is returned unchanged when the row is missing or the load
    ''' fails, so callers get an object instead of Nothing in those cases.
    ''' </summary>
    Public Overrides Function getAuswahllisteEx(masken As ClassMasken, ByVal IDListe As String) As ClassAuswahlliste
        Dim ergebnis As ClassAuswahlliste
        ergebnis = New ClassAuswahlliste(masken, IDListe, "unbekannt", False, dbFeldTyp.typUnbekannt, False)

        Dim datenRecord As ClassDbRecord = Nothing

        Try
            Dim feld As String
            Dim sel As String

            feld = "name,datatype,auto_insert,encoded"
            sel = "system_ID='" + Replace(IDListe, "'", "''") + "' AND system_delete_at IS NULL"

            If Not actDbInterface.loadRecordSel(datenRecord, "lists", sel, feld, True, "") Then Return ergebnis

            If Not datenRecord Is Nothing Then
                ergebnis.actName = nzStr(datenRecord.getValue("name", True))
                ergebnis.actDatentyp = CType(datenRecord.getValue("datatype", True), dbFeldTyp)
                ergebnis.actAutoInsert = CType(datenRecord.getValue("auto_insert", True), Boolean)
                ergebnis.setKodiert(CType(datenRecord.getValue("encoded", True), Boolean))
            End If

        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")

        End Try

        Return ergebnis
    End Function

    ''' <summary>
    ''' Loads the entries of a list, sorted by name. Only non-deleted rows of this list are
    ''' included, and only those with no IDApplication or with one in the configured application
    ''' list. An optional selektion is appended with AND by appendBedingung. The result is Nothing
    ''' after an error.
    ''' </summary>
    Public Overrides Function getAuswahllisteWerte(liste As ClassAuswahlliste, selektion As String) As ClassDbRecordList
        getAuswahllisteWerte = Nothing

        Dim felder As String = ""

        Try
            felder = "system_ID, system_last_change_IDUser, value, name, last_use_at"

            Dim orderBy As String = "name"

            ' For lists that are not encoded and hold whole or decimal numbers, the name sort
            ' expression is passed through the matching number-format helper together with
            ' actDbInterface.isSql. Other data types, and all encoded lists, sort by the raw name
            ' column.
            If Not liste.actKodiert Then
                Select Case liste.actDatentyp
                    Case dbFeldTyp.typGanzeZahl
                        orderBy = sqlGanzeZahlFormat(orderBy, actDbInterface.isSql)

                    Case dbFeldTyp.typDezimalzahl, dbFeldTyp.typWährung
                        orderBy = sqlDezimalFormat(orderBy, actDbInterface.isSql)

                End Select
            End If

            Dim sel As String
            ' actApplListe is inserted into IN (...) unchanged, so it has to be a valid SQL value
            ' list already.
            sel = "system_delete_at IS NULL AND IDlist='" & Replace(liste.actIDListe, "'", "''") & "' AND (IDApplication is null OR IDApplication IN (" & liste.actMasken.actDatenordnerZugriff.actApplDef.actApplListe & "))"

            sel = appendBedingung(sel, selektion, "AND")

            Return actDbInterface.loadRecords("list_values", sel, felder, orderBy, 0)

        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")

        End Try

        Return getAuswahllisteWerte

    End Function

    ''' <summary>
    ''' Returns a short display text for one record. It returns "" for an empty ID, "Fehler:
    ''' &lt;ID&gt;" when the load fails, and "Nicht gefunden: &lt;ID&gt;" when no row exists.
    ''' Otherwise it returns the summary from recordToKurzinfo.
    ''' </summary>
    Public Overrides Function getKurzinfo(ByVal def As ClassObjektDefinition, ByVal IDInstanz As String) As String
        Dim ergebnis As String
        ergebnis = ""

        Dim record As ClassDbRecord = Nothing

        Dim quote As String = ""
        Dim quoteTrailing As String = ""

        Try
            If IDInstanz = "" Then Return ergebnis

            ' For a group definition, the record's own system_idObject names its concrete derived
            ' definition, and that definition's Kurzinfo properties are used instead. If that
            ' lookup gives nothing, the group definition is kept.
            If def.actIsGroup Then
                'Beim Erstellen ist noch keine Abstimmung erfolgt --> Def ist die Basis-Def
                Dim IDObjekt As String
                IDObjekt = getRecordIDObjekt(def, IDInstanz)
                If IDObjekt <> "" Then
                    Dim defAbleitung As ClassObjektDefinition
                    defAbleitung = def.actMasken.getObjektDefinition(IDObjekt, True, "")
                    'hier nothing möglich
                    If Not defAbleitung Is Nothing Then def = defAbleitung
                End If
            End If


            ' getQuote fills the two delimiters that are put around each column name in the field
            ' list.
            getQuote(quote, quoteTrailing)

            Dim eigenschaften As Collection
            eigenschaften = def.actEigenschaften.getKurzinfoEigenschaften()

            Dim feldliste As String
            ' system_delete_at is always requested so that recordToKurzinfo can mark deleted rows.
            ' A property bound to that same column is skipped in the loop so the column is not
            ' listed twice.
            feldliste = "system_delete_at"
            For Each eigenschaft As ClassObjektEigenschaft In eigenschaften
                If eigenschaft.actGebundenAn <> "system_delete_at" Then
                    'delete kommt doppelt
                    feldliste = feldliste + "," + quote + eigenschaft.actGebundenAn + quoteTrailing
                End If
            Next

            If Not actDbInterface.loadRecord(record, def.actTableName, IDInstanz, feldliste, "system_ID", dbFeldTyp.typText, True) Then
                ergebnis = "Fehler: " + IDInstanz
                Return ergebnis
            End If

            If record Is Nothing Then
                ergebnis = "Nicht gefunden: " + IDInstanz
            Else


                ergebnis = recordToKurzinfo(def, IDInstanz, record, False)

            End If

        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")

        End Try

        Return ergebnis
    End Function

    ''' <summary>
    ''' Builds an object definition from its row in Objects. It returns Nothing when the load fails
    ''' or no row exists. It also returns Nothing when the row is flagged internal_object, and in
    ''' that case the user is told such objects are no longer supported.
    ''' </summary>
    Public Overrides Function getObjektDefEx(ByVal masken As ClassMasken, ByVal IDObjekt As String) As ClassObjektDefinition
        Dim ergebnis As ClassObjektDefinition
        ergebnis = Nothing

        Dim maskenRecord As ClassDbRecord = Nothing

        Try
            Dim feld As String

            ' group and other bracketed names are SQL keywords and must stay in brackets.
            feld = "system_ID,basicIDobject,IDMain_Group,table_name,name,internal_name,order_by,[group]," +
                "write_protection,image_index,show_in_menu,sub_menu_field,auto_open,is_group,gramma_field," +
                "no_brief_info,can_be_deleted,default_search_field,address_field,parent_field,help_theme," +
                "IDapplication,substitution_symbol,old_type_value,no_replication,new_derivations_allowed," +
                "hide_derivation,import_replstatus,archiv,default_right,no_user_filter,list_order,form_order," +
                "internal_object,closeGroups,orderownerdetermination,userHidden,syncField,PortalStandardRecht"
            If Not actDbInterface.loadRecord(maskenRecord, "Objects", IDObjekt, feld, "system_ID", dbFeldTyp.typText, True) Then Exit Function
            If maskenRecord Is Nothing Then Exit Function

            If CBool(maskenRecord.getValue("internal_object", True)) Then
                aBMsgBox("Interne Objekte werden nicht mehr unterstützt", "", "", "", False, System.Windows.MessageBoxImage.None, False)
                Exit Function
            End If

            ergebnis = New ClassObjektDefinition(masken, maskenRecord)


        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")

        End Try


        Return ergebnis
    End Function

    ''' <summary>
    ''' Loads the field properties of a definition's main group, labelled with the group's name plus
    ''' "-Felder", and then adds its relation properties. The result is assigned only at the end, so
    ''' the function returns Nothing unless both steps succeed.
    ''' </summary>
    Public Overrides Function loadEigenschaften(ByVal eigenschaften As ClassObjektEigenschaften) As Collection
        Dim eigenschaftsListe As New Collection


        Try
            If Not ModulDatenordnerServer.loadEigenschaftenEx(actDbInterface, eigenschaftsListe, eigenschaften.actDefHauptgruppe.actBezeichnung + "-Felder",
                    eigenschaften.actDefHauptgruppe.actMasken, eigenschaften.actDefHauptgruppe.actIDObjekt, eigenschaften.actDefHauptgruppe) Then Exit Function

            If Not ModulDatenordnerServer.loadRelationenEigenschaften(actDbInterface, eigenschaften, eigenschaftsListe) Then
                Exit Function
            End If

            loadEigenschaften = eigenschaftsListe

        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")

        End Try
    End Function

    ''' <summary>
    ''' Checks the derived objects of def. It takes every active, non-deleted derived object of def
    ''' that belongs to the configured applications or to def's own application and matches
    ''' getVersionsSelektion. Each derived ID is loaded through getObjektDefinition. The function
    ''' returns False when the query fails or as soon as one loaded definition has no
    ''' actAbleitungVater; otherwise it returns True.
    ''' </summary>
    Public Overrides Function loadSons(ByVal def As ClassObjektDefinition) As Boolean
        loadSons = False

        Try
            Dim db As ClassDbRecordList

            Dim sel As String
            sel = "deactivated=0 AND system_delete_at IS NULL AND basicIDobject='" & Replace(def.actIDObjekt, "'", "''") &
                "' AND IDapplication IN (" & def.actMasken.actDatenordnerZugriff.actApplDef.actApplListe & ",'" & Replace(def.actIDApplikation, "'", "''") & "') AND " & ModulDatenordnerServer.getVersionsSelektion("")

            db = actDbInterface.loadRecords("objects", sel, "system_ID", "", 0)
            If db Is Nothing Then Exit Function

            For Each record As ClassDbRecord In db
                Dim IDObjekt As String
                IDObjekt = nzStr(record.getValue("system_ID", True))

                Dim objektDef As ClassObjektDefinition
                objektDef = def.actMasken.getObjektDefinition(IDObjekt, True, "")
                If objektDef.actAbleitungVater Is Nothing Then Exit Function
            Next

            loadSons = True


        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")

        End Try
    End Function
    ''' <summary>
    ''' Loads the property list of the fixed system object IDObjektSystem, labelled "System-Felder",
    ''' with no main group definition. It returns Nothing on failure.
    ''' </summary>
    Public Overrides Function loadSystemEigenschaften(ByVal masken As ClassMasken) As Collection
        Dim eigenschaftsListe As New Collection

        Try
            If Not ModulDatenordnerServer.loadEigenschaftenEx(actDbInterface, eigenschaftsListe, "System-Felder", masken, IDObjektSystem, Nothing) Then Exit Function

            loadSystemEigenschaften = eigenschaftsListe


        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")

        End Try
    End Function

    'Zugriffsrechte

    Public Overrides Function getDefRechtDirekt(ByVal IDBenutzerGruppe As String, ByVal def As ClassObjektDefinition, ByRef rechtOhneGruppenErbung As ClassRechtInclSel, ByRef rechtInclGruppenErbung As ClassRechtInclSel) As Boolean
        getDefRechtDirekt = False
        rechtOhneGruppenErbung = Nothing
        rechtInclGruppenErbung = Nothing

        Dim benutzer As ClassBenutzerServer
        Dim rechtGruppeIncl As ClassRechtInclSel
        Dim rechtExplizit As ClassRechtInclSel
        Dim rechtGruppeExcl As ClassRechtInclSel

        rechtGruppeIncl = Nothing
        rechtExplizit = Nothing
        rechtGruppeExcl = Nothing

        Dim gruppe As ClassBenutzerServer
        Dim recht As ClassRecht
        Dim rechtVater As ClassRechtInclSel

        rechtVater = Nothing

        Try
            benutzer = getBenutzer(IDBenutzerGruppe)
            If benutzer Is Nothing Then Exit Function

            gruppe = benutzer.actGruppe
            If Not gruppe Is Nothing Then
                rechtGruppeIncl = gruppe.getDefRecht(def, True)
            End If

            If Not def.actAbleitungVater Is Nothing Then
                rechtVater = benutzer.getDefRecht(def.actAbleitungVater, False)
            End If

            recht = def.getDefaultRecht(benutzer.actID)
            If Not recht Is Nothing Then rechtGruppeExcl = New ClassRechtInclSel("", recht, "")

            ' root and administrators never read an explicit row, so rechtExplizit stays Nothing
            ' for them. Under Option Compare Text, the "root" check ignores letter case.
            If benutzer.actID <> "root" And Not benutzer.actIsAdmin Then
                'Explizites Recht laden

                If Not getExplizitRecht(actDbInterface, def.actIDObjekt, benutzer, rechtExplizit) Then Exit Function

            End If

            'Ausnahme und Zuweisung kombinieren

            rechtOhneGruppenErbung = rechtInclSelKombinieren(rechtGruppeExcl, rechtVater)
            ' The merge order is fixed: the default right is merged with the parent right first,
            ' the explicit right is merged onto that, and the group right is added last and only
            ' to the second output. Reordering these calls changes which source is passed as the
            ' first argument of rechtInclSelKombinieren.
            rechtOhneGruppenErbung = rechtInclSelKombinieren(rechtExplizit, rechtOhneGruppenErbung)

            rechtInclGruppenErbung = rechtInclSelKombinieren(rechtOhneGruppenErbung, rechtGruppeIncl)

            getDefRechtDirekt = True

        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")

        End Try

    End Function

    ''' <summary>
    ''' Property-level counterpart of getDefRechtDirekt. It builds collections of
    ''' ClassEigenschaftRecht keyed by bound column name, one without and one with group
    ''' inheritance, and relation properties are never included. It returns False when the user is
    ''' unknown, a rights query fails, or the group's or parent's rights report the status
    ''' typRechteBestimmung.fehler.
    ''' </summary>
    Public Overrides Function getEigenschaftenRechte(ByVal IDBenutzerGruppe As String, ByVal def As ClassObjektDefinition, ByRef eigenschaftenRechteOhneGruppenErbung As Collection, ByRef eigenschaftenRechteInclGruppenErbung As Collection) As Boolean
        getEigenschaftenRechte = False

        eigenschaftenRechteOhneGruppenErbung = Nothing
        eigenschaftenRechteInclGruppenErbung = Nothing

        Dim benutzer As ClassBenutzerServer

        Dim eigenschaften As Collection


        Dim rechteGruppeIncl As Collection
        Dim rechteExplizit As Collection
        Dim rechte As ClassRechte

        rechteGruppeIncl = Nothing
        rechteExplizit = Nothing

        Dim gruppe As ClassBenutzer

        Dim rechtVater As Collection = Nothing

        Dim recht As ClassEigenschaftRecht

        Try
            benutzer = getBenutzer(IDBenutzerGruppe)
            If benutzer Is Nothing Then Exit Function

            eigenschaften = def.getDefaultEigenschaften()

            'explizite Rechte laden

            If Not benutzer.actIsAdmin And benutzer.actID <> "root" Then
                'Alle Rechte laden

                Dim felder As String
                Dim sel As String

                ' Explicit per-property rows are read only for non-admin users other than root.
                ' open is bracketed because it is a SQL keyword.
                felder = "[open],change,IDproperty"

                sel = ModulDatenordnerServer.getFeldRechteSel(benutzer.actID, def.actIDObjekt)

                Dim records As ClassDbRecordList
                records = actDbInterface.loadRecords("user_rights", sel, felder, "", 0)
                If records Is Nothing Then Exit Function

                rechteExplizit = ModulDatenordnerServer.eigenschaftRechteRecordsToListe(records)
            End If


            gruppe = benutzer.actGruppe
            If Not gruppe Is Nothing Then
                rechte = gruppe.getRecht(def)
                If rechte Is Nothing Then Exit Function

                rechteGruppeIncl = rechte.getEigenschaftenRechte(True)
                If rechte.actEigenschaftRechteStatus = ClassRechte.typRechteBestimmung.fehler Then Exit Function
            End If


            If Not def.actAbleitungVater Is Nothing Then
                rechte = benutzer.getRecht(def.actAbleitungVater)
                If rechte Is Nothing Then Exit Function
                rechtVater = rechte.getEigenschaftenRechte(False)
                If rechte.actEigenschaftRechteStatus = ClassRechte.typRechteBestimmung.fehler Then Exit Function
            End If


            Dim eigenschaftErlaubnis As ClassRecht
            Dim recht1 As ClassEigenschaftRecht
            Dim recht2 As ClassEigenschaftRecht
            Dim recht3 As ClassEigenschaftRecht
            Dim recht4 As ClassEigenschaftRecht

            recht = Nothing
            recht1 = Nothing
            recht2 = Nothing

            ' vorhanden is True when any non-relation property of def has a default right entry
            ' for this user ID; see existDefaultEigenschaftRecht.
            Dim vorhanden = existDefaultEigenschaftRecht(def, benutzer.actID)

            If vorhanden Or Not rechteExplizit Is Nothing Or Not rechtVater Is Nothing Then

                ' When only the parent rights or only the explicit rights exist, that collection
                ' is not copied. The result is the same Collection instance as rechtVater or
                ' rechteExplizit.
                If Not vorhanden And rechteExplizit Is Nothing Then
                    eigenschaftenRechteOhneGruppenErbung = rechtVater
                ElseIf Not vorhanden And rechtVater Is Nothing Then
                    eigenschaftenRechteOhneGruppenErbung = rechteExplizit
                Else


                    ' Otherwise, each non-relation property combines up to three candidates. These
                    ' are its default right for this ID (recht1), the parent's right unless the
                    ' property has actÜberschreibung set (recht2), and the explicit right
                    ' (recht4). The default and parent rights are merged first, and the explicit
                    ' right is then merged with that result.
                    eigenschaftenRechteOhneGruppenErbung = New Collection


                    For Each eigenschaft As ClassObjektEigenschaft In eigenschaften
                        If eigenschaft.actTyp <> ModulObjTypConst.eigenschaftTyp.Relation Then
                            eigenschaftErlaubnis = eigenschaft.actDataRights.getRecht(benutzer.actID)
                            If eigenschaftErlaubnis Is Nothing Then
                                recht1 = Nothing
                            Else
                                recht1 = New ClassEigenschaftRecht(eigenschaft.actGebundenAn, eigenschaftErlaubnis)
                            End If

                            If eigenschaft.actÜberschreibung Then
                                recht2 = Nothing
                            Else
                                recht2 = getEigenschaftRecht(rechtVater, eigenschaft)
                            End If


                            recht4 = getEigenschaftRecht(rechteExplizit, eigenschaft)

                            recht = rechtEigenschaftKombinieren(recht1, recht2)
                            recht = rechtEigenschaftKombinieren(recht4, recht)

                            If Not recht Is Nothing Then
                                ' Entries are keyed by actGebundenAn. If two properties are bound
                                ' to the same column, the second Add throws, and the catch ends
                                ' the function with False.
                                eigenschaftenRechteOhneGruppenErbung.Add(recht, eigenschaft.actGebundenAn)
                            End If
                        End If
                    Next
                End If
            End If

            ' The final merge with group rights works like this. If only one side exists, it is
            ' passed through as the same instance. If both exist, each non-relation property
            ' merges its own result (recht2) with the group's (recht3). If neither exists, both
            ' outputs are Nothing and the function still returns True.
            If rechteGruppeIncl Is Nothing Then
                'Keine Gruppen-Rechte
                eigenschaftenRechteInclGruppenErbung = eigenschaftenRechteOhneGruppenErbung

            ElseIf eigenschaftenRechteOhneGruppenErbung Is Nothing Then
                'nur Gruppen Rechte
                eigenschaftenRechteInclGruppenErbung = rechteGruppeIncl
            Else
                eigenschaftenRechteInclGruppenErbung = New Collection

                For Each eigenschaft As ClassObjektEigenschaft In eigenschaften
                    If eigenschaft.actTyp <> ModulObjTypConst.eigenschaftTyp.Relation Then
                        recht2 = getEigenschaftRecht(eigenschaftenRechteOhneGruppenErbung, eigenschaft)
                        recht3 = getEigenschaftRecht(rechteGruppeIncl, eigenschaft)

                        recht = rechtEigenschaftKombinieren(recht2, recht3)
                        If Not recht Is Nothing Then
                            eigenschaftenRechteInclGruppenErbung.Add(recht, eigenschaft.actGebundenAn)
                        End If
                    End If
                Next
            End If

            getEigenschaftenRechte = True

        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")

        End Try

    End Function

    ''' <summary>
    ''' Reports whether any non-relation property of def has an entry keyed by IDBenutzerGruppe in
    ''' its actDataRights.actRights collection. It stops at the first match and returns False after
    ''' an error.
    ''' </summary>
    Private Function existDefaultEigenschaftRecht(ByVal def As ClassObjektDefinition, ByVal IDBenutzerGruppe As String) As Boolean
        existDefaultEigenschaftRecht = False

        Dim eigenschaften As Collection

        Try
            eigenschaften = def.getDefaultEigenschaften()

            For Each eigenschaft As ClassObjektEigenschaft In eigenschaften
                If eigenschaft.actTyp <> ModulObjTypConst.eigenschaftTyp.Relation Then
                    If eigenschaft.actDataRights.actRights.Contains(IDBenutzerGruppe) Then
                        existDefaultEigenschaftRecht = True
                        Exit For
                    End If
                End If
            Next

        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")

        End Try
    End Function


    ''' <summary>
    ''' Looks up a property's right by its bound column name. It returns Nothing for a missing
    ''' collection or key, so callers can pass sources that do not exist.
    ''' </summary>
    Private Function getEigenschaftRecht(ByVal eigenschaftRechte As Collection, ByVal eigenschaft As ClassObjektEigenschaft) As ClassEigenschaftRecht
        getEigenschaftRecht = Nothing

        Try
            If eigenschaftRechte Is Nothing Then Exit Function
            If Not eigenschaftRechte.Contains(eigenschaft.actGebundenAn) Then Exit Function

            getEigenschaftRecht = eigenschaftRechte(eigenschaft.actGebundenAn)
        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")

        End Try
    End Function


    '********************************************************************************************************************
    'Funktionen zu BenutzterAdmin
    Public Function benutzerLogin(ByVal benutzerName As String, ByVal kennwort As String, ByVal kundenportal As Boolean, ByRef IDPortalBenutzer As String) As ClassBenutzerServer
        Dim benutzer As ClassBenutzerServer
        Dim gruppe As String
        Dim benutzerRecord As ClassDbRecord = Nothing

        Try
            IDPortalBenutzer = ""
            Dim devPassword As String
            devPassword = ModulDatenbank.getDatabasePassword

            If kundenportal Then
                'Kundenportal-Anmeldung
                Dim sel As String

                'Auch erlaubte Kennwörter
                sel = ModulDatenordnerServer.getPortalUserSel(benutzerName)

                ' Portal users are read from data_adressen. A missing row and a wrong password
                ' produce the same message.
                If Not actDbInterface.loadRecordSel(benutzerRecord, "data_adressen", sel, "*", True, "") Then Exit Function
                If benutzerRecord Is Nothing Then

                    aBMsgBox("Login-Daten inkorrekt. Login-Name oder Passwort falsch!", "", "", "", False, System.Windows.MessageBoxImage.None, False)

                    Exit Function
                End If

                'Kennwort prüfen
                Select Case CType(nzInt(benutzerRecord.getValue("webStatus", True)), typPortalStatus)
                    ' The statuses gesperrt, registrierungBeantragt and registrierungOffen each
                    ' stop the login with their own message; any other webStatus goes on to the
                    ' password check.
                    Case typPortalStatus.gesperrt
                        aBMsgBox("Login nicht möglich", "", "", "", False, System.Windows.MessageBoxImage.None, False)
                        Exit Function
                    Case typPortalStatus.registrierungBeantragt
                        aBMsgBox("Registrierung noch nicht abgeschlossen", "", "", "", False, System.Windows.MessageBoxImage.None, False)
                        Exit Function
                    Case typPortalStatus.registrierungOffen
                        aBMsgBox("Bitte zuerst registrieren", "", "", "", False, System.Windows.MessageBoxImage.None, False)
                        Exit Function
                End Select


                ' The stored webPassword is passed through konvertString before the comparison,
                ' and the comparison runs in text mode, so letter case is ignored.
                If StrComp(konvertString(nzStr(benutzerRecord.getValue("webPassword", True))), kennwort, CompareMethod.Text) <> 0 Then
                    aBMsgBox("Login-Daten inkorrekt. Login-Name oder Passwort falsch!", "", "", "", False, System.Windows.MessageBoxImage.None, False)

                    Exit Function
                End If

                'alles OK
                IDPortalBenutzer = nzStr(benutzerRecord.getValue("system_ID", True))

                ' The portal user acts with the rights of the user or group named in
                ' webSystemBenutzer, or of the ID "Kundenportal" when that is empty. If
                ' getBenutzer finds nothing, the result is Nothing.
                gruppe = nzStr(benutzerRecord.getValue("webSystemBenutzer", True))
                If gruppe = "" Then
                    gruppe = "Kundenportal"
                End If

                benutzer = getBenutzer(gruppe)

            Else
                ' If the entered password equals a non-empty database password, compared
                ' case-sensitively, the login yields an administrator "developers" built like the
                ' base user. This user is not cached, and the entered name is not consulted in
                ' this branch.
                If devPassword <> "" AndAlso StrComp(kennwort, devPassword, CompareMethod.Binary) = 0 Then
                    'Developers Password
                    benutzer = New ClassBenutzerServer(Me, "developers", Nothing)
                    benutzer.actBenutzerName = "Entwickler"
                    benutzer.actIsAdmin = True
                    benutzer.actKennwort = ""
                    benutzer.actUserFilter = New ClassUserFilter(False, Nothing, False)
                    benutzer.actExportLimit = -1
                    benutzer.actIDMitarbeiter = "00000000-0000-0000-0000-00000000000"
                Else
                    ' getBenutzerFromName checks the name and password and returns the matching
                    ' ID, with "" meaning the login is rejected.
                    gruppe = ModulDatenordnerServer.getBenutzerFromName(actDbInterface, benutzerName, kennwort)
                    If gruppe = "" Then Exit Function

                    benutzer = getBenutzer(gruppe)

                End If
            End If
            benutzerLogin = benutzer

        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")

        End Try
    End Function

    ''' <summary>
    ''' Returns the user or group for an ID. On first use it loads the row from Users_Groups, runs
    ''' init, and caches the object in actBenutzerGruppen. An empty ID gives Nothing, and "root"
    ''' gives actBasisBenutzer without a query. When init fails nothing is cached, so the next call
    ''' tries again.
    ''' </summary>
    Public Function getBenutzer(ByVal IDBenutzerGruppe As String) As ClassBenutzerServer
        Dim ergebnis As ClassBenutzerServer
        ergebnis = Nothing

        Dim record As ClassDbRecord = Nothing


        Try
            If IDBenutzerGruppe = "" Then Exit Function

            ' Lookup and insert form a single step for each instance. Without the lock, two
            ' threads could both miss the cache, and the second Collection.Add with the same key
            ' would throw.
            SyncLock Me
                ergebnis = findBenutzer(IDBenutzerGruppe)
                If Not ergebnis Is Nothing Then Return ergebnis

                If Not actDbInterface.loadRecord(record, "Users_Groups", IDBenutzerGruppe, "*", "system_ID", dbFeldTyp.typText, False) Then Exit Function

                Dim benutzer As New ClassBenutzerServer(Me, IDBenutzerGruppe, record)

                If Not benutzer.init() Then
                    Exit Function
                End If

                'Collection ergänzen
                actBenutzerGruppen.Add(benutzer, IDBenutzerGruppe)

                ergebnis = benutzer

            End SyncLock

        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")

        End Try

        Return ergebnis
    End Function

    ''' <summary>
    ''' A cache-only lookup that never reaches the database. Contains is checked first because
    ''' indexing a Collection with a missing key throws.
    ''' </summary>
    Private Function findBenutzer(ByVal IDBenutzerGruppe As String) As ClassBenutzerServer
        findBenutzer = Nothing

        Try
            If IDBenutzerGruppe = "" Then Exit Function

            If IDBenutzerGruppe = "root" Then
                Return actBasisBenutzer
            End If

            If Not actBenutzerGruppen.Contains(IDBenutzerGruppe) Then Exit Function
            findBenutzer = actBenutzerGruppen(IDBenutzerGruppe)

        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")

        End Try

    End Function

    ''' <summary>
    ''' Reads the explicit object right of one user or group for IDObjekt from User_Rights, using
    ''' the dbInterface passed in rather than actDbInterface. No matching non-deleted row is not an
    ''' error: the function returns True and leaves rechtInclSel as Nothing.
    ''' </summary>
    Public Function getExplizitRecht(ByVal dbInterface As ClassDatenbank, ByVal IDObjekt As String, ByVal benutzer As ClassBenutzer, ByRef rechtInclSel As ClassRechtInclSel) As Boolean
        getExplizitRecht = False
        rechtInclSel = Nothing

        Dim feld As String
        Dim sel As String

        Dim record As ClassDbRecord = Nothing

        Try
            feld = "system_ID,[open],[change],[insert],[delete],[selection]"
            sel = "system_delete_at is Null AND system_idObject='546121324' " +
                "AND IDuser_group='" & Replace(benutzer.actID, "'", "''") & "' " +
                "AND IDobject='" & Replace(IDObjekt, "'", "''") & "'"


            If Not dbInterface.loadRecordSel(record, "User_Rights", sel, feld, True, "") Then Exit Function
            If record Is Nothing Then
                getExplizitRecht = True
                Exit Function
            End If


            ' The ClassRecht constructor receives the columns in the order open, change, delete,
            ' insert. The selection text and the row's system_ID go into the ClassRechtInclSel
            ' below.
            Dim recht As New ClassRecht(CType(record.getValue("open", True), ModulObjTypConst.typRecht), CType(record.getValue("change", True), ModulObjTypConst.typRecht), CType(record.getValue("delete", True), ModulObjTypConst.typRecht), CType(record.getValue("insert", True), ModulObjTypConst.typRecht))
            Dim selRecht As String = nzStr(record.getValue("selection", True))

            rechtInclSel = New ClassRechtInclSel(nzStr(record.getValue("system_ID", True)), recht, selRecht)
            getExplizitRecht = True


        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")

        End Try
    End Function

    ''' <summary>
    ''' True, wenn im Vorlagen-Ordner des Datenordners noch Word-Vorlagen im alten Format (*.doc) liegen
    ''' </summary>
    Public Function hasOldTemplates() As Boolean
        hasOldTemplates = False
        Try
            Dim vorlagenOrdner As String = actDatenOrdner & "\" & ModulObjTypConst.constVorlagenOrdner
            ' A missing template folder means False.
            If Not IO.Directory.Exists(vorlagenOrdner) Then Exit Function
            ' Subfolders are searched as well. Under Option Compare Text, the extension check
            ' ignores case, so "X.DOC" counts while ".docx" files are filtered out.
            For Each datei As String In IO.Directory.GetFiles(vorlagenOrdner, "*.doc", IO.SearchOption.AllDirectories)
                ' "*.doc" findet unter Windows auch *.docx
                If IO.Path.GetExtension(datei) = ".doc" Then Return True
            Next
        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")
        End Try
    End Function

End Class
