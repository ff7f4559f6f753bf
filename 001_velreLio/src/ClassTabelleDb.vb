' Shows the result of a database query as a table with optional group title rows and sum footers,
' and offers the menu actions that change and reload that query. Loading runs in three stages. A
' background worker fetches only IDs and the group field, and its completion handler builds data,
' group and footer rows on the UI thread. When the base table asks for visible rows, a second
' worker fetches their remaining fields in one batch, and its completion handler creates their
' cells. Footer sums are queued and computed on a third worker, with each result sent back through
' the Dispatcher. A timer-driven popup shows a detail form for the row under the pointer.
Option Compare Text
Option Explicit On
Option Strict On

Imports System.ComponentModel
Imports System.Threading
Imports System.Windows.Controls.Primitives
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Threading
Imports elteTra.ModulObjTypConst
Imports dalteVio.ModulSelektionEx
Imports dalteVio.ModulObjektDefinitionEx
Imports elteTra.ClassObjektServer
Imports elteTra.ModulDatentypen
Imports dalteVio
Imports elteTra
Imports elteTra.ClassObjektErgebnisse
Imports System.Xml.XPath
Imports elteTra.ModulSortierung
Imports dalteVio.ClassStandardErgebnisse
Imports System.Drawing.Printing
Imports ActiproSoftware.Windows.Controls.Ribbon


