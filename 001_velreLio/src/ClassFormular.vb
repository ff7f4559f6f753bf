' Builds and runs an editable form for one record. The constructor picks the definition, builds or
' takes the visibility conditions and, in the new design, moves one memo and one picture property
' onto their own tabs; createAbschnitte then walks the conditions in order, groups properties into
' section expanders and recurses into linked records. Fixed-width sections go into actWrapPanel
' and stretching sections into actStretchPanel, and every lookup searches them in that order.
' actFormularFeld is the shared focus for the menu commands, and a timer reloads saved records on
' the UI thread. Option Compare Text makes every = and <> string test here case-insensitive,
' including section names and actGebundenAn keys.
Option Compare Text
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports elteTra
Imports dalteVio

Public Class ClassFormular
    Inherits ClassRecordControl

    ''' <summary>
    ''' Holds actStretchPanel docked to the bottom and actWrapPanel filling the rest; it sits
    ''' directly in this control or, when tabs exist, inside the scroll viewer of the form tab.
    ''' </summary>
    Public actDockPanel As New DockPanel
    ''' <summary>
    ''' Vertical orientation stacks sections top to bottom and opens a new column to the right when
    ''' height runs out, so the panel grows sideways.
    ''' </summary>
    Public actWrapPanel As New WrapPanel
    ''' <summary>
    ''' Receives only sections whose property has actStretchAbschnitt; ClassFormular_SizeChanged
    ''' sets their width.
    ''' </summary>
    Public WithEvents actStretchPanel As New StackPanel

    Public actDefinition As ClassObjektDefinition
    Public actHideLeereDatenfelder As Boolean
    Public actSchreibschutz As Boolean
    ''' <summary>
    ''' Threshold handed unchanged to protokollIstGeändertAb when deciding the green highlight.
    ''' </summary>
    Public actMarkiereÄnderungenAb As Object
    ''' <summary>
    ''' Stays Nothing unless both a threshold and a record were given, which turns highlighting off
    ''' in createAbschnitte.
    ''' </summary>
    Public actProtokoll As ClassDbRecordList = Nothing
    Public actKontextMenu As ClassContextMenuFormular
    ''' <summary>
    ''' Field the menu commands act on; most of them return at once while it is Nothing, and
    ''' saveActTextElement then reports success.
    ''' </summary>
    Public actFormularFeld As ClassFormularFeld = Nothing
    Public actAbschnitt As ClassAbschnittExpander = Nothing
    ''' <summary>
    ''' Raised once per created field after the change highlight is applied, so handlers see the
    ''' final formatting and can still alter it.
    ''' </summary>
    Public Event checkFeldFormatierung(formatierung As ClassTextelementFormatierung, record As ClassObjektRecord)
    ''' <summary>
    ''' Handlers may set insert to False to keep a field out of the form; the property's linked
    ''' sub-record is still processed.
    ''' </summary>
    Public Event beforeInsertFormularFeld(eigenschaft As ClassObjektEigenschaft, ByRef insert As Boolean)
    Public Event afterInsertFormularFeld(feld As ClassFormularFeld)
    ''' <summary>
    ''' Handlers set abbruch to True to cancel; raisePreviewAbschnittChangeExpanded turns this into
    ''' its return value.
    ''' </summary>
    Public Event previewAbschnittChangeExpanded(flagExpanding As Boolean, ByRef abbruch As Boolean)
    ''' <summary>
    ''' System.Timers.Timer raises Elapsed on a pool thread, which is why the handler goes through
    ''' the Dispatcher.
    ''' </summary>
    Private WithEvents actReloadTimer As Timers.Timer = Nothing
    Public WithEvents actReg As ClassTabControl = Nothing
    Private actPageFormular As ClassTabItem = Nothing
    Private actPageNotizen As ClassTabItem = Nothing
    Private actPageFoto As ClassTabItem = Nothing
    Private actScrollViewer As ClassScrollViewer = Nothing
    ''' <summary>
    ''' The memo and picture properties chosen for tabs; showFormular leaves them out of the
    ''' sections, and their fields are created only on first tab selection.
    ''' </summary>
    Private actNotizenEigenschaft As ClassObjektEigenschaft = Nothing
    Private actNotizenFormularfeld As ClassFormularFeld = Nothing
    Private actFotoEigenschaft As ClassObjektEigenschaft = Nothing
    Private actFotoFormularfeld As ClassFormularFeld = Nothing
    ''' <summary>
    ''' Conditions kept for showFormular, which may run later than the constructor.
    ''' </summary>
    Private actBedingungen As ClassBedingungen

    Sub New(ByVal applikationUI As ClassApplikationUI, ByVal zeile As ClassObjektRecord, ByVal hideLeereDatenfelder As Boolean, ByVal markiereÄnderungenAb As Object, Optional ByVal schreibschutz As Boolean = False, _
                   Optional ByVal showContextMenu As Boolean = True, Optional ByVal bedingungen As ClassBedingungen = Nothing, _
                   Optional ByVal autoSave As Boolean = True, Optional ByVal abschnitteFocusable As Boolean = False, Optional ByVal def As ClassObjektDefinition = Nothing, _
                   Optional ByVal flagShowFormular As Boolean = True, Optional ByVal showNeuDesignFallsEingestellt As Boolean = True, Optional ByVal useReloadTimer As Boolean = True)
        ' The base class gets the record and autoSave; actRecord used throughout comes from there.
        MyBase.New(applikationUI, zeile, autoSave)
        Try
            If zeile Is Nothing Then
                actDefinition = def
            Else
                actDefinition = zeile.actDefinition
            End If
            actApplikationUI = applikationUI
            actMarkiereÄnderungenAb = markiereÄnderungenAb
            actHideLeereDatenfelder = hideLeereDatenfelder
            actSchreibschutz = schreibschutz
            Dim eigenschaften As Collection = actDefinition.getFormularEigenschaften()
            ' With no form properties the constructor returns before any layout, leaving an empty
            ' control without timer or context menu.
            If eigenschaften Is Nothing Then Exit Sub
            ' Default conditions: a flat list with one visible entry per property the user may
            ' open, each without sub-selection.
            If bedingungen Is Nothing Then
                bedingungen = New ClassBedingungen(Nothing)
                For Each eigenschaft As ClassObjektEigenschaft In eigenschaften
                    If actApplikationUI.actApplikation.getEigenschaftRecht(actDefinition, eigenschaft).getRechtÖffnen Then
                        Dim bedingung As New ClassBedingung(eigenschaft.actGebundenAn)
                        bedingung.actAnzeigen = True
                        bedingungen.addBedingung(bedingung, 0)
                    End If
                Next
            End If
            actBedingungen = bedingungen

            ' Later matches overwrite earlier ones until both kinds are found; for memo A, memo B,
            ' picture C the tabs get B and C. Properties flagged actNotInRegister are never
            ' picked.
            If showNeuDesignFallsEingestellt AndAlso isNewFormularDesign(actApplikationUI.actApplikation) Then
                For Each bedingung As ClassBedingung In bedingungen.actBedingungen
                    Dim eig As ClassObjektEigenschaft = ModulObjektDefinitionEx.getBedingungEigenschaft(actDefinition, bedingung)
                    If eig Is Nothing Then Continue For
                    If eig.actDatentypUser = dbFeldTyp.typMemo And Not eig.actNotInRegister Then
                        actNotizenEigenschaft = eig
                    End If
                    If eig.actTyp = eigenschaftTyp.Bild And Not eig.actNotInRegister Then
                        actFotoEigenschaft = eig
                    End If
                    If actNotizenEigenschaft IsNot Nothing AndAlso actFotoEigenschaft IsNot Nothing Then Exit For
                Next
                ' Tabs appear only if at least one of the two properties was found; otherwise the
                ' old layout below is used.
                If actNotizenEigenschaft IsNot Nothing Or actFotoEigenschaft IsNot Nothing Then
                    'Registertabs
                    actReg = New ClassTabControl
                    actReg.Background = actApplikationUI.actStyleset.actAbschnittHintergrund
                    actReg.VerticalAlignment = VerticalAlignment.Stretch
                    'Standardpage
                    actPageFormular = New ClassTabItem(applikationUI.actStyleset, "Formular", actDefinition.actBildIndex, Nothing)
                    actReg.Items.Add(actPageFormular)
                    actScrollViewer = New ClassScrollViewer
                    ' Horizontal scrolling with vertical scrolling disabled suits the vertical
                    ' wrap panel, which wraps into further columns instead of growing downward.
                    actScrollViewer.HorizontalScrollBarVisibility = ScrollBarVisibility.Visible
                    actScrollViewer.VerticalScrollBarVisibility = ScrollBarVisibility.Disabled
                    actScrollViewer.VerticalAlignment = VerticalAlignment.Stretch
                    actPageFormular.Content = actScrollViewer
                    'Notizenpage
                    If actNotizenEigenschaft IsNot Nothing Then
                        actPageNotizen = New ClassTabItem(applikationUI.actStyleset, actNotizenEigenschaft.actBezeichnung, "note_edit.ico", Nothing)
                        actReg.Items.Add(actPageNotizen)
                    End If
                    If actFotoEigenschaft IsNot Nothing Then
                        actPageFoto = New ClassTabItem(applikationUI.actStyleset, actFotoEigenschaft.actBezeichnung, "photo_portrait.ico", Nothing)
                        actReg.Items.Add(actPageFoto)
                    End If
                    Me.Children.Add(actReg)
                    ' Sets the initial bold state of the tab headers from the current record
                    ' values.
                    updateNotizenFotoHeader()
                End If
            End If
            'Fallback für altes Design oder ohne Feld vom Typ Memo oder Foto
            If actReg Is Nothing Then Me.HorizontalAlignment = Windows.HorizontalAlignment.Left
            Me.Background = actApplikationUI.actStyleset.actAbschnittHintergrund
            If actReg Is Nothing Then
                Me.Children.Add(actDockPanel)
            Else
                actScrollViewer.Content = actDockPanel
            End If
            actStretchPanel.HorizontalAlignment = Windows.HorizontalAlignment.Left
            actStretchPanel.Orientation = Orientation.Vertical
            ' The dock must be set before adding; actWrapPanel, added last, takes the remaining
            ' space because DockPanel fills with its last child by default.
            DockPanel.SetDock(actStretchPanel, Dock.Bottom)
            actDockPanel.Children.Add(actStretchPanel)
            actWrapPanel.Orientation = Orientation.Vertical
            actDockPanel.Children.Add(actWrapPanel)
            If showContextMenu Then
                actKontextMenu = New ClassContextMenuFormular(Me)
                Me.ContextMenu = actKontextMenu
            End If
            ' The change log is loaded only when a threshold and a record are given. Fields changed
            ' since then get a light green background.
            If actMarkiereÄnderungenAb IsNot Nothing AndAlso zeile IsNot Nothing Then
                actProtokoll = actApplikationUI.actApplikation.loadProtokoll(zeile.actDefinition.actIDObjekt, zeile.actIDInstanz, 1, "")
            End If
            If flagShowFormular Then
                ' With flagShowFormular False the control stays empty until the caller invokes
                ' showFormular.
                showFormular()
            End If
            ' Only saved records get the reload timer. The local option defaults to 15, treated as
            ' seconds, so 15 gives a 15000 ms interval; a value of 0 is False and starts no timer.
            If Me.actRecord IsNot Nothing AndAlso Not Me.actRecord.isNew() And useReloadTimer Then
                Dim dauer As Integer = actApplikationUI.actApplikation.getLokalOption("System", "AutoReload", dbFeldTyp.typGanzeZahl, 15, False)
                If dauer Then
                    actReloadTimer = New Timers.Timer(dauer * 1000)
                    actReloadTimer.Start()
                End If
            End If
        Catch ex As Exception
            ' Any failure is reported and leaves the control only partly built rather than
            ' propagating.
            Call showError(ex, 0, "")
        End Try

    End Sub


    ''' <summary>
    ''' Fields for the memo and picture tabs are built on first selection only; later selections
    ''' find the stored field and return.
    ''' </summary>
    Private Sub actReg_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles actReg.SelectionChanged
        Try
            If actReg.SelectedItem Is actPageNotizen Then
                If actNotizenFormularfeld IsNot Nothing Then Exit Sub
                ' The field is read-only when the form is write-protected or the user lacks the
                ' change right on the definition.
                Dim fmtKommentar As ClassTextelementFormatierung = getFormularFeldFormatierung(actApplikationUI, actDefinition, actNotizenEigenschaft, actSchreibschutz Or Not actApplikationUI.actApplikation.getRechtÄndern(actDefinition), actKontextMenu)
                fmtKommentar.actHöheInZeilen = -1 'Max
                actNotizenFormularfeld = New ClassFormularFeld(Me, actNotizenEigenschaft, fmtKommentar, actRecord)
                actPageNotizen.Content = actNotizenFormularfeld
            ElseIf actReg.SelectedItem Is actPageFoto Then
                If actFotoFormularfeld IsNot Nothing Then Exit Sub
                Dim fmtKommentar As ClassTextelementFormatierung = getFormularFeldFormatierung(actApplikationUI, actDefinition, actFotoEigenschaft, actSchreibschutz Or Not actApplikationUI.actApplikation.getRechtÄndern(actDefinition), actKontextMenu)
                fmtKommentar.actHöheInZeilen = -1 'Max
                actFotoFormularfeld = New ClassFormularFeld(Me, actFotoEigenschaft, fmtKommentar, actRecord)
                actPageFoto.Content = actFotoFormularfeld
            End If
        Catch ex As Exception
            Call showError(ex, 0, "")
        End Try
    End Sub

    ''' <summary>
    ''' Any record change refreshes the bold state of the memo and picture tab headers.
    ''' </summary>
    Private Sub actRecord_recordChanged(flagDeleteRestore As Boolean) Handles actRecord.recordChanged
        Try
            updateNotizenFotoHeader()
        Catch ex As Exception
            Call showError(ex, 0, "")
        End Try
    End Sub

    ''' <summary>
    ''' Without tabs there are no headers to update; a missing tab property is skipped inside
    ''' doUpdateHeader.
    ''' </summary>
    Private Sub updateNotizenFotoHeader()
        Try
            If actReg Is Nothing Then Exit Sub
            doUpdateHeader(actPageNotizen, actNotizenEigenschaft)
            doUpdateHeader(actPageFoto, actFotoEigenschaft)
        Catch ex As Exception
            Call showError(ex, 0, "")
        End Try
    End Sub

    ''' <summary>
    ''' A header is bold when its property holds a non-null value for the record and regular when
    ''' empty, so the user sees which tabs carry content.
    ''' </summary>
    Private Sub doUpdateHeader(page As ClassTabItem, eigenschaft As ClassObjektEigenschaft)
        Try
            If eigenschaft Is Nothing Or actRecord Is Nothing Then Exit Sub
            Dim label As ClassLabelImage
            ' Expects the tab header to be a ClassLabelImage; any other header makes CType throw,
            ' which is reported.
            label = CType(page.Header, ClassLabelImage)
            If isNull(actRecord.getValue(eigenschaft), eigenschaft.actDatentypUser) Then
                label.actTextLabel.FontWeight = FontWeights.Regular
            Else
                label.actTextLabel.FontWeight = FontWeights.Bold
            End If
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    ''' <summary>
    ''' Collects the properties shown on tabs, keyed by actGebundenAn, so createAbschnitte skips
    ''' them, then lays out all sections.
    ''' </summary>
    Sub showFormular()
        Dim dictAusnahmen As New Collection
        Try
            If Me.actNotizenEigenschaft IsNot Nothing Then
                dictAusnahmen.Add(actNotizenEigenschaft, actNotizenEigenschaft.actGebundenAn)
            End If
            If Me.actFotoEigenschaft IsNot Nothing Then
                dictAusnahmen.Add(actFotoEigenschaft, actFotoEigenschaft.actGebundenAn)
            End If
            createAbschnitte(actRecord, actDefinition, actBedingungen, dictAusnahmen)
        Catch ex As Exception
            Call showError(ex, 0, "")
        End Try
    End Sub

    ''' <summary>
    ''' Releases every input field in the sections of both panels, then stops the timer and calls
    ''' freeBasis last.
    ''' </summary>
    Sub free()
        Dim actPanel As ClassAbschnittExpander
        Try
            For Each actPanel In Me.actWrapPanel.Children
                If actPanel.actPanel IsNot Nothing Then
                    For Each ef As ClassEingabeFeld In actPanel.actPanel.Children
                        Call ef.free()
                    Next
                End If
            Next
            For Each actPanel In Me.actStretchPanel.Children
                If actPanel.actPanel IsNot Nothing Then
                    For Each ef As ClassEingabeFeld In actPanel.actPanel.Children
                        Call ef.free()
                    Next
                End If
            Next
            If Me.actReloadTimer IsNot Nothing Then
                actReloadTimer.Stop()
                ' Clearing the field also makes a reload already queued in handleReloadTimer exit
                ' without restarting.
                actReloadTimer = Nothing
            End If
            freeBasis()
        Catch ex As Exception
            Call showError(ex, 0, "")
        End Try
    End Sub

    ''' <summary>
    ''' Returns the first field whose formatting is bound to the key, searching fixed sections
    ''' before stretching ones; Nothing when absent or on error.
    ''' </summary>
    Function getFormularFeld(ByVal gebundenAn As String) As ClassFormularFeld
        Dim ret As ClassFormularFeld = Nothing
        Try
            ret = doGetFormularFeld(gebundenAn, actWrapPanel.Children)
            If ret IsNot Nothing Then Return ret
            ret = doGetFormularFeld(gebundenAn, actStretchPanel.Children)
        Catch ex As Exception
            Call showError(ex, 0, "")
        End Try
        Return ret
    End Function

    ''' <summary>
    ''' Walks each section's panel in display order and returns on the first match; fields placed on
    ''' tabs are never found here.
    ''' </summary>
    Private Function doGetFormularFeld(ByVal gebundenAn As String, children As UIElementCollection) As ClassFormularFeld
        Dim ret As ClassFormularFeld = Nothing
        Try
            For Each actPanel As ClassAbschnittExpander In children
                For Each formularFeld As ClassFormularFeld In actPanel.actPanel.Children
                    If (formularFeld.actTextelement.actFormatierung.actGebundenAn = gebundenAn) Then
                        ret = formularFeld
                        Return ret
                    End If
                Next
            Next
        Catch ex As Exception
            Call showError(ex, 0, "")
        End Try
        Return ret
    End Function

    ''' <summary>
    ''' Finds a section by the binding of the property that opened it, not by any field inside it.
    ''' </summary>
    Function getAbschnittExpanderEx(ByVal gebundenAn As String) As ClassAbschnittExpander
        Dim ret As ClassAbschnittExpander = Nothing
        Try
            ret = doGetAbschnittExpanderEx(gebundenAn, actWrapPanel.Children)
            If ret IsNot Nothing Then Return ret
            ret = doGetAbschnittExpanderEx(gebundenAn, actStretchPanel.Children)
        Catch ex As Exception
            Call showError(ex, 0, "")
        End Try
        Return ret
    End Function

    Private Function doGetAbschnittExpanderEx(ByVal gebundenAn As String, children As UIElementCollection) As ClassAbschnittExpander
        Dim ret As ClassAbschnittExpander = Nothing
        Try
            For Each ae As ClassAbschnittExpander In children
                If ae.actAbschnittEigenschaft.actGebundenAn = gebundenAn Then
                    ret = ae
                    Return ret
                End If
            Next
        Catch ex As Exception
            Call showError(ex, 0, "")
        End Try
        Return ret
    End Function

    ''' <summary>
    ''' Section names can repeat, so abschnittsPanel can single out the expander owning a specific
    ''' panel; without it the first name match is returned.
    ''' </summary>
    Function getAbschnittExpander(ByVal abschnittsName As String, Optional abschnittsPanel As Panel = Nothing) As ClassAbschnittExpander
        Dim ret As ClassAbschnittExpander = Nothing
        Try
            ret = doGetAbschnittExpander(abschnittsName, actWrapPanel.Children, abschnittsPanel)
            If ret IsNot Nothing Then Return ret
            ret = doGetAbschnittExpander(abschnittsName, actStretchPanel.Children, abschnittsPanel)
        Catch ex As Exception
            Call showError(ex, 0, "")
        End Try
        Return ret
    End Function

    Private Function doGetAbschnittExpander(ByVal abschnittsName As String, children As UIElementCollection, Optional abschnittsPanel As Panel = Nothing) As ClassAbschnittExpander
        Dim ret As ClassAbschnittExpander = Nothing
        Try
            For Each abschnittExpander As ClassAbschnittExpander In children
                If abschnittExpander.actAbschnittEigenschaft.actAbschnitt = abschnittsName Then
                    ' Expanders without a panel are skipped here.
                    If abschnittExpander.actPanel IsNot Nothing Then
                        If abschnittsPanel Is Nothing OrElse abschnittExpander.actPanel Is abschnittsPanel Then
                            ret = abschnittExpander
                            Return ret
                        End If
                    End If
                End If
            Next
        Catch ex As Exception
            Call showError(ex, 0, "")
        End Try
        Return ret
    End Function

    ''' <summary>
    ''' Walks the conditions in order, opening a new section expander whenever the section name
    ''' changes and filling it with fields. Linked records are handled by recursion with their own
    ''' sub-conditions, and each call adds its sections to the panels itself.
    ''' </summary>
    Sub createAbschnitte(ByVal record As ClassObjektRecord, def As ClassObjektDefinition, ByVal bedingungen As ClassBedingungen, ByVal ausnahmen As Collection)
        Try
            Dim actAbschnitt As String, actAbschnittText As String = "", showFeld As Boolean, _
                eigenschaft As ClassObjektEigenschaft = Nothing, _
                flagObenAngekommen As Boolean = False, bedingung As ClassBedingung, _
                record2 As ClassObjektRecord, _
                actAbschnittExpander As ClassAbschnittExpander = Nothing, abschnittsBreite As Double, _
                formularFeld As ClassFormularFeld = Nothing, formatierung As ClassTextelementFormatierung

            ' Recursive calls pass the linked record's own definition, so this default matters
            ' only for outside callers.
            If def Is Nothing Then def = record.actDefinition
            '1. Prüfen ob Feld angezeigt werden soll

            For Each bedingung In bedingungen.actBedingungen
                eigenschaft = ModulObjektDefinitionEx.getBedingungEigenschaft(def, bedingung)
                ' The first condition without a matching property ends the whole pass at once,
                ' before the closing addAbschnitt.
                If eigenschaft Is Nothing Then Exit Sub
                If ausnahmen IsNot Nothing AndAlso ausnahmen.Contains(eigenschaft.actGebundenAn) Then Continue For
                '2. Abschnitt bestimmen
                actAbschnitt = eigenschaft.actAbschnitt
                'Bei private im System-Abschnitt 'Allgemein' verwenden
                If actAbschnitt = "" And (flagObenAngekommen And Not eigenschaft.actIsStandardSystemFeld Or actAbschnittExpander Is Nothing) Then actAbschnitt = "Allgemein"
                ' A new section opens only for a non-empty name that differs from the current one,
                ' compared case-insensitively. Returning to an earlier name later opens a second
                ' expander with that same name.
                If actAbschnittExpander Is Nothing Or actAbschnitt <> "" And actAbschnitt <> actAbschnittText Then
                    addAbschnitt(actAbschnittExpander)
                    actAbschnittText = actAbschnitt
                    ' Stretching sections get width 0 here and are sized by
                    ' ClassFormular_SizeChanged; others get label plus field width plus 4, for
                    ' example 120 + 200 + 4 = 324.
                    If eigenschaft.actStretchAbschnitt Then
                        abschnittsBreite = 0
                    Else
                        abschnittsBreite = actApplikationUI.actStyleset.actBreiteBezeichnung + actApplikationUI.actStyleset.actBreiteDatenfeld + 4
                    End If

                    actAbschnittExpander = New ClassAbschnittExpander(Me, eigenschaft, actAbschnitt, abschnittsBreite)
                    ' The expanded state is restored per definition and per opening property.
                    actAbschnittExpander.IsExpanded = getAbschnitt(actApplikationUI.actApplikation, def, eigenschaft.actGebundenAn)
                End If
                '3. Prüfen ob Eingabefeld
                If Not bedingung.actAnzeigen Then
                    showFeld = False
                Else
                    showFeld = isFormularFeld(record, eigenschaft, actHideLeereDatenfelder, False, False)
                End If
                If showFeld Then
                    RaiseEvent beforeInsertFormularFeld(eigenschaft, showFeld)
                End If
                If showFeld Then
                    'Eingabefeld einfügen
                    'Protokoll
                    Dim actBackColor As Color = Colors.Transparent
                    ' Fields the change log shows as changed since the threshold get a light green
                    ' background.
                    If Not actProtokoll Is Nothing AndAlso protokollIstGeändertAb(actProtokoll, eigenschaft.actGebundenAn, actMarkiereÄnderungenAb) Then
                        actBackColor = Colors.LightGreen
                    End If
                    ' The change right is checked against the form's own definition, even when
                    ' recursing into a linked record with another definition.
                    formatierung = getFormularFeldFormatierung(actApplikationUI, def, eigenschaft, actSchreibschutz Or Not actApplikationUI.actApplikation.getRechtÄndern(actDefinition), actKontextMenu)
                    'Formatierung für dieses Exemplar individuell anpassen
                    If Not actBackColor.Equals(Colors.Transparent) Then
                        formatierung.actHintergrundFarbe = actBackColor
                    End If
                    RaiseEvent checkFeldFormatierung(formatierung, record)
                    formularFeld = New ClassFormularFeld(Me, eigenschaft, formatierung, record)
                    actAbschnittExpander.addFormularFeld(formularFeld, -1)
                End If
                '4. Unterselektion einfügen
                If actApplikationUI.actApplikation.objektAnzeigen(def, eigenschaft, bedingung) Then
                    record2 = record.getObjektZeile(eigenschaft.actGebundenAn, True, False, deleteAuswahl.nurAktive)
                    If record2 IsNot Nothing Then
                        Call createAbschnitte(record2, record2.actDefinition, bedingung.actUnterselektion, Nothing)
                    End If
                End If
                ' Remembers whether this property was a standard system field for the Allgemein
                ' rule of the next one.
                flagObenAngekommen = eigenschaft.actIsStandardSystemFeld
            Next
            ' Closes the last open section; addAbschnitt ignores Nothing and empty sections.
            addAbschnitt(actAbschnittExpander)
        Catch ex As Exception
            Call showError(ex, 0, "")
        End Try
    End Sub

    ''' <summary>
    ''' Places a finished section in the stretch or wrap panel by its opening property; sections
    ''' with no fields are dropped.
    ''' </summary>
    Private Sub addAbschnitt(abschnitt As ClassAbschnittExpander)
        Try
            If abschnitt Is Nothing Then Exit Sub
            If abschnitt.actPanel.Children.Count = 0 Then Exit Sub 'Leere Abschnitte ignorieren
            If abschnitt.actAbschnittEigenschaft.actStretchAbschnitt Then
                actStretchPanel.Children.Add(abschnitt)
            Else
                actWrapPanel.Children.Add(abschnitt)
            End If
        Catch ex As Exception
            Call showError(ex, 0, "")
        End Try
    End Sub


    ''' <summary>
    ''' A pending edit is saved first so the clipboard gets the current values; a failed save aborts
    ''' the copy.
    ''' </summary>
    Sub menuCopyZeile()
        Try
            If Not saveActTextElement() Then Exit Sub
            actRecord.copyZeileToClipboard(Nothing)
        Catch ex As Exception
            Call showError(ex, 0, "")
        End Try
    End Sub

    ''' <summary>
    ''' Returns True when no field is active, otherwise the save result; an exception yields False.
    ''' </summary>
    Function saveActTextElement() As Boolean
        Dim ret As Boolean = False
        Try
            If actFormularFeld Is Nothing Then
                Return True
            End If
            ret = actFormularFeld.actTextelement.save
        Catch ex As Exception
            Call showError(ex, 0, "")
        End Try
        Return ret
    End Function

    ''' <summary>
    ''' Exports only this record, wrapped in a one-row recordset, with tab as separator; after
    ''' success only txt and xls files are opened.
    ''' </summary>
    Sub menuExport()
        Dim dateiname As String = ""
        Dim result As ModulExport.exportTyp
        Dim exportZielformatierung As Boolean = True
        Dim fortschritt As New ClassFortschrittEx(Nothing, Nothing, Nothing, 0)
        Try
            ' Saves the pending edit so the export contains it; a failed save cancels.
            If Not saveActTextElement() Then Exit Sub
            Dim ownerWindow As Window = Window.GetWindow(Me)
            Dim showEinzelsatz As Boolean = False
            result = dialogExport(ownerWindow, actApplikationUI.actApplikation, dateiname, exportZielformatierung, showEinzelsatz)
            ' kein means the dialog was cancelled.
            If result = ModulExport.exportTyp.kein Then Exit Sub
            Dim record As New ClassObjektRecordset(actApplikationUI.actApplikation, actRecord.actDefinition, Nothing)
            record.Add(actRecord)
            Dim spalten As New ClassObjektSpalten(actApplikationUI.actApplikation, actRecord.actDefinition, False)
            If Not exportListe(result, dateiname, True, vbTab, fortschritt, record, spalten, exportZielformatierung) Then
                Exit Sub
            End If
            If result = ModulExport.exportTyp.txt Then
                Call openDokument(dateiname)
            ElseIf result = ModulExport.exportTyp.xls Then
                Call openDokument(dateiname)
            End If
        Catch ex As Exception
            Call showError(ex, 0, "")
        End Try
    End Sub

    Sub menuPrint()
        Try
            Call dokumentDrucken(Me)
        Catch ex As Exception
            Call showError(ex, 0, "")
        End Try
    End Sub

    ''' <summary>
    ''' The active field's key is passed along, or an empty key when no field is active.
    ''' </summary>
    Sub menuProtokoll()
        Dim gebundenAn As String = ""
        Try
            If actFormularFeld IsNot Nothing Then
                gebundenAn = actFormularFeld.actEigenschaft.actGebundenAn
            End If
            showProtokoll(actApplikationUI, actRecord, Nothing, gebundenAn)
        Catch ex As Exception
            Call showError(ex, 0, "")
        End Try
    End Sub

    Sub menuFeldHistorie()
        Try
            If actFormularFeld Is Nothing Then Exit Sub
            Call actFormularFeld.actTextelement.showFeldHistorie()
        Catch ex As Exception
            Call showError(ex, 0, "")
        End Try
    End Sub

    Sub menuCopy()
        Try
            If actFormularFeld Is Nothing Then Exit Sub
            Call actFormularFeld.actTextelement.copy()
        Catch ex As Exception
            Call showError(ex, 0, "")
        End Try
    End Sub

    Sub menuCut()
        Try
            If actFormularFeld Is Nothing Then Exit Sub
            Call actFormularFeld.actTextelement.cut()
        Catch ex As Exception
            Call showError(ex, 0, "")
        End Try
    End Sub

    Sub menuPaste(Optional zielformatierungBeibehalten As Boolean = False)
        Try
            If actFormularFeld Is Nothing Then Exit Sub
            Call actFormularFeld.actTextelement.paste(zielformatierungBeibehalten)
        Catch ex As Exception
            Call showError(ex, 0, "")
        End Try
    End Sub

    ''' <summary>
    ''' Returns True to go on with expanding or collapsing unless a handler cancels; an exception
    ''' returns False because the result starts as False.
    ''' </summary>
    Function raisePreviewAbschnittChangeExpanded(flagExpanding As Boolean) As Boolean
        Dim flagAbbruch As Boolean = False
        raisePreviewAbschnittChangeExpanded = False
        Try
            RaiseEvent previewAbschnittChangeExpanded(flagExpanding, flagAbbruch)
            raisePreviewAbschnittChangeExpanded = Not flagAbbruch
        Catch ex As Exception
            Call showError(ex, 0, "")
        End Try
    End Function

    Sub raiseAfterInsertFormularFeld(formularFeld As ClassFormularFeld)
        Try
            RaiseEvent afterInsertFormularFeld(formularFeld)
        Catch ex As Exception
            Call showError(ex, 0, "")
        End Try
    End Sub

    ''' <summary>
    ''' Invoke blocks the timer thread until handleReloadTimer has run on the UI thread.
    ''' </summary>
    Private Sub actReloadTimer_Elapsed(sender As Object, e As System.Timers.ElapsedEventArgs) Handles actReloadTimer.Elapsed
        Try
            Me.Dispatcher.Invoke(New System.Action(AddressOf handleReloadTimer))
        Catch ex As Exception
            Call showError(ex, 0, "")
        End Try
    End Sub

    ''' <summary>
    ''' The timer is stopped during the reload so ticks cannot pile up, and restarted only if still
    ''' present afterwards.
    ''' </summary>
    Private Sub handleReloadTimer()
        Try
            If actReloadTimer Is Nothing Then Exit Sub
            actReloadTimer.Stop()
            ' Once the application is closed the timer is dropped for good.
            If actApplikationUI.actApplikation.isClosed Then
                actReloadTimer = Nothing
                Exit Sub
            End If
            Dim status As typEditStatus = actRecord.getEditStatus()
            ' Only records in edit status are reloaded; other states just restart the timer.
            If status = typEditStatus.edit Then
                Call actRecord.reload(False)
            End If
            ' The reload may have led to free clearing the timer, so it is checked again before
            ' restarting.
            If actReloadTimer Is Nothing Then
                Exit Sub
            End If
            actReloadTimer.Start()
        Catch ex As Exception
            Call showError(ex, 0, "")
        End Try
    End Sub

    ''' <summary>
    ''' Lets the menu enable or disable its items for the current state just before it shows.
    ''' </summary>
    Private Sub ClassFormular_ContextMenuOpening(sender As Object, e As ContextMenuEventArgs) Handles Me.ContextMenuOpening
        Try
            If actKontextMenu Is Nothing Then Exit Sub
            actKontextMenu.enableMenu()
        Catch ex As Exception
            Call showError(ex, 0, "")
        End Try
    End Sub

    ''' <summary>
    ''' Widens each stretching section to the right edge of the last fixed section, which sits in
    ''' the rightmost column: at X 648 with width 324 they get 972.
    ''' </summary>
    Private Sub ClassFormular_SizeChanged(sender As Object, e As System.Windows.SizeChangedEventArgs) Handles Me.SizeChanged
        Dim ae As ClassAbschnittExpander = Nothing, right As Double, location As Point
        Try
            If actWrapPanel.Children.Count = 0 Then Exit Sub
            ae = actWrapPanel.Children(actWrapPanel.Children.Count - 1)
            location = New Point(0, 0)
            location = ae.TranslatePoint(location, Me)
            right = location.X + ae.ActualWidth
            For Each ab As ClassAbschnittExpander In actStretchPanel.Children
                ab.Width = right
            Next
        Catch ex As Exception
            Call showError(ex, 0, "")
        End Try
    End Sub

End Class
