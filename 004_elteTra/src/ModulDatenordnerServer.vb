Option Compare Text

Public Module ModulDatenordnerServer

    ''' <summary>
    ''' liefert für eine Instanz den Update-Key für alle anzupassenden Felder
    ''' </summary>
    Function getSyncKey(ByVal dbInterface As ClassDatenbank, ByVal def As ClassObjektDefinition, ByVal objRecord As ClassDbRecord, ByVal syncFelder As Collection) As String


        ' Builds the key by appending the current value of each sync field, in collection order,
        ' with a semicolon before every value after the first non-empty key. A field present in
        ' objRecord takes its value from there; otherwise the stored row of the same instance is
        ' read. On a load failure or an exception the key built so far is returned.
        Dim eigenschaft As ClassObjektEigenschaft : Dim eigenschaft1 As ClassObjektEigenschaft
        ' Loaded lazily, at most once per call, and then reused for every sync field that
        ' objRecord does not contain.
        Dim datenRecord As ClassDbRecord = Nothing
        Dim IDObject As String : Dim selFelder As String
        ' Filled by getQuote just before the first load and used to wrap each bound column name in
        ' the select list.
        Dim quoteStart As String = "" : Dim quoteEnde As String = ""

        Dim updateKey As String = ""

        Try

            For i = 1 To syncFelder.Count

                eigenschaft = syncFelder.Item(i)

                If updateKey <> "" Then updateKey = updateKey & ";"
                ' The field is missing from the in-memory record, so its value has to come from
                ' the stored row.
                If Not objRecord.existFeld(eigenschaft.actGebundenAn) Then

                    'nur bestehende Ist-Daten-Werte aktualisieren
                    If Not objRecord.actIstNeu Then

                        'Ist-Daten-Record laden: ohne die Formularfelder-Abgleichfelder '(keine schnelle Nachladen auf dem selben Record zulassen)
                        If datenRecord Is Nothing Then

                            ' Quote characters are only fetched when a database load is actually
                            ' needed.
                            getQuote(quoteStart, quoteEnde)

                            ' The select list holds system_ID plus every sync field, not just the
                            ' current one, so this single load serves all later missing fields.
                            ' For example, with fields A and B and quotes q1/q2 it becomes
                            ' "system_ID,q1Aq2,q1Bq2".
                            selFelder = "system_ID" : For ii = 1 To syncFelder.Count : eigenschaft1 = syncFelder.Item(ii) : selFelder = selFelder & "," & quoteStart & eigenschaft1.actGebundenAn & quoteEnde : Next

                            IDObject = nzStr(objRecord.getValue("system_ID"))

                            ' Looks the row up by the system_ID of objRecord, compared as text. A
                            ' failed load leaves via Exit Try, so the caller gets the partial key
                            ' without a separate message from this method.
                            If Not dbInterface.loadRecord(datenRecord, def.actTableName, IDObject, selFelder, "system_ID", dbFeldTyp.typText) Then Exit Try

                        End If

                        ' The value comes from the stored row, because the in-memory record does
                        ' not carry this field.
                        updateKey = updateKey & nzStr(datenRecord.getValue(eigenschaft.actGebundenAn))

                    End If

                Else

                    updateKey = updateKey & nzStr(objRecord.getValue(eigenschaft.actGebundenAn))

                End If

            Next i

            For Each eigenschaft In syncFelder


            Next

        Catch ex As Exception
            ' Errors are reported through showError and not rethrown, so callers always receive a
            ' string.
            showError(ex)
        End Try

        Return updateKey

    End Function

    ''' <summary>
    '''  liefert die IDList für den Eigentümer-Record
    ''' </summary>
    Function getBesitzer(ByVal dbInterface As ClassDatenbank, ByVal def As ClassObjektDefinition, ByVal IDInstanz As String) As String

        Dim Datentabelle As ClassDbRecord = Nothing
        Dim Eigentümer As String = ""

        Try

            ' An empty ID or a missing definition returns "" without querying the database.
            If IDInstanz = "" Or def Is Nothing Then Exit Try

            ' Reads only the owner column of the row whose system_ID equals IDInstanz, compared as
            ' text. A failed load also returns "".
            If Not dbInterface.loadRecord(Datentabelle, def.actTableName, IDInstanz, "system_IDUserGroupOwner", "system_ID", dbFeldTyp.typText) Then Exit Try

            Eigentümer = nzStr(Datentabelle.getValue("system_IDUserGroupOwner"))

        Catch ex As Exception
            showError(ex)
        End Try

        Return Eigentümer

    End Function

    ''' <summary>
    ''' prüft, ob sich die wichtigsten Abgleich-Felder gegenüber der Info-Tabelle geändert haben
    ''' </summary>
    Function checkAbgleichfeldGeändert(ByVal def As ClassObjektDefinition, ByVal updateRecord As ClassDbRecord) As Boolean

        ' False is the default, so early exits and exceptions both report "unchanged".
        checkAbgleichfeldGeändert = False

        Try

            'auf die Benutzung der Abgleich-Felder checken: gibt es überhaupt welche
            Dim abgleichfelder As Collection = def.actEigenschaften.getSyncEigenschaften
            ' Without any sync properties there is nothing whose change could matter.
            If abgleichfelder Is Nothing OrElse abgleichfelder.Count = 0 Then Exit Try

            ' Only the fields actually carried by updateRecord are tested, and the result is True
            ' at the first one whose bound column is a key of the sync collection.
            ' Collection.Contains tests keys, so that collection has to be keyed by bound column
            ' name.
            For Each dbFeld As ClassDbFeld In updateRecord.actFelder.Values
                If abgleichfelder.Contains(dbFeld.actGebundenAn) Then
                    checkAbgleichfeldGeändert = True
                    Exit Try
                End If
            Next

        Catch ex As Exception
            showError(ex)
        End Try

    End Function

    ''' <summary>
    ''' ladet die aBTabelef/Properties verifiziert: die für die jeweilig aktuelle Version vorhandenen 
    '''   darf dabei nur auf der user database eingesetzt werden (Verifikation --> Version)
    ''' </summary>
    Function loadEigenschaftenEx(ByVal dbInterface As ClassDatenbank, ByVal eigenschaften As Collection, ByVal info As String, ByVal masken As ClassMasken, ByVal IDObjekt As String, Optional def As ClassObjektDefinition = Nothing) As Boolean

        Dim datenRecord As ClassDbRecord : Dim eigenschaft As ClassObjektEigenschaft
        Dim selFelder As String : Dim selektion As String
        Dim recordliste As ClassDbRecordList

        ' Stays False only if loadRecords returns Nothing or an exception occurs.
        loadEigenschaftenEx = False

        Try

            ' Fixed list of property columns that ClassObjektEigenschaft reads from each record.
            selFelder = "IDobject,name,type,IDsub_object,bound_on,no_report,info,datatype_user,datatype_database,field_size,coded,show_in_brief_info,width_in_list,value_required" &
                ",formula,no_sum,is_compare_field,IDcommand,default_value,emphasized,hide_name,show_age,emphasize_name,back_color_name,text_color_name,back_color_data" &
                ",text_color_data,substitution_symbol,selection,id_auto_value,is_system_property,dont_copy_from_parent,back_color_segment,text_color_segment,stretch_segment,alwaysObjSelection,show_zero,segment,image_index,write_protection,height_in_rows,relation_field,Relation_auto_open,relation_selection,relation_archiv" &
                ",overwrite,IDList,hidden,breaklines,system_id,relation_derivation_info,show_as_relation,isAutoBerichtFeld,listsystem_table,listsystem_orderBy,listsystem_infofield,listsystem_codefield,listsystem_distinctSelection,no_replication,notInRegister,objektFeld,not_is_rtf_memo"

            ' Single quotes in IDObjekt are doubled so the value stays inside its SQL literal,
            ' while actApplListe is inserted as is and must already be a valid SQL value list.
            ' Rows without an application apply to every application; deleted rows and rows
            ' outside the current version range are excluded.
            selektion = "IDobject='" & Replace(IDObjekt, "'", "''") & "' AND system_delete_at is null AND (IDapplication is null OR IDapplication IN (" & masken.actDatenordnerZugriff.actApplDef.actApplListe & "))" _
                & " AND " & getVersionsSelektion()
            ' Properties of type 11 are never loaded here.
            selektion = selektion & " AND Type<>11"

            recordliste = dbInterface.loadRecords("properties", selektion, selFelder, "", 0)
            If recordliste Is Nothing Then Exit Try

            ' Each row becomes one property object added through addEigenschaft. Zero rows still
            ' count as success.
            For Each datenRecord In recordliste

                ' def is optional and may be passed on as Nothing.
                eigenschaft = New ClassObjektEigenschaft(masken, def, datenRecord)

                addEigenschaft(eigenschaften, eigenschaft)

            Next

            loadEigenschaftenEx = True

        Catch ex As Exception
            showError(ex)
        End Try

    End Function

    ''' <summary>
    ''' ladet die Properties für die als RELATION eingetragenen Eigenschaften
    '''    und trägt eine virtuelle Eigenschaft in die Eigenschaften-Collection ein, die die RELATIONEN - Eigenschaft repräsentiert
    '''     für den Eintrag wird das zugehörige Objekt auf die IDRelation gesetzt, wenn die Relation IDRelation ergänzt
    ''' </summary>
    Function loadRelationenEigenschaften(ByVal dbInterface As ClassDatenbank, ByVal eigenschaften As ClassObjektEigenschaften, ByVal liste As Collection) As Boolean

        Dim datenRecord As ClassDbRecord
        Dim selFelder As String : Dim selektion As String
        Dim recordliste As ClassDbRecordList
        Dim IDProperties As String : Dim IDObjekt As String : Dim bezeichner As String
        Dim relationsFeld As String
        ' relationsInterneBez is declared outside the loop, but both branches of the
        ' normal-relation path set it before use, so no value carries over to the next row.
        Dim autoOpenRelationen As Boolean : Dim relationsInterneBez As String = ""
        Dim relationsSelektion As String

        loadRelationenEigenschaften = False

        Try

            selFelder = "system_ID,IDObject,relation_field,bound_on,relation_auto_open,relation_selection,show_derivation,relation_name,relation_derivation_info"
            ' Selects type-2 properties flagged show_as_relation whose sub-object is this main
            ' group, i.e. other objects that point at it. IDObject '0' is excluded; the
            ' application and version filters match loadEigenschaftenEx.
            selektion = "IDObject<>'0' AND show_as_relation=1 And system_delete_at is null AND type=2 And IDsub_object='" & Replace(eigenschaften.actDefHauptgruppe.actIDObjekt, "'", "''") & "'" _
                & " AND (IDapplication is null OR IDapplication IN (" & eigenschaften.actMasken.actDatenordnerZugriff.actApplDef.actApplListe & "))" _
                & " AND " & getVersionsSelektion()

            recordliste = dbInterface.loadRecords("properties", selektion, selFelder, "", 0)
            ' Nothing from loadRecords means False; an empty list still returns True.
            If recordliste Is Nothing Then Exit Try

            For Each datenRecord In recordliste

                IDProperties = nzStr(datenRecord.getValue("system_ID"))
                IDObjekt = nzStr(datenRecord.getValue("IDObject"))

                relationsFeld = nzStr(datenRecord.getValue("relation_field"))
                ' A stored relation_field only triggers a notice, because the next line always
                ' takes the reference column from bound_on.
                If relationsFeld <> "" Then aBMsgBox("Das Bezugs-Feld wird automatisch bestimmt",, flagShowBoxAlways:=False)
                relationsFeld = nzStr(datenRecord.getValue("bound_on"))

                autoOpenRelationen = CBool(datenRecord.getValue("relation_auto_open"))
                ' Built as "Relation" plus the property row's system_ID, e.g. row 42 gives
                ' "Relation42", so each relation entry has its own key.
                Dim IDRelation As String

                Dim showDerivation As Boolean = CBool(datenRecord.getValue("show_derivation"))
                Dim deriveFromAllInstances As Boolean = CBool(datenRecord.getValue("relation_derivation_info"))
                Dim def As ClassObjektDefinition

                'die intern-verwendete relations-ID, die für ausgeschriebene UND abgeleitete Relationen unterschiedlich ist
                IDRelation = "Relation" & IDProperties

                bezeichner = nzStr(datenRecord.getValue("relation_name"))

                ' Before use, the stored selection is rewritten by relationsSelektionAnpassen
                ' against the data-folder access and the reference column.
                relationsSelektion = nzStr(datenRecord.getValue("relation_selection"))

                'ggf. IDBenutzerGruppe ergänzen bzw. #NEWDATA# durch symbolische Datenordner-Suchregister-Daten,IDBenutzerGruppe# ersetzen,
                relationsSelektion = relationsSelektionAnpassen(eigenschaften.actMasken.actDatenordnerZugriff, relationsSelektion, relationsFeld)

                ' The object definition is needed only to list derivations or to borrow the
                ' object's name when no relation name is stored. Otherwise def stays Nothing.
                If showDerivation Or bezeichner = "" Then

                    def = eigenschaften.actMasken.getObjektDefinition(IDObjekt)

                Else
                    def = Nothing

                End If

                ' AndAlso keeps def.actIsGroup from being evaluated when showDerivation is False,
                ' which is the case where def may be Nothing. Only group objects are expanded into
                ' their derivations.
                If showDerivation AndAlso def.actIsGroup Then
                    'abgeleitete Relationen eintragen

                    eigenschaften.insertRelationAbleitungen(liste, def, autoOpenRelationen, IDRelation, relationsFeld, relationsSelektion, bezeichner)

                Else
                    'normale Relationen eintragen

                    '  falls keine Bezeichnung eingetragen: Objekt-Bezeichnung verwenden
                    If bezeichner = "" Then
                        ' Without a stored relation name, both the display name and the internal
                        ' name come from the related object's definition.
                        bezeichner = def.actBezeichnung
                        relationsInterneBez = def.actInterneBezeichnung
                    Else
                        relationsInterneBez = ""
                    End If

                    ' A failing insert stops the whole loop and returns False. Entries already
                    ' added to liste for earlier rows remain there.
                    If Not eigenschaften.insertRelation(liste, IDRelation, IDObjekt, autoOpenRelationen, bezeichner, relationsInterneBez, relationsFeld, relationsSelektion, deriveFromAllInstances) Then Exit Try

                End If

            Next

            loadRelationenEigenschaften = True

        Catch ex As Exception
            showError(ex)
        End Try

    End Function

    ''' <summary>
    ''' liefert die Selektion für die Versionen als String
    ''' </summary>
    Function getVersionsSelektion(Optional tabelle As String = "") As String
        ' Returns "" if an exception occurs.
        getVersionsSelektion = ""
        Try

            ' Column names stay unqualified unless a table name is given.
            Dim vonVersion As String = "vonVersion" : Dim bisVersion As String = "bisVersion"

            If tabelle <> "" Then
                vonVersion = tabelle & "." & vonVersion : bisVersion = tabelle & "." & bisVersion
            End If

            ' The Double 17.0 is converted to "17" on concatenation. With tabelle "p" the result
            ' is "(p.vonVersion IS NULL OR p.vonVersion<=17) AND (p.bisVersion IS NULL OR
            ' p.bisVersion>=17)", so a null bound counts as open-ended.
            getVersionsSelektion = "(" & vonVersion & " IS NULL OR " & vonVersion & "<=" & 17.0 & ")" _
                & " AND (" & bisVersion & " IS NULL OR " & bisVersion & ">=" & 17.0 & ")"

        Catch ex As Exception
            showError(ex)
        End Try

    End Function


    ''' <summary>
    ''' liefert bei Erfolg eine gültige neue Instanz des ClassDatenordnerZugriff
    ''' </summary>
    Function openDatenordnerServer(ByVal datenOrdner As String,
                                   Optional ByVal sqlAnmeldung As ClassAnmeldung = Nothing,
                                   Optional ByVal IDApplikation As String = "") As ClassDatenordnerZugriffServer

        Dim dbSystem As ClassMSSQLDatenbank
        Dim sql As String : Dim applLokaleDB As Boolean : Dim serverInstanz As String : Dim masterBestand As Boolean
        Dim objectVersion As Date : Dim dbVersion As Date
        Dim sqlAssemblyVersion As Date
        Dim IDData As String = "" : Dim IDDataMasterbestand As String
        Dim applDef As New ClassApplDef

        ' Every failure path leaves the result as Nothing.
        openDatenordnerServer = Nothing
        IDDataMasterbestand = ""

        Try

            If Not existOrdner(datenOrdner) Then

                aBMsgBox("Der Daten-Ordner '{Info1}' existiert nicht",
                         datenOrdner,
                         flagShowBoxAlways:=False)

                Exit Try
            End If

            ' A folder counts as a data folder only when it contains aBDatabase.mdf.
            If Not existDatei(datenOrdner & "\aBDatabase.mdf") Then

                aBMsgBox("Ungültiger Daten-Ordner '{Info1}'",
                         datenOrdner,
                         flagShowBoxAlways:=False)

                Exit Try

            End If


            If sqlAnmeldung Is Nothing Then

                ' Without a supplied login, the login is read from aBOptions.ini in the data
                ' folder for the current PC name. If none is found, the method stops.
                sqlAnmeldung = loadAnmeldung(datenOrdner, getPcName, dateiname:="aBOptions.ini")
                If sqlAnmeldung Is Nothing Then Exit Try
            End If

            ' The connection always uses SQL Server authentication with the login's server,
            ' database, user and password.
            dbSystem = New ClassMSSQLDatenbank(getTimeoutSec(), sqlAnmeldung.actServer, sqlAnmeldung.actDatenbank, sqlAnmeldung.actBenutzer, sqlAnmeldung.actKennwort, typAuthentifizierung.sqlServer)

            If Not dbSystem.open Then Exit Try

            ' For this session, concatenating a string with NULL yields the string instead of
            ' NULL.
            sql = "SET CONCAT_NULL_YIELDS_NULL OFF"
            dbSystem.execute(sql,)

            ' For this session, date literals given as text are read in day, month, year order.
            sql = "SET DATEFORMAT dmy"
            dbSystem.execute(sql,)

            ' Each step runs only if the previous one succeeded. An empty IDApplikation is filled
            ' in by getApplikation before applDef.load uses it.
            If getApplikation(dbSystem, IDApplikation, masterBestand, IDData, objectVersion, dbVersion, sqlAssemblyVersion, IDDataMasterbestand) Then

                If checkVersion(dbVersion, sqlAssemblyVersion, datenOrdner) Then

                    ' The application definition is loaded through the program database interface,
                    ' not through the data-folder connection.
                    If Not applDef.load(IDApplikation, ModulDatenordner.actProgrammDatenbank.actPrgDbInterface) Then

                        aBMsgBox("Keine gültige Applikation im Daten-Ordner '" & datenOrdner & "' eingetragen.")

                    Else
                        ' The open connection is handed to the new access object, and Exit Try
                        ' skips the close below, so that object now owns the connection.
                        openDatenordnerServer = New ClassDatenordnerZugriffServer(dbSystem, datenOrdner, applDef, sqlAnmeldung, IDData, masterBestand,
                                                                                  objectVersion, dbVersion, sqlAssemblyVersion, IDDataMasterbestand)
                        Exit Try
                    End If

                End If

            End If

            ' Reached by every path after a successful open that did not create the access object,
            ' so those connections are closed here.
            dbSystem.close()

        Catch ex As Exception
            showError(ex)
        End Try

    End Function

    ''' <summary>
    ''' liefert die Werte der Datenbank aBOrdner (applikation, master-bestand, id-data,...)
    '''  liefert false im Fehlerfall
    ''' </summary>
    ''' <param name="IDApplikation">liefert bzw. übergibt die ID der  Applikation</param>
    ''' <param name="MasterBestand">liefert bzw. übergibt, ob die aktuelle Datenbank eine Masterbestand ist</param>
    ''' <param name="IDData">liefert die ID des Datenbestandes. 
    '''       existiert noch keine ID, wird die ID angelegt, eingetragen und auch zurückgeliefert.</param>
    Function getApplikation(ByVal dbUser As ClassDatenbank, ByRef IDApplikation As String, ByRef MasterBestand As Boolean, ByRef IDData As String,
                            ByRef objectVersion As Date, ByRef dbVersion As Date, ByRef sqlAssemblyVersion As Date,
                            ByRef IDDataMasterbestand As String, Optional checkFeldVorhanden As Boolean = False) As Boolean

        Dim InfoRecordZeile As ClassDbRecord = Nothing : Dim selFelder As String : Dim feldVorhanden As Boolean
        Dim dbLookupValue As Object = Nothing

        getApplikation = False

        Try

            ' The IDMasterbestand column is probed only on request; otherwise it is assumed to
            ' exist and is selected.
            If checkFeldVorhanden Then
                feldVorhanden = dbUser.checkFeldVorhanden("Info", "IDMasterbestand")
            Else
                feldVorhanden = True
            End If

            selFelder = "ID,IDApplication,master_database,id_data,object_version,database_version" : If feldVorhanden Then selFelder = selFelder & ",IDMasterbestand"

            ' Reads the first row of the Info table with no selection. If no row can be loaded,
            ' the result is False.
            If Not dbUser.loadRecordSel(InfoRecordZeile, "Info", "", selFelder, False, "") Then Exit Try

            ' Precedence for the application ID: the caller's value, then the IDApplication
            ' command-line option, then the Info row.
            If IDApplikation = "" Then

                IDApplikation = getOption(getCmdLine, "IDApplication")
                If IDApplikation = "" Then IDApplikation = nzStr(InfoRecordZeile.getValue("IDApplication"))

            End If

            MasterBestand = CBool(InfoRecordZeile.getValue("master_database"))

            ' CDate raises on a value it cannot convert. The handler then reports it and the
            ' function returns False.
            objectVersion = CDate(InfoRecordZeile.getValue("object_version"))
            dbVersion = CDate(InfoRecordZeile.getValue("database_version"))

            ' When the column is not selected, the ByRef output is cleared rather than left with
            ' the caller's value.
            If feldVorhanden Then IDDataMasterbestand = nzStr(InfoRecordZeile.getValue("IDMasterbestand")) Else IDDataMasterbestand = ""

            'die DatenbestandsID ist die GlobalID des gesamten Datenbestandes - sie ist in der Info Datenbank abgespeichert
            'repräsentiert wird der Datenbestand durch die Daten in Info und durch die Dateien im Ordner Dateien
            IDData = nzStr(InfoRecordZeile.getValue("id_data"))

            ' A missing data ID is generated once and written back, so later calls read the same
            ' ID. If the update fails, the function returns False while IDData already holds the
            ' new GUID.
            If IDData = "" Then
                IDData = newGUID()

                InfoRecordZeile.setValue("id_data", IDData)
                If Not dbUser.update("Info", "id", InfoRecordZeile, dbFeldTyp.typText, False) Then Exit Try

            End If

            ' The SQL assembly version comes from the scalar function dbo.aBVersion(). If the
            ' lookup fails, only a message is shown and the function still succeeds, with
            ' sqlAssemblyVersion keeping the value passed in.
            If Not dbUser.dLookupSel("Info", "dbo.aBVersion()", "",
                                       dbLookupValue, Nothing) Then

                aBMsgBox("Version der SQL-Assembly kann nicht bestimmt werden!")

            Else
                sqlAssemblyVersion = dbLookupValue
            End If

            getApplikation = True

        Catch ex As Exception
            showError(ex)
        End Try

    End Function

    ''' <summary>
    ''' liefert aus der datenbank-Zeile die Werte des Archiv-Dokumentes
    ''' </summary>
    Sub getArchivDokumentDaten(ByVal zeile As ClassDbRecord,
                                       ByRef relPfad As String,
                                       Optional ByRef kennwort As String = "",
                                       Optional ByRef info As String = "",
                                       Optional ByRef entwurf As Boolean = False,
                                       Optional ByRef dokuTyp As String = "")

        Try
            ' Outputs are assigned one by one, so after an exception the values assigned before it
            ' stay set.
            entwurf = CBool(zeile.getValue("entwurf"))
            info = nzStr(zeile.getValue("info"))
            kennwort = nzStr(zeile.getValue("password"))
            relPfad = nzStr(zeile.getValue("Dateninfo"))
            dokuTyp = nzStr(zeile.getValue("typ"))

            ' The stored password goes through konvertString, the same conversion
            ' getBenutzerFromName applies before comparing passwords.
            kennwort = konvertString(kennwort)
        Catch ex As Exception
            showError(ex)
        End Try

    End Sub

    ''' <summary>
    ''' liefert die kommaseparierte Liste der Felder für die als Default einzulesenden Eigenschaften
    ''' </summary>
    Function getFeldListe(ByVal def As ClassObjektDefinition,
                          Optional ByVal datenordnerBenutzer As ClassDatenordnerBenutzer = Nothing,
                          Optional ByVal nurOpenRecht As Boolean = False) As String

        getFeldListe = "" : Dim eigenschaft As ClassObjektEigenschaft
        Dim eigenschaften As Collection : Dim aktEigenschaften As New Collection
        Dim OK As Boolean

        Try

            ' Fields come from the main group's properties, so a definition without a main group
            ' or without properties yields "".
            If def.actHauptGruppe Is Nothing Then

                aBMsgBox("Erwarte Hauptgruppe für '{Info1}'", def.actBezeichnung)

                Exit Try
            End If

            If def.actHauptGruppe.actEigenschaften Is Nothing Then

                aBMsgBox("Erwarte Eigenschaften für '{Info1}'", def.actBezeichnung)

                Exit Try
            End If


            'die Default-Eigenschaften 
            eigenschaften = def.actHauptGruppe.actEigenschaften.getDefaultEigenschaften

            ' Only the properties returned by getDefaultEigenschaften are considered.
            If eigenschaften Is Nothing Then Exit Try

            For i = 1 To eigenschaften.Count

                eigenschaft = eigenschaften(i)

                ' Relation properties have no column of their own and never appear in the field
                ' list.
                If eigenschaft.actTyp <> eigenschaftTyp.Relation Then

                    ' Without nurOpenRecht, every non-relation default field is kept. With it,
                    ' system_ID and system_idObject are always kept (compared case-insensitively
                    ' under Option Compare Text) and every other field needs the open right.
                    ' datenordnerBenutzer must therefore be supplied whenever nurOpenRecht is
                    ' True.
                    If Not nurOpenRecht Or eigenschaft.actGebundenAn = "system_ID" Or eigenschaft.actGebundenAn = "system_idObject" Then

                        OK = True
                    Else

                        OK = datenordnerBenutzer.getEigenschaftRecht(def, eigenschaft).getRechtÖffnen

                    End If

                    If OK Then

                        ' Kept under the bound column name as key, which eigenschaftenToFelder
                        ' then turns into the field list.
                        addCollection(aktEigenschaften, eigenschaft, eigenschaft.actGebundenAn)

                    End If
                End If
            Next

            getFeldListe = eigenschaftenToFelder(aktEigenschaften, True)

        Catch ex As Exception
            showError(ex)
        End Try

    End Function

    ''' <summary>
    ''' liefert die Applikations-, Anmelde-, Lizenz- und Support-Infos des Datenordners als DbRecord
    ''' </summary>
    Function getApplikationInfoEx(ByVal datenordnerZugriff As ClassDatenordnerZugriff, ByVal lizenzService As ClassLizenz) As ClassDbRecord

        Dim version As String = ""
        Dim version1 As Double
        getApplikationInfoEx = Nothing

        Try
            ' The record is created before filling, so an exception part-way returns a partially
            ' filled record instead of Nothing.
            getApplikationInfoEx = New ClassDbRecord(True)
            ' MaxHistorie is read as a whole number from the System section, falling back to
            ' defaultMaxHistorie.
            getApplikationInfoEx.add("maxHistorie", nzInt(datenordnerZugriff.actGlobalOptions.getOption("System", "MaxHistorie", dbFeldTyp.typGanzeZahl, defaultMaxHistorie)))

            ' The version text is taken from the file of the executing assembly.
            getAppVersion(Reflection.Assembly.GetExecutingAssembly.Location, version1, version)
            getApplikationInfoEx.add("version", version)

            ' A fixed interface version constant, independent of the assembly version above.
            getApplikationInfoEx.add("actInterfaceVersion", #5/27/2015#)
            getApplikationInfoEx.add("actMobileVersion", actMobileVersion)

            'die Info-Tabelle
            getApplikationInfoEx.add("actIDData", datenordnerZugriff.actIDData)
            getApplikationInfoEx.add("actMasterBestand", datenordnerZugriff.actMasterBestand)
            getApplikationInfoEx.add("actObjectVersion", datenordnerZugriff.actObjectVersion)
            getApplikationInfoEx.add("actDbVersion", datenordnerZugriff.actDbVersion)
            getApplikationInfoEx.add("actSqlAssemblyVersion", datenordnerZugriff.actSqlAssemblyVersion)
            getApplikationInfoEx.add("actIDDataMasterbestand", datenordnerZugriff.actIDDataMasterbestand)

            'Anmeldung des aktuellen Datenordners
            With datenordnerZugriff.actSqlAnmeldung

                getApplikationInfoEx.add("anmeldungDatenPfadServer", .actDatenPfadServer)
                getApplikationInfoEx.add("anmeldungBackupPfadServer", .actBackupPfadServer)
                getApplikationInfoEx.add("anmeldungDatenbank", .actDatenbank)
                getApplikationInfoEx.add("anmeldungServer", .actServer)
                getApplikationInfoEx.add("anmeldungBenutzer", .actBenutzer)
                getApplikationInfoEx.add("anmeldungKennwort", .actKennwort)
                getApplikationInfoEx.add("anmeldungAuthentifizierung", CInt(.actAuthentifizierung))

            End With

            'die Applikation
            With datenordnerZugriff.actApplDef
                getApplikationInfoEx.add("applHilfedatei", .actHilfeDatei)
                getApplikationInfoEx.add("applBezeichnung", .actBezeichnung)
                getApplikationInfoEx.add("applQuickManualFile", .actQuickManualFile)
                ' The same application list is published under both applListe and
                ' applIDApplikationList.
                getApplikationInfoEx.add("applListe", .actApplListe)
                getApplikationInfoEx.add("applLogo", .actLogo)
                getApplikationInfoEx.add("applStartMenuName", .actStartMenuName)
                getApplikationInfoEx.add("applIDApplikation", .actIDApplikation)
                getApplikationInfoEx.add("applIDBasisApplikation", .actIDBasisApplikation)
                getApplikationInfoEx.add("applIDApplikationList", .actApplListe)
            End With

            getApplikationInfoEx.add("kundennummer", lizenzService.actKundennummer)
            getApplikationInfoEx.add("seriennummer", lizenzService.actSeriennummer)
            getApplikationInfoEx.add("lizenzNehmer", lizenzService.getLizenzInfo)
            getApplikationInfoEx.add("lizenzAnrede", lizenzService.actAnrede)
            getApplikationInfoEx.add("lizenzName", lizenzService.actName)
            getApplikationInfoEx.add("lizenzVorname", lizenzService.actVorname)
            getApplikationInfoEx.add("lizenzZusatz1", lizenzService.actZusatz1)
            getApplikationInfoEx.add("lizenzStrasse", lizenzService.actStraße)
            getApplikationInfoEx.add("lizenzPLZ", lizenzService.actPLZ)
            getApplikationInfoEx.add("lizenzOrt", lizenzService.actOrt)
            getApplikationInfoEx.add("lizenzEMail", lizenzService.acteMail)
            getApplikationInfoEx.add("lizenzTelefon", lizenzService.actTelefon)
            getApplikationInfoEx.add("lizenzTelefax", lizenzService.actTelefax)
            getApplikationInfoEx.add("lizenzWartung", lizenzService.hatAktiveWartung)

            getApplikationInfoEx.add("lizenzOriginal", lizenzService.actOriginal)

            getApplikationInfoEx.add("lizenzAblauf", lizenzService.actAblauf)

            getApplikationInfoEx.add("lizenzArbeitsplätze", lizenzService.actArbeitsplätze)
            getApplikationInfoEx.add("lizenzMiete", lizenzService.istMietLizenz)

            getApplikationInfoEx.add("lizenzLimitedCount", lizenzService.actLimitedCount)
            getApplikationInfoEx.add("lizenzLimitedObject", lizenzService.actLimitedObject)
            getApplikationInfoEx.add("lizenzLimitedReadOnly", lizenzService.actReadOnly)

            getApplikationInfoEx.add("lizenzResttageNeuaktivierung", lizenzService.actResttageNeuaktivierung)

            'Supportinfos
            With datenordnerZugriff.actApplDef.actSupport

                getApplikationInfoEx.add("actSupportFirma", .actFirma)
                getApplikationInfoEx.add("actSupportInternet", .actInternet)
                getApplikationInfoEx.add("actSupportEMail", .actEMail)
                getApplikationInfoEx.add("actSupportTelefon", .actTelefon)
                getApplikationInfoEx.add("actSupportTelefax", .actTelefax)

            End With

            ' Language and contact ID are fixed values, not read from the data folder.
            getApplikationInfoEx.add("IDSprache", "de")
            getApplikationInfoEx.add("IDKontakt", "")

        Catch ex As Exception
            showError(ex)
        End Try

    End Function
#Region "RestApi loadRecord"

    ''' <summary>
    ''' Returns the system_ID of the user whose name and password match, or "" with a message. Only
    ''' rows of one fixed object type in Users_Groups are searched.
    ''' </summary>
    Function getBenutzerFromName(ByVal dbInterface As ClassDatenbank, ByVal benutzerName As String, ByVal kennwort As String) As String

        Dim selFelder As String : Dim selektion As String
        Dim recordListe As ClassDbRecordList
        Dim datenRecord As ClassDbRecord
        Dim benutzerID As String = ""

        getBenutzerFromName = ""

        Try

            selFelder = "system_ID,password"
            ' The user name is escaped for the SQL literal; whether the name match ignores case
            ' depends on the database collation, not on Option Compare Text.
            selektion = "system_delete_at IS NULL AND system_idObject='43957381' and name='" & Replace(benutzerName, "'", "''") & "'"
            recordListe = dbInterface.loadRecords("Users_Groups", selektion, selFelder)
            If recordListe Is Nothing Then Exit Try

            For Each datenRecord In recordListe
                ' CompareMethod.Binary makes the password check case-sensitive despite Option
                ' Compare Text. The stored value is converted with konvertString before the
                ' comparison, and the first matching row wins when several users share a name.
                If StrComp(konvertString(nzStr(datenRecord.getValue("password"))), kennwort, CompareMethod.Binary) = 0 Then
                    benutzerID = nzStr(datenRecord.getValue("system_ID"))
                    Exit For
                End If
            Next

            ' A wrong name and a wrong password give the same message and the same "" result.
            If benutzerID = "" Then
                aBMsgBox("Ungültiger Benutzer oder ungültiges Kennwort!")
                Exit Try
            End If

            getBenutzerFromName = benutzerID

        Catch ex As Exception
            showError(ex)
        End Try

    End Function

#End Region

#Region "Auswahllisten"

    ''' <summary>
    ''' aktualisiert den AuswahlListenWert, wenn Datum, Beziehung oder Gewichtung aktualisiert sind
    ''' </summary>
    ''' <param name="dbInterface">Datenbank</param>
    ''' <param name="wertObj">der aktualiserte Wert</param>
    ''' <param name="lernfähigeListenEinträge">die Anzahl der lernfähigen Einträge</param>
    ''' <param name="IDBenutzer">der angemeldete Benutzer</param>
    Function updateAuswahlWert(ByVal auswahlliste As ClassAuswahlliste, ByVal dbInterface As ClassDatenbank,
                               ByVal wertObj As Object, ByVal lernfähigeListenEinträge As Integer,
                               ByVal IDBenutzer As String) As Boolean

        ' existAlt is True when no entry was found, i.e. when a new entry has to be created.
        Dim listenRecord As ClassDbRecord = Nothing : Dim existAlt As Boolean : Dim i As Integer : Dim altRecord As ClassDbRecord
        Dim wert As String

        updateAuswahlWert = False

        Try

            'gibt es überhaupt selbsterlernte Auswahlwerte: sonst tun wir nichts
            If auswahlliste.actKodiert Or Not auswahlliste.actAutoInsert Or lernfähigeListenEinträge <= 0 Or isNull(wertObj, auswahlliste.actDatentyp) Then
                ' Coded lists, lists without auto-insert, a limit of zero or less, or a null value
                ' mean there is nothing to learn. This counts as success.
                updateAuswahlWert = True
                Exit Try
            End If

            ' The value is converted to text with the list's data type, and that text is used as
            ' the entry name.
            wert = dataToString(wertObj, auswahlliste.actDatentyp)

            'zunächst die Liste laden 
            Dim liste As ClassDbRecordList = auswahlliste.getListe
            ' The list is loaded first so that findEintrag and the pruning below work on it.
            If liste Is Nothing Then Exit Try

            listenRecord = auswahlliste.findEintrag(wertObj, wert)
            existAlt = (listenRecord Is Nothing)

            If existAlt Then

                'einen neuen Record anlegen
                listenRecord = createNewDbRecord("system_ID")
                ' New entries get the list ID, the value text and the object type of list entries;
                ' their system_ID comes from createNewDbRecord.
                listenRecord.setValue("IDList", auswahlliste.actIDListe)
                listenRecord.setValue("name", wert)
                listenRecord.setValue("system_idObject", IDObjektListenEinträge)

            Else

                ' An existing entry without last_use_at is treated as a fixed, coded value and is
                ' left untouched.
                If listenRecord.getValue("last_use_at") Is Nothing Then

                    'es wurde ein kodierter Wert angetroffen: daher nichts aktualisieren oder eintragen
                    updateAuswahlWert = True
                    Exit Try
                End If

            End If

            'update des ListenEintrags
            listenRecord.setValue("last_use_at", Now)
            listenRecord.setValue("system_last_change_IDUser", IDBenutzer)
            ' Both new and reused entries have their last-use time and user refreshed before
            ' saving.
            If Not dbInterface.update("list_values", "system_ID", listenRecord, dbFeldTyp.typText) Then Exit Try

            'wenn ein neuer Eintrag erzeugt wurde: ältesten ermitteln und löschen
            If existAlt Then

                'die tatsächlich zu löschende Anzahl sorgt dafür, dass die Anzahl der selbsterlernten Auswahlwerte nicht ausufert
                For i = auswahlliste.getAnzahlSelbstErlernt + 1 - lernfähigeListenEinträge To 1 Step -1

                    ' The loop runs getAnzahlSelbstErlernt + 1 - lernfähigeListenEinträge times.
                    ' For example, 10 learned entries with a limit of 10 delete one, 12 delete
                    ' three, and 5 delete none because the start value is below 1.
                    altRecord = auswahlliste.getÄltestenEintrag
                    If altRecord Is Nothing Then Exit For

                    ' The oldest entry is removed from the cached list first, so the next pass can
                    ' pick the next-oldest one.
                    liste.Remove(altRecord)

                    ' Entries are deleted softly by setting system_delete_at and saving the row. A
                    ' failed save stops the pruning and returns False.
                    altRecord.setValue("system_delete_at", Now, False)
                    altRecord.setValue("system_last_change_IDUser", IDBenutzer, False)
                    If Not dbInterface.update("list_values", "system_ID", altRecord, dbFeldTyp.typText) Then Exit Try
                Next

                ' The new entry joins the cached list only after pruning, so it cannot be chosen
                ' as the oldest one.
                liste.Add(listenRecord)

            End If

            updateAuswahlWert = True

        Catch ex As Exception
            showError(ex)
        End Try

    End Function

