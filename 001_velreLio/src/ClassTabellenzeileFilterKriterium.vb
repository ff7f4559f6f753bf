' Builds one row of a ClassTabelleFilterKriterien table from four cells, feld, art, von and bis,
' optionally seeded from an existing ClassBedingung. eventCreate creates the cells and locks art
' and von until a field is known. A change to the feld cell resets the other three cells. A change
' to the art cell runs updateSelFeld on von and bis, which swaps each cell's editor between a
' value list, a formula text and a plain field editor. The choice list for art depends on the
' property type of the chosen field, looked up through getEigenschaft. getBedingung reads the
' cells back into a new ClassBedingung.
Option Compare Text
Imports dalteVio
Imports elteTra

Public Class ClassTabellenzeileFilterKriterium
    '=====================================================================
    Inherits ClassTabellenZeile
    '---------------------------------------------------------------------
    Private WithEvents actFeld As ClassTabellenZelle
    Private WithEvents actArt As ClassTabellenZelle
    Private actVon As ClassTabellenZelle
    Private actBis As ClassTabellenZelle
    '---------------------------------------------------------------------
    Private actBedingung As ClassBedingung
    ''' <summary>
    ''' Holds the editor kind last installed by updateSelFeld, which skips rebuilding when the new
    ''' kind equals it. It starts at the enum's default value.
    ''' </summary>
    Private actSelTyp As ClassAbfrageZeile.vonTyp
    '=====================================================================
    Public Sub New(ByVal tabelle As ClassTabelleFilterKriterien)
        '-----------------------------------------------------------------
        MyBase.New(tabelle, "", False, True, "")
        '-----------------------------------------------------------------
    End Sub
    ''' <summary>
    ''' Keeps the given ClassBedingung for eventCreate to copy into the cells. The one-argument
    ''' constructor leaves it Nothing, which gives an empty row with art and von locked.
    ''' </summary>
    Public Sub New(ByVal tabelle As ClassTabelleFilterKriterien,
                   ByVal bedingung As ClassBedingung)
        '-----------------------------------------------------------------
        MyBase.New(tabelle, "", False, True, "")
        '-----------------------------------------------------------------
        Try
            '-----------------
            actBedingung = bedingung
            '-----------------
        Catch ex As Exception
            '-----------------
            showError(ex, 0)
            '-----------------
        End Try
        '-----------------------------------------------------------------
    End Sub
    ''' <summary>
    ''' Creates the cells in column order 1 to 4, each formatted from the table column with the same
    ''' key. Each cell's starting value comes from actBedingung when there is one, and is empty
    ''' otherwise.
    ''' </summary>
    Private Sub ClassTabellenzeileFilterKriterium_eventCreate() Handles Me.eventCreate
        '-----------------------------------------------------------------
        Dim col As ClassTabellenColumn
        Dim txtF As ClassTextelementFormatierung
        '-----------------------------------------------------------------
        Dim db_Feld As String = ""
        ' Without actBedingung this stays at the enum's default value, and that value decides
        ' below whether bis starts editable.
        Dim db_Art As ClassBedingung.selektionsArt = Nothing
        Dim db_Von As Object = Nothing
        Dim db_Bis As Object = Nothing
        '-----------------------------------------------------------------
        Try
            '-----------------
            With CType(actTabelle, ClassTabelleFilterKriterien)
                '-----------------
                If Not actBedingung Is Nothing Then
                    '-----------------
                    db_Feld = actBedingung.actGebundenAn
                    db_Art = actBedingung.actArt
                    db_Von = actBedingung.actVon
                    db_Bis = actBedingung.actBis
                    '-----------------
                End If
                '-----------------
                col = CType(.actColumns.Item("feld"), ClassTabellenColumn)
                actFeld = New ClassTabellenZelle(Me, 1, col.actFormatierung, Nothing, db_Feld)
                Call addZelle(actFeld, , 1)
                '-----------------
                col = CType(.actColumns.Item("art"), ClassTabellenColumn)
                ' Only the art cell gets a new ClassTextelementFormatierung built from the
                ' column's formatting. Its choice list is set on this new object rather than on
                ' col.actFormatierung.
                txtF = New ClassTextelementFormatierung(col.actFormatierung)
                '-----------------
                txtF.actAuswahllisteDef = getNeueAuswahllisteDef(txtF.actAuswahllisteDef)
                ' getAuswahlliste reads the field from actFeld, so actFeld must already be created
                ' above for the list to match the row's field.
                txtF.actAuswahllisteDef.actListeSource = getAuswahlliste()
                '-----------------
                actArt = New ClassTabellenZelle(Me, 2, txtF, Nothing, db_Art)
                ' With no actBedingung there is no field yet, so art and von stay read-only until
                ' actFeld_changedx unlocks them.
                actArt.setUserSchreibschutz(actBedingung Is Nothing)
                Call addZelle(actArt, , 1)
                '-----------------
                col = CType(.actColumns.Item("von"), ClassTabellenColumn)
                actVon = New ClassTabellenZelle(Me, 3, col.actFormatierung, Nothing, db_Von)
                actVon.setUserSchreibschutz(actBedingung Is Nothing)
                Call addZelle(actVon, , 1)
                '-----------------
                col = CType(.actColumns.Item("bis"), ClassTabellenColumn)
                actBis = New ClassTabellenZelle(Me, 4, col.actFormatierung, Nothing, db_Bis)
                ' bis is editable only when the starting selection is bereich.
                actBis.setUserSchreibschutz(db_Art <> ClassBedingung.selektionsArt.bereich)
                Call addZelle(actBis, , 1)
                '-----------------
            End With
            '-----------------
        Catch ex As Exception
            '-------------------
            showError(ex, 0)
            '-------------------
        End Try
        '-----------------------------------------------------------------
    End Sub
    ''' <summary>
    ''' A field change discards the previous selection. For example, choosing a field sets art to
    ''' gleich, refreshes art's list for that field's type, clears von and bis, unlocks art and von,
    ''' and locks bis. Clearing the field sets art to Nothing, and art, von and bis all end locked.
    ''' </summary>
    Private Sub actFeld_changedx() Handles actFeld.changedx
        '-----------------------------------------------------------------
        Try
            '-----------------
            Dim db_Feld As String = nzStr(actFeld.getValueX)
            '-----------------
            If db_Feld = "" Then
                '-----------------
                actBedingung = Nothing
                ' If setValueX raises actArt.changedx, actArt_changedx runs updateSelFeld for the
                ' new art value, so the von and bis editors already fit it by the time they are
                ' cleared below.
                actArt.setValueX(Nothing)
                '-----------------
                actArt.setUserSchreibschutz(True)
                '-----------------
            Else
                '-----------------
                actBedingung = New ClassBedingung(db_Feld)
                actArt.setValueX(ClassBedingung.selektionsArt.gleich)
                ' The list is rebuilt after the value is set. getEigenschaft finds the new field
                ' through actFeld, so the list matches that field's property type.
                actArt.actFormatierung.actAuswahllisteDef.actListeSource = getAuswahlliste()
                '-----------------
                actArt.setUserSchreibschutz(False)
                '-----------------
            End If
            '-----------------
            actVon.setValueX(Nothing)
            ' This comes after the comparison is set, so the value cells end cleared, and the
            ' from-value locked only without a field, even if that set raises the comparison's
            ' change handler.
            actVon.setUserSchreibschutz(db_Feld = "")
            ' bis always ends cleared and locked after a field change; only a later art change to
            ' bereich unlocks it.
            actBis.setValueX(Nothing)
            actBis.setUserSchreibschutz(True)
            '-----------------
        Catch ex As Exception
            '-------------------
            showError(ex, 0)
            '-------------------
        End Try
        '-----------------------------------------------------------------
    End Sub
    Private Sub actArt_changedx() Handles actArt.changedx
        '-----------------------------------------------------------------
        Try
            '-----------------
            Dim altSelTyp As ClassAbfrageZeile.vonTyp = actSelTyp
            updateSelFeld(actVon)
            actSelTyp = altSelTyp
            updateSelFeld(actBis)
            '-----------------
            actVon.setUserSchreibschutz(False)
            actBis.setValueX(Nothing)
            ' CInt of Nothing gives 0, so an empty art compares as the enum's zero value here.
            actBis.setUserSchreibschutz(CInt(actArt.getValueX) <> ClassBedingung.selektionsArt.bereich)
            '-----------------
        Catch ex As Exception
            '-------------------
            showError(ex, 0)
            '-------------------
        End Try
        '-----------------------------------------------------------------
    End Sub
    ''' <summary>
    ''' Starts from the standard list and narrows it by the chosen field's property. The checks run
    ''' in order, so a JaNein data type wins over the Objekt or Kodierung kind, and both win over a
    ''' Text data type. For example, a property of kind Objekt with data type Text gets the
    ''' object/code list, not the text list.
    ''' </summary>
    Private Function getAuswahlliste() As ClassListeSource
        '-----------------------------------------------------------------
        Dim retListe As ClassListeSource = getStandardSelektionsArten()
        Dim actEigensch As ClassObjektEigenschaft
        '-----------------------------------------------------------------
        Try
            '-----------------
            actEigensch = getEigenschaft()
            ' With no field, or no property found for it, the standard list is returned unchanged.
            If actEigensch Is Nothing Then Exit Try
            '-----------------
            If actEigensch.actDatentypUser = dbFeldTyp.typJaNein Then
                '-----------------
                retListe = getBoolSelektionsArten()
                '-----------------
            ElseIf actEigensch.actTyp = eigenschaftTyp.Objekt Or
                   actEigensch.actTyp = eigenschaftTyp.Kodierung Then
                '-----------------
                retListe = getObjCodeSelektionsArten()
                '-----------------
            ElseIf actEigensch.actDatentypUser = dbFeldTyp.typText Then
                '-----------------
                retListe = getTextSelektionsArten()
                '-----------------
            End If
            '-----------------
        Catch ex As Exception
            '-------------------
            showError(ex, 0)
            '-------------------
        End Try
        '-----------------------------------------------------------------
        Return retListe
        '-----------------------------------------------------------------
    End Function
    ''' <summary>
    ''' Returns Nothing for an empty field or on an exception. Otherwise it returns whatever
    ''' actDefinition.findEigenschaft gives for the field name with True as its second argument.
    ''' </summary>
    Private Function getEigenschaft() As ClassObjektEigenschaft
        '-----------------------------------------------------------------
        Dim retEigensch As ClassObjektEigenschaft = Nothing
        '-----------------------------------------------------------------
        Try
            '-----------------
            Dim db_Feld As String = nzStr(actFeld.getValueX)
            '-----------------
            If db_Feld = "" Then Exit Try
            '-----------------
            retEigensch = CType(actTabelle, ClassTabelleFilterKriterien).actDefinition.findEigenschaft(db_Feld, True)
            '-----------------
        Catch ex As Exception
            '-------------------
            showError(ex, 0)
            '-------------------
        End Try
        '-----------------------------------------------------------------
        Return retEigensch
        '-----------------------------------------------------------------
    End Function
    ''' <summary>
    ''' Puts into one value cell the editor that fits the current art. A list-type selection gets a
    ''' ClassDataCollectionCtl over a new Collection, formel gets a text formatting with the
    ''' Texteditor command, and any other selection gets a field editor built from the chosen
    ''' property. The row height is then set to three style heights for a list and one otherwise, so
    ''' a style height of 20 gives 60 or 20.
    ''' </summary>
    Private Sub updateSelFeld(ByVal feld As ClassTabellenZelle)
        '-----------------------------------------------------------------
        Dim objCol As Collection = Nothing
        Dim dataCtl As ClassDataCollectionCtl = Nothing
        Dim actTxtF As ClassTextelementFormatierung
        Dim selType As ClassAbfrageZeile.vonTyp
        Dim db_Sel As ClassBedingung.selektionsArt
        Dim actAppl As ClassApplikationUI
        Dim actStyle As ClassTextStyle
        Dim newHeight As Double
        Dim actEigensch As ClassObjektEigenschaft
        '-----------------------------------------------------------------
        Try
            '-----------------
            With CType(actTabelle, ClassTabelleFilterKriterien)
                '-----------------
                actAppl = .actApplikationUI
                '-----------------
                db_Sel = CType(actArt.getValueX, ClassBedingung.selektionsArt)
                '-----------------
                Select Case True
                    '-----------------
                    Case ModulSelektion.vonIstCollection(db_Sel)
                        ' Select Case True takes the first case that holds, so any selection
                        ' accepted by vonIstCollection is treated as a list before the formel
                        ' check is reached.
                        selType = ClassAbfrageZeile.vonTyp.vonCollection
                        '-----------------
                    Case db_Sel = ClassBedingung.selektionsArt.formel
                        selType = ClassAbfrageZeile.vonTyp.vonFormel
                        '-----------------
                    Case Else
                        ' The kind found here is compared with actSelTyp next. When they are equal
                        ' the cell is left as it is, so its editor is kept across art changes of
                        ' the same kind.
                        selType = ClassAbfrageZeile.vonTyp.vonStandard
                        '-----------------
                End Select
                '-----------------
                If selType = actSelTyp Then Exit Try
                '-----------------
                actSelTyp = selType
                '-----------------
                actEigensch = getEigenschaft()
                '-----------------
                actStyle = actAppl.actStyleset.getTextStylex(ClassStyleSet.typTextStyles.styleDatenfeld)
                '-----------------
                If selType = ClassAbfrageZeile.vonTyp.vonCollection Then
                    '-----------------
                    objCol = New Collection()
                    '-----------------
                    actTxtF = New ClassTextelementFormatierung(actAppl, .actDefinition, actEigensch)
                    ' The inner formatting built from the property is made writable for the
                    ' collection control. The cell itself gets a separate text formatting labelled
                    ' Werteliste.
                    actTxtF.actSchreibschutz = False
                    '-----------------
                    dataCtl = New ClassDataCollectionCtl(actAppl, objCol, actTxtF)
                    dataCtl.Background = System.Windows.Media.Brushes.Transparent
                    '-----------------
                    actTxtF = New ClassTextelementFormatierung(actAppl, actStyle, dbFeldTyp.typText)
                    actTxtF.actBezeichnung = "Werteliste"
                    '-----------------
                    feld.actFormatierung = actTxtF
                    ' feld.actDatenUser and the control are given the same objCol object, so both
                    ' refer to one Collection.
                    feld.actDatenUser = objCol
                    feld.HorizontalContentAlignment = Windows.HorizontalAlignment.Stretch
                    feld.VerticalContentAlignment = Windows.VerticalAlignment.Stretch
                    '-----------------
                    newHeight = actAppl.actStyleset.actHöhe * 3
                    '-----------------
                Else
                    '-----------------
                    If selType = ClassAbfrageZeile.vonTyp.vonFormel Then
                        '-----------------
                        actTxtF = New ClassTextelementFormatierung(actAppl, actStyle, dbFeldTyp.typText)
                        actTxtF.actBezeichnung = "Formel"
                        actTxtF.actBefehl = getBefehl(actAppl.actApplikation, typBefehl.befehlTexteditor)
                        '-----------------
                    Else
                        '-----------------
                        actTxtF = New ClassTextelementFormatierung(actAppl, .actDefinition, actEigensch)
                        actTxtF.actSchreibschutz = False
                        '-----------------
                    End If
                    '-----------------
                    feld.HorizontalContentAlignment = Windows.HorizontalAlignment.Left
                    feld.VerticalContentAlignment = Windows.VerticalAlignment.Center
                    '-----------------
                    feld.actFormatierung = actTxtF
                    ' Setting actDatenUser to Nothing drops any Collection left from an earlier
                    ' list editor.
                    feld.actDatenUser = Nothing
                    '-----------------
                    newHeight = actAppl.actStyleset.actHöhe
                    '-----------------
                End If
                '-----------------
                setHeight(newHeight)
                ' setHeight acts on the whole row, so when von and bis are rebuilt one after the
                ' other, the later call sets the final height. Outside the list branch, dataCtl is
                ' still Nothing when it is passed to initContent.
                feld.initContent(dataCtl)
                '-----------------
            End With
            '-----------------
        Catch ex As Exception
            '-------------------
            showError(ex, 0)
            '-------------------
        End Try
        '-----------------------------------------------------------------
    End Sub
    ''' <summary>
    ''' Builds the result from what the cells hold now, not from actBedingung, so later edits are
    ''' included. An empty field yields a ClassBedingung built from an empty name, and an exception
    ''' returns Nothing.
    ''' </summary>
    Public Function getBedingung() As ClassBedingung
        '-----------------------------------------------------------------
        Dim retBed As ClassBedingung = Nothing
        '-----------------------------------------------------------------
        Try
            '-----------------
            Dim db_Feld As String = nzStr(actFeld.getValueX)
            ' Converting Nothing to the enum gives its zero value, so a cleared art cell is
            ' returned as that value rather than raising an error.
            Dim db_Art As ClassBedingung.selektionsArt = CType(actArt.getValueX, ClassBedingung.selektionsArt)
            Dim db_Von As Object = actVon.getValueX
            Dim db_Bis As Object = actBis.getValueX
            '-----------------
            retBed = New ClassBedingung(db_Feld) With
                     {.actArt = db_Art,
                      .actVon = db_Von,
                      .actBis = db_Bis
                     }
            '-----------------
        Catch ex As Exception
            '-------------------
            showError(ex, 0)
            '-------------------
        End Try
        '-----------------------------------------------------------------
        Return retBed
        '-----------------------------------------------------------------
    End Function
    '=====================================================================
End Class
