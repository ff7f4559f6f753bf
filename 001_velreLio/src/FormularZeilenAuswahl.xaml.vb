' Shows a WPF window in which the user picks records from a table filled by a query, and returns
' the picked records in the public actRecords field. The constructor only stores the options. The
' table is built once the content has rendered, and its dataLoaded event then sets the initial
' marks. OK, or opening a row in single-row mode, fills actRecords and closes the window. The
' module function opens the window through openForm, reads actRecords straight after that call
' returns, and wraps a non-empty result in a ClassObjektRecordStreamer, after an optional
' confirmation.
Option Compare Text

Imports System.Windows

Imports dalteVio
Imports elteTra

Public Class FormularZeilenAuswahl

	''' <summary>
	''' Only btnOK_Click and selectZeile assign this field. Cancelling or closing the window without
	''' OK leaves it Nothing, so callers must test for Nothing as well as for Count = 0.
	''' </summary>
	Public actRecords As ClassObjektRecordset = Nothing

	Private actApplikationUI As ClassApplikationUI
	''' <summary>
	''' Declared WithEvents so that the dataLoaded and openTabellenZeile handlers below are
	''' attached. It stays Nothing until ContentRendered, so clicking a button before then ends in
	''' the Catch block.
	''' </summary>
	Private WithEvents actTabelle As ClassTabelleDb
	Private actAbfrage As ClassAbfrage

	Private actAlleFelderExportieren As Boolean
	Private actSerienbriefAusschlußBerücksichtigen As Boolean
	Private actExportLimit As Integer
	Private actDefaultMarke As Boolean
	Private actFilterAktiviert As Boolean
	Private actNurEineZeileWählbar As Boolean
	''' <summary>
	''' Read as a 1-based Collection. Item(1) is the row that gets the focus after loading.
	''' </summary>
	Private actMarkierteZeilen As Collection
	Private actKeineZeileErlaubt As Boolean
	Private actNurKurzinfos As Boolean

	Public Sub New(ByVal fensterTitel As String,
				   ByVal bildIndex As String,
				   ByVal applikationUI As ClassApplikationUI,
				   ByVal abfrage As ClassAbfrage,
				   ByVal alleFelderExportieren As Boolean,
				   ByVal serienbriefAusschlußBerücksichtigen As Boolean,
				   Optional ByVal exportLimit As Integer = -1,
				   Optional ByVal defaultMarke As Boolean = True,
				   Optional ByVal filterAktiviert As Boolean = True,
				   Optional ByVal nurEineZeileWählbar As Boolean = False,
				   Optional ByVal markierteZeilen As Collection = Nothing,
				   Optional ByVal keineZeileErlaubt As Boolean = True,
				   Optional ByVal nurKurzinfos As Boolean = False)

		' This call is required by the designer.
		Try
			InitializeComponent()

			' The Closed handler calls this again with the same key "ZeilenAuswahl" but False as
			' the third argument, so the two calls must keep the same key.
			checkWindowSize(Me, "ZeilenAuswahl", True, True, 0)

			' Topmost is held only until the content has rendered, where it is set back to False.
			Me.Topmost = True

			If bildIndex <> "" Then Me.Icon = getWindowIcon(bildIndex)
			Me.Title = fensterTitel

			actAbfrage = abfrage
			actApplikationUI = applikationUI

			actAlleFelderExportieren = alleFelderExportieren
			actSerienbriefAusschlußBerücksichtigen = serienbriefAusschlußBerücksichtigen
			actExportLimit = exportLimit
			actDefaultMarke = defaultMarke
			actFilterAktiviert = filterAktiviert
			actNurEineZeileWählbar = nurEineZeileWählbar
			actMarkierteZeilen = markierteZeilen
			actKeineZeileErlaubt = keineZeileErlaubt
			actNurKurzinfos = nurKurzinfos

		Catch ex As Exception
			showError(ex, 0, "")
		End Try
	End Sub

	Private Sub FormularZeilenAuswahl_ContentRendered(sender As Object, e As EventArgs) Handles Me.ContentRendered
		Try
			' The table is built here rather than in the constructor. The seventh argument is the
			' inverse of single-row mode, and the last three pass on the marking, filter and
			' short-info options.
			actTabelle = New ClassTabelleDb(actApplikationUI, actAbfrage, True, False, 0, False, Not actNurEineZeileWählbar, False, True, actDefaultMarke, actFilterAktiviert, actNurKurzinfos)
			actBorderDaten.Child = actTabelle
			Me.Topmost = False

		Catch ex As Exception
			showError(ex, 0, "")
		End Try
	End Sub

	Private Sub FormularZeilenAuswahl_Closed(sender As Object, e As EventArgs) Handles Me.Closed
		Try
			checkWindowSize(Me, "ZeilenAuswahl", False, True, 0)

		Catch ex As Exception
			showError(ex, 0, "")
		End Try
	End Sub

	Private Sub btnHilfe_Click(sender As Object, e As RoutedEventArgs) Handles btnHilfe.Click
		Try
			openHelp(actApplikationUI.actApplikation.actApplHilfeDatei, "FormularZeilenAuswahl")

		Catch ex As Exception
			showError(ex, 0, "")
		End Try
	End Sub


	Private Sub btnAbbruch_Click(sender As Object, e As RoutedEventArgs) Handles btnAbbruch.Click
		Try
			Me.Close()

		Catch ex As Exception
			showError(ex, 0, "")
		End Try
	End Sub


	Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs) Handles btnOK.Click
		Try
			' In single-row mode only the current row counts. Otherwise the marked rows are read
			' up to actExportLimit, which defaults to -1.
			If actNurEineZeileWählbar Then
				selectZeile(actTabelle.getActTabellenZeile)

			Else
				actRecords = actTabelle.getObjektInstanz(actExportLimit, False)
			End If

			' If an empty result is not allowed, the window stays open so the user can choose
			' again. actRecords then already holds the empty set.
			If Not actKeineZeileErlaubt AndAlso actRecords.Count = 0 Then
				aBMsgBox("Bitte wählen Sie mindestens einen Datensatz aus!", "", "", "", False, MessageBoxImage.None, False)
				Exit Sub
			End If

			Me.Close()


		Catch ex As Exception
			showError(ex, 0, "")
		End Try
	End Sub


	Private Sub selectZeile(ByVal tabellenzeileDb As ClassTabellenZeileDb)
		Try
			actRecords = New ClassObjektRecordset(actApplikationUI.actApplikation, actTabelle.actDef, Nothing)

			' The record always comes from the table's current row. The argument passed in is
			' replaced here, and a missing current row gives an empty recordset.
			tabellenzeileDb = actTabelle.getActTabellenZeile
			If Not tabellenzeileDb Is Nothing Then actRecords.Add(tabellenzeileDb.actZeile)

		Catch ex As Exception
			showError(ex, 0, "")
		End Try
	End Sub


	Private Sub actTabelle_dataLoaded() Handles actTabelle.dataLoaded
		Try
			' Preset marks take precedence. The serial-letter exclusion pass below runs only when
			' no preset rows were given.
			If Not actMarkierteZeilen Is Nothing AndAlso actMarkierteZeilen.Count > 0 Then
				actTabelle.markiereZeilen(False)
				actTabelle.markiereZeilenDb(actMarkierteZeilen)
				Dim selectedZeile As ClassTabellenZeileDb = actTabelle.findZeile(nzStr(actMarkierteZeilen.Item(1)), "")
				If Not selectedZeile Is Nothing Then selectedZeile.focus("")

				'serienbriefausschluß überprüfen (für Folgeserie)
			ElseIf actTabelle.actDef.actIDRootObjekt = ModulObjTypConst.IDObjektAdressen And actSerienbriefAusschlußBerücksichtigen Then
				For Each tabellenZeileBasis As ClassTabellenZeileBasis In actTabelle.actZeilen
					If tabellenZeileBasis.actTyp = ClassTabellenZeileBasis.typZeile.zeile Then
						Dim tabellenzeileDb As ClassTabellenZeileDb = tabellenZeileBasis
						Dim recbRecord As ClassObjektRecord = tabellenzeileDb.actZeile
						' A row without a record is skipped, and the pass goes on with the
						' next row.
						If recbRecord Is Nothing Then Continue For

						' Only rows whose record has the flag set lose their mark. All other rows
						' keep the default mark chosen by actDefaultMarke.
						If CBool(recbRecord.getValue("SerienbriefAusschluß")) Then tabellenzeileDb.setMarke(False)
					End If
				Next
			End If


		Catch ex As Exception
			showError(ex, 0, "")
		End Try
	End Sub


	Private Sub actTabelle_openTabellenZeile(ByVal tabellenZeile As ClassTabellenZeile) Handles actTabelle.openTabellenZeile
		Try
			' In multi-row mode, opening a row does nothing here, so selection goes only through
			' OK.
			If Not actNurEineZeileWählbar Then Exit Sub

			selectZeile(tabellenZeile)
			Me.Close()


		Catch ex As Exception
			showError(ex, 0, "")
		End Try
	End Sub


	Private Sub btnAbfrageAssistent_Click(sender As Object, e As RoutedEventArgs) Handles btnAbfrageAssistent.Click
		Try
			actTabelle.menuAbfrageAssistent()

		Catch ex As Exception
			showError(ex, 0, "")
		End Try
	End Sub

