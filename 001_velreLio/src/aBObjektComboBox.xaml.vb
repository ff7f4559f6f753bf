' A WPF user control that lets the user pick one database object instance through a text box with
' autocompletion, a dropdown list and a search dialog. It keeps two values: the committed ID and
' short text (actIDInstanz, actKurzinfo) and a tentative pair (actTempIDInstanz, actTempKurzinfo)
' that follows the user's typing. Typing, Backspace and the dropdown change the tentative pair.
' Enter, choosing a list row and losing focus commit a value through setValueX, which raises
' previewSelectionChanged (cancellable) and then selectionChanged. The dropdown opens in two
' steps: loadAuswahlliste builds the query and table, and the table's dataLoaded event calls
' showPopup. Option Compare Text makes the = and <> string comparisons in this file
' case-insensitive, including ID comparisons.
Option Compare Text

Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.Effects
Imports velreLio.ModulControl
Imports elteTra
Imports elteTra.ModulDialoge
Imports elteTra.ModulMeldung
Imports elteTra.ModulObjTypConst
Imports elteTra.ModulSql
Imports elteTra.ModulDatentypenSystem
Imports dalteVio
Imports dalteVio.ClassAbfrage
Imports dalteVio.ClassApplikation
Imports dalteVio.ClassBedingungen
Imports dalteVio.ClassObjektRecord
Imports dalteVio.ClassSelektion
Imports dalteVio.ModulControl
Imports dalteVio.ModulWindow

