' One bar of a statistic: the grouped value with its info text, count and sum, plus an info label
' whose double-click opens the entries behind the bar. The first double-click derives a drill-down
' query from the statistic's query that drops the grouping and limits the result to this bar's
' value. That query is kept in actAbfrage, reused on later double-clicks, and handed to the
' statistic through raiseOpenEintrag.
Imports dalteVio
Imports dalteVio.ClassBedingung
Imports elteTra.ModulDatentypen
Imports elteTra.ModulSql
Imports elteTra.ModulMeldung

Public Class ClassStatistikBalken
    Public actStatistik As ClassStatistik
    Public actWert As Object
    Public actInfo As String
    Public actAnzahl As Integer
    Public actSumme As Double

    Public WithEvents actInfoLbl As ClassLabel

    ''' <summary>
    ''' Cached drill-down query; it stays Nothing until the first successful double-click.
    ''' </summary>
    Public actAbfrage As ClassAbfrage = Nothing

    'Konstruktor
    Public Sub New(statistik As ClassStatistik, wert As Object, info As String, anzahl As Integer, summe As Double)
        Try
            actStatistik = statistik
            actWert = wert
            actInfo = info
            actAnzahl = anzahl
            actSumme = summe
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    Private Sub actInfoLbl_MouseDoubleClick(sender As Object, e As Windows.Input.MouseButtonEventArgs) Handles actInfoLbl.MouseDoubleClick
        Dim selektionsBedingung As ClassBedingung
        Dim selektion As String = ""
        '
        Try
            If IsNothing(Me.actAbfrage) Then
                Me.actAbfrage = New ClassAbfrage(Me.actStatistik.actAbfrage)
                ' An empty grouping field makes the derived query list single entries instead of
                ' groups.
                Me.actAbfrage.actStatistikFeld = "" 'keine Gruppierung
                Select Case Me.actStatistik.actStatistikEigenschaft.actDatentypUser
                    Case dbFeldTyp.typDatum, dbFeldTyp.typDatum
                        ' Date values are limited by the date grouping. For grouping field F, a
                        ' year bar with value 2021 gives "year(F)=2021", a month bar with a date
                        ' in March 2021 gives "year(F)=2021 AND month(F)=3", and a day bar
                        ' compares F with the date constant.
                        Select Case Me.actStatistik.actDatumTyp
                            Case statDatumTyp.jahr
                                selektion = "year(" & Me.actStatistik.actAbfrage.actStatistikFeld & ")=" & CInt(Me.actWert)

                            Case statDatumTyp.monat
                                Dim wertDatum As Date = CDate(Me.actWert)
                                selektion = "year(" & Me.actStatistik.actAbfrage.actStatistikFeld & ")=" & wertDatum.Year & " AND month(" & Me.actStatistik.actAbfrage.actStatistikFeld & ")=" & wertDatum.Month

                            Case statDatumTyp.tag
                                selektion = Me.actStatistik.actAbfrage.actStatistikFeld & "=" & sqlDateKonst(CDate(Me.actWert), True)

                        End Select
                        ' The date condition is ANDed onto the existing base selection text rather
                        ' than added as a condition object.
                        Me.actAbfrage.actSelektion.actGrundSelektion = appendBedingung(Me.actAbfrage.actSelektion.actGrundSelektion, selektion, "AND")
                    Case Else
                        ' Other types get an equality condition on the grouping field; if no
                        ' condition can be added, the cache stays empty and nothing is opened.
                        selektionsBedingung = Me.actAbfrage.actSelektion.actBedingungen.addBedingung(Me.actStatistik.actAbfrage.actStatistikFeld, 0)
                        If IsNothing(selektionsBedingung) Then
                            Me.actAbfrage = Nothing
                            Exit Sub
                        End If
                        selektionsBedingung.actArt = selektionsArt.gleich
                        selektionsBedingung.actVon = Me.actWert
                End Select
            End If
            e.Handled = True 'DoubleClick-Ereignis nicht in Tabellenzelle durchreichen, sonst öffnet sich sofort Editmodus, wenn Fokus dann gesetzt wird und Mausposition über der Zelle ist
            Me.actStatistik.raiseOpenEintrag(Me.actAbfrage)
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub
End Class
