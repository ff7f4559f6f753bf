' Builds and edits one table row of a query form for a single property. When the row is created it
' lays out cells for display, the selection kind with its from and to values, an alternative
' heading, and a replacement value and formula, all seeded from the row's condition. Changing the
' selection kind rebuilds the from cell as a plain field, a formula field or a value-list editor,
' and enables or disables the from and to cells. For object properties, a button in the label
' opens a sub-form as a further page of the same list. savex writes the cells back and creates,
' updates or removes the condition in the form's selection.
Option Compare Text

Imports elteTra

Public Class ClassAbfrageZeile
    Inherits ClassTabellenZeile

    'Zugeordnete Objekte
    Public actAbfrageFormular As ClassAbfrageFormular
    ''' <summary>
    ''' Nothing when the property has no stored condition. savex creates the condition once any cell
    ''' carries content, and sets it back to Nothing when everything is cleared.
    ''' </summary>
    Public actBedingung As dalteVio.ClassBedingung
    Public actDef As elteTra.ClassObjektDefinition
    Public actEigenschaft As elteTra.ClassObjektEigenschaft
    ''' <summary>
    ''' Sub-form for an object property. The first button click creates it, and later clicks reuse
    ''' it.
    ''' </summary>
    Public actUnterFormular As ClassAbfrageFormular = Nothing
    Public actAnzeige As ClassTabellenZelle
    Public WithEvents actArt As ClassTabellenZelle

    'Zähler zum Bestimmen des Zelleninhalts von "Von" und "Bis"
    Public Enum vonTyp
        vonStandard = 1
        vonCollection = 2
        vonFormel = 3
    End Enum
    Private actSpaltenNrVon As Integer

    ''' <summary>
    ''' Records the layout currently built into actVon. updateVonTextelement compares against this
    ''' and rebuilds the cell only when the required layout differs.
    ''' </summary>
    Private actVonTyp As vonTyp = vonTyp.vonStandard

    Public WithEvents actVon As ClassTabellenZelle
    ''' <summary>
    ''' Value-list editor used as the content of actVon for list-based selection kinds. It is
    ''' created at most once per row and kept when the kind switches away and back, so savex reads
    ''' the list from here rather than from actVon.
    ''' </summary>
    Public actVonCollectionx As ClassDataCollectionCtl
    Public WithEvents actBis As ClassTabellenZelle

    Public actÜberschrift As ClassTabellenZelle
    Public actErsetzenWert As ClassTabellenZelle
    Public actErsetzenFormel As ClassTabellenZelle
    Public WithEvents actObjektBtn As System.Windows.Controls.Button


    Public Sub New(ByVal formular As ClassAbfrageFormular, ByVal def As elteTra.ClassObjektDefinition, ByVal eigenschaft As elteTra.ClassObjektEigenschaft, ByVal bedingung As dalteVio.ClassBedingung)
        MyBase.New(formular.actTabelle, eigenschaft.getFullName, False, True, "")


        actAbfrageFormular = formular
        actBedingung = bedingung
        actDef = def
        actEigenschaft = eigenschaft
    End Sub

    ''' <summary>
    ''' Builds the row's cells from left to right, with spaltennummer holding the next column. For
    ''' example, with both display and selection shown: display is column 1, kind 2, from 3, to 4,
    ''' heading 5, replacement value 6 and formula 7.
    ''' </summary>
    Private Sub ClassAbfrageZeile_eventCreate() Handles Me.eventCreate
        Dim selektionsDef As dalteVio.ClassListeSource
        Dim formatierung As ClassTextelementFormatierung
        Dim zelle As ClassTabellenZelle
        Dim zeilenText As String
        Dim spaltennummer As Integer
        Dim appUI As ClassApplikationUI
        Dim style As ClassStyleSet
        Dim textStyle As ClassTextStyle
        Dim bedingung As dalteVio.ClassBedingung

        spaltennummer = 1
        Try
            appUI = actAbfrageFormular.actTabelle.actApplikationUI
            style = appUI.actStyleset

            If actBedingung IsNot Nothing Then
                bedingung = actBedingung
            Else
                ' Without a stored condition, a fresh one bound to the property only supplies
                ' default cell values. It is not kept in actBedingung, so nothing is added to the
                ' selection until savex decides so.
                bedingung = New dalteVio.ClassBedingung(actEigenschaft.actGebundenAn)
            End If

            'Text
            textStyle = style.getTextStylex(ClassStyleSet.typTextStyles.styleBezeichnungHervorgehoben)

            ' Object properties get a button inside the label that opens a sub-form. Relation
            ' forms are the exception and show plain label text even for object properties.
            If actEigenschaft.actTyp = elteTra.ModulObjTypConst.eigenschaftTyp.Objekt And Not actAbfrageFormular.actTyp = ModulAbfrageFormular.AbfrageTyp.Relation Then
                Dim Button As New System.Windows.Controls.Button
                Button.Padding = New System.Windows.Thickness(0)
                Button.VerticalContentAlignment = Windows.VerticalAlignment.Center
                Button.Background = Windows.Media.Brushes.Transparent
                setTextFormat(Button, Windows.HorizontalAlignment.Left, textStyle, Nothing)

                'Wenn auch für den Niocht-Auswahlbutton Unterselektion anzeigen?
                actLabel.HorizontalContentAlignment = Windows.HorizontalAlignment.Stretch

                Me.actObjektBtn = Button
                ' Must run after actObjektBtn is assigned, because updateInfo writes the button's
                ' caption and colour.
                updateInfo()
                actLabel.Content = Button


            Else
                setTextFormat(actLabel, Windows.HorizontalAlignment.Left, textStyle, Nothing)
            End If
            textStyle = getTextStyle()
            actLabel.Background = textStyle.actBackgroundBrush

            If actAbfrageFormular.checkAnzeige Then
                actAnzeige = New ClassTabellenZelle(Me, spaltennummer, actAbfrageFormular.actFormatierungBoolean, Nothing, bedingung.actAnzeigen, "")
                addZelle(actAnzeige, Nothing, 1, Nothing)
                spaltennummer = spaltennummer + 1
            End If

            textStyle = style.getTextStylex(ClassStyleSet.typTextStyles.styleDatenfeld)

            If actAbfrageFormular.checkSelektion Then
                If Not actEigenschaft.istSelektierbar Then
                    zeilenText = "Nicht selektierbar"
                    zelle = New ClassTabellenZelle(Me, spaltennummer, actAbfrageFormular.actFormatierungTextReadonly, Nothing, zeilenText, "")
                    addZelle(zelle, Nothing, 1, Nothing)
                    ' The single placeholder cell advances the counter by three, so that later
                    ' columns line up with rows that have kind, from and to cells.
                    spaltennummer = spaltennummer + 3

                Else

                    ' The offered selection kinds depend on the property: yes/no fields, object
                    ' properties and text fields each get their own list, and every other type
                    ' gets the standard list.
                    If actEigenschaft.actDatentypUser = elteTra.ModulDatentypen.dbFeldTyp.typJaNein Then
                        selektionsDef = ModulAbfrageFormular.getBoolSelektionsArten
                    ElseIf actEigenschaft.actTyp = elteTra.ModulObjTypConst.eigenschaftTyp.Objekt Or actEigenschaft.actTyp = elteTra.ModulObjTypConst.eigenschaftTyp.Objekt Then
                        selektionsDef = ModulAbfrageFormular.getObjCodeSelektionsArten
                    ElseIf actEigenschaft.actDatentypUser = elteTra.ModulDatentypen.dbFeldTyp.typText Then
                        selektionsDef = ModulAbfrageFormular.getTextSelektionsArten
                    Else
                        selektionsDef = ModulAbfrageFormular.getStandardSelektionsArten
                    End If

                    'Selektionsart
                    formatierung = New ClassTextelementFormatierung(actTabelle.actApplikationUI, textStyle, elteTra.ModulDatentypen.dbFeldTyp.typGanzeZahl)
                    formatierung.actAuswahllisteDef = New dalteVio.ClassAuswahllisteDef(selektionsDef)
                    formatierung.actHideLeereFelder = False
                    ' The kind cell is an integer field backed by a selection list. Its value is
                    ' the selection kind enum, which enableVonBis, updateVonTextelement and savex
                    ' read back with CType.
                    actArt = New ClassTabellenZelle(Me, spaltennummer, formatierung, Nothing, bedingung.actArt, "")
                    addZelle(actArt, Nothing, 1, Nothing)
                    spaltennummer = spaltennummer + 1

                    'Von
                    actSpaltenNrVon = spaltennummer
                    formatierung = New ClassTextelementFormatierung(actTabelle.actApplikationUI, textStyle, elteTra.ModulDatentypen.dbFeldTyp.typText)
                    actVon = New ClassTabellenZelle(Me, spaltennummer, formatierung, Nothing, Nothing, "")
                    addZelle(actVon, Nothing, 1, Nothing)
                    spaltennummer = spaltennummer + 1

                    'die Formatierung in Abhängigkeit vom Wert anpassen
                    actVonTyp = Nothing
                    updateVonTextelement(True)

                    'Bis
                    If Not actEigenschaft.actDatentypUser = elteTra.ModulDatentypen.dbFeldTyp.typJaNein Then
                        formatierung = New ClassTextelementFormatierung(actTabelle.actApplikationUI, actDef, actEigenschaft)
                        formatierung.actSchreibschutz = False
                        actBis = New ClassTabellenZelle(Me, spaltennummer, formatierung, Nothing, bedingung.actBis, "")
                        addZelle(actBis, Nothing, 1, Nothing)
                    End If
                    ' Needs actArt and actVon to be in place. That is why it is called only in
                    ' this branch, where both have just been created.
                    enableVonBis()
                    spaltennummer = spaltennummer + 1
                End If
            End If

            'Bezeichnung
            If actAbfrageFormular.checkAnzeige Then
                actÜberschrift = New ClassTabellenZelle(Me, spaltennummer, actAbfrageFormular.actFormatierungText, Nothing, bedingung.actAlternativeBezeichnung, "")
                addZelle(actÜberschrift, Nothing, 1, Nothing)
                spaltennummer = spaltennummer + 1
            End If

            'Ersetzung
            If actAbfrageFormular.checkErsetzung(appUI, actDef, actEigenschaft) Then
                'Ersetzungswert
                formatierung = New ClassTextelementFormatierung(actTabelle.actApplikationUI, actDef, actEigenschaft)
                formatierung.actBezeichnung = "ersetzen durch"
                formatierung.actSchreibschutz = False
                actErsetzenWert = New ClassTabellenZelle(Me, spaltennummer, formatierung, Nothing, bedingung.actErsetzenWert, "")
                addZelle(actErsetzenWert, Nothing, 1, Nothing)
                spaltennummer = spaltennummer + 1

                'Formel
                textStyle = style.getTextStylex(ClassStyleSet.typTextStyles.styleDatenfeld)
                formatierung = New ClassTextelementFormatierung(actTabelle.actApplikationUI, textStyle, elteTra.ModulDatentypen.dbFeldTyp.typText)
                formatierung.actBezeichnung = "Ersetzungs-Formel"
                ' The formula cell is linked to the text-editor command, so longer formulas can be
                ' edited in a separate editor.
                formatierung.actBefehl = dalteVio.ModulBefehl.getBefehl(appUI.actApplikation, elteTra.ModulObjTypConst.typBefehl.befehlTexteditor)
                actErsetzenFormel = New ClassTabellenZelle(Me, spaltennummer, formatierung, Nothing, bedingung.actErsetzenFormel, "")
                addZelle(actErsetzenFormel, Nothing, 1, Nothing)
                spaltennummer = spaltennummer + 1
            End If


        Catch excp As Exception
            showError(excp, 0, "")
        End Try
    End Sub
    Public Sub updateInfo()
        Try
            Dim text As String
            Dim textStyle As Windows.Media.Brush
            text = actEigenschaft.getFullName

            ' An active sub-selection is marked by a trailing " ..." and dark red text, so the
            ' user can see that the object property is filtered further. Without one, the
            ' highlighted label style's font brush is used.
            If actBedingung IsNot Nothing AndAlso actBedingung.actUnterselektion IsNot Nothing AndAlso actBedingung.actUnterselektion.istAktiv Then
                text = text & " ..."
                textStyle = Windows.Media.Brushes.DarkRed
            Else
                textStyle = actTabelle.actApplikationUI.actStyleset.getTextStylex(ClassStyleSet.typTextStyles.styleBezeichnungHervorgehoben).actSchriftBrush
            End If

            actObjektBtn.Content = text
            actObjektBtn.Foreground = textStyle
        Catch excp As Exception
            showError(excp, 0, "")
        End Try
    End Sub

    Private Sub actObjektBtn_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles actObjektBtn.Click
        Dim objektDef As elteTra.ClassObjektDefinition
        Dim selektion As dalteVio.ClassBedingungen
        Dim neuerTyp As ModulAbfrageFormular.AbfrageTyp

        Try

            ' The current form must save first. A failed save leaves the user on this page and
            ' creates no sub-form.
            If Not actAbfrageFormular.save Then Exit Sub
            If actUnterFormular Is Nothing Then

                'Welchen Typ bekommt die neue Seite?
                Select Case actAbfrageFormular.actTyp
                    Case ModulAbfrageFormular.AbfrageTyp.Main
                        neuerTyp = ModulAbfrageFormular.AbfrageTyp.Objekt
                    Case ModulAbfrageFormular.AbfrageTyp.Objekt, ModulAbfrageFormular.AbfrageTyp.UnterObjekt
                        neuerTyp = ModulAbfrageFormular.AbfrageTyp.UnterObjekt
                    Case Else
                        Exit Sub
                End Select


                selektion = If(actBedingung Is Nothing, Nothing, actBedingung.actUnterselektion)
                ' An existing sub-selection is reused. Otherwise a new condition list is created
                ' for actBedingung, which may still be Nothing at this point.
                If selektion Is Nothing Then selektion = New dalteVio.ClassBedingungen(actBedingung)
                objektDef = actEigenschaft.getUnterObjektDefinition(Nothing)
                actUnterFormular = New ClassAbfrageFormular(actTabelle.actApplikationUI, Me, actAbfrageFormular.actAbfrageListe, actAbfrageFormular.actAlleFelder, objektDef, selektion, actAbfrageFormular.actIstErsetzung, neuerTyp)

            End If
            ' Runs on every click, so a sub-form created earlier is added to the page list again.
            actAbfrageFormular.actAbfrageListe.addPage(actUnterFormular)
        Catch excp As Exception
            showError(excp, 0, "")
        End Try
    End Sub
    Private Sub actArtZelle_changed() Handles actArt.changedx
        Try
            ' Change handling is passed to the form's dispatcher, so that the cell rebuild runs on
            ' the form's UI thread.
            actAbfrageFormular.Dispatcher.Invoke(New Action(AddressOf Me.handleArtChanged))
        Catch excp As Exception
            showError(excp, 0, "")
        End Try
    End Sub
    Private Sub handleArtChanged()
        Try
            ' Order matters: the from cell is rebuilt first, then the enabled states are set for
            ' the new kind, and only then is the form told about the change.
            updateVonTextelement(False)
            enableVonBis()
            actAbfrageFormular.raiseArtChanged()
        Catch excp As Exception
            showError(excp, 0, "")
        End Try
    End Sub
    Private Sub enableVonBis()
        Try
            Dim selektionsArt As dalteVio.ClassBedingung.selektionsArt
            selektionsArt = CType(actArt.getValueX, dalteVio.ClassBedingung.selektionsArt)
            ' Only a range enables the to cell. Yes and no need no value, so the from cell is
            ' disabled for those two kinds and enabled for every other kind.
            If actBis IsNot Nothing Then actBis.IsEnabled = (selektionsArt = dalteVio.ClassBedingung.selektionsArt.bereich)
            If actVon IsNot Nothing Then actVon.IsEnabled = Not (selektionsArt = dalteVio.ClassBedingung.selektionsArt.ja Or selektionsArt = dalteVio.ClassBedingung.selektionsArt.nein)
        Catch excp As Exception
            showError(excp, 0, "")
        End Try
    End Sub
    Private Sub updateVonTextelement(ByVal vonWertÜbernehmen As Boolean)

        Dim selektionsart As dalteVio.ClassBedingung.selektionsArt
        Dim collection As Microsoft.VisualBasic.Collection
        Dim wert As Object
        Dim wertTyp As vonTyp
        Dim formatierung As ClassTextelementFormatierung
        Dim appUI As ClassApplikationUI
        Dim textStyle As ClassTextStyle
        Dim hoehe As Double


        Try

            'Prüfen, ob von aktualisiert werden muss
            appUI = actAbfrageFormular.actTabelle.actApplikationUI

            selektionsart = CType(actArt.getValueX, dalteVio.ClassBedingung.selektionsArt)

            'Den Typ des vonValue ermitteln
            If dalteVio.ModulSelektion.vonIstCollection(selektionsart) Then
                wertTyp = vonTyp.vonCollection
            ElseIf selektionsart = dalteVio.ClassBedingung.selektionsArt.formel Then
                wertTyp = vonTyp.vonFormel
            Else
                wertTyp = vonTyp.vonStandard
            End If

            ' Leaving early keeps the current content when only the kind changed but the layout
            ' stays the same, for example when switching between two standard kinds.
            If wertTyp = actVonTyp Then Exit Sub
            actVonTyp = wertTyp

            textStyle = appUI.actStyleset.getTextStylex(ClassStyleSet.typTextStyles.styleDatenfeld)

            'Wert übernehmen, wenn nicht anders gewünscht oder Typen bereits seit Beginn gleich
            If actBedingung Is Nothing Or Not vonWertÜbernehmen Then
                If actEigenschaft.actDatentypUser = elteTra.ModulDatentypen.dbFeldTyp.typJaNein Then
                    wert = False
                Else
                    wert = Nothing
                End If
            Else
                wert = actBedingung.actVon
            End If

            If wertTyp = vonTyp.vonCollection Then
                'Collection
                If actVonCollectionx Is Nothing Then
                    If wert Is Nothing Then
                        collection = New Microsoft.VisualBasic.Collection
                    Else
                        collection = CType(wert, Microsoft.VisualBasic.Collection)
                    End If
                    formatierung = New ClassTextelementFormatierung(appUI, actDef, actEigenschaft)
                    formatierung.actSchreibschutz = False
                    actVonCollectionx = New ClassDataCollectionCtl(appUI, collection, formatierung)
                    actVonCollectionx.Background = Windows.Media.Brushes.Transparent

                End If

                formatierung = New ClassTextelementFormatierung(appUI, textStyle, elteTra.ModulDatentypen.dbFeldTyp.typText)
                formatierung.actBezeichnung = "Werteliste"
                actVon.actFormatierung = formatierung
                actVon.actDatenUser = wert
                actVon.HorizontalContentAlignment = Windows.HorizontalAlignment.Stretch
                actVon.VerticalContentAlignment = Windows.VerticalAlignment.Stretch
                actVon.initContent(actVonCollectionx)
                ' The list editor gets three standard row heights; the other layouts use one.
                hoehe = appUI.actStyleset.actHöhe * 3

            ElseIf wertTyp = vonTyp.vonFormel Then
                formatierung = New ClassTextelementFormatierung(appUI, textStyle, elteTra.ModulDatentypen.dbFeldTyp.typText)
                formatierung.actBezeichnung = "Formel"
                formatierung.actBefehl = dalteVio.ModulBefehl.getBefehl(appUI.actApplikation, elteTra.ModulObjTypConst.typBefehl.befehlTexteditor)

                actVon.HorizontalContentAlignment = Windows.HorizontalAlignment.Left
                actVon.VerticalContentAlignment = Windows.VerticalAlignment.Center
                actVon.actFormatierung = formatierung
                actVon.actDatenUser = wert
                actVon.initContent(Nothing)
                hoehe = appUI.actStyleset.actHöhe
            Else
                ' The standard layout formats the from value like the property itself and makes it
                ' writable.
                formatierung = New ClassTextelementFormatierung(appUI, actDef, actEigenschaft)
                formatierung.actSchreibschutz = False

                actVon.HorizontalContentAlignment = Windows.HorizontalAlignment.Left
                actVon.VerticalContentAlignment = Windows.VerticalAlignment.Center
                actVon.actFormatierung = formatierung
                actVon.actDatenUser = wert
                actVon.initContent(Nothing)
                hoehe = appUI.actStyleset.actHöhe
            End If

            ' The row height follows the new layout, so it shrinks again when the kind switches
            ' away from a value list.
            setHeight(hoehe)
        Catch excp As Exception
            showError(excp, 0, "")
        End Try


    End Sub
    ''' <summary>
    ''' Runs when the from value changes. If no selection kind has been chosen yet, it picks a
    ''' default so that the entered value takes effect: equal for objects, partial match for text,
    ''' and equal for all other types.
    ''' </summary>
    Private Sub actVon_eventBeginEdit() Handles actVon.changedx

        Dim selektionsArt As dalteVio.ClassBedingung.selektionsArt

        Try
            selektionsArt = CType(actArt.getValueX, dalteVio.ClassBedingung.selektionsArt)

            'Selektionsartzelle auf "Gleich" oder Wiausprägung  setzen
            If Not selektionsArt = dalteVio.ClassBedingung.selektionsArt.keineSelektion Then
                Exit Sub
            ElseIf actEigenschaft.actTyp = elteTra.ModulObjTypConst.eigenschaftTyp.Objekt Then
                selektionsArt = dalteVio.ClassBedingung.selektionsArt.gleich
            Else
                Select Case actEigenschaft.actDatentypUser

                    Case elteTra.ModulDatentypen.dbFeldTyp.typText
                        selektionsArt = dalteVio.ClassBedingung.selektionsArt.teilausdruck

                    Case elteTra.ModulDatentypen.dbFeldTyp.typJaNein
                        selektionsArt = dalteVio.ClassBedingung.selektionsArt.gleich

                    Case elteTra.ModulDatentypen.dbFeldTyp.typJaNein
                        selektionsArt = dalteVio.ClassBedingung.selektionsArt.ja

                    Case Else
                        selektionsArt = dalteVio.ClassBedingung.selektionsArt.gleich
                End Select
            End If
            ' For yes/no fields the focus moves to the kind cell before the new kind is set.
            If actEigenschaft.actDatentypUser = elteTra.ModulDatentypen.dbFeldTyp.typJaNein Then actArt.Focus()
            actArt.setValueX(selektionsArt)

        Catch excp As Exception
            showError(excp, 0, "")
        End Try
    End Sub
    Public Sub savex()
        Dim anzeige As Boolean
        Dim selektionsArt As dalteVio.ClassBedingung.selektionsArt
        Dim vonValue As Object
        Dim bisValue As Object
        Dim Überschrift As String
        Dim ersetzungWert As Object
        Dim ersetzungFormel As String
        Dim unterSelektion As dalteVio.ClassBedingungen

        Try
            ' Cells that were not created because their columns are hidden fall back to the stored
            ' condition's values. If there is no condition either, they fall back to False, empty
            ' text or Nothing.
            anzeige = If(actAnzeige Is Nothing, If(actBedingung Is Nothing, False, actBedingung.actAnzeigen), CType(actAnzeige.getValueX, Boolean))
            selektionsArt = If(actArt Is Nothing, dalteVio.ClassBedingung.selektionsArt.keineSelektion, CType(actArt.getValueX, dalteVio.ClassBedingung.selektionsArt))
            vonValue = Nothing
            ' For list-based kinds the value comes from the list editor, not from the cell. It
            ' stays Nothing if the editor was never created.
            If dalteVio.ModulSelektion.vonIstCollection(selektionsArt) Then
                If actVonCollectionx IsNot Nothing Then vonValue = actVonCollectionx.getListe
            ElseIf actVon IsNot Nothing Then
                vonValue = actVon.getValueX
            End If
            bisValue = If(actBis Is Nothing, Nothing, actBis.getValueX)
            Überschrift = If(actÜberschrift Is Nothing, If(actBedingung Is Nothing, "", actBedingung.actAlternativeBezeichnung), elteTra.ModulDatentypenSystem.nzStr(actÜberschrift.getValueX))

            ersetzungWert = If(actErsetzenWert Is Nothing, If(actBedingung Is Nothing, Nothing, actBedingung.actErsetzenWert), actErsetzenWert.getValueX)
            ersetzungFormel = If(actErsetzenFormel Is Nothing, If(actBedingung Is Nothing, "", actBedingung.actErsetzenFormel), elteTra.ModulDatentypenSystem.nzStr(actErsetzenFormel.getValueX))
            unterSelektion = Nothing
            If actBedingung IsNot Nothing Then
                unterSelektion = actBedingung.actUnterselektion
                ' An inactive sub-selection is treated as absent, so on its own it does not keep
                ' the condition alive.
                If unterSelektion IsNot Nothing AndAlso Not unterSelektion.istAktiv Then unterSelektion = Nothing
            End If

            ' The condition is kept when any part carries content. When nothing does, an existing
            ' condition is removed from the selection instead.
            If anzeige Or selektionsArt Or ersetzungWert IsNot Nothing Or Not ersetzungFormel = "" Or Not unterSelektion Is Nothing Then
                If actBedingung Is Nothing Then
                    ' A new condition is registered with the form only at this point, so rows left
                    ' untouched add nothing to the selection.
                    actBedingung = New dalteVio.ClassBedingung(actEigenschaft.actGebundenAn)
                    actAbfrageFormular.addFormBedingung(actBedingung)
                End If
                actBedingung.actAnzeigen = anzeige
                actBedingung.actArt = selektionsArt
                actBedingung.actVon = vonValue
                actBedingung.actBis = bisValue
                actBedingung.actAlternativeBezeichnung = Überschrift
                actBedingung.actErsetzenWert = ersetzungWert
                actBedingung.actErsetzenFormel = ersetzungFormel

            ElseIf actBedingung IsNot Nothing Then
                ' The sub-selection's link back to this condition is cleared before the condition
                ' is removed from the selection, and actBedingung is then reset so the next save
                ' starts fresh.
                If actBedingung.actUnterselektion IsNot Nothing Then actBedingung.actUnterselektion.actVaterBedingung = Nothing
                actAbfrageFormular.actSelektion.removeBedingung(actEigenschaft.actGebundenAn)
                actBedingung = Nothing
            End If
        Catch excp As Exception
            showError(excp, 0, "")
        End Try
    End Sub

    ''' <summary>
    ''' Setting the WithEvents fields to Nothing detaches their Handles bindings, so freed cells and
    ''' the button no longer call into this row.
    ''' </summary>
    Private Sub ClassAbfrageZeile_eventFree() Handles Me.eventFree
        Try
            actArt = Nothing
            actVon = Nothing
            actBis = Nothing
            actObjektBtn = Nothing
        Catch excp As Exception
            showError(excp, 0, "")
        End Try
    End Sub

End Class
