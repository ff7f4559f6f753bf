' A dialog for picking a record related to a main record: the combobox holds the main record, and
' each change of its selection rebuilds a list of related records beneath it in actPanelDaten. The
' constructor stores the main row and info text, ContentRendered fills the combobox through
' showDatensätze, and selectionChanged runs handleHauptdatensatzChanged, which drops the old list
' and builds one for the chosen record. OK, Enter, a double-click or an open request on the list
' all lead to datensatzWählen, which stores the pick and closes; cancel and Escape close without
' it.
Option Compare Text

Class FormularAdressAuswahl
    Public actApplikationUI As ClassApplikationUI

    Public actHauptZeile As dalteVio.ClassObjektRecord
    ''' <summary>
    ''' Result of the dialog, set only by datensatzWählen to the list's current row or, when none is
    ''' current, to actHauptZeile.
    ''' </summary>
    Public actUnterZeile As dalteVio.ClassObjektRecord = Nothing
    ''' <summary>
    ''' Stays False unless datensatzWählen runs, so closing through cancel, Escape or the window
    ''' frame leaves it False.
    ''' </summary>
    Public actErg As Boolean = False
    ''' <summary>
    ''' Declared WithEvents so the double-click and open-row events of whichever list is current
    ''' reach the handlers below; the list is replaced on every main-record change.
    ''' </summary>
    Private WithEvents actFormularListe As ClassFormularListe

    Public Sub New(ByVal applikationUI As ClassApplikationUI, ByVal zeile As dalteVio.ClassObjektRecord, ByVal info As String)

        Try
            Call InitializeComponent()
            ' The key "AdressAuswahl" is passed again in Closed, there with the third argument
            ' False.
            Call dalteVio.ModulWindow.checkWindowSize(Me, "AdressAuswahl", True, True, 0)

            Me.actApplikationUI = applikationUI
            Me.actInfoLbl.Content = info
            Me.actHauptZeile = zeile

        Catch e As Exception

            Call elteTra.ModulMeldung.showError(e, 0, "")
        End Try
    End Sub
    Private Sub FormularAdressAuswahl_ContentRendered(sender As Object, e As System.EventArgs) Handles Me.ContentRendered
        Try
            Me.Activate()
            Call showDatensätze(Me.actHauptZeile)
        Catch ex As Exception
            Call elteTra.ModulMeldung.showError(ex, 0, "")
        End Try
    End Sub
    Private Sub FormularAdressAuswahl_Closed(sender As Object, e As System.EventArgs) Handles Me.Closed

        Try

            ' The list is freed before its reference is dropped, matching the cleanup in
            ' insertUnterDatensätze.
            If Not Me.actFormularListe Is Nothing Then
                Call Me.actFormularListe.free()
                Me.actFormularListe = Nothing
            End If

            Me.actObjCombobox = Nothing

            Call dalteVio.ModulWindow.checkWindowSize(Me, "AdressAuswahl", False, True, 0)
        Catch ex As Exception
            Call elteTra.ModulMeldung.showError(ex, 0, "")
        End Try
    End Sub

    Private Sub btnHilfe_Click() Handles btnHilfe.Click
        Try
            Call dalteVio.ModulWindow.openHelp(Me.actApplikationUI.actApplikation.actApplHilfeDatei(), "address_dialog")
        Catch ex As Exception
            Call elteTra.ModulMeldung.showError(ex, 0, "")
        End Try
    End Sub

    Private Sub btnOk_Click() Handles btnOk.Click
        Try
            Call Me.datensatzWählen()
        Catch ex As Exception
            Call elteTra.ModulMeldung.showError(ex, 0, "")
        End Try
    End Sub
    Private Sub actFormularListe_eventMouseDoubleClickDatensatzTV(ByVal datensatzTV As ClassDatensatzTV, ByRef handled As Boolean) Handles actFormularListe.eventMouseDoubleClickDatensatzTV
        Try
            ' Reports the double-click as handled back to the raising list before the dialog picks
            ' the row and closes.
            handled = True

            Call Me.datensatzWählen()

        Catch ex As Exception
            Call elteTra.ModulMeldung.showError(ex, 0, "")
        End Try
    End Sub
    Private Sub actFormularListe_eventPreviewOpenTabellenZeile(ByVal tabellenZeile As ClassTabellenZeileDb, ByRef abbruch As Boolean) Handles actFormularListe.eventPreviewOpenTabellenZeile
        Try

            ' Sets the list's ByRef abbruch flag, so an open request on a row is answered by
            ' choosing that row here instead.
            abbruch = True

            Call Me.datensatzWählen()

        Catch ex As Exception
            Call elteTra.ModulMeldung.showError(ex, 0, "")
        End Try
    End Sub
    Private Sub datensatzWählen()

        Try

            ' If the list has no current row, the main record itself becomes the result, e.g.
            ' pressing OK with nothing selected returns actHauptZeile.
            Me.actUnterZeile = Me.actFormularListe.getActZeile()
            If Me.actUnterZeile Is Nothing Then
                Me.actUnterZeile = Me.actHauptZeile
            End If

            Me.actErg = True

            Call Me.Close()

        Catch ex As Exception
            Call elteTra.ModulMeldung.showError(ex, 0, "")
        End Try
    End Sub
    Private Sub btnAbbruch_Click() Handles btnAbbruch.Click
        Try
            Call Me.Close()
        Catch ex As Exception
            Call elteTra.ModulMeldung.showError(ex, 0, "")
        End Try
    End Sub

    Private Sub actObjComboBox_selectionChanged() Handles actObjCombobox.selectionChanged
        Try
            ' Dispatcher.Invoke runs the rebuild synchronously on the window's UI thread, which
            ' owns actPanelDaten.
            Call Me.Dispatcher.Invoke(New Action(AddressOf Me.handleHauptdatensatzChanged))
        Catch ex As Exception
            Call elteTra.ModulMeldung.showError(ex, 0, "")
        End Try
    End Sub
    Private Sub handleHauptdatensatzChanged()
        Try
            ' The old list leaves the panel first, so only one related-record list is shown after
            ' the new one is added.
            Call unterDatensätzeLöschen()

            Me.actHauptZeile = Me.actObjCombobox.getRecord()

            Call insertUnterDatensätze(Me.actHauptZeile)

        Catch ex As Exception
            Call elteTra.ModulMeldung.showError(ex, 0, "")
        End Try
    End Sub
    Public Function showDatensätze(ByVal zeile As dalteVio.ClassObjektRecord) As Boolean

        showDatensätze = False
        Try
            ' The object definition of the passed row drives both the combobox setup and the group
            ' header text.
            Dim objektDefinition As elteTra.ClassObjektDefinition = zeile.actDefinition
            Dim bildIndex As String
            Dim styleset As ClassStyleSet

            If objektDefinition.actBildIndex <> "" Then
                bildIndex = objektDefinition.actBildIndex
            End If
            styleset = Me.actApplikationUI.actStyleset

            ' The combobox is opened on the row's instance ID, so it starts on the record handed
            ' to the constructor.
            Call Me.actObjCombobox.init(Me.actApplikationUI, _
                                        objektDefinition, "", "", _
                                        zeile.actIDInstanz, False, "", "")


            Me.actObjektGruppe.Header = objektDefinition.actBezeichnung

            showDatensätze = True

        Catch e As Exception
            Call elteTra.ModulMeldung.showError(e, 0, "")
        End Try
    End Function
    Private Sub insertUnterDatensätze(ByVal zeile As dalteVio.ClassObjektRecord)

        Try
            ' A previous list is freed here, while its removal from the panel is done by
            ' unterDatensätzeLöschen; with a Nothing record the panel stays empty and
            ' actFormularListe stays Nothing.
            If Not Me.actFormularListe Is Nothing Then
                Me.actFormularListe.free()
                Me.actFormularListe = Nothing
            End If

            If zeile Is Nothing Then Exit Sub

            Me.actFormularListe = New ClassFormularListe(Me.actApplikationUI, Nothing, Nothing, False, Nothing, True, 0, 0, True, 0, False, False)
            ' The relation filter is set to the record's definition before setHauptZeile, so the
            ' list loads rows related to that record.
            Me.actFormularListe.actRecordNavigation.actDefRelationsFilter = zeile.actDefinition
            Me.actFormularListe.actRecordNavigation.setHauptZeile(zeile, True, True)
            Call System.Windows.Controls.DockPanel.SetDock(Me.actFormularListe, System.Windows.Controls.Dock.Top)

            Call Me.actPanelDaten.Children.Add(Me.actFormularListe)

        Catch e As Exception
            Call elteTra.ModulMeldung.showError(e, 0, "")
        End Try
    End Sub
    Private Sub unterDatensätzeLöschen()

        Try
            ' Keeps the first panel child and removes all after it, e.g. with three children
            ' indices 1 and 2 are removed.
            Call Me.actPanelDaten.Children.RemoveRange(1, Me.actPanelDaten.Children.Count - 1)

        Catch e As Exception
            Call elteTra.ModulMeldung.showError(e, 0, "")
        End Try
    End Sub

    Private Sub FormularAdressAuswahl_PreviewKeyDown(sender As Object, e As System.Windows.Input.KeyEventArgs) Handles Me.PreviewKeyDown
        Try
            Select Case e.Key
                Case System.Windows.Input.Key.Enter
                    ' While the dropdown is open, Enter is left to the combobox for choosing a
                    ' main record rather than confirming the dialog.
                    If Me.actObjCombobox.isDropDownOpen() = False Then
                        Call datensatzWählen()
                    End If
                Case System.Windows.Input.Key.Escape
                    Call Close()
            End Select
        Catch ex As Exception
            Call elteTra.ModulMeldung.showError(ex, 0, "")
        End Try
    End Sub

End Class
