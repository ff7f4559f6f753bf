' Shows a form-list window for either a single object record or a query. The constructor takes the
' object definition and info text from whichever one is given, then builds a ClassFormularListe
' and a FormularControl on top of it. show displays that control either modally or not. When the
' control closes, the handler drops the control and frees the list, so the wrapper no longer holds
' a window.
Option Compare Text
Imports System.Windows
Imports dalteVio
Imports dalteVio.ModulApplikationExt
Imports elteTra
Imports elteTra.ModulMeldung

Public Class ClassFormularListeFenster
    Private WithEvents actApplikationUI As ClassApplikationUI
    Private actFormularliste As ClassFormularListe
    Private WithEvents actFrm As FormularControl

    'Konstruktor
    Public Sub New(vaterFrm As Window, applikationUI As ClassApplikationUI, record As ClassObjektRecord, abfrage As ClassAbfrage, Optional regAbschnitt As String = "")
        '
        Try
            Me.actApplikationUI = applikationUI
            ' With neither a record nor a query, the constructor stops here: only the UI reference
            ' is set, and no list or window is created.
            If IsNothing(record) And IsNothing(abfrage) Then Exit Sub
            Dim definition As ClassObjektDefinition
            Dim textInfo As String
            ' A record takes precedence over the query when both are passed; the query path gets
            ' its definition through getAbfrageDef.
            If IsNothing(record) Then
                definition = getAbfrageDef(applikationUI.actApplikation, abfrage)
                textInfo = abfrage.getInfo
            Else
                definition = record.actDefinition
                textInfo = record.getKurzinfo
            End If
            ' An empty section name falls back to "FormDialog".
            If regAbschnitt = "" Then regAbschnitt = "FormDialog"
            Me.actFormularliste = New ClassFormularListe(applikationUI, record, abfrage, False, Nothing, True, 0, 0, False, 0, False, False)
            Me.actFrm = New FormularControl(regAbschnitt, applikationUI, "", Me.actFormularliste, definition.actBildIndex, True, textInfo, True, "")
            ' The parent window owns the control, while ShowInTaskbar still gives the control its
            ' own taskbar entry.
            Me.actFrm.Owner = vaterFrm
            Me.actFrm.ShowInTaskbar = True
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    'Form wird geschlossen
    Private Sub actFrm_Closed(sender As Object, e As System.EventArgs) Handles actFrm.Closed
        '
        Try
            ' The control reference is cleared before the list is freed.
            Me.actFrm = Nothing
            Me.actFormularliste.free()
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    'Fenster anzeigen
    Public Sub show(modal As Boolean)
        '
        Try
            If modal Then
                Me.actFrm.ShowDialog()
            Else
                Me.actFrm.Show()
            End If
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub
End Class
