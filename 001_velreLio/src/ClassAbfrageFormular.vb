' Builds a query form as a WPF Grid: a table lists the form fields of an object definition, one
' row per field the user may open, grouped under section rows. The display, selection and
' replacement columns are chosen from the form type and the replacement flag. Existing conditions
' from the passed selection are attached to their rows, and an optional expander at the bottom
' holds a free selection formula. save writes the current row and the formula back into the
' selection and, for a nested form, links it to the parent row's condition. Option Compare Text
' makes the comparisons of section names and bound field names case-insensitive.
Option Compare Text

Imports System
Imports System.Windows
Imports System.Windows.Controls

Imports elteTra
Imports dalteVio
Imports elteTra.ModulDatentypen
Imports elteTra.ModulDatentypenSystem
Imports elteTra.ModulObjTypConst
Imports dalteVio.ModulBefehl

Public Class ClassAbfrageFormular
    Inherits Grid

    Public actAbfrageListe As ClassAbfrageFormularListe
    Public actVaterAbfrageZeile As ClassAbfrageZeile = Nothing
    Public actTyp As ModulAbfrageFormular.AbfrageTyp
    Public actIstErsetzung As Boolean
    Public actDef As elteTra.ClassObjektDefinition
    Public actSelektion As ClassBedingungen
    Public Event artChanged()
    ''' <summary>
    ''' Header label of the display column; it stays Nothing when there is no display column, which
    ''' makes the bulk toggle and hatAnzeigeZeilen do nothing.
    ''' </summary>
    Private WithEvents actLabelAnzeigen As ClassColLabel

    Public WithEvents actTabelle As ClassTabelle
    Public actAlleFelder As Boolean
    Public actZusatzSelektion As ClassTextelement
    ''' <summary>
    ''' Row currently selected in the table; it is saved before the selection moves to another row
    ''' and again in save.
    ''' </summary>
    Public actAbfrageZeile As ClassAbfrageZeile = Nothing
    Public actFormatierungBoolean As ClassTextelementFormatierung
    Public actFormatierungText As ClassTextelementFormatierung
    Public actFormatierungTextReadonly As ClassTextelementFormatierung

    Public Sub New(ByVal applikationUI As ClassApplikationUI, ByVal vaterAbfrageZeile As ClassAbfrageZeile, ByVal abfrageListe As ClassAbfrageFormularListe, ByVal alleFelder As Boolean, ByVal def As elteTra.ClassObjektDefinition, ByVal selektion As ClassBedingungen, ByVal flagIstErsetzung As Boolean, Optional ByVal typ As ModulAbfrageFormular.AbfrageTyp = ModulAbfrageFormular.AbfrageTyp.Main)
        Dim styleset As ClassStyleSet
        Dim eigenschaften As Collection
        Dim eigenschaft As elteTra.ClassObjektEigenschaft
        Dim bedingung As ClassBedingung
        Dim gehtMichAn As Boolean
        Dim flag As Boolean
        Dim anzeigen As Boolean
        Dim art As ClassBedingung.selektionsArt
        Dim ersetzenWert As Object
        Dim ersetzenFormel As String
        Dim gruppe As ClassTabellenGruppe = Nothing
        Dim unterSelektion As ClassBedingungen
        Dim zusatzSelektion As String
        Dim style As ClassTextStyle
        Dim anzeigeSpalte As Boolean
        Dim selektionSpalte As Boolean
        Dim ersetzungSpalte As Boolean
        ' Records whether the current group holds at least one row with a real setting, and
        ' decides whether the group is opened when it is closed off.
        Dim letzteEigenschaftGehtMichAn As Boolean = False
        ' Property that started the current group; only the first property of a new section
        ' replaces it, so it supplies the group title and image index.
        Dim letzteEigenschaft As ClassObjektEigenschaft = Nothing
        Dim neueGruppe As Boolean = True

        Try

            styleset = applikationUI.actStyleset
            ' The fields are set before the check functions run, because checkAnzeige,
            ' checkSelektion and checkErsetzung read actIstErsetzung and actTyp.
            actVaterAbfrageZeile = vaterAbfrageZeile
            actAbfrageListe = abfrageListe
            actDef = def
            actSelektion = selektion
            actAlleFelder = alleFelder
            actIstErsetzung = flagIstErsetzung
            actTyp = typ

            ' Styles
            style = styleset.getTextStylex(ClassStyleSet.typTextStyles.styleDatenfeld)
            actFormatierungText = New ClassTextelementFormatierung(applikationUI, style, elteTra.ModulDatentypen.dbFeldTyp.typText)
            actFormatierungTextReadonly = New ClassTextelementFormatierung(applikationUI, style, elteTra.ModulDatentypen.dbFeldTyp.typText)
            actFormatierungTextReadonly.actSchreibschutz = True
            actFormatierungBoolean = New ClassTextelementFormatierung(applikationUI, style, elteTra.ModulDatentypen.dbFeldTyp.typJaNein)
            actFormatierungBoolean.actAusrichtung = HorizontalAlignment.Center
            anzeigeSpalte = checkAnzeige()
            selektionSpalte = checkSelektion()
            ' Passing Nothing as the property skips the rights test, so only the replacement flag
            ' and a Main form type decide on the replacement columns.
            ersetzungSpalte = checkErsetzung(applikationUI, Nothing, Nothing)

            ' Height of the formula expander; the table's bottom margin reserves that height plus
            ' 4, e.g. actHöhe 20 gives 84 and a margin of 88. The margin is reserved even when no
            ' expander is added.
            Dim HoeheInPixel As Double = 4 * styleset.actHöhe + 4
            ' ListView
            actTabelle = New ClassTabelle("", applikationUI, False, False, "Feld", styleset.actBreiteBezeichnung, False, 0, False, HorizontalAlignment.Left)
            actTabelle.Margin = New Thickness(0, 0, 0, HoeheInPixel + 4)
            Me.Children.Add(actTabelle)

            ' Columns
            If anzeigeSpalte Then
                Dim columnAnzeige As ClassTabellenColumn = addColumn("Anzeigen?", 70)
                ' addColumn returns Nothing if building the column failed; the label is kept only
                ' for a real column.
                If Not columnAnzeige Is Nothing Then actLabelAnzeigen = columnAnzeige.actLabel
            End If
            If selektionSpalte Then
                addColumn("Selektionsart", 120)
                addColumn("Wert", styleset.actBreiteDatenfeld)
                addColumn("Wert bis", styleset.actBreiteDatenfeld)
            End If
            If anzeigeSpalte Then
                addColumn("Abw. Spaltenname", styleset.actBreiteBezeichnung)
            End If
            If ersetzungSpalte Then
                addColumn("Neuer Wert", styleset.actBreiteDatenfeld)
                addColumn("Ersetzungs-Formel", 120)
            End If


            ' Eigenschaften
            eigenschaften = def.getFormularEigenschaften
            ' With no form fields the loop below adds no rows, and the formula box is still built.
            If eigenschaften Is Nothing Then eigenschaften = New Collection
            For Each eigenschaft In eigenschaften
                ' Fields without the open right get no row, and their conditions are neither
                ' looked up nor reordered.
                If applikationUI.actApplikation.getEigenschaftRecht(def, eigenschaft).getRechtÖffnen Then
                    ' Zugriffsrecht auf das Feld vorhanden
                    If letzteEigenschaft Is Nothing OrElse (eigenschaft.actAbschnitt <> "" And eigenschaft.actAbschnitt <> letzteEigenschaft.actAbschnitt) Then
                        letzteEigenschaft = eigenschaft
                        neueGruppe = True
                    End If
                    gehtMichAn = (eigenschaft.actTyp <> eigenschaftTyp.Recht)
                    ' Fields of the right type are skipped entirely.
                    If Not gehtMichAn Then Continue For
                    If selektion Is Nothing Then
                        bedingung = Nothing
                    Else
                        bedingung = selektion.findBedingung(eigenschaft.actGebundenAn)
                        If Not bedingung Is Nothing Then
                            ' Removing the condition and adding it again under its bound name
                            ' moves it to the end of actBedingungen. After the loop, the
                            ' conditions of the visited fields therefore follow the form order.
                            selektion.actBedingungen.Remove(eigenschaft.actGebundenAn)
                            selektion.actBedingungen.Add(bedingung, eigenschaft.actGebundenAn)
                        End If
                    End If
                    If bedingung Is Nothing Then
                        art = 0
                        anzeigen = False
                        ersetzenWert = Nothing
                        ersetzenFormel = ""
                        unterSelektion = Nothing
                    Else
                        art = bedingung.actArt
                        anzeigen = bedingung.actAnzeigen
                        ersetzenWert = bedingung.actErsetzenWert
                        ersetzenFormel = bedingung.actErsetzenFormel
                        unterSelektion = bedingung.actUnterselektion
                    End If
                    ' A row counts as relevant only if one of its settings has a visible column.
                    ' For example, in a replacement form anzeigeSpalte is False, so a condition
                    ' whose only setting is anzeigen True is not relevant. A sub-selection always
                    ' counts.
                    gehtMichAn = (anzeigeSpalte And anzeigen) Or
                        (selektionSpalte And Not art = 0) Or
                        (ersetzungSpalte And (Not isNull(ersetzenWert, eigenschaft.actDatentypUser) Or ersetzenFormel <> "")) Or
                        (Not unterSelektion Is Nothing)
                    ' With alleFelder every permitted field gets a row; otherwise only relevant
                    ' ones do.
                    flag = alleFelder OrElse gehtMichAn
                    If Not flag Then Continue For
                    ' The group row is created only when the first row of the section is actually
                    ' added, so sections without shown rows leave no empty group. The previous
                    ' group is opened first if it held a relevant row.
                    If neueGruppe Then
                        If Not gruppe Is Nothing Then
                            If letzteEigenschaftGehtMichAn Then gruppe.open()
                        End If
                        ' The title and image come from the field that started the section, which
                        ' may itself have been skipped.
                        gruppe = New ClassTabellenGruppe(actTabelle, letzteEigenschaft.actAbschnitt, letzteEigenschaft.actBildIndex, True)
                        actTabelle.addZeile(gruppe, Nothing)
                        letzteEigenschaftGehtMichAn = False
                        neueGruppe = False
                    End If
                    If gehtMichAn Then letzteEigenschaftGehtMichAn = True
                    ' The row is added to the table before its cells are created.
                    Dim zeile As New ClassAbfrageZeile(Me, def, eigenschaft, bedingung)
                    actTabelle.addZeile(zeile, Nothing)
                    zeile.createZellen()
                End If
            Next

            ' The last group is closed off here, because the loop only handles a group when the
            ' next one starts.
            If Not gruppe Is Nothing Then
                If letzteEigenschaftGehtMichAn Then gruppe.open()
            End If

            ' Zusatzfenster
            style = styleset.getTextStylex(ClassStyleSet.typTextStyles.styleGruppeTitel)
            ' Sub-object forms never get the formula box, so save clears their extra condition.
            If typ <> ModulAbfrageFormular.AbfrageTyp.UnterObjekt Then
                If selektion Is Nothing Then
                    zusatzSelektion = ""
                Else
                    zusatzSelektion = selektion.actZusatzBedingung
                End If
                ' Without alleFelder, the box appears only if an extra condition already exists.
                If alleFelder Or zusatzSelektion <> "" Then
                    Dim zusatzExpander As New ClassExpander(styleset, "Zusatz-Selektion", "55", Nothing, True, Nothing, 0, HorizontalAlignment.Left, Nothing, True, True)
                    zusatzExpander.Height = HoeheInPixel
                    ' The expander sits at the bottom, inside the margin reserved below the table.
                    zusatzExpander.VerticalAlignment = VerticalAlignment.Bottom
                    style = actTabelle.actApplikationUI.actStyleset.getTextStylex(ClassStyleSet.typTextStyles.styleDatenfeld)
                    Dim zusatzformatierung As New ClassTextelementFormatierung(applikationUI, style, elteTra.ModulDatentypen.dbFeldTyp.typText)
                    zusatzformatierung.actBezeichnung = "Selektions-Formel"
                    zusatzformatierung.actIsRtfMemo = False
                    zusatzformatierung.actZeilenumbruch = True
                    zusatzformatierung.actBefehl = dalteVio.ModulBefehl.getBefehl(applikationUI.actApplikation, elteTra.ModulObjTypConst.typBefehl.befehlTexteditor)
                    zusatzformatierung.actHöheInZeilen = 3
                    ' The text element starts with the stored extra condition; save reads it back
                    ' through getValueX.
                    actZusatzSelektion = New ClassTextelement(zusatzformatierung, Nothing, zusatzSelektion, False, "")
                    actZusatzSelektion.Margin = New Thickness(2, 2, 2, 2)
                    zusatzExpander.content = actZusatzSelektion
                    Me.Children.Add(zusatzExpander)
                End If
            End If
        Catch ex As Exception
            ' Any error is reported and construction stops, so the form may be left partly built.
            ModulMeldung.showError(ex, 0, "")
        End Try
    End Sub
    Private Function addColumn(ByVal bezeichnung As String, ByVal breite As Double) As ClassTabellenColumn
        Dim column As ClassTabellenColumn = Nothing

        Try
            column = New ClassTabellenColumn(actTabelle, bezeichnung, breite, True, elteTra.ModulDatentypen.dbFeldTyp.typText, False, "")
            actTabelle.addColumn(column, Nothing)
        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")
        End Try

        ' Returns Nothing if creating or adding the column threw.
        Return column

    End Function
    Public Function checkAnzeige() As Boolean
        ' The display column is shown only in non-replacement forms that are not of type Relation.
        Return (Not actIstErsetzung) And (actTyp <> ModulAbfrageFormular.AbfrageTyp.Relation)
    End Function
    Public Function checkErsetzung(ByVal applikationUI As ClassApplikationUI, ByVal def As ClassObjektDefinition, ByVal eigenschaft As elteTra.ClassObjektEigenschaft) As Boolean
        Dim flag As Boolean = False

        Try
            ' prüfen, ob Schreibzugriff auf die Eigenschaft vorhanden ist
            If Not eigenschaft Is Nothing And Not applikationUI.actApplikation.actBenutzerIsEntwickler AndAlso Not applikationUI.actApplikation.getEigenschaftRecht(def, eigenschaft).getRechtÄndern Then
                Exit Try
            End If
            flag = (actIstErsetzung) And actTyp = ModulAbfrageFormular.AbfrageTyp.Main
        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")
        End Try

        Return flag

    End Function
    Public Function checkSelektion() As Boolean
        ' Sub-object forms have no selection columns.
        Return (actTyp <> ModulAbfrageFormular.AbfrageTyp.UnterObjekt)
    End Function
    Public Function save() As Boolean
        Dim ok As Boolean = False

        Try
            ' The selected row is saved first so that its edits reach its condition.
            If Not actAbfrageZeile Is Nothing Then
                actAbfrageZeile.savex()
            End If
            ' When no formula box exists, the extra condition is reset to an empty string.
            ' actSelektion must be set, or the error is reported and False is returned.
            If actZusatzSelektion Is Nothing Then
                actSelektion.actZusatzBedingung = ""
            Else
                actSelektion.actZusatzBedingung = nzStr(actZusatzSelektion.getValueX)
            End If

            ' Only forms opened from a row of another form have a parent row.
            If Not actVaterAbfrageZeile Is Nothing Then
                actVaterAbfrageZeile.updateInfo()
                Dim fb As ClassBedingung = actVaterAbfrageZeile.actBedingung
                ' An active sub-selection needs a condition on the parent row. If none exists, one
                ' is created for the parent field and placed in form order through the parent
                ' form's addFormBedingung.
                If (actSelektion.istAktiv) Then
                    If (fb Is Nothing) Then
                        fb = New ClassBedingung(actVaterAbfrageZeile.actEigenschaft.actGebundenAn)
                        actVaterAbfrageZeile.actAbfrageFormular.addFormBedingung(fb)
                        actVaterAbfrageZeile.actBedingung = fb
                    End If
                    fb.actUnterSelektionBeziehung = ClassBedingung.selektionBeziehung.zutreffend
                    fb.actUnterselektion = actSelektion
                Else
                    ' An inactive selection detaches from an existing parent condition, but the
                    ' condition itself stays in place.
                    If Not fb Is Nothing Then
                        fb.actUnterSelektionBeziehung = ClassBedingung.selektionBeziehung.keineSelektion
                        fb.actUnterselektion = Nothing
                    End If
                End If
                ' The back link is set in both branches and may be Nothing when the selection is
                ' inactive and the parent row had no condition.
                actSelektion.actVaterBedingung = fb
            End If

            ' ok is set only if every step above ran without an exception.
            ok = True

        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")
        End Try

        Return ok

    End Function
    Public Sub raiseArtChanged()

        Try
            ' Exceptions thrown by handlers of artChanged are caught and reported here.
            RaiseEvent artChanged()
        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")
        End Try

    End Sub

    Private Sub actTabelle_newSelectedRow() Handles actTabelle.newSelectedRow

        Try
            ' The previous row is saved before actAbfrageZeile moves to the newly selected row.
            If Not actAbfrageZeile Is Nothing Then
                actAbfrageZeile.savex()
            End If
            actAbfrageZeile = CType(actTabelle.actTabellenZeile, ClassAbfrageZeile)

        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")
        End Try

    End Sub
    Public Sub addFormBedingung(ByVal bedingung As ClassBedingung)
        Dim fb As dalteVio.ClassBedingung
        Dim eigenschaften As Collection
        Dim eigenschaft As elteTra.ClassObjektEigenschaft
        Dim ezi As Integer = 1
        Dim i As Integer = 1

        Try
            eigenschaften = actDef.getFormularEigenschaften
            ' The new condition is inserted at index i, before the first condition whose field
            ' comes later in the form. Conditions on fields that are not form fields are skipped.
            ' If the new field is not a form field or no later condition exists, 0 is passed.
            ezi = findEigenschaftIndex(eigenschaften, bedingung.actGebundenAn)
            ' Example: form fields A, B, C, D have indices 1 to 4 and the conditions are [A, D].
            ' Adding C gives ezi 3; A has index 1 and D has index 4, which is greater than 3, so
            ' the new condition is inserted at 2.
            If ezi > 0 Then
                For i = 1 To actSelektion.actBedingungen.Count
                    fb = CType(actSelektion.actBedingungen.Item(i), ClassBedingung)
                    If findEigenschaftIndex(eigenschaften, fb.actGebundenAn) > ezi Then
                        actSelektion.addBedingung(bedingung, i)
                        Exit Sub
                    End If
                Next
            End If
            actSelektion.addBedingung(bedingung, 0)
        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")
        End Try

    End Sub
    Private Function findEigenschaftIndex(ByVal eigenschaften As Collection, ByVal gebundenAn As String) As Integer
        ' Returns the 1-based position of the first form field bound to gebundenAn, or 0 when
        ' nothing matches or the collection is Nothing.
        If eigenschaften Is Nothing Then Return 0
        For k As Integer = 1 To eigenschaften.Count
            If CType(eigenschaften.Item(k), elteTra.ClassObjektEigenschaft).actGebundenAn = gebundenAn Then Return k
        Next
        Return 0
    End Function
    Private Sub actLabelAnzeigen_MouseDoubleClick(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles actLabelAnzeigen.MouseDoubleClick

        Try
            ' The double-click toggles in bulk: if any row is marked for display, all rows are
            ' cleared; otherwise all rows are marked.
            setZeilenAnzeigen(Not hatAnzeigeZeilen())

        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")
        End Try

    End Sub

    Public Function hatAnzeigeZeilen() As Boolean
        Dim flag As Boolean = False

        Try
            If actLabelAnzeigen Is Nothing Then Exit Try
            ' Only data rows are checked; group rows are skipped. The loop stops at the first row
            ' marked for display.
            For Each z As ClassTabellenZeileBasis In actTabelle.actZeilen
                If z.actTyp = ClassTabellenZeileBasis.typZeile.zeile AndAlso nzBool(CType(z, ClassAbfrageZeile).actAnzeige.getValueX) Then
                    flag = True
                    Exit Try
                End If
            Next
        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")
        End Try

        Return flag

    End Function

    Public Sub setZeilenAnzeigen(ByVal flag As Boolean)
        Dim z As ClassTabellenZeileBasis
        Dim ze As ClassAbfrageZeile

        Try
            If actLabelAnzeigen Is Nothing Then Exit Sub
            For Each z In actTabelle.actZeilen
                If z.actTyp = ClassTabellenZeileBasis.typZeile.zeile Then
                    ze = CType(z, ClassAbfrageZeile)
                    ' Each row is saved right after its value changes, so the new flag reaches the
                    ' row's condition without the row being selected.
                    ze.actAnzeige.setValueX(flag)
                    ze.savex()
                End If
            Next
        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")
        End Try

    End Sub

End Class
