' Builds an editable filter-criteria table for one object definition. It first registers four
' columns (field, selection kind, value, upper value) and then adds one row for each condition
' passed to the constructor. The choice list for the field column comes from
' getListeEigenschaften, which filters the definition's default properties once and caches the
' result in actListeEigenschaften. neueZeileEinfügen is the one route for adding rows: it handles
' the initial conditions and also, with focusSetzen, rows added later, which then get the caret in
' their field cell.
Imports System.Windows.Controls
Imports elteTra
Imports dalteVio

Public Class ClassTabelleFilterKriterien
    Inherits ClassTabelle

    ''' <summary>
    ''' Definition whose properties feed the field choice list; it must be set before insertColumns
    ''' runs, because building that list reads it.
    ''' </summary>
    Public actDefinition As ClassObjektDefinition
    ''' <summary>
    ''' Cache for the field choice list; it is Nothing until getListeEigenschaften first builds it
    ''' and is reused afterwards.
    ''' </summary>
    Private actListeEigenschaften As ClassListeSource

    Public Sub New(applikationUI As ClassApplikationUI, def As ClassObjektDefinition, bedingungen As Collection)
        MyBase.New("", applikationUI, False, True, "", 0, False, 0, False, System.Windows.HorizontalAlignment.Left)

        Try
            ' Order matters: actDefinition comes first because the field list reads it, then the
            ' columns, and the rows last, since neueZeileEinfügen looks up the cell keyed "feld",
            ' the key given to the first column.
            actDefinition = def
            insertColumns()
            insertZeilen(bedingungen)
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    Private Sub insertColumns()

        Try
            Dim txtFormat As ClassTextStyle
            Dim feldFormat As ClassTextelementFormatierung
            Dim column As ClassTabellenColumn

            ' All four columns share one data-field text style, but each gets its own formatting
            ' object so the bound key, caption and choice list stay separate per column.
            txtFormat = actApplikationUI.actStyleset.getTextStylex(ClassStyleSet.typTextStyles.styleDatenfeld)

            feldFormat = New ClassTextelementFormatierung(actApplikationUI, txtFormat, dbFeldTyp.typText)
            ' The field column offers only the properties that getListeEigenschaften lets through.
            feldFormat.actAuswahllisteDef = New ClassAuswahllisteDef(getListeEigenschaften)
            feldFormat.actGebundenAn = "feld"
            feldFormat.actBezeichnung = "Feld"
            column = New ClassTabellenColumn(Me, feldFormat, 100, True, False, "")
            addColumn(column, "feld")

            ' The selection kind is typed as a whole number and is picked from the standard
            ' selection kinds list.
            feldFormat = New ClassTextelementFormatierung(actApplikationUI, txtFormat, dbFeldTyp.typGanzeZahl)
            feldFormat.actAuswahllisteDef = New ClassAuswahllisteDef(getStandardSelektionsArten())
            feldFormat.actGebundenAn = "art"
            feldFormat.actBezeichnung = "Art"
            column = New ClassTabellenColumn(Me, feldFormat, 100, True, False, "")
            addColumn(column, "art")

            feldFormat = New ClassTextelementFormatierung(actApplikationUI, txtFormat, dbFeldTyp.typText)
            feldFormat.actGebundenAn = "von"
            feldFormat.actBezeichnung = "Wert"
            column = New ClassTabellenColumn(Me, feldFormat, 100, True, False, "")
            addColumn(column, "von")

            feldFormat = New ClassTextelementFormatierung(actApplikationUI, txtFormat, dbFeldTyp.typText)
            feldFormat.actGebundenAn = "bis"
            feldFormat.actBezeichnung = "Wert bis"
            column = New ClassTabellenColumn(Me, feldFormat, 100, True, False, "")
            addColumn(column, "bis")
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    Private Sub insertZeilen(bedingungen As Collection)

        Dim bedingung As ClassBedingung

        Try
            ' A missing condition collection means the table simply starts without rows.
            If bedingungen Is Nothing Then Exit Sub

            For Each bedingung In bedingungen
                ' Initial rows are added without moving focus.
                neueZeileEinfügen(False, bedingung)
            Next
         Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    Public Function getListeEigenschaften() As ClassListeSource
        ' If anything throws, for example because actDefinition is Nothing, the caller gets
        ' Nothing.
        getListeEigenschaften = Nothing

        Try

            ' The list is built lazily on the first call and cached, so the definition's
            ' properties are not read again on later calls.
            If actListeEigenschaften Is Nothing Then

                Dim eigenschaften As Collection = actDefinition.getDefaultEigenschaften
                Dim aktEigenschaft As ClassObjektEigenschaft

                actListeEigenschaften = New ClassListeSource(True)
                For Each aktEigenschaft In eigenschaften
                    ' A property is offered only if all four checks hold: standard type, not a
                    ' standard system field, selectable, and its bound name in the definition's
                    ' form order; e.g. a selectable standard property missing from actFormOrder is
                    ' left out.
                    If aktEigenschaft.actTyp = eigenschaftTyp.Standard And _
                       Not aktEigenschaft.actIsStandardSystemFeld And _
                       aktEigenschaft.istSelektierbar() And _
                       actDefinition.actFormOrder.Contains(aktEigenschaft.actGebundenAn) Then

                        actListeEigenschaften.addEintrag(aktEigenschaft.actGebundenAn, aktEigenschaft.actBezeichnung, False)

                    End If
                Next
            End If
            getListeEigenschaften = actListeEigenschaften
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Function

    Public Sub neueZeileEinfügen(focusSetzen As Boolean, Optional bedingung As ClassBedingung = Nothing)

        Try
            Dim zeile As ClassTabellenzeileFilterKriterium = New ClassTabellenzeileFilterKriterium(Me, bedingung)
            Dim zelle As ClassTabellenZelle
            ' The row is attached to the table before its cells are created; bedingung may be
            ' Nothing, which gives a fresh row.
            addZeile(zeile, Nothing)
            zeile.createZellen()

            ' Focus moves to the field cell only when the caller asks for it and that cell exists,
            ' e.g. for a row the user adds.
            If focusSetzen Then
                zelle = zeile.findZelle("feld")
                If Not zelle Is Nothing Then zelle.Focus()
            End If
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub
End Class
