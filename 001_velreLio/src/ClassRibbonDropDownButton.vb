' A dropdown-only ribbon button that adds itself to a group when constructed, with a Menu as popup
' content for entries added elsewhere. It raises no click event of its own. SubmenuOpenedX fires
' while the popup is opening, before it is shown. clear and count work on the Menu created in the
' constructor.
Option Compare Text
Imports ActiproSoftware.Windows.Controls
Imports ActiproSoftware.Windows.Controls.Ribbon.Controls
Imports System.Windows
Imports dalteVio
Imports elteTra

''' <summary>Wird als Schaltfläche mit Dropdown-Liste verwendet. entspricht einem splitbutton ohne klickbarem Main-Button</summary>
Public Class ClassRibbonDropDownButton
    Inherits PopupButton

    Public Event SubmenuOpenedX()
    Public Sub New(ByVal group As ClassRibbonGroup, ByVal btnText As String, ByVal bildIndex As String, Optional ByVal tooltipInfo As String = "", Optional keytipAccessText As String = "")
        MyBase.New()
        Try
            Me.Label = btnText
            Me.KeyTipAccessText = keytipAccessText
            setTooltipTime(Me)
            If tooltipInfo <> "" Then
                Me.ToolTip = tooltipInfo
            End If
            If bildIndex <> "" Then
                Me.ImageSourceLarge = ModulIcons.getIcon(bildIndex)
            End If
            Me.PopupContent = New Menu
            group.Items.Add(Me)
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub
    ''' <summary>
    ''' PopupOpening runs before the popup is displayed, so SubmenuOpenedX handlers can still change
    ''' the items that will appear; the cancel argument is left unchanged, so opening always
    ''' proceeds.
    ''' </summary>
    Private Sub ClassRibbonDropDownButton_PopupOpening(ByVal sender As Object, ByVal e As ActiproSoftware.Windows.CancelRoutedEventArgs) Handles Me.PopupOpening
        Try
            RaiseEvent SubmenuOpenedX()
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub
    Public Sub clear()
        Try
            CType(Me.PopupContent, Menu).Items.Clear()
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub
    Public Function count() As Integer
        ' Stays 0 when PopupContent is not a Menu or reading the count throws.
        Dim liData As Integer = 0
        Try
            liData = CType(Me.PopupContent, Menu).Items.Count
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
        Return liData
    End Function
End Class
