' Option Compare Text makes the string comparisons here ignore case, including the " DESC" suffix
' test in showAbfrage. The window edits the query held in actAbfrage. showAbfrage writes that
' query into the controls and builds two user controls for the Selektion and Unterselektion tabs.
' getAbfrage reads everything back, after first asking both user controls to save their own input.
' OK closes the window only when getAbfrage succeeds, and only that path sets ergExecute, so a
' caller reads actAbfrage and ergExecute after the window has closed. Load, New and a change of
' type replace or change actAbfrage and then call showAbfrage again.
Option Compare Text

Imports System.Windows
Imports System.Windows.Input
Imports dalteVio
Imports elteTra

Partial Public Class FormularAbfrage
    '
    ' diese Klasse ermöglicht die Anzeige und das Editieren der Eigenschaften von aBAbfrage
    '

    Public ergExecute As Boolean = False
    '
    ' die aktuelle Abfrage
    '
    Public actAbfrage As ClassAbfrage
    '
    ' die universellen Applikations-Informationen
    '
    Private actApplikationUI As ClassApplikationUI
    '
    ' gibt an, ob nur selektiert oder auch ersetzt werden soll
    '
    Private actNurSelektion As Boolean
    '
    ' gibt an, ob eine Ersetzungs-Abfrage erlaubt ist
    '
    Private actInklErsetzung As Boolean
    '
    ' die Objekt-Definition, für die eine Abfrage zu erstellen ist
    '
    Private actFesteDefinition As ClassObjektDefinition
    '
    ' das Objekt, für welches die Eigenschaften für die Sortierung und Gruppierung gelten
    '
    Private actSortGrpObjekt As ClassObjektDefinition
    '
    ' die Selektion für die SortGrp-Felder
    '
    Private listeGrp As ClassListeSource
    ''' <summary>
    ''' Sources for the main and sub sort combo boxes. Like the other property lists, updateSortGrp
    ''' builds them and starts each with an empty entry meaning "no choice".
    ''' </summary>
    Private listeHSort As ClassListeSource
    Private listeUSort As ClassListeSource
    '
    ' die Selektion für die Statistik-Felder
    '
    Private listeStatistik As ClassListeSource
    ''' <summary>
    ''' Gets only the standard properties with a decimal, integer or currency data type, so the sum
    ''' field is always numeric.
    ''' </summary>
    Private listeSumme As ClassListeSource
    ''' <summary>
    ''' Built once in the constructor with three fixed entries whose values are the strings "0", "1"
    ''' and "2".
    ''' </summary>
    Private listeStatistikSortierung As ClassListeSource
    '
    ' die Darstellungs-Listen
    '
    Private listeDarstellung As ClassListeSource
    '
    ' die Seite, für die Saveoptionen
    '
    Private listeDelAuswahl As ClassListeSource
    '
    ' gibt an, dass auf Änderungen keine Meldung gegeben wird
    '
    Private ignoreMessage As Boolean = False
    '
    ' die beiden UserControls
    '
    Private actAbfrageFormularListe As ClassAbfrageFormularListe
    ''' <summary>
    ''' createFormular recreates this control together with actAbfrageFormularListe. getAbfrage and
    ''' updateFormularx call save on both, so both must exist whenever actAbfrage is set.
    ''' </summary>
    Private actAbfrageRelationen As ClassAbfrageRelationen
    '
    ' gibt an, dass die Änderungen ignoriert werden
    '
    Private actIgnoreChange As Boolean = False

    ''' <summary>
    ''' When festeDefinition is true and a query is passed, the object definition of that query
    ''' becomes fixed. It then limits which files Load accepts and is passed to the object choice in
    ''' New. With no query, nothing is fixed and actAbfrage stays Nothing until the user loads or
    ''' creates one.
    ''' </summary>
    Sub New(ByVal applikationUI As ClassApplikationUI, ByVal abfrage As ClassAbfrage, ByVal nurSelektion As Boolean, ByVal inklErsetzung As Boolean, ByVal festeDefinition As Boolean)
        '
        ' This call is required by the designer.
        '
        Try
            InitializeComponent()
            '
            ' den Formular-Platz anpassen
            ' 
            ModulWindow.checkWindowSize(Me, "Selection", True, True, 0)
            '
            ' die wichtigen Instanzvariable setzen
            '
            actApplikationUI = applikationUI
            ' Kept for the checkbox below and for the Load check against replacement queries.
            actNurSelektion = nurSelektion
            actInklErsetzung = inklErsetzung
            ' Because And is used rather than AndAlso, both operands are evaluated, but
            ' getAbfrageDef only runs when a query exists.
            If festeDefinition And Not abfrage Is Nothing Then
                actFesteDefinition = getAbfrageDef(actApplikationUI.actApplikation, abfrage)
            Else
                actFesteDefinition = Nothing
            End If
            '
            ' ... und die eigentliche Abfrage
            '
            If Not abfrage Is Nothing Then actAbfrage = New ClassAbfrage(abfrage)
            '
            ' die Listen initialisieren
            '
            Call initStatistikSortierung()
            ' Both fixed lists must be bound before showAbfrage assigns SelectedValue to
            ' ComboAuswahl and ComboStatistikSortierung; otherwise the stored values have no item
            ' to match.
            Call initDelAuswahl()
            '
            ' das Selektions-Feld anzeigen
            '
            actIgnoreChange = True
            ' actIgnoreChange is raised around this so that the Checked handler does not call
            ' updateFormularx, which would call save on user controls that createFormular has not
            ' built yet.
            ChkNurSelektion.IsChecked = actNurSelektion
            actIgnoreChange = False
            ' The type combo is only usable when replacement queries are allowed, so otherwise a
            ' query keeps the type it was loaded or created with.
            comboBoxTyp.IsEnabled = actInklErsetzung
            '
            ' die aktuelle Abfrage anzeigen
            '
            Call showAbfrage()
        Catch ex As Exception
            Call showError(ex)
        End Try

    End Sub
    ''' <summary>
    ''' Stores the window placement under the same "Selection" key that the constructor uses to
    ''' restore it.
    ''' </summary>
    Private Sub FormularSelektion_Closed(sender As Object, e As System.EventArgs) Handles Me.Closed
        '
        ' die Anzeige schliessen
        '
        Try
            '
            ' die Fensterposition speichern
            '
            checkWindowSize(Me, "Selection", False, True, 0)
            '
            ' die Formulare freigeben
            '
            actAbfrageFormularListe = Nothing
        Catch ex As Exception
            Call showError(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Closes without calling getAbfrage, so ergExecute stays False and the form input is not
    ''' written back.
    ''' </summary>
    Private Sub btnAbbruch_Click() Handles btnAbbruch.Click
        '
        ' die Formular-Anzeige abbrechen...
        '
        Try
            '
            ' ... und das Formular schliessen
            '
            Me.Close()
        Catch ex As Exception
            Call showError(ex)
        End Try

    End Sub

    Private Sub btnDrucken_Click() Handles btnDrucken.Click
        '
        ' das  Dokument drucken...
        '
        Try
            ' Prints whatever content the currently selected tab shows.
            Call dokumentDrucken(Me.Register.SelectedContent)
        Catch ex As Exception
            Call showError(ex)
        End Try

    End Sub

    Private Sub btnHilfe_Click() Handles btnHilfe.Click
        '
        ' die Hilfe aufrufen....
        '
        Try
            ' Opens the application's help file at the "queryAssistant" topic.
            openHelp(actApplikationUI.actApplikation.actApplHilfeDatei, "queryAssistant")
        Catch ex As Exception
            Call showError(ex)
        End Try

    End Sub

    ''' <summary>
    ''' A failed getAbfrage leaves the window open so the user can correct the input.
    ''' </summary>
    Private Sub btnOk_Click() Handles btnOk.Click
        '
        ' das Formular schliessen
        '
        Try
            '
            ' zuerst den Wert testen
            '
            If Not getAbfrage() Then Exit Sub
            '
            ' ... und das Formular schliessen
            '
            Me.Close()
            ' Set only on this path, so after the window closes True means the user confirmed with
            ' OK.
            ergExecute = True
        Catch ex As Exception
            Call showError(ex)
        End Try

    End Sub
    ''' <summary>
    ''' The loaded query replaces actAbfrage only after every check passes; any failed check leaves
    ''' the current query on screen.
    ''' </summary>
    Private Sub btnLoad_Click() Handles btnLoad.Click
        '
        ' laden des Formulars
        '
        Try
            Dim filename As String
            Dim abfrage As ClassAbfrage
            Dim def As ClassObjektDefinition
            '
            ' den Dateinamen ermitteln
            '
            filename = DateiAuswahlEx(actApplikationUI,
                                                    False,
                                                    "Datei auswählen",
                                                    actApplikationUI.actApplikation.getAbfragenPfad(True),
                                                    "",
                                                    "Selektions-Definitionen (*.abf)|*.abf",
                                                    0,
                                                    True,
                                                    Me,
                                                    "")
            ' An empty name means the file dialog was cancelled.
            If filename = "" Then Exit Sub
            '
            ' die Abfrage laden
            '
            abfrage = actApplikationUI.actApplikation.loadAbfrageServer(filename, True)
            ' The load call returns Nothing when the file could not be read as a query.
            If abfrage Is Nothing Then Exit Sub
            '
            ' die Definition ermitteln
            '
            def = getAbfrageDef(actApplikationUI.actApplikation, abfrage)
            ' Without an object definition the query cannot be shown, so it is dropped.
            If def Is Nothing Then Exit Sub
            '
            ' sind die Abfragen erlaubt??
            '
            If Not actFesteDefinition Is Nothing Then
                '
                ' handelt es sich um deren Ableitung??
                '
                If Not def.istAbleitung(actFesteDefinition) Then
                    ' With a fixed definition, only queries whose object is derived from that
                    ' definition are accepted.
                    Call aBMsgBox("Erwarte Abfrage für '{Info1}'.", actFesteDefinition.actBezeichnung, "", "", False, MessageBoxImage.None, False)
                    Exit Sub
                End If
            End If
            ' Loading a replacement query is refused when the window was opened without
            ' inklErsetzung.
            If actInklErsetzung = False And abfrage.actTyp = ClassAbfrage.abfrageTyp.Ersetzung Then
                Call aBMsgBox("Eine Ersetzungs-Abfrage ist hier nicht erlaubt.", def.actBezeichnung, "", "", False, MessageBoxImage.None, False)
                Exit Sub
            End If
            '
            ' das Dokument ist korrekt initialisiert worden: die Abfrage akzeptieren
            '
            actAbfrage = abfrage
            ' Redraws all controls and rebuilds both user controls for the new query.
            Call Me.showAbfrage()
        Catch ex As Exception
            Call showError(ex)
        End Try

    End Sub

    Private Sub btnSave_Click() Handles btnSave.Click
        '
        ' die Abfrage speichern....
        '
        Try
            Call saveSelektion()
        Catch ex As Exception
            Call showError(ex)
        End Try

    End Sub

    Private Sub btnSaveAs_Click() Handles btnSaveAs.Click
        '
        ' die Abfrage speichern als
        '
        Try
            Call saveSelektionAs()
        Catch ex As Exception
            Call showError(ex)
        End Try

    End Sub
    ''' <summary>
    ''' Saves only to the file name the query already has and returns False if there is none, so
    ''' saveSelektionAs must set actDatei first. Returns True only after getAbfrage and the server
    ''' save have both succeeded.
    ''' </summary>
    Private Function saveSelektion() As Boolean
        '
        ' saved die Abfrage
        '
        saveSelektion = False

        Try
            ' An unnamed query is not saved here; btnSave is disabled in that state by
            ' enableMenue.
            If actAbfrage.actDatei = "" Then Exit Function
            ' Writes the form values into actAbfrage first, so the file gets what is on screen.
            If Not getAbfrage() Then Exit Function
            '
            If Not Me.actApplikationUI.actApplikation.saveAbfrageServer(actAbfrage, actAbfrage.actDatei) Then Exit Function
            saveSelektion = True
            '
        Catch ex As Exception
            Call showError(ex)
        End Try

    End Function
    ''' <summary>
    ''' Asks for a file name in save mode with default extension "abf", assigns it to actDatei and
    ''' then reuses saveSelektion.
    ''' </summary>
    Private Function saveSelektionAs() As Boolean
        '
        ' saved die Abfrage
        '
        saveSelektionAs = False

        Try
            Dim filename As String
            '
            ' Zunächst den Dateinamen wissen
            ' die Dateinamen suchen
            '
            filename = DateiAuswahlEx(actApplikationUI,
                                                       True,
                                                       "Datei auswählen",
                                                       Me.actApplikationUI.actApplikation.getAbfragenPfad(True),
                                                       "",
                                                       "Selektions-Definitionen (*.abf)|*.abf",
                                                       0,
                                                       True,
                                                       Me,
                                                       "abf")
            ' An empty name means the dialog was cancelled; actDatei is not changed.
            If filename = "" Then Exit Function
            '
            ' einen neuen Namen setzen und die Abfrage sichern
            '
            actAbfrage.actDatei = filename
            If Not Me.saveSelektion() Then Exit Function
            ' Refreshes the shown file name and, through enableMenue, enables Save now that a name
            ' exists.
            Call Me.showDatei()
            Call Me.enableMenue()
            saveSelektionAs = True
            '
        Catch ex As Exception
            Call showError(ex)
        End Try

    End Function
    ''' <summary>
    ''' Delete sets the value to "", which matches the empty first entry that updateSortGrp adds, so
    ''' the grouping choice is cleared.
    ''' </summary>
    Private Sub comboBoxGroup_KeyDown(sender As Object, e As System.Windows.Input.KeyEventArgs) Handles comboBoxGroup.KeyDown
        '
        ' Auswahl löschen
        '
        Try
            Select Case e.Key
                Case Key.Delete
                    comboBoxGroup.SelectedValue = ""
            End Select
        Catch ex As Exception
            Call showError(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Same clearing by Delete for the main sort; getAbfrage then writes no main sort part.
    ''' </summary>
    Private Sub ComboBoxHSort_KeyDown(sender As Object, e As System.Windows.Input.KeyEventArgs) Handles ComboBoxHSort.KeyDown
        '
        ' Auswahl löschen
        '
        Try
            Select Case e.Key
                Case Key.Delete
                    ComboBoxHSort.SelectedValue = ""
            End Select
        Catch ex As Exception
            Call showError(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Delete clears the sub sort choice, so no ",..." part is appended.
    ''' </summary>
    Private Sub ComboBoxUSort_KeyDown(sender As Object, e As System.Windows.Input.KeyEventArgs) Handles ComboBoxUSort.KeyDown
        '
        ' Auswahl löschen
        '
        Try
            Select Case e.Key
                Case Key.Delete
                    ComboBoxUSort.SelectedValue = ""
            End Select
        Catch ex As Exception
            Call showError(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Delete clears the statistics field, which getAbfrage then stores as "".
    ''' </summary>
    Private Sub ComboBoxStatistik_KeyDown(sender As Object, e As System.Windows.Input.KeyEventArgs) Handles ComboBoxStatistik.KeyDown
        '
        ' Auswahl löschen
        '
        Try
            Select Case e.Key
                Case Key.Delete
                    ComboBoxStatistik.SelectedValue = ""
            End Select
        Catch ex As Exception
            Call showError(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Delete clears the sum field, which getAbfrage then stores as "".
    ''' </summary>
    Private Sub ComboBoxSumme_KeyDown(sender As Object, e As System.Windows.Input.KeyEventArgs) Handles ComboBoxSumme.KeyDown
        '
        ' Auswahl löschen
        '
        Try
            Select Case e.Key
                Case Key.Delete
                    ComboBoxSumme.SelectedValue = ""
            End Select
        Catch ex As Exception
            Call showError(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Copies all form input into actAbfrage and returns True on success. Example: main sort "Name"
    ''' with descending ticked and sub sort "Ort" without it gives actSortierung "Name DESC,Ort".
    ''' Only a sub sort of "Ort" gives just "Ort", which showAbfrage later reads back as the main
    ''' sort.
    ''' </summary>
    Function getAbfrage() As Boolean
        '
        ' die Daten aus dem Forumlar übertragen
        '
        getAbfrage = False

        ' Any exception is shown and the function returns False, which stops OK, Save and a type
        ' change.
        Try
            Dim def As ClassObjektDefinition
            Dim EigenschaftGrp As String
            Dim Eigenschaft As ClassObjektEigenschaft
            Dim Sortierung As String

            ' With no query there is nothing to write back, so OK and Save stop here.
            If actAbfrage Is Nothing Then Exit Function
            '
            ' die Formulare gültig machen
            '
            def = getAbfrageDef(actApplikationUI.actApplikation, actAbfrage)
            ' Both user controls must save their input first; if either refuses, nothing else is
            ' written back.
            If Not actAbfrageFormularListe.saveActAbfrageFormular() Then Exit Function
            If Not actAbfrageRelationen.saveActUnterAbfrage() Then Exit Function
            '
            ' die übrigen Daten gültig machen
            ' 
            actAbfrage.actSelektion.actDelAuswahl = CType(ComboAuswahl.SelectedValue, deleteAuswahl)
            '
            actAbfrage.actGruppe = ""
            ' The combo holds a property value; the property found for it supplies the
            ' actGebundenAn stored as the group. An unknown value leaves actGruppe empty.
            EigenschaftGrp = nzStr(comboBoxGroup.SelectedValue)
            If EigenschaftGrp <> "" Then
                Eigenschaft = def.findEigenschaft(EigenschaftGrp, True)
                If Not Eigenschaft Is Nothing Then actAbfrage.actGruppe = Eigenschaft.actGebundenAn
            End If
            '
            actAbfrage.actSortierung = nzStr(ComboBoxHSort.SelectedValue)
            ' DESC is only added when a main sort was chosen, so an empty sort never becomes "
            ' DESC".
            If ChkHauptsortierungDesc.IsChecked And actAbfrage.actSortierung <> "" Then actAbfrage.actSortierung &= " DESC"
            '
            Sortierung = nzStr(ComboBoxUSort.SelectedValue)
            If Sortierung <> "" Then
                ' The comma goes in only when a main sort exists, giving "Haupt,Unter" or just
                ' "Unter".
                If actAbfrage.actSortierung <> "" Then actAbfrage.actSortierung &= ","
                actAbfrage.actSortierung &= Sortierung
                ' The sub sort DESC flag is only read when a sub sort is chosen.
                If ChkUntersortierungDesc.IsChecked Then actAbfrage.actSortierung &= " DESC"
            End If
            '
            actAbfrage.actUserSortierung = txtUserSortierung.Text
            actAbfrage.actStatistikFeld = nzStr(comboBoxStatistik.SelectedValue)
            actAbfrage.actSummenFeld = nzStr(comboBoxSumme.SelectedValue)
            ' The combo values are the strings "0" to "2", so they are converted to an integer
            ' here.
            actAbfrage.actStatistikSortierung = nzInt(ComboStatistikSortierung.SelectedValue)
            actAbfrage.actStatistikSortierungAbsteigend = ChkStatistiksortierungDesc.IsChecked
            '
            ' AutoStart-Option
            '
            actAbfrage.actKeinAutoStart = optionNoAutostart.IsChecked
            actAbfrage.actAutoUpdate = optionAutoUpdate.IsChecked
            ' BorderUsers.Child is the ClassDataCollectionCtl that initBenutzerAuswahl placed
            ' there; the cast requires that control.
            Dim userListe As ClassDataCollectionCtl = CType(BorderUsers.Child, ClassDataCollectionCtl)
            actAbfrage.actBenutzerListe = userListe.getListe
            '
            ' die Bemerkung
            '
            actAbfrage.actBemerkungen = txtBemerkungen.Text

            getAbfrage = True
        Catch ex As Exception
            Call showError(ex)
        End Try

    End Function
    ''' <summary>
    ''' Creates a new query for an object the user chooses. The current query's object is
    ''' preselected, and actFesteDefinition is passed on to the choice. Cancelling the choice keeps
    ''' the current query.
    ''' </summary>
    Private Sub btnNew_Click() Handles btnNew.Click
        '
        ' eine neue Abfrage initialisieren
        '
        Try
            Dim definition As ClassObjektDefinition
            Dim abfrageTyp As ClassAbfrage.abfrageTyp

            If actAbfrage Is Nothing Then
                definition = Nothing
            Else
                definition = getAbfrageDef(Me.actApplikationUI.actApplikation, actAbfrage)
            End If
            '
            ' zunächst auswählen
            '
            definition = objektAuswahl(actApplikationUI,
                                                      "Objekt auswählen",
                                                      actFesteDefinition,
                                                      True,
                                                      definition,
                                                      True,
                                                      False,
                                                      True,
                                                      False,
                                                      "",
                                                      False,
                                                      False,
                                                      Me)
            If definition Is Nothing Then Exit Sub
            '
            ' und nun kreieren
            '
            abfrageTyp = CType(comboBoxTyp.SelectedIndex + 1, ClassAbfrage.abfrageTyp)

            ' A new query starts as a list-only selection of active objects only, and has no file
            ' name until it is saved with Save As.
            actAbfrage = Me.actApplikationUI.actApplikation.newAbfrage(definition,
                                                                       abfrageTyp,
                                                                       ClassAbfrage.abfrageAuswahl.NurListe,
                                                                       Nothing,
                                                                       "",
                                                                       ModulObjTypConst.deleteAuswahl.nurAktive)
            Call showAbfrage()
        Catch ex As Exception
            Call showError(ex)
        End Try

    End Sub
    ''' <summary>
    ''' Save needs a file name. Save As and the three tabs need a query. The list, statistics and
    ''' autostart option groups are only enabled for selection-type queries.
    ''' </summary>
    Private Sub enableMenue()
        '
        ' behandelt emn Status des Moduls
        '
        Try
            Dim active As Boolean
            Dim actDatei As String


            If actAbfrage Is Nothing Then
                actDatei = ""
                active = False
            Else
                actDatei = actAbfrage.actDatei
                active = actAbfrage.actTyp = ClassAbfrage.abfrageTyp.selektion
            End If
            btnSave.IsEnabled = actDatei <> ""
            btnSaveAs.IsEnabled = Not actAbfrage Is Nothing

            seiteSelektion.IsEnabled = Not actAbfrage Is Nothing
            seiteUnterselektion.IsEnabled = Not actAbfrage Is Nothing
            seiteSonstiges.IsEnabled = Not actAbfrage Is Nothing

            grpListenOptionen.IsEnabled = active
            grpStatistikOptionen.IsEnabled = active
            grpAutostartOptionen.IsEnabled = active

        Catch ex As Exception
            Call showError(ex)
        End Try

    End Sub
    ''' <summary>
    ''' An empty text box means there is no query or the query has not been saved yet.
    ''' </summary>
    Private Sub showDatei()
        '
        ' zeigt die aktuelle Datei an
        '
        Try
            Dim datei As String

            If actAbfrage Is Nothing Then
                datei = ""
            Else
                datei = actAbfrage.actDatei
            End If
            Me.txtDatei.Text = datei
        Catch ex As Exception
            Call showError(ex)
        End Try

    End Sub
    ''' <summary>
    ''' Shows actAbfrage in the form: file, object and type, the options on Sonstiges (the fields
    ''' getAbfrage reads back), then the two user controls and the menu state.
    ''' </summary>
    Private Sub showAbfrage()
        '
        ' zeigt die aktuelle Abfrage an
        '
        Try
            Dim def As ClassObjektDefinition
            Dim sortierung() As String

            ' The file name is shown even when there is no query, so the box is cleared.
            Call showDatei()
            If actAbfrage Is Nothing Then
                txtObjekt.Text = ""
            Else
                def = getAbfrageDef(actApplikationUI.actApplikation, actAbfrage)
                ' Shows the label of the query's object definition as the object name.
                txtObjekt.Text = def.actBezeichnung
                ' Setting the type raises SelectionChanged, which must not save and redraw here.
                ignoreMessage = True
                comboBoxTyp.SelectedIndex = actAbfrage.actTyp - 1
                ignoreMessage = False
                ' The sort and grouping lists are rebound before their SelectedValue is set below;
                ' otherwise the values would not find their items.
                Call updateSortGrp()
                '
                ' die übrigen Daten anzeigen
                '
                ComboAuswahl.SelectedValue = actAbfrage.actSelektion.actDelAuswahl
                ' actGruppe holds a bound name, and findSelEigenschaft maps it back to the combo
                ' value; an unknown name gives "", the empty entry.
                comboBoxGroup.SelectedValue = findSelEigenschaft(def, actAbfrage.actGruppe)
                ' actSortierung is "Haupt[ DESC][,Unter[ DESC]]", as getAbfrage writes it.
                sortierung = Split(nzStr(actAbfrage.actSortierung) & ",", ",")
                ' A comma is appended before the split, so index 1 always exists. "Name DESC,Ort"
                ' gives "Name DESC", "Ort" and "", while an empty sort gives "" and "".
                ChkHauptsortierungDesc.IsChecked = (Right(sortierung(0), 5) = " DESC")
                ComboBoxHSort.SelectedValue = findSelEigenschaft(def, Replace(sortierung(0), " DESC", ""))
                ChkUntersortierungDesc.IsChecked = (Right(sortierung(1), 5) = " DESC")
                ComboBoxUSort.SelectedValue = findSelEigenschaft(def, Replace(sortierung(1), " DESC", ""))
                txtUserSortierung.Text = actAbfrage.actUserSortierung
                ComboBoxStatistik.SelectedValue = nzStr(actAbfrage.actStatistikFeld)
                ComboBoxSumme.SelectedValue = nzStr(actAbfrage.actSummenFeld)
                ' The stored integer becomes the string value used by listeStatistikSortierung,
                ' for example 2 becomes "2", the sum field entry.
                ComboStatistikSortierung.SelectedValue = CStr(CInt(actAbfrage.actStatistikSortierung))
                ChkStatistiksortierungDesc.IsChecked = actAbfrage.actStatistikSortierungAbsteigend
                optionNoAutostart.IsChecked = actAbfrage.actKeinAutoStart
                optionAutoUpdate.IsChecked = actAbfrage.actAutoUpdate
                txtBemerkungen.Text = actAbfrage.actBemerkungen
                ' Rebuilds the user selection control from actBenutzerListe, which getAbfrage
                ' later reads back.
                Call initBenutzerAuswahl()
            End If
            ' Both user controls are rebuilt on every redraw, and cleared when there is no query.
            Call createFormular()
            Call enableMenue()
        Catch ex As Exception
            Call showError(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Looks up a property by name and returns its actGebundenAn. Returns "" when there is no
    ''' match, which selects the empty entry in the combo boxes.
    ''' </summary>
    Private Function findSelEigenschaft(def As ClassObjektDefinition, gebundenAn As String) As String
        '
        ' ermittelt die Eigenschaft, die an die übergebene Eigenschaft gebunden ist
        '
        findSelEigenschaft = ""

        Try
            Dim eigenschaft As ClassObjektEigenschaft

            eigenschaft = def.findEigenschaft(gebundenAn, True)
            If eigenschaft Is Nothing Then Exit Function
            '
            ' gefunden
            '
            findSelEigenschaft = eigenschaft.actGebundenAn
        Catch ex As Exception
            Call showError(ex)
        End Try

    End Function
    ''' <summary>
    ''' Fills the five property combo boxes from the default properties of the query's object. The
    ''' lists are rebuilt only when the object changes, so switching between queries on the same
    ''' object keeps the current lists and bindings.
    ''' </summary>
    Private Sub updateSortGrp()
        '
        ' das Sort-Grp-Format aktualisieren
        '
        Try
            Dim eigenschaft As ClassObjektEigenschaft

            If Not actSortGrpObjekt Is Nothing Then
                ' Same object ID as the last build means the lists already fit.
                If actSortGrpObjekt.actIDObjekt = actAbfrage.actIDObjekt Then Exit Sub
            End If
            actSortGrpObjekt = getAbfrageDef(actApplikationUI.actApplikation, actAbfrage)
            Dim liste As Collection = actSortGrpObjekt.getDefaultEigenschaften

            ' Without default properties the combos keep their previous lists.
            If liste Is Nothing Then Exit Sub

            listeGrp = New ClassListeSource(False)
            listeHSort = New ClassListeSource(False)
            listeUSort = New ClassListeSource(False)
            listeStatistik = New ClassListeSource(False)
            listeSumme = New ClassListeSource(False)
            ' Each list starts with an empty entry, so "" can be selected to mean "no choice".
            listeGrp.addEintrag(New ClassListeEintrag("", "", False), False)
            listeHSort.addEintrag(New ClassListeEintrag("", "", False), False)
            listeUSort.addEintrag(New ClassListeEintrag("", "", False), False)
            listeStatistik.addEintrag(New ClassListeEintrag("", "", False), False)
            listeSumme.addEintrag(New ClassListeEintrag("", "", False), False)

            For Each eigenschaft In liste
                ' Properties of type Objekt are left out of all five lists.
                If eigenschaft.actTyp <> eigenschaftTyp.Objekt Then
                    '
                    ' Referenzen werden nicht unterstützt
                    '
                    listeGrp.addEintrag(New ClassListeEintrag(eigenschaft.actBezeichnung, eigenschaft.actGebundenAn, False), False)
                    listeHSort.addEintrag(New ClassListeEintrag(eigenschaft.actBezeichnung, eigenschaft.actGebundenAn, False), False)
                    listeUSort.addEintrag(New ClassListeEintrag(eigenschaft.actBezeichnung, eigenschaft.actGebundenAn, False), False)
                    listeStatistik.addEintrag(New ClassListeEintrag(eigenschaft.actBezeichnung, eigenschaft.actGebundenAn, False), False)
                    ' Only standard properties with a numeric or currency data type go into the
                    ' sum list.
                    If eigenschaft.actTyp = eigenschaftTyp.Standard Then
                        Select Case eigenschaft.actDatentypUser
                            Case dbFeldTyp.typDezimalzahl, dbFeldTyp.typGanzeZahl, dbFeldTyp.typWährung
                                listeSumme.addEintrag(New ClassListeEintrag(eigenschaft.actBezeichnung, eigenschaft.actGebundenAn, False), False)
                        End Select
                    End If
                End If
            Next
            '
            ' die Listen zur Auswahl geben
            '
            comboBoxGroup.displayMemberPath = "info"
            comboBoxGroup.selectedValuePath = "wert"
            comboBoxGroup.ItemsSource = listeGrp

            ComboBoxHSort.DisplayMemberPath = "info"
            ComboBoxHSort.SelectedValuePath = "wert"
            ComboBoxHSort.ItemsSource = listeHSort

            ComboBoxUSort.DisplayMemberPath = "info"
            ComboBoxUSort.SelectedValuePath = "wert"
            ComboBoxUSort.ItemsSource = listeUSort

            ComboBoxStatistik.DisplayMemberPath = "info"
            ComboBoxStatistik.SelectedValuePath = "wert"
            ComboBoxStatistik.ItemsSource = listeStatistik

            ComboBoxSumme.DisplayMemberPath = "info"
            ComboBoxSumme.SelectedValuePath = "wert"
            ComboBoxSumme.ItemsSource = listeSumme
        Catch ex As Exception
            Call showError(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Writes the form back, sets the chosen type on the query and redraws everything, because the
    ''' type decides which option groups are enabled and how the relations control is built.
    ''' </summary>
    Private Sub comboBoxTyp_SelectionChanged(sender As Object, e As EventArgs) Handles comboBoxTyp.SelectionChanged
        '
        ' der Typ der Abfrage hat sich geändert
        '
        Try
            ' Set by showAbfrage while it assigns the type, so a redraw does not trigger another
            ' save and redraw.
            If ignoreMessage Then Exit Sub
            ' The current input is saved first; if that fails, the redraw is skipped.
            If getAbfrage() = False Then Exit Sub
            '
            ' so die Abfrage übernehmen und formular aktualisieren..
            '
            actAbfrage.actTyp = CType(comboBoxTyp.SelectedIndex + 1, ClassAbfrage.abfrageTyp)
            If actAbfrage.actTyp = ClassAbfrage.abfrageTyp.Ersetzung Then
                ' A replacement query switches the window to the selection tab.
                Me.seiteSelektion.IsSelected = True
            End If
            Call showAbfrage()
        Catch ex As Exception
            Call showError(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Rebuilds the user controls with the new checkbox state after keeping the current input.
    ''' actIgnoreChange suppresses this during the constructor.
    ''' </summary>
    Private Sub ChkNurSelektion_Checked(sender As Object, e As EventArgs) Handles ChkNurSelektion.Checked
        '
        ' der Typ hat sich geändert
        '
        Try
            If actIgnoreChange Then Exit Sub
            Call updateFormularx()
        Catch ex As Exception
            Call showError(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Unchecking likewise saves the input and rebuilds both user controls with the new flag.
    ''' </summary>
    Private Sub ChkNurSelektion_Unchecked(sender As Object, e As EventArgs) Handles ChkNurSelektion.Unchecked
        '
        ' der Typ hat sich geändert
        '
        Try
            Call updateFormularx()
        Catch ex As Exception
            Call showError(ex)
        End Try

    End Sub
    ''' <summary>
    ''' Saves the input of both user controls into the query, then recreates them. Returns False and
    ''' keeps the old controls if either save fails.
    ''' </summary>
    Private Function updateFormularx() As Boolean
        '
        ' die Formulare updaten
        '
        updateFormularx = False

        Try
            '
            ' die aktuellen Eingaben übertragen
            '
            If Not actAbfrageFormularListe.saveActAbfrageFormular() Then Exit Function
            If Not actAbfrageRelationen.saveActUnterAbfrage() Then Exit Function
            '
            ' und die Formulare kreieren
            '
            Call Me.createFormular()
            updateFormularx = True
        Catch ex As Exception
            Call showError(ex)
        End Try

    End Function

    ''' <summary>
    ''' Builds the form list and the relations control for actAbfrage and shows them on their tabs.
    ''' Both receive the inverse of ChkNurSelektion. The relations control also learns whether the
    ''' query is a replacement and works on the conditions of the query's selection.
    ''' </summary>
    Private Sub createFormular()
        '
        ' belegt das Abfrage-Feld
        '
        Try
            If actAbfrage Is Nothing Then
                actAbfrageFormularListe = Nothing
                seiteSelektion.Content = Nothing
                actAbfrageRelationen = Nothing
                seiteUnterselektion.Content = Nothing
            Else
                actAbfrageFormularListe = New ClassAbfrageFormularListe(actApplikationUI,
                                                                             Not ChkNurSelektion.IsChecked,
                                                                             actAbfrage)
                seiteSelektion.Content = actAbfrageFormularListe
                '
                ' die Relationen bearbeiten....
                '
                actAbfrageRelationen = New ClassAbfrageRelationen(actApplikationUI,
                                                                  actAbfrage.actTyp = ClassAbfrage.abfrageTyp.Ersetzung,
                                                                  Not ChkNurSelektion.IsChecked,
                                                                   actAbfrage.actIDObjekt,
                                                                   actAbfrage.actSelektion.actBedingungen)
                seiteUnterselektion.Content = actAbfrageRelationen
            End If
        Catch ex As Exception
            Call showError(ex)
        End Try

    End Sub

    ''' <summary>
    ''' The entry values are the strings "0", "1" and "2", read back in getAbfrage with nzInt and
    ''' set in showAbfrage with CStr.
    ''' </summary>
    Private Sub initStatistikSortierung()
        '
        ' die Werte der Statistik-Sortierung
        '
        Try

            listeStatistikSortierung = New ClassListeSource(True)

            listeStatistikSortierung.Add(New ClassListeEintrag("Statistik-Feld", "0", False))
            listeStatistikSortierung.Add(New ClassListeEintrag("Anzahl", "1", False))
            listeStatistikSortierung.Add(New ClassListeEintrag("Summen-Feld", "2", False))

            ComboStatistikSortierung.DisplayMemberPath = "info"
            ComboStatistikSortierung.SelectedValuePath = "wert"
            ComboStatistikSortierung.ItemsSource = listeStatistikSortierung
        Catch ex As Exception
            Call showError(ex)
        End Try

    End Sub

    ''' <summary>
    ''' The entry values are deleteAuswahl members, so getAbfrage can convert SelectedValue straight
    ''' back with CType.
    ''' </summary>
    Private Sub initDelAuswahl()
        '
        ' die Auswahl der Lösch-Objekte
        '
        Try
            listeDelAuswahl = New ClassListeSource(True)
            listeDelAuswahl.Add(New ClassListeEintrag("Alle", deleteAuswahl.alle, False))
            listeDelAuswahl.Add(New ClassListeEintrag("nur aktive", deleteAuswahl.nurAktive, False))
            listeDelAuswahl.Add(New ClassListeEintrag("nur gelöschte", deleteAuswahl.nurGelöschte, False))

            Me.ComboAuswahl.DisplayMemberPath = "info"
            Me.ComboAuswahl.SelectedValuePath = "wert"
            Me.ComboAuswahl.ItemsSource = listeDelAuswahl
        Catch ex As Exception
            Call showError(ex)
        End Try

    End Sub
    ''' <summary>
    ''' Builds a text field definition whose selection list refers to the user object type. It then
    ''' creates the collection control on the query's actBenutzerListe and places it in BorderUsers,
    ''' where getAbfrage reads it back with getListe.
    ''' </summary>
    Private Sub initBenutzerAuswahl()
        '
        ' die Auswahlliste für die Benutzer ausprägen
        '
        Try
            Dim def As New ClassTextelementFormatierung(Me.actApplikationUI,
                                                        actApplikationUI.actStyleset.getTextStylex(ClassStyleSet.typTextStyles.styleDatenfeld),
                                                        dbFeldTyp.typText)
            Dim userListe As ClassDataCollectionCtl

            def.actBezeichnung = "Benutzer-Auswahl"
            '
            ' die Auswahlliste für die Benutzer einrichten
            '
            def.actAuswahllisteDef = New ClassAuswahllisteDef(ModulObjTypConst.IDObjektBenutzer,
                                                             "",
                                                             "",
                                                             Nothing,
                                                             "",
                                                             eigenschaftTyp.Objekt,
                                                             Nothing)

            ' actAbfrage must not be Nothing here; showAbfrage calls this only in its branch for
            ' an existing query.
            userListe = New ClassDataCollectionCtl(actApplikationUI,
                                                   Me.actAbfrage.actBenutzerListe,
                                                   def)
            Me.BorderUsers.Child = userListe
        Catch ex As Exception
            Call showError(ex)
        End Try

    End Sub

End Class
