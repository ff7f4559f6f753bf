' Creates and wires the WPF controls used on forms, and finds the application objects behind any
' element in the visual tree. Factory functions build table and labelled input-field controls from
' the current style set, and the input fields are appended to a StackPanel. The combo-box
' initialisers bind a ComboBox to "info" for display and "wert" for the value, then fill it from
' loaded records, a given list or a named selection list. The lookup helpers walk up the parent
' chain from an element to the enclosing text element, table cell or record control. Each routine
' passes exceptions to ModulMeldung.showError, so callers receive Nothing, False or a partly
' configured control instead of an exception.
Option Compare Text

Imports System.Windows.Controls
Imports elteTra
Imports dalteVio
Imports System.Windows
Imports System.Windows.Media

Public Module ModulControl

    '############################################################################################################################
    '### Instanciate

    Public Function newTabelle(applikationUI As ClassApplikationUI,
                      abfrage As ClassAbfrage,
                      Optional dummy As Boolean = False,
                      Optional schreibschutz As Boolean = False,
                      Optional zeileÖffenbar As Boolean = False,
                      Optional dummy2 As Boolean = False,
                      Optional showContextMenu As Boolean = True,
                      Optional showMarke As Boolean = False,
                      Optional defaultMarke As Boolean = False,
                      Optional nurKurzinfos As Boolean = False) As ClassTabelleDb
        ' Stays Nothing when the query has no object definition or the constructor throws, so
        ' callers must check the result.
        newTabelle = Nothing
        Try
            Dim def As ClassObjektDefinition = getAbfrageDef(applikationUI.actApplikation, abfrage)
            If def Is Nothing Then Exit Function
            ' A missing change right forces read-only mode whatever the caller passed for
            ' schreibschutz, while a caller's True is never lifted.
            If applikationUI.actApplikation.getRechtÄndern(def) = False Then
                schreibschutz = True
            End If
            newTabelle = New ClassTabelleDb(applikationUI, abfrage, schreibschutz, zeileÖffenbar, 0, False, showMarke, False, showContextMenu, defaultMarke, True, nurKurzinfos)
        Catch ex As Exception
            ModulMeldung.showError(ex)
        End Try
    End Function

    Public Function newDatenfeld(pan As StackPanel,
                                 applikationUI As ClassApplikationUI,
                                 bezeichnung As String,
                                 daten As Object,
                                 Optional dxBezeichnung As Double = 0,
                                 Optional datentyp As ModulDatentypen.dbFeldTyp = ModulDatentypen.dbFeldTyp.typText,
                                 Optional IDBefehl As ModulObjTypConst.typBefehl = ModulObjTypConst.typBefehl.befehlKeiner,
                                 Optional bildIndex As String = "",
                                 Optional schreibschutz As Boolean = True,
                                 Optional verschlüsselt As Boolean = False,
                                 Optional infoText As String = "",
                                 Optional minWert As Object = Nothing,
                                 Optional maxWert As Object = Nothing,
                                 Optional datenHervorgehoben As Boolean = True,
                                 Optional auswahlliste As ClassListeSource = Nothing) As ClassEingabeFeld
        newDatenfeld = Nothing
        Try
            ' The value text uses the data-field style and the label uses the field-label style,
            ' both taken from the application's current style set.
            Dim styleDaten As ClassTextStyle = applikationUI.actStyleset.getTextStylex(ClassStyleSet.typTextStyles.styleDatenfeld)
            Dim styleBezeichnung As ClassTextStyle = applikationUI.actStyleset.getTextStylex(ClassStyleSet.typTextStyles.styleFeldBezeichnung)

            Dim datenFormatierung As New ClassTextelementFormatierung(applikationUI, styleDaten, datentyp)
            datenFormatierung.actSchreibschutz = schreibschutz
            datenFormatierung.actVerschlüsselt = verschlüsselt
            datenFormatierung.actMinWert = minWert
            datenFormatierung.actMaxWert = maxWert
            ' With the default befehlKeiner the field still receives whatever getBefehl returns
            ' for that ID.
            datenFormatierung.actBefehl = ModulBefehl.getBefehl(applikationUI.actApplikation, IDBefehl)
            ' A selection list is attached only when one is given, so without one the field has no
            ' auswahlliste definition.
            If auswahlliste IsNot Nothing Then
                datenFormatierung.actAuswahllisteDef = New ClassAuswahllisteDef(auswahlliste)
            End If
            newDatenfeld = New ClassEingabeFeld(applikationUI, bezeichnung, styleBezeichnung, Colors.Transparent, Colors.Black, datenFormatierung, daten, False, dxBezeichnung, Nothing, infoText)
            ' The one-unit top margin leaves a small gap between fields stacked in the same panel.
            newDatenfeld.Margin = New Thickness(0, 1, 0, 0)
            If datenHervorgehoben Then
                newDatenfeld.actTextelement.FontWeight = FontWeights.Bold
            End If
            ' Adding to the panel is the last step, so a failure earlier leaves the panel
            ' unchanged and returns Nothing.
            pan.Children.Add(newDatenfeld)
        Catch ex As Exception
            ModulMeldung.showError(ex)
        End Try
    End Function

    Public Function newDatenfeld(pan As StackPanel,
                                 applikationUI As ClassApplikationUI,
                                 datenFormatierung As ClassTextelementFormatierung,
                                 daten As Object,
                                 Optional dxBezeichnung As Double = 0,
                                 Optional datenHervorgehoben As Boolean = True) As ClassEingabeFeld
        ' This overload takes a prepared formatting, reads the label text from its actBezeichnung,
        ' and passes no info text.
        newDatenfeld = Nothing
        Try
            Dim styleBezeichnung As ClassTextStyle = applikationUI.actStyleset.getTextStylex(ClassStyleSet.typTextStyles.styleFeldBezeichnung)
            newDatenfeld = New ClassEingabeFeld(applikationUI, datenFormatierung.actBezeichnung, styleBezeichnung, Colors.Transparent, Colors.Black, datenFormatierung, daten, False, dxBezeichnung, Nothing, "")
            newDatenfeld.Margin = New Thickness(0, 1, 0, 0)
            If datenHervorgehoben Then
                newDatenfeld.actTextelement.FontWeight = FontWeights.Bold
            End If
            pan.Children.Add(newDatenfeld)
        Catch ex As Exception
            ModulMeldung.showError(ex)
        End Try
    End Function

    '############################################################################################################################
    '### Combobox Init

    Public Sub initComboBox(ByVal applikation As ClassApplikation,
                            ByVal def As ClassObjektDefinition,
                            ByVal box As ComboBox,
                            inclLeerEintrag As Boolean,
                            selektion As String,
                            selectLeerEintrag As Boolean)
        Dim liste As New dalteVio.ClassListeSource(True)
        Dim leerEintrag As dalteVio.ClassListeEintrag
        Dim records As ClassDbRecordList
        Dim anzahl As Integer = 0
        Dim id As String
        Dim kurzinfo As String
        Try
            ' Only active records matching selektion are loaded, and a Nothing result leaves the
            ' box untouched.
            records = applikation.loadKurzinfos(def, selektion, 0, ModulObjTypConst.deleteAuswahl.nurAktive)
            If records Is Nothing Then Exit Sub
            For Each record As ClassDbRecord In records
                id = nzStr(record.getValue("system_ID", True))
                kurzinfo = nzStr(record.getValue("kurzinfo", True))
                ' Each record becomes one entry, with the kurzinfo as display text and the
                ' system_ID as value.
                leerEintrag = New ClassListeEintrag(kurzinfo, id, False)
                liste.addEintrag(leerEintrag, False)
                anzahl = anzahl + 1
            Next
            ' The empty entry goes at the end of the list, and it is also added when no records
            ' came back, so the box is never bound to an empty list.
            If inclLeerEintrag Or anzahl = 0 Then
                leerEintrag = New ClassListeEintrag("", "", False)
                liste.addEintrag(leerEintrag, False)
            End If
            ' These paths must name the entry members that hold the text and the ID, otherwise the
            ' box shows wrong text and SelectedValue no longer matches the IDs.
            box.DisplayMemberPath = "info"
            box.SelectedValuePath = "wert"
            box.ItemsSource = liste
            ' For example, with zero records and inclLeerEintrag False the list holds only the
            ' empty entry and it is selected. In every other case the selection is left as it was.
            If (selectLeerEintrag And inclLeerEintrag) Or anzahl = 0 Then
                box.SelectedValue = ""
            End If
        Catch ex As Exception
            ModulMeldung.showError(ex)
        End Try
    End Sub

    Public Function initCombo(applikation As ClassApplikation,
                              ctl As ComboBox,
                              Optional listSource As ClassListeSource = Nothing,
                              Optional IDAuswahlliste As String = "",
                              Optional isEditable As Boolean = False) As Boolean
        ' Returns True only after ItemsSource is set, and False when a named selection list cannot
        ' be found or an exception occurs.
        Dim auswahlllisteDef As ClassAuswahlliste = Nothing
        initCombo = False
        Try
            ctl.DisplayMemberPath = "info"
            ctl.SelectedValuePath = "wert"
            ctl.IsEditable = isEditable
            ' A supplied listSource wins over IDAuswahlliste. If neither is given, ItemsSource
            ' becomes Nothing and the result is still True.
            If listSource Is Nothing And IDAuswahlliste <> "" Then
                auswahlllisteDef = applikation.getAuswahlliste(IDAuswahlliste)
                ' An unknown ID exits after the display paths and IsEditable have already been
                ' changed, so the control is only partly set up.
                If auswahlllisteDef Is Nothing Then Exit Function
                listSource = ModulAuswahllisteDef.getListeSourceEx(auswahlllisteDef)
            End If
            ctl.ItemsSource = listSource
            initCombo = True
        Catch ex As Exception
            ModulMeldung.showError(ex)
        End Try
    End Function

    Public Function createPlatzhalterAuswahl(liste As ClassListeSource, zeile As ClassObjektRecord) As ClassListeSource
        createPlatzhalterAuswahl = Nothing
        Try
            ' Coded lists and calls without a row give Nothing, so callers must keep the original
            ' list in those cases.
            If liste.actKodiert Then Exit Function
            If zeile Is Nothing Then Exit Function
            Dim ersetzen As ClassPlatzhalterErsetzen
            Dim eintrag As ClassListeEintrag
            Dim text As String
            createPlatzhalterAuswahl = New ClassListeSource(False)
            ersetzen = New ClassPlatzhalterErsetzen(zeile.actApplikation)
            For Each eintrag In liste
                text = eintrag.info
                ' Placeholders in each entry's text are resolved against the row's values, and the
                ' resolved text serves as both display text and value in the new list.
                ersetzen.platzhalterErsetzenText(text, text, zeile, Nothing)
                eintrag = New ClassListeEintrag(text, text)
                createPlatzhalterAuswahl.addEintrag(eintrag)
            Next
        Catch ex As Exception
            ModulMeldung.showError(ex)
        End Try

    End Function

    '############################################################################################################################
    '### Steuerinformationen holen

    Public Function getTextelement(ctl As FrameworkElement) As ClassTextelement
        ' The element itself is tested before its parents, so a text element passed in returns
        ' itself. The result is Nothing when the parent chain ends without a match.
        getTextelement = Nothing
        Try
            Do While ctl IsNot Nothing
                If isAbleitung(ctl.GetType, GetType(ClassTextelement)) Then
                    Return ctl
                Else
                    ctl = getCtlParent(ctl)
                End If
            Loop
        Catch ex As Exception
            ModulMeldung.showError(ex)
        End Try
    End Function

    Public Function getZelle(ctl As FrameworkElement) As ClassTabellenZelle
        ' Same upward walk as getTextelement, but it stops at the first table cell.
        getZelle = Nothing
        Try
            Do While ctl IsNot Nothing
                If isAbleitung(ctl.GetType, GetType(ClassTabellenZelle)) Then
                    Return ctl
                Else
                    ctl = getCtlParent(ctl)
                End If
            Loop
        Catch ex As Exception
            ModulMeldung.showError(ex)
        End Try
    End Function

    Public Function getRecordControl(ctl As FrameworkElement) As ClassRecordControl
        ' Same upward walk, stopping at the nearest record control, which getRecord relies on.
        getRecordControl = Nothing
        Try
            Do While ctl IsNot Nothing
                If isAbleitung(ctl.GetType, GetType(ClassRecordControl)) Then
                    Return ctl
                Else
                    ctl = getCtlParent(ctl)
                End If
            Loop
        Catch ex As Exception
            ModulMeldung.showError(ex)
        End Try
    End Function

    Public Function getRecord(ctl As FrameworkElement) As ClassObjektRecord
        ' Returns the record of the nearest enclosing record control, or Nothing when there is
        ' none.
        getRecord = Nothing
        Try
            Dim rc As ClassRecordControl = getRecordControl(ctl)

            If rc Is Nothing Then Exit Function
            getRecord = rc.actRecord
        Catch ex As Exception
            ModulMeldung.showError(ex)
        End Try
    End Function

    Public Sub setMarkierung(ByVal tb As TextBox, ByVal fokusDurchMaus As Boolean)
        Try
            Dim selectAll As Boolean
            ' Read-only boxes always get their whole text selected. Editable boxes follow the
            ' System/SelectAll option, which defaults to False.
            If tb.IsReadOnly = True Then
                selectAll = True
            Else
                selectAll = actOptionsAllgemein.getOption("System", "SelectAll", ModulDatentypen.dbFeldTyp.typJaNein, False)
            End If
            ' Without select-all, keyboard focus puts the caret at the end of the text. Mouse
            ' focus keeps the caret where the click placed it.
            If selectAll = True Then
                tb.SelectAll()
            ElseIf fokusDurchMaus = False Then
                tb.SelectionStart = tb.Text.Length
                tb.SelectionLength = 0
            End If
        Catch ex As Exception
            ModulMeldung.showError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns True only when the user may open the definition without a user selection, and the
    ''' same holds recursively for every derivation returned by getAbleitungen.
    ''' </summary>
    Public Function checkAlleFelderAnzeigen(applikation As ClassApplikation, def As ClassObjektDefinition) As Boolean
        checkAlleFelderAnzeigen = False
        Try
            Dim defRecht As ClassRechtInclSel = applikation.actDatenordnerBenutzer.getDefRecht(def)
            If defRecht.actRecht.getRechtÖffnen = False OrElse defRecht.hatUserSelektion = True Then Exit Function
            Dim ctlOB As Collection = def.getAbleitungen
            If ctlOB IsNot Nothing Then
                Dim defAbl As ClassObjektDefinition
                For Each defAbl In ctlOB
                    ' The first derivation that fails ends the whole check with False. An
                    ' exception also leaves the result False.
                    If checkAlleFelderAnzeigen(applikation, defAbl) = False Then Exit Function
                Next
            End If
            Return True
        Catch ex As Exception
            ModulMeldung.showError(ex)
        End Try
    End Function


End Module
