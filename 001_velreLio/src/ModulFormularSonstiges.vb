' Helpers that derive display texts, icon indexes, text styles, form heights and short-info labels
' from records, object definitions and properties for forms and lists. Every routine catches its
' own exceptions, reports them through ModulMeldung.showError and returns its starting value, such
' as an empty string, Nothing or the minimum height of 300. Option Compare Text makes the string
' comparisons here case-insensitive, including the exclusion check in insertKurzinfo.
Option Compare Text

Imports System.Windows
Imports System.Windows.Controls
Imports elteTra
Imports dalteVio

Public Module ModulFormularSonstiges
    Public Enum einträgeStatus
        einträgeNichtGeladen
        einträgeUnvollständig
        einträgeVollständig
    End Enum

    Public Function getListeInfo(ByVal eigenschaft As ClassObjektEigenschaft, ByVal anzahl As Integer) As String
        Dim listeInfo As String = ""

        Try

            listeInfo = eigenschaft.actBezeichnung
            ' An anzahl of -1 means no count is known; otherwise the count is appended, e.g.
            ' "Items" with 4 becomes "Items (4)".
            If anzahl <> -1 Then listeInfo = listeInfo & " (" & anzahl & ")"

        Catch ex As Exception
            ModulMeldung.showError(ex)
        End Try

        Return listeInfo

    End Function


    Public Function getZeileInfo(ByVal zeile As ClassObjektRecord, ByVal inclObjInfo As Boolean) As String
        Dim zeileninfo As String = ""

        Try

            zeileninfo = zeile.getKurzinfo()
            ' With inclObjInfo the definition's label comes first, giving "Label: short info".
            If inclObjInfo Then zeileninfo = zeile.actDefinition.actBezeichnung & ": " & zeileninfo

        Catch ex As Exception
            ModulMeldung.showError(ex)
        End Try

        Return zeileninfo

    End Function

    Public Function getZeileBildIndex(ByVal zeile As ClassObjektRecord) As String
        Dim bildIndex As String = ""

        Try

            ' Deleted records get a fixed image index regardless of their definition; all others
            ' use the definition's own index.
            If zeile.getDeleted Then
                bildIndex = "192"
            Else
                bildIndex = zeile.actDefinition.actBildIndex
            End If

        Catch ex As Exception
            ModulMeldung.showError(ex)
        End Try

        Return bildIndex

    End Function

    Public Function getFormularListeInfo(ByVal zeile As ClassObjektRecord, ByVal ohneFeld As String) As String
        Dim infoText As String = ""
        Dim ausschlussFelder As Collection

        Try

            ' An empty ohneFeld passes Nothing as the exclusion list; otherwise a one-entry
            ' Collection keyed by the field name is passed.
            If ohneFeld = "" Then
                ausschlussFelder = Nothing
            Else
                ausschlussFelder = New Collection
                ausschlussFelder.Add(ohneFeld, ohneFeld)
            End If

            ' Field texts are joined with ", " for a single list line.
            infoText = zeile.getListeinfoZeile(ausschlussFelder, False, False, ", ")

        Catch ex As Exception
            ModulMeldung.showError(ex)
        End Try

        Return infoText

    End Function

    Public Function getRelEigenschaftVater(ByVal def As ClassObjektDefinition) As ClassObjektEigenschaft
        Dim eigenschaft As ClassObjektEigenschaft = Nothing
        Dim defVater As ClassObjektDefinition

        Try

            ' Looks up the property bound to the parent field, takes the definition it points to,
            ' and in that parent definition finds the relation property that points back to def
            ' through the same binding.
            eigenschaft = def.findEigenschaft(def.actVaterFeld, True)
            ' With no parent-field property, the result is Nothing.
            If eigenschaft Is Nothing Then Exit Try
            defVater = eigenschaft.getUnterObjektDefinition(Nothing)
            ' When no parent definition is found, the child's own parent-field property is
            ' returned instead of the relation property.
            If defVater Is Nothing Then Exit Try
            eigenschaft = defVater.findEigenschaftRelation(def, eigenschaft.actGebundenAn)

        Catch ex As Exception
            ModulMeldung.showError(ex)
        End Try

        Return eigenschaft

    End Function

    Public Function getDatensatzTooltip(ByVal zeile As ClassObjektRecord) As String
        Dim datensatzTooltip As String
        Dim ausschlussFelder As Collection = Nothing

        datensatzTooltip = ""
        Try
            ' The parent field is left out of the tooltip, and the field texts are joined by line
            ' breaks so that each appears on its own line.
            If zeile.actDefinition.actVaterFeld <> "" Then
                ausschlussFelder = New Collection
                ausschlussFelder.Add(zeile.actDefinition.actVaterFeld, zeile.actDefinition.actVaterFeld)
            End If
            datensatzTooltip = zeile.getListeinfoZeile(ausschlussFelder, False, True, vbNewLine)

        Catch ex As Exception
            ModulMeldung.showError(ex)
        End Try

        Return datensatzTooltip

    End Function

    Public Function getStandardTextStyle(ByVal styleset As ClassStyleSet, ByVal hervorgehoben As Boolean) As ClassTextStyle
        Dim textStyle As ClassTextStyle = Nothing
        Dim styleName As ClassStyleSet.typTextStyles

        Try
            ' Chooses between the highlighted text style and the normal text style of the given
            ' style set.
            If hervorgehoben Then
                styleName = ClassStyleSet.typTextStyles.styleTextHervorgehoben
            Else
                styleName = ClassStyleSet.typTextStyles.styleText
            End If
            textStyle = styleset.getTextStylex(styleName)

        Catch ex As Exception
            ModulMeldung.showError(ex)
        End Try

        Return textStyle

    End Function

    Public Function getDefaultFormularHeight(ByVal applikation As ClassApplikation, ByVal def As ClassObjektDefinition, ByVal styleset As ClassStyleSet) As Integer
        Dim defaultFormularHeight As Integer = 300
        Dim defaultFormularHheigt As Integer
        Dim defaultFormularHeightStretch As Integer
        Dim eigenschaften As Collection
        Dim eigenschaft As ClassObjektEigenschaft
        Dim newDesign As Boolean

        Try

            ' The chosen design decides which properties count toward the height in the loop
            ' below.
            newDesign = isNewFormularDesign(applikation)

            eigenschaften = def.getFormularEigenschaften
            defaultFormularHheigt = 0
            defaultFormularHeightStretch = 0

            For Each eigenschaft In eigenschaften
                ' In the old design every property counts. In the new design, photo and memo
                ' fields are skipped unless they are marked as not in a register.
                If (newDesign = False) Or (eigenschaft.actNotInRegister = True) Or (Not eigenschaft.actTyp = ModulObjTypConst.eigenschaftTyp.Bild And Not eigenschaft.actDatentypUser = ModulDatentypen.dbFeldTyp.typMemo) Then
                    If (eigenschaft.actStretchAbschnitt) Then
                        ' Stretch sections contribute their full pixel height (lines times style
                        ' height), while other properties are summed as line counts and converted
                        ' after the loop.
                        defaultFormularHeightStretch += eigenschaft.actHöheInZeilen * styleset.actHöhe
                    Else
                        defaultFormularHheigt += eigenschaft.actHöheInZeilen
                    End If
                End If
            Next

            'Mit einzeiligen Widgets eine Höhe von ca. 2.5 zeilen schaffen
            defaultFormularHeightStretch += CInt(defaultFormularHheigt * styleset.actHöhe / 3)

            'Mindestgrösse sichern
            If defaultFormularHeightStretch > defaultFormularHeight Then defaultFormularHeight = defaultFormularHeightStretch

        Catch ex As Exception
            ModulMeldung.showError(ex)
        End Try

        Return defaultFormularHeight

    End Function

    Public Function getDokument(ByVal zeile As ClassObjektRecord) As ClassDokument
        Dim dokument As ClassDokument = Nothing

        Try

            ' Nothing is returned for a missing record or for a definition that is not a document
            ' type.
            If zeile Is Nothing Then Exit Try
            If Not zeile.actDefinition.isDokument Then Exit Try

            dokument = zeile.actApplikation.actDokumentenVerwaltung.getDokument(zeile)

        Catch ex As Exception
            ModulMeldung.showError(ex)
        End Try

        Return dokument

    End Function

    Public Function getDefName(ByVal def As ClassObjektDefinition, ByVal bezeichnung As String) As String
        Dim name As String = ""

        Try

            ' An empty bezeichnung falls back to the definition's own label.
            If bezeichnung = "" Then
                name = def.actBezeichnung
            Else
                name = bezeichnung
            End If

        Catch ex As Exception
            ModulMeldung.showError(ex)
        End Try

        Return name

    End Function

    Public Sub insertKurzinfo(ByVal pan As StackPanel, ByVal applikationUI As ClassApplikationUI, ByVal zeile As ClassObjektRecord, ByVal inclObjInfo As Boolean, ByVal kurzinfoAusschlussFeld As String)
        Dim eigenschaften As Collection
        Dim eigenschaft As ClassObjektEigenschaft
        Dim feld As String
        Dim nrDesFeldes As Integer
        Dim isKurzinfoDa As Boolean = False

        Try

            ' The panel is rebuilt from scratch on every call.
            pan.Children.Clear()

            'Falls gefordert, zuerst Objektbezeichnung einfügen
            If inclObjInfo Then
                Dim textStyleHervorgehoben As ClassTextStyle = applikationUI.actStyleset.getTextStylex(ClassStyleSet.typTextStyles.styleTextHervorgehoben)
                pan.Children.Add(New ClassLabel(zeile.actDefinition.actBezeichnung & ":", HorizontalAlignment.Left, textStyleHervorgehoben, textStyleHervorgehoben.actSchriftBrush))
            End If

            'ausgeschlossenes Feld?
            eigenschaften = zeile.actDefinition.getKurzinfoEigenschaften()
            ' The Collection is 1-based, hence the loop from 1 to Count.
            For nrDesFeldes = 1 To eigenschaften.Count
                eigenschaft = eigenschaften.Item(nrDesFeldes)
                ' Properties bound to the excluded field are skipped; the comparison is
                ' case-insensitive because of Option Compare Text.
                If eigenschaft.actGebundenAn <> kurzinfoAusschlussFeld Then
                    feld = zeile.getText(eigenschaft, False)

                    ' Empty field texts produce no label and do not count as short info.
                    If feld <> "" Then
                        feld = ModulString.cutString(feld)

                        'Infofelder einfügen
                        Dim styleName As ClassStyleSet.typTextStyles
                        Dim textStyleHervorgehoben As ClassTextStyle
                        ' Properties flagged for highlighted data use the highlighted data-field
                        ' style; all others use the plain data-field style.
                        If eigenschaft.actDatenHervorgehoben Then
                            styleName = ClassStyleSet.typTextStyles.styleDatenfeldHervorgehoben
                        Else
                            styleName = ClassStyleSet.typTextStyles.styleDatenfeld
                        End If
                        textStyleHervorgehoben = applikationUI.actStyleset.getTextStylex(styleName)
                        ' Each value is followed by a comma, so the labels read as a
                        ' comma-separated list.
                        pan.Children.Add(New ClassLabel(feld & ",", HorizontalAlignment.Left, textStyleHervorgehoben, textStyleHervorgehoben.actSchriftBrush))
                        isKurzinfoDa = True
                    End If
                End If
            Next

            ' If no property produced a label, the record's instance ID is shown instead, so the
            ' panel is never left with only the object label.
            If isKurzinfoDa = False Then
                Dim textStyle As ClassTextStyle = applikationUI.actStyleset.getTextStylex(ClassStyleSet.typTextStyles.styleText)
                pan.Children.Add(New ClassLabel(zeile.actIDInstanz, HorizontalAlignment.Left, textStyle, textStyle.actSchriftBrush))
            End If

        Catch ex As Exception
            ModulMeldung.showError(ex)
        End Try

    End Sub


End Module
