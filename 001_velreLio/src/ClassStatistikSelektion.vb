' Read-only three-column table (Art, Von, Bis) that lists the selection conditions of a query,
' shown next to a statistic. The constructor sets up one shared read-only text formatting, adds
' the columns, then walks the condition tree recursively. Each active condition becomes a
' ClassSelektionsZeile labelled with its property name. Sub-selections are visited with the
' property's sub-object definition and a dotted name prefix, and each level's extra condition text
' becomes a row of its own.
Option Compare Text
Imports dalteVio
Imports dalteVio.ClassBedingung
Imports elteTra
Imports elteTra.ModulDatentypen
Imports elteTra.ModulMeldung

Public Class ClassStatistikSelektion
    Inherits ClassTabelle

    ''' <summary>
    ''' Read-only text formatting shared by the rows for cells without a property-specific format.
    ''' </summary>
    Public actZelleFormatierung As ClassTextelementFormatierung

    'Konstruktor
    Public Sub New(applikationUI As ClassApplikationUI, def As ClassObjektDefinition, selektion As ClassBedingungen)
        MyBase.New("", applikationUI, False, False, "Feld", 0, False, 0, False, Windows.HorizontalAlignment.Left)
        '
        Try
            Dim textStyle As ClassTextStyle = applikationUI.actStyleset.getTextStylex(ClassStyleSet.typTextStyles.styleDatenfeld)
            Me.actZelleFormatierung = New ClassTextelementFormatierung(applikationUI, textStyle, dbFeldTyp.typText)
            Me.actZelleFormatierung.actSchreibschutz = True
            Me.spaltenEinfügen()
            Me.selektionsZeilenEinfügen(def, selektion, "")
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    Private Sub spaltenEinfügen()
        '
        Try
            Me.addColumn(New ClassTabellenColumn(Me, "Art", 100, True, dbFeldTyp.typText, False, ""), Nothing)
            Me.addColumn(New ClassTabellenColumn(Me, "Von", 100, True, dbFeldTyp.typText, False, ""), Nothing)
            Me.addColumn(New ClassTabellenColumn(Me, "Bis", 100, True, dbFeldTyp.typText, False, ""), Nothing)
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    Private Sub selektionsZeilenEinfügen(def As ClassObjektDefinition, selektion As ClassBedingungen, feldVorsatz As String)
        Dim actSelektionsZeile As ClassSelektionsZeile
        Dim selektionsBedingung As ClassBedingung
        Dim feldVorsatzAktuell As String
        Dim unterEigenschaftDef As ClassObjektDefinition
        Dim actEigenschaft As ClassObjektEigenschaft
        Dim feldInfo As String
        '
        Try
            For Each selektionsBedingung In selektion.actBedingungen
                ' The property is looked up before the kind check because sub-selections need it
                ' even when the condition itself selects nothing.
                actEigenschaft = def.findEigenschaft(selektionsBedingung.actGebundenAn, True)
                ' A condition of kind keineSelektion gets no row, but its sub-selection is still
                ' visited.
                If selektionsBedingung.actArt <> selektionsArt.keineSelektion Then
                    feldInfo = actEigenschaft.actBezeichnung
                    ' The prefix records the path through sub-objects; for example, prefix "Kunde"
                    ' and property "Ort" give the label "Kunde.Ort".
                    If feldVorsatz <> "" Then feldInfo = feldVorsatz & "." & feldInfo
                    actSelektionsZeile = New ClassSelektionsZeile(Me, feldInfo, def, actEigenschaft, selektionsBedingung, feldVorsatz, "")
                    Me.addZeile(actSelektionsZeile, Nothing)
                    ' Each row is added to the table before its cells are created.
                    actSelektionsZeile.createZellen()
                End If
                '
                If selektionsBedingung.actUnterSelektionBeziehung <> selektionBeziehung.keineSelektion Then
                    If Not IsNothing(selektionsBedingung.actUnterselektion) Then
                        unterEigenschaftDef = actEigenschaft.getUnterObjektDefinition(Nothing)
                        feldVorsatzAktuell = actEigenschaft.actBezeichnung
                        If feldVorsatz <> "" Then feldVorsatzAktuell = feldVorsatz & "." & feldVorsatzAktuell
                        ' The recursion depth follows the nesting of sub-selections, and the
                        ' prefix grows by one property name per level.
                        selektionsZeilenEinfügen(unterEigenschaftDef, selektionsBedingung.actUnterselektion, feldVorsatzAktuell)
                    End If
                End If
            Next
            'zusätzliche Bedingung in Zeile einfügen
            If selektion.actZusatzBedingung <> "" Then
                ' Label for the extra condition row, prefixed like the property rows at this
                ' level.
                feldInfo = "Zusatzselektion"
                If feldVorsatz <> "" Then feldInfo = feldVorsatz & "." & feldInfo
                actSelektionsZeile = New ClassSelektionsZeile(Me, feldInfo, Nothing, Nothing, Nothing, "", selektion.actZusatzBedingung)
                Me.addZeile(actSelektionsZeile, Nothing)
                actSelektionsZeile.createZellen()
            End If
            ' Runs at the end of every level, so nested calls also initialize the columns before
            ' the outer level adds further rows.
            Me.initSpalten(True)
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub
End Class
