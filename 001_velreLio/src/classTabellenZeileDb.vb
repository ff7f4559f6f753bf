' Shows one database record as a row of a ClassTabelleDb grid, with the record held in actZeile
' and the grid in the base class's actTabelle. When the row is created, cells are taken over from
' a reusable row where one exists and the rest are filled by walking the query's selection
' conditions recursively, one column per shown field. The row-number label shows the record's edit
' or lock state and handles drag and drop, double-click opening and the popup timer. Record events
' are answered by queuing status and footer-sum updates on the table's dispatcher.
Option Compare Text
Option Strict Off
Option Explicit On

Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Input
Imports System.Windows.Media

Imports elteTra.ModulObjTypConst

Imports dalteVio.ModulConst

Public Class ClassTabellenZeileDb : Inherits ClassTabellenZeile

    ''' <summary>
    ''' WithEvents ties the record's events to the handlers below; clearing the field in the free
    ''' handler detaches them again.
    ''' </summary>
    Public WithEvents actZeile As dalteVio.ClassObjektRecord

    Public Sub New(tabelle As ClassTabelleDb, zeile As dalteVio.ClassObjektRecord, Optional isOpen As Boolean = True)

        MyBase.New(tabelle, "",  False, isOpen, zeile.actIDInstanz)

        actZeile = Nothing
        ' Assigning the WithEvents field is what hooks this record's events to this row.
        actZeile = zeile

    End Sub

    ''' <summary>
    ''' Relies on Option Strict Off to narrow actTabelle implicitly; if the conversion throws, the
    ''' error is shown and Nothing is returned.
    ''' </summary>
    Public Function getTabelleDb() As ClassTabelleDb

        Dim tabelleDb As ClassTabelleDb = Nothing

        Try

            tabelleDb = actTabelle

        Catch ex As Exception
            elteTra.ModulMeldung.showError(ex, 0, "")
        End Try

        Return tabelleDb
    End Function

    Public Sub setRecordEx(record As dalteVio.ClassDbRecordEx)

        Try

            actZeile.setRecordEx(record)

        Catch ex As Exception
            elteTra.ModulMeldung.showError(ex, 0, "")
        End Try

    End Sub


