' Implements a data row of the table: label focus and selection, a checkbox mark that is persisted
' in the table's marked and unmarked collections keyed by actMarkeID, cell lookup, and navigation
' to neighbouring data rows. The label's mouse and focus handlers are attached through
' actLabelEvents, which is set only when the base raises labelErstellt after creating the label.
' In the constructor the mark starts at the table default, restoreMarke may then override it from
' the saved collections, and merkeMarke records the result. Option Compare Text makes the string
' comparisons case-insensitive.
Option Compare Text
Imports System.Windows
Imports System.Windows.Controls
Imports elteTra

Public Class ClassTabellenZeile
    Inherits ClassTabellenZeileBasis

    'Class which handles a ClassTabellenZelle
    '************************************************************
    'erstellt am 09.07.2013 ======================================
    '************************************************************


    '-----------------------------------------------------------
    'Properties
    '-----------------------------------------------------------

    Public Event Selected()
    ''' <summary>
    ''' showZeilenNr shows it with a trailing period, e.g. 7 becomes "7.".
    ''' </summary>
    Public actZeilenNr As Integer = 0 'if markeID is given, than it indicates the Nr of the row in the database table
    ''' <summary>
    ''' WithEvents so that both Checked and Unchecked on the box update actMarke and the table's
    ''' collections.
    ''' </summary>
    Public WithEvents actCheckBox As CheckBox = Nothing
    Public actMarke As Boolean
    Public actMarkeID As String
    ''' <summary>
    ''' While false, setMarke ignores every call and markeEnabled keeps the checkbox disabled.
    ''' </summary>
    Private actMarkeEnabled As Boolean = True
    ''' <summary>
    ''' Alias of the base's actLabel used only to receive its events; it stays Nothing, and the
    ''' handlers stay unattached, until the label is created.
    ''' </summary>
    Protected WithEvents actLabelEvents As Label
    ''' <summary>
    ''' Control waiting to be focused once it has been measured; focus sets it and
    ''' actLabel_LayoutUpdated consumes it.
    ''' </summary>
    Private actFocusOnLayoutUpdated As Control = Nothing

    '-----------------------------------------------------------
    'Initialize Settings
    '-----------------------------------------------------------

    Public Sub New(tabelle As ClassTabelle, markeInfo As String, istVerwerfbar As Boolean, Optional isOpen As Boolean = True, Optional markeID As String = "")

        MyBase.New(ClassTabellenZeileBasis.typZeile.zeile, tabelle, markeInfo, istVerwerfbar, isOpen)
        '------------------------------
        'Initialize Marke
        '------------------------------
        actMarke = tabelle.actDefaultMarke
        ' The default is set first so that restoreMarke, which changes the mark only when the ID
        ' is found in a saved collection, falls back to it.
        actMarkeID = markeID

        'Get User selected options
        restoreMarke()

        'save Marke
        merkeMarke()

    End Sub

    '---------------------------------------------------------------------
    'Methods for labelz //////////////////////////////////////////////////
    '---------------------------------------------------------------------

    'open Zeile on Click on expanded Label
    Private Sub actLabel_PreviewMouseDown(sender As Object, e As Input.MouseButtonEventArgs) Handles actLabelEvents.PreviewMouseDown
        Try

            'no KB-Focus on click
            If actTabelle.actShowCheckboxes Then
                ' With checkboxes shown, clicks on the number label or on an image are marked
                ' handled so the label does not take keyboard focus, while clicks on the checkbox
                ' leave at once so the box toggles without selecting or focusing the row.
                If e.Source Is actLabelNr OrElse e.Source.GetType Is GetType(Image) Then '2013-12-18
                    e.Handled = True
                ElseIf e.Source Is actCheckBox Then
                    Exit Sub
                End If
            End If

            '201708 SelectOnClick
            If actTabelle.actSelectZeileOnClick Then
                ' In select-on-click mode the table is asked to open this row; otherwise the label
                ' is focused, which fires actLabel_GotFocus and so selects the row.
                actTabelle.raiseOpenTabellenZeile(Me)
                e.Handled = True
            Else
                actLabel.Focus()
            End If

        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    '-----------------------------------------------------------------------------
    'Methods for labels and dropdowns --------------------------------------------
    'get focus for zeile
    'the zeile must always call focus for the next/prev element.
    'zeile must only call focus when its label/dropdown has the focus
    Private Sub actLabel_GotFocus(sender As Object, e As RoutedEventArgs) Handles actLabelEvents.GotFocus
        Try

            ' Clearing the table's current cell and record marks that the focus is on the row
            ' itself rather than on one of its cells.
            actTabelle.actZelle = Nothing 'no focus to zelle
            actTabelle.actRecord = Nothing

            'focus on zeile selected
            selectZeile()
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub
    'handel focus to choose first input
    Private Sub actLabel_LostFocus(sender As Object, e As RoutedEventArgs) Handles actLabelEvents.LostFocus
        Try

            actTabelle.actZelle = Nothing
            actTabelle.actRecord = Nothing

        Catch ex As Exception
            showError(ex)
        End Try
    End Sub
    '-----------------------------------------------------------------
    'Bug workarrund to set focus on layoutUpdates
    Private Sub actLabel_LayoutUpdated(sender As Object, e As EventArgs) Handles actLabelEvents.LayoutUpdated
        Try

            If actFocusOnLayoutUpdated Is Nothing Then Exit Sub

            ' Focus waits until the control has been measured; clearing the field afterwards stops
            ' later layout passes from stealing focus back.
            If actFocusOnLayoutUpdated.IsMeasureValid Then
                actFocusOnLayoutUpdated.Focus() 'this triggers actLabel_GotFocus
                actFocusOnLayoutUpdated = Nothing
            End If
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub


    '-----------------------------------------------------------
    ' selector for non input columns in datatable /////////////
    '-----------------------------------------------------------

    'open selected Column on doubleClick
    Private Sub actLabel_PreviewMouseDoubleClick(sender As Object, e As Input.MouseButtonEventArgs) Handles actLabelEvents.PreviewMouseDoubleClick
        Try

            'do nothing if in DbTable
            If MyClass.GetType Is GetType(ClassTabellenZeileDb) Then Exit Sub

            'start single Zeile bearbeitung
            e.Handled = True
            ' Reached only when the runtime type is not ClassTabellenZeileDb; the double-click is
            ' marked handled and the table is asked to open this row.
            actTabelle.raiseOpenTabellenZeile(Me)
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    '-----------------------------------------------------------
    'Methods for Marke ///////////////////////////////////////
    '-----------------------------------------------------------
    Private Sub actCheckBox_Checked(sender As Object, e As RoutedEventArgs) Handles actCheckBox.Checked, actCheckBox.Unchecked
        Try
            ' Both Checked and Unchecked arrive here, so actMarke always follows the box and the
            ' collections are updated to match.
            actMarke = actCheckBox.IsChecked.Value
            merkeMarke()
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    '-----------------------------------------------------------
    'Methods for Zeile Control
    '-----------------------------------------------------------

    'Zeile gets focus/selected
    Public Sub selectZeile()
        Try
            ' Selection is delegated to the table, which is passed this row.
            actTabelle.doSelectZeile(Me)
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    '-----------------------------------------------------------
    ' Output methods
    '-----------------------------------------------------------
    Public Function focus(Optional gebundenAn As String = "") As Boolean
        Dim ret As Boolean = False
        Try

            Dim ctrlFocus As System.Windows.Controls.Control
            ' An empty gebundenAn focuses the row label, creating it if needed; otherwise the cell
            ' bound to that column is focused, and a missing cell returns False.
            If gebundenAn = "" Then
                'Find label of the Zeile
                If actLabel Is Nothing Then createLabel()
                ctrlFocus = actLabel
            Else
                'Find zelle
                Dim zelle As ClassTabellenZelle = MyClass.findZelle(gebundenAn)
                If zelle Is Nothing Then Exit Function
                ctrlFocus = zelle
            End If
            'Focus authorization
            '2014.02 tabitem
            If ctrlFocus.IsMeasureValid Then
                ret = ctrlFocus.Focus()
            Else
                ctrlFocus.BringIntoView()
                actFocusOnLayoutUpdated = ctrlFocus
            End If
            '2014.02 tabitem
        Catch ex As Exception
            showError(ex)
        End Try
        Return ret
    End Function

    Public Function findZelle(ByVal gebundenAn As String) As ClassTabellenZelle
        Dim ret As ClassTabellenZelle = Nothing
        Try

            ' Cells are created before the search; the first cell whose formatting's actGebundenAn
            ' matches, ignoring case, is returned, or Nothing if none matches.
            MyClass.createZellen()

            'check if zelle for Gebunden Spalte exists
            Dim zelle As ClassTabellenZelle = Nothing
            For Each zelle In actZellenx
                If zelle.actFormatierung.actGebundenAn = gebundenAn Then
                    ret = zelle
                    Exit For
                End If
            Next zelle

        Catch ex As Exception
            showError(ex)
        End Try
        Return ret
    End Function

    'gets the prev zeile.. returns nothing if no prev zeile exists
    Public Function getPrevZeile() As ClassTabellenZeile
        Dim ret As ClassTabellenZeile = Nothing
        Try
            Dim i As Integer
            ' Scans backwards from the position before this row down to position 1, skipping group
            ' and footer rows, and returns the first data row found.
            For i = actInterneZeilenNr - 1 To 1 Step -1
                Dim zeileBasis As ClassTabellenZeileBasis = actTabelle.getZeile(i)
                If zeileBasis.actTyp = typZeile.zeile Then

                    ret = zeileBasis
                    Exit For
                End If
            Next


        Catch ex As Exception
            showError(ex)
        End Try
        Return ret
    End Function
    'get next zeile.. returns nothing if no next zeile exists
    Public Function getNextZeile() As ClassTabellenZeile
        Dim ret As ClassTabellenZeile = Nothing
        Try
            Dim i As Integer
            ' Scans forwards to the end of the table's rows, skipping group and footer rows, and
            ' returns the first data row found.
            For i = actInterneZeilenNr + 1 To actTabelle.actZeilen.Count
                Dim zeileBasis As ClassTabellenZeileBasis = actTabelle.getZeile(i)
                If zeileBasis.actTyp = typZeile.zeile Then

                    ret = zeileBasis
                    Exit For
                End If
            Next


        Catch ex As Exception
            showError(ex)
        End Try
        Return ret
    End Function

    Public Sub showZeilenNr()
        Try

            ' The number is shown only when the base has created the number label.
            If actLabelNr Is Nothing Then Exit Sub

            actLabelNr.Content = CStr(actZeilenNr) & "."


        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    Public Sub setMarke(ByVal flag As Boolean)
        Try

            ' A disabled mark ignores the call entirely, so neither the box nor the collections
            ' change.
            If Not actMarkeEnabled Then Exit Sub
            actMarke = flag
            ' Without a checkbox, the explicit merkeMarke call below is what records the new
            ' state.
            If actCheckBox IsNot Nothing Then actCheckBox.IsChecked = flag
            merkeMarke()

        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    Public Property markeEnabled As Boolean
        Get
            Return actMarkeEnabled
        End Get
        Set(ByVal value As Boolean)
            actMarkeEnabled = value
            ' The box's enabled state follows the property only if the box already exists.
            If actCheckBox IsNot Nothing Then actCheckBox.IsEnabled = value
        End Set
    End Property
    Public Sub doSelected(ByVal flag As Boolean)
        Try

            ' The table's current row is set before updateSelektion, because updateSelektion picks
            ' the selected style by comparing this row with it; deselecting clears it and then
            ' restyles.
            If flag Then
                'selected
                actTabelle.actTabellenZeile = Me
                updateSelektion()
                RaiseEvent Selected()
            Else
                'deselected
                '2013.12.02 ===============
                actTabelle.actTabellenZeile = Nothing
                updateSelektion()
                '2013.12.02 ===============
            End If

        Catch ex As Exception
            showError(ex)
        End Try
    End Sub
    Public Sub updateSelektion()
        Try

            If actZellenx Is Nothing Then Exit Sub

            ' Rows other than the current row use their own text style, and cells with
            ' actAbweichenderHintergrund keep that brush; the current row uses the active or
            ' inactive selection style, chosen by keyboard focus within the table, on every cell.
            Dim abweichenderHintergrund As Boolean = Not (Me Is actTabelle.actTabellenZeile)

            Dim textStyle As ClassTextStyle
            If abweichenderHintergrund Then
                textStyle = getTextStyle()
            Else
                Dim styleKey As ClassStyleSet.typTextStyles
                If actTabelle.IsKeyboardFocusWithin Then
                    styleKey = ClassStyleSet.typTextStyles.styleSelectedAktiv
                Else
                    styleKey = ClassStyleSet.typTextStyles.styleSelectedInaktiv
                End If
                textStyle = actTabelle.actApplikationUI.actStyleset.getTextStylex(styleKey)
            End If
            Dim brush As Media.Brush = textStyle.actBackgroundBrush

            Dim zelle As ClassTabellenZelle = Nothing
            For Each zelle In actZellenx

                If zelle IsNot Nothing Then
                    If abweichenderHintergrund And (zelle.actAbweichenderHintergrund IsNot Nothing) Then
                        zelle.Background = zelle.actAbweichenderHintergrund
                    Else
                        zelle.Background = brush
                    End If
                End If

            Next


        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    'DESC: saves the actMarke in the actMarkeCollection 
    Public Sub merkeMarke()
        Try

            ' Nothing is recorded when the row has no mark ID or the table hides checkboxes.
            If actMarkeID = "" Or Not actTabelle.actShowCheckboxes Then Exit Sub

            'save the Marke State.. options ore saved.. 
            If actMarke Then
                'add to marked list
                If Not actTabelle.actMarkierteZeilen.Contains(actMarkeID) Then
                    ' Each ID is moved so that it sits in exactly one of the two collections,
                    ' keyed by the ID itself; the Contains checks avoid adding a key that is
                    ' already present.
                    actTabelle.actMarkierteZeilen.Add(actMarkeID, actMarkeID)
                End If
                'delete from not marked list
                If actTabelle.actNichtMarkierteZeilen.Contains(actMarkeID) Then
                    actTabelle.actNichtMarkierteZeilen.Remove(actMarkeID)
                End If
            Else
                'delete from marked List
                If actTabelle.actMarkierteZeilen.Contains(actMarkeID) Then
                    actTabelle.actMarkierteZeilen.Remove(actMarkeID)
                End If
                'and add to not marked list
                If Not actTabelle.actNichtMarkierteZeilen.Contains(actMarkeID) Then
                    actTabelle.actNichtMarkierteZeilen.Add(actMarkeID, actMarkeID)
                End If

            End If
            ' The table is notified on every call, even when the state did not change.
            actTabelle.raiseMarkeChanged(actMarkeID)
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    'DESC: restores the actMarke to the markeCollection from settings
    Public Sub restoreMarke()
        Try

            ' Keeps the current mark when there is no ID, checkboxes are hidden, or both
            ' collections are empty; an ID found in neither collection also keeps it.
            If actMarkeID = "" OrElse Not actTabelle.actShowCheckboxes OrElse (actTabelle.actMarkierteZeilen.Count = 0 And actTabelle.actNichtMarkierteZeilen.Count = 0) Then Exit Sub

            'restore the Marke State.. options ore saved
            If actTabelle.actMarkierteZeilen.Contains(actMarkeID) Then
                setMarke(True)
            ElseIf actTabelle.actNichtMarkierteZeilen.Contains(actMarkeID) Then
                setMarke(False)
            End If

        Catch ex As Exception
            showError(ex)
        End Try
    End Sub


    Public Sub setUserSchreibschutz(ByVal schreibschutz As Boolean)
        Try

            If actZellenx Is Nothing Then Exit Sub

            Dim zelle As ClassTabellenZelle = Nothing
            For Each zelle In actZellenx
                ' Applies the write protection to every existing cell; rows whose cells were never
                ' created are left unchanged.
                If zelle IsNot Nothing Then zelle.setUserSchreibschutz(schreibschutz)
            Next


        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    Private Sub ClassTabellenZeile_labelCreated() Handles MyBase.labelErstellt '2014.02
        Try
            ' Assigning the new label to the WithEvents field attaches the label handlers above.
            actLabelEvents = actLabel
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

End Class
