' Loads one object-type definition from a database record into public fields and links it to its
' father, its root and its derived definitions. Some field names are lower-cased and written back
' into the record, and the definition's default data rights are built. The constructor runs load
' first. The caller then sets actAbleitungVater before calling vonVaterErben, and the father must
' have inherited first. Property lookups forward to actEigenschaften, which is only created for a
' definition that is its own main group. The class also builds SQL Server fragments for short-info
' text and portal row filters; with Option Compare Text, every string = in this file ignores case.
Option Compare Text

Imports System.Collections.Generic

Public Class ClassObjektDefinition



#Region "Objekt Definition -- Properties"
    ''' <summary>
    ''' Shared context: passed to ClassObjektEigenschaften and used through actDatenordnerZugriff to
    ''' load sons and short-info text.
    ''' </summary>
    Public actMasken As ClassMasken 'Referenz auf die Masken

    ''' <summary>
    ''' Raw record this definition was built from; load writes normalized values back into it, and
    ''' sons read it as their father's record in vonVaterErben.
    ''' </summary>
    Public actRecord As ClassDbRecord


    ''' <summary>
    ''' Walked upward by istAbleitung; vonVaterErben does nothing while it is Nothing.
    ''' </summary>
    Public actAbleitungVater As ClassObjektDefinition 'Referenz auf den Vater dieses Objektes

    ''' <summary>
    ''' Not set by load; vonVaterErben copies it from the father, and actIDRootObjekt dereferences
    ''' it.
    ''' </summary>
    Public actRootObjekt As ClassObjektDefinition
    Public actHauptGruppe As ClassObjektDefinition = Nothing 'Referenz auf den Hauptordner dieser Objekts

    Public actIDObjekt As String 'Identitätsnummer
    Public actIDBasisObjekt As String
    ''' <summary>
    ''' When the record has no IDMain_Group, load sets this to the definition's own ID, so the
    ''' definition counts as its own main group.
    ''' </summary>
    Public actIDHauptGruppe As String 'ID der Hauptgruppe

    Public actBezeichnung As String
    Public actInterneBezeichnung As String 'Interne+Systembe  zeichung

    Public actSortierung As String
    Public actGruppeFeld As String 'in diese Spalte werden die Gruppierungen eingetragen werden.... in den Subgruppen
    Public actSchreibschutzFormular As Boolean
    Public actBildIndex As String
    Public actImMenüAnzeigen As Boolean
    Public actUnterMenüFeld As String
    Public actAutoOpen As Boolean 'Das Objekt wird gleich geöffnet, wenn es in ein Feld umgewandelt wird

    Public actIsGroup As Boolean


    Public actKürzelFeld As String

    Public actDefaultSearchField As String

    Public actAdressFeld As String
    Public actVaterFeld As String

    Public actHelpTheme As String
    Public actIDApplikation As String
    Public actOldTypWert As String 'Themenwert beim Import

    Public actPlatzhalterPrefix As String

    Public actNoReplication As Boolean 'das Objekt wird nicht repliziert
    Public actNewDerivationsAllowed As Boolean
    Public actHideDerivation As Boolean 'Bei der Objektauswahl Ableitungen ausblenden
    Public actDefinitionLöschrecht As Boolean
    ''' <summary>
    ''' Filled from the integer column import_replstatus.
    ''' </summary>
    Public actAbgleichBereich As ModulObjTypConst.typAbgleichBereich


    Public actArchiv As Boolean
    Public actNoUserFilter As Boolean 'komplette ansicht in Selektion
    Public actUserHidden As Boolean
    Public actGruppenSchließen As Boolean

    ''' <summary>
    ''' Not read from its own column; load copies actNoUserFilter into it.
    ''' </summary>
    Public actImmerKomplettAbgleichen As Boolean
    Public actSyncField As String 'Feld über das abgeglichen werden soll!

    Public actTableName As String

    ''' <summary>
    ''' Set to True exactly when load had to fall back to the own ID for actIDHauptGruppe.
    ''' </summary>
    Public actKeineEchteHauptgruppe As Boolean 'alle werden als Hauptgruppen behandelt?

    ''' <summary>
    ''' Parsed from list_order in load only for main-group definitions; otherwise vonVaterErben may
    ''' share the father's collection instance.
    ''' </summary>
    Public actListOrder As Collection = Nothing
    Public actFormOrder As Collection = Nothing

    ''' <summary>
    ''' Set before sons are loaded, so getAbleitungen triggers loadSons at most once, even if that
    ''' call fails.
    ''' </summary>
    Public actAllSonsLoaded As Boolean = False

    ''' <summary>
    ''' Keyed by each son's actIDObjekt; created lazily by insertAbleitung and reordered by
    ''' sortAbleitungen.
    ''' </summary>
    Private actAbleitungen As Collection = Nothing


    ''' <summary>
    ''' Semicolon-separated list from orderOwnerDetermination, replaced in load.
    ''' </summary>
    Public actReihenfolgeBesitzerÜbernahme As New Collection

    ''' <summary>
    ''' Stays Nothing unless load finds that this definition is its own main group.
    ''' </summary>
    Public WithEvents actEigenschaften As ClassObjektEigenschaften = Nothing

    Public actStatusTabelle As ModulObjTypConst.statusTabelleTyp = ModulObjTypConst.statusTabelleTyp.unbekannt


