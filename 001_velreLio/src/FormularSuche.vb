' Runs a modal search window. The user picks an object definition, fills in a form of search
' fields or a single full-text field, runs a query, and can pick one record from the result list.
' Loaded and the mode and object handlers call updateKriterien, which builds the form through
' createSuchFormular and keeps its input elements in actSelektionTextElemente. doSuche reads those
' elements through getSelektionFromSuchFormular into a ClassAbfrage and hosts a new
' ClassFormularListe in actBaumResult. selekt checks the current row, leaves it in ergZeile and
' closes the window. Option Compare Text makes the string comparisons here, such as group IDs and
' saved-criteria lookups, case-insensitive.
Option Compare Text

Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports elteTra
Imports dalteVio
Imports elteTra.ModulDatentypen
Imports elteTra.ModulObjTypConst
Imports dalteVio.ModulDatenordnerBenutzerEx
Imports elteTra.ModulDatentypenSystem
Imports dalteVio.ClassAbfrage
Imports dalteVio.ClassBedingung
Imports dalteVio.ModulSelektion
Imports elteTra.ModulDatenordner
Imports dalteVio.ModulWindow
Imports elteTra.ModulObjektDefinition
Imports elteTra.ClassObjektDefinition
Imports velreLio.ModulObjektAuswahl
Imports elteTra.ModulMeldung
Imports velreLio.ModulControl
Imports elteTra.ClassObjektEigenschaft
Imports elteTra.ModulDatentypenRef
Imports velreLio.ClassApplikationUI
Imports elteTra.ClassApplikation
Imports dalteVio.ClassSelektion

