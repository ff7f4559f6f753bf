' A database-bound table column that holds its object definition, its filter condition and the
' property it shows, and sets up cell formatting and read-only state. The header also works as an
' inline filter. Ctrl+left-click on the header label replaces the caption with a search box
' prefilled from the condition. Pressing Enter writes the text into the condition and reloads the
' table list, and losing focus restores the caption. The first layout pass after the box opens
' gives it focus. Double-clicking the header sorts the table by this column. With Option Compare
' Text, string comparisons in this file ignore case.
Option Compare Text

Imports elteTra.ModulDatentypen
Imports dalteVio.ModulSelektion
Imports elteTra
Imports dalteVio
Imports System.Windows.Controls
Imports System.Windows

Public Class ClassTabellenColumnDb
    Inherits ClassTabellenColumn

    Public actDef As ClassObjektDefinition
    Public actBedingung As ClassBedingung
    Public actEigenschaft As ClassObjektEigenschaft

    ''' <summary>
    ''' The footer reads this flag to decide whether to add a sum cell for this column.
    ''' </summary>
    Public actSummieren As Boolean

    Public Sub New(ByVal tabelle As ClassTabelleDb, ByVal datentypUser As dbFeldTyp, ByVal def As ClassObjektDefinition, ByVal bedingung As ClassBedingung, ByVal eigenschaft As ClassObjektEigenschaft, schreibschutz As Boolean, ByVal bezeichnung As String, dx As Double, summieren As Boolean, Optional autoSizeOnStart As Boolean = True)

        MyBase.New(tabelle, bezeichnung, dx, autoSizeOnStart, datentypUser)

        Try

            actDef = def
            actBedingung = bedingung
            actEigenschaft = eigenschaft

            ' With no bound property, the column uses the style set's data-field text style with
            ' the user data type and is always read-only.
            If IsNothing(eigenschaft) Then
                Dim textstyle As ClassTextStyle
                textstyle = tabelle.actApplikationUI.actStyleset.getTextStylex(ClassStyleSet.typTextStyles.styleDatenfeld)
                actFormatierung = New ClassTextelementFormatierung(tabelle.actApplikationUI, textstyle, datentypUser)
                actFormatierung.actSchreibschutz = True
            Else
                actFormatierung = New ClassTextelementFormatierung(tabelle.actApplikationUI, def, eigenschaft)
            End If

            actFormatierung.actMenu = tabelle.actKontextMenu


            ' The column is read-only if either the table or the column is. A column cannot lift a
            ' read-only table.
            If tabelle.actSchreibschutz Or schreibschutz Then
                actFormatierung.actSchreibschutz = True
            End If


            actSummieren = summieren

            actLabel.ContextMenu = tabelle.actKontextMenu


        Catch ex As Exception
            showError(ex)
        End Try

    End Sub


    Private Sub actLabel_MouseDoubleClick(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles actLabel.MouseDoubleClick

        Dim tabelle As ClassTabelleDb
        Dim einzelSortAktion As Boolean = False

        Try

            tabelle = actTabelle

            If einzelSortAktion = True Then Exit Sub

            ' Sorts the table by this column's definition and condition.
            tabelle.setSortierung(actDef, actBedingung, "")

            ' Marks the event handled so enclosing elements do not also react to the double-click.
            e.Handled = True

        Catch ex As Exception
            showError(ex)
        End Try


    End Sub

    ''' <summary>
    ''' Non-Nothing exactly while the header is in search mode. switchTextboxSuche creates it and
    ''' clears it.
    ''' </summary>
    Private WithEvents actTextboxSuche As TextBox

    ''' <summary>
    ''' Set when the box is created and consumed by the next LayoutUpdated, which moves focus into
    ''' the box once it has been laid out.
    ''' </summary>
    Private actSetTextboxFocus As Boolean


    ''' <summary>
    ''' Toggles search mode. Leaving it restores the centered caption. Entering it builds a
    ''' borderless box with the same alignment as the cells, filled with text derived from the
    ''' condition's value and selection kind.
    ''' </summary>
    Private Sub switchTextboxSuche()
        Try

            If IsNothing(actLabel) Then Exit Sub

            If Not IsNothing(actTextboxSuche) Then
                ' Clearing a WithEvents variable also detaches its KeyDown, LayoutUpdated and
                ' LostFocus handlers from the old box.
                actTextboxSuche = Nothing
                actLabel.HorizontalContentAlignment = HorizontalAlignment.Center
                actLabel.Content = actBezeichnung
            Else
                actTextboxSuche = New TextBox
                actTextboxSuche.BorderThickness = New Thickness(0)
                actTextboxSuche.Padding = New Thickness(0)
                actTextboxSuche.HorizontalContentAlignment = actFormatierung.actAusrichtung
                actTextboxSuche.VerticalContentAlignment = VerticalAlignment.Center
                actTextboxSuche.Text = getWertFromSelektionsart(nzStr(actBedingung.actVon), actBedingung.actArt)
                actLabel.HorizontalContentAlignment = HorizontalAlignment.Stretch
                actLabel.Content = actTextboxSuche

                actSetTextboxFocus = True

            End If

        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    Private Sub actLabel_MouseDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles actLabel.MouseDown

        Try

            Dim eig As ClassObjektEigenschaft

            ' The property is looked up by the field the formatting is bound to. If there is none,
            ' the header offers no search.
            eig = actDef.findEigenschaft(actFormatierung.actGebundenAn, True)

            If IsNothing(eig) Then Exit Sub

            ' Search mode opens only on a Ctrl+left-click over a standard property. Date-time,
            ' time, distinct-selection and encrypted properties are excluded below.
            If Not (e.LeftButton = Input.MouseButtonState.Pressed And
                    Input.Keyboard.Modifiers = Input.ModifierKeys.Control And
                    eig.actTyp = eigenschaftTyp.Standard) Then Exit Sub

            If eig.actDatentypUser = dbFeldTyp.typDatumUhrzeit Then Exit Sub

            If eig.actAuswahlSystemDistinctSelection Then Exit Sub
            If eig.actDatentypUser = dbFeldTyp.typUhrzeit Then Exit Sub

            If eig.actVerschlüsselt Then Exit Sub

            switchTextboxSuche()

        Catch ex As Exception
            showError(ex)
        End Try

    End Sub

    Private Sub actTextboxSuche_KeyDown(sender As Object, e As Input.KeyEventArgs) Handles actTextboxSuche.KeyDown
        Dim tabelle As ClassTabelleDb
        Dim suchtext As String
        Dim wert As Object = Nothing

        Try

            ' Only Enter acts. The box stays open afterwards, so the user can refine the text and
            ' press Enter again.
            Select Case e.Key

                Case Input.Key.Enter

                    tabelle = actTabelle

                    suchtext = actTextboxSuche.Text

                    ' Empty text removes the filter from this column.
                    If suchtext = "" Then
                        actBedingung.actArt = ClassBedingung.selektionsArt.keineSelektion
                        actBedingung.actVon = Nothing
                    Else

                        ' For text and memo fields, the selection kind is derived from the typed
                        ' text and the application's default kind. Other types must convert first:
                        ' in a numeric column, text that konvertData accepts becomes an equality
                        ' filter on the converted value.
                        If actFormatierung.actDatentyp = dbFeldTyp.typText Or actFormatierung.actDatentyp = dbFeldTyp.typMemo Then
                            actBedingung.actArt = getSelektionsartFromWert(suchtext, ModulSonstiges.getStandardSelektionsArt(tabelle.actApplikationUI.actApplikation))
                            actBedingung.actVon = suchtext
                        ElseIf konvertData(suchtext, actFormatierung.actDatentyp, wert) Then

                            actBedingung.actArt = ClassBedingung.selektionsArt.gleich
                            actBedingung.actVon = wert

                        Else
                            ' Text that does not convert shows a message and exits before the
                            ' reload, leaving the condition and the list unchanged.
                            aBMsgBox("Ungültiger Suchwert für Feld '{info1}'.", actFormatierung.actBezeichnung, , , False, MessageBoxImage.None)
                            Exit Sub
                        End If

                    End If


                    ' Reloads the table list with the table's query after the condition has
                    ' changed.
                    tabelle.updateListe(tabelle.actAbfrage, True, False)

                Case Else

            End Select

        Catch ex As Exception
            showError(ex)
        End Try

    End Sub

    Private Sub actTextboxSuche_LayoutUpdated(sender As Object, e As EventArgs) Handles actTextboxSuche.LayoutUpdated
        Try

            ' Acts only on the first layout pass after the box is opened. Later layout passes do
            ' nothing.
            If Not actSetTextboxFocus Then Exit Sub

            actSetTextboxFocus = False

            ' If the box cannot take focus, search mode is left right away. Otherwise the caret
            ' goes to the end of the prefilled text.
            If Not actTextboxSuche.Focus Then
                switchTextboxSuche()
            Else

                actTextboxSuche.SelectionStart = actTextboxSuche.Text.Length
                actTextboxSuche.SelectionLength = 0
            End If

        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    Private Sub actTextboxSuche_LostFocus(sender As Object, e As RoutedEventArgs) Handles actTextboxSuche.LostFocus
        Try

            ' Any loss of focus leaves search mode. Text typed since the last Enter is discarded
            ' without touching the condition.
            switchTextboxSuche()

        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

End Class