#Region "Ereignisprozeduren actLabel"
    ''' <summary>
    ''' Handles both DragEnter and DragOver, so the check runs again on every move over the label.
    ''' </summary>
    Private Sub actLabel_DragEnter(sender As Object, e As DragEventArgs) Handles actLabelEvents.DragEnter, actLabelEvents.DragOver

        Try

            handleDragEnterOver(actZeile, e)

        Catch ex As Exception
            elteTra.ModulMeldung.showError(ex, 0, "")
        End Try

    End Sub

    Private Sub actLabel_Drop(sender As Object, e As DragEventArgs) Handles actLabelEvents.Drop

        Try

            ' A drop whose effects are None is ignored; otherwise the data is inserted for this
            ' record with the effect getZielEffects picks.
            If e.Effects = DragDropEffects.None Then Exit Sub

            dragDropEinfügen(actTabelle.actApplikationUI, actZeile, e.Data, getZielEffects(e))

        Catch ex As Exception
            elteTra.ModulMeldung.showError(ex, 0, "")
        End Try

    End Sub

    Private Sub actLabel_PreviewMouseDoubleClick(sender As Object, e As MouseButtonEventArgs) Handles actLabelEvents.PreviewMouseDoubleClick

        Try

            ' Marking the preview event handled keeps the bubbling double-click from reaching
            ' further handlers.
            e.Handled = True

            doOpen()

        Catch ex As Exception
            elteTra.ModulMeldung.showError(ex, 0, "")
        End Try

    End Sub
#End Region ' Ereignisprozeduren actLabel

    Private Sub doOpen()

        Try

            Dim tabelle As ClassTabelleDb = getTabelleDb()

            ' Modifiers are compared for equality, so only Ctrl alone or Alt alone selects these
            ' branches; Ctrl+Shift, for example, falls through to the normal open.
            If System.Windows.Input.Keyboard.Modifiers = ModifierKeys.Control Then
                tabelle.actApplikationUI.raiseDatensatzAnzeigen("", actZeile)

            ElseIf System.Windows.Input.Keyboard.Modifiers = ModifierKeys.Alt Then
                Dim listeFenster As New ClassFormularListeFenster(Nothing, tabelle.actApplikationUI, actZeile, Nothing, "")
                listeFenster.show(False)
            Else
                tabelle.raiseOpenTabellenZeile(Me)
            End If

        Catch ex As Exception
            elteTra.ModulMeldung.showError(ex, 0, "")
        End Try

    End Sub

    ''' <summary>
    ''' Shows the edit state in the number label: an image when the record returns an image key,
    ''' otherwise the row number with a dot, so row 7 reads "7.".
    ''' </summary>
    Public Sub showEditStatus(zeile As dalteVio.ClassObjektRecord)

        Dim imageKey As String
        Dim image As Image
        Dim lockInfo As Object = Nothing

        Try

            ' Called from dispatcher callbacks as well, possibly before the labels exist, so it
            ' does nothing until both are present.
            If actLabelNr Is Nothing Or actLabel Is Nothing Then
                Exit Sub
            End If

            imageKey = zeile.getEditImageIndex

            If imageKey = "" Then
                actLabelNr.Content = CStr(actZeilenNr) + "."
            Else

                image = dalteVio.ModulIcons.getImageCtl(imageKey)
                actLabelNr.Content = image
            End If

            ' Only a locked record gets lock info as its tooltip; in every other state the tooltip
            ' becomes Nothing, which also replaces a tooltip set from actZeileToolTip.
            If zeile.getEditStatus = elteTra.ModulObjTypConst.typEditStatus.locked Then
                lockInfo = zeile.actLockInfo
            End If

            actLabel.ToolTip = lockInfo

        Catch ex As Exception
            elteTra.ModulMeldung.showError(ex, 0, "")
        End Try

    End Sub

    ''' <summary>
    ''' Builds the row's content when the base raises eventCreate; it does nothing while no record
    ''' is attached.
    ''' </summary>
    Private Sub ClassTabellenZeileDb_eventCreate() Handles Me.eventCreate

        Dim tabelleDb As ClassTabelleDb
        Dim i As Integer
        Dim zeileWiederverwendbar As ClassTabellenZeile
        Dim zelle As ClassTabellenZelle
        Dim textStyle As ClassTextStyle

        Try

            If actZeile Is Nothing Then Exit Sub

            tabelleDb = getTabelleDb()
            textStyle = getTextStyle()

            'Drag möglich
            actLabel.AllowDrop = dalteVio.ModulObjektDefinitionEx.hatRelation(actZeile.actDefinition, ModulObjTypConst.IDObjektDokumente)

            'Kontextmenü anzeigen
            actLabel.ContextMenu = CType(tabelleDb.actKontextMenu, System.Windows.Controls.ContextMenu)

            If tabelleDb.actZeileToolTip <> "" Then actLabel.ToolTip = tabelleDb.actZeileToolTip
            setTooltipTime(actLabel)

            'Sichtbarkeit aktualisieren, wenn vorhanden (bei Filter muss es sein)
            showEditStatus(actZeile)

            ' Cells of a reusable row are moved over by index, so they can be rebound below
            ' instead of being created again.
            zeileWiederverwendbar = tabelleDb.sucheWiederverwendbareZeile(Me)

            If Not zeileWiederverwendbar Is Nothing Then

                'Zellen aus der anderen Zeile hierher verschieben
                For i = 1 To zeileWiederverwendbar.actZellenx.Count

                    zelle = zeileWiederverwendbar.getZelle(i)

                    If Not zelle Is Nothing Then

                        'vorher grid auf row = 1 ergibt keinen Raum, auf Row = (da wo die Zelle gebraucht wird)- 1 ist richtig

                        Grid.SetRow(zelle, actInterneZeilenNr - 1)
                        ' The donor loses the cell before this row takes it, so no cell is held by
                        ' both rows.
                        zeileWiederverwendbar.setZelle(i, Nothing)
                        setZelle(i, zelle)
                        zelle.setUserSchreibschutz(Nothing)

                    End If

                Next

                ' Marks the donor row as having no controls left.
                zeileWiederverwendbar.actCtlAngelegt = False

            End If

            ' The column counter starts at 1 and is passed ByRef, so afterwards it holds the first
            ' free column; three shown fields leave it at 4.
            i = 1

            insertZeileTextElemente(i,
                                    tabelleDb.actDef,
                                    tabelleDb.actAbfrage.actSelektion.actBedingungen,
                                    tabelleDb.actAbfrage.actGruppe,
                                    actZeile, textStyle,
                                    tabelleDb.actKontextMenu,
                                    tabelleDb.actAbfrage.getMarkierungsDatum)

            ' The info cell goes into that first free column, after all field columns.
            If tabelleDb.actShowAbleitungInfo Then

                Dim infoText As String = actZeile.getKurzinfo()
                Dim column As ClassTabellenColumnDb = tabelleDb.actColumns(i)
                zelle = New ClassTabellenZelle(Me, column.actSpaltenNr, column.actFormatierung, Nothing, infoText, "")
                addZelle(zelle, Nothing, 1, Nothing)

            End If

        Catch ex As Exception
            elteTra.ModulMeldung.showError(ex, 0, "")
        End Try

    End Sub


    ''' <summary>
    ''' Fills or creates one cell per shown field and recurses into sub-objects, sharing the column
    ''' counter. With conditions A (field), B (object with fields B1 and B2) and C (field), the
    ''' columns are A=1, B1=2, B2=3, C=4.
    ''' </summary>
    Sub insertZeileTextElemente(
                               ByRef spaltenNr As Integer,
                               def As elteTra.ClassObjektDefinition,
                               selektion As dalteVio.ClassBedingungen,
                               gruppenFeld As String,
                               zeile As dalteVio.ClassObjektRecord,
                               textStyle As ClassTextStyle,
                               menu As ContextMenu,
                               ByVal markierungsDatum As Object)

        Dim eigenschaft As elteTra.ClassObjektEigenschaft
        Dim bedingung As dalteVio.ClassBedingung
        Dim zelle As ClassTabellenZelle
        Dim tabelleFelduser As ClassTabellenColumnDb
        Dim unterZeile As dalteVio.ClassObjektRecord
        Dim geändertAb As Boolean
        Dim protokollListe As elteTra.ClassDbRecordList = Nothing

        Try

            ' A selection without conditions adds no cells and leaves the counter unchanged.
            If selektion.actBedingungen Is Nothing Then Exit Sub

            Dim applikation = actTabelle.actApplikationUI.actApplikation

            ' Without a record no change history is loaded, but cells are still created below, so
            ' nested columns stay aligned for rows that lack a sub-record.
            If zeile Is Nothing Then
                markierungsDatum = Nothing
            ElseIf Not markierungsDatum Is Nothing Then
                ' The history is loaded once per record level and reused for every field of that
                ' level.
                protokollListe = applikation.loadProtokoll(zeile.actDefinition.actIDObjekt, zeile.actIDInstanz, 1, "")
            End If

            Dim count = selektion.actBedingungen.Count
            For i = 1 To count

                bedingung = selektion.actBedingungen(i)
                eigenschaft = dalteVio.ModulObjektDefinitionEx.getBedingungEigenschaft(def, bedingung)

                ' A condition whose property cannot be resolved ends this level, so later
                ' conditions get no cells and the counter stops there.
                If eigenschaft Is Nothing Then Exit Sub

                If applikation.feldAnzeigen(def, eigenschaft, bedingung, gruppenFeld, False) Then

                    dalteVio.ModulExport.getAusrichtungEigenschaft(eigenschaft)

                    If Not markierungsDatum Is Nothing Then
                        ' A field changed since the marking date gets a light green background;
                        ' otherwise the brush stays Nothing.
                        geändertAb = protokollIstGeändertAb(protokollListe, eigenschaft.actGebundenAn, markierungsDatum)
                    Else
                        geändertAb = False
                    End If

                    Dim color As Media.Brush = Nothing
                    If geändertAb Then color = Media.Brushes.LightGreen

                    ' An existing cell, for example one moved from a reusable row, is rebound to
                    ' this record and refreshed instead of being replaced.
                    zelle = getZelle(spaltenNr)
                    If Not zelle Is Nothing Then
                        zelle.actRecord = zeile
                        zelle.setBackground(color, textStyle)

                        'updateInhalt
                        zelle.initContent(Nothing)
                    Else
                        tabelleFelduser = CType(actTabelle.actColumns(spaltenNr), ClassTabellenColumnDb)
                        zelle = New ClassTabellenZelle(Me, spaltenNr, tabelleFelduser.actFormatierung, zeile, Nothing, "")
                        addZelle(zelle, textStyle, 1, color)
                    End If

                    ' The counter advances only for fields that get a cell.
                    spaltenNr = spaltenNr + 1

                End If

                ' A property shown as an object adds its sub-selection's columns right after the
                ' columns already placed.
                If applikation.objektAnzeigen(def, eigenschaft, bedingung) Then

                    If zeile Is Nothing Then
                        unterZeile = Nothing
                    Else
                        ' A missing sub-object gives Nothing, which the recursive call handles as
                        ' a row without a record.
                        unterZeile = zeile.getObjektZeile(eigenschaft.actGebundenAn, False, False, elteTra.ModulObjTypConst.deleteAuswahl.alle)
                    End If

                    insertZeileTextElemente(spaltenNr,
                                            eigenschaft.getUnterObjektDefinition(Nothing),
                                            bedingung.actUnterselektion, "",
                                            unterZeile, textStyle, menu, markierungsDatum)

                End If

            Next

        Catch ex As Exception
            elteTra.ModulMeldung.showError(ex, 0, "")
        End Try

    End Sub

    ''' <summary>
    ''' Finds the footer that belongs to this row: the first footer row at or after this row's
    ''' number. Returns Nothing when the table has no sums or no footer follows.
    ''' </summary>
    Public Function getFuss() As ClassTabellenFussDb

        Dim fuss As ClassTabellenFussDb = Nothing

        Try

            Dim tabelleDb = getTabelleDb()
            If Not tabelleDb.actHatSummen Then Return fuss

            For i = actZeilenNr To tabelleDb.actZeilen.Count

                Dim zeile As ClassTabellenZeileBasis = tabelleDb.actZeilen(i)

                If zeile.actTyp = ClassTabellenZeileBasis.typZeile.fuss Then
                    ' Relies on Option Strict Off to narrow the base row type to the footer type.
                    fuss = zeile
                    Return fuss
                End If

            Next

        Catch ex As Exception
            elteTra.ModulMeldung.showError(ex, 0, "")
        End Try

        Return fuss

    End Function

