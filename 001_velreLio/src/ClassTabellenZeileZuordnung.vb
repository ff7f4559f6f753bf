' Shows and edits one field mapping as a row of a mapping table, with cell edits written back into
' that mapping. The create handler builds the row's cells: the source field column always, every
' other column only when the table enables it. Four cells are held in WithEvents fields so that
' their changedx handlers can store the new value with setValue, update dependent cells and then
' call raiseZeileChanged on the table. getFormatierungZielWert picks the target-value editor by
' mapping type. Text comparison mode makes every string comparison here case-insensitive,
' including the ID and bound-on checks.
Option Compare Text
Imports elteTra.ModulDialoge
Imports elteTra.ModulDatentypenSystem
Imports elteTra.ModulMeldung
Imports elteTra.ModulObjTypConst
Imports elteTra.ModulDatentypen
Imports System.Windows
Imports dalteVio.ModulBaumItem
Imports dalteVio.ModulBefehl
Imports dalteVio.ClassTextElementTextstyle
Imports elteTra
Imports dalteVio

Public Class ClassTabellenZeileZuordnung
    Inherits ClassTabellenZeile
    ''' <summary>
    ''' The mapping this row displays; every event handler and coding method reads and writes
    ''' through it.
    ''' </summary>
    Public actFeldzuordnung As ClassFeldZuordnung
    ''' <summary>
    ''' Each of these four cells stays Nothing while its column is hidden, which is why setFocus and
    ''' the handlers test them or check spalteAnzeigen first.
    ''' </summary>
    Private WithEvents actZelleZielObjekt As ClassTabellenZelle
    Private WithEvents actZelleZielEigenschaft As ClassTabellenZelle
    Private WithEvents actZelleAbgleichFeld As ClassTabellenZelle
    Private WithEvents actZelleZielWert As ClassTabellenZelle


    ''' <summary>
    ''' No cells are created here; they are built in the eventCreate handler, which reads
    ''' actFeldzuordnung.
    ''' </summary>
    Public Sub New(tabelle As ClassTabelleZuordnungen, feldZuordnung As ClassFeldZuordnung)
        MyBase.New(tabelle, "", False, True, "")
        Try

            actFeldzuordnung = feldZuordnung

        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    ''' <summary>
    ''' Adds cells left to right. spaltenNummer only counts shown columns, so if "type" is hidden,
    ''' IDDestObject goes into column 2 instead of 3.
    ''' </summary>
    Private Sub ClassTabellenZeileZuordnung_eventCreate() Handles MyBase.eventCreate
        Dim actTabellenzeile As ClassTabellenZeileZuordnung
        Dim tabelle As ClassTabelleZuordnungen
        Dim spaltenNummer As Integer = 1
        Dim neueZelle As ClassTabellenZelle
        Dim formatierung As ClassTextelementFormatierung
        Dim sourceWert As String = ""
        Dim sourceTyp As String = ""
        Try
            actTabellenzeile = Me
            tabelle = actTabellenzeile.actTabelle


            'sourceField:
            formatierung = tabelle.findFormatierung("sourceField")
            formatierung.actAusrichtung = getAusrichtung(formatierung)
            ' Only standard mappings show a source value; for other types the cell stays empty.
            ' Example: a source field "Name" with data type "Text" shows as "Name (Text)", and
            ' with an empty data type just "Name".
            If actFeldzuordnung.actTyp = ClassFeldZuordnung.feldTyp.standard Then
                sourceWert = nzStr(actFeldzuordnung.getValue(formatierung.actGebundenAn, True))
                sourceTyp = nzStr(actFeldzuordnung.getValue("sourceDatatype", True))
                If sourceTyp <> "" Then
                    sourceWert &= " (" & sourceTyp & ")"
                End If
            End If
            ' The source cell is not stored in a field, so its edits are not handled by this row.
            neueZelle = New ClassTabellenZelle(actTabellenzeile, spaltenNummer, formatierung, Nothing, sourceWert, "")
            actTabellenzeile.addZelle(neueZelle, Nothing, 1, Nothing)
            spaltenNummer += 1

            'type:
            If tabelle.spalteAnzeigen("type") = True Then
                formatierung = tabelle.findFormatierung("type")
                formatierung.actAusrichtung = getAusrichtung(formatierung)
                neueZelle = New ClassTabellenZelle(actTabellenzeile, spaltenNummer, formatierung, Nothing, actFeldzuordnung.getValue("type", True), "")
                actTabellenzeile.addZelle(neueZelle, Nothing, 1, Nothing)
                spaltenNummer += 1
            End If
            'IDDestObject
            Dim IDObjekt As String = nzStr( _
                                            actFeldzuordnung.getValue("IDDestObject", False _
                                           ))
            ' IDObjekt is read before this check because the destPropertyBoundOn pick list below
            ' filters on it even when the object column is hidden.
            If tabelle.spalteAnzeigen("IDDestObject") = True Then
                formatierung = tabelle.findFormatierung("IDDestObject")
                formatierung.actAusrichtung = getAusrichtung(formatierung)
                actZelleZielObjekt = New ClassTabellenZelle(actTabellenzeile, spaltenNummer, formatierung, Nothing, IDObjekt, "")
                actTabellenzeile.addZelle(actZelleZielObjekt, Nothing, 1, Nothing)
                spaltenNummer += 1
            End If
            'destPropertyBoundOn:
            If tabelle.spalteAnzeigen("destPropertyBoundOn") = True Then
                ' A separate formatting object is built from the table's one before this row's
                ' pick list and selection are set on it; sourceField, type and info use the
                ' table's object directly.
                formatierung = New ClassTextelementFormatierung(tabelle.findFormatierung("destPropertyBoundOn"))
                formatierung.actAusrichtung = getAusrichtung(formatierung)
                updateAuswahllisteZielEigenschaften(formatierung, IDObjekt)
                actZelleZielEigenschaft = New ClassTabellenZelle(actTabellenzeile, spaltenNummer, formatierung, Nothing, actFeldzuordnung.getValue("destPropertyBoundOn", True), "")
                actTabellenzeile.addZelle(actZelleZielEigenschaft, Nothing, 1, Nothing)
                spaltenNummer += 1
            End If
            'searchField:
            If tabelle.spalteAnzeigen("searchField") = True Then
                formatierung = New ClassTextelementFormatierung(tabelle.findFormatierung("searchField"))
                formatierung.actAusrichtung = getAusrichtung(formatierung)
                actZelleAbgleichFeld = New ClassTabellenZelle(actTabellenzeile, spaltenNummer, formatierung, Nothing, actFeldzuordnung.getValue("searchField", True), "")
                actTabellenzeile.addZelle(actZelleAbgleichFeld, Nothing, 1, Nothing)
                spaltenNummer += 1
            End If
            'destValue:
            If tabelle.spalteAnzeigen("destValue") = True Then
                ' The target-value formatting depends on the mapping type, so it comes from
                ' getFormatierungZielWert rather than straight from the table.
                formatierung = getFormatierungZielWert()
                formatierung.actAusrichtung = getAusrichtung(formatierung)
                actZelleZielWert = New ClassTabellenZelle(actTabellenzeile, spaltenNummer, formatierung, Nothing, actFeldzuordnung.getValue("destValue", True), "")
                actTabellenzeile.addZelle(actZelleZielWert, Nothing, 1, Nothing)
                spaltenNummer += 1
            End If
            'info 
            If tabelle.spalteAnzeigen("info") = True Then
                formatierung = tabelle.findFormatierung("info")
                formatierung.actAusrichtung = getAusrichtung(formatierung)
                ' info is the last column, so the column counter is not advanced after it.
                neueZelle = New ClassTabellenZelle(actTabellenzeile, spaltenNummer, formatierung, Nothing, actFeldzuordnung.getInfo(), "")
                actTabellenzeile.addZelle(neueZelle, Nothing, 1, Nothing)
            End If

        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    ''' <summary>
    ''' Scans columns 1 to the table's column count and returns the first cell whose formatting is
    ''' bound to gebundenAn, compared case-insensitively. Returns Nothing when that column is hidden
    ''' or no cell matches, which getValuex and kodierungBearbeiten test for.
    ''' </summary>
    Public Overloads Function getZelle(gebundenAn As String) As ClassTextelement
        Dim spalte As Integer
        Dim zelle As ClassTextelement
        Dim result As ClassTextelement = Nothing
        Try

            For spalte = 1 To actTabelle.actColumns.Count
                zelle = Me.getZelle(spalte)
                If Not zelle Is Nothing Then
                    If zelle.actFormatierung.actGebundenAn = gebundenAn Then
                        result = zelle
                        Exit For
                    End If
                End If
            Next
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Focuses the target-object cell if it is shown, otherwise the target-property cell; returns
    ''' False when neither column exists.
    ''' </summary>
    Public Function setFocus() As Boolean
        Dim result As Boolean = False
        Try

            If Not actZelleZielObjekt Is Nothing Then
                result = actZelleZielObjekt.Focus
            ElseIf Not actZelleZielEigenschaft Is Nothing Then
                result = actZelleZielEigenschaft.Focus
            End If
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Returns Nothing when no cell is bound to gebundenAn, for example when that column is hidden.
    ''' </summary>
    Public Overloads Function getValuex(gebundenAn As String) As Object
        Dim zelle As ClassTextelement
        Dim result As Object = Nothing
        Try
            zelle = getZelle(gebundenAn)
            If Not zelle Is Nothing Then
                result = zelle.getValueX
            End If

        Catch ex As Exception
            showError(ex, 0, "")
        End Try
        Return result
    End Function



    ''' <summary>
    ''' Chooses the target-value editor by mapping type. A konstante without a target property gets
    ''' a read-only editor built from the table's destValue formatting. A konstante with a property
    ''' gets a writable editor derived from the target definition and property. A verweis gets a
    ''' pick list built from the import mappings. standard and formel use the table's format: formel
    ''' gets the text-editor command and standard is read-only. For any other type the result is
    ''' Nothing.
    ''' </summary>
    Private Function getFormatierungZielWert() As ClassTextelementFormatierung
        Dim formatierung As ClassTextelementFormatierung = Nothing
        Dim tabelle As ClassTabelleZuordnungen
        Dim listeSource As ClassListeSource = Nothing

        Dim result As ClassTextelementFormatierung = Nothing

        Try
            tabelle = actTabelle
            Select Case actFeldzuordnung.actTyp
                Case ClassFeldZuordnung.feldTyp.konstante
                    If actFeldzuordnung.actZielEigenschaft Is Nothing Then
                        formatierung = tabelle.findFormatierung("destValue")
                        formatierung = New ClassTextelementFormatierung(formatierung)
                        formatierung.actSchreibschutz = True
                    Else
                        formatierung = New ClassTextelementFormatierung(tabelle.actApplikationUI, _
                                                                        actFeldzuordnung.actZielDefinition, _
                                                                        actFeldzuordnung.actZielEigenschaft)
                        ' The property-derived formatting is rebound to "destValue" so that
                        ' getZelle("destValue") still finds this cell after its formatting is
                        ' replaced.
                        formatierung.actGebundenAn = "destValue"
                        formatierung.actSchreibschutz = False
                        If Not formatierung.actAuswahllisteDef Is Nothing Then
                            listeSource = formatierung.actAuswahllisteDef.getListeSource(Nothing)
                            If Not listeSource Is Nothing Then
                                ' When the property's list source reports itself as a placeholder
                                ' list, the pick list is removed and the value is entered without
                                ' a list.
                                If listeSource.isPlatzhalterListe Then
                                    formatierung.actAuswahllisteDef = Nothing
                                End If
                            End If
                        End If
                    End If

                Case ClassFeldZuordnung.feldTyp.verweis
                    formatierung = getFormatierungZielWertVerweis(actFeldzuordnung.actZielEigenschaft, tabelle.actImportSchema.actZuordnungen)

                Case ClassFeldZuordnung.feldTyp.standard, ClassFeldZuordnung.feldTyp.formel
                    formatierung = tabelle.findFormatierung("destValue")
                    formatierung = New ClassTextelementFormatierung(formatierung)
                    If actFeldzuordnung.actTyp = ClassFeldZuordnung.feldTyp.formel Then
                        formatierung.actBefehl = getBefehl(tabelle.actApplikationUI.actApplikation, _
                                                           typBefehl.befehlTexteditor)
                    Else
                        formatierung.actSchreibschutz = True
                    End If

            End Select
            result = formatierung
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Builds a text-typed editor bound to "destValue". Its pick list comes from the target
    ''' property's sub-object definition (Nothing when there is no property) and the import schema's
    ''' mappings. No list is attached when getAuswahllisteZielWertVerweis returns Nothing.
    ''' </summary>
    Private Function getFormatierungZielWertVerweis(zielEigenschaft As ClassObjektEigenschaft, importZuordnungen As Collection) As ClassTextelementFormatierung
        Dim result As ClassTextelementFormatierung = Nothing
        Dim formatierung As ClassTextelementFormatierung
        Dim listeSource As ClassListeSource
        Dim zielDefinition As ClassObjektDefinition
        Try
            If zielEigenschaft Is Nothing Then
                zielDefinition = Nothing
            Else
                zielDefinition = zielEigenschaft.getUnterObjektDefinition(Nothing)
            End If

            formatierung = New ClassTextelementFormatierung(actTabelle.actApplikationUI, _
                                                                        getTextStyle(), dbFeldTyp.typText)

            formatierung.actGebundenAn = "destValue"
            listeSource = getAuswahllisteZielWertVerweis(zielDefinition, importZuordnungen)
            If Not listeSource Is Nothing Then
                formatierung.actAuswahllisteDef = New ClassAuswahllisteDef(listeSource)
            End If
            result = formatierung
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Runs when the target object cell changes. The ID comparison is case-insensitive, so a change
    ''' in letter case only does nothing. Otherwise the new ID is stored, the property pick list is
    ''' refiltered, the property cell is preset, the type text is refreshed and the table is
    ''' notified.
    ''' </summary>
    Private Sub actZelleZielObjekt_changedx() Handles actZelleZielObjekt.changedx
        Dim oldID As String
        Dim newID As String
        Dim tabelle As ClassTabelleZuordnungen
        Dim defZielEigenschaft As ClassObjektEigenschaft
        Dim newZielEigenschaftGebundenAn As String
        Dim zelle As ClassTextelement


        Try

            oldID = actFeldzuordnung.getIDObjekt()
            newID = nzStr(actZelleZielObjekt.getValueX())
            If newID = oldID Then
                Exit Sub
            End If
            tabelle = actTabelle
            ' Clearing the object while a target property is set asks for confirmation. On No, the
            ' cell is reset to the current definition's ID and nothing is stored.
            If newID = "" And Not actFeldzuordnung.actZielEigenschaft Is Nothing Then
                If aBMsgBoxX("Soll die Zuordnung inklusive Kodierungen gelöscht werden?",
                    MessageBoxButton.YesNo, MessageBoxResult.Yes, "", "", "", "", False, MessageBoxImage.None, False) = MessageBoxResult.No Then
                    If Not actFeldzuordnung.actZielDefinition Is Nothing Then
                        actZelleZielObjekt.setValueX(actFeldzuordnung.actZielDefinition.actIDObjekt)
                    End If
                    Exit Sub
                End If
            End If
            actFeldzuordnung.setValue(tabelle.actApplikationUI.actApplikation, "IDDestObject", newID)
            If Not actZelleZielEigenschaft Is Nothing Then
                updateAuswahllisteZielEigenschaften(actZelleZielEigenschaft.actFormatierung, newID)
            End If
            newZielEigenschaftGebundenAn = ""
            If newID <> "" Then
                ' Presets the target property: the new object's definition is asked for the
                ' placeholder property matching this mapping's source field, and that property's
                ' bound-on name goes into the property cell. The cell is emptied when the ID is
                ' empty or no placeholder is found.
                defZielEigenschaft = tabelle.actApplikationUI.actApplikation.getObjektDefinition(newID, True).findEigenschaftPlatzhalter(actFeldzuordnung.actFeld)
                If Not defZielEigenschaft Is Nothing Then
                    newZielEigenschaftGebundenAn = defZielEigenschaft.actGebundenAn
                End If

            End If
            zelle = actZelleZielEigenschaft
            If Not zelle Is Nothing Then
                zelle.setValueX(newZielEigenschaftGebundenAn)
            End If
            ' Only standard mappings refresh the type text here, because their type text depends
            ' on the target.
            If actFeldzuordnung.actTyp = ClassFeldZuordnung.feldTyp.standard AndAlso tabelle.spalteAnzeigen("type") = True Then
                getZelle("type").setValueX(actFeldzuordnung.getTextTyp)
            End If
            tabelle.raiseZeileChanged()

        Catch ex As Exception
            showError(ex, 0, "")
        End Try

    End Sub

    ''' <summary>
    ''' Sets the property pick list's filter for the given object ID. An empty ID gives "1=0", a
    ''' condition no row meets, so the list is empty. An unknown ID leaves the selection empty and
    ''' the sub-object definition Nothing.
    ''' </summary>
    Private Sub updateAuswahllisteZielEigenschaften(formatierung As ClassTextelementFormatierung, IDObjekt As String)
        Dim defZielobjekt As ClassObjektDefinition = Nothing
        Dim tabelle As ClassTabelleZuordnungen
        Dim selektion As String = ""
        Try

            If IDObjekt = "" Then
                selektion = "1=0"
            Else
                tabelle = actTabelle
                defZielobjekt = tabelle.actApplikationUI.actApplikation.getObjektDefinition(IDObjekt, True)
                If Not defZielobjekt Is Nothing Then
                    ' Keeps properties that are not hidden, excludes the listed type codes, and
                    ' allows only properties with no application or one in the current application
                    ' list or '4'. The table's disallowed properties are then added with AND.
                    selektion = "NOT type IN (4,8) AND hidden=0 AND " & _
                        "(IDApplication IS NULL OR IDApplication " & _
                        "IN (" & tabelle.actApplikationUI.actApplikation.actApplListe & _
                        ",'4'))"
                    If Not tabelle.actNichtErlaubteEigenschaften Is Nothing Then
                        selektion = appendBedingung(selektion, _
                                                    getFilterNichtErlaubteEigenschaften(tabelle.actNichtErlaubteEigenschaften), "AND")

                    End If

                End If

            End If
            ' The list definition is created only on the first call. Later calls, such as from the
            ' object-change handler, only replace its sub-object definition and selection, so the
            ' same list object stays attached to the cell.
            If formatierung.actAuswahllisteDef Is Nothing Then
                formatierung.actAuswahllisteDef = New ClassAuswahllisteDef(ModulObjTypConst.IDObjektEigenschaften, "", selektion, defZielobjekt, _
                                                                           "bound_on", eigenschaftTyp.Objekt, Nothing)
            End If
            formatierung.actAuswahllisteDef.actUnterobjektdefinition = defZielobjekt
            formatierung.actAuswahllisteDef.actSelektion = selektion

        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    ''' <summary>
    ''' Quotes each disallowed bound-on name and doubles any apostrophe inside it. For example, name
    ''' and o'brien give NOT bound_on IN ('name','o''brien').
    ''' </summary>
    Private Function getFilterNichtErlaubteEigenschaften(nichtErlaubteEigenschaften As Collection) As String
        Dim result As String
        Dim liste As String = ""
        Dim eigenschaft As String
        Try
            result = ""
            For Each eigenschaft In nichtErlaubteEigenschaften
                If liste <> "" Then
                    liste &= ","
                End If
                liste &= "'" & Replace(eigenschaft, "'", "''") & "'"
            Next
            result = "NOT bound_on IN (" & liste & ")"
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
        Return result
    End Function


    ''' <summary>
    ''' Runs when the target property cell changes. Confirmation is asked only when the property is
    ''' cleared and the mapping has codings; on No, the old bound-on name is restored and nothing is
    ''' stored. After storing, the dependent cells (value, info, search flag, type) are brought in
    ''' line and any codings are reset.
    ''' </summary>
    Private Sub actZelleZielEigenschaft_changedx() Handles actZelleZielEigenschaft.changedx
        Dim oldGebundenAn As String
        Dim newGebundenAn As String
        Dim tabelle As ClassTabelleZuordnungen

        Try

            oldGebundenAn = actFeldzuordnung.getGebundenAn
            newGebundenAn = nzStr(actZelleZielEigenschaft.getValueX())
            If newGebundenAn = oldGebundenAn Then
                Exit Sub
            End If
            tabelle = actTabelle
            If newGebundenAn = "" And actFeldzuordnung.hatKodierungen() = True Then
                If aBMsgBoxX("Soll die Zuordnung inklusive Kodierungen gelöscht werden?",
                    MessageBoxButton.YesNo, MessageBoxResult.Yes, "", "", "", "", False, MessageBoxImage.None, False) = MessageBoxResult.No Then
                    If Not actFeldzuordnung.actZielEigenschaft Is Nothing Then
                        actZelleZielEigenschaft.setValueX(actFeldzuordnung.actZielEigenschaft.actGebundenAn)
                    End If
                    Exit Sub
                End If
            End If
            actFeldzuordnung.setValue(tabelle.actApplikationUI.actApplikation, "destPropertyBoundOn", newGebundenAn)
            If tabelle.spalteAnzeigen("destValue") = True Then
                ' Without a target property, a standard mapping's value is emptied and made
                ' read-only. konstante and verweis values are left as they are.
                If actFeldzuordnung.actZielEigenschaft Is Nothing Then
                    If actFeldzuordnung.actTyp = ClassFeldZuordnung.feldTyp.standard Then
                        actZelleZielWert.setValueX(Nothing)
                        actZelleZielWert.actFormatierung.actSchreibschutz = True
                    End If
                Else
                    Select Case actFeldzuordnung.actTyp
                        Case ClassFeldZuordnung.feldTyp.konstante, ClassFeldZuordnung.feldTyp.verweis
                            ' For konstante and verweis, the editor depends on the property, so
                            ' the formatting is replaced first and the cell is then reinitialised
                            ' and emptied. Afterwards the value is read-only only for standard
                            ' mappings.
                            actZelleZielWert.actFormatierung = getFormatierungZielWert()
                            actZelleZielWert.initContent(Nothing)
                            actZelleZielWert.setValueX(Nothing)
                    End Select
                    actZelleZielWert.actFormatierung.actSchreibschutz = (actFeldzuordnung.actTyp = ClassFeldZuordnung.feldTyp.standard)
                End If
            End If
            If tabelle.spalteAnzeigen("info") = True Then
                getZelle("info").setValueX(actFeldzuordnung.getInfo())
            End If
            ' Codings belong to the previous target property, so they are reset (passing False)
            ' whenever the property changes.
            If actFeldzuordnung.hatKodierungen() Then
                actFeldzuordnung.resetKodierungen(False)
            End If
            If tabelle.spalteAnzeigen("searchField") Then
                ' The search flag is True only when a property exists and its actAbgleichFeld is
                ' set; AndAlso skips reading the property when it is Nothing.
                getZelle("searchField").setValueX(Not actFeldzuordnung.actZielEigenschaft Is Nothing AndAlso actFeldzuordnung.actZielEigenschaft.actAbgleichFeld)
            End If
            If tabelle.spalteAnzeigen("type") Then
                getZelle("type").setValueX(actFeldzuordnung.getTextTyp())
            End If
            tabelle.raiseZeileChanged()

        Catch ex As Exception
            showError(ex, 0, "")
        End Try

    End Sub

    ''' <summary>
    ''' Stores the search-field value without comparing it to the old one, so every changedx
    ''' notifies the table.
    ''' </summary>
    Private Sub actZelleAbgleichFeld_changedx() Handles actZelleAbgleichFeld.changedx
        Dim tabelle As ClassTabelleZuordnungen
        Try


            tabelle = actTabelle
            actFeldzuordnung.setValue(tabelle.actApplikationUI.actApplikation,
                                       "searchField", actZelleAbgleichFeld.getValueX)
            tabelle.raiseZeileChanged()
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    ''' <summary>
    ''' Stores the target value as the cell returns it and notifies the table on every change.
    ''' </summary>
    Private Sub actZelleZielWert_changedx() Handles actZelleZielWert.changedx
        Dim tabelle As ClassTabelleZuordnungen
        Try


            tabelle = actTabelle
            actFeldzuordnung.setValue(tabelle.actApplikationUI.actApplikation, "destValue", actZelleZielWert.getValueX)
            tabelle.raiseZeileChanged()
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub
    ''' <summary>
    ''' Does nothing when the mapping has no codings. Otherwise it resets them (passing True),
    ''' refreshes the type text, and writes a warning into the info cell when the target property is
    ''' object-typed. Finally the table's columns are reinitialised.
    ''' </summary>
    Public Sub kodierungLöschen()
        Try


            If actFeldzuordnung.hatKodierungen() = False Then
                Exit Sub
            End If
            actFeldzuordnung.resetKodierungen(True)
            getZelle("type").setValueX(actFeldzuordnung.getTextTyp())
            If actFeldzuordnung.actZielEigenschaft.actTyp = eigenschaftTyp.Objekt Or
                actFeldzuordnung.actZielEigenschaft.actTyp = eigenschaftTyp.Objekt Then
                getZelle("info").setValueX("ACHTUNG! Evtl. Kodierung anlegen!")
            End If
            actTabelle.initSpalten(False)
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    ''' <summary>
    ''' Codings are initialised before the dialog opens so that the form edits them through this
    ''' mapping. changed is only ever set to True, so the caller must start it as False.
    ''' </summary>
    Public Sub kodierungBearbeiten(vaterFrm As Window, ByRef changed As Boolean, vorsatzRegAbschnitt As String)
        Dim formular As FormularKodierungen
        Dim zelle As ClassTextelement
        Try
            actFeldzuordnung.initKodierungen()
            formular = New FormularKodierungen(actTabelle.actApplikationUI, actFeldzuordnung, vorsatzRegAbschnitt)
            ' Only a True result from openForm refreshes the type text and clears the info text.
            ' The table's columns are reinitialised in either case.
            If openForm(formular, vaterFrm, True) = True Then
                changed = True
                zelle = getZelle("type")
                If Not zelle Is Nothing Then
                    zelle.setValueX(actFeldzuordnung.getTextTyp())
                End If
                zelle = getZelle("info")
                If Not zelle Is Nothing Then
                    zelle.setValueX("")
                End If
            End If
            actTabelle.initSpalten(False)
        Catch ex As Exception
            showError(ex, 0, "")
        End Try

    End Sub
End Class