<System.ComponentModel.DefaultEvent("selectionChanged")> _
Partial Public Class aBObjektComboBox
    Inherits UserControl


    Public Event beforeOpen()
    ''' <summary>
    ''' Raised before a committed or tentative value changes; a handler that sets abbruch to True
    ''' cancels the change and the calling setter returns False.
    ''' </summary>
    Public Event previewSelectionChanged(ByRef abbruch As Boolean, newIDInstanz As String)
    Public Event selectionChanged()
    Public Event afterClose()
    ''' <summary>
    ''' Raised when the search button is clicked; setting abbruch to True stops the search dialog
    ''' from opening.
    ''' </summary>
    Public Event beforeSuche(ByRef abbruch As Boolean)
    ''' <summary>
    ''' Lets a handler supply the display text for an ID; a non-empty kurzinfo replaces the database
    ''' lookup in kurzinfoBestimmen.
    ''' </summary>
    Public Event userKurzinfo(IDInstanz As String, ByRef kurzinfo As String)

    ''' <summary>
    ''' Non-Nothing exactly while the dropdown is open; isDropDownOpen and the dataLoaded guard
    ''' depend on this, so closePopUp must reset it.
    ''' </summary>
    Public WithEvents actPopUp As FormularPopup = Nothing
    ''' <summary>
    ''' WithEvents, so the dataLoaded and openTabellenZeile handlers below run for whichever table
    ''' loadAuswahlliste creates; closePopUp frees it and sets it back to Nothing.
    ''' </summary>
    Private WithEvents actAuswahlListe As ClassTabelleDb = Nothing

    Protected actApplikationUI As ClassApplikationUI
    Public actDef As ClassObjektDefinition = Nothing
    Private actSelektion As String
    Private actSortierung As String
    Private actSuchFeld As String
    Private actWertGebundenAn As String
    ''' <summary>
    ''' The committed value, changed only in doSetValueX; handleLost falls back to it when the text
    ''' is a wildcard search.
    ''' </summary>
    Public actIDInstanz As String = ""
    Private actKurzinfo As String = ""
    Private actRecord As ClassObjektRecord = Nothing
    ''' <summary>
    ''' Set to True around every text change made by code, so actTextBox_TextChanged does not treat
    ''' that change as typing and start another lookup.
    ''' </summary>
    Private actIgnoreTextChanged As Boolean = False

    ''' <summary>
    ''' The tentative value shown while typing. doSetValueX sets it together with the committed
    ''' pair, setTempValue sets it alone, and Enter or losing focus commit it.
    ''' </summary>
    Public actTempIDInstanz As String = ""
    Public actTempKurzinfo As String = ""

    Private actButtonsImmerAnzeigen As Boolean
    Private actConverterParameter As Double

    ''' <summary>
    ''' Turning this off while the mouse is over the control leaves the buttons visible; the next
    ''' MouseLeave hides them.
    ''' </summary>
    Public Property buttonsImmerAnzeigen As Boolean
        Get
            Return actButtonsImmerAnzeigen
        End Get
        Set(value As Boolean)
            actButtonsImmerAnzeigen = value

            If value Then
                actBtnPopup.Visibility = Visibility.Visible
                actBtnSuchenNeuEinfügen.Visibility = Visibility.Visible
            ElseIf Not IsMouseOver Then
                actBtnPopup.Visibility = Visibility.Collapsed
                actBtnSuchenNeuEinfügen.Visibility = Visibility.Collapsed
            End If
        End Set
    End Property

    Public Property converterParameter As Double
        Get
            Return actConverterParameter
        End Get
        Set(value As Double)
            actConverterParameter = value
        End Set
    End Property

    ''' <summary>
    ''' A read-only control also ignores mouse enter and leave, so its buttons keep whatever
    ''' visibility they had.
    ''' </summary>
    Public Property schreibschutz As Boolean
        Get
            Return actTextBox.IsReadOnly
        End Get
        Set(value As Boolean)
            actTextBox.IsReadOnly = value
            ' Both the dropdown toggle and the search button are disabled here, so they cannot be
            ' used in read-only mode even when the buttons are always shown.
            actBtnPopup.IsEnabled = Not value
            actBtnSuchenNeuEinfügen.IsEnabled = Not value
        End Set
    End Property

    Public ReadOnly Property text As String
        Get
            Return actTextBox.Text
        End Get
    End Property

    Public ReadOnly Property textBox As TextBox
        Get
            Return actTextBox
        End Get
    End Property

    ''' <summary>
    ''' An empty setting reads as "system_ID". loadAuswahlliste checks the raw field instead, so its
    ''' extra condition is added only when a column was set explicitly.
    ''' </summary>
    Public Property wertGebundenAn As String
        Get
            Dim erg As String
            If actWertGebundenAn = "" Then
                erg = "system_ID"
            Else
                erg = actWertGebundenAn
            End If
            Return erg
        End Get
        Set(value As String)
            actWertGebundenAn = value
        End Set
    End Property

    Public Sub New()

        Try
            ' This call is required by the designer.
            InitializeComponent()

            ' Add any initialization after the InitializeComponent() call.
            setTextboxZoom(actTextBox)

        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The steps run in this order because initWert uses the selection, sorting and bound column
    ''' set just before it. Only the first call stores the application object; later calls keep it.
    ''' An empty sortierung falls back to the definition's sorting when a definition is given.
    ''' </summary>
    Public Sub init(applikationUI As ClassApplikationUI, def As ClassObjektDefinition, Optional selektion As String = "", Optional sortierung As String = "", Optional IDInstanz As String = "", Optional selektFirst As Boolean = False, Optional suchFeld As String = "", Optional abwWertGebundenAn As String = "")

        Try
            If actApplikationUI Is Nothing Then
                actApplikationUI = applikationUI
            End If

            actSuchFeld = suchFeld

            actDef = def
            ' Passing an empty abwWertGebundenAn resets the bound column to the "system_ID"
            ' default.
            wertGebundenAn = abwWertGebundenAn

            updateSelektion(selektion)

            If sortierung = "" And Not def Is Nothing Then
                actSortierung = def.actSortierung
            Else
                actSortierung = sortierung
            End If

            initWert(IDInstanz, selektFirst)

        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    Public Sub setSuchfeld(suchfeld As String)
        Try
            actSuchFeld = suchfeld
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    Public Sub updateSelektion(selektion As String)
        Try
            actSelektion = selektion
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' With an empty ID and selektFirst, the first active record in the current sort order supplies
    ''' the ID. If none is found, setValueX("") still runs and clears the value. With an empty ID
    ''' and no selektFirst, nothing changes.
    ''' </summary>
    Public Sub initWert(IDInstanz As String, selektFirst As Boolean)
        Dim erg As Object = Nothing
        Try

            If IDInstanz = "" And selektFirst Then
                If actApplikationUI.actApplikation.dlookupSel(actDef, wertGebundenAn, actSelektion, erg, Nothing, actSortierung, ModulObjTypConst.deleteAuswahl.nurAktive) Then
                    IDInstanz = nzStr(erg)
                End If
            End If

            If IDInstanz <> "" Or selektFirst Then
                setValueX(IDInstanz)
            End If

        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Reports whether any active record matches the current selection, ignoring anything typed.
    ''' </summary>
    Public Function einträgeVorhanden() As Boolean
        Dim erg As Boolean = False
        Try
            erg = actApplikationUI.actApplikation.datenVorhanden(actDef, actSelektion, deleteAuswahl.nurAktive)
        Catch ex As Exception
            showError(ex)
        End Try
        Return erg
    End Function

    ''' <summary>
    ''' Reuses the cached record while its bound column still equals the committed ID. Otherwise it
    ''' loads the record through the selection ANDed with an equality test on that column. An empty
    ''' ID returns Nothing.
    ''' </summary>
    Public Function getRecord() As ClassObjektRecord
        Dim erg As ClassObjektRecord = Nothing
        Try
            If Not actRecord Is Nothing AndAlso nzStr(actRecord.getValue(wertGebundenAn)) = actIDInstanz Then
                erg = actRecord
            ElseIf actIDInstanz = "" Then
                actRecord = Nothing
            Else
                ' Single quotes are doubled for the SQL literal, so an ID O'Neil becomes
                ' 'O''Neil'.
                actApplikationUI.actApplikation.loadRecordSel(actRecord, actDef, "*", appendBedingung(actSelektion, wertGebundenAn & "='" & actIDInstanz.Replace("'", "''") & "'", "AND"), "", False, deleteAuswahl.nurAktive, False, "")
            End If
            erg = actRecord
        Catch ex As Exception
            showError(ex)
        End Try
        Return erg
    End Function

    ''' <summary>
    ''' When no text is given for a non-empty ID, the text is looked up first. The record is passed
    ''' as Nothing, so a later getRecord loads it on demand.
    ''' </summary>
    Public Function setValueX(IDInstanz As String, Optional kurzinfo As String = "") As Boolean
        Dim erg As Boolean = True
        Try

            If kurzinfo = "" And IDInstanz <> "" Then
                kurzinfo = kurzinfoBestimmen(IDInstanz)
            End If

            erg = doSetValueX(IDInstanz, kurzinfo, Nothing)


        Catch ex As Exception
            showError(ex)
        End Try
        Return erg
    End Function

    ''' <summary>
    ''' Nothing clears the value. Otherwise the ID is read from the bound column and the text comes
    ''' from getKurzinfo, and the record is cached for getRecord.
    ''' </summary>
    Public Function setValueX(record As ClassObjektRecord) As Boolean
        Dim erg As Boolean = True

        Try
            Dim IDInstanz As String
            Dim kurzinfo As String

            If record Is Nothing Then
                IDInstanz = ""
                kurzinfo = ""
            Else
                IDInstanz = nzStr(record.getValue(wertGebundenAn))
                kurzinfo = getKurzinfo(record)
            End If
            erg = doSetValueX(IDInstanz, kurzinfo, record)

        Catch ex As Exception
            showError(ex)
        End Try
        Return erg
    End Function

    ''' <summary>
    ''' With an explicit search field, that field's text is shown; otherwise the record's own short
    ''' info is used, so list, autocompletion and display text stay consistent.
    ''' </summary>
    Public Function getKurzinfo(record As ClassObjektRecord) As String
        Dim erg As String = ""
        Try
            If actSuchFeld = "" Then
                erg = record.getKurzinfo()
            Else
                erg = record.getText(actSuchFeld, False)
            End If
        Catch ex As Exception
            showError(ex)
        End Try
        Return erg
    End Function

    ''' <summary>
    ''' Shared commit path for both setValueX overloads. The new value goes into both the committed
    ''' and the tentative pair, the text is rewritten without triggering autocompletion, and
    ''' selectionChanged is raised only after all of this.
    ''' </summary>
    Private Function doSetValueX(IDInstanz As String, kurzinfo As String, record As ClassObjektRecord) As Boolean
        Dim abbruch As Boolean = False
        Dim erg As Boolean = False
        Try
            ' An unchanged ID only resynchronizes the text, for example after the user typed
            ' something else, and returns True without raising any event.
            If actIDInstanz = IDInstanz Then
                If actTextBox.Text <> kurzinfo Then
                    actIgnoreTextChanged = True
                    actTextBox.Text = kurzinfo
                    actIgnoreTextChanged = False
                End If

                erg = True
                Return erg
            End If

            RaiseEvent previewSelectionChanged(abbruch, IDInstanz)

            ' A vetoed change returns False and leaves the committed value and the current text
            ' untouched.
            If abbruch Then Exit Function

            actIDInstanz = IDInstanz
            actKurzinfo = kurzinfo
            actRecord = record

            actTempIDInstanz = IDInstanz
            actTempKurzinfo = kurzinfo

            actIgnoreTextChanged = True
            actTextBox.Text = kurzinfo
            actIgnoreTextChanged = False

            RaiseEvent selectionChanged()

            erg = True
        Catch ex As Exception
            showError(ex)
        End Try
        Return erg
    End Function

    ''' <summary>
    ''' Changes only the tentative pair and the text; the committed value stays and selectionChanged
    ''' is not raised, but previewSelectionChanged still lets handlers veto the tentative choice.
    ''' </summary>
    Private Function setTempValue(IDInstanz As String) As Boolean
        Dim abbruch As Boolean = False
        Dim erg As Boolean = False
        Try
            RaiseEvent previewSelectionChanged(abbruch, IDInstanz)

            If abbruch Then Exit Function


            actTempIDInstanz = IDInstanz

            If IDInstanz = "" Then
                actTempKurzinfo = ""
            Else
                actTempKurzinfo = kurzinfoBestimmen(IDInstanz)
            End If

            actIgnoreTextChanged = True
            actTextBox.Text = actTempKurzinfo
            actIgnoreTextChanged = False

            erg = True

        Catch ex As Exception
            showError(ex)
        End Try
        Return erg
    End Function

    ''' <summary>
    ''' Only starts loading; the popup appears later from actAuswahlListe_dataLoaded.
    ''' </summary>
    Private Sub actBtnPopup_Checked(sender As Object, e As RoutedEventArgs) Handles actBtnPopup.Checked
        Try
            loadAuswahlliste()

        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    Private Sub loadAuswahlliste()
        Dim abf As ClassAbfrage
        Dim abfageAuswahlMenge As abfrageAuswahl
        Dim defaultSortierung As Boolean
        Dim suchFeld As String
        Dim suchbegriff As String = ""
        Try

            ' The textbox must have focus first, so the lost-focus commit and the popup focus
            ' handling work; if focus cannot be taken, nothing opens.
            If Not IsKeyboardFocusWithin Then
                If Not actTextBox.Focus() Then Exit Sub
            End If

            RaiseEvent beforeOpen()

            If Not actDef Is Nothing Then

                ' When checkAlleFelderAnzeigen returns False, only the short-info columns are
                ' queried and the table uses its default sorting.
                defaultSortierung = Not checkAlleFelderAnzeigen(actApplikationUI.actApplikation, actDef)

                If defaultSortierung Then
                    abfageAuswahlMenge = abfrageAuswahl.NurKurzinfo
                Else
                    abfageAuswahlMenge = abfrageAuswahl.Alle
                End If


                ' The typed text filters the list only with an explicit search field, with *
                ' turned into %, so "Mü*" gives Name like 'Mü%'. Without one, the term stays empty
                ' and the whole selection is listed.
                If actSuchFeld <> "" Then
                    suchbegriff = actTextBox.Text
                    suchbegriff = suchbegriff.Replace("*", "%")
                End If

                suchFeld = getSuchFeld()

                Dim auswahlSelektion = getAuswahlSelektion(suchFeld, suchbegriff)

                abf = actApplikationUI.actApplikation.newAbfrage(actDef, ClassAbfrage.abfrageTyp.Selektion, abfageAuswahlMenge, Nothing, auswahlSelektion, deleteAuswahl.nurAktive)
                abf.actSortierung = actSortierung

                ' Uses the raw field, so this condition is added only when a bound column was
                ' given explicitly.
                If actWertGebundenAn <> "" Then
                    abf.actSelektion.actBedingungen.addBedingung(actWertGebundenAn).actArt = ClassBedingung.selektionsArt.gleich
                End If

                ' Assigning to the WithEvents field connects the table's events; its data arrives
                ' later through dataLoaded.
                actAuswahlListe = newTabelle(actApplikationUI, abf, False, True, False, False, False, False, False, defaultSortierung)

                actAuswahlListe.actSelectZeileOnClick = True

            End If

        Catch ex As Exception
            showError(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Requests one row more than the table holds, so 9 rows at a row height of 20 ask for 200.
    ''' getPopupKoordinaten fills position, size, margin, shadow angle and blur. The blur is added
    ''' to every size so the shadow fits inside the popup.
    ''' </summary>
    Private Sub showPopup()
        Try
            If actAuswahlListe Is Nothing Then Exit Sub

            Dim zeilenAnzahl = actAuswahlListe.actZeilen.Count + 1

            Dim y As Double = zeilenAnzahl * actAuswahlListe.actZeileDy
            Dim links As Double
            Dim oben As Double
            Dim breite As Double
            Dim hoehe As Double
            Dim margin As Thickness
            Dim winkel As Double
            Dim blur As Integer

            getPopupKoordinaten(Me, y, actAuswahlListe.getBreite(), links, oben, breite, hoehe, margin, winkel, blur, SystemParameters.ScrollHeight)

            Dim shadowEffect = New DropShadowEffect() With {
                .Color = Colors.Gray,
                .BlurRadius = blur,
                .Direction = winkel
            }

            Dim aBorder = New Border() With {
                .Effect = shadowEffect,
                .Margin = margin,
                .BorderThickness = New Thickness(1),
                .BorderBrush = Brushes.Gray
                }

            If actAuswahlListe IsNot Nothing Then
                aBorder.Child = actAuswahlListe
            Else
                aBorder.Background = Brushes.White
            End If

            setZoom(aBorder, 0)

            actPopUp = New FormularPopup(aBorder,
                        Window.GetWindow(Me),
                        links,
                        oben,
                        Me.ActualWidth + blur,
                        Me.ActualHeight + blur,
                        breite + blur,
                        hoehe + blur)

            actPopUp.Show()

        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the explicit search field or the bound column of the definition's first short-info
    ''' property (Collection is 1-based). Returns "" when there is none, which disables the like
    ''' filter.
    ''' </summary>
    Private Function getSuchFeld() As String
        Dim erg As String = ""
        Try

            If actSuchFeld = "" Then
                Dim kurzinfoEigenschaften As Collection = actDef.getKurzinfoEigenschaften()

                If kurzinfoEigenschaften Is Nothing Then Return erg
                If kurzinfoEigenschaften.Count = 0 Then Return erg

                erg = DirectCast(kurzinfoEigenschaften.Item(1), ClassObjektEigenschaft).actGebundenAn
            Else
                erg = actSuchFeld
            End If

        Catch ex As Exception
            showError(ex)
        End Try
        Return erg
    End Function

    ''' <summary>
    ''' Unchecking the toggle closes the popup. closePopUp resets actPopUp before it unchecks the
    ''' button, so this handler does nothing when closePopUp itself unchecks it.
    ''' </summary>
    Private Sub actBtnPopup_Unchecked(sender As Object, e As RoutedEventArgs) Handles actBtnPopup.Unchecked
        Try
            If Not actPopUp Is Nothing Then
                closePopUp()
            End If

        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns early if a popup is already open, so a reload does not open a second one. It then
    ''' picks the row of the tentative ID, or the first row when there is none.
    ''' </summary>
    Private Sub actAuswahlListe_dataLoaded() Handles actAuswahlListe.dataLoaded
        Try
            If Not actPopUp Is Nothing Then Exit Sub

            Dim zeile As ClassTabellenZeile

            If actTempIDInstanz = "" Then
                zeile = actAuswahlListe.getFirstZeile()
            Else
                zeile = actAuswahlListe.findZeile(actTempIDInstanz, wertGebundenAn)
            End If

            ' The popup must exist before scrolling, because the offset uses its height.
            showPopup()

            If Not zeile Is Nothing Then
                ' Centers the row: row 30 at a style height of 20 with a 200-high popup gives 600
                ' - 100 = 500.
                actAuswahlListe.actMarkierer.ScrollToVerticalOffset(zeile.actInterneZeilenNr * actApplikationUI.actStyleset.actHöhe - actPopUp.ActualHeight / 2)
                zeile.focus("")
            End If

        Catch ex As Exception
            showError(ex)
        End Try
    End Sub


    ''' <summary>
    ''' Raised by a row click or by Return in the popup; the row's record is committed and the popup
    ''' closes.
    ''' </summary>
    Private Sub actAuswahlListe_openTabellenZeile(tabellenZeile As ClassTabellenZeile) Handles actAuswahlListe.openTabellenZeile
        Try
            Dim zeile As ClassTabellenZeileDb = CType(tabellenZeile, ClassTabellenZeileDb)

            setValueX(zeile.actZeile)

            closePopUp()

        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    'PopUp
    Private Sub actPopUp_Closed(sender As Object, e As EventArgs) Handles actPopUp.Closed
        Try
            ' Runs after every popup close, including an Escape without a selection.
            RaiseEvent afterClose()

        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The popup closes when focus leaves it, unless the focus moves inside it, or the mouse is
    ''' over the toggle button, whose own Unchecked handler closes it instead of this one.
    ''' </summary>
    Private Sub actPopUp_PreviewLostKeyboardFocus(sender As Object, e As KeyboardFocusChangedEventArgs) Handles actPopUp.PreviewLostKeyboardFocus
        Try
            ' While a definition is set but the list is gone, focus is held in the popup and
            ' nothing else happens here.
            If Not actDef Is Nothing AndAlso actAuswahlListe Is Nothing Then
                e.Handled = True
                Exit Sub
            End If

            If istUnterControl(actPopUp, e.NewFocus) Then Exit Sub

            ' The type check runs first so istUnterControl only gets WPF framework elements.
            If Not Mouse.DirectlyOver Is Nothing AndAlso Mouse.DirectlyOver.GetType().IsSubclassOf(GetType(FrameworkElement)) AndAlso istUnterControl(actBtnPopup, Mouse.DirectlyOver) Then Exit Sub

            e.Handled = True
            closePopUp()

        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Puts keyboard focus on the rows so arrow keys, Return and Escape act on the list at once.
    ''' </summary>
    Private Sub actPopUp_Activated(sender As Object, e As EventArgs) Handles actPopUp.Activated
        Try
            If Not actAuswahlListe Is Nothing Then
                actAuswahlListe.actZeilenCtl.Focus()
            End If

        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    Private Sub actPopUp_PreviewKeyDown(sender As Object, e As KeyEventArgs) Handles actPopUp.PreviewKeyDown
        Try
            If actAuswahlListe Is Nothing Then Exit Sub
            If actAuswahlListe.actTabellenZeile Is Nothing Then Exit Sub
            ' Keys typed into text boxes inside the popup are left to those boxes.
            If e.OriginalSource.GetType() Is GetType(TextBox) Then Exit Sub

            Select Case e.Key
                Case Key.Return
                    ' Return goes through the table's open event, so it commits the row the same
                    ' way a click does.
                    actAuswahlListe.raiseOpenTabellenZeile(actAuswahlListe.actTabellenZeile)
                Case Key.Escape
                    e.Handled = True
                    closePopUp()
            End Select

        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Frees the list before closing the window, and clears actPopUp before unchecking the toggle
    ''' so the Unchecked handler sees no popup and does not call back in. Focus then returns to the
    ''' textbox.
    ''' </summary>
    Sub closePopUp()
        Try
            If actPopUp Is Nothing Then Exit Sub

            If Not actAuswahlListe Is Nothing Then
                actAuswahlListe.free()
                actAuswahlListe = Nothing
            End If

            actPopUp.Close()
            actPopUp = Nothing

            If actBtnPopup.IsChecked Then
                actBtnPopup.IsChecked = False
            End If

            actTextBox.Focus()

        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    Function isDropDownOpen() As Boolean
        Dim erg As Boolean
        Try
            erg = Not actPopUp Is Nothing
        Catch ex As Exception
            showError(ex)
        End Try
        Return erg
    End Function

    ''' <summary>
    ''' The search/insert button appears on hover only for objects that are not system objects.
    ''' Read-only mode and always-shown buttons skip all hover changes.
    ''' </summary>
    Private Sub aBObjektComboBox_MouseEnter(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles Me.MouseEnter
        Try
            If schreibschutz Or actButtonsImmerAnzeigen Then Exit Sub

            actBtnPopup.Visibility = Visibility.Visible

            If Not actDef Is Nothing AndAlso Not actDef.actIsSystemObjekt Then
                actBtnSuchenNeuEinfügen.Visibility = Visibility.Visible
            End If

        Catch ex As Exception
            showError(ex)
        End Try
    End Sub
    Private Sub aBObjektComboBox_MouseLeave(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles Me.MouseLeave
        Try
            If schreibschutz Or actButtonsImmerAnzeigen Then Exit Sub

            actBtnPopup.Visibility = Visibility.Collapsed
            actBtnSuchenNeuEinfügen.Visibility = Visibility.Collapsed
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub


    ''' <summary>
    ''' Requires focus, no veto from beforeSuche, a definition and insert rights. The search form
    ''' opens modally on the current selection, and a result row, if any, is committed.
    ''' </summary>
    Private Sub actBtnSuchenNeuEinfügen_Click(sender As Object, e As RoutedEventArgs) Handles actBtnSuchenNeuEinfügen.Click
        Try
            Dim abbruch As Boolean = False

            If Not IsKeyboardFocusWithin Then
                If Not actTextBox.Focus() Then Exit Sub
            End If

            RaiseEvent beforeSuche(abbruch)
            If abbruch Then Exit Sub

            If actDef Is Nothing Then Exit Sub
            If Not actApplikationUI.actApplikation.getRechtEinfügen(actDef) Then Exit Sub

            Dim suche As New FormularSuche(actApplikationUI, actDef, New ClassSelektion(actSelektion, Nothing, deleteAuswahl.nurAktive), True, True, True, True)

            elteTra.ModulDialoge.openForm(suche, Window.GetWindow(Me), True)

            If suche.ergZeile Is Nothing Then Exit Sub
            setValueX(suche.ergZeile)

        Catch ex As Exception
            showError(ex)

        End Try
    End Sub
    ''' <summary>
    ''' Adds a trailing % for a prefix match, so "Ber" searches Ber%. Returns the bound value of the
    ''' first active match in the current sort order, or "" when the lookup fails.
    ''' </summary>
    Private Function findAuswahl(prefix As String) As String
        Dim erg As String = ""
        Try
            Dim selektion As String
            Dim suchFeld As String

            suchFeld = getSuchFeld()

            If prefix.Contains("%") = False Then
                prefix &= "%"
            End If

            selektion = getAuswahlSelektion(suchFeld, prefix)

            Dim record As ClassDbRecord
            record = actApplikationUI.actApplikation.loadRecordSel(actDef.actIDObjekt, wertGebundenAn, selektion, actSortierung, False, deleteAuswahl.nurAktive, True)

            erg = nzStr(record.getValue(wertGebundenAn, True))
        Catch ex As Exception
            showError(ex)

        End Try
        Return erg
    End Function

    ''' <summary>
    ''' Counts active records matching the same prefix condition as findAuswahl, so Enter can choose
    ''' between committing and listing.
    ''' </summary>
    Private Function getAuswahlAnzahl(prefix As String) As Integer
        Dim erg As Integer = 0
        Try
            Dim selektion As String
            Dim suchFeld As String

            suchFeld = getSuchFeld()

            If prefix.Contains("%") = False Then
                prefix &= "%"
            End If

            selektion = getAuswahlSelektion(suchFeld, prefix)

            erg = actApplikationUI.actApplikation.getCount(actDef, selektion, deleteAuswahl.nurAktive, "")

        Catch ex As Exception
            showError(ex)

        End Try
        Return erg
    End Function

    ''' <summary>
    ''' Leaves the base selection unchanged if field or term is empty or the term has no %.
    ''' Otherwise it ANDs a like condition with doubled quotes, so D'Ar% becomes like 'D''Ar%'.
    ''' </summary>
    Private Function getAuswahlSelektion(feld As String, zusatz As String) As String
        Dim erg As String = actSelektion
        Try
            If feld = "" Or zusatz = "" Or zusatz.Contains("%") = False Then
                Return erg
            End If

            erg = appendBedingung(actSelektion, feld & " like '" & zusatz.Replace("'", "''") & "'", "AND")

        Catch ex As Exception
            showError(ex)

        End Try
        Return erg
    End Function

    ''' <summary>
    ''' Text with * or % is a search pattern; autocompletion, Backspace lookup and the lost-focus
    ''' commit all treat it differently.
    ''' </summary>
    Function isWildcard() As Boolean
        Dim erg As Boolean = False
        Try

            With text
                erg = .Contains("*") Or .Contains("%")
            End With


        Catch ex As Exception
            showError(ex)
        End Try
        Return erg
    End Function

#Region "textbox"

    Private Sub actTextBox_LostFocus(sender As Object, e As RoutedEventArgs) Handles actTextBox.LostFocus
        Try
            handleLost()

        Catch ex As Exception
            showError(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Public so callers can force the same commit as losing focus. A wildcard pattern reverts to
    ''' the committed value; otherwise the tentative value is committed.
    ''' </summary>
    Public Sub handleLost()
        Try
            If isWildcard() Then
                setValueX(actIDInstanz, actKurzinfo)
            Else
                setValueX(actTempIDInstanz, actTempKurzinfo)
            End If

        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    Private Sub actTextBox_PreviewKeyDown(sender As Object, e As KeyEventArgs) Handles actTextBox.PreviewKeyDown
        Try
            Dim IDInstanz As String

            Select Case e.Key
                Case Key.Down
                    ' Opens the list like the toggle button, but without checking the button.
                    loadAuswahlliste()

                ' Unless read-only, Delete clears the committed value, whatever is selected.
                Case Key.Delete
                    ' Unless read-only, Delete clears the committed value, whatever is selected.
                    e.Handled = True
                    If Not schreibschutz Then setValueX("", "")

                ' A wildcard with no match does nothing and leaves the pattern. Exactly one match
                ' is committed directly. More matches open the list, which is filtered by the
                ' pattern only when an explicit search field is set.
                Case Key.Enter
                    If isWildcard() Then
                        Dim suchBegriff As String = actTextBox.Text.Replace("*", "%")

                        Dim anzahl As Integer = getAuswahlAnzahl(suchBegriff)

                        If anzahl = 0 Then Exit Sub

                        If anzahl = 1 Then
                            IDInstanz = findAuswahl(suchBegriff)
                            setValueX(IDInstanz)
                        Else
                            loadAuswahlliste()
                        End If
                    Else
                        ' Plain text has already been autocompleted, so Enter commits the
                        ' tentative value.
                        setValueX(actTempIDInstanz, actTempKurzinfo)

                    End If

                ' Autocompletion leaves the completed tail selected, so Backspace looks up the
                ' prefix before the caret shortened by one. For "Berlin" with the caret at 3, "Be"
                ' is searched, and on a match the new text is selected from position 2. At
                ' position 1 or less the tentative value is cleared. With no match the key is
                ' swallowed and nothing changes.
                Case Key.Back
                    If isWildcard() Then Exit Sub

                    e.Handled = True

                    Dim start = actTextBox.SelectionStart

                    If start <= 1 Then
                        IDInstanz = ""

                    Else

                        IDInstanz = findAuswahl(Left(actTextBox.Text, start - 1))

                        If IDInstanz = "" Then Exit Sub

                    End If

                    setTempValue(IDInstanz)

                    If start > 1 Then
                        actTextBox.SelectionStart = start - 1
                        actTextBox.SelectionLength = actTextBox.Text.Length - actTextBox.SelectionStart
                    End If

            End Select

        Catch ex As Exception
            showError(ex)

        End Try
    End Sub

#End Region

    ''' <summary>
    ''' Autocompletes while typing from the first record whose search field starts with the text. No
    ''' match restores the previous tentative text, which rejects the keystroke. The same match
    ''' restores its full text. A new match becomes the tentative value unless vetoed.
    ''' </summary>
    Private Sub actTextBox_TextChanged(sender As Object, e As TextChangedEventArgs) Handles actTextBox.TextChanged
        Try
            If actIgnoreTextChanged Then Exit Sub
            If isWildcard() Then Exit Sub

            Dim selStartNeu As Integer
            Dim selStartAlt = actTextBox.Text.Length

            selStartNeu = selStartAlt

            Dim IDInstanz = findAuswahl(actTextBox.Text)

            If IDInstanz = "" Then
                actIgnoreTextChanged = True
                actTextBox.Text = actTempKurzinfo
                actIgnoreTextChanged = False

            ElseIf actTempIDInstanz = IDInstanz Then
                actIgnoreTextChanged = True
                actTextBox.Text = actTempKurzinfo
                actIgnoreTextChanged = False

                ' Typing "Berl" (length 4) that completes to "Berlin" gives 5 here, and the
                ' selection below starts at 4, so "in" stays selected for further typing.
                selStartNeu = selStartAlt + 1
            Else
                If Not setTempValue(IDInstanz) Then
                    actIgnoreTextChanged = True
                    actTextBox.Text = actTempKurzinfo
                    actIgnoreTextChanged = False

                Else
                    selStartNeu = selStartAlt + 1

                End If
            End If

            ' The horizontal scroll position is saved and restored so selecting the completed tail
            ' does not shift the visible text.
            Dim wert = actTextBox.HorizontalOffset
            actTextBox.Select(selStartNeu - 1, actTextBox.Text.Length - actTextBox.SelectionStart)
            actTextBox.ScrollToHorizontalOffset(wert)

        Catch ex As Exception
            showError(ex)

        End Try
    End Sub

    ''' <summary>
    ''' Only a click with exactly Ctrl held asks the application to display the committed record, if
    ''' it supports that and the object is not a system object; handling the event keeps the caret
    ''' from moving.
    ''' </summary>
    Private Sub actTextBox_PreviewMouseDown(sender As Object, e As MouseButtonEventArgs) Handles actTextBox.PreviewMouseDown
        Try
            If Keyboard.Modifiers <> ModifierKeys.Control Then Exit Sub
            If Not actApplikationUI.actSupportDatensatzAnzeigen Then Exit Sub
            If actDef.actIsSystemObjekt Then Exit Sub

            e.Handled = True

            actApplikationUI.raiseDatensatzAnzeigen("", getRecord())

        Catch ex As Exception
            showError(ex)

        End Try
    End Sub

    ''' <summary>
    ''' Copies the selected part, or the whole text when nothing is selected.
    ''' </summary>
    Public Sub doCopy()
        Try
            If actTextBox Is Nothing Then Exit Sub

            If actTextBox.SelectedText.Length = 0 Then
                actTextBox.SelectAll()
            End If

            actTextBox.Copy()

        Catch ex As Exception
            showError(ex)

        End Try
    End Sub

    ''' <summary>
    ''' A userKurzinfo handler wins if it returns text. Otherwise the text comes from the data
    ''' folder's short info for the main group, or from the search field looked up by ID when an
    ''' explicit search field is set.
    ''' </summary>
    Private Function kurzinfoBestimmen(IDInstanz As String) As String
        Dim erg As String
        Dim sonstiges As Object = Nothing

        erg = ""
        Try
            RaiseEvent userKurzinfo(IDInstanz, erg)
            If erg <> "" Then
                Return erg
            End If

            If actSuchFeld = "" Then
                erg = actApplikationUI.actApplikation.actDatenordnerZugriff.getKurzinfo(actDef.actHauptGruppe, IDInstanz)
            Else
                actApplikationUI.actApplikation.dlookup(actDef.actHauptGruppe, actSuchFeld, IDInstanz, sonstiges, "")
                erg = nzStr(sonstiges)
            End If

        Catch ex As Exception
            showError(ex)

        End Try
        Return erg
    End Function


End Class
