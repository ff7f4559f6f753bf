' Provides a WPF combo box for picking an object instance as the value of a text element, built on
' aBObjektComboBox. The constructor takes read-only state, context menu and tooltip from the
' element's formatting, sets up the pick list through initAuswahl and then loads the stored value
' through showDaten. initAuswahl runs again before the popup opens and whenever the text box gains
' focus, so the object type and filter follow the current record. A user pick passes through
' previewSelectionChanged, which asks the element to begin editing, and then selectionChanged,
' which marks the change and writes the instance ID back at once through save. While showDaten
' loads a value, actIgnoreChanged keeps both handlers from reacting.
Option Compare Text

Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports elteTra
Imports elteTra.ModulDialoge
Imports elteTra.ModulObjekt
Imports elteTra.ModulDatentypenSystem
Imports elteTra.ModulSystem
Imports elteTra.ModulDatentypen
Imports elteTra.ModulObjTypConst
Imports elteTra.ModulMeldung
Imports dalteVio
Imports dalteVio.ModulObjektRecordset
Imports dalteVio.ModulSystemTools

Public Class ClassObjektComboBox
    Inherits aBObjektComboBox

    ''' <summary>
    ''' Text element this box edits; it supplies formatting and the bound record, and it receives
    ''' the saved instance ID.
    ''' </summary>
    Public actTextelement As ClassTextelement
    ''' <summary>
    ''' Set by a user pick or by setObjekt and cleared by save or showDaten; save writes only while
    ''' this is true.
    ''' </summary>
    Public actChanged As Boolean
    ''' <summary>
    ''' True only around the setValueX call in showDaten, so selection events raised by loading
    ''' neither start an edit nor mark a change.
    ''' </summary>
    Private actIgnoreChanged As Boolean = False

    Public Sub New(ByVal textelement As ClassTextelement)
        MyBase.New()

        Try
            actTextelement = textelement

            Me.BorderThickness = New Thickness(0)
            Me.BorderBrush = Brushes.Transparent

            With textelement.actFormatierung
                Dim styleTitelSelected As ClassTextStyle = .actApplikationUI.actStyleset.getTextStylex(ClassStyleSet.typTextStyles.styleSelectedAktiv)
                schreibschutz = .actSchreibschutz
                ' Runs before showDaten, so the list definition is in place when the stored value
                ' is loaded.
                initAuswahl()
                If Not .actMenu Is Nothing Then actTextBox.ContextMenu = .actMenu
                If .actTooltip <> "" Then Me.ToolTip = .actTooltip

                ModulTextElement.setTextboxZoom(actTextBox)
                showDaten()
            End With
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    ''' <summary>
    ''' A fixed actIDObjekt takes precedence; otherwise the object ID is read from the record field
    ''' named by actObjektFeld. If neither yields an ID, init receives Nothing as definition and an
    ''' empty selection.
    ''' </summary>
    Private Sub initAuswahl()
        Try
            Dim objDef As ClassObjektDefinition = Nothing
            Dim selektion As String = ""
            Dim IDObjekt As String = ""
            With actTextelement.actFormatierung
                If .actAuswahllisteDef.actIDObjekt <> "" Then
                    IDObjekt = .actAuswahllisteDef.actIDObjekt
                ElseIf .actAuswahllisteDef.actObjektFeld <> "" AndAlso Not actTextelement.actRecord Is Nothing Then
                    IDObjekt = nzStr(actTextelement.actRecord.getValue(.actAuswahllisteDef.actObjektFeld))
                End If
                If IDObjekt <> "" Then
                    objDef = .actApplikationUI.actApplikation.getObjektDefinition(IDObjekt, True)
                    ' Placeholders in the filter are resolved against the current record, so the
                    ' filter reflects record values at the moment of the call.
                    selektion = checkSelektionPlatzhalter(.actApplikationUI.actApplikation, actTextelement.actRecord, .actAuswahllisteDef.actSelektion, .actAuswahllisteDef.actPlatzhalterDef, objDef)
                End If
                init(.actApplikationUI, objDef, selektion, "", "", False, .actSuchfeld, .actAuswahllisteDef.actWertGebundenAn)
            End With
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    Public Sub showDaten()
        Try
            actIgnoreChanged = True
            ' The stored value and its display text from the element are passed together, so no
            ' lookup is needed to show the text.
            MyBase.setValueX(nzStr(actTextelement.getValueX()), actTextelement.getText(False))
            actIgnoreChanged = False
            actChanged = False
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    ''' <summary>
    ''' Always returns True; failures are only reported through showError.
    ''' </summary>
    Public Function save() As Boolean
        save = True

        Try
            If actChanged Then
                ' actIDInstanz is the base class's currently selected instance.
                actTextelement.doSetValue(actIDInstanz)
                actChanged = False
            End If
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Function

    Private Sub ClassComboBoxObj_beforeOpen() Handles Me.beforeOpen
        Try
            initAuswahl()
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    ''' <summary>
    ''' With Ctrl held and the objektNeuEinfügen option on, a new record is created in a form
    ''' instead of searching; otherwise a befehlSparteAuswählen command replaces the search with a
    ''' dialog. Setting abbruch cancels the base search.
    ''' </summary>
    Private Sub ClassComboBoxObj_beforeSuche(ByRef abbruch As Boolean) Handles Me.beforeSuche
        Try
            If (Keyboard.Modifiers And ModifierKeys.Control) = ModifierKeys.Control And CBool(actOptionsAllgemein.getOption("System", "objektNeuEinfügen", dbFeldTyp.typJaNein, False)) = True Then
                abbruch = True

                Dim objDef As ClassObjektDefinition
                ' A group definition needs a concrete object type chosen by the user; cancelling
                ' that choice returns Nothing and ends here.
                If actDef.actIsGroup = True Then
                    objDef = objektAuswahl(actApplikationUI, "Objekt auswählen ...", actDef, True, Nothing, True, True, False, False, "", False, False, Nothing)
                Else
                    objDef = actDef
                End If
                If objDef Is Nothing Then Exit Sub

                Dim objRecord As ClassObjektRecord = newObjektRecord(actApplikationUI.actApplikation, objDef, "", deleteAuswahl.nurAktive, "*", True, True)
                ' The address field value is copied into the new record only when both definitions
                ' name an address field.
                If Not actTextelement.actRecord Is Nothing AndAlso objDef.actAdressFeld <> "" AndAlso actTextelement.actRecord.actDefinition.actAdressFeld <> "" Then
                    objRecord.setValue(objDef.actAdressFeld, actTextelement.actRecord.getValue(actTextelement.actRecord.actDefinition.actAdressFeld), True)
                End If
                Dim formListe As New ClassFormularListe(actApplikationUI, objRecord, Nothing, False, Nothing, True, 0, 0, False, 0, False, False)
                Dim form As New FormularControl("NeuerDatensatz", actApplikationUI, "ComboboxNeuenDatensatzEinfügen", formListe, objDef.actBildIndex, False, "Neuen Datensatz einfügen ...", True, "")
                openForm(form, Window.GetWindow(Me), True)

                ' isNew is False after the form closes only if the record was saved; a cancelled
                ' form leaves the box unchanged.
                If objRecord.isNew = False Then
                    'Neuer Datensatz gespeichert -> anzeigen:
                    setValueX(objRecord)
                End If
            Else
                If Me.actTextelement.actFormatierung.actBefehl Is Nothing Then Exit Sub

                Select Case Me.actTextelement.actFormatierung.actBefehl.actID
                    Case typBefehl.befehlSparteAuswählen
                        abbruch = True
                        Dim sparteID As String = ""
                        Dim sparteName As String = ""
                        If ModulSpartenAuswahl.brimeVexSpartenAuswahl(Window.GetWindow(Me), Me.actTextelement.actFormatierung.actApplikationUI, "Sparte auswählen", False, sparteID, sparteName) = False Then Exit Sub
                        ' The dialog's result goes through setObjekt, which marks the change
                        ' without saving it.
                        Me.setObjekt(sparteID)
                End Select
            End If
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    Private Sub ClassComboBoxObj_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs) Handles Me.MouseMove
        Try
            ' Swaps the search button icon to show that a click with Ctrl held will insert a new
            ' record; it checks the same option and modifier as beforeSuche and does nothing when
            ' read-only.
            If schreibschutz = True Then Exit Sub
            If CBool(actOptionsAllgemein.getOption("System", "objektNeuEinfügen", dbFeldTyp.typJaNein, False)) = False Then Exit Sub

            If (Keyboard.Modifiers And ModifierKeys.Control) = ModifierKeys.Control Then
                actBtnSuchenNeuEinfügen.imageSource = "data_add.ico"
            Else
                actBtnSuchenNeuEinfügen.imageSource = "find.ico"
            End If
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    Private Sub ClassComboBoxObj_previewSelectionChanged(ByRef abbruch As Boolean, ByVal newIDInstanz As String) Handles Me.previewSelectionChanged
        Try
            If actIgnoreChanged Then Exit Sub
            ' If the element refuses to start editing, the pending selection is cancelled.
            abbruch = (actTextelement.beginEdit() = False)
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    Private Sub ClassComboBoxObj_selectionChanged() Handles Me.selectionChanged
        Try
            If actIgnoreChanged Then Exit Sub
            actChanged = True
            ' Each user pick is written to the element immediately.
            save()
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    Private Sub setObjekt(ByVal IDInstanz As String)
        Try
            ' Nothing is set when editing cannot begin; the value is set with empty display text.
            If actTextelement.beginEdit() = False Then Exit Sub
            setValueX(IDInstanz, "")
            actChanged = True
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    Private Sub actTextBox_PreviewMouseLeftButtonDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles actTextBox.PreviewMouseLeftButtonDown
        Try
            ' The first click only focuses the text box and is swallowed, so GotFocus can select
            ' all the text without the click moving the caret.
            If actTextBox.IsFocused = True Then Exit Sub
            e.Handled = True
            actTextBox.Focus()
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    Private Sub actTextBox_GotFocus(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles actTextBox.GotFocus
        Try
            ' Refreshes the list definition from the current record before the user types.
            initAuswahl()
            actTextBox.SelectAll()
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    Private Sub ClassComboBoxObj_SizeChanged(ByVal sender As Object, ByVal e As System.Windows.SizeChangedEventArgs) Handles Me.SizeChanged
        Try
            ' Both buttons are square and one unit smaller than the element; before layout the
            ' height is 0, so the style set height is used. A height of 22 gives 21 by 21 buttons.
            Dim gr As Double = actTextelement.ActualHeight
            If gr = 0 Then gr = actTextelement.actFormatierung.actApplikationUI.actStyleset.actHöhe
            gr -= 1
            actBtnPopup.Width = gr
            actBtnPopup.Height = gr
            actBtnSuchenNeuEinfügen.Width = gr
            actBtnSuchenNeuEinfügen.Height = gr
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub


    Private Sub ClassObjektComboBox_userKurzinfo(ByVal IDInstanz As String, ByRef kurzinfo As String) Handles Me.userKurzinfo
        Try
            ' Only for property objects is the short info replaced by the formatted text of the
            ' instance ID; under Option Compare Text this ID check ignores case.
            If Me.actDef.actIDObjekt <> ModulObjTypConst.IDObjektEigenschaften Then Exit Sub
            kurzinfo = actTextelement.actFormatierung.dataToText(IDInstanz, False)
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

End Class
