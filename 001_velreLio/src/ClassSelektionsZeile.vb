' One row of the read-only selection table, describing either a single condition on an object
' property or, when no property is given, an extra free-text condition. The row keeps the
' definition, property, condition and field prefix passed in by ClassStatistikSelektion. It builds
' its cells only when eventCreate fires, filling the Art, Von and Bis columns from the condition.
Imports dalteVio
Imports dalteVio.ClassBedingung
Imports elteTra
Imports elteTra.ModulObjTypConst
Imports elteTra.ModulDatentypen
Imports elteTra.ModulMeldung

Public Class ClassSelektionsZeile
    Inherits ClassTabellenZeile

    Public actDef As ClassObjektDefinition
    Public actEigenschaft As ClassObjektEigenschaft
    Public actBedingung As ClassBedingung
    Public actFeldVorsatz As String
    ''' <summary>
    ''' Text of the extra condition; only rows without a property display it.
    ''' </summary>
    Public actZusatzBedingung As String

    'Konstruktor
    Public Sub New(tabelle As ClassStatistikSelektion, info As String, def As ClassObjektDefinition, eigenschaft As ClassObjektEigenschaft, bedingung As ClassBedingung, feldVorsatz As String, Optional zusatzBedingung As String = "")
        MyBase.New(tabelle, info, False, True, "")
        '
        Try
            Me.actDef = def
            Me.actEigenschaft = eigenschaft
            Me.actBedingung = bedingung
            Me.actFeldVorsatz = feldVorsatz
            Me.actZusatzBedingung = zusatzBedingung
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    'Zellen einfügen
    Private Sub ClassSelektionsZeile_eventCreate() Handles Me.eventCreate
        '
        Try
            Dim zellenWert As Object
            Dim actListeninhalte As ClassListeSource
            Dim actTabelle As ClassStatistikSelektion = CType(Me.actTabelle, ClassStatistikSelektion)
            Dim actZelle As ClassTabellenZelle
            ' A row without a property shows just the extra condition text in column 1, and
            ' addZelle receives 3 here instead of the 1 used for every other cell.
            If IsNothing(Me.actEigenschaft) Then
                actZelle = New ClassTabellenZelle(Me, 1, actTabelle.actZelleFormatierung, Nothing, Me.actZusatzBedingung, "")
                Me.addZelle(actZelle, Nothing, 3, Nothing)
            Else
                Dim actZelleEingabeElement As ClassTextelementFormatierung
                ' This formatting is built from the definition and property, so Von and Bis values
                ' appear in the property's own type. It is read-only, like the table's text
                ' formatting.
                Dim defaultZelleEingabeElement As ClassTextelementFormatierung = New ClassTextelementFormatierung(actTabelle.actApplikationUI, Me.actDef, Me.actEigenschaft)
                defaultZelleEingabeElement.actSchreibschutz = True
                'Selektionsart
                If Me.actEigenschaft.actDatentypUser = dbFeldTyp.typJaNein Then
                    actListeninhalte = getBoolSelektionsArten()
                ElseIf (Me.actEigenschaft.actTyp = eigenschaftTyp.Objekt Or Me.actEigenschaft.actTyp = eigenschaftTyp.Objekt) Then '2xobjekt: Objektcode und ID
                    actListeninhalte = getObjCodeSelektionsArten()
                ElseIf Me.actEigenschaft.actDatentypUser = dbFeldTyp.typText Then
                    actListeninhalte = getTextSelektionsArten()
                Else
                    actListeninhalte = getStandardSelektionsArten()
                End If
                actZelle = New ClassTabellenZelle(Me, 1, actTabelle.actZelleFormatierung, Nothing, actListeninhalte.codeToString(Me.actBedingung.actArt), "")
                Me.addZelle(actZelle, Nothing, 1, Nothing)
                'Von
                actZelleEingabeElement = actTabelle.actZelleFormatierung
                ' For in-list and not-in-list conditions, actVon is a Collection joined into one
                ' text such as "A; B; C" and shown with the table's plain text formatting. Other
                ' kinds show actVon as it is, with the property formatting.
                If Me.actBedingung.actArt = selektionsArt.inListe Or Me.actBedingung.actArt = selektionsArt.nichtInListe Then
                    'Collection in Liste wandeln
                    zellenWert = actTabelle.actApplikationUI.actApplikation.collectionToListeEx(Me.actEigenschaft, CType(Me.actBedingung.actVon, Collection), "; ")
                Else
                    actZelleEingabeElement = defaultZelleEingabeElement
                    zellenWert = Me.actBedingung.actVon
                End If
                actZelle = New ClassTabellenZelle(Me, 2, actZelleEingabeElement, Nothing, zellenWert, "")
                Me.addZelle(actZelle, Nothing, 1, Nothing)
                'Bis
                actZelleEingabeElement = actTabelle.actZelleFormatierung
                ' Bis stays empty unless the condition is a range with an upper bound; for
                ' example, both a range whose actBis is Nothing and an equality condition show "".
                If Not Me.actBedingung.actArt = selektionsArt.bereich Or IsNothing(Me.actBedingung.actBis) Then
                    zellenWert = ""
                Else
                    actZelleEingabeElement = defaultZelleEingabeElement
                    zellenWert = Me.actBedingung.actBis
                End If
                actZelle = New ClassTabellenZelle(Me, 3, actZelleEingabeElement, Nothing, zellenWert, "")
                Me.addZelle(actZelle, Nothing, 1, Nothing)
            End If
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub
End Class