''' <summary>
''' Inherits the row, column, current-cell and free handling from ClassTabelle; this class adds the
''' query, the loading and the query-based menu actions.
''' </summary>
Public Class ClassTabelleDb
	Inherits ClassTabelle

	''' <summary>
	''' Object definition of the current query; updateListe only replaces it with a definition that
	''' has the same actIDHauptGruppe.
	''' </summary>
	Public actDef As ClassObjektDefinition
	Public actAbfrage As ClassAbfrage
	''' <summary>
	''' Passed unchanged to both load calls as the record limit; it defaults to 0 in the
	''' constructor.
	''' </summary>
	Public actMaxDatensätze As Integer
	Public actSchreibschutz As Boolean = False
	Public actZeileToolTip As String
	Public actShowAbleitungInfo As Boolean
	''' <summary>
	''' Counts data rows only, not group or footer rows; it numbers rows from 1 and is set back to 0
	''' by reset.
	''' </summary>
	Public actAnzahlDb As Integer = 0
	''' <summary>
	''' Recomputed from the columns on every doUpdateListe; it decides whether footer rows are added
	''' during load and in insertZeile.
	''' </summary>
	Public actHatSummen As Boolean
	Public actShowKurzinfos As Boolean
	Public actFilterAktiviert As Boolean
	''' <summary>
	''' Set on the worker thread from the query's group field, and Nothing when the query is
	''' ungrouped.
	''' </summary>
	Public actGruppeEigenschaft As ClassObjektEigenschaft
	''' <summary>
	''' Loading label placed in the row grid while actBwInit runs; hideInfoCtl removes it.
	''' </summary>
	Private actInfoCtl As ClassLabel
	Private WithEvents actBwInit As BackgroundWorker = Nothing
	Public actKontextMenu As ClassContextMenuTabelleDb
	''' <summary>
	''' Row whose detail popup is pending or shown; freePopup clears it.
	''' </summary>
	Private actPopUpTabellenZeile As ClassTabellenZeileDb = Nothing
	Private WithEvents actPopupTimer As System.Timers.Timer = Nothing
	Private actPopupWin As Popup = Nothing
	Private actFrm As ClassFormular = Nothing
	''' <summary>
	''' Snapshot written in actBwInit_DoWork and read in its completion handler, so rows are built
	''' with the group and definition the load actually ran with.
	''' </summary>
	Private actTempRstDaten As ClassObjektRecordset
	Private actTempGruppe As String
	Private actTempDef As ClassObjektDefinition
	Private WithEvents actBwSumme As New BackgroundWorker
	''' <summary>
	''' Sums waiting for calculation, keyed by summe.actID; startBWSummen moves the whole set into
	''' actTempSummenAktion, so requests made during a run wait for the next run.
	''' </summary>
	Private actTempSummenNochBerechnen As New Collection
	Private actTempSummenAktion As Collection
	Private actPrintNummerierungDx As Double
	Private actPrintPara As ClassPrintPara
	Private WithEvents actBwCreateZeile As BackgroundWorker
	''' <summary>
	''' Rows handed from loadAndShowZeilen to the actBwCreateZeile worker and its completion
	''' handler.
	''' </summary>
	Private actTempZeilen As Collection
	''' <summary>
	''' True after the columns are rebuilt; the first finished row creation then calls
	''' initSpalten(False) once and clears it.
	''' </summary>
	Private actInitSpaltenBreite As Boolean = True

	''' <summary>
	''' Width of the extra "Info" column added when showAbleitungInfo is set.
	''' </summary>
	Public Const ableitungInfoWidth As Integer = 300
	Public Event dataLoaded()
	Public Event updated()
	Public Event zeilenCreated()

	''' <param name="abfrage">Abfrage mit folgenden Parametern:
	''' actInfo,actIDObjekt,actSelektion</param>
	''' <param name="maxDatensätze">Nur die ersten n Datensätze laden</param>
	Public Sub New(applikationUI As ClassApplikationUI, abfrage As ClassAbfrage, Optional ByVal schreibschutz As Boolean = False, Optional ByVal zeileÖffenbar As Boolean = False, Optional ByVal maxDatensätze As Integer = 0,
				   Optional ByVal showAbleitungInfo As Boolean = False, Optional ByVal showMarke As Boolean = False, Optional ByVal dummy As Boolean = False, Optional ByVal showContextMenu As Boolean = True,
				   Optional defaultMarke As Boolean = False, Optional filterAktiviert As Boolean = True, Optional nurKurzinfos As Boolean = False)

		' The base table gets the query's info text and the marker options; the rest of the setup
		' happens here, and the constructor ends by starting the first load.
		MyBase.New(abfrage.getInfo, applikationUI, True, True, "", 0, showMarke, 0, defaultMarke)

		' Edits are saved when focus leaves only if the table is not read-only.
		actSaveOnLostFocus = Not schreibschutz
		actDef = applikationUI.actApplikation.getObjektDefinition(abfrage.actIDObjekt, True)
		actAbfrage = abfrage
		actSchreibschutz = schreibschutz
		actMaxDatensätze = maxDatensätze
		actShowAbleitungInfo = showAbleitungInfo
		actFilterAktiviert = filterAktiviert
		actShowKurzinfos = nurKurzinfos

		' Only the tooltip text depends on zeileÖffenbar here.
		If zeileÖffenbar Then
			actZeileToolTip = "Datensatz per Doppelklick öffnen"
		Else
			actZeileToolTip = ""
		End If

		' With showContextMenu False, actKontextMenu stays Nothing.
		If showContextMenu Then
			actKontextMenu = New ClassContextMenuTabelleDb(Me)
			ContextMenu = actKontextMenu
		End If

		' Builds the columns and starts the background load; rows appear later, when actBwInit
		' completes and dataLoaded is raised.
		doUpdateListe(True)

	End Sub

	''' <summary>
	''' Aktualisiert die Tabelle bezüglich einer geänderten Abfrage
	''' </summary>
	''' <param name="abfrage">Nothing, wenn die vorhandene Abfrage verwendet werden soll</param>
	Public Function updateListe(abfrage As ClassAbfrage, filterAktiviert As Boolean, inclSpalten As Boolean) As Boolean
		' Passing Nothing keeps the current query. A new query is refused with a message, and
		' False returned, unless its definition has the same main group as the current one. True
		' means the reload was started, not that the data is already there.
		Dim def As ClassObjektDefinition
		Dim ergBoo As Boolean

		updateListe = False

		Try

			' The current row is cleared first because doUpdateListe deletes all rows.
			If Not getActTabellenZeile() Is Nothing Then clearActZeile()
			If Not abfrage Is Nothing Then
				def = actApplikationUI.actApplikation.getObjektDefinition(abfrage.actIDObjekt, True)
				ergBoo = (def.actIDHauptGruppe = actDef.actIDHauptGruppe)
				If Not ergBoo Then
					aBMsgBox("Ungültige Abfrage!", "", "", "", False, MessageBoxImage.None, False)
					Exit Function
				End If
				actAbfrage = abfrage
				actDef = def
			End If

			' Stored before the reload because actBwInit_DoWork reads actFilterAktiviert to choose
			' the selection and the search values.
			actFilterAktiviert = filterAktiviert
			doUpdateListe(inclSpalten)
			' Raised right after the load is started, before any row exists.
			RaiseEvent updated()

			updateListe = True

		Catch ex As Exception
			showError(ex, 0, "")
		End Try

	End Function

	''' <summary>
	''' Removes all rows and sets the data-row counter back to 0; columns stay.
	''' </summary>
	Public Sub reset()

		Try
			deleteZeilen()
			actAnzahlDb = 0
		Catch ex As Exception
			showError(ex, 0, "")
		End Try

	End Sub

	''' <summary>
	''' Stops any running load, removes the rows, optionally rebuilds the columns, shows a loading
	''' label and starts actBwInit. Because actBwInit is declared WithEvents, assigning the new
	''' worker detaches the handlers from the old one, so a load that was cancelled no longer fills
	''' the table.
	''' </summary>
	Public Sub doUpdateListe(inclSpalten As Boolean)
		Dim textStyle As ClassTextStyle

		Try
			' evtl. laufenden Thread abbrechen
			If Not actBwInit Is Nothing Then
				' hideInfoCtl runs before the cancel so the old label is gone before the new one
				' is added.
				If actBwInit.IsBusy Then
					hideInfoCtl()
					actBwInit.CancelAsync()
				End If
			End If

			' Alter Inhalt löschen
			reset()

			' A full rebuild takes the columns from the query's conditions; the group field is
			' passed so feldAnzeigen can decide about that column.
			If inclSpalten Then
				' Komplette Liste neu aufbauen
				resetColumns()
				actDummyCol = False
				insertAbfrageColumns(actDef, actAbfrage.actSelektion.actBedingungen, actAbfrage.actGruppe, "", "", True, False, actAbfrage.actReihenfolgeSpalten)
				' The Info column is a read-only memo column and is always the last one.
				If actShowAbleitungInfo Then
					addColumn(New ClassTabellenColumnDb(Me, dbFeldTyp.typMemo, actDef, Nothing, Nothing, True, "Info",
																			  ableitungInfoWidth, False, True), Nothing)
				End If
				actInitSpaltenBreite = True
			End If

			' Evaluated also when the columns are kept, because it depends on the columns only.
			actHatSummen = hatSummenSpalten()

			If inclSpalten Then
				' Both scroll views go back to the left edge, so a rebuilt header and the rows
				' stay aligned.
				actColumnsCtl.ScrollToHorizontalOffset(0)
				actZeilenCtl.ScrollToHorizontalOffset(0)
			End If

			' Info-Text im Inhalt der Liste
			textStyle = actApplikationUI.actStyleset.getTextStylex(ClassStyleSet.typTextStyles.styleFeldBezeichnung)
			actInfoCtl = New ClassLabel("'" & actAbfrage.getInfo & "'-Liste wird geladen ...", HorizontalAlignment.Left, textStyle,
													 Nothing)
			actInfoCtl.VerticalAlignment = VerticalAlignment.Top
			' The label spans all columns; with no columns it stays in the first grid column.
			If actColumns.Count > 0 Then Grid.SetColumnSpan(actInfoCtl, actColumns.Count)
			actZeilenCtl.actGrid.Children.Add(actInfoCtl)
			' Im Hintergrund Thread starten, um die Datensätze zu laden
			actBwInit = New BackgroundWorker()
			actBwInit.WorkerSupportsCancellation = True
			actBwInit.RunWorkerAsync()

		Catch ex As Exception
			showError(ex, 0, "")
		End Try

	End Sub

	''' <summary>
	''' Runs on the worker thread and only fetches data; every UI change is left to the completion
	''' handler. If the group property is not found, a message is shown and actTempRstDaten stays
	''' Nothing, so no rows are built.
	''' </summary>
	Private Sub actBwInit_DoWork(sender As Object, e As DoWorkEventArgs) Handles actBwInit.DoWork

		Try
			SyncLock Me
				actTempRstDaten = Nothing
				actTempGruppe = actAbfrage.actGruppe
				actTempDef = actDef
				' Gruppen-Eigenschaft laden
				If actTempGruppe = "" Then
					actGruppeEigenschaft = Nothing
				Else
					actGruppeEigenschaft = actTempDef.findEigenschaft(actTempGruppe, True)
					If actGruppeEigenschaft Is Nothing Then
						aBMsgBox("Gruppe '{Info1}' nicht gefunden!", actTempGruppe, "", "", False, MessageBoxImage.None, False)
						Exit Sub
					End If
				End If

				' Datensätze laden
				Dim abfrage As String
				Dim sel As ClassSelektion
				Dim suchwerte As Collection

				' With the filter off, only the base selection and the deletion choice are kept,
				' and the search values are dropped.
				If actFilterAktiviert Then
					sel = actAbfrage.actSelektion
					suchwerte = actAbfrage.actSuchWerte
				Else
					sel = New ClassSelektion(actAbfrage.actSelektion.actGrundSelektion, Nothing, actAbfrage.actSelektion.actDelAuswahl)
					suchwerte = Nothing
				End If

				' The short-info path uses loadRecordsKurzinfo; the normal path asks only for the
				' ID fields and the group field.
				If actShowKurzinfos Then
					actTempRstDaten = loadRecordsKurzinfo(actApplikationUI.actApplikation, actTempDef, actTempGruppe, sel, actAbfrage.getFullSortierung, actMaxDatensätze, True)
				Else
					' The other fields are fetched later, per visible row, by loadZeilen for
					' records that are not fully loaded.
					abfrage = "system_ID,system_idObject"
					If actTempGruppe <> "" Then
						abfrage = abfrage & "," & actTempGruppe
					End If
					actTempRstDaten = actApplikationUI.actApplikation.loadRecords(actTempDef, abfrage, sel, actAbfrage.getFullSortierung, actMaxDatensätze,
																																		True, suchwerte)
				End If
			End SyncLock


		Catch ex As Exception
			showError(ex, 0, "")
		End Try

	End Sub

	'Liste wird asynchron geladen und aufgebaut
	Private Sub actBwInit_RunWorkerCompleted(sender As Object, e As RunWorkerCompletedEventArgs) Handles actBwInit.RunWorkerCompleted
		' Builds the rows on the UI thread from the records fetched by DoWork. A group starts at
		' every change of the group value between consecutive records, so a value that comes back
		' later opens a second group. Example for values A, A, B with sums: title A, row 1, row 2,
		' footer A, title B, row 3, then footer B after the loop.
		Dim rst As ClassObjektRecordset
		Dim gruppe As ClassTabellenGruppeDb = Nothing
		Dim zeile As ClassTabellenZeileDb
		Dim fuss As ClassTabellenFussDb
		Dim wert As Object
		Dim titel As String
		Dim expanded As Boolean


		Try

			' Falls Tabelle schon verworfen ist, nicht mehr weitermachen
			If isFree() Then Exit Sub

			' Groups start collapsed only if the definition asks for it and a group field is set;
			' an ungrouped list is always expanded.
			expanded = Not actTempDef.actGruppenSchließen Or actTempGruppe = ""
			hideInfoCtl()

			' Nothing when DoWork stopped early or failed.
			rst = actTempRstDaten
			If IsNothing(rst) Then
				Exit Sub
			End If
			For Each record As ClassObjektRecord In rst

				If actTempGruppe <> "" Then
					' Gruppenfeld auswerten
					wert = record.getValue(actTempGruppe)
					titel = record.getText(actTempGruppe, False)

					' Values are compared as strings through nzStr and, under Option Compare Text,
					' without regard to case, so "abc" and "ABC" stay in one group.
					If gruppe Is Nothing OrElse nzStr(wert) <> nzStr(gruppe.actGruppenWert) Then
						' A footer closes a group only when there are sum columns.
						If Not gruppe Is Nothing And actHatSummen Then
							' Vorherige Gruppe mit Fuss abschliessen
							fuss = New ClassTabellenFussDb(Me, gruppe.actGruppenWert, expanded)
							addZeile(fuss, Nothing)
						End If
						' Neue Gruppe beginnen mit Titel-Zeile
						gruppe = New ClassTabellenGruppeDb(Me, wert, titel, expanded)
						addZeile(gruppe, Nothing)
					End If
				End If

				' Zeile einfügen
				zeile = New ClassTabellenZeileDb(Me, record, expanded)
				' Numbers run across groups: the third record gets 3 whether or not a group title
				' came before it.
				zeile.actZeilenNr = actAnzahlDb + 1
				addZeile(zeile, Nothing)
				actAnzahlDb += 1

			Next

			' No footer is added for an empty result. An ungrouped list gets a single grand-total
			' footer whose group value is Nothing.
			If actHatSummen And actAnzahlDb > 0 Then
				If actTempGruppe <> "" Then
					If Not gruppe Is Nothing Then
						' Letzte Gruppe mit Fuss abschliessen
						fuss = New ClassTabellenFussDb(Me, gruppe.actGruppenWert, expanded)
						addZeile(fuss, Nothing)
					End If
				Else
					' Liste ohne Gruppen
					' Gesamt-Summen anfügen
					fuss = New ClassTabellenFussDb(Me, Nothing, expanded)
					addZeile(fuss, Nothing)
				End If
			End If

			' Cleared so that doUpdateListe sees no running load.
			actBwInit = Nothing

			' Zeilen zum Anzeigen anfordern
			createSichtbareZeilen()

			' Raised after all rows exist; their cells may still be in creation.
			RaiseEvent dataLoaded()

		Catch ex As Exception
			showError(ex, 0, "")
		End Try

	End Sub

	''' <summary>
	''' Removes the loading label if one is shown; calling it twice does nothing.
	''' </summary>
	Private Sub hideInfoCtl()

		Try

			If actInfoCtl Is Nothing Then Exit Sub
			actZeilenCtl.actGrid.Children.Remove(actInfoCtl)
			actInfoCtl = Nothing

		Catch ex As Exception
			showError(ex, 0, "")
		End Try

	End Sub


	''' <summary>
	''' Adds one column per shown condition and calls itself for the conditions of a shown
	''' sub-object. The header and binding get the parent's text and binding plus "." as prefix, so
	''' a field under a condition named "Kunde" gets a header starting with "Kunde.". Sub-object
	''' columns never sum and are always read-only, because the recursion passes False and True for
	''' those parameters.
	''' </summary>
	Public Sub insertAbfrageColumns(def As ClassObjektDefinition, selektion As ClassBedingungen, gruppenFeld As String, bezeichnungVorsatz As String,
																	 boundOnVorsatz As String, inclSummen As Boolean, schreibschutz As Boolean, reihenfolgeSpalten As Collection)
		Dim eig As ClassObjektEigenschaft
		Dim bed As ClassBedingung
		Dim bezeichnung As String
		Dim breite As Double
		Dim boundOn As String
		Dim col As ClassTabellenColumnDb
		Dim sumOK, schreibschutz1 As Boolean

		Try

			' A selection without conditions adds no columns.
			If IsNothing(selektion.actBedingungen) Then Exit Sub

			For Each bed In selektion.actBedingungen
				eig = getBedingungEigenschaft(def, bed)
				If eig Is Nothing Then Exit Sub
				' Spaltenüberschrift ermitteln
				If bed.actAlternativeBezeichnung <> "" Then
					bezeichnung = bed.actAlternativeBezeichnung
				Else
					bezeichnung = bezeichnungVorsatz & eig.getFullName
				End If
				' Bedingung auf Objekt ermitteln
				boundOn = boundOnVorsatz & eig.actGebundenAn
				If actApplikationUI.actApplikation.feldAnzeigen(def, eig, bed, gruppenFeld, False) Then
					' Spaltenbreite ermitteln
					breite = eig.actListeDx
					' An unset list width of 0 becomes 100, and the last argument tells the column
					' that its width was not set.
					If breite = 0 Then breite = 100
					' A column sums only when sums are requested at this level and the property
					' can be summed.
					sumOK = inclSummen And eig.isSummierbar
					schreibschutz1 = schreibschutz
					col = New ClassTabellenColumnDb(Me, eig.actDatentypUser, def, bed, eig, schreibschutz1, bezeichnung, breite, sumOK, eig.actListeDx = 0)
					addColumn(col, Nothing)
				End If

				' Rekursiv aktuelle Sortierung beachten
				If actApplikationUI.actApplikation.objektAnzeigen(def, eig, bed) Then
					insertAbfrageColumns(eig.getUnterObjektDefinition(Nothing), bed.actUnterselektion, "", bezeichnung & ".",
															 boundOn & ".", False, True, reihenfolgeSpalten)
				End If
			Next

		Catch ex As Exception
			showError(ex, 0, "")
		End Try

	End Sub

	''' <summary>
	''' Liefert die Collection der markierten Records
	''' </summary>
	Public Function getMarkierteRecords() As Collection
		' Returns Nothing when checkboxes are hidden. Otherwise the marked records are keyed by
		' actIDInstanz; a second marked row with the same ID makes Add throw, and the catch
		' returns the collection filled so far.
		Dim zeile As ClassTabellenZeileBasis
		Dim tabellenZeile As ClassTabellenZeileDb

		getMarkierteRecords = Nothing
		Try
			If Not actShowCheckboxes Then Exit Function

			getMarkierteRecords = New Collection
			For Each zeile In actZeilen
				If zeile.actTyp = ClassTabellenZeileBasis.typZeile.zeile Then
					tabellenZeile = CType(zeile, ClassTabellenZeileDb)
					If tabellenZeile.actMarke Then getMarkierteRecords.Add(tabellenZeile.actZeile, tabellenZeile.actZeile.actIDInstanz)
				End If
			Next

		Catch ex As Exception
			showError(ex, 0, "")
		End Try

	End Function

	''' <summary>
	''' Liefert die Collection der markierten IDs
	''' </summary>
	Public Function getMarkierteSystemIDs() As Collection
		' Same as getMarkierteRecords but without keys, so equal IDs are kept twice;
		' Collection.Contains cannot look these values up.
		Dim zeile As ClassTabellenZeileBasis
		Dim tabellenZeile As ClassTabellenZeileDb

		getMarkierteSystemIDs = Nothing
		Try
			If Not actShowCheckboxes Then Exit Function

			getMarkierteSystemIDs = New Collection
			For Each zeile In actZeilen
				If zeile.actTyp = ClassTabellenZeileBasis.typZeile.zeile Then
					tabellenZeile = CType(zeile, ClassTabellenZeileDb)
					If tabellenZeile.actMarke Then getMarkierteSystemIDs.Add(tabellenZeile.actZeile.actIDInstanz)
				End If
			Next

		Catch ex As Exception
			showError(ex, 0, "")
		End Try

	End Function

	''' <summary>
	''' Collects data rows in table order: all of them when checkboxes are hidden or alleZeilen is
	''' set, otherwise the marked ones only.
	''' </summary>
	Public Function getObjektInstanz(Optional exportLimit As Integer = -1, Optional alleZeilen As Boolean = False) As ClassObjektRecordset
		Dim tabellenZeile As ClassTabellenZeileBasis
		Dim row As ClassTabellenZeileDb
		Dim counter As Integer = 0

		getObjektInstanz = Nothing
		Try

			getObjektInstanz = New ClassObjektRecordset(actApplikationUI.actApplikation, actDef, Nothing)

			For Each tabellenZeile In actZeilen
				If tabellenZeile.actTyp = ClassTabellenZeileBasis.typZeile.zeile Then
					' The counter counts only the rows taken into the result. A limit of -1
					' means no limit.
					If exportLimit <> -1 AndAlso counter >= exportLimit Then
						Exit For
					Else
						row = CType(tabellenZeile, ClassTabellenZeileDb)
						' Example: limit 2, checkboxes shown, rows 1, 3 and 4 marked; rows 1 and 3
						' are taken and the loop stops at row 4.
						If (Not actShowCheckboxes OrElse row.actMarke) Or alleZeilen Then
							getObjektInstanz.Add(row.actZeile)
							counter += 1
						End If
					End If
				End If
			Next

		Catch ex As Exception
			showError(ex, 0, "")
		End Try

	End Function


	' Liefert die aktuelle Table-Zeile
	Public Function getActZeile() As ClassObjektRecord

		' Nothing when no row is current.
		getActZeile = Nothing
		Try

			If actTabellenZeile Is Nothing Then Exit Function
			Return CType(actTabellenZeile, ClassTabellenZeileDb).actZeile

		Catch ex As Exception
			showError(ex, 0, "")
		End Try

	End Function

	' Liefert die gerade aktuelle Column lt. Fokus oder aktueller Zelle
	Public Function getActColumn() As ClassTabellenColumnDb

		' A focused column comes first; otherwise the column of the current cell is used.
		getActColumn = Nothing
		Try
			If Not actColumn Is Nothing Then
				Return CType(actColumn, ClassTabellenColumnDb)
			ElseIf Not actZelle Is Nothing Then
				Return CType(actZelle.getColumn, ClassTabellenColumnDb)
			Else
				Exit Function
			End If
		Catch ex As Exception
			showError(ex, 0, "")
		End Try

	End Function

	' Liefert die gerade aktuelle TabelleZeile
	Public Function getActTabellenZeile() As ClassTabellenZeileDb

		getActTabellenZeile = Nothing
		Try

			Return CType(actTabellenZeile, ClassTabellenZeileDb)

		Catch ex As Exception
			showError(ex, 0, "")
		End Try

	End Function

	' Ein von der Tabelle angeklicktes textElement sofort speichern
	Public Function saveActTextElement() As Boolean

		' True when no cell is being edited. Otherwise it returns the cell's save result, and
		' callers stop their action on False.
		saveActTextElement = False
		Try

			If actZelle Is Nothing Then
				saveActTextElement = True
				Exit Function
			End If
			saveActTextElement = actZelle.save

		Catch ex As Exception
			showError(ex, 0, "")
		End Try

	End Function

	Private Function hatSummenSpalten() As Boolean

		hatSummenSpalten = False
		Try

			' Stops at the first column that sums.
			For Each col As ClassTabellenColumnDb In actColumns
				If col.actSummieren Then
					hatSummenSpalten = True
					Exit Function
				End If
			Next

		Catch ex As Exception
			showError(ex, 0, "")
		End Try

	End Function

	''' <summary>
	''' Every footer sum is set to 0 first, so stale values are not shown while the new ones are
	''' computed.
	''' </summary>
	Public Sub updateSummen(fuss As ClassTabellenFussDb)
		Dim summe As ClassSumme

		Try

			If fuss.actZellenx Is Nothing Then Exit Sub
			For Each zelle As ClassTabellenZelle In fuss.actZellenx
				summe = CType(zelle, ClassSumme)
				If summe Is Nothing Then Continue For
				' Summe auf 0 setzen
				summe.setValueX(0)
				' Summe asynchron berechnen
				showSumme(summe)
			Next

		Catch ex As Exception
			showError(ex, 0, "")
		End Try

	End Sub

	' Funktion startet im Hintergrund-Thread die Berechnung der noch nicht berechneten Summen
	Public Sub showSumme(summe As ClassSumme)

		Try
			' Contains checks keys, so a sum already waiting is not queued twice.
			If actTempSummenNochBerechnen.Contains(summe.actID) Then Exit Sub
			actTempSummenNochBerechnen.Add(summe, summe.actID)
			startBWSummen()
		Catch ex As Exception
			showError(ex, 0, "")
		End Try

	End Sub


	' Funktion startet im Hintergrund-Thread die Berechnung der noch nicht berechneten Summen
	Private Sub startBWSummen()

		Try

			' The table must not be freed and the worker must be idle; the completion handler
			' calls this again, so sums queued during a run start right after it.
			If isFree() Or actBwSumme.IsBusy Or actTempSummenNochBerechnen.Count = 0 Then Exit Sub

			If actBwSumme.IsBusy Or actTempSummenNochBerechnen.Count = 0 Then Exit Sub
			' The queue is swapped, not copied, so showSumme can add new entries while the worker
			' goes through the old ones.
			actTempSummenAktion = actTempSummenNochBerechnen
			actTempSummenNochBerechnen = New Collection
			actBwSumme.RunWorkerAsync()

		Catch ex As Exception
			showError(ex, 0, "")
		End Try

	End Sub

	' Auszuführende Aktion in eigenem Thread (zuerst die Werte für alle Summen holen)
	Private Sub actBwSumme_DoWork(sender As Object, e As DoWorkEventArgs) Handles actBwSumme.DoWork
		Dim summe As ClassSumme
		Dim summenWert As Double

		Try
			' calcSumme runs on the worker thread, and each result goes to the UI thread at once,
			' so the sums appear one by one.
			For Each summe In actTempSummenAktion
				If isFree() Then Exit Sub
				summenWert = summe.calcSumme
				Dispatcher.BeginInvoke(CType(AddressOf updateSumme, Action(Of ClassSumme, Double)), New Object() {summe, summenWert})
			Next
		Catch ex As Exception
			showError(ex, 0, "")
		End Try

	End Sub

	''' <summary>
	''' Runs on the UI thread through Dispatcher.BeginInvoke.
	''' </summary>
	Private Sub updateSumme(summe As ClassSumme, wert As Double)

		Try
			' The table may have been freed between the queued call and its run.
			If isFree() Then Exit Sub
			summe.showSumme(wert)
		Catch ex As Exception
			showError(ex, 0, "")
		End Try

	End Sub

	' Ausgeführt, wenn Bwsumme komplett abgearbeitet ist
	Private Sub actBwSumme_RunWorkerCompleted(sender As Object, e As RunWorkerCompletedEventArgs) Handles actBwSumme.RunWorkerCompleted

		Try
			startBWSummen()
		Catch ex As Exception
			showError(ex, 0, "")
		End Try

	End Sub

	''' <summary>
	''' Sets the mark of each data row. A Nothing list clears all marks. Contains looks up keys, so
	''' IDListe must be keyed by instance ID, as getMarkierteRecords builds it.
	''' </summary>
	Public Sub markiereZeilenDb(IDListe As Collection)
		Dim Zeile As ClassTabellenZeileBasis
		Dim DbZeile As ClassTabellenZeileDb
		Dim Marke As Boolean

		Try
			For Each Zeile In actZeilen
				If Zeile.actTyp = ClassTabellenZeileBasis.typZeile.zeile Then
					DbZeile = CType(Zeile, ClassTabellenZeileDb)
					If IDListe Is Nothing Then
						Marke = False
					Else
						Marke = IDListe.Contains(DbZeile.actZeile.actIDInstanz)
					End If
					DbZeile.setMarke(Marke)
				End If
			Next
		Catch ex As Exception
			showError(ex, 0, "")
		End Try

	End Sub

	''' <summary>
	''' The dialog edits a query; the list reloads with rebuilt columns only when the dialog was
	''' executed and returned a query.
	''' </summary>
	Public Sub menuAbfrageAssistent()
		Dim frm As FormularAbfrage

		frm = New FormularAbfrage(actApplikationUI, actAbfrage, False, False, True)
		Try
			openForm(frm, Window.GetWindow(Me), True)
			If Not frm.ergExecute Or frm.actAbfrage Is Nothing Then Exit Sub

			' Neue Liste laden
			updateListe(frm.actAbfrage, True, True)

		Catch ex As Exception
			showError(ex, 0, "")
		End Try

	End Sub

	''' <summary>
	''' Keeps the query and the columns but reloads without conditions and search values.
	''' </summary>
	Public Sub menuSelektionDeaktivieren()

		Try

			updateListe(Nothing, False, False)

		Catch ex As Exception
			showError(ex, 0, "")
		End Try

	End Sub

	''' <summary>
	''' Selects the row the search dialog returns; a record that is not loaded in this table is
	''' ignored.
	''' </summary>
	Public Sub doSuche()
		Dim frm As FormularSuche
		Dim zeile As ClassTabellenZeileDb

		' dialog erzeugen und initialisieren
		Try
			frm = New FormularSuche(actApplikationUI, actDef, actAbfrage.actSelektion, True, False, True, Not (actAbfrage.actSelektion.actDelAuswahl = deleteAuswahl.nurGelöschte))
			openForm(frm, Window.GetWindow(Me), True)
			If frm.ergZeile Is Nothing Then Exit Sub
			' Gesuchte Zeile finden
			zeile = findZeile(frm.ergZeile.actIDInstanz, "")
			If zeile Is Nothing Then Exit Sub
			zeile.selectZeile()

		Catch ex As Exception
			showError(ex, 0, "")
		End Try

	End Sub

	' Überprüft, ob Objekte, die aufgrund des Selektionsfilters geladen wurden, den UserFilter auch erfüllen
	Public Function hatUserFilter() As Boolean

		' False whenever the filter is off; otherwise True if there are selection conditions or
		' search values.
		hatUserFilter = False
		Try
			If Not actFilterAktiviert Then Exit Function
			hatUserFilter = actAbfrage.actSelektion.actBedingungen.hatSelektion Or Not actAbfrage.actSuchWerte Is Nothing
		Catch ex As Exception
			showError(ex, 0, "")
		End Try

	End Function

	''' <summary>
	''' Saves the edited cell first, then prints the same rows getObjektInstanz returns (all rows,
	''' or the marked ones), using the current column widths and the report style from the data
	''' folder.
	''' </summary>
	Public Sub menuDrucken()
		Dim dataTable As ClassObjektRecordset
		Dim style As ClassStyleSet
		Dim abfrage As ClassAbfrage
		Dim titel As String
		Dim liste As Collection

		Try
			If Not saveActTextElement() Then Exit Sub
			dataTable = getObjektInstanz(-1, False)
			If dataTable Is Nothing Then Exit Sub
			abfrage = actAbfrage
			titel = abfrage.getInfo
			liste = getSpaltenBreiten()

			style = actApplikationUI.loadStyleSetServer(actApplikationUI.actApplikation.actDatenordnerPfad.actPfad & "\Styles\Bericht.sty", "", True)
			style.initUI()

			tabelleDrucken(style, actApplikationUI.actWindow, dataTable, actMarkeDx, liste, titel, abfrage.actSelektion.actBedingungen, abfrage.actGruppe, Nothing)

		Catch ex As Exception
			showError(ex, 0, "")
		End Try

	End Sub

	' Daten exportieren
	Public Sub menuExport()
		' With sums included, the table's own rows are exported, up to the user's export limit.
		' Otherwise a row selection dialog supplies the records, and its result being Nothing ends
		' the export. Only xls and doc files are opened afterwards.
		Dim exportTyp As ModulExport.exportTyp
		Dim dateiname As String = ""
		Dim formatieren As Boolean
		Dim summenIncl As Boolean = False
		Dim abfrage As ClassAbfrage
		Dim exportObjekt As ClassObjektSpalten
		Dim exportRecords As ClassObjektRecordset
		Dim frm As FormularWait

		Try
			If Not saveActTextElement() Then Exit Sub

			exportTyp = dialogExport(Window.GetWindow(Me), actApplikationUI.actApplikation, dateiname, formatieren, summenIncl)
			' kein means the export dialog was cancelled.
			If exportTyp = ModulExport.exportTyp.kein Then Exit Sub

			abfrage = actAbfrage
			If summenIncl Then
				exportRecords = getObjektInstanz(actApplikationUI.actApplikation.actBenutzer.actExportLimit, False)
			Else
				Dim selektionFrm As FormularZeilenAuswahl
				selektionFrm = New FormularZeilenAuswahl("Export-Datensätze auswählen", "export1.ico", actApplikationUI, abfrage,
																								 False, False, actApplikationUI.actApplikation.actBenutzer.actExportLimit, True,
																								 actFilterAktiviert, False, Nothing, True, False)
				openForm(selektionFrm, actApplikationUI.actWindow, True)
				exportRecords = selektionFrm.actRecords
			End If
			If exportRecords Is Nothing Then Exit Sub
			exportObjekt = New ClassObjektSpalten(actApplikationUI.actApplikation, abfrage, actShowAbleitungInfo)
			frm = openWait(Window.GetWindow(Me), "Liste exportieren", exportRecords.Count)
			Dim erg As Boolean
			erg = ModulExport.exportListe(exportTyp, dateiname, False, vbTab, frm.actFortschritt, exportRecords, exportObjekt, formatieren)
			frm.closeWait()
			If Not erg Then Exit Sub
			If exportTyp = ModulExport.exportTyp.xls Or exportTyp = ModulExport.exportTyp.doc Then openDokument(dateiname)

		Catch ex As Exception
			showError(ex, 0, "")
		End Try

	End Sub

	' Die gerade aktuelle Zeile als Text in die Zwischenablage kopieren
	Public Sub menuCopyZeile()

		Try
			If Not saveActTextElement() Then Exit Sub
			' Copies the current record as text, using the query's conditions for the fields.
			getActZeile.copyZeileToClipboard(actAbfrage.actSelektion.actBedingungen)

		Catch ex As Exception
			showError(ex, 0, "")
		End Try

	End Sub

	' Protokoll der Kommunikation mit Server
	Public Sub menuProtokoll()
		' The group passed on is the binding of the current column, or empty when there is none.
		Dim zeile As ClassObjektRecord
		Dim bed As ClassBedingung
		Dim Gruppe As String = ""

		Try
			bed = getActBedingung()
			If Not bed Is Nothing Then Gruppe = bed.actGebundenAn
			zeile = getActZeile()
			showProtokoll(actApplikationUI, zeile, Nothing, Gruppe)

		Catch ex As Exception
			showError(ex, 0, "")
		End Try

	End Sub

	Public Sub menuFeldHistorie()

		Try
			If actZelle Is Nothing Then Exit Sub
			actZelle.showFeldHistorie()

		Catch ex As Exception
			showError(ex, 0, "")
		End Try

	End Sub


	Public Sub menuGruppeDeaktivieren()

		Try

			' Changes the query in place and rebuilds the columns, since the group field takes
			' part in deciding which fields are shown.
			actAbfrage.actGruppe = ""
			updateListe(Nothing, actFilterAktiviert, True)

		Catch ex As Exception
			showError(ex, 0, "")
		End Try

	End Sub

	Public Sub menuGruppeAktivieren()
		Dim bed As ClassBedingung

		Try

			bed = getActBedingung()
			If bed Is Nothing Then Exit Sub
			' The current column's binding becomes the group field; with no current column nothing
			' changes.
			actAbfrage.actGruppe = bed.actGebundenAn
			updateListe(Nothing, actFilterAktiviert, True)

		Catch ex As Exception
			showError(ex, 0, "")
		End Try

	End Sub

	Public Sub menuAbsteigend()
		Dim tabellenCol As ClassTabellenColumnDb

		Try

			tabellenCol = getActColumn()
			If tabellenCol Is Nothing Then Exit Sub
			' Explicit direction, so no toggling takes place.
			setSortierung(tabellenCol.actDef, tabellenCol.actBedingung, "DESC")

		Catch ex As Exception
			showError(ex, 0, "")
		End Try

	End Sub

	Public Sub menuAufsteigend()
		Dim tabellenCol As ClassTabellenColumnDb

		Try

			tabellenCol = getActColumn()
			If tabellenCol Is Nothing Then Exit Sub
			setSortierung(tabellenCol.actDef, tabellenCol.actBedingung, "ASC")

		Catch ex As Exception
			showError(ex, 0, "")
		End Try

	End Sub

	''' <summary>
	''' The current search values are offered joined by spaces. An empty input or an empty word list
	''' leaves the query unchanged; otherwise the list reloads with the filter on, so the search
	''' values apply.
	''' </summary>
	Public Sub menuVolltextsuche()
		Dim suchtext As String
		Dim werteListe As Collection

		Try
			If actAbfrage.actSuchWerte Is Nothing Then
				suchtext = ""
			Else
				suchtext = collectionToListe(actAbfrage.actSuchWerte, " ", dbFeldTyp.typMemo)
			End If
			suchtext = elteTra.ModulDialoge.aBInputBoxX("Bitte geben Sie die zu suchenden Werte mit Leerzeichen getrennt ein.",
																				 "Werte eingeben", suchtext, -1, -1)
			If suchtext = "" Then Exit Sub

			' So formatieren, wie in Datenbank gespeichert, d.h. einzelne Wörter und alphanumerische Werte mit '%' verbinden
			werteListe = listeToCollection(suchtext, " ", False, dbFeldTyp.typMemo, True)

			If werteListe.Count = 0 Then Exit Sub
			actAbfrage.actSuchWerte = werteListe
			updateListe(actAbfrage, True, False)

		Catch ex As Exception
			showError(ex, 0, "")
		End Try

	End Sub


	' Sortierung der Abfrage nach einer Spalte setzen
	Public Sub setSortierung(def As ClassObjektDefinition, bedingung As ClassBedingung, aufAbsteigend As String)
		' Only conditions of the top-level selection or of its direct subselections are sorted;
		' others are ignored. A top-level condition writes actSortierung and clears
		' actUserSortierung, a subselection does the opposite. An empty direction toggles: "name"
		' becomes "name DESC", and "name DESC" becomes "name" again, since it is not equal to
		' "name". "ASC" adds nothing, any other value is added after a space.
		Dim sort As String
		Dim abfrage As ClassAbfrage
		Dim selektion As ClassBedingungen

		Try

			abfrage = actAbfrage
			If bedingung Is Nothing Then Exit Sub
			selektion = abfrage.actSelektion.actBedingungen
			If Not bedingung.actSelektion Is selektion AndAlso
				Not bedingung.actSelektion.actVaterBedingung.actSelektion Is selektion Then Exit Sub

			If Not bedingung.actSelektion Is selektion Then
				' Reverssort in einer Unterselektion
				abfrage.actSortierung = "" 'die gespeicherte Sortierung löschen
				' The sort text for a sub-object field comes from getSubSort, using both table
				' names and both bindings.
				sort = getSubSort(actDef.actTableName, bedingung.actSelektion.actVaterBedingung.actGebundenAn, def.actTableName, bedingung.actGebundenAn)
				If aufAbsteigend = "" Then
					' Toggle Absteigend
					If abfrage.actUserSortierung = sort Then sort &= " DESC"
					abfrage.actUserSortierung = sort
				Else
					abfrage.actUserSortierung = sort
					If aufAbsteigend <> "ASC" Then abfrage.actUserSortierung &= " " & aufAbsteigend
				End If
			Else
				' Reverssort in unterster Selektion, nur Bedingung.actGebundenAn anzugeben
				abfrage.actUserSortierung = "" 'die gespeicherte Sortierung löschen
				sort = bedingung.actGebundenAn
				If aufAbsteigend = "" Then
					' Toggle Absteigend
					If abfrage.actSortierung = sort Then sort &= " DESC"
					abfrage.actSortierung = sort
				Else
					abfrage.actSortierung = sort
					If aufAbsteigend <> "ASC" Then abfrage.actSortierung &= " " & aufAbsteigend
				End If
			End If

			' Liste neu laden (keine Spalte ein-/ausklammern)
			updateListe(abfrage, actFilterAktiviert, False)

		Catch ex As Exception
			showError(ex, 0, "")
		End Try

	End Sub
	''' <summary>
	''' Nur Datensätze mit dem aktuellen Wert anzeigen
	''' </summary>
	Public Sub menuAbfrageSelEin()
		Try

			doAuswahlFilter(True)

		Catch ex As Exception
			showError(ex, 0, "")
		End Try

	End Sub

	' Datensätze mit dem aktuellen Wert ausblenden
	Public Sub menuAbfrageSelAus()
		Try

			doAuswahlFilter(False)

		Catch ex As Exception
			showError(ex, 0, "")
		End Try

	End Sub

	''' <summary>
	''' Die Liste nach dem aktuellen Wert filtern
	''' </summary>
	''' <param name="einschließend">True=Auswahlbedingung=einschließend,
	''' False=ausschließend</param>
	Public Sub doAuswahlFilter(einschließend As Boolean)
		' Changes the current column's condition inside the query itself to "in list" or "not in
		' list" with the current cell's value. For a field of a sub-object, the parent condition's
		' relation is set to zutreffend. The list then reloads with the filter on and the columns
		' kept.
		Dim art As ClassBedingung.selektionsArt
		Dim bed As ClassBedingung

		Try

			If Not saveActTextElement() Then Exit Sub

			bed = getActBedingung()
			If bed Is Nothing Then Exit Sub
			If einschließend Then
				art = ClassBedingung.selektionsArt.inListe
			Else
				art = ClassBedingung.selektionsArt.nichtInListe
			End If
			bed.actArt = art
			bed.actVon = actZelle.getValueX()
			If Not bed.actSelektion.actVaterBedingung Is Nothing Then bed.actSelektion.actVaterBedingung.actUnterSelektionBeziehung = ClassBedingung.selektionBeziehung.zutreffend
			' Liste neu laden (keine Spalte ein-/ausklammern)
			updateListe(Nothing, True, False)

		Catch ex As Exception
			showError(ex, 0, "")
		End Try

	End Sub

	' Die temp. gespeicherte zeile einfügen
	Public Function insertZeile(zeile As ClassObjektRecord, Optional inclUpdate As Boolean = True) As ClassTabellenZeileDb
		' Adds one record without reloading. Ungrouped, it follows the last row. Grouped, it
		' follows the last row of its group, or the group title when the group has no rows yet. An
		' unknown group value creates a new expanded title, plus a footer placed after it when
		' there are sums. With inclUpdate False, no cells are created, and the caller must create
		' them.
		Dim wert As Object
		Dim titel As String
		Dim gruppe As ClassTabellenGruppeDb
		Dim gruppe2 As ClassTabellenGruppeDb
		Dim fuss As ClassTabellenFussDb
		Dim vorgänger As ClassTabellenZeileBasis

		insertZeile = Nothing
		Try

			' Objekt-record gruppieren
			If actAbfrage.actGruppe = "" Then
				' Ungruppierte Ansicht
				If actZeilen.Count = 0 Then
					' Noch keine Zeilen vorhanden
					vorgänger = Nothing
				Else
					vorgänger = getLastZeile(1)
				End If
			Else
				wert = zeile.getValue(actAbfrage.actGruppe)
				titel = zeile.getText(actAbfrage.actGruppe, False)
				gruppe = findGruppe(wert)
				If Not gruppe Is Nothing Then
					' Es ist schon ein Objekt aus dieser Gruppe geladen
					vorgänger = getLastZeile(gruppe.actInterneZeilenNr + 1)
					If vorgänger Is Nothing Then vorgänger = gruppe
				Else
					' Neue Gruppe in Tablle einhängen
					gruppe2 = New ClassTabellenGruppeDb(Me, wert, titel, True)
					addZeile(gruppe2, Nothing)
					If inclUpdate Then gruppe2.createZellen()
					If actHatSummen Then
						' Summen-Zelle ergänzen
						fuss = New ClassTabellenFussDb(Me, wert, True)
						' The footer is placed after the new title, and the record is then placed
						' after the title too, so it ends up between them.
						addZeile(fuss, gruppe2)
						If inclUpdate Then fuss.createZellen()
					End If
					vorgänger = gruppe2
				End If
			End If
			insertZeile = New ClassTabellenZeileDb(Me, zeile, True)
			' Marked visible right away, so loadZeilen and showZeilen treat it as a shown row.
			insertZeile.actIstSichtbar = True
			addZeile(insertZeile, vorgänger)
			actAnzahlDb += 1
			If inclUpdate Then insertZeile.createZellen()

		Catch ex As Exception
			showError(ex, 0, "")
		End Try

	End Function

	' zu einer Gruppe von Records Titel und Wert ermitteln, in der Tabelle suchen
	Private Function findGruppe(gruppenWert As Object) As ClassTabellenGruppeDb
		' Linear scan; the first title whose value matches as text, ignoring case, wins. Always
		' Nothing for an ungrouped query.
		Dim gruppe As ClassTabellenGruppeDb

		findGruppe = Nothing
		Try
			If actAbfrage.actGruppe = "" Then Exit Function

			For Each tabellenZeile As ClassTabellenZeileBasis In actZeilen
				If tabellenZeile.actTyp = ClassTabellenZeileBasis.typZeile.gruppe Then
					gruppe = CType(tabellenZeile, ClassTabellenGruppeDb)
					If nzStr(gruppe.actGruppenWert) = nzStr(gruppenWert) Then
						findGruppe = gruppe
						Exit Function
					End If
				End If
			Next

		Catch ex As Exception
			showError(ex, 0, "")
		End Try

	End Function

	' Die Tabellen-Zeile mit der gesuchten ID suchen
	Public Function findZeile(IDInstanz As String, Optional abwVergleichsfeld As String = "") As ClassTabellenZeileDb
		' Compares the chosen field (system_ID by default) as text, ignoring case, with IDInstanz
		' and returns the first matching data row.
		Dim zeile As ClassTabellenZeileDb

		findZeile = Nothing
		Try
			If abwVergleichsfeld = "" Then abwVergleichsfeld = "system_ID"
			For Each tabellenZeile As ClassTabellenZeileBasis In actZeilen
				If tabellenZeile.actTyp = ClassTabellenZeileBasis.typZeile.zeile Then
					zeile = CType(tabellenZeile, ClassTabellenZeileDb)
					If nzStr(zeile.actZeile.getValue(abwVergleichsfeld)) = IDInstanz Then
						findZeile = zeile
						Exit Function
					End If
				End If
			Next

		Catch ex As Exception
			showError(ex, 0, "")
		End Try

	End Function

	' Die angeforderten Zeilen laden und anzeigen
	Private Sub ClassTabelleDb_createZeilen(zeilen As Collection) Handles MyBase.createZeilen

		' The base table raises createZeilen with the rows that became visible; they are filled
		' and shown in the background.
		Try

			loadAndShowZeilen(zeilen)
		Catch ex As Exception
			showError(ex, 0, "")
		End Try

	End Sub

	''' <summary>
	''' Each call replaces actTempZeilen and starts a new worker; an empty collection starts
	''' nothing.
	''' </summary>
	Public Sub loadAndShowZeilen(zeilen As Collection)

		Try

			If isFree() Or zeilen.Count = 0 Then Exit Sub
			If zeilen.Count = 0 Then Exit Sub
			actTempZeilen = zeilen
			actBwCreateZeile = New BackgroundWorker
			actBwCreateZeile.RunWorkerAsync()

		Catch ex As Exception
			showError(ex, 0, "")
		End Try

	End Sub

	' Auszuführende Aktion in eigenem Thread (Zeilen aufbauen)
	Private Sub actBwCreateZeile_DoWork(sender As Object, e As DoWorkEventArgs) Handles actBwCreateZeile.DoWork

		Try
			' Only server access runs here; the cells are created in the completion handler on the
			' UI thread.
			loadZeilen(actTempZeilen)
		Catch ex As Exception
			showError(ex, 0, "")
		End Try

	End Sub

	' Ausgeführt, wenn actBwCreateZeile komplett abgearbeitet ist
	Private Sub actBwCreateZeile_RunWorkerCompleted(sender As Object, e As RunWorkerCompletedEventArgs) Handles actBwCreateZeile.RunWorkerCompleted

		Try
			' Rows are not shown once the table is freed.
			If isFree() Then Exit Sub
			showZeilen(actTempZeilen)
			actTempZeilen = Nothing
			' Column widths are set once, after the first rows have cells, so initSpalten can take
			' their content into account.
			If actInitSpaltenBreite Then
				actInitSpaltenBreite = False
				initSpalten(False)
			End If
			actBwCreateZeile = Nothing
			RaiseEvent zeilenCreated()
		Catch ex As Exception
			showError(ex, 0, "")
		End Try

	End Sub

	' Alle Zeilen laden, die nicht schon vorhanden sind
	Private Sub loadZeilen(zeilen As Collection)
		' Collects the visible rows without controls whose records are not fully loaded and
		' fetches them in one request by instance ID. The fields asked for are the query's
		' selection fields plus system_delete_at. Each returned record is matched to its row
		' through the system_ID value, which must equal the instance ID used as key.
		Dim IdCollection As New Collection
		Dim neueZeile As ClassTabellenZeileDb
		Dim tempZeile As ClassTabellenZeileDb
		Dim zeilenCollection As New Collection
		Dim SelFelder As String
		Dim RecordID As String
		Dim zeileVonServer As ClassObjektRecord
		Dim instanzen As ClassObjektRecordset

		Try
			For Each neueZeile In zeilen
				' Rows that are hidden or already have controls are skipped.
				If Not (neueZeile.actIstSichtbar And Not neueZeile.actCtlAngelegt) Then Continue For
				zeileVonServer = neueZeile.actZeile
				If zeileVonServer Is Nothing Then Exit Sub
				If Not zeileVonServer.actIstVollständigGeladen Then
					' Zeile mit ID in die Lade-Liste aufnehmen
					IdCollection.Add(zeileVonServer.actIDInstanz)
					' The key ties the server's reply to the row; a second row with the same
					' instance ID makes Add throw.
					zeilenCollection.Add(neueZeile, zeileVonServer.actIDInstanz)
				End If
			Next

			' Bei Bedarf Zeilen laden
			Dim def As ClassObjektDefinition = getAbfrageDef(actApplikationUI.actApplikation, actAbfrage)
			If def Is Nothing Then Exit Sub
			SelFelder = actApplikationUI.actApplikation.getSelektionFelder(def, actAbfrage.actSelektion.actBedingungen, actAbfrage.actGruppe)
			' No selection fields means there is nothing to fetch.
			If SelFelder = "" Then Exit Sub
			SelFelder = SelFelder & ",system_delete_at"
			instanzen = ModulObjektRecordset.loadZeilenGruppe(actApplikationUI.actApplikation, actDef, SelFelder, IdCollection, True)
			If instanzen Is Nothing Then Exit Sub
			' die geladenen Datensätze in die Zeilen einfügen
			For Each zeileVonServer In instanzen
				RecordID = nzStr(zeileVonServer.getValue("system_ID"))
				' Item throws when no row was queued under this ID; the catch ends the whole pass.
				tempZeile = CType(zeilenCollection.Item(RecordID), ClassTabellenZeileDb)
				If tempZeile.actZeile Is Nothing Then Exit Sub
				tempZeile.setRecordEx(zeileVonServer.actRecord)
			Next

		Catch ex As Exception
			showError(ex, 0, "")
		End Try

	End Sub

	''' <summary>
	''' Cells are created only for rows that are still visible when the worker finishes.
	''' </summary>
	Private Sub showZeilen(zeilen As Collection)
		Dim zeile As ClassTabellenZeile

		Try
			For Each zeile In zeilen
				If zeile.actIstSichtbar Then zeile.createZellen()
			Next
		Catch ex As Exception
			showError(ex, 0, "")
		End Try

	End Sub

	''' <summary>
	''' The condition behind the current column, or Nothing when there is no current column.
	''' </summary>
	Public Function getActBedingung() As ClassBedingung

		getActBedingung = Nothing
		Try
			Dim col As ClassTabellenColumnDb = getActColumn()
			If col Is Nothing Then Exit Function
			Return col.actBedingung

		Catch ex As Exception
			showError(ex, 0, "")
		End Try

	End Function

	''' <summary>
	''' Closing the popup and its timer when the base frees its data keeps the timer from opening a
	''' form on a freed table.
	''' </summary>
	Private Sub ClassTabelleDb_freeData() Handles MyBase.freeData
		Try
			freePopup()
		Catch ex As Exception
			showError(ex, 0, "")
		End Try

	End Sub

#Region "Popup für Detailansicht"
	' voranstehende Zeile merken und Timer starten
	Public Sub startPopupTimer(tabellenZeile As ClassTabellenZeileDb)
		' Closes any earlier popup, then waits for the user's popup delay, 500 ms by default,
		' before showing the row's detail. A delay under 200 turns the popup off: 150 shows
		' nothing, 500 shows the form after half a second. The row needs a record and a label,
		' because the label is where the popup is anchored.
		Dim dx As Integer

		Try
			freePopup()
			If tabellenZeile Is Nothing OrElse tabellenZeile.actZeile Is Nothing OrElse tabellenZeile.actLabel Is Nothing Then Exit Sub
			dx = nzInt(actApplikationUI.actApplikation.getGlobalUserOption("System", "PopupVerzögerung", dbFeldTyp.typLong, 500, False))
			If dx < 200 Then Exit Sub
			actPopUpTabellenZeile = tabellenZeile
			actPopupTimer = New System.Timers.Timer(dx)
			actPopupTimer.Start()
		Catch ex As Exception
			showError(ex, 0, "")
		End Try

	End Sub

	' PopupFrm freigeben und Timer löschen
	Public Sub freePopup()

		Try

			' The timer is stopped first, so a pending popup cannot open after the old one is
			' closed.
			delPopupTimer()
			If Not actPopupWin Is Nothing Then
				actPopupWin.IsOpen = False
				actPopupWin = Nothing
			End If
			If Not actFrm Is Nothing Then
				' The detail form is freed as well as the popup being closed.
				actFrm.free()
				actFrm = Nothing
			End If
			actPopUpTabellenZeile = Nothing

		Catch ex As Exception
			showError(ex, 0, "")
		End Try

	End Sub

	Public Sub delPopupTimer()

		Try
			If actPopupTimer Is Nothing Then Exit Sub
			actPopupTimer.Stop()
			actPopupTimer = Nothing
		Catch ex As Exception
			showError(ex, 0, "")
		End Try

	End Sub

	''' <summary>
	''' System.Timers.Timer raises Elapsed on a pool thread, so the popup is built on the UI thread
	''' through the Dispatcher. Removing the timer first makes it fire only once.
	''' </summary>
	Private Sub actPopupTimer_Elapsed(sender As Object, e As System.Timers.ElapsedEventArgs) Handles actPopupTimer.Elapsed

		Try
			delPopupTimer()
			Dispatcher.BeginInvoke(CType(AddressOf showPopup, Action), New Object() {})
		Catch ex As Exception
			showError(ex, 0, "")
		End Try

	End Sub

	Private Sub showPopup()

		Try
			' freePopup may have cleared the row between the timer and this call.
			If actPopUpTabellenZeile Is Nothing Then Exit Sub
			' The form shows the row's record with the query's marking date; doShowPopup anchors
			' it at the row's label.
			actFrm = New ClassFormular(actApplikationUI, actPopUpTabellenZeile.actZeile, True, actAbfrage.getMarkierungsDatum, True, False, Nothing, True, False, Nothing, True, False, False)
			actFrm.Margin = New Thickness(0, 0, 2, 2)
			actPopupWin = ModulDialoge.doShowPopup(actFrm, actPopUpTabellenZeile.actLabel)

		Catch ex As Exception
			showError(ex, 0, "")
		End Try

	End Sub
#End Region

End Class