#End Region

#Region "Options-Funktionen"

    Function getOptionAutoClose() As Boolean

        getOptionAutoClose = False

        Try

            ' Reads the yes/no option autoCloseNeueDatenbanken from the Entwicklung section of the
            ' general options, defaulting to False.
            getOptionAutoClose = CBool(actOptionsAllgemein.getOption("Entwicklung", "autoCloseNeueDatenbanken", dbFeldTyp.typJaNein, False))


        Catch ex As Exception
            showError(ex)
        End Try

    End Function


#End Region

    ''' <summary>
    ''' Uses the status cached on def to avoid schema work. A table already marked current is
    ''' skipped, and a known-missing table is reported without a database call unless creation is
    ''' allowed; every other case goes through doUpdateTabelle.
    ''' </summary>
    Function updateTabelle(ByVal dbInterface As ClassMSSQLDatenbank, ByVal def As ClassObjektDefinition,
                            ByVal evtTabelleAnlegen As Boolean,
                            ByRef tabelleExistiertNicht As Boolean) As Boolean

        updateTabelle = False

        Try

            ' The lock on def serialises status checks and schema changes for the same definition
            ' across threads. Exit Try inside the block still releases the lock.
            SyncLock def
                Select Case def.actStatusTabelle

                    ' A known-missing table with creation not allowed is reported as missing and
                    ' counts as success.
                    Case statusTabelleTyp.nichtVorhanden

                        If Not evtTabelleAnlegen Then
                            tabelleExistiertNicht = True
                            updateTabelle = True
                            Exit Try
                        End If

                    ' A table already marked current needs neither a schema query nor column
                    ' checks.
                    Case statusTabelleTyp.vorhandenAktuell

                        tabelleExistiertNicht = False
                        updateTabelle = True
                        Exit Try
                End Select

                ' Reached for any other status, or for a missing table with creation allowed.
                If Not doUpdateTabelle(dbInterface, def, evtTabelleAnlegen, tabelleExistiertNicht) Then Exit Try


                ' The table stays missing only when creation was not allowed. Without
                ' evtTabelleAnlegen, an existing table keeps its previous status even though its
                ' columns were checked.
                If tabelleExistiertNicht Then
                    def.actStatusTabelle = statusTabelleTyp.nichtVorhanden
                ElseIf evtTabelleAnlegen Then
                    def.actStatusTabelle = statusTabelleTyp.vorhandenAktuell
                End If
            End SyncLock

            updateTabelle = True

        Catch ex As Exception
            showError(ex)
        End Try

    End Function

    ''' <summary>
    ''' Creates the table with three system columns when it is missing and creation is allowed. It
    ''' then adds a column for every non-relation form property the table lacks. Existing columns
    ''' are never changed or dropped.
    ''' </summary>
    Function doUpdateTabelle(ByVal dbInterface As ClassMSSQLDatenbank, ByVal def As ClassObjektDefinition,
                            ByVal evtTabelleAnlegen As Boolean,
                            ByRef tabelleExistiertNicht As Boolean) As Boolean
        ' Three empty restrictions put no filter on the TABLES schema, which therefore lists all
        ' tables of the connection.
        Dim TableProperties As String() = New String(2) {}
        Dim tabelleSchema As Data.DataTable : Dim rows As Data.DataRow()
        Dim sql As String : Dim fehler As Boolean : Dim felder As Collection : Dim eigenschaft As ClassObjektEigenschaft : Dim feldtyp As String : Dim feldLänge As Integer
        doUpdateTabelle = False

        Try

            tabelleSchema = dbInterface.actCnnSql.GetSchema("TABLES", TableProperties)

            If tabelleSchema Is Nothing Then Exit Try

            ' DataTable.Select compares case-insensitively by default, so the table-name match
            ' ignores case.
            rows = tabelleSchema.Select("TABLE_NAME='" & def.actTableName & "'")
            tabelleExistiertNicht = rows.Length = 0

            'die Tabelle anlegen, wenn sie nicht lokal bereits eingetragen ist
            If tabelleExistiertNicht Then

                ' A missing table without permission to create it is not an error;
                ' tabelleExistiertNicht tells the caller it is missing.
                If Not evtTabelleAnlegen Then
                    doUpdateTabelle = True
                    Exit Try
                End If

                ' New tables start with only system_ID, systemStatus and systemStatusDate; all
                ' other columns are added by the loop below.
                sql = "CREATE TABLE [dbo].[" & def.actTableName & "](" _
                    & "[system_ID] [nvarchar](50) NULL," _
                    & " [systemStatus] [int] NULL," _
                    & "[systemStatusDate] [datetime] NULL)"

                If Not dbInterface.execute(sql,) Then Exit Try

                tabelleExistiertNicht = False
            End If

            'Felder kontrollieren
            felder = def.actEigenschaften.getFormularEigenschaften
            ' Without form properties the result is False, even if the table was just created.
            If felder Is Nothing Then Exit Try

            'get the schema of columns
            TableProperties = New String(3) {}

            ' For the COLUMNS schema the restrictions are catalog, owner, table and column, so
            ' index 2 limits the result to this table.
            TableProperties(2) = def.actTableName


            tabelleSchema = dbInterface.actCnnSql.GetSchema("COLUMNS", TableProperties)

            For Each eigenschaft In felder

                If eigenschaft.actTyp <> eigenschaftTyp.Relation Then

                    ' Relation properties have no column. For the others, a missing column name
                    ' means the column has to be added.
                    rows = tabelleSchema.Select("COLUMN_NAME='" & eigenschaft.actGebundenAn & "'")

                    'das Feld existiert nicht
                    If rows.Length = 0 Then

                        'Feld anlegen
                        Select Case eigenschaft.actDatentypDb
                            ' Maps the property's database type to a SQL Server column type.
                            ' Decimal and currency both become float.
                            Case dbFeldTyp.typDatumUhrzeit
                                feldtyp = "datetime"
                            Case dbFeldTyp.typDatum
                                feldtyp = "date"
                            Case dbFeldTyp.typUhrzeit
                                feldtyp = "time(7)"
                            Case dbFeldTyp.typDezimalzahl, dbFeldTyp.typWährung
                                feldtyp = "float"
                            Case dbFeldTyp.typLong
                                feldtyp = "bigint "
                            Case dbFeldTyp.typGanzeZahl
                                feldtyp = "int"
                            Case dbFeldTyp.typJaNein
                                feldtyp = "bit"
                            Case dbFeldTyp.typMemo
                                feldtyp = "nvarchar(max)"
                            Case Else

                                ' Text-like types without a length default to 50 characters. For
                                ' example, a length of 0 gives nvarchar(50) and a length of 200
                                ' gives nvarchar(200).
                                If eigenschaft.actFeldlänge = 0 Then
                                    feldLänge = 50
                                Else
                                    feldLänge = eigenschaft.actFeldlänge
                                End If
                                feldtyp = "nvarchar(" & feldLänge & ")"
                        End Select


                        ' Adds one column at a time. The first failed statement stops the loop and
                        ' returns False, leaving the columns added so far in place.
                        sql = "ALTER TABLE [dbo].[" & def.actTableName & "] ADD [" & eigenschaft.actGebundenAn & "] " & feldtyp

                        If Not dbInterface.execute(sql,) Then Exit Try

                    End If

                End If

            Next

            doUpdateTabelle = True

        Catch ex As Exception
            showError(ex)
        End Try

    End Function


    ''' <summary>
    ''' kombiniert ein ggf. bereits selektionswertvererbendes Recht mit dem Recht der nächsten Gruppenebene
    '''   Wenn beide dieselben Recht-Inhalt-Objekte benutzen, werden beide Recht-Inhalt-Objekte kombiniert
    '''   kombiniert wird AUCH das Selektions-wert_vererbende_Recht der vorherigen Eigenschaft mit dem Recht der neuen Eigenschaft
    '''      dabei kann es sein, dass die Rechte beider Rechte-Objekte kombiniert wird ggf.  
    '''      die Selektions-werte gehen kaskadierend so lange in die erbenden Rechte über, bis irgendwann der Selektions-wert überschrieben wird
    '''   ggf. wird ein neues selektions-wert_vererbendes- oder Recht-Inhalt-Objekt erzeugt
    ''' </summary>
    Function rechtInclSelKombinieren(ByVal recht As ClassRechtInclSel, ByVal vaterRecht As ClassRechtInclSel) As ClassRechtInclSel

        rechtInclSelKombinieren = Nothing

        Try
            ' When one side is missing, the other is returned unchanged, and two missing sides
            ' give Nothing.
            If recht Is Nothing Then
                rechtInclSelKombinieren = vaterRecht
                Exit Try
            End If

            If vaterRecht Is Nothing Then
                rechtInclSelKombinieren = recht
                Exit Try
            End If

            ' Combining a right with itself adds nothing.
            If recht Is vaterRecht Then
                rechtInclSelKombinieren = recht
                Exit Try
            End If


            ' erben is applied to the object returned by copy, not to recht itself, so the
            ' caller's right object is not modified through this call.
            rechtInclSelKombinieren = recht.copy

            rechtInclSelKombinieren.erben(vaterRecht)

        Catch ex As Exception
            showError(ex)
        End Try

    End Function

    ''' <summary>
    ''' kombiniert die Rechte zweier Rechte-Eigenschaften: beide Rechte gehören nicht zum selben Stamm-Recht
    '''   kombiniert wird nur das Recht, nicht der Selektions-Wert
    '''   aus datenbankperformance-Gründen werden verschiedene ClassEigenschaftRecht-Objekt, die dasselbe Recht-Inhalt-Objekt benutzen, send children auf dasselbe Recht-Inhalt-Objekt verweisen
    ''' </summary>
    Function rechtEigenschaftKombinieren(ByVal recht As ClassEigenschaftRecht, ByVal vaterRecht As ClassEigenschaftRecht) As ClassEigenschaftRecht

        rechtEigenschaftKombinieren = Nothing

        Try
            ' The same Nothing and identity shortcuts as in rechtInclSelKombinieren.
            If recht Is Nothing Then
                rechtEigenschaftKombinieren = vaterRecht
                Exit Try
            End If

            If vaterRecht Is Nothing Then
                rechtEigenschaftKombinieren = recht
                Exit Try
            End If

            If recht Is vaterRecht Then
                rechtEigenschaftKombinieren = recht
                Exit Try
            End If

            rechtEigenschaftKombinieren = recht.copy

            ' Only the inner actRecht inherits from the parent's actRecht; the selection value is
            ' not combined.
            rechtEigenschaftKombinieren.actRecht.erben(vaterRecht.actRecht)

        Catch ex As Exception
            showError(ex)
        End Try

    End Function

    ''' <summary>
    ''' liefert die Selektion, die für die Rechte-Selektionen erforderlich ist
    ''' </summary>
    Function getFeldRechteSel(ByVal IDBenutzerGruppe As String, ByVal IDObjekt As String) As String


        getFeldRechteSel = ""

        Try

            ' Selects the live field-right rows of one fixed object type for this user group and
            ' object, with both IDs quote-escaped.
            getFeldRechteSel = "system_delete_at is Null AND system_idObject='7798dd2f-a973-434d-bc35-4f5d37948398" &
                                "' AND IDuser_group='" & Replace(IDBenutzerGruppe, "'", "''") & "' AND IDobject='" & Replace(IDObjekt, "'", "''") & "'"

        Catch ex As Exception
            showError(ex)
        End Try

    End Function

    ''' <summary>
    ''' liefert die selektion zum Auffinden eines Cloud-Portal-Benutzers über seine eMail
    ''' </summary>
    Function getPortalUserSel(ByVal eMail As String) As String

        ' The e-mail is quote-escaped and matched against webUser; deleted portal users are
        ' excluded.
        Return "webUser='" & Replace(eMail, "'", "''") & "' AND system_delete_at is null"

    End Function

    ''' <summary>
    ''' übernimmt die Eigenschafts-Rechte-Daten aus der properties_users_groups-Tabelle
    ''' </summary>
    Function eigenschaftRechteRecordsToListe(ByVal liste As ClassDbRecordList) As Collection

        eigenschaftRechteRecordsToListe = Nothing

        Dim IDEigenschaft As String : Dim recht As ClassRecht : Dim eigenschaftRecht As ClassEigenschaftRecht

        Try

            ' An empty list returns Nothing rather than an empty collection. liste itself must not
            ' be Nothing.
            If liste.Count = 0 Then Exit Try

            eigenschaftRechteRecordsToListe = New Collection

            For Each eigenschaftRechteRecord As ClassDbRecord In liste

                IDEigenschaft = nzStr(eigenschaftRechteRecord.getValue("IDProperty"))

                'kein Selektions-wert-vererbendes Recht
                recht = New ClassRecht(CType(eigenschaftRechteRecord.getValue("open"), typRecht),
                    CType(eigenschaftRechteRecord.getValue("change"), typRecht),
                     typRecht.erben,
                     typRecht.erben)

                ' Only the open and change rights come from the row; the third and fourth rights
                ' passed to ClassRecht are always set to erben.
                eigenschaftRecht = New ClassEigenschaftRecht(IDEigenschaft, recht)

                ' The collection is keyed by the bound column name. A duplicate key raises, and
                ' the handler then returns the collection filled up to that record.
                eigenschaftRechteRecordsToListe.Add(eigenschaftRecht, eigenschaftRecht.actGebundenAn)

            Next


        Catch ex As Exception
            showError(ex)
        End Try

    End Function


    ''' <summary>
    ''' liefert einen DbRecord, der gefüllt ist mit dem ObjektDefinitionsRecord und den Record-Ergänzungen, die sich aus den Rechten und Selektionen ergeben
    ''' </summary>
    Function getObjektDefinitionRecordEx(ByVal datenordnerBenutzer As ClassDatenordnerBenutzerServer, ByVal IDObjekt As String) As ClassDbRecord

        getObjektDefinitionRecordEx = Nothing

        Try

            ' Unknown objects and objects without a right for this user both yield Nothing.
            Dim def As ClassObjektDefinition = datenordnerBenutzer.getObjektDefinition(IDObjekt)
            If def Is Nothing Then Exit Try

            Dim recht As ClassRechtInclSel = datenordnerBenutzer.getDefRecht(def)
            If recht Is Nothing Then Exit Try

            'fertigen Record zur IDObject-Definition liefern: 
            ' für die Felder benutzer-Selektion, openRecht, changeRecht diesen Record ergänzen

            getObjektDefinitionRecordEx = def.actRecord.copy

            getObjektDefinitionRecordEx.add("userSelektion", recht.getRechtUserSelektion(datenordnerBenutzer))
            ' Each right flag is True only when the right equals erlaubt; erben and every other
            ' value give False.
            getObjektDefinitionRecordEx.add("openRecht", recht.actRecht.actOpen = typRecht.erlaubt)
            getObjektDefinitionRecordEx.add("changeRecht", recht.actRecht.actChange = typRecht.erlaubt)
            getObjektDefinitionRecordEx.add("deleteRecht", recht.actRecht.actDelete = typRecht.erlaubt)
            getObjektDefinitionRecordEx.add("insertRecht", recht.actRecht.actInsert = typRecht.erlaubt)

        Catch ex As Exception
            showError(ex)
        End Try

    End Function


    ''' <summary>
    ''' liefert die ObjektDefinitionen der Ableitungen in einer Sorted-Collection
    ''' </summary>
    Function getAbleitungenEx(ByVal datenordnerBenutzer As ClassDatenordnerBenutzerServer, ByVal IDObjekt As String, Optional ByVal ohneArchiv As Boolean = False) As Collection

        Dim def As ClassObjektDefinition
        ' Derivations are sorted by the key "name/ID" with the default string comparer, so equal
        ' names are still ordered and kept apart by their ID.
        Dim sortierListe As New SortedList(Of String, ClassObjektDefinition)
        Dim relationsCollection As Collection : Dim ableitung As ClassObjektDefinition
        Dim ergebnisCollection As New Collection

        getAbleitungenEx = Nothing

        Try

            def = datenordnerBenutzer.getObjektDefinition(IDObjekt)
            If def Is Nothing Then Exit Try

            relationsCollection = def.getAbleitungen
            If relationsCollection Is Nothing Then Exit Try

            For Each ableitung In relationsCollection

                ' With ohneArchiv set, archived derivations are skipped; otherwise all are kept.
                If Not ohneArchiv Or Not ableitung.actArchiv Then
                    'Sort-Eintrag: Bezeichnung + ID
                    sortierListe.Add(ableitung.actBezeichnung & "/" & ableitung.actIDObjekt, ableitung)

                End If
            Next

            ' Only the object IDs are returned, in sort order. For example, "Kunde/12" comes
            ' before "Lieferant/7".
            For Each kvp As KeyValuePair(Of String, ClassObjektDefinition) In sortierListe
                ergebnisCollection.Add(kvp.Value.actIDObjekt)


            Next

            getAbleitungenEx = ergebnisCollection

        Catch ex As Exception
            showError(ex)
        End Try

    End Function


End Module
