' Shows one record as a collapsible form inside a form page. The header of the sub-page holds an
' icon that switches between hiding empty fields and showing all fields, and an icon for the
' record's edit status. The form is built only when the expander opens or the view mode is
' toggled; both paths go through `showFormular`. Events raised by the record are passed to the UI
' thread with `Dispatcher.Invoke`, where they refresh the header text, update the edit icon, or
' remove the sub-page. Events raised by the form are forwarded to the owning form page. `free`
' releases the form, clears the viewer and detaches the record.
Option Compare Text
Imports System.Windows
Imports System.Windows.Input
Imports dalteVio
Imports elteTra
Public Class ClassUnterseiteFormular
    Inherits ClassUnterseiteBasis
    'actBezeichnung ist der Name der Formular-Definition
    'dieser Name darf im Formular selbst nicht angezeigt werden; deshalb Zuweisung in der Unterseite selbst
    Public actBezeichnung As String

    ''' <summary>
    ''' The current view mode. It is toggled by the view icon and read by `showFormular` and
    ''' `updateAnsicht`.
    ''' </summary>
    Public actHideLeereFelder As Boolean
    ''' <summary>
    ''' Declared WithEvents so that the record's change, discard and edit-status events reach the
    ''' handlers below.
    ''' </summary>
    Public WithEvents actZeile As ClassObjektRecord
    ''' <summary>
    ''' Stays Nothing until the form is first built. `actExpander_Expanded` uses this to build the
    ''' form only once.
    ''' </summary>
    Public WithEvents actFormular As ClassFormular = Nothing
    Public WithEvents actAnsichtImage As ClassImage = Nothing
    Public WithEvents actViewer As ClassScrollViewer = Nothing 'damit andere Controls als Formular darin angezeigt werden können

    Public actEditImage As ClassImage = Nothing 'wird als var in updateEditstatus benötigt

    ''' <summary>
    ''' The expander's header panel. The view icon and the edit icon are inserted here, and drag and
    ''' drop is handled only on this panel.
    ''' </summary>
    Private WithEvents actKopfPanel As Windows.Controls.DockPanel

    '***********************************************************************************************************************************
    '***********************************************************************************************************************************
    '***********************************************************************************************************************************
    Public Sub New(formularSeite As ClassFormularSeite, zeile As ClassObjektRecord, bezeichnung As String, Optional hideLeereFelder As Boolean = False)

        ' The label and info passed here are recomputed the same way in `updateInfo` whenever the
        ' record changes.
        MyBase.New(formularSeite, typUnterseite.formular, zeile.actDefinition, HorizontalAlignment.Right, getDefName(zeile.actDefinition, bezeichnung) & ":", getFormularListeInfo(zeile, ""), Nothing)
        actZeile = zeile
        actBezeichnung = bezeichnung 'Bezeichnung=Name der Formular-Definition

        ' The page setting can only force hiding on. A False argument cannot override a page that
        ' hides empty fields.
        If actFormularSeite.actHideLeereDatenfelder Then
            hideLeereFelder = True
        End If
        actHideLeereFelder = hideLeereFelder

        '***********************************************************************************************************************************
        'das Formular wird erst aufgebaut, wenn der Expander auch geöffnet wird!!!!
        '***********************************************************************************************************************************
        'Ansicht
        actAnsichtImage = New ClassImage("document_up.ico", 16, 16, True)
        ' The view icon is right-aligned and docked right, with a small left margin.
        actAnsichtImage.HorizontalAlignment = HorizontalAlignment.Right
        actAnsichtImage.Margin = New Thickness(6, 0, 0, 0)
        ' Focusable is required because the mouse handler exits when `Focus` fails.
        actAnsichtImage.Focusable = True
        Windows.Controls.DockPanel.SetDock(actAnsichtImage, Windows.Controls.Dock.Right)

        actKopfPanel = actExpander.actKopfPanel 'damit After/DragDrop-Simulation nur beim hKopf-Panel: und nicht beim FormularInhalt etc
        ' Inserted at index 0. A later edit icon is also inserted at index 0, so the edit icon
        ' ends up in front of this one.
        actKopfPanel.Children.Insert(0, actAnsichtImage)

        'DragDrop gestattet?
        Me.actKopfPanel.AllowDrop = hatRelation(zeile.actDefinition, ModulObjTypConst.IDObjektDokumente) 'kann DragDropObjekte aufnehmen

        ' The edit icon is set up first. `updateAnsicht` then replaces the initial icon and
        ' tooltip to match `actHideLeereFelder`.
        updateEditStatus()
        updateAnsicht()
        '***********************************************************************************************************************************
    End Sub
    '***********************************************************************************************************************************
    '***********************************************************************************************************************************
    '***********************************************************************************************************************************
    Public Overridable Sub free()

        Try

            ' The base part is freed first, before the form and viewer.
            freeBasis()

            'wenn das Formular ausgeklappt ist, dann ist es auch aufgbaut, die Collection umfasst also auch das Formular: kann, wie die CTls, also weg
            If actFormular IsNot Nothing Then
                ' The form exists only if the expander was opened or the view was toggled.
                actFormular.free()
                actFormular = Nothing
            End If
            'Formular kann bereits entfernt sei, wenn das Dokument aus der Ansicht entfernt wird (Fall.vb, Doppelclick auf Dokument)
            If actViewer IsNot Nothing Then
                ' Clearing the content detaches the form from the viewer. The viewer itself is
                ' kept.
                actViewer.Content = Nothing 'kann, wie die CTls, also weg
            End If

            ' Setting a WithEvents field to Nothing unhooks its event handlers, so the record's
            ' events no longer reach this sub-page.
            actZeile = Nothing

        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    '************************************************************************************************************
    '************************************************************************************************************
    Public Sub showFormular()

        Try

            ' New records always show all fields. Example: if `istNeu` is True, `Not istNeu And
            ' actHideLeereFelder` is False whatever the view mode.
            Dim istNeu As Boolean = actZeile.isNew

            If actFormular IsNot Nothing Then
                ' The old form is freed before it is replaced. Assigning the WithEvents field then
                ' moves the handlers to the new form.
                actFormular.free()
            End If

            actFormular = New ClassFormular(actFormularSeite.actApplikationUI, actZeile, Not istNeu And Me.actHideLeereFelder, _
                                            actFormularSeite.actMarkiereÄnderungenAb, actFormularSeite.actSchreibschutz, True, Nothing, True, _
                                            False, Nothing, False, True, True)
            ' The form's content is filled first. Alignment and placement follow.
            actFormular.showFormular()

            actFormular.VerticalAlignment = VerticalAlignment.Top 'ohne VA kommt das Formular aus mittig
            actFormular.HorizontalAlignment = HorizontalAlignment.Stretch 'analog HA

            'erst mal prüfen, ob Formular nur aus Register besteht: dann setContainerCtl und durchleiten eines evtl. aktiven Registers
            If Not actFormular.actReg Is Nothing Then
                actExpander.content = actFormular
                actSplitter.setCtl(actFormular, getDefaultFormularHeight(actFormularSeite.actApplikationUI.actApplikation, actZeile.actDefinition, actFormularSeite.actApplikationUI.actStyleset))

                'sonst: evt. scrollViewer nötig
            Else
                ' The viewer is created and wired into the splitter and expander only once. Later
                ' rebuilds only swap its content.
                If actViewer Is Nothing Then
                    actViewer = New ClassScrollViewer
                    ' The horizontal scroll bar is always shown and vertical scrolling is
                    ' disabled. The splitter controls the height instead.
                    actViewer.HorizontalScrollBarVisibility = Windows.Controls.ScrollBarVisibility.Visible
                    actViewer.VerticalScrollBarVisibility = Windows.Controls.ScrollBarVisibility.Disabled
                    actViewer.VerticalAlignment = VerticalAlignment.Top 'ohne VA kommt das Formular aus mittig

                    actSplitter.setCtl(actViewer, getDefaultFormularHeight(actFormularSeite.actApplikationUI.actApplikation, actZeile.actDefinition, actFormularSeite.actApplikationUI.actStyleset))

                    actExpander.content = actViewer
                End If

                actViewer.Content = actFormular
            End If

            ' The icon is refreshed after every rebuild so that it matches the mode just applied.
            updateAnsicht()

        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    '***********************************************************************************************************************************
    '***********************************************************************************************************************************
    '***********************************************************************************************************************************
    Private Sub updateAnsicht()

        Try

            Dim filename As String
            Dim tip As String

            'der Actionspfeil weist jeweils auf die einzunehmende Ansichtsform
            If actHideLeereFelder Then
                filename = "document_down.ico"
                tip = "Alle Felder anzeigen"
            Else
                filename = "document_up.ico"
                tip = "Nur Felder mit Daten anzeigen"
            End If

            actAnsichtImage.Source = getIcon(filename)
            actAnsichtImage.ToolTip = tip

        Catch ex As Exception
            showError(ex)
        End Try
    End Sub
    '************************************************************************************************************
    '************************************************************************************************************
    Private Sub actAnsichtImage_PreviewMouseDown(sender As Object, e As MouseButtonEventArgs) Handles actAnsichtImage.PreviewMouseDown
        'Anzeigemodus umschalten

        Try

            ' The toggle happens only if the icon can take the focus.
            If Not actAnsichtImage.Focus Then Exit Sub

            e.Handled = True 'Ereignis hier abgehandelt -> nicht weiterleiten; verhindert zum Beispiel, dass eine Order aufgeklappt wird
            ' The mode flips before the rebuild, so `showFormular` reads the new value.
            actHideLeereFelder = Not actHideLeereFelder

            'ist der Expander schon geöffnet ist, dann Anzeige neu aufbauen; hier kann jeweils immer neu aufgebaut werden
            If actExpander.IsExpanded Then
                showFormular()
            Else
                If actFormular IsNot Nothing Then
                    showFormular()
                End If
                actExpander.IsExpanded = True
            End If

        Catch ex As Exception
            showError(ex)
        End Try
    End Sub
    '***********************************************************************************************************************************
    '***********************************************************************************************************************************
    '***********************************************************************************************************************************
    Private Sub actKopfPanel_DragEnterOver(sender As Object, e As System.Windows.DragEventArgs) Handles actKopfPanel.DragEnter, actKopfPanel.DragOver
        '(während DragOver wird DragEnter ausgelöst)

        Try

            ' Both DragEnter and DragOver reach this handler. The decision is left to
            ' `handleDragEnterOver` with this record.
            handleDragEnterOver(actZeile, e)

        Catch ex As Exception
            showError(ex)
        End Try
    End Sub
    Private Sub actKopfPanel_Drop(sender As Object, e As System.Windows.DragEventArgs) Handles actKopfPanel.Drop
        'DragDrop nur bei akzeptierter Zielform ausführen (.effect)

        Try

            ' A drop whose effects are None is ignored.
            If e.Effects = System.Windows.DragDropEffects.None Then Exit Sub

            ' The dropped data is inserted for this record with the effects returned by
            ' `getZielEffects`.
            Call dragDropEinfügen(actFormularSeite.actApplikationUI, actZeile, e.Data, getZielEffects(e))

        Catch ex As Exception
            showError(ex)
        End Try
    End Sub
    '***********************************************************************************************************************************
    '***********************************************************************************************************************************
    '***********************************************************************************************************************************
    Private Sub actFormular_afterInsertFormularFeld(feld As ClassFormularFeld) Handles actFormular.afterInsertFormularFeld

        Try

            ' Forwards the field-insert event of the current form to the form page.
            actFormularSeite.raiseAfterInsertFormularFeld(feld)

        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    Private Sub actFormular_checkFeldFormatierung(formatierung As ClassTextelementFormatierung, record As ClassObjektRecord) Handles actFormular.checkFeldFormatierung

        Try

            ' Forwards the formatting check of the current form to the form page, with the record
            ' concerned.
            actFormularSeite.raiseCheckFeldformatierung(formatierung, record)

        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    '***********************************************************************************************************************************
    '***********************************************************************************************************************************
    '***********************************************************************************************************************************
    Private Sub actZeile_recordChanged(flagDeleteRestore As Boolean) Handles actZeile.recordChanged

        Try

            ' `Dispatcher.Invoke` runs `updateInfo` on the UI thread and blocks the raising thread
            ' until it has finished.
            Me.Dispatcher.Invoke(New Action(AddressOf updateInfo))

        Catch ex As Exception
            showError(ex)
        End Try
    End Sub
    Private Sub updateInfo()

        Try

            'wenn dieses Unterseite gelöscht wird, dann kann updateInfo trotzdem noch ausgelöst werden und wirft einen Fehler
            'das Rauslöschen der Unterseite erfolgt jedoch asynchron, deshalb ist hier ein Exception-Handing nötig -> Diese Unterseite ist bereits gelöscht
            If actTyp = typUnterseite.leer Then Exit Sub

            ' Label and info are rebuilt the same way as in the constructor, and then the edit
            ' icon is refreshed.
            setBezeichnung(getDefName(actZeile.actDefinition, actBezeichnung) & ":")
            setInfo(getFormularListeInfo(actZeile, ""))
            updateEditStatus()

        Catch ex As Exception
            showError(ex)
        End Try
    End Sub
    Private Sub actZeile_recordNeuVerworfen() Handles actZeile.recordNeuVerworfen

        Try

            ' A discarded new record removes this sub-page from its form page, on the UI thread.
            Me.Dispatcher.Invoke(New Action(AddressOf entfernen))

        Catch ex As Exception
            showError(ex)
        End Try
    End Sub
    Private Sub entfernen()

        Try

            ' There is nothing to remove from if the sub-page has no form page.
            If actFormularSeite Is Nothing Then Exit Sub

            '***********************************************************************************************************
            'Update muss mit dieser Unterseite BLOCKIEREN
            '***********************************************************************************************************
            actFormularSeite.remove(Me)

        Catch ex As Exception
            showError(ex)
        End Try
    End Sub
    Private Sub actZeile_recordNewEditStatus() Handles actZeile.recordNewEditStatus

        Try

            ' The edit icon is refreshed on the UI thread whenever the record's edit status
            ' changes.
            Me.Dispatcher.Invoke(New Action(AddressOf updateEditStatus))

        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    Public Sub updateEditStatus()

        Try

            'ggf. EditStatus anzeigen
            Dim indexX As String
            ' An empty index means no edit icon should be shown.
            indexX = actZeile.getEditImageIndex
            If indexX = "" Then
                ' Nothing is shown and nothing is to be removed.
                If actEditImage Is Nothing Then 'keine Maßnahmen
                Else 'Edited ausgebaut -> Edit-Image löschen
                    actExpander.actKopfPanel.Children.Remove(actEditImage)
                    actEditImage = Nothing
                End If
            Else
                ' The image is created only once. Later status changes only replace its source, so
                ' the lock tooltip is set only here, at creation.
                If actEditImage Is Nothing Then
                    Dim styleset As ClassStyleSet = actFormularSeite.actApplikationUI.actStyleset
                    actEditImage = New ClassImage(indexX, 16, 16, True)
                    ' The icon is sized to the style height so it lines up with the header text.
                    actEditImage.Height = styleset.actHöhe
                    actEditImage.Width = styleset.actHöhe
                    setTooltipTime(actEditImage)
                    Windows.Controls.DockPanel.SetDock(actEditImage, Windows.Controls.Dock.Left) 'damit das Image vor dem Text kommt!
                    If actZeile.getEditStatus = typEditStatus.locked Then
                        actEditImage.ToolTip = actZeile.actLockInfo
                    End If
                    ' Index 0 places the edit icon before the view icon and the header text.
                    actExpander.actKopfPanel.Children.Insert(0, actEditImage)
                Else
                    actEditImage.Source = ModulIcons.getIcon(indexX)
                End If
            End If

        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    'das eigentliche Ausklappen erfolgt erst jetzt
    Private Sub actExpander_Expanded() Handles actExpander.Expanded

        Try

            ' Re-opening the expander keeps the existing form. Only the view toggle rebuilds it.
            If Not actFormular Is Nothing Then Exit Sub

            showFormular()

        Catch ex As Exception
            showError(ex)
        End Try
    End Sub
End Class
