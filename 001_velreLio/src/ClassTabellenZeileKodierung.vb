' One row of the encoding table, wrapping a single ClassKodierung. When the row is created it
' builds a read-only source cell and an editable target cell, using the formatting the table
' provides for each. Each change to the target cell is written straight back into the encoding
' object.
Imports elteTra

Public Class ClassTabellenZeileKodierung
    Inherits ClassTabellenZeile
    Private actKodierung As ClassKodierung
    Private WithEvents actZelleZielKodierung As ClassTabellenZelle

    Public Sub New(ByVal tabelle As ClassTabelleKodierung, kodierung As ClassKodierung)

        MyBase.New(tabelle, "", False, True, "")

        Try
            actKodierung = kodierung

        Catch ex As Exception
            showError(ex)
        End Try

    End Sub
    Private Sub ClassTabellenZeileOutlook_eventCreate() Handles Me.eventCreate
        Try
            Dim zeile As ClassTabellenZeileKodierung = Me
            ' Converts actTabelle to the encoding table type, which the constructor's parameter
            ' type guarantees.
            Dim tabelle As ClassTabelleKodierung = actTabelle
            Dim tf As ClassTextelementFormatierung

            tf = tabelle.findFormatierung("quellKodierung")
            Dim align As Windows.HorizontalAlignment = getAusrichtung(tf)

            Dim zelle As New ClassTabellenZelle(Me, 1, tf, Nothing, actKodierung.actQuellKodierung, "")
            zeile.addZelle(zelle, Nothing, 1, Nothing)

            tf = tabelle.findFormatierung("zielKodierung")
            align = getAusrichtung(tf)

            actZelleZielKodierung = New ClassTabellenZelle(Me, 2, tf, Nothing, actKodierung.actZielKodierung, "")
            zeile.addZelle(actZelleZielKodierung, Nothing, 1, Nothing)

        Catch ex As Exception
            showError(ex)
        End Try
    End Sub
    Private Sub actZelleZielKodierung_changedx() Handles actZelleZielKodierung.changedx

        Try

            ' Writes the value back on every change, so no separate save step is needed in this
            ' class.
            actKodierung.actZielKodierung = actZelleZielKodierung.getValueX

        Catch ex As Exception
            showError(ex)
        End Try
    End Sub
End Class