Partial Public Class FormularSuche

    Private actApplikationUI As ClassApplikationUI
    ''' <summary>
    ''' Definition the window was opened with. It stays fixed while the user switches actDefinition
    ''' through btnObjektAuswahl, and selekt checks derivation against it.
    ''' </summary>
    Private actOrgDefinition As ClassObjektDefinition
    Private actSelektion As ClassSelektion
    ''' <summary>
    ''' When True, only records whose definition derives from the original definition may be chosen,
    ''' and the title names that definition.
    ''' </summary>
    Private actNurAbleitung As Boolean = False
    ''' <summary>
    ''' When False, the window only browses: btnOk stays disabled and selekt returns False without
    ''' closing.
    ''' </summary>
    Private actAuswahlAktiv As Boolean

    ''' <summary>
    ''' Set by selekt just before closing. It stays Nothing when the window is closed by cancel,
    ''' Escape or a failed check.
    ''' </summary>
    Public ergZeile As ClassObjektRecord = Nothing


    ''' <summary>
    ''' Definition whose form is currently shown. It starts as Nothing, so the first non-Nothing
    ''' updateKriterien call always builds a form.
    ''' </summary>
    Private actDefinition As ClassObjektDefinition = Nothing
    ''' <summary>
    ''' Input elements in form order. In full-text mode it holds exactly one element, which doSuche
    ''' reads as Item(1).
    ''' </summary>
    Private actSelektionTextElemente As Collection = Nothing
    ''' <summary>
    ''' Declared WithEvents, so its events are handled here, and setting it to Nothing in Clear
    ''' detaches those handlers.
    ''' </summary>
    Private WithEvents actFormularListe As ClassFormularListe
    Private WithEvents actResultTabelleDb As ClassTabelleDb
    ''' <summary>
    ''' True only when the global option to save search criteria is on and the caller did not
    ''' suppress saved criteria.
    ''' </summary>
    Private actSuchKriterienSpeichern As Boolean
    ''' <summary>
    ''' Pending focus target from the last form build. LayoutUpdated uses it once and then resets
    ''' it.
    ''' </summary>
    Private actFocusTextelement As ClassTextelement

    ''' <summary>
    ''' Only stores the context and presets controls; the criteria form is built later in the Loaded
    ''' handler. Errors are shown rather than thrown, so the window may exist partly initialised.
    ''' </summary>
    Public Sub New(ByVal applikationUI As ClassApplikationUI, ByVal def As ClassObjektDefinition, ByVal sel As ClassSelektion, ByVal nurAbleitung As Boolean, Optional ByVal gespeicherteSuchkriterienNichtAnzeigen As Boolean = False, Optional ByVal auswahlAktiv As Boolean = True, Optional ByVal inklPapierkorb As Boolean = True)

        ' This call is required by the designer.
        Try
            InitializeComponent()

            checkWindowSize(Me, "Search", True)

            ' The title is changed only in derivation mode; otherwise the designer title stays.
            If nurAbleitung Then
                Title = "Suchen in '" & def.actBezeichnung & "'-Liste"
            End If

            ' Add any initialization after the InitializeComponent() call.
            actApplikationUI = applikationUI
            actOrgDefinition = def
            actSelektion = sel
            actNurAbleitung = nurAbleitung
            actAuswahlAktiv = auswahlAktiv
            ' When this is False, createSuchFormular does not prefill from saved values and
            ' doSuche writes nothing back.
            actSuchKriterienSpeichern = CBool(applikationUI.actApplikation.getGlobalUserOption("System", "saveSearchCriteria", dbFeldTyp.typJaNein, False)) And (Not gespeicherteSuchkriterienNichtAnzeigen)
            ' The trash checkbox starts checked when the incoming selection covers more than
            ' active records. Without a selection it keeps its designer state.
            If inklPapierkorb And Not sel Is Nothing Then
                ChkPapierkorb.IsChecked = (sel.actDelAuswahl <> deleteAuswahl.nurAktive)
            End If
            ' With inklPapierkorb False the checkbox is disabled, so the user cannot widen the
            ' deletion scope.
            ChkPapierkorb.IsEnabled = inklPapierkorb

        Catch ex As Exception
            showError(ex)
        End Try

    End Sub

    Private Sub FormularSuche_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        Try
            ' False is enough here because actDefinition is still Nothing, so the early return in
            ' updateKriterien can only hit if actOrgDefinition is Nothing too; in that case no
            ' form is built and enableMenue is not run.
            updateKriterien(actOrgDefinition, False)
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    Private Sub FormularSuche_Closed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Closed
        Try
            Clear()
            '
            ' 08.10.13: checkWindowSize erst hier aufrufen, damit in Testmodus die Werte nicht überschrieben werden.
            ' + auch wichtig: Aufruf nur, wenn Fenster wirklich geöffnet wurde. (siehe Close in 'selekt()')
            checkWindowSize(Me, "Search", False)

        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Frees the current result list and drops both result references. It runs before each new
    ''' search and when the window closes.
    ''' </summary>
    Private Sub Clear()
        Try
            If Not actFormularListe Is Nothing Then
                actFormularListe.free()
                actFormularListe = Nothing
            End If
            actResultTabelleDb = Nothing

        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    Private Sub btnSuchen_Click() Handles btnSuchen.Click

        Try
            doSuche()

        Catch ex As Exception
            showError(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Builds a query on actDefinition from the caller's selection, the trash checkbox and the form
    ''' input, then replaces the result area with a new list. It returns early, leaving the old
    ''' result in place, when the input yields no criteria to search for.
    ''' </summary>
    Private Sub doSuche()

        Dim ergebnisAbteilung As String = ""

        Try

            Dim abfrage As ClassAbfrage = actApplikationUI.actApplikation.newAbfrage(actDefinition, ClassAbfrage.abfrageTyp.Selektion, abfrageAuswahl.Alle, Nothing, "")

            ' An incoming selection without conditions contributes only its base selection.
            ' Otherwise the query's selection is replaced by a new ClassSelektion built from it,
            ' to which the form's conditions are then added.
            If Not actSelektion Is Nothing Then
                If actSelektion.actBedingungen Is Nothing Then
                    abfrage.actSelektion.actGrundSelektion = actSelektion.actGrundSelektion
                Else
                    abfrage.actSelektion = New ClassSelektion(actSelektion)
                End If
            End If

            Dim delAuswahl As deleteAuswahl
            ' Checked means all records. Unchecked keeps the caller's scope, for example nurAktive
            ' stays nurAktive, or nurAktive when there is no caller selection.
            If ChkPapierkorb.IsChecked Then
                delAuswahl = deleteAuswahl.alle
            Else
                ' Achtung: actSelektion.actDelAuswahl kann auch 'Papierkorb' beinhalten
                If actSelektion Is Nothing Then
                    delAuswahl = deleteAuswahl.nurAktive
                Else
                    delAuswahl = actSelektion.actDelAuswahl
                End If

            End If
            ' The same delAuswahl is passed again as an Integer to the ClassFormularListe
            ' constructor below.
            abfrage.actSelektion.actDelAuswahl = delAuswahl

            ' For group definitions that contain system_idObject, a displayed condition on that
            ' property is added to the query.
            If actDefinition.actIsGroup Then
                ' Checken, ob 'system_idObject' in der Definition vorhanden ist für Gruppen-Typen.
                If Not actDefinition.findEigenschaft("system_idObject", True) Is Nothing Then
                    ' Die Eigenschaft ist vorhanden, aber nicht in Bezug gepflegt. (Pendant aus 'listeTabelle', Zeile ~ 6600 ff.)
                    Dim bed As ClassBedingung = abfrage.actSelektion.actBedingungen.addBedingung("system_idObject")
                    ' addBedingung can return Nothing, so the display flag is set only on a real
                    ' condition.
                    If Not bed Is Nothing Then
                        bed.actAnzeigen = True
                    End If
                End If

            End If


            If optionStandard.IsChecked Then
                ' Returns without searching when reading the form fails, which includes a form
                ' that has no element collection.
                If Not getSelektionFromSuchFormular(actSelektionTextElemente, abfrage.actSelektion.actBedingungen, ergebnisAbteilung) Then
                    Return
                End If
                If actSuchKriterienSpeichern Then
                    ' Stores pairs of bound name and value, such as "name;Mueller;ort;Bern", under
                    ' a key per object ID. Fields left empty are not in the string, so an empty
                    ' form overwrites earlier saved criteria with an empty text.
                    actApplikationUI.actApplikation.setGlobalUserOption("System", "searchCriteria_" & actDefinition.actIDObjekt, dbFeldTyp.typText, ergebnisAbteilung)
                End If
            Else
                ' Volltextsuche
                Dim volltextSuche As String = CType(actSelektionTextElemente.Item(1), ClassTextElement).getText(False)
                ' An empty full-text entry starts no search, and the previous result stays
                ' visible.
                If volltextSuche = "" Then
                    Return
                Else
                    ' The text is split on spaces into text-typed search values. If the split
                    ' yields no values, no search is run.
                    abfrage.actSuchWerte = listeToCollection(volltextSuche, " ", False, dbFeldTyp.typText)
                    If abfrage.actSuchWerte.Count = 0 Then
                        Return
                    End If

                End If
            End If

            ' Clearing first frees the previous list. The table is then taken from the new list so
            ' that its dataLoaded event can focus the first row.
            Clear()
            actFormularListe = New ClassFormularListe(actApplikationUI, Nothing, abfrage, False, , True, 0, CInt(delAuswahl))
            actResultTabelleDb = actFormularListe.getActTabelle
            ' The result panel is emptied before the new list is added, so only one result list is
            ' ever hosted.
            actBaumResult.Children.Clear()
            actBaumResult.Children.Add(actFormularListe)

        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    Private Sub btnOK_Click() Handles btnOk.Click
        Try
            selekt()
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' LayoutUpdated fires often. Resetting the field after the first use means focus is set only
    ''' once per form build.
    ''' </summary>
    Private Sub actBaumKriterien_LayoutUpdated(ByVal sender As Object, ByVal e As System.EventArgs) Handles actBaumKriterien.LayoutUpdated
        Try
            '
            ' Focus kann beim Erzeugen des Suchformulars nicht gesetzt werden, da das Kontrollelement noch nicht angezeigt wird.
            ' Hier im 'LayoutUpdated' setzen
            If actFocusTextelement Is Nothing Then
                Return
            End If
            actFocusTextelement.Focus()
            actFocusTextelement = Nothing
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Shows the criteria form for def. The form is rebuilt only when needed; the definition, the
    ''' result area and the button states are always updated.
    ''' </summary>
    Private Sub updateKriterien(ByVal def As ClassObjektDefinition, ByVal suchmodusChanged As Boolean)
        Dim akt_group, neue_group As String
        Dim suchFormular As StackPanel

        akt_group = ""
        neue_group = ""
        Try
            ' The same definition without a mode change is a no-op, so repeated picks of the
            ' current object keep the typed values.
            If def Is actDefinition And Not suchmodusChanged Then
                Return
            End If
            If def Is Nothing Then
                actSelektionTextElemente = Nothing
                txtObjekt.Text = ""
                ' A Nothing definition leaves an empty form and no input elements, so doSuche's
                ' standard mode returns before searching.
                actBaumKriterien.Content = Nothing
            Else
                txtObjekt.Text = def.actBezeichnung
                If actDefinition Is Nothing Then
                    akt_group = ""
                Else
                    akt_group = actDefinition.actIDHauptGruppe
                End If
                neue_group = def.actIDHauptGruppe
                ' Rebuilds for the first definition, a different main group, active saved criteria
                ' (so they are read again) or a mode switch. Otherwise the existing inputs and
                ' their typed values stay, while txtObjekt already shows the new name.
                If actDefinition Is Nothing Or akt_group <> neue_group Or actSuchKriterienSpeichern Or suchmodusChanged Then
                    suchFormular = createSuchFormular(def, actSelektionTextElemente, actFocusTextelement)
                    actBaumKriterien.Content = suchFormular
                End If
            End If
            ' Set even when the form was not rebuilt, because doSuche queries actDefinition.
            actDefinition = def

            ' Any result belonged to the previous definition, so it is dropped. enableMenue then
            ' disables OK because no list exists.
            Clear()
            actBaumResult.Children.Clear()
            enableMenue()
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Search needs a definition. OK needs a current row in the result list and selection to be
    ''' allowed.
    ''' </summary>
    Private Sub enableMenue()

        Try
            Dim zeile As ClassObjektRecord
            If actFormularListe Is Nothing Then
                zeile = Nothing
            Else
                zeile = actFormularListe.getActZeile
            End If

            btnSuchen.IsEnabled = Not (actDefinition Is Nothing)
            btnOk.IsEnabled = (Not zeile Is Nothing) And actAuswahlAktiv

        Catch ex As Exception
            showError(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Lets the user switch the searched object type and rebuilds the criteria for the chosen one.
    ''' </summary>
    Private Sub btnObjektAuswahl_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnObjektAuswahl.Click

        Dim akt As ClassObjektDefinition
        Dim neu As ClassObjektDefinition
        Try
            ' Neue Objekt festlegen
            If actDefinition Is Nothing Then
                akt = Nothing
                neu = Nothing
            Else
                ' In derivation mode the current definition is passed as the first definition
                ' argument, otherwise Nothing; the current definition also goes in as the second
                ' when one exists.
                If actNurAbleitung Then
                    akt = actDefinition
                Else
                    akt = Nothing
                End If
                neu = actDefinition
            End If

            akt = objektAuswahl(actApplikationUI, "Objekt auswählen", akt, True, neu, True, False, True, False,,,, Me)

            ' Cancelling the choice returns Nothing and keeps the current definition and form.
            If akt Is Nothing Then
                Return
            End If

            updateKriterien(akt, False)

        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns True only when a row was accepted and the window was closed. Every failed check
    ''' returns False and leaves the window open.
    ''' </summary>
    Private Function selekt() As Boolean

        selekt = False
        Dim zeile As ClassObjektRecord
        Try
            ' Auswahl nur bei ausgewähltem Result möglich?
            If Not actAuswahlAktiv Then
                Return False
            End If

            If actFormularListe Is Nothing Then
                Return False
            End If

            zeile = actFormularListe.getActZeile
            If zeile Is Nothing Then
                Return False
            End If

            If actNurAbleitung Then
                ' Derivation is checked against the original definition, not the one currently
                ' chosen, and the message names the original type.
                If Not zeile.actDefinition.istAbleitung(actOrgDefinition) Then
                    aBMsgBox("Erwarte einen Datensatz vom Objekttyp '{Info1}'.", actOrgDefinition.actBezeichnung)
                    Return False
                End If
            End If
            ' ergZeile is set before Close, so the record is kept even though the Closed handler
            ' then frees the result list.
            ergZeile = zeile

            Me.Close()
            selekt = True
        Catch ex As Exception
            showError(ex)
        End Try
    End Function

    Private Sub btnAbbruch_Click() Handles btnAbbruch.Click
        Try
            ' Closing without selekt leaves ergZeile at Nothing.
            Me.Close()
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    Private Sub btnHilfe_aBButtonClick() Handles btnHilfe.Click
        Try
            openHelp(actApplikationUI.actApplikation.actApplHilfeDatei, "search")
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub
    '
    ' Erzeugt SuchFormular.
    '
    ' textElementCollection: User entfernt Suchkriterien, indem er sie löscht. Da in der Collection aktuell gehalten wird,
    '                        kann dies geschehen. Die Collection kann nicht in der Funktion (ByVal) erzeugt werden, weil der Aufrufer
    '                        von 'createSuchForm...' eine Referenz auf die textelemente möchte. (Grund: siehe vorhergehender Absatz).
    '
    Public Function createSuchFormular(ByVal objektDefinition As elteTra.ClassObjektDefinition, ByRef textElementCollection As Collection, ByRef focusTextelement As ClassTextelement) As StackPanel

        ' Returns a StackPanel of expanders, one per section, with the input fields inside. It
        ' returns Nothing when the definition yields no form properties or when an error occurs.
        ' focusTextelement is changed only when some field matches the default search field or
        ' full-text mode is used.
        Dim retStack As StackPanel
        Dim suchFormular As StackPanel = New StackPanel
        Dim elem As ClassTextElement
        Dim defaultTextStil As ClassTextStyle
        Dim txStyle As ClassTextStyle
        Dim expander As ClassExpander = Nothing
        Dim expanderStack As StackPanel = Nothing

        Dim eigenschaft As ClassObjektEigenschaft
        Dim eigenschaftenList As Collection
        Dim alterAbschnitt As ClassObjektEigenschaft = Nothing
        Dim neuerAbschnitt As Boolean = True

        Dim pStil As ClassTextStyle
        Dim bildName As String
        Dim styleSet As ClassStyleSet
        Dim breiteBez, topMargin As Double
        Dim erstesElement As Boolean = True
        Dim suchStringIndex, semikolonIndex, feldLen As Integer         ' für Suchkriterien speichern
        Dim suchKriterienWert As Object
        Dim suchkriterien As String
        Dim suchKriterienHeap As String = ""
        '
        ' Suchkriterien speichern: Holen was gespeichert ist
        '
        retStack = Nothing
        Try
            ' A fresh collection on each build means elements of an earlier form are no longer
            ' read by the search.
            textElementCollection = New Collection


            styleSet = actApplikationUI.actStyleset
            defaultTextStil = styleSet.getTextStylex(ClassStyleSet.typTextStyles.styleAbschnittTitel)
            ' Expander width is the label width plus the data-field width plus 4.
            breiteBez = styleSet.actBreiteBezeichnung + styleSet.actBreiteDatenfeld + 4

            If optionStandard.IsChecked Then
                eigenschaftenList = objektDefinition.getFormularEigenschaften
                If eigenschaftenList Is Nothing Then
                    Exit Function
                End If
                If actSuchKriterienSpeichern Then
                    ' The stored text is wrapped in semicolons so every token is delimited on both
                    ' sides. For example, "name;Mueller;ort;Bern" becomes
                    ' ";name;Mueller;ort;Bern;", and a field is then found by searching for
                    ' ";ort;".
                    suchKriterienHeap = ";" & nzStr(actApplikationUI.actApplikation.actBenutzer().actGlobalUserOptions.getOption("System", "searchCriteria_" & objektDefinition.actIDObjekt, dbFeldTyp.typText)) & ";"
                End If
                For Each eigenschaft In eigenschaftenList

                    ' Only properties the user has the right to open take part in section tracking
                    ' and get a field.
                    If actApplikationUI.actApplikation.getEigenschaftRecht(objektDefinition, eigenschaft).getRechtÖffnen Then

                        ' A section starts at the first permitted property, or when a property
                        ' names a section different from the current one. An empty section name
                        ' continues the current section. The expander itself is created only at
                        ' the next selectable property and is titled with the section of the
                        ' property that started it.
                        If alterAbschnitt Is Nothing OrElse (eigenschaft.actAbschnitt <> "" And eigenschaft.actAbschnitt <> alterAbschnitt.actAbschnitt) Then
                            alterAbschnitt = eigenschaft
                            neuerAbschnitt = True
                        End If

                        ' Yes/No properties and non-selectable properties get no search field.
                        If eigenschaft.istSelektierbar And eigenschaft.actDatentypUser <> dbFeldTyp.typJaNein Then
                            If eigenschaft.actBezeichnungHervorgehoben Then
                                pStil = styleSet.getTextStylex(ClassStyleSet.typTextStyles.styleBezeichnungHervorgehoben)
                            Else
                                pStil = styleSet.getTextStylex(ClassStyleSet.typTextStyles.styleFeldBezeichnung)
                            End If
                            If eigenschaft.actDatenHervorgehoben Then
                                txStyle = styleSet.getTextStylex(ClassStyleSet.typTextStyles.styleDatenfeldHervorgehoben)
                            Else
                                txStyle = styleSet.getTextStylex(ClassStyleSet.typTextStyles.styleDatenfeld)
                            End If

                            ' Neuer Abschnitt?
                            If neuerAbschnitt Then
                                ' Expander
                                If eigenschaft.actBildIndex = "" Then
                                    ' Without an image index on the property, the fixed image name
                                    ' "55" is used, the same one the full-text expander uses.
                                    bildName = "55"
                                Else
                                    bildName = eigenschaft.actBildIndex
                                End If
                                expanderStack = New StackPanel
                                expander = New ClassExpander(actApplikationUI.actStyleset, alterAbschnitt.actAbschnitt, bildName, defaultTextStil, True, expanderStack, breiteBez)
                                expander.Background = actApplikationUI.actStyleset.actAbschnittHintergrund
                                ' The first expander gets no top margin; later ones get 2 to
                                ' separate sections.
                                If erstesElement Then
                                    erstesElement = False
                                    topMargin = 0
                                Else
                                    topMargin = 2
                                End If
                                expander.Margin = New Thickness(2, topMargin, 2, 0)
                                suchFormular.Children.Add(expander)

                                neuerAbschnitt = False

                            End If
                            suchKriterienWert = Nothing
                            If actSuchKriterienSpeichern Then
                                ' Worked example: in ";name;Mueller;ort;Bern;" the field "ort" is
                                ' found at 14 and feldLen is 5, so the value starts at 19.
                                ' Searching from 20 ("ern;") finds the semicolon at 4, and
                                ' Mid(heap, 19, 4) gives "Bern". Starting one character after the
                                ' value makes the semicolon's index equal to the value length.
                                suchStringIndex = InStr(suchKriterienHeap, ";" & eigenschaft.actGebundenAn & ";", CompareMethod.Text) ' Eigenschaftsname vor dem Wert
                                If suchStringIndex > 0 Then
                                    feldLen = eigenschaft.actGebundenAn.Length + 2  ' 2= Semikolon davor und danach
                                    semikolonIndex = InStr(Mid(suchKriterienHeap, suchStringIndex + feldLen + 1), ";", CompareMethod.Text)  ' suchen nach dem nächsten Semikolon
                                    If semikolonIndex = 0 Then
                                        suchkriterien = Mid(suchKriterienHeap, suchStringIndex + feldLen)
                                    Else
                                        suchkriterien = Mid(suchKriterienHeap, suchStringIndex + feldLen, semikolonIndex)
                                    End If
                                    ' The extracted text goes to stringToData with the property's
                                    ' user type, and suchKriterienWert becomes the field's initial
                                    ' value.
                                    stringToData(suchkriterien, eigenschaft.actDatentypUser, suchKriterienWert)
                                End If
                            End If

                            ' Search fields are left-aligned, editable and have no command.
                            ' Autofilter is on only when the property has a selection-list
                            ' definition.
                            Dim tf As New ClassTextelementFormatierung(actApplikationUI, objektDefinition, eigenschaft)
                            tf.actAusrichtung = HorizontalAlignment.Left
                            tf.actBefehl = Nothing
                            tf.actSchreibschutz = False
                            tf.actAuswahllisteAutofilter = Not getAuswahllisteDef(actApplikationUI.actApplikation, eigenschaft) Is Nothing
                            ' The field is created with expanderStack, the panel of the current
                            ' section. Because neuerAbschnitt starts True, a panel always exists
                            ' before the first field.
                            Dim elemCC As ClassEingabeFeld = newDatenfeld(expanderStack, actApplikationUI, tf, suchKriterienWert, actApplikationUI.actStyleset.actBreiteBezeichnung, True)
                            ' The field bound to the definition's default search field becomes the
                            ' pending focus target.
                            If eigenschaft.actGebundenAn = objektDefinition.actDefaultSearchField Then
                                focusTextelement = elemCC.actTextelement
                            End If
                            ' Collection order equals form order, and getSelektionFromSuchFormular
                            ' walks it in that order.
                            textElementCollection.Add(elemCC.actTextelement)
                        End If

                    End If

                Next
            Else
                ' Volltextsuche
                expanderStack = New StackPanel
                ' Full-text mode shows one expander with one plain text field, which is always the
                ' focus target and the only element in the collection.
                expander = New ClassExpander(actApplikationUI.actStyleset, "Suchkriterium", "55", defaultTextStil, True, expanderStack, breiteBez)
                expander.Background = actApplikationUI.actStyleset.actAbschnittHintergrund
                expander.Margin = New Thickness(2, 0, 2, 0)
                suchFormular.Children.Add(expander)
                txStyle = styleSet.getTextStylex(ClassStyleSet.typTextStyles.styleDatenfeld)

                Dim tf As New ClassTextelementFormatierung(actApplikationUI, txStyle, dbFeldTyp.typText)
                elem = New ClassTextelement(tf, Nothing)
                elem.Margin = New Thickness(0, 1, 0, 0)
                focusTextelement = elem
                expanderStack.Children.Add(elem)
                textElementCollection.Add(elem)
            End If
            retStack = suchFormular

        Catch ex As Exception
            showError(ex)
        End Try
        ' Nothing here means the caller shows an empty criteria area.
        Return retStack

    End Function
    '
    ' Während nach der Eingabe nicht onTextChange kommt, soll die Selcetion mit dem Inhalt der Suchkriterien aktualisiert werden, sobald die Kriterien
    ' die Suche gestartet wird.
    ' Parameter nach suchkriterien angehängt
    '
    Public Function getSelektionFromSuchFormular(ByVal textElemente As Collection, ByRef selektion As dalteVio.ClassBedingungen, ByRef suchKriterien As String) As Boolean
        ' Walks the form elements and, for each non-null value, appends a "name;value" pair to
        ' suchKriterien and sets a displayed condition on selektion. Empty fields are skipped and
        ' leave existing conditions for them untouched. Returns False only for a missing
        ' collection or an error.
        Dim elemCC As ClassTextelement
        Dim wert As Object
        Dim formatierung As ClassTextelementFormatierung
        Dim x As String
        Dim bed As ClassBedingung

        getSelektionFromSuchFormular = False
        Try
            If textElemente Is Nothing Then
                Return False
            End If

            For Each elemCC In textElemente
                formatierung = elemCC.actFormatierung
                wert = elemCC.getValueX
                If Not isNull(wert, formatierung.actDatentyp) Then
                    ' The separator goes only between pairs. Starting from "" with name=Mueller
                    ' and then ort=Bern gives "name;Mueller;ort;Bern", the format
                    ' createSuchFormular parses back.
                    If suchKriterien <> "" Then
                        suchKriterien = suchKriterien & ";"
                    End If
                    suchKriterien = suchKriterien & formatierung.actGebundenAn & ";" & dataToString(wert, formatierung.actDatentyp)
                    ' An existing condition for the field is reused, so each bound name has at
                    ' most one condition.
                    bed = selektion.findBedingung(formatierung.actGebundenAn)
                    If bed Is Nothing Then
                        bed = New ClassBedingung(formatierung.actGebundenAn)
                        selektion.addBedingung(bed)
                    End If
                    bed.actAnzeigen = True

                    ' For text fields the operator is derived from the typed text, with the
                    ' application's standard selection kind as the fallback. Every other type is
                    ' compared for equality with the raw value.
                    If formatierung.actDatentyp = dbFeldTyp.typText Or formatierung.actDatentyp = dbFeldTyp.typText Then
                        x = nzStr(wert)
                        bed.actArt = getSelektionsartFromWert(x, getStandardSelektionsArt(actApplikationUI.actApplikation))
                        bed.actVon = x
                    Else
                        bed.actArt = ClassBedingung.selektionsArt.gleich
                        bed.actVon = wert
                    End If
                End If
            Next
            getSelektionFromSuchFormular = True
        Catch ex As Exception
            showError(ex)
        End Try
    End Function

    ''' <summary>
    ''' Handles Enter and Escape at window level before child controls see them.
    ''' </summary>
    Private Sub FormularSuche_PreviewKeyDown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles Me.PreviewKeyDown
        Dim elem As ClassTextElement
        Try
            ' Handling nur bei geschlossenem Dropdown
            If e.Source.GetType() Is GetType(ClassComboBox) AndAlso CType(e.Source, ClassComboBox).IsDropDownOpen Then
                Return
            End If
            Select Case e.Key
                Case Key.Enter
                    If actBaumKriterien.IsKeyboardFocusWithin Then
                        ' Textelement in datenstruktur übernehmen
                        elem = getTextelement(e.OriginalSource)
                        If Not elem Is Nothing Then
                            elem.save()
                        End If
                        doSuche()
                        e.Handled = True
                    ElseIf actBaumResult.IsKeyboardFocusWithin Then
                        ' wegen Drag an einem Click, ... Handling selekten slbst übernehmen
                        If e.Source.GetType() Is GetType(TextBox) Then
                            ' Enter in a column label's text box is returned unhandled, so the
                            ' label edit receives it instead of a selection.
                            If CType(e.Source, TextBox).Parent.GetType() Is GetType(ClassColLabel) Then
                                ' ColLabel: Enter
                                Return
                            End If
                        End If
                        ' Enter elsewhere in the results picks the current row; e.Handled is set
                        ' even when selekt rejects the row.
                        selekt()
                        e.Handled = True
                    End If
                Case Key.Escape
                    e.Handled = True
                    ' Escape closes from anywhere in the window, leaving ergZeile at Nothing.
                    Me.Close()
                    Exit Sub
            End Select
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    Private Sub actFormularListe_eventPreviewOpenTabellenZeile(ByVal tabellenZeile As velreLio.ClassTabellenZeileDb, ByRef abbruch As Boolean) Handles actFormularListe.eventPreviewOpenTabellenZeile
        Try
            ' Opening a row is replaced by selecting it, unless derivation mode is on and the row
            ' does not derive from the currently chosen definition; such rows open normally.
            ' selekt then checks against the original definition.
            If Not actNurAbleitung OrElse tabellenZeile.actZeile.actDefinition.istAbleitung(actDefinition) Then
                abbruch = True
                selekt()
            End If
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    Private Sub actFormularListe_GotFocus(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles actFormularListe.GotFocus

        Try
            ' The current row may have changed, so the OK button state is recomputed whenever the
            ' list gets focus.
            enableMenue()

        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    Private Sub actResultTabelleDb_dataLoaded() Handles actResultTabelleDb.dataLoaded

        Try
            Dim row As ClassTabellenZeileDb
            ' After loading, the first row gets focus so Enter can select it at once. An empty
            ' result leaves focus where it is.
            row = actResultTabelleDb.getFirstZeile
            If row Is Nothing Then
                Return
            End If
            row.focus("")
        Catch ex As Exception
            showError(ex)
        End Try

    End Sub
    Private Sub btnSuchkriterienLöschen_Click() Handles btnSuchkriterienLöschen.Click
        Try
            If actSelektionTextElemente Is Nothing Then
                Return
            End If
            ' Only the input values are cleared. Query conditions and saved criteria change only
            ' at the next search.
            For Each elem As ClassTextelement In actSelektionTextElemente
                elem.setValueX(Nothing)
            Next
        Catch ex As Exception
            showError(ex)
        End Try

    End Sub
    Private Sub optionStandard_Checked(sender As Object, e As RoutedEventArgs) Handles optionStandard.Checked

        Try
            ' Checked can fire before the window has loaded. Loaded then builds the form for
            ' whichever mode is set.
            If Not IsLoaded Then
                Return
            End If
            ' True forces a rebuild even though the definition is unchanged, so the form matches
            ' the new mode.
            updateKriterien(actDefinition, True)

        Catch ex As Exception
            showError(ex)
        End Try
    End Sub
    Private Sub optionVolltext_Checked(sender As Object, e As RoutedEventArgs) Handles optionVolltext.Checked

        Try
            If Not IsLoaded Then
                Return
            End If
            ' Same as the standard-mode handler: a mode switch rebuilds the form for the current
            ' definition.
            updateKriterien(actDefinition, True)

        Catch ex As Exception
            showError(ex)
        End Try
    End Sub
End Class