#Region "Ereignisprozeduren actZeile"
    Private Sub actZeile_recordInsert() Handles actZeile.recordInsertx

        Try

            Dim fuss = getFuss()
            If fuss Is Nothing Then Exit Sub

            Dim tabelle = getTabelleDb()

            ' BeginInvoke queues the sum update on the table's dispatcher, so it runs after the
            ' record event returns and on the thread that owns the controls.
            actTabelle.Dispatcher.BeginInvoke(
                        New Action(Of ClassTabellenFussDb)(AddressOf tabelle.updateSummen),
                        fuss)

        Catch ex As Exception
            elteTra.ModulMeldung.showError(ex, 0, "")
        End Try

    End Sub

    Private Sub actZeile_recordNewEditStatus() Handles actZeile.recordNewEditStatus

        Try

            actTabelle.Dispatcher.BeginInvoke(
                        New Action(Of dalteVio.ClassObjektRecord)(AddressOf showEditStatus),
                        actZeile)

        Catch ex As Exception
            elteTra.ModulMeldung.showError(ex, 0, "")
        End Try

    End Sub

    Private Sub actZeile_recordChanged(flagDeleteRestore As Boolean) Handles actZeile.recordChanged

        Try

            ' Only a delete or restore changes the shown edit status; the sums are updated for
            ' every change.
            If flagDeleteRestore Then
                actTabelle.Dispatcher.BeginInvoke(
                            New Action(Of dalteVio.ClassObjektRecord)(AddressOf showEditStatus),
                            actZeile)
            End If

            Dim fuss = getFuss()
            If Not fuss Is Nothing Then

                Dim tabelle = getTabelleDb()

                actTabelle.Dispatcher.BeginInvoke(
                            New Action(Of ClassTabellenFussDb)(AddressOf tabelle.updateSummen),
                            fuss)

            End If

        Catch ex As Exception
            elteTra.ModulMeldung.showError(ex, 0, "")
        End Try

    End Sub