End Class

Public Module ModulZeilenAuswahl

	Public Function getRecordStreamerFromZeilenAuswahl(ByVal fensterTitel As String,
									   ByVal def As ClassObjektDefinition,
									   ByVal applikationUI As ClassApplikationUI,
									   ByVal abfrage As ClassAbfrage,
									   ByVal alleFelderExportieren As Boolean,
									   ByVal serienbriefAusschlußBerücksichtigen As Boolean,
									   ByVal owner As Window,
									   Optional ByVal paketGröße As Integer = 500,
									   Optional ByVal bestätigungInfo As String = "",
									   Optional ByVal bestätigungText As String = "LÖSCHEN") _
	As ClassObjektRecordStreamer

		Dim recordStreamer As ClassObjektRecordStreamer = Nothing

		Try
			' Passes no export limit (-1), default marks, an active filter and multi-row
			' selection. keineZeileErlaubt keeps its default True, so OK with nothing marked
			' closes the window and this function returns Nothing.
			Dim formZeilenAuswahl As New FormularZeilenAuswahl(fensterTitel, def.actBildIndex, applikationUI, abfrage, alleFelderExportieren, serienbriefAusschlußBerücksichtigen, -1, True, True, False)
			openForm(formZeilenAuswahl, owner, True)
			' Cancel or an empty selection returns Nothing, and no confirmation is asked for.
			If formZeilenAuswahl.actRecords Is Nothing OrElse formZeilenAuswahl.actRecords.Count = 0 Then Exit Function

			If bestätigungInfo <> "" Then
				' The confirmation is asked only when bestätigungInfo is not empty. If the user
				' declines, the function returns Nothing.
				If Not bestätigungEx(bestätigungInfo, bestätigungText) Then Exit Function
			End If

			' Records are streamed in packets of paketGröße, which is 500 by default.
			recordStreamer = New ClassObjektRecordStreamer(applikationUI.actApplikation, def, formZeilenAuswahl.actRecords, "*", paketGröße, abfrage.actSelektion.actDelAuswahl)

		Catch ex As Exception
			showError(ex, 0, "")
		End Try

		Return recordStreamer
	End Function

End Module
