' Maintains the appointment categories in a WPF window. Once the content is rendered, it loads all
' active category records into a table control. The row selected there becomes the current record
' that saving, deleting and the button states work on. Row selection and record change events both
' lead to enableMenu, which sets the save and delete buttons. Closing first tries to save and
' cancels the close if that does not succeed; only after the window has closed is its size handled
' and the table freed.
Imports System.Windows
Imports dalteVio
Imports elteTra
Imports dalteVio.ModulWindow
Imports elteTra.ModulMeldung
Imports dalteVio.ModulObjektRecordset
Imports elteTra.ModulObjTypConst

Partial Public Class FormularKategorien

    ''' <summary>
    ''' Used by every handler to reach the application, so it must be set by the constructor before
    ''' any other handler runs.
    ''' </summary>
    Public actApplikationUI As ClassApplikationUI
    ''' <summary>
    ''' Stays Nothing until ContentRendered builds it; until then enableMenu and the new-category
    ''' button throw, and showError reports it.
    ''' </summary>
    Private WithEvents actTabelle As ClassTabelleDb
    ''' <summary>
    ''' Record of the selected row, or Nothing; being WithEvents, its change events keep the buttons
    ''' up to date.
    ''' </summary>
    Private WithEvents actRecord As dalteVio.ClassObjektRecord

    Public Sub New(ByVal applikationUI As ClassApplikationUI)
        Try
            InitializeComponent()

            ' Called with True here and with False in the Closed handler under the same key,
            ' pairing the size handling for opening and closing.
            checkWindowSize(Me, "Terminplaner_Kategorien", True, True, 0)

            actApplikationUI = applikationUI

        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    Private Sub FormularKategorien_Closed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Closed
        Try
            checkWindowSize(Me, "Terminplaner_Kategorien", False, True, 0)

            ' Setting a WithEvents field to Nothing detaches its handlers before the table is
            ' freed.
            actRecord = Nothing

            If actTabelle IsNot Nothing Then
                actTabelle.free()
                actTabelle = Nothing
            End If

        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    Private Sub FormularKategorien_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        Try
            ' speichern returns True when no row is selected, so the window closes without a
            ' prompt; a failed or throwing save keeps it open.
            e.Cancel = Not speichern(True)

        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    Private Sub FormularKategorien_ContentRendered(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.ContentRendered

        Try
            ' If the definition or query cannot be obtained, the window stays empty and actTabelle
            ' remains Nothing.
            Dim actObjektDefinition As ClassObjektDefinition = actApplikationUI.actApplikation.getObjektDefinition(ModulObjTypConst.IDObjektTerminKategorien, True)
            If actObjektDefinition Is Nothing Then Exit Sub

            Dim actAbfrage As ClassAbfrage = actApplikationUI.actApplikation.newAbfrage(actObjektDefinition, ClassAbfrage.abfrageTyp.Selektion, ClassAbfrage.abfrageAuswahl.Alle, Nothing, "", deleteAuswahl.nurAktive)
            If actAbfrage Is Nothing Then Exit Sub

            actTabelle = newTabelle(actApplikationUI, actAbfrage, False, False, False, False, True, False, False, False)
            actBorderDaten.Child = actTabelle

        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    'Schließen
    Private Sub btnSchließen_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnSchließen.Click
        Try
            Close()
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    'Hilfe
    Private Sub btnHilfe_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnHilfe.Click
        Try
            openHelp(actApplikationUI.actApplikation.actApplHilfeDatei(), "Kategorien")
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    Private Sub btnNeueKategorie_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnNeueKategorie.Click
        Try
            Dim actObjektDefinition As ClassObjektDefinition = actApplikationUI.actApplikation.getObjektDefinition(ModulObjTypConst.IDObjektTerminKategorien, True)

            If actObjektDefinition Is Nothing Then Exit Sub

            ' This local shadows the field; the field only changes when the table raises
            ' newSelectedRow for the inserted row.
            Dim actRecord As ClassObjektRecord = newObjektRecord(actApplikationUI.actApplikation, actObjektDefinition, "", deleteAuswahl.nurAktive, "*", True, True)
            actRecord.beginEdit(False)

            Dim actZeile As ClassTabellenZeileDb = actTabelle.insertZeile(actRecord, True)
            If actZeile Is Nothing Then Exit Sub

            actZeile.focus("name")
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    'löschen
    Private Sub btnLöschen_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnLöschen.Click
        Try
            If actRecord Is Nothing Then Exit Sub

            ' Usage is checked against the appointment/task objects, whose Kategorie field holds
            ' the category instance ID; a record that is already deleted skips the check and is
            ' simply restored.
            Dim actObjektDefinition As ClassObjektDefinition = actApplikationUI.actApplikation.getObjektDefinition(ModulObjTypConst.IDObjektAufgabenTermine, True)

            If actObjektDefinition Is Nothing Then Exit Sub

            ' The filter embeds the instance ID in quotes, e.g. ID 42 gives Kategorie='42'.
            If Not actRecord.getDeleted() AndAlso actApplikationUI.actApplikation.datenVorhanden(actObjektDefinition, "Kategorie='" & actRecord.actIDInstanz & "'", deleteAuswahl.nurAktive) Then
                If aBMsgBoxX("Diese Kategorie wird noch in einigen Datensätzen verwendet. Wenn Sie diese jetzt löschen, wird die Kategorie in diesen Datensätzen ebenfalls gelöscht. Fortfahren?", MessageBoxButton.YesNo, MessageBoxResult.No, "", "", "", "", False, MessageBoxImage.None, False) = MessageBoxResult.No Then Exit Sub

                Dim actRecordset As ClassObjektRecordset = actApplikationUI.actApplikation.loadRecords(actObjektDefinition, "Kategorie", "Kategorie='" & actRecord.actIDInstanz & "'", "", 0, True, deleteAuswahl.nurAktive, Nothing, Nothing)
                If actRecordset Is Nothing Then Exit Sub

                ' If any update fails, the loop exits and the category is not deleted, although
                ' the records updated before it stay cleared.
                For Each actRecord_ As ClassObjektRecord In actRecordset
                    actRecord_.setValue("Kategorie", "", True)

                    If Not actRecord_.update("", True, False, False, False) Then Exit Sub
                Next
            End If

            ' Passing the current deleted flag toggles the state: a deleted category is restored,
            ' an active one is deleted.
            actRecord.deleteRestoreDatensatz(actRecord.getDeleted(), True, "", Nothing)

            ' Refreshes the button so it reads Wiederherstellen or Löschen according to the new
            ' state.
            enableMenu()
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    'speichern
    Private Sub btnSpeichern_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnSpeichern.Click
        Try
            speichern(False)
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    Private Function speichern(Optional ByVal inklMeldung As Boolean = False) As Boolean
        Try
            If actRecord Is Nothing Then
                Return True
            End If

            Return saveRecord(actApplikationUI, actRecord, inklMeldung, "")

        Catch ex As Exception
            showError(ex, 0, "")
        End Try

        ' Nothing converts to False here, so an exception counts as a failed save.
        Return Nothing
    End Function

    ''' <summary>
    ''' aktualisiert die Statusanzeige
    ''' </summary>
    Private Sub actRecord_Events() Handles actRecord.valueChanged, actRecord.recordNewEditStatus
        Try
            enableMenu()
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    Private Sub actTabelle_newSelectedRow() Handles actTabelle.newSelectedRow
        Try
            ' Reassigning the WithEvents field moves the change handlers to the newly selected
            ' record.
            actRecord = actTabelle.getActZeile()

            enableMenu()

        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    ''' <summary>
    ''' Benutzeroberfläche freigeben, wenn keine Datensätze sichtbar sind oder ein Datensatz gelöscht ist
    ''' </summary>
    Private Sub enableMenu()

        Try
            Dim actRecord_ As ClassObjektRecord = actTabelle.getActZeile()

            ' For example, a row that is unchanged, not in edit mode and not new leaves saving
            ' disabled.
            btnSpeichern.IsEnabled = actRecord_ IsNot Nothing AndAlso (actRecord_.isChanged() OrElse actRecord_.getEditStatus() = typEditStatus.edit OrElse actRecord_.isNew())

            ' The label follows the toggle done by btnLöschen_Click, showing Wiederherstellen for
            ' a deleted record.
            btnLöschen.text = If(actRecord_ IsNot Nothing AndAlso actRecord_.getDeleted(), "Wiederherstellen", "Löschen")
            btnLöschen.IsEnabled = actRecord_ IsNot Nothing

        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

End Class