#End Region

    'konstruktor
    Sub New(ByVal masken As ClassMasken, ByVal record As ClassDbRecord)
        ' The masks are stored before load runs because load passes actMasken to
        ' ClassObjektEigenschaften. An exception is only reported, so the object may stay partly
        ' filled.
        Try

            actMasken = masken
            actRecord = record

            load(record)
        Catch ex As Exception
            showError(ex, 0, "")
        End Try

    End Sub


    ''' <summary>
    ''' Case-insensitive comparison under Option Compare Text.
    ''' </summary>
    Public Function actIsSystemObjekt() As Boolean
        actIsSystemObjekt = actIDApplikation = IDApplikationSystem
    End Function

    Public Function getDefaultEigenschaften() As Collection
        ' These accessors forward to actEigenschaften without a check, so they need a definition
        ' whose properties were created.
        Return actEigenschaften.getDefaultEigenschaften
    End Function

    Public Function getFormularEigenschaften() As Collection
        Return actEigenschaften.getFormularEigenschaften()
    End Function
    Public Function getListeEigenschaften() As Collection
        Return actEigenschaften.getListeEigenschaften()
    End Function
    Public Function getKurzinfoEigenschaften() As Collection
        Return actEigenschaften.getKurzinfoEigenschaften()
    End Function
    Public Function getRelationenEigenschaften() As Collection
        Return actEigenschaften.getRelationenEigenschaften()
    End Function
    Public Function getAbgleichEigenschaften() As Collection
        ' The sync collection is exposed under the name Abgleich.
        Return actEigenschaften.getSyncEigenschaften()
    End Function

    Public Function actIDRootObjekt() As String
        ' Needs actRootObjekt to be set first, for example by vonVaterErben.
        actIDRootObjekt = actRootObjekt.actIDObjekt
    End Function

    'die daten laden, um daraus Masken und Felder zu erstellen

    Private Sub load(ByVal record As ClassDbRecord)
        Dim rights As ClassRecht = Nothing
        Try


            Me.actIDObjekt = nzStr(record.getValue("system_ID", True))
            Me.actIDBasisObjekt = nzStr(record.getValue("basicIDobject", True))

            Me.actBezeichnung = nzStr(record.getValue("name", True))

            ' Lower-cased and written back so every later reader of the record, including sons
            ' inheriting from it, sees the same spelling.
            Me.actTableName = nzStr(record.getValue("table_name", True)).ToLower

            record.setValue("table_name", Me.actTableName, True)


            Me.actInterneBezeichnung = nzStr(record.getValue("internal_name", True))

            Me.actSortierung = nzStr(record.getValue("order_by", True))


            Me.actGruppeFeld = nzStr(record.getValue("group", True)).ToLower

            record.setValue("group", actGruppeFeld, True)

            ' The CBool and CInt conversions need convertible values; an exception jumps to the
            ' handler and leaves all later fields at their defaults.
            Me.actSchreibschutzFormular = CBool(record.getValue("write_protection", True))
            Me.actImMenüAnzeigen = CBool(record.getValue("show_in_menu", True))
            Me.actUnterMenüFeld = nzStr(record.getValue("sub_menu_field", True))
            Me.actAutoOpen = CBool(record.getValue("auto_open", True))

            Me.actIsGroup = CBool(record.getValue("is_group", True))

            Me.actKürzelFeld = nzStr(record.getValue("gramma_field", True))

            Me.actDefaultSearchField = nzStr(record.getValue("default_search_field", True))


            Me.actAdressFeld = nzStr(record.getValue("address_field", True)).ToLower
            record.setValue("address_field", actAdressFeld, True)

            Me.actVaterFeld = nzStr(record.getValue("parent_field", True)).ToLower
            record.setValue("parent_field", actVaterFeld, True)

            Me.actHelpTheme = nzStr(record.getValue("help_theme", True))
            Me.actIDApplikation = nzStr(record.getValue("IDapplication", True))
            Me.actPlatzhalterPrefix = nzStr(record.getValue("substitution_symbol", True))
            Me.actOldTypWert = nzStr(record.getValue("old_type_value", True))

            Me.actNoReplication = CBool(record.getValue("no_replication", True))
            Me.actNewDerivationsAllowed = CBool(record.getValue("new_derivations_allowed", True))
            Me.actHideDerivation = CBool(record.getValue("hide_derivation", True))
            Me.actAbgleichBereich = CInt(record.getValue("import_replstatus", True))

            Me.actArchiv = CBool(record.getValue("archiv", True))
            Me.actNoUserFilter = CBool(record.getValue("no_user_filter", True))
            Me.actUserHidden = CBool(record.getValue("userHidden", True))
            Me.actGruppenSchließen = CBool(record.getValue("closeGroups", True))

            Me.actSyncField = nzStr(record.getValue("syncField", True))

            Me.actBildIndex = nzStr(record.getValue("image_index", True))

            Me.actDefinitionLöschrecht = CBool(record.getValue("can_be_deleted", True))

            ' Definitions without a user filter are always synced completely.
            actImmerKomplettAbgleichen = actNoUserFilter

            Me.actIDHauptGruppe = nzStr(record.getValue("IDMain_Group", True))

            ' Example: system_ID "A7" with empty IDMain_Group gives actIDHauptGruppe "A7" and the
            ' flag True, so the block below also runs.
            If actIDHauptGruppe = "" Then
                actIDHauptGruppe = actIDObjekt
                actKeineEchteHauptgruppe = True
            Else
                actKeineEchteHauptgruppe = False

            End If

            'the WRITER of this objektDef is not automatically the owner of data created by SYSTEM - so use theis form to configure  the orderdetermination, when data created by the system
            actReihenfolgeBesitzerÜbernahme = listeToCollection(nzStr(record.getValue("orderOwnerDetermination", True)), ";", False, dbFeldTyp.typText, True)

            ' An image index of "0" is treated as no image; vonVaterErben repeats this after
            ' inheriting.
            If Me.actBildIndex = "0" Then Me.actBildIndex = ""
            'kann nicht in listenanzeigeart stehn... wird ueber die standard liste erfeueg
            If Me.actIDHauptGruppe = Me.actIDObjekt Then
                'die bei der hauptgruppe mit dem typ formular müssen NICHT konvertiert werden!!!!
                Dim listeText = nzStr(record.getValue("list_order", True)).ToLower
                record.setValue("list_order", listeText, True)
                Me.actListOrder = listeToCollection(listeText, ";", False, dbFeldTyp.typText, True)

                listeText = nzStr(record.getValue("form_order", True)).ToLower
                record.setValue("form_order", listeText, True)
                Me.actFormOrder = listeToCollection(listeText, ";", False, dbFeldTyp.typText, True)
                actEigenschaften = New ClassObjektEigenschaften(actMasken, Me)

            End If

            ' The default right selects which rights entries are created below.
            Dim defaultRight As typDefaultRecht = nzInt(record.getValue("default_right", True))


            ' AdminAllesSonstNurLesen gives root only the first flag, AllesVerboten gives root
            ' none, and AllesErlaubt or any other value leaves rights Nothing, so no rights object
            ' exists at all.
            Select Case defaultRight
                Case typDefaultRecht.AdminAllesSonstNurLesen
                    rights = New ClassRecht(typRecht.erlaubt, typRecht.nichtErlaubt, typRecht.nichtErlaubt, typRecht.nichtErlaubt)

                Case typDefaultRecht.AllesVerboten
                    rights = New ClassRecht(typRecht.nichtErlaubt, typRecht.nichtErlaubt, typRecht.nichtErlaubt, typRecht.nichtErlaubt)

                Case typDefaultRecht.AllesErlaubt

            End Select

            ' The rights container is created only when a root entry is about to be added.
            If IsNothing(rights) = False Then actDataRights = New ClassDatensatzRechte("")
            Dim Right As ClassDatensatzRecht

            If IsNothing(rights) = False Then
                Right = New ClassDatensatzRecht("root", rights)
                ' Entries are keyed by user-group ID, here "root".
                actDataRights.actRights.Add(Right, Right.actIDBenutzerGruppe)
            End If

            ' Both restrictive modes also add an "admins" entry with all four flags allowed.
            ' Example: AllesVerboten yields root with none and admins with all four.
            If defaultRight = typDefaultRecht.AdminAllesSonstNurLesen Or defaultRight = typDefaultRecht.AllesVerboten Then
                If actDataRights Is Nothing Then actDataRights = New ClassDatensatzRechte("")
                rights = New ClassRecht(typRecht.erlaubt, typRecht.erlaubt, typRecht.erlaubt, typRecht.erlaubt)
                Right = New ClassDatensatzRecht("admins", rights)
                actDataRights.actRights.Add(Right, Right.actIDBenutzerGruppe)
            End If
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub


    ''' <summary>
    ''' Stays Nothing for AllesErlaubt or unknown default rights.
    ''' </summary>
    Private actDataRights As ClassDatensatzRechte
    ''' <summary>
    ''' Returns Nothing when no rights were built, meaning no default restriction; otherwise the
    ''' container resolves the right for the given user.
    ''' </summary>
    Public Function getDefaultRecht(ByVal IDBenutzer As String) As ClassRecht

        getDefaultRecht = Nothing
        Try
            If actDataRights Is Nothing Then Exit Function
            getDefaultRecht = actDataRights.getRecht(IDBenutzer)
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Function

    ''' <summary>
    ''' die reihenfolge der feldeer und co definieren
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub vonVaterErben()
        Dim recordVater As ClassDbRecord
        'die reihenfolge der anzuzeigende elemente festlegen!
        Dim reihenfolge As String = ""
        Try


            ' Without a father nothing is inherited and actRootObjekt keeps its value.
            If actAbleitungVater Is Nothing Then Exit Sub
            ' The father's root must already be set, so fathers have to inherit before their sons.
            actRootObjekt = actAbleitungVater.actRootObjekt
            recordVater = actAbleitungVater.actRecord

            ' Each call gets the father's record, the own record, the column name and the current
            ' field value; the group column is the only one passed True.
            erbeDefProp(recordVater, actRecord, "gramma_field", actKürzelFeld, False)
            erbeDefProp(recordVater, actRecord, "default_search_field", actDefaultSearchField, False)
            erbeDefProp(recordVater, actRecord, "order_by", actSortierung, False)
            erbeDefProp(recordVater, actRecord, "group", actGruppeFeld, True)
            erbeDefProp(recordVater, actRecord, "address_field", actAdressFeld, False)
            erbeDefProp(recordVater, actRecord, "parent_field", actVaterFeld, False)
            erbeDefProp(recordVater, actRecord, "help_theme", actHelpTheme, False)
            erbeDefProp(recordVater, actRecord, "substitution_symbol", actPlatzhalterPrefix, False)
            erbeDefProp(recordVater, actRecord, "syncField", actSyncField, False)

            erbeDefProp(recordVater, actRecord, "image_index", actBildIndex, False)
            If Me.actBildIndex = "0" Then Me.actBildIndex = ""

            ' An order list built in load is kept; otherwise, when erbeDefProp reports an
            ' inherited list_order, the father's parsed collection is shared by reference, not
            ' copied.
            If actListOrder Is Nothing Then
                'z.B. Vertrag.. wird zu Vertragstyp.... listorder wird übernommen
                If erbeDefProp(recordVater, actRecord, "list_order", reihenfolge, False) Then
                    Me.actListOrder = actAbleitungVater.actListOrder
                End If
            End If
            If actFormOrder Is Nothing Then
                If erbeDefProp(recordVater, actRecord, "form_order", reihenfolge, False) Then
                    Me.actFormOrder = actAbleitungVater.actFormOrder

                End If
            End If

        Catch ex As Exception
            showError(ex, 0, "")
        End Try


    End Sub

    Public Function getTableNamePrefixSuffix() As String
        Dim prefix As String = ""
        Dim suffix As String = ""
        'gets the prefix suffix used to surround a filed name in sql

        getTableNamePrefixSuffix = ""
        Try
            ' getQuote supplies the quote characters; for example, with [ and ] the table data_x
            ' gives [data_x].
            getQuote(prefix, suffix)
            getTableNamePrefixSuffix = prefix & actTableName & suffix

        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Function


    Public Function isDokument() As Boolean
        isDokument = actIDObjekt = IDObjektDokumente
    End Function

    Public Function isChatObjekt() As Boolean

        ' True for any of the four chat object IDs, compared case-insensitively.
        isChatObjekt = actIDObjekt = IDObjektChatBenutzer Or actIDObjekt = IDObjektChatBenutzerGruppen Or actIDObjekt = IDObjektChatGruppen Or actIDObjekt = IDObjektChatNachrichten

    End Function


    ''' <summary>
    ''' Diese Funktion gibt eine Liste aller Objekte zurück, die von dieser Maske 'ableiten'!
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function getAbleitungen() As Collection

        getAbleitungen = Nothing
        Try

            ' Non-group definitions never have derivations and return Nothing.
            If Me.actIsGroup = False Then Exit Function

            ' The lock serializes the first load. Because the flag is set before loadSons, a
            ' reentrant call on the same thread gets the current collection instead of loading
            ' again.
            SyncLock (Me)


                If (actAllSonsLoaded = False) Then

                    actAllSonsLoaded = True
                    actMasken.actDatenordnerZugriff.loadSons(Me)

                    sortAbleitungen()
                End If

            End SyncLock
            ' Returns the internal collection itself, which is Nothing if no son was ever
            ' inserted.
            getAbleitungen = actAbleitungen

        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Function
    ''' <summary>
    ''' sortiert die ableitungsDefinitionen nach Bezeichnung
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub sortAbleitungen()
        Dim sortList As New SortedList

        'nach Bezeichnung sortieren!
        Dim def As ClassObjektDefinition
        Try

            If actAbleitungen Is Nothing Then Exit Sub

            For Each def In actAbleitungen
                ' The key joins name and ID, so equal names stay distinct. Keys cannot collide
                ' because the collection already enforces unique IDs. Example: "Beta/1" and
                ' "Alpha/2" come out as Alpha, then Beta.
                sortList.Add(def.actBezeichnung & "/" & def.actIDObjekt, def)
            Next

            ' Cleared and refilled with the same ID keys, so lookup by ID still works after
            ' sorting.
            actAbleitungen.Clear()

            For Each def In sortList.Values
                actAbleitungen.Add(def, def.actIDObjekt)
            Next
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub


    Public Sub insertAbleitung(ByVal def As ClassObjektDefinition)
        Try
            If actAbleitungen Is Nothing Then actAbleitungen = New Collection
            ' A duplicate ID raises an error, which is reported, and the collection stays
            ' unchanged.
            actAbleitungen.Add(def, def.actIDObjekt)
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    Public Function istAbleitung(ByVal basisDef As ClassObjektDefinition) As Boolean

        istAbleitung = False
        Try
            Dim tmpDef As ClassObjektDefinition
            ' Starts at Me, so a definition counts as a derivation of itself. The walk compares
            ' object identity, and a Nothing basisDef yields False.
            tmpDef = Me
            While (IsNothing(tmpDef) = False)
                If tmpDef Is basisDef Then
                    istAbleitung = True
                    Exit While
                Else
                    tmpDef = tmpDef.actAbleitungVater
                End If
            End While
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Function

    Public Function findEigenschaft(ByVal gebundenAn As String, Optional ByVal inclMeldung As Boolean = True) As ClassObjektEigenschaft

        findEigenschaft = Nothing
        Try
            ' An empty name returns Nothing without a message.
            If gebundenAn = "" Then Exit Function

            Dim defaultEigenschaften = actEigenschaften.getDefaultEigenschaften

            If IsNothing(defaultEigenschaften) Then Exit Function
            findEigenschaft = doFindEigenschaft(defaultEigenschaften, gebundenAn)
            ' The message appears only when requested; the placeholders are filled with the field
            ' name and this definition's name.
            If inclMeldung And findEigenschaft Is Nothing Then aBMsgBox("Datenfeld '{Info1}' in '{Info2}' nicht gefunden!", gebundenAn, actBezeichnung, "", False, System.Windows.MessageBoxImage.None, False)

        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Function

    ''' <summary>
    ''' findet Eigenschaft über die Bezeichnung (oder Interne Bezeichnung)
    ''' </summary>
    ''' <param name="bezeichnung"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function findEigenschaftPlatzhalter(ByVal bezeichnung As String) As ClassObjektEigenschaft

        findEigenschaftPlatzhalter = Nothing
        Try
            If bezeichnung = "" Then Exit Function
            ' First tries the bound field name silently, then falls back to a scan of display and
            ' internal names; the first match wins.
            findEigenschaftPlatzhalter = findEigenschaft(bezeichnung, False)
            If findEigenschaftPlatzhalter IsNot Nothing Then
                Exit Function
            End If
            Dim defaultEigenschaften = getDefaultEigenschaften()

            If IsNothing(defaultEigenschaften) Then Exit Function
            For Each eigenschaften As ClassObjektEigenschaft In defaultEigenschaften
                If eigenschaften.actBezeichnung = bezeichnung Or eigenschaften.actInterneBezeichnung = bezeichnung Then
                    findEigenschaftPlatzhalter = eigenschaften
                    Exit For
                End If
            Next

        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Function
    ''' <summary>
    ''' alle SQLFelder für Kurzinfo...
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function getSQLKurzinfoFelder(Optional ByVal inclID As Boolean = False) As String

        ' Builds one SQL Server string expression joining the short-info fields with "+" and ", ".
        Dim plusZeichen As String = "+"
        Dim sql As String
        Dim feldStr As String

        Dim eigenschaft As ClassObjektEigenschaft
        Dim prefix As String = ""
        Dim suffix As String = ""
        getSQLKurzinfoFelder = ""
        Try
            getQuote(prefix, suffix)
            Dim felder = actEigenschaften.getFormularEigenschaften
            ' VB Collections are 1-based.
            For i = 1 To felder.Count
                eigenschaft = felder(i)
                ' Only short-info-flagged standard fields that are not memo columns take part.
                If eigenschaft.actFlagKurzinfo And eigenschaft.actTyp = eigenschaftTyp.Standard And eigenschaft.actDatentypDb <> dbFeldTyp.typMemo Then

                    If getSQLKurzinfoFelder <> "" Then getSQLKurzinfoFelder &= " " & plusZeichen & " ', ' " & plusZeichen & " "
                    feldStr = prefix & eigenschaft.actGebundenAn & suffix

                    ' Text columns are used as they are; others go through CONVERT, with style 104
                    ' for the date part and 108 for the time part.
                    If eigenschaft.actDatentypDb <> dbFeldTyp.typText Then

                        Select Case eigenschaft.actDatentypUser
                            Case dbFeldTyp.typDatum
                                sql = "CONVERT(nvarchar," & feldStr & ", 104)" ' dd.mm.yyyy
                            Case dbFeldTyp.typDatumUhrzeit
                                sql = "CONVERT(nvarchar," & feldStr & ", 104) " & plusZeichen & "' '" & plusZeichen & " CONVERT(nvarchar," & feldStr & ", 108)"
                            Case dbFeldTyp.typUhrzeit
                                sql = "CONVERT(nvarchar," & feldStr & ", 108)"
                            Case Else
                                sql = "CONVERT(nvarchar," & feldStr & ")"
                        End Select
                    Else
                        sql = feldStr
                    End If
                    ' ISNULL keeps one NULL field from turning the whole concatenation NULL.
                    ' Example: a text field name plus a date field d gives ISNULL(name, '') + ', '
                    ' + ISNULL(CONVERT(nvarchar,d, 104), '').
                    getSQLKurzinfoFelder &= "ISNULL(" & sql & ", '')"

                End If
            Next
            'mindestens die ID anzeigen!
            If inclID Or getSQLKurzinfoFelder = "" Then
                If getSQLKurzinfoFelder <> "" Then getSQLKurzinfoFelder &= " " & plusZeichen & " ', ' " & plusZeichen & " "
                feldStr = prefix & "system_ID" & suffix
                getSQLKurzinfoFelder &= "CONVERT(nvarchar," & feldStr & ")"
            End If
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Function

    Public Function existFeld(ByVal gebundenAn As String) As Boolean
        Try
            ' A silent lookup; if an exception is caught, the function returns its default False.
            Return Not findEigenschaft(gebundenAn, False) Is Nothing
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Function

    Public Function getKurzinfo(ByVal IDInstanz As String) As String
        getKurzinfo = ""
        Try
            ' An empty instance ID returns "" without querying.
            If IDInstanz = "" Then Exit Function
            getKurzinfo = actMasken.actDatenordnerZugriff.getKurzinfoDef(Me, IDInstanz)

        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Function

    ''' <summary>
    ''' findet eine relations-eigenschaft für die angegebene subDefinition
    ''' </summary>
    ''' <param name="suchDef"></param>
    ''' <param name="ableitungenErlaubt"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function findEigenschaftRelation(ByVal suchDef As ClassObjektDefinition, Optional ByVal ableitungenErlaubt As Boolean = False) As ClassObjektEigenschaft

        findEigenschaftRelation = Nothing
        Try


            Dim relationsEigenschaften = getRelationenEigenschaften()


            If relationsEigenschaften Is Nothing Then Exit Function
            ' Returns the first relation in collection order whose sub-object ID equals suchDef's
            ' ID or, when ableitungenErlaubt is set, whose target lies on suchDef's father chain,
            ' so an earlier derivation match wins over a later exact one.
            For Each eigenschaftX As ClassObjektEigenschaft In relationsEigenschaften
                If eigenschaftX.actIDUnterobjekt = suchDef.actIDObjekt Then
                    findEigenschaftRelation = eigenschaftX
                    Exit For
                Else
                    If ableitungenErlaubt Then
                        Dim Ziel = eigenschaftX.getUnterObjektDefinition(Nothing)
                        If suchDef.istAbleitung(Ziel) Then
                            findEigenschaftRelation = eigenschaftX
                            Exit For
                        End If
                    End If
                End If

            Next

        Catch ex As Exception
            showError(ex, 0, "")
        End Try

    End Function


    Public Function getPortalSelektion(ByVal IDAdressePortalUser As String) As String
        'selektiert die Daten, die zum IDUser gehören, und mit einem portalZugang versehen sind
        Dim selektion As String = ""
        Dim defaultEigenschaften As Collection

        ' "1=0" matches no rows; it is returned for system objects and whenever no address link is
        ' found.
        getPortalSelektion = "1=0"
        Try

            Dim eigenschaft As ClassObjektEigenschaft
            ' Single quotes are doubled so the ID stays inside the SQL literal.
            Dim idSql As String = Replace(IDAdressePortalUser, "'", "''")

            If actIsSystemObjekt() Then

            ElseIf actTableName = "data_adressen" Then
                ' Address rows match on their own ID or their main-address ID.
                selektion = "system_ID='" & idSql & "' or IDHauptadresse='" & idSql & "'"
            Else
                'durchsuchen, ob Objekte zur Adresse gebunden sind und in Hauptgruppe adressen sind. Objekte, die an andere Adressen gebunden sind, werden NICHT angezeigt
                defaultEigenschaften = getDefaultEigenschaften()
                If IsNothing(defaultEigenschaften) Then Exit Function

                ' ORs every object field whose target's main group is the standard addresses.
                ' Example: fields IDKunde and IDMakler give IDKunde='x' or IDMakler='x'.
                For Each eigenschaft In defaultEigenschaften
                    'Objekt Eigenschaft?
                    If eigenschaft.actTyp = eigenschaftTyp.Objekt Then
                        Dim defUnter = eigenschaft.getUnterObjektDefinition(Nothing)
                        If Not defUnter Is Nothing AndAlso defUnter.actIDHauptGruppe = IDObjektStandardAdressen Then
                            If selektion <> "" Then selektion &= " or "
                            selektion &= eigenschaft.actGebundenAn & "='" & idSql & "'"
                        End If
                    End If
                Next
                'kein Feld gefunden... Kann es an keiner Adresse gebunden sein?
                If selektion = "" Then

                    Dim VaterFeldeigenschaft As ClassObjektEigenschaft
                    Dim VaterDef As ClassObjektDefinition

                    Dim adressObjekt As ClassObjektDefinition
                    'Objekt hat nicht adressFeld? versuch Ereignis über vaterFeld zu finden
                    Dim VaterFeld As String

                    ' Under Option Compare Text this also matches the lower-cased table name
                    ' stored by load.
                    If actTableName = "Data_VerträgeSparten" Then
                        VaterFeld = "IDVertrag"
                    Else
                        VaterFeld = actVaterFeld
                    End If

                    ' Two-level fallback: own father field, then the father definition's father
                    ' field, which must point to addresses. The result is a correlated subquery
                    ' reading that address field from the father's row.
                    If VaterFeld <> "" Then
                        'Vaterfeldeigenschaft und definition prüfen
                        VaterFeldeigenschaft = findEigenschaft(VaterFeld, True)
                        If VaterFeldeigenschaft IsNot Nothing Then
                            VaterDef = VaterFeldeigenschaft.getUnterObjektDefinition(Nothing)
                            If (VaterDef IsNot Nothing) AndAlso (VaterDef.actVaterFeld <> "") Then
                                eigenschaft = VaterDef.findEigenschaft(VaterDef.actVaterFeld, True)
                                If eigenschaft IsNot Nothing Then
                                    adressObjekt = eigenschaft.getUnterObjektDefinition(Nothing)
                                    If adressObjekt IsNot Nothing AndAlso adressObjekt.actIDHauptGruppe = IDObjektStandardAdressen Then
                                        selektion = "(SELECT " & eigenschaft.actGebundenAn & " FROM " & VaterDef.actTableName & " AS vaterTabelle WHERE vaterTabelle.system_ID=" & actTableName & "." & VaterFeld & ")='" & idSql & "'"

                                    End If
                                End If


                            End If

                        End If

                    End If

                End If
            End If

            If selektion <> "" Then getPortalSelektion = selektion

        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Function



End Class