#End Region ' Ereignisprozeduren actZeile

#Region "Ereignisprozeduren actLabelNr"
    Private Sub actLabel_MouseEnter(sender As Object, e As MouseEventArgs) Handles actLabelEvents.MouseEnter

        Try

            Dim tabelle As ClassTabelleDb = getTabelleDb()

            ' No popup timer is started while short infos are already being shown.
            If tabelle.actShowKurzinfos Then Exit Sub

            tabelle.startPopupTimer(Me)

        Catch ex As Exception
            elteTra.ModulMeldung.showError(ex, 0, "")
        End Try

    End Sub

    Private Sub actZeilenNrCtl_MouseLeave(sender As Object, e As MouseEventArgs) Handles actLabelEvents.MouseLeave

        Try

            Dim tabelle As ClassTabelleDb = getTabelleDb()
            ' Leaving the label releases any popup, whether it was shown or only pending.
            tabelle.freePopup()

        Catch ex As Exception
            elteTra.ModulMeldung.showError(ex, 0, "")
        End Try

    End Sub
#End Region ' Ereignisprozeduren actLabelNr

    Private Sub actZeile_recordNeuVerworfenx() Handles actZeile.recordNeuVerworfen

        Try
            ' A new record that was discarded takes its row out of the table.
            remove()

        Catch ex As Exception
            elteTra.ModulMeldung.showError(ex, 0, "")
        End Try

    End Sub

    Private Sub ClassTabellenZeileDb_freeData() Handles Me.eventFree

        Try
            ' Clearing the WithEvents field stops further record events from reaching this row.
            actZeile = Nothing

            getTabelleDb().freePopup()

        Catch ex As Exception
            elteTra.ModulMeldung.showError(ex, 0, "")
        End Try

    End Sub

    Private Sub ClassTabellenZeileDb_Selected() Handles Me.Selected

        Try

            ' Selecting the row makes its record the table's current record.
            actTabelle.actRecord = actZeile

        Catch ex As Exception
            elteTra.ModulMeldung.showError(ex, 0, "")
        End Try

    End Sub

End Class
