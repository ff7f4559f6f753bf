' Two WPF dialogs for archived documents: one edits a document record through a ClassFormular, the
' other collects filter conditions for documents. The edit dialog builds its form only after the
' window content has rendered. While the form shows, its event handlers here suppress fields with
' unsuitable bindings, unlock draft fields and remember the text element bound to the user's
' default input field, which then gets the focus. Callers read actErg and actAktion after closing,
' and actBedingungen from the filter dialog. Option Compare Text makes every string comparison
' here case-insensitive, including the binding names checked in the handlers.
Option Compare Text

Imports System.Windows
Imports System.Windows.Input
Imports elteTra
Imports elteTra.ModulDatentypen
Imports elteTra.ModulObjTypConst
Imports dalteVio
Imports dalteVio.ModulWindow

''' <summary>
''' Formular zur Bearbeitung der Angaben eines Archivdokuments.
''' </summary>
''' <remarks></remarks>
Public Class FormularArchivDokument
    ''' <summary>
    ''' Applikation, Formular und Fehlerbehandlung
    ''' </summary>
    Private actApplikationUI As ClassApplikationUI
    ''' <summary>
    ''' Dokumentenrecord dessen Dokument angezeigt werden soll.
    ''' </summary>
    Private actDokuRecord As ClassObjektRecord
    ''' <summary>
    ''' Bestimmt, ob sämtliche Felder zum Anzeigen/Bearbeiten zur Verfügung stehen, oder ob nur die allgemein angezeigten (Standard)-Felder angezeigt werden.
    ''' </summary>
    Private actShowZuordnung As Boolean

    ''' <summary>
    ''' When True, save refuses to confirm until the record's mandatory fields pass
    ''' checkPflichtfelder.
    ''' </summary>
    Private actCheckPflichtFelder As Boolean
    ''' <summary>
    ''' Gibt an, ob die Eingabe bestätigt wurde (False bei Abbruch oder Schließen über das Schließkreuz).
    ''' </summary>
    Public actErg As Boolean = False
    ''' <summary>
    ''' Legt fest, welche Aktion auf Grundlage der Eingaben durchgeführt werden soll.
    ''' </summary>
    Public actAktion As ModulArchiv.typAktion = ModulArchiv.typAktion.keineAktion
    ''' <summary>
    ''' Formular, über das die Ausgabe der Textelemente erfolgt.
    ''' </summary>
    WithEvents actFormular As ClassFormular
    ''' <summary>
    ''' Textelement, das nach dem Anzeigen des Formulars den Fokus erhält.
    ''' </summary>
    Private actFocusTextelement As ClassTextelement = Nothing

    ''' <summary>
    ''' Binding name read from the user option, "info" if unset; afterInsertFormularFeld compares it
    ''' case-insensitively with each inserted field's binding.
    ''' </summary>
    Private actFocusFeld As String

    Public Sub New(applikationUI As ClassApplikationUI,
                   dokuZeile As ClassObjektRecord,
                   showAktion As Boolean,
                   showZuordnung As Boolean,
                   checkPflichtFelder As Boolean)
        Try
            Me.InitializeComponent()
            checkWindowSize(Me, "ArchivDokument", True, True, 0)
            Me.actApplikationUI = applikationUI
            Me.actDokuRecord = dokuZeile
            Me.actShowZuordnung = showZuordnung
            Me.actCheckPflichtFelder = checkPflichtFelder

            ' Index 0 is preselected so actAktion gets a defined value even when the combo box
            ' stays hidden.
            Me.ComboBoxAktion.SelectedIndex = 0
            ' The box is hidden if either the caller disables actions or the application lacks
            ' support for creating tasks or appointments; both operands of Or are always
            ' evaluated.
            If Not showAktion Or Not applikationUI.actSupportAufgabeTerminAnlegen Then
                Me.ComboBoxAktion.Visibility = Visibility.Hidden
            End If

            actFocusFeld = nzStr(actApplikationUI.actApplikation.getGlobalUserOption("DokumentenVerwaltung", "StandardEingabefeld", dbFeldTyp.typText, "info", False))
        Catch exc As Exception
            showError(exc, 0, "")
        End Try
    End Sub

    Private Sub actFormular_beforeInsertAbschnittEintrag(eigenschaft As ClassObjektEigenschaft, ByRef insert As Boolean) Handles actFormular.beforeInsertFormularFeld
        Try
            If Not actShowZuordnung Then
                'kein Einfügen von Textelementen, die auf Strukturen gebunden sind, die auf Archivdokumente nicht anwendbar sind.
                Select Case eigenschaft.actGebundenAn
                    ' Only these bindings are suppressed, and only without showZuordnung; for all
                    ' other fields the insert flag keeps the value the form passed in.
                    Case "IDAdresse", "IDVertrag", "IDSchaden", "IDWeitereDaten", "IDAufgabeTermin"
                        insert = False
                End Select
            End If

        Catch exc As Exception
            showError(exc, 0, "")
        End Try
    End Sub

    Private Sub actFormular_checkFeldFormatierung(formatierung As ClassTextelementFormatierung, record As dalteVio.ClassObjektRecord) Handles actFormular.checkFeldFormatierung
        Try
            If formatierung.actGebundenAn = "Entwurf" Then
                ' Draft fields become editable for drafts and unsaved records; otherwise their
                ' formatting stays as the form set it, and if the value cannot be converted by
                ' CBool the error is reported and nothing is unlocked.
                If CBool(actDokuRecord.getValue("Entwurf")) Or actDokuRecord.isNew Then
                    formatierung.actSchreibschutz = False
                    formatierung.actNurLöschbar = False
                End If
            End If
        Catch exc As Exception
            showError(exc, 0, "")
        End Try
    End Sub

    Private Sub actFormular_afterInsertFormularFeld(feld As ClassFormularFeld) Handles actFormular.afterInsertFormularFeld
        Try
            'Textelement merken, das an das Standard-Eingabefeld gebunden ist
            If feld.actTextelement.actFormatierung.actGebundenAn = actFocusFeld Then
                actFocusTextelement = feld.actTextelement
            End If
        Catch exc As Exception
            showError(exc, 0, "")
        End Try
    End Sub

    Private Sub FormularArchivDokument_ContentRendered(sender As Object, e As EventArgs) Handles Me.ContentRendered
        Try
            ' Creating the form here means the insert and formatting handlers fire during
            ' showFormular, so actFocusTextelement is set before the focus step below.
            actFormular = New ClassFormular(actApplikationUI, actDokuRecord, False, Nothing, False, True, Nothing, False, False, Nothing, False, True, True)
            Me.actBorder.Child = actFormular
            actFormular.showFormular()
            ' The window is activated first so the keyboard focus lands in this window.
            Me.Activate()
            If actFocusTextelement IsNot Nothing Then
                actFocusTextelement.Focus()
            End If
        Catch exc As Exception
            showError(exc, 0, "")
        End Try

    End Sub

    Private Sub FormularArchivDokument_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        Try
            'wenn das Formular geschlossen werden soll, muss die Änderung vorher bestätigt worden sein. Daher muss als erstes das Updaten von Textelementen erfolgen.
            If Not Me.btnAbbruch.Focus() Then
                e.Cancel = True
            End If
        Catch exc As Exception
            showError(exc, 0, "")
        End Try
    End Sub

    Private Sub FormularArchivDokument_Closed(sender As Object, e As EventArgs) Handles Me.Closed
        Try
            ' Stores the window size under the same key the constructor restored it from.
            checkWindowSize(Me, "ArchivDokument", False, True, 0)
        Catch exc As Exception
            showError(exc, 0, "")
        End Try
    End Sub

    Private Sub btnHilfe_Click() Handles btnHilfe.Click
        Try
            openHelp(actDokuRecord.actApplikation.actApplHilfeDatei, "archiveDocument")
        Catch exc As Exception
            showError(exc, 0, "")
        End Try
    End Sub

    Private Sub btnOk_Click() Handles btnOk.Click
        Try

            ' On a failed check the window stays open and actErg remains False.
            If Not Me.save Then Return

            Me.Close()

        Catch exc As Exception
            showError(exc, 0, "")
        End Try
    End Sub

    Private Function save() As Boolean
        Dim ergb As Boolean = False

        Try
            If actCheckPflichtFelder Then
                ' Returning here leaves actErg and actAktion untouched.
                If Not actDokuRecord.checkPflichtfelder(True) Then Return False
            End If

            Me.actErg = True
            ' The combo box index converts directly to typAktion, so the item order has to match
            ' the enum's numeric values, for example index 0 becomes the enum value 0.
            Me.actAktion = Me.ComboBoxAktion.SelectedIndex
            ergb = True

        Catch exc As Exception
            ' An exception leaves ergb False, so callers do not close the window.
            showError(exc, 0, "")
        End Try

        Return ergb
    End Function

    Private Sub btnAbbruch_Click() Handles btnAbbruch.Click
        Try
            Me.Close()
        Catch exc As Exception
            showError(exc, 0, "")
        End Try
    End Sub

    Private Sub FormularArchivDokument_PreviewKeyDown(sender As Object, e As KeyEventArgs) Handles Me.PreviewKeyDown
        Try
            ' The check uses the exact type ClassComboBox, so Enter and Escape still reach an open
            ' drop-down of that class for choosing an item.
            If Not (e.Source.GetType Is GetType(ClassComboBox) AndAlso CType(e.Source, ClassComboBox).IsDropDownOpen) Then
                Select Case e.Key
                    Case Key.Enter, Key.Return
                        e.Handled = True

                        ' Focusing OK first commits any pending text-element edit before
                        ' validation; Close then runs the Closing handler once more.
                        If Not Me.btnOk.Focus() Then Return
                        If Not Me.save Then Return
                        Me.Close()

                    Case Key.Escape
                        e.Handled = True
                        ' Escape closes without saving, so actErg stays False and actAktion keeps
                        ' its previous value.
                        Me.Close()
                End Select
            End If

        Catch exc As Exception
            showError(exc, 0, "")
        End Try
    End Sub
End Class

''' <summary>
''' Formularklasse zum Filtern nach Dokumenteninhalten
''' </summary>
''' <remarks></remarks>
Public Class FormularArchivDokumentFilterKriterien
    ''' <summary>
    ''' Applikation und Formular, in dem dieses Objekt angezeigt wird.
    ''' </summary>
    ''' <remarks></remarks>
    Private actApplikationUI As ClassApplikationUI
    ''' <summary>
    ''' Tabellenelement, welches die Suchkriterien auflistet.
    ''' </summary>
    ''' <remarks></remarks>
    Private actTabelleKriterien As ClassTabelleFilterKriterien
    ''' <summary>
    ''' Übergabeinstrument für die Suchkriterien im Aufrufmodus.
    ''' </summary>
    Public actBedingungen As Collection

    ''' <summary>
    ''' The passed conditions only prefill the criteria table; actBedingungen stays Nothing until OK
    ''' is pressed.
    ''' </summary>
    Public Sub New(applikationUI As ClassApplikationUI, bedingungen As Collection)
        Try
            Me.InitializeComponent()
            checkWindowSize(Me, "ArchivDokumentFilterKriterien", True, True, 0)
            Me.actApplikationUI = applikationUI

            ' The table needs the document object definition to offer the document fields as
            ' criteria.
            Dim objektDef As ClassObjektDefinition = actApplikationUI.actApplikation.getObjektDefinition(ModulObjTypConst.IDObjektDokumente, True)

            Me.actTabelleKriterien = New ClassTabelleFilterKriterien(actApplikationUI, objektDef, bedingungen)
            ' The larger right and bottom margins leave room beside the table.
            actTabelleKriterien.Margin = New Thickness(12, 12, 41, 41)
            Me.actGrid.Children.Add(actTabelleKriterien)

        Catch exc As Exception
            showError(exc, 0, "")
        End Try
    End Sub

    Private Sub FormularArchivDokumentFilterKriterien_Closed(sender As Object, e As EventArgs) Handles Me.Closed
        Try
            checkWindowSize(Me, "ArchivDokumentFilterKriterien", False, True, 0)
        Catch exc As Exception
            showError(exc, 0, "")
        End Try
    End Sub

    Private Sub btnAbbruch_Click(sender As Object, e As RoutedEventArgs) Handles btnAbbruch.Click
        Try
            ' Nothing tells the caller the dialog was cancelled; closing via the title bar gives
            ' the same result, because nothing else assigns the field.
            Me.actBedingungen = Nothing
            Me.Close()
        Catch exc As Exception
            showError(exc, 0, "")
        End Try
    End Sub

    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs) Handles btnOK.Click
        Try
            ' A new collection is built on each OK, one condition per table row in row order; an
            ' empty table yields an empty collection, unlike the Nothing of a cancel.
            Me.actBedingungen = New Collection

            Dim abtz As ClassTabellenzeileFilterKriterium
            For Each abtz In Me.actTabelleKriterien.actZeilen
                Me.actBedingungen.Add(abtz.getBedingung)
            Next

            Me.Close()
        Catch exc As Exception
            showError(exc, 0, "")
        End Try
    End Sub

    Private Sub btnKriteriumLöschen_Click(sender As Object, e As RoutedEventArgs) Handles btnKriteriumLöschen.Click
        Try
            ' Removes the table's current row; any error is reported and the table stays as it
            ' was.
            Me.actTabelleKriterien.actTabellenZeile.remove()
        Catch exc As Exception
            showError(exc, 0, "")
        End Try
    End Sub

    Private Sub btnKriteriumHinzufügen_Click(sender As Object, e As RoutedEventArgs) Handles btnKriteriumHinzufügen.Click
        Try
            ' Adds an empty criterion row to the table.
            Me.actTabelleKriterien.neueZeileEinfügen(True, Nothing)
        Catch exc As Exception
            showError(exc, 0, "")
        End Try
    End Sub

End Class
