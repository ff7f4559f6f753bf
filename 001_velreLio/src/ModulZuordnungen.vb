' Backs the field-mapping editor of an import schema. It opens the mapping form and builds the
' seven column formats of a mapping row, keyed by the column constants of ModulImportSchema. It
' also builds the lists the user picks from: target objects through a SQL-style filter, target
' properties, and reference target values. getZielWert turns one source record into the value
' written to the target property, following the mapping's type and then the property's data type
' and length.
Option Compare Text
Imports System.Windows
Imports dalteVio
Imports elteTra

Public Module ModulZuordnungen
    Private actListeTyp As ClassListeSource

    Public Function showZuordnung(ByVal vaterFrm As Window, ByVal applikationUI As ClassApplikationUI,
                     ByVal importSchema As ClassImportSchema, ByVal nurAdressdaten As Boolean,
                     ByVal vorsatzRegAbschnitt As String) As ClassImportSchema
        Dim tempForm As FormularZuordnungen

        ' Nothing is returned only on an error; otherwise the result is whatever schema the form
        ' holds once openForm returns.
        showZuordnung = Nothing

        Try
            tempForm = New FormularZuordnungen(applikationUI, importSchema, nurAdressdaten, vorsatzRegAbschnitt)
            Call openForm(tempForm, vaterFrm)

            showZuordnung = tempForm.actImportSchema
        Catch ex As Exception
            showError(ex, 0)
        End Try
    End Function

    Public Function getFormatierungenZuordnung(ByVal applikationUI As ClassApplikationUI, ByVal nurIDZielObjekt As String) As Collection
        Dim tempFormatierung As ClassTextelementFormatierung
        Dim textStyle As ClassTextStyle
        Dim formatierungen As New Collection

        getFormatierungenZuordnung = Nothing

        Try
            ' One data-field text style is shared by all seven columns, so the columns differ only
            ' in binding, label, type and read-only state.
            textStyle = applikationUI.actStyleset.getTextStylex(ClassStyleSet.typTextStyles.styleDatenfeld)
            formatierungen = New Collection

            tempFormatierung =
                New ClassTextelementFormatierung(applikationUI, textStyle, dbFeldTyp.typText)
            With tempFormatierung
                .actGebundenAn = quellFeld
                .actBezeichnung = "Quell-Feld"
                .actSchreibschutz = True
            End With
            ' The bound field name serves as the collection key. A duplicate key would throw, and
            ' the function would return Nothing.
            formatierungen.Add(tempFormatierung, tempFormatierung.actGebundenAn)

            tempFormatierung =
                New ClassTextelementFormatierung(applikationUI, textStyle, dbFeldTyp.typText)
            With tempFormatierung
                .actGebundenAn = typFeld
                .actBezeichnung = "Typ"
                .actSchreibschutz = True
            End With
            formatierungen.Add(tempFormatierung, tempFormatierung.actGebundenAn)

            tempFormatierung =
                New ClassTextelementFormatierung(applikationUI, textStyle, dbFeldTyp.typText)
            With tempFormatierung
                .actGebundenAn = objektFeld
                .actBezeichnung = "Ziel-Objekt"
                .actTooltip = "In welches Objekt sollen die Quell-Daten importiert werden?"
                ' The target object column becomes a coded picklist over object definitions,
                ' filtered by the clause from getSelektionZielObjekte.
                .actAuswahllisteDef = New ClassAuswahllisteDef(ModulObjTypConst.IDObjektObjekte, "",
                                          getSelektionZielObjekte(applikationUI.actApplikation, nurIDZielObjekt),
                                          Nothing, "", ModulObjTypConst.eigenschaftTyp.Kodierung, Nothing)
            End With
            formatierungen.Add(tempFormatierung, tempFormatierung.actGebundenAn)

            tempFormatierung =
                New ClassTextelementFormatierung(applikationUI, textStyle, dbFeldTyp.typText)
            With tempFormatierung
                .actGebundenAn = eigenschaftFeld
                .actBezeichnung = "Ziel-Feld"
                .actTooltip = "In welches Feld sollen die Quell-Daten importiert werden?"
            End With
            formatierungen.Add(tempFormatierung, tempFormatierung.actGebundenAn)

            ' Yes/no type, so the match-field column holds a boolean.
            tempFormatierung =
                New ClassTextelementFormatierung(applikationUI, textStyle, dbFeldTyp.typJaNein)
            With tempFormatierung
                .actGebundenAn = abgleichFeld
                .actBezeichnung = "Abgleich-Feld"
                .actTooltip = "Soll beim Automatischen Abgleich nach diesem Feld abgeglichen werden?"
            End With
            formatierungen.Add(tempFormatierung, tempFormatierung.actGebundenAn)

            tempFormatierung =
                New ClassTextelementFormatierung(applikationUI, textStyle, dbFeldTyp.typText)
            With tempFormatierung
                .actGebundenAn = zielWertFeld
                .actBezeichnung = "Ziel-Wert"
            End With
            formatierungen.Add(tempFormatierung, tempFormatierung.actGebundenAn)

            tempFormatierung = New ClassTextelementFormatierung(applikationUI, textStyle, dbFeldTyp.typText)
            With tempFormatierung
                .actGebundenAn = infoFeld
                .actBezeichnung = "Info"
                .actSchreibschutz = True
            End With
            formatierungen.Add(tempFormatierung, tempFormatierung.actGebundenAn)

            getFormatierungenZuordnung = formatierungen
        Catch ex As Exception
            showError(ex, 0)
        End Try
    End Function

    ''' <summary>
    ''' Builds a filter clause for the target object list. The default "1=0" matches no rows and is
    ''' also what the caller gets when anything below throws.
    ''' </summary>
    Private Function getSelektionZielObjekte(ByVal applikation As ClassApplikation, ByVal nurIDZielObjekt As String) As String
        Dim selektion As String = ""
        Dim def As ClassObjektDefinition

        getSelektionZielObjekte = "1=0"

        Try
            ' Developers see every non-group object, and any other limit, including
            ' nurIDZielObjekt, is ignored.
            If applikation.actBenutzerIsEntwickler() Then
                selektion = "is_group=0"
            Else
                If nurIDZielObjekt <> "" Then
                    ' Single quotes are doubled for the literal; an ID O'Neil gives
                    ' system_ID='O''Neil'.
                    selektion = "system_ID='" & Replace(nurIDZielObjekt, "'", "''") & "'"
                Else
                    selektion = "is_group=0"

                    If Not applikation.existiertModul(actLizenzfeld) Then
                        ' Without the ImportExt module only the table of the communication-data
                        ' definition is offered. If that definition comes back as Nothing, reading
                        ' actTableName throws and "1=0" is returned.
                        def = applikation.getObjektDefinition(ModulObjTypConst.IDObjektKommunikationsdaten, True)
                        selektion = selektion & " AND table_name='" & def.actTableName & "'"
                    Else
                        ' Licensed users get non-internal, visible objects of the application
                        ' list, for example "is_group=0 AND internal_object=0 AND IDapplication IN
                        ' (...) AND userHidden=0" followed by the version condition.
                        selektion = selektion &
                            " AND internal_object=0 AND IDapplication IN (" & applikation.actApplListe() &
                            ") AND userHidden=0"
                    End If

                    selektion = selektion & " AND " & ModulDatenordnerServer.getVersionsSelektion()
                End If
            End If

            getSelektionZielObjekte = selektion
        Catch ex As Exception
            showError(ex, 0)
        End Try
    End Function

    ''' <summary>
    ''' Lists the properties a mapping may target, keyed by bound field name and labelled "label
    ''' (field)", for example "Name (name1)". A property must appear both among the definition's
    ''' defaults and among its form properties, and must not be excluded by the caller.
    ''' </summary>
    Public Function getAuswahllisteEigenschaften(ByVal def As ClassObjektDefinition,
                                                 ByVal zuordnungstyp As ClassFeldZuordnung.feldTyp,
                                                 ByVal nichtErlaubteEigenschaften As Collection) _
        As ClassListeSource
        Dim eigenschaft As ClassObjektEigenschaft
        Dim defaultEigenschaften As Collection
        Dim formularEigenschaften As Collection
        Dim auswahlListe As ClassListeSource
        Dim fügEin As Boolean

        getAuswahllisteEigenschaften = Nothing

        Try
            auswahlListe = New ClassListeSource(True)

            If Not def Is Nothing Then
                defaultEigenschaften = def.getDefaultEigenschaften
                formularEigenschaften = def.getFormularEigenschaften

                For Each eigenschaft In defaultEigenschaften
                    ' Collection.Contains tests keys, so nichtErlaubteEigenschaften must be keyed
                    ' by bound field name; a Nothing collection excludes nothing.
                    If nichtErlaubteEigenschaften Is Nothing OrElse Not nichtErlaubteEigenschaften.Contains _
                        (eigenschaft.actGebundenAn) Then
                        fügEin = False

                        If formularEigenschaften.Contains(eigenschaft.actGebundenAn) Then
                            ' Reference mappings may target coded properties only; every other
                            ' mapping type may target anything except relations.
                            If zuordnungstyp = ClassFeldZuordnung.feldTyp.verweis Then
                                fügEin = (eigenschaft.actTyp = ModulObjTypConst.eigenschaftTyp.Kodierung)
                            Else
                                fügEin = Not (eigenschaft.actTyp = ModulObjTypConst.eigenschaftTyp.Relation)
                            End If
                        End If

                        If fügEin Then _
                            auswahlListe.addEintrag(eigenschaft.actGebundenAn,
                                                    eigenschaft.actBezeichnung & " (" & eigenschaft.actGebundenAn &
                                                    ")")
                    End If
                Next
            End If

            ' A blank entry is always appended, even when def is Nothing, so the user can clear a
            ' choice.
            auswahlListe.addEintrag(New ClassListeEintrag("", ""))

            getAuswahllisteEigenschaften = auswahlListe
        Catch ex As Exception
            showError(ex, 0)
        End Try
    End Function

    ''' <summary>
    ''' Collects the distinct target definitions among the mappings that derive from basisDef, as
    ''' choices for a reference target value. A missing basisDef or an empty mapping collection
    ''' gives Nothing rather than an empty list.
    ''' </summary>
    Friend Function getAuswahllisteZielWertVerweis(ByVal basisDef As ClassObjektDefinition,
            ByVal zuordnungen As Collection) As ClassListeSource
        Dim liste As New ClassListeSource(True)
        Dim zuordnung As ClassFeldZuordnung
        Dim zielDef As ClassObjektDefinition

        getAuswahllisteZielWertVerweis = Nothing

        Try
            If basisDef Is Nothing Then Exit Function
            If zuordnungen Is Nothing OrElse zuordnungen.Count = 0 Then Exit Function

            For Each zuordnung In zuordnungen
                zielDef = zuordnung.actZielDefinition

                ' The findEintrag check keeps a definition targeted by several mappings from being
                ' listed more than once.
                If Not zielDef Is Nothing AndAlso zielDef.istAbleitung(basisDef) AndAlso
                        liste.findEintrag(zielDef.actIDObjekt, zielDef.actBezeichnung) Is Nothing Then _
                    liste.addEintrag(New ClassListeEintrag(zielDef.actBezeichnung, zielDef.actIDObjekt))
            Next

            getAuswahllisteZielWertVerweis = liste
        Catch ex As Exception
            showError(ex, 0)
        End Try
    End Function

    ''' <summary>
    ''' Coded picklists stay left-aligned whatever their data type. Currency and whole-number
    ''' columns align right, yes/no columns are centred, and every other type stays left.
    ''' </summary>
    Public Function getAusrichtung(ByVal formatierung As ClassTextelementFormatierung) As HorizontalAlignment
        getAusrichtung = HorizontalAlignment.Left

        Try
            If Not formatierung.actAuswahllisteDef Is Nothing AndAlso
                Not formatierung.actAuswahllisteDef.actAuswahlListe Is Nothing AndAlso
                formatierung.actAuswahllisteDef.actAuswahlListe.actKodiert Then Exit Function

            Select Case formatierung.actDatentyp
                Case dbFeldTyp.typWährung, dbFeldTyp.typGanzeZahl, dbFeldTyp.typWährung
                    getAusrichtung = HorizontalAlignment.Right
                Case dbFeldTyp.typJaNein
                    getAusrichtung = HorizontalAlignment.Center
            End Select
        Catch ex As Exception
            showError(ex, 0)
        End Try
    End Function

    Public Function getZielWert(ByVal record As ClassDbRecord, ByVal feldZuordnung As ClassFeldZuordnung) As Object
        Dim zielWert As Object = Nothing
        Dim eigenschaft As ClassObjektEigenschaft

        getZielWert = Nothing

        Try
            ' Formula mappings produce no value and return Nothing.
            If feldZuordnung.actTyp = ClassFeldZuordnung.feldTyp.formel Then Exit Function
            'momentan nicht möglich!

            Select Case feldZuordnung.actTyp
                ' Constant and reference mappings take their fixed target value and never read the
                ' source record.
                Case ClassFeldZuordnung.feldTyp.konstante, ClassFeldZuordnung.feldTyp.verweis
                    zielWert = feldZuordnung.actZielWert

                Case Else
                    zielWert = record.getValue(feldZuordnung.actFeld)

                    ' Source values pass through the mapping's coding table before conversion.
                    If feldZuordnung.hatKodierungen Then zielWert = feldZuordnung.getZielKodierung(zielWert)
            End Select

            eigenschaft = feldZuordnung.actZielEigenschaft

            ' Without a target property the value is returned unconverted.
            If Not eigenschaft Is Nothing Then
                ' When conversion fails or the result counts as null, the value is returned as
                ' konvertData left it, without trimming or truncation.
                If ModulDatentypen.konvertData(zielWert, eigenschaft.actDatentypUser, zielWert) AndAlso
                        Not ModulDatentypen.isNull(zielWert, eigenschaft.actDatentypUser) Then
                    Select Case eigenschaft.actDatentypUser
                        Case dbFeldTyp.typText
                            zielWert = Trim(nzStr(zielWert))
                        Case dbFeldTyp.typDatum, dbFeldTyp.typDatumUhrzeit
                            ' Dates that fail validation become Nothing rather than being written
                            ' as bad data.
                            If Not valueIsValidDate(zielWert) Then zielWert = Nothing
                        Case dbFeldTyp.typUhrzeit
                            'bei dbTime wird ein Dezimalwert übergeben (String, aber unterste Schicht)
                    End Select

                    ' The cut uses the database type and length, not the user type. A text column
                    ' of length 5 turns " Müller-Lüdenscheid " into "Müller-Lüdenscheid" by the
                    ' trim above, then into "Mülle".
                    If eigenschaft.actDatentypDb = dbFeldTyp.typText And eigenschaft.actFeldlänge > 0 Then _
                        zielWert = Left(nzStr(zielWert), eigenschaft.actFeldlänge)
                End If
            End If

            ' The value is returned only when no step threw; after an error the result stays
            ' Nothing.
            getZielWert = zielWert
        Catch ex As Exception
            showError(ex, 0)
        End Try
    End Function
End Module
