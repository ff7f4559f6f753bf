' Holds one property definition read from a database record, covering its data type, display,
' relation, selection list, formatting and rights settings. The constructor hands the record to
' load, which copies and normalises the values, writes some normalised values back into the record
' and builds a default rights entry. The other methods answer questions from these fields.
' getUnterObjektDefinition and getAuswahlliste resolve definitions through actMasken when first
' asked and keep them, so actMasken must be set before either runs. Option Compare Text makes
' every string comparison in this file case-insensitive.
Option Compare Text

Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Controls

Public Class ClassObjektEigenschaft
    Public actRecord As ClassDbRecord
    Public actMasken As ClassMasken
    Public actDefHauptgruppe As ClassObjektDefinition
    Public actID As String
    Public actTyp As ModulObjTypConst.eigenschaftTyp
    Public actBezeichnung As String
    Public actInterneBezeichnung As String
    Public actDatentypUser As ModulDatentypen.dbFeldTyp
    Public actInfo As String
    Public actShowAlsRelation As Boolean
    Public actIDAutoValue As String
    Public actSystemProperty As Boolean
    Public actDontCopyFromParent As Boolean
    Public actShowZero As Boolean 'gibt die Null-Ausgabe beim Abwart ID einer Eigenschaft an
    Public actIsRtfMemo As Boolean
    Public actIDBefehl As ModulObjTypConst.typBefehl
    Public actIsStandardSystemFeld As Boolean
    Public actÜberschreibung As Boolean
    Public actIDListe As String = ""
    ''' <summary>
    ''' Cache for the list named by actIDListe; getAuswahlliste fills it lazily, and load resets it
    ''' to Nothing so a reload looks the list up again.
    ''' </summary>
    Public actAuswahlliste As ClassAuswahlliste = Nothing
    Public actAuswahlSystemTabelle As String
    Public actAuswahlSystemSortierung As String
    Public actAuswahlSystemInfoFeld As String
    Public actAuswahlSystemCodeFeld As String
    Public actAuswahlSystemDistinctSelection As Boolean

    Public actDatentypDb As ModulDatentypen.dbFeldTyp
    Public actFeldlänge As Integer
    Public actGebundenAn As String
    Public actIDUnterobjekt As String
    ''' <summary>
    ''' Cache for the sub-object definition, filled by getUnterObjektDefinition only when the ID
    ''' comes from actIDUnterobjekt; load and setIDUnterobjekt clear it.
    ''' </summary>
    Private actUnterObjektDefinition As ClassObjektDefinition = Nothing
    Public actObjektFeld As String
    Public actSelektion As String
    Public actStandard As String

    Public actPflichtangabe As Boolean
    Public actVerschlüsselt As Boolean
    Public actNoSum As Boolean
    Public actFormel As String
    Public actFlagKurzinfo As Boolean
    Public actNoReport As Boolean
    Public actAutoBerichtFeld As Boolean
    Public actAbgleichIDEigenschaft As String
    Public actAbgleichFeld As Boolean 'gibt an, ob die diese Eigenschaft ein Identifier-Feld für das Importmanagement ist
    Public actAbgleichFeldPflicht As Boolean
    Public actAbschnitt As String
    Public actBildIndex As String
    Public actAbschnittTextFarbe As System.Windows.Media.Color
    Public actAbschnittHintergrundFarbe As Windows.Media.Color
    Public actStretchAbschnitt As Boolean
    Public actImmerAlternativeObjAuswahl As Boolean
    Public actBezeichnungHervorgehoben As Boolean
    Public actBezeichnungHintergrundFarbe As System.Windows.Media.Color
    Public actBezeichnungTextFarbe As System.Windows.Media.Color
    Public actBezeichnungAusblenden As Boolean
    Public actDatenHintergrundFarbe As System.Windows.Media.Color
    Public actDatenTextFarbe As System.Windows.Media.Color
    Public actDatenHervorgehoben As Boolean
    Public actListeDx As Integer
    Public actHöheInZeilen As Integer
    Public actZeilenumbruch As Boolean
    Public actVersteckt As Boolean
    Public actAlterAnzeigen As Boolean
    Public actNotInRegister As Boolean
    Public actRelationNachFeld As String
    Public actRelationAutoOpen As Boolean
    Public actRelationSelektion As String
    Public actRelationArchiv As Boolean
    Public actRelationShowAbleitungsInfo As Boolean
    Public actDataRights As ClassDatensatzRechte
    Public Sub New(masken As ClassMasken, defHauptgruppe As ClassObjektDefinition, record As ClassDbRecord)
        actMasken = masken
        actDefHauptgruppe = defHauptgruppe
        ' A property created without a main group definition is treated as a standard system
        ' field.
        actIsStandardSystemFeld = (defHauptgruppe Is Nothing)
        actRecord = record
        ' load runs after masken and defHauptgruppe are stored, because it reads actMasken for the
        ' relation selection and actDefHauptgruppe for the compare-field rule.
        Me.load(record)
    End Sub

    Public Sub load(record As ClassDbRecord)

        Try

            ' The bound column name is lower-cased and written back into the record, so later
            ' reads from the record match actGebundenAn. Without a column name, load shows a
            ' message and stops, and the remaining fields keep their earlier or default values.
            actGebundenAn = nzStr(record.getValue("bound_on", True)).ToLower
            record.setValue("bound_on", actGebundenAn)
            actBezeichnung = nzStr(record.getValue("name"))
            If actGebundenAn = "" Then
                aBMsgBox("Erwarte für die Eigenschaft '{Info1}' die Angabe eines Datenbank-Namens", actBezeichnung)
                Exit Sub
            End If
            actID = nzStr(record.getValue("system_ID"))
            actTyp = record.getValue("type")
            actIDUnterobjekt = nzStr(record.getValue("IDsub_object"))
            actUnterObjektDefinition = Nothing
            actObjektFeld = nzStr(record.getValue("objektFeld"))
            ' A sub-object ID or object field is kept only for the Objekt, Eigenschaft and
            ' Relation types; for any other type both are cleared, so getUnterObjektDefinition
            ' returns Nothing for them.
            If (actIDUnterobjekt <> "" Or actObjektFeld <> "") And actTyp <> ModulObjTypConst.eigenschaftTyp.Objekt And actTyp <> ModulObjTypConst.eigenschaftTyp.Eigenschaft And actTyp <> ModulObjTypConst.eigenschaftTyp.Relation Then

                actIDUnterobjekt = ""
                actObjektFeld = ""
            End If
            actIDListe = nzStr(record.getValue("IDlist"))
            actAuswahlliste = Nothing
            actNoReport = record.getValue("no_report")
            actAutoBerichtFeld = record.getValue("isAutoBerichtFeld")

            actInfo = nzStr(record.getValue("info"))

            actDatentypUser = record.getValue("datatype_user")
            actDatentypDb = record.getValue("datatype_database")
            actFeldlänge = nzInt(record.getValue("field_size"))
            actVerschlüsselt = record.getValue("coded")
            actListeDx = nzInt(record.getValue("width_in_list"))

            actPflichtangabe = record.getValue("value_required")
            actNoSum = record.getValue("no_sum")
            actDatenHervorgehoben = record.getValue("emphasized")
            actBezeichnungAusblenden = record.getValue("hide_name")
            actBezeichnungHervorgehoben = record.getValue("emphasize_name")
            actBezeichnungHintergrundFarbe = reKonvertColorEigenschaft(nzInt(record.getValue("back_color_name")), True)
            actBezeichnungTextFarbe = reKonvertColorEigenschaft(nzInt(record.getValue("text_color_name")), True)
            actDatenHintergrundFarbe = reKonvertColorEigenschaft(nzInt(record.getValue("back_color_data")), True)
            actDatenTextFarbe = reKonvertColorEigenschaft(nzInt(record.getValue("text_color_data")), True)
            actFormel = nzStr(record.getValue("formula"))
            actStandard = nzStr(record.getValue("default_value"))
            actInterneBezeichnung = nzStr(record.getValue("substitution_symbol"))
            actSelektion = nzStr(record.getValue("selection"))
            actIDAutoValue = nzStr(record.getValue("id_auto_value"))
            actSystemProperty = record.getValue("is_system_property")
            actDontCopyFromParent = record.getValue("dont_copy_from_parent")
            actAbschnittHintergrundFarbe = reKonvertColorEigenschaft(nzInt(record.getValue("back_color_segment")), True)
            actAbschnittTextFarbe = reKonvertColorEigenschaft(nzInt(record.getValue("text_color_segment")), True)
            actStretchAbschnitt = record.getValue("stretch_segment")
            actImmerAlternativeObjAuswahl = record.getValue("alwaysObjSelection")
            actShowZero = record.getValue("show_zero")
            actBildIndex = nzStr(record.getValue("image_index"))
            actZeilenumbruch = record.getValue("breakLines")
            actVersteckt = record.getValue("hidden")
            actShowAlsRelation = record.getValue("show_as_relation")
            actAlterAnzeigen = record.getValue("show_age")
            actNotInRegister = record.getValue("notInRegister")
            actÜberschreibung = record.getValue("overwrite")
            ' The correction that follows clears this flag for encrypted properties, so an
            ' encrypted value is not shown in the brief info.
            actFlagKurzinfo = record.getValue("show_in_brief_info")

            'Korrekturen
            If actVerschlüsselt Then actFlagKurzinfo = False

            actAbgleichFeld = record.getValue("is_compare_field")
            ' A compare field is mandatory for matching by default. For properties of the address
            ' root object, the columns anrede, geburtsdatum and vorname are exempt.
            If actAbgleichFeld Then
                actAbgleichFeldPflicht = True
                If actDefHauptgruppe.actIDRootObjekt = IDObjektAdressen Then
                    Select Case actGebundenAn
                        Case "anrede", "geburtsdatum", "vorname"
                            actAbgleichFeldPflicht = False
                    End Select
                End If
            End If
            ' Relation settings are read only for the Relation type. For other types they are
            ' reset, so values from an earlier load of the same object do not linger. The relation
            ' field is lower-cased and written back to the record. The selection is passed through
            ' relationsSelektionAnpassen with the data folder access and the relation field, and
            ' the result is stored back as well.
            If actTyp = ModulObjTypConst.eigenschaftTyp.Relation Then
                actRelationNachFeld = nzStr(record.getValue("relation_field")).ToLower
                record.setValue("relation_field", actRelationNachFeld)
                actRelationAutoOpen = record.getValue("relation_auto_open")
                actRelationArchiv = record.getValue("relation_archiv")
                actRelationShowAbleitungsInfo = record.getValue("relation_derivation_info")
                actRelationSelektion = nzStr(record.getValue("relation_selection"))
                actRelationSelektion = relationsSelektionAnpassen(actMasken.actDatenordnerZugriff, actRelationSelektion, actRelationNachFeld)
                record.setValue("relation_selection", actRelationSelektion)
            Else
                actRelationNachFeld = ""
                actRelationAutoOpen = False
                actRelationSelektion = ""
                actRelationArchiv = False
                actRelationShowAbleitungsInfo = False
            End If

            'Bildindex festlegen
            actAbschnitt = nzStr(record.getValue("segment"))
            ' A property that opens a segment but has no image index of its own gets the default
            ' index "55".
            If actAbschnitt <> "" And actBildIndex = "" Then
                actBildIndex = "55"
            End If

            actIDBefehl = CIntX(nzStr(record.getValue("IDcommand")))
            ' Both befehlDatumOld and befehlDatensatzAnzeigen are turned into befehlKeiner, so
            ' neither command remains after loading.
            Select Case actIDBefehl
                Case ModulObjTypConst.typBefehl.befehlDatumOld
                    actIDBefehl = ModulObjTypConst.typBefehl.befehlKeiner
                Case ModulObjTypConst.typBefehl.befehlDatensatzAnzeigen
                    actIDBefehl = ModulObjTypConst.typBefehl.befehlKeiner
            End Select
            actHöheInZeilen = nzInt(record.getValue("height_in_rows"))
            ' A missing, zero or negative row height becomes 1, so the value is at least one row.
            If actHöheInZeilen <= 0 Then actHöheInZeilen = 1

            ' Only a Standard property of memo type counts as an RTF memo, and only while
            ' not_is_rtf_memo is not set.
            actIsRtfMemo = (actTyp = ModulObjTypConst.eigenschaftTyp.Standard And actDatentypUser = ModulDatentypen.dbFeldTyp.typMemo And Not CBool(record.getValue("not_is_rtf_memo")))
            actAuswahlSystemTabelle = nzStr(record.getValue("listsystem_table"))
            actAuswahlSystemSortierung = nzStr(record.getValue("listsystem_orderBy"))
            actAuswahlSystemInfoFeld = nzStr(record.getValue("listsystem_infofield"))
            actAuswahlSystemCodeFeld = nzStr(record.getValue("listsystem_codefield"))
            actAuswahlSystemDistinctSelection = record.getValue("listsystem_distinctSelection")

            ' A system table list wins over a list ID. When listsystem_table is set, actIDListe is
            ' cleared and getAuswahlliste returns Nothing.
            If actAuswahlSystemTabelle <> "" Then actIDListe = ""

            ' The rights start with a single "root" entry that allows all four actions.
            ' write_protection changes the change right to immerVerboten. The entry is added under
            ' its user group ID.
            actDataRights = New ClassDatensatzRechte("")
            Dim defaultSetting As New ClassRecht(ModulObjTypConst.typRecht.erlaubt, ModulObjTypConst.typRecht.erlaubt, ModulObjTypConst.typRecht.erlaubt, ModulObjTypConst.typRecht.erlaubt)

            If CBool(record.getValue("write_protection")) Then defaultSetting.actChange = ModulObjTypConst.typRecht.immerVerboten
            Dim recht As New ClassDatensatzRecht("root", defaultSetting)
            actDataRights.actRights.Add(recht, recht.actIDBenutzerGruppe)

        Catch ex As Exception
            ' An exception is reported through showError and ends load early, so fields after the
            ' failing step are not set.
            showError(ex)
        End Try

    End Sub

    Public Function getNameKey() As String
        getNameKey = ""
        Try

            ' Combines the name and the bound column with two spaces between them. For example,
            ' "Ort" and "ort" give "Ort  ort".
            getNameKey = actBezeichnung & "  " & actGebundenAn


        Catch ex As Exception
            showError(ex)
        End Try
    End Function

    Public Function getRelationSelektion(IDInstanz As String) As String
        getRelationSelektion = ""
        Try

            If actTyp <> ModulObjTypConst.eigenschaftTyp.Relation Then Exit Function
            ' Builds an equality condition on the relation field with single quotes doubled. For
            ' field "kunde_id" and instance "A'1" this gives kunde_id='A''1'. appendBedingung then
            ' joins it with the stored relation selection. Non-relation properties return "".
            If actRelationNachFeld <> "" Then
                getRelationSelektion = actRelationNachFeld & "='" & Replace(IDInstanz, "'", "''") & "'"
            End If
            getRelationSelektion = appendBedingung(getRelationSelektion, actRelationSelektion)


        Catch ex As Exception
            showError(ex)
        End Try
    End Function
    Public Sub setIDUnterobjekt(IDObjekt As String)
        Try

            ' Changing the sub-object ID also drops the cached definition, so the next
            ' getUnterObjektDefinition resolves the new ID.
            actIDUnterobjekt = IDObjekt
            actUnterObjektDefinition = Nothing
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub
    Public Function getUnterObjektDefinition(Optional record As ClassDbRecord = Nothing) As ClassObjektDefinition
        Dim ergebnis As ClassObjektDefinition = Nothing
        Dim objektID As String = ""
        getUnterObjektDefinition = Nothing
        Try

            ' With no object field, the fixed actIDUnterobjekt is resolved once and cached. With
            ' an object field, the ID is read from that column of the given record on every call
            ' and never cached, because it can differ per record. If no record is passed in that
            ' case, the result is Nothing.
            If actIDUnterobjekt = "" And actObjektFeld = "" Then Exit Function
            If actUnterObjektDefinition Is Nothing Then


                If actObjektFeld = "" Then
                    objektID = actIDUnterobjekt
                ElseIf Not record Is Nothing Then
                    objektID = nzStr(record.getValue(actObjektFeld))
                End If
                If objektID <> "" Then
                    ergebnis = actMasken.getObjektDefinition(objektID)
                End If

                If actObjektFeld = "" Then actUnterObjektDefinition = ergebnis
            Else
                ergebnis = actUnterObjektDefinition
            End If
            getUnterObjektDefinition = ergebnis


        Catch ex As Exception
            showError(ex)
        End Try
    End Function
    Public Function getAuswahlliste() As ClassAuswahlliste
        getAuswahlliste = Nothing
        Try

            ' If actMasken returns no list, nothing is cached and the next call tries again. For a
            ' Kodierung property, a list that is not coded shows a message but is still cached and
            ' returned.
            If actIDListe = "" Then Exit Function
            If actAuswahlliste Is Nothing Then
                actAuswahlliste = actMasken.getAuswahlliste(actIDListe)
                If actAuswahlliste Is Nothing Then Exit Function
                If actTyp = ModulObjTypConst.eigenschaftTyp.Kodierung And Not actAuswahlliste.actKodiert Then
                    aBMsgBox("Ungültige Code-Liste")
                End If
            End If
            getAuswahlliste = actAuswahlliste


        Catch ex As Exception
            showError(ex)
        End Try
    End Function
    Public Function isNeuRelation() As Boolean
        isNeuRelation = False
        Try

            ' A relation counts as new only if it is not an archive relation, its sub-object
            ' resolves, and the target is neither archived, hidden for the user, nor a document.
            ' getUnterObjektDefinition is called without a record here, so a relation whose target
            ' comes from an object field gives False.
            If actTyp <> ModulObjTypConst.eigenschaftTyp.Relation Or actRelationArchiv Then Exit Function
            Dim objDef As ClassObjektDefinition
            objDef = getUnterObjektDefinition()
            If objDef Is Nothing Then Exit Function
            isNeuRelation = (Not objDef.actArchiv And Not objDef.actUserHidden And Not objDef.isDokument)

        Catch ex As Exception
            showError(ex)
        End Try
    End Function
    Public Function getFullName() As String
        getFullName = actBezeichnung
        Try

            ' For currency properties, a space and the result of getWährung are appended to the
            ' name; other types return the name unchanged.
            If actDatentypUser = ModulDatentypen.dbFeldTyp.typWährung Then getFullName &= " " & getWährung()

        Catch ex As Exception
            showError(ex)
        End Try
    End Function
    Public Function isSummierbar() As Boolean
        isSummierbar = False
        Try

            ' Only Standard properties without the no-sum flag qualify, and then only for the
            ' integer, decimal and currency types.
            If actTyp <> ModulObjTypConst.eigenschaftTyp.Standard Then Exit Function
            If actNoSum Then Exit Function

            Select Case actDatentypUser
                Case ModulDatentypen.dbFeldTyp.typGanzeZahl, ModulDatentypen.dbFeldTyp.typDezimalzahl, ModulDatentypen.dbFeldTyp.typWährung
                    isSummierbar = True
            End Select

        Catch ex As Exception
            showError(ex)
        End Try
    End Function
    Public Function istSelektierbar() As Boolean
        istSelektierbar = False
        Try

            ' Standard, Objekt and Kodierung properties are selectable unless they are RTF memos.
            ' A memo with not_is_rtf_memo set remains selectable.
            istSelektierbar = (actTyp = ModulObjTypConst.eigenschaftTyp.Standard Or actTyp = ModulObjTypConst.eigenschaftTyp.Objekt Or actTyp = ModulObjTypConst.eigenschaftTyp.Kodierung) And (actDatentypUser <> ModulDatentypen.dbFeldTyp.typMemo Or Not actIsRtfMemo)

        Catch ex As Exception
            showError(ex)
        End Try
    End Function

    Public Function istEchteRelation() As Boolean
        istEchteRelation = False
        Try

            Dim objdef As ClassObjektDefinition = getUnterObjektDefinition()
            If objdef Is Nothing Then Exit Function
            ' The relation is genuine when its relation field equals the target definition's
            ' actVaterFeld, compared without regard to case. If both are empty, the result is also
            ' True.
            istEchteRelation = (actRelationNachFeld = objdef.actVaterFeld)

        Catch ex As Exception
            showError(ex)
        End Try
    End Function

End Class
