' Wraps a ribbon button that places itself as soon as it is constructed: either straight into the
' ribbon's application menu, or into the popup menu of a split menu item. Clicks are passed on as
' a ClickX event with no parameters, so callers need not deal with the library's routed event
' arguments. Both constructors set the label, key tip, tooltip timing and small image in the same
' way. An exception at any step goes to showError and can leave the item only partly configured.
Option Compare Text
Imports ActiproSoftware.Windows.Controls.Ribbon.Controls
Imports dalteVio
Imports elteTra

''' <summary>AppMenuItem</summary>
Public Class ClassRibbonApplicationMenuItem
    Inherits Button
    ''' <summary>Dient zur Durchreichung des Klick-Events zur aufrufenden Klasse.</summary>
    ''' <remarks>Dadurch wird erreicht, dass ohne Kenntnis des internen Aufbaus eine Ereignisbehandlung</remarks>
    Public Event ClickX()
    Public Sub New(ByVal rib As ClassRibbon, ByVal btnText As String, ByVal bildIndex As String, Optional ByVal tooltipInfo As String = "", Optional ByVal withSeparator As Boolean = False, Optional ByVal keyTipAccessText As String = "")
        MyBase.New()
        Try
            Me.Label = btnText
            Me.KeyTipAccessText = keyTipAccessText
            setTooltipTime(Me)
            If tooltipInfo <> "" Then
                Me.ToolTip = tooltipInfo
            End If
            If bildIndex <> "" Then
                Me.ImageSourceSmall = ModulIcons.getIcon(bildIndex)
            End If
            If withSeparator = True Then
                ' The separator is added before the item itself, so it appears directly above this
                ' entry.
                rib.addAppMenuSeparator()
            End If
            rib.ApplicationMenu.Items.Add(Me)
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub
    Public Sub New(ByVal vater As ClassRibbonApplicationSplitMenuItem, ByVal btnText As String, ByVal bildIndex As String, Optional ByVal tooltipInfo As String = "", Optional keyTipAccessText As String = "")
        MyBase.New()
        Try
            Me.Label = btnText
            Me.KeyTipAccessText = keyTipAccessText
            setTooltipTime(Me)
            If tooltipInfo <> "" Then
                Me.ToolTip = tooltipInfo
            End If
            If bildIndex <> "" Then
                Me.ImageSourceSmall = ModulIcons.getIcon(bildIndex)
            End If
            ' The parent's PopupContent must be a Menu, which the split menu item's constructor
            ' creates; otherwise the cast throws and this item is never added.
            CType(vater.PopupContent, Menu).Items.Add(Me)
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub
    Private Sub ClassRibbonApplicationMenuItem_Click(ByVal sender As Object, ByVal e As ActiproSoftware.Windows.Controls.Ribbon.Controls.ExecuteRoutedEventArgs) Handles Me.Click
        Try
            ' Marking the routed event handled keeps the click from bubbling further up to
            ' enclosing controls.
            e.Handled = True
            RaiseEvent ClickX()
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

End Class
