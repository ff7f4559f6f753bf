' Lays out one data-entry row inside a DockPanel: an optional right-aligned label followed by a
' ClassTextelement for the value. The constructor decides once whether the referenced record may
' be opened by double-click, styles both parts and sets up the label tooltip. Unless a fixed
' tooltip was supplied, the tooltip is rebuilt from the label text and the displayed value each
' time the text element raises changedx. Double-clicking the label checks the conditions again,
' adds the open right, and then raises raiseDatensatzAnzeigen. A single click on the label moves
' focus to the value.
Option Compare Text

Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports elteTra
Imports dalteVio

''' <summary>
''' Panel für die Bezeichnung und Datenfeld bei der Datenbearbeitung.
''' </summary>
Public Class ClassEingabeFeld
    Inherits DockPanel

    Public WithEvents actLabel As ClassLabel = Nothing
    Public WithEvents actTextelement As ClassTextelement
    ''' <summary>
    ''' Decides whether getActTooltip adds the double-click hint; it stays False when the
    ''' application does not support record display.
    ''' </summary>
    Private actShowDatensatzAnzeigen As Boolean
    ''' <summary>
    ''' True when the caller passed a non-empty tooltip; changedx then never rewrites it.
    ''' </summary>
    Private actFixedTooltip As Boolean = True

    Public Sub New(ByVal applikationUI As ClassApplikationUI, ByVal bezeichnung As String, ByVal textstyleBezeichnung As ClassTextStyle, ByVal bezeichnungHintergrundFarbe As Color, ByVal bezeichnungTextFarbe As Color, ByVal datenFormatierung As ClassTextelementFormatierung, Optional ByVal daten As Object = Nothing, Optional ByVal bezeichnungAusblenden As Boolean = False, Optional ByVal dxBezeichnung As Double = 0.0R, Optional ByVal zeile As ClassObjektRecord = Nothing, Optional ByVal tooltip As String = "")

        Try

            If applikationUI.actSupportDatensatzAnzeigen = True Then
                If datenFormatierung.actAuswahllisteDef Is Nothing = False AndAlso datenFormatierung.actAuswahllisteDef.actIDObjekt <> "" Then
                    Dim objDef As ClassObjektDefinition = applikationUI.actApplikation.getObjektDefinition(datenFormatierung.actAuswahllisteDef.actIDObjekt)
                    ' An unknown object definition offers no opening by double-click.
                    ' Opening by double-click is offered only for selection lists on non-system
                    ' objects.
                    actShowDatensatzAnzeigen = objDef Is Nothing = False AndAlso objDef.actIsSystemObjekt = False
                Else
                    actShowDatensatzAnzeigen = False
                End If
            End If

            If bezeichnungAusblenden = False Then

                'Erzeugung der Bezeichnung
                actLabel = New ClassLabel(bezeichnung, HorizontalAlignment.Right, textstyleBezeichnung)
                ' A width of 0 means the styleset's default label width.
                If dxBezeichnung = 0 Then dxBezeichnung = applikationUI.actStyleset.actBreiteBezeichnung
                actLabel.Width = dxBezeichnung
                ' Transparent stands for "not set": the label keeps its default background and,
                ' below, takes the text style's brush as foreground.
                If isEqualColor(bezeichnungHintergrundFarbe, Colors.Transparent) = False Then actLabel.Background = New SolidColorBrush(bezeichnungHintergrundFarbe)
                If isEqualColor(bezeichnungTextFarbe, Colors.Transparent) = True Then
                    actLabel.Foreground = textstyleBezeichnung.actSchriftBrush
                Else
                    actLabel.Foreground = New SolidColorBrush(bezeichnungTextFarbe)
                End If
                Me.Children.Add(actLabel)

            End If

            'Erzeugung des Datenfeldes
            actTextelement = New ClassTextelement(datenFormatierung, zeile, daten)

            actTextelement.setTextelementBackground()

            ' The same rule applies to the value: a transparent text color falls back to the text
            ' style's brush.
            If isEqualColor(datenFormatierung.actTextFarbe, Colors.Transparent) = True Then
                actTextelement.Foreground = datenFormatierung.actTextStyle.actSchriftBrush
            Else
                actTextelement.Foreground = New SolidColorBrush(datenFormatierung.actTextFarbe)
            End If

            actTextelement.HorizontalAlignment = HorizontalAlignment.Stretch
            ' This is added after the label, so as the DockPanel's last child it fills the
            ' remaining width by default.
            Me.Children.Add(actTextelement)

            'Erzeugung des Tooltips, wenn die Bezeichnung eingeblendet ist
            If actLabel Is Nothing = False Then
                ' A non-empty argument is kept as fixed; an empty one switches to a tooltip
                ' composed from label and value and kept current.
                Me.actFixedTooltip = tooltip <> ""
                If actFixedTooltip = False Then tooltip = getActTooltip()
                Call Me.updateTooltip(tooltip)
                setTooltipTime(actLabel)
            End If

            'Höhe
            If datenFormatierung.actHöheInZeilen > 1 Then Me.Height = datenFormatierung.actHöheInZeilen * applikationUI.actStyleset.actHöhe

        Catch ex As Exception
            showError(ex)
        End Try

    End Sub

    Public Sub updateTooltip(tooltip As String)

        Try

            If actLabel Is Nothing = True Then Exit Sub
            ' An empty string removes the tooltip instead of showing an empty one.
            If tooltip = "" Then
                actLabel.ToolTip = Nothing
            Else
                actLabel.ToolTip = tooltip
            End If

        Catch ex As Exception
            showError(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Needs actLabel; without a label the resulting error goes to showError and an empty string is
    ''' returned.
    ''' </summary>
    Public Function getActTooltip() As String
        Dim tooltip As String = ""

        Try

            tooltip = actLabel.getText
            Dim datenTooltip As String = actTextelement.getAnzeigeText
            If datenTooltip <> "" Then
                ' The colon is added only when missing: label 'Kunde' or 'Kunde:' with value
                ' 'Meier' both give 'Kunde: Meier', and an empty value leaves just the label text.
                If tooltip <> "" AndAlso tooltip.EndsWith(":") = False Then tooltip &= ":"
                tooltip &= " " & datenTooltip
            End If

            If actShowDatensatzAnzeigen = True Then
                tooltip &= " (Mit Doppelklick öffnen)"
            End If

        Catch ex As Exception
            showError(ex)
        End Try

        getActTooltip = tooltip

    End Function

    Public Sub free()

        Try

            actTextelement.free()

        Catch ex As Exception
            showError(ex)
        End Try

    End Sub

    Private Sub actLabel_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs) Handles actLabel.MouseDoubleClick

        Try

            Dim format As ClassTextelementFormatierung = actTextelement.actFormatierung
            ' The conditions are checked again here and the open right is added, because the
            ' constructor's flag only drives the tooltip hint.
            If format.actApplikationUI.actSupportDatensatzAnzeigen = False Then Exit Sub
            If format.actAuswahllisteDef Is Nothing = True OrElse format.actAuswahllisteDef.actIDObjekt = "" Then Exit Sub
            Dim app As ClassApplikation = format.actApplikationUI.actApplikation
            Dim objDef As ClassObjektDefinition = app.getObjektDefinition(format.actAuswahllisteDef.actIDObjekt)
            If objDef Is Nothing = True Then Exit Sub
            If objDef.actIsSystemObjekt = True OrElse app.getRechtÖffnen(objDef) = False Then Exit Sub
            ' The field's value is taken as the ID of the record to open; an empty value opens
            ' nothing.
            Dim ID As String = ModulDatentypenSystem.nzStr(actTextelement.getValueX)
            If ID = "" Then Exit Sub

            Dim zeile As ClassObjektRecord
            ' Without a record behind the field, a record is built from the definition and the ID;
            ' otherwise the row linked via actGebundenAn is fetched from the existing record.
            If actTextelement.actRecord Is Nothing = True Then
                zeile = ModulObjektRecordset.newObjektRecord(app, objDef, ID)
            Else
                zeile = actTextelement.actRecord.getObjektZeile(format.actGebundenAn)
            End If

            Call format.actApplikationUI.raiseDatensatzAnzeigen(format.actBezeichnung, zeile)
            ' Marks the double-click as handled so it is not routed further.
            e.Handled = True

        Catch ex As Exception
            showError(ex)
        End Try

    End Sub

    Private Sub actTextelement_changedx() Handles actTextelement.changedx

        Try

            If actFixedTooltip = True Then Exit Sub
            Call updateTooltip(getActTooltip())

        Catch ex As Exception
            showError(ex)
        End Try

    End Sub

    Private Sub actLabel_MouseDown(sender As Object, e As MouseButtonEventArgs) Handles actLabel.MouseDown

        Try

            ' A click on the label moves keyboard focus to the value field.
            actTextelement.Focus()

        Catch ex As Exception
            showError(ex)
        End Try

    End Sub

End Class
