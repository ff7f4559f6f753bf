' Wraps Actipro ribbon controls so that each one is configured and placed in its parent just by
' being constructed. The types are a split button that sits in a group or inside another split
' button's menu, a plain button item and a check box item. Each constructor sets the label,
' keytip, tooltip and large icon, then adds the control to the parent's item list. A split
' button's PopupContent is a new Menu, and every item constructor, clear and count cast that
' PopupContent to Menu. Clicks, keytips and popup openings are passed on as the ClickX and
' SubmenuOpenedX events.
Option Compare Text

Imports System.Windows
Imports System.Windows.Controls
Imports ActiproSoftware.Windows.Controls.Ribbon
Imports ActiproSoftware.Windows.Controls.Ribbon.Controls
Imports dalteVio
Imports elteTra

''' <summary>
''' Split button that can be a top-level button in a ribbon group or a nested entry in another split
''' button's menu, and can itself hold child items.
''' </summary>
Public Class ClassRibbonSplitButton
    Inherits SplitButton
    Public Event SubmenuOpenedX()
    Public Event ClickX()
    ''' <summary>
    ''' When True, a keytip on this button raises ClickX as if the main part were clicked; when
    ''' False the base class handles the keytip.
    ''' </summary>
    Private keytipOnMainButton As Boolean
    Public Sub New(ByVal group As ClassRibbonGroup, ByVal btnText As String, ByVal bildIndex As String, Optional ByVal tooltipInfo As String = "",
                   Optional ByVal keytipAccessText As String = "", Optional ByVal keytipOnMainButtton As Boolean = True)
        Try
            Me.Label = btnText
            Me.KeyTipAccessText = keytipAccessText
            Me.keytipOnMainButton = keytipOnMainButtton
            setTooltipTime(Me)

            If tooltipInfo <> "" Then Me.ToolTip = tooltipInfo

            If bildIndex <> "" Then Me.ImageSourceLarge = ModulIcons.getIcon(bildIndex)

            ' Keeps the split button from disabling itself when its popup content is disabled, so
            ' the main button part stays usable.
            Me.AutoDisableWhenPopupContentIsDisabled = False


            ' The child item constructors, clear and count cast PopupContent to Menu, so it must
            ' stay a Menu or those casts fail.
            Me.PopupContent = New ActiproSoftware.Windows.Controls.Ribbon.Controls.Menu

            ' Added to the group last, so if an earlier step throws, the error goes to showError
            ' and the button is never placed.
            group.Items.Add(Me)
        Catch ex As Exception
            ModulMeldung.showError(ex)
        End Try
    End Sub


    ''' <summary>
    ''' Nested variant: this split button becomes an entry in the parent split button's menu, after
    ''' an optional separator.
    ''' </summary>
    Public Sub New(ByVal dropDownButton As ClassRibbonSplitButton, ByVal btnText As String, ByVal bildIndex As String,
                   Optional ByVal tooltipInfo As String = "",
                   Optional ByVal withSeparator As Boolean = False,
                   Optional ByVal keytipAccessText As String = "", Optional ByVal keytipOnMainButtton As Boolean = True)
        Try
            Me.Label = btnText
            Me.KeyTipAccessText = keytipAccessText
            Me.keytipOnMainButton = keytipOnMainButtton
            setTooltipTime(Me)

            If tooltipInfo <> "" Then Me.ToolTip = tooltipInfo

            If bildIndex <> "" Then Me.ImageSourceLarge = ModulIcons.getIcon(bildIndex)

            Me.AutoDisableWhenPopupContentIsDisabled = False

            Me.PopupContent = New ActiproSoftware.Windows.Controls.Ribbon.Controls.Menu

            If withSeparator Then
                ' The separator goes in before this button, so it shows directly above it in the
                ' parent menu.
                CType(dropDownButton.PopupContent, ActiproSoftware.Windows.Controls.Ribbon.Controls.Menu).Items.Add(New System.Windows.Controls.Separator)
            End If
            CType(dropDownButton.PopupContent, ActiproSoftware.Windows.Controls.Ribbon.Controls.Menu).Items.Add(Me)
        Catch ex As Exception
            ModulMeldung.showError(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Returning True tells the ribbon that the keytip was handled here, so the base keytip
    ''' behaviour is skipped.
    ''' </summary>
    Protected Overrides Function OnKeyTipAccessed(ByVal KeyTipAccessText As String) As Boolean
        If keytipOnMainButton Then
            RaiseEvent ClickX()
            Return True
        Else
            Return MyBase.OnKeyTipAccessed(KeyTipAccessText)
        End If
    End Function

    ''' <summary>
    ''' Raised before the popup appears, so handlers that change the menu items do so before the
    ''' user sees the menu.
    ''' </summary>
    Private Sub ClassRibbonSplitButton_PopupOpening(sender As System.Object, e As ActiproSoftware.Windows.CancelRoutedEventArgs) Handles Me.PopupOpening
        Try
            RaiseEvent SubmenuOpenedX()
        Catch ex As Exception
            ModulMeldung.showError(ex)
        End Try
    End Sub

    Private Sub ClassRibbonSplitButton_Click(sender As Object, e As RoutedEventArgs) Handles Me.Click
        Try
            ' Marking the event handled stops the routed Click from bubbling to enclosing
            ' elements, such as an outer split button's menu.
            e.Handled = True
            RaiseEvent ClickX()
        Catch ex As Exception
            ModulMeldung.showError(ex)
        End Try
    End Sub
    Public Property tooltipX As String
        Get
            ' The getter passes the ToolTip object through nzStr rather than returning it
            ' directly.
            Return nzStr(Me.ToolTip)
        End Get
        Set(ByVal value As String)
            Me.ToolTip = value
        End Set
    End Property
    Public Property text As String
        Get
            Return MyBase.Label
        End Get
        Set(ByVal value As String)
            MyBase.Label = value
        End Set
    End Property

    ''' <summary>
    ''' Removes every menu entry, separators included.
    ''' </summary>
    Public Sub clear()
        Try
            CType(Me.PopupContent, ActiproSoftware.Windows.Controls.Ribbon.Controls.Menu).Items.Clear()
        Catch ex As Exception
            ModulMeldung.showError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Counts separators as entries, so a first item plus a second item added with withSeparator
    ''' gives 3; if the cast fails, the error goes to showError and 0 is returned.
    ''' </summary>
    Public Function count() As Integer
        count = 0
        Try
            count = CType(Me.PopupContent, ActiproSoftware.Windows.Controls.Ribbon.Controls.Menu).Items.Count
        Catch ex As Exception
            ModulMeldung.showError(ex)
        End Try
    End Function
End Class

''' <summary>
''' Menu entry button that adds itself to a parent's popup Menu. The two constructors differ only in
''' the type of parent they accept, and neither catches exceptions, so a failed cast reaches the
''' caller.
''' </summary>
Public Class ClassRibbonDropDownButtonItem
    Inherits ActiproSoftware.Windows.Controls.Ribbon.Controls.Button
    Public Event ClickX()
    Public Sub New(ByVal dropDownButton As ClassRibbonDropDownButton, ByVal btnText As String, ByVal bildIndex As String,
                   Optional ByVal tooltipInfo As String = "",
                   Optional ByVal withSeparator As Boolean = False,
                   Optional ByVal keyTipAccessText As String = "")
        Me.Label = btnText
        Me.KeyTipAccessText = keyTipAccessText
        setTooltipTime(Me)

        If tooltipInfo <> "" Then Me.ToolTip = tooltipInfo

        If bildIndex <> "" Then Me.ImageSourceLarge = ModulIcons.getIcon(bildIndex)

        If withSeparator Then
            CType(dropDownButton.PopupContent, ActiproSoftware.Windows.Controls.Ribbon.Controls.Menu).Items.Add(New System.Windows.Controls.Separator)
        End If
        CType(dropDownButton.PopupContent, ActiproSoftware.Windows.Controls.Ribbon.Controls.Menu).Items.Add(Me)
    End Sub

    Public Sub New(ByVal dropDownButton As ClassRibbonSplitButton, ByVal btnText As String, ByVal bildIndex As String,
                   Optional ByVal tooltipInfo As String = "",
                   Optional ByVal withSeparator As Boolean = False,
                   Optional ByVal keyTipAccessText As String = "")
        Me.Label = btnText
        Me.KeyTipAccessText = keyTipAccessText
        setTooltipTime(Me)

        If tooltipInfo <> "" Then Me.ToolTip = tooltipInfo

        If bildIndex <> "" Then Me.ImageSourceLarge = ModulIcons.getIcon(bildIndex)

        If withSeparator Then
            CType(dropDownButton.PopupContent, ActiproSoftware.Windows.Controls.Ribbon.Controls.Menu).Items.Add(New System.Windows.Controls.Separator)
        End If
        CType(dropDownButton.PopupContent, ActiproSoftware.Windows.Controls.Ribbon.Controls.Menu).Items.Add(Me)
    End Sub
    Private Sub ClassRibbonDropDownButtonItem_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles Me.Click
        Try
            ' Handled stops the click from bubbling further; callers use ClickX instead.
            e.Handled = True
            RaiseEvent ClickX()
        Catch ex As Exception
            ModulMeldung.showError(ex)
        End Try
    End Sub
End Class

''' <summary>
''' Check box menu entry. In multi-select mode, clicking its image or pressing Space toggles the
''' check without raising ClickX.
''' </summary>
Public Class ClassRibbonDropDownCheckboxItem
    Inherits ActiproSoftware.Windows.Controls.Ribbon.Controls.CheckBox
    Public Event ClickX()
    ''' <summary>
    ''' Chooses between toggling in place (True) and reporting every click through ClickX (False).
    ''' </summary>
    Private actMultiSelekt As Boolean
    Public Sub New(ByVal dropDownButton As ClassRibbonDropDownButton, ByVal btnText As String, ByVal bildIndex As String,
                   Optional ByVal tooltipInfo As String = "",
                   Optional ByVal withSeparator As Boolean = False,
                   Optional ByVal multiSelekt As Boolean = False)


        Me.actMultiSelekt = multiSelekt


        Me.Label = btnText
        setTooltipTime(Me)

        If tooltipInfo <> "" Then Me.ToolTip = tooltipInfo

        If bildIndex <> "" Then Me.ImageSourceLarge = ModulIcons.getIcon(bildIndex)

        If withSeparator Then
            CType(dropDownButton.PopupContent, ActiproSoftware.Windows.Controls.Ribbon.Controls.Menu).Items.Add(New System.Windows.Controls.Separator)
        End If
        CType(dropDownButton.PopupContent, ActiproSoftware.Windows.Controls.Ribbon.Controls.Menu).Items.Add(Me)
    End Sub

    Private Sub ClassRibbonDropDownCheckboxItem_PreviewMouseDown(sender As System.Object, e As System.Windows.Input.MouseButtonEventArgs) Handles Me.PreviewMouseDown

        Try
            ' The test is on the exact runtime type, so only a press whose original source is an
            ' Image toggles; a press on the label raises ClickX instead.
            If actMultiSelekt AndAlso
                e.OriginalSource.GetType() Is GetType(System.Windows.Controls.Image) Then
                ' Handled stops the base check box from also handling this press, so IsChecked
                ' changes once, here.
                e.Handled = True
                Me.IsChecked = Not Me.IsChecked
            Else
                RaiseEvent ClickX()
            End If
        Catch ex As Exception
            ModulMeldung.showError(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Enter always raises ClickX; Space toggles only in multi-select mode and otherwise falls
    ''' through to the base check box.
    ''' </summary>
    Private Sub ClassRibbonDropDownCheckboxItem_KeyDown(sender As System.Object, e As System.Windows.Input.KeyEventArgs) Handles Me.PreviewKeyDown
        Try
            Select Case e.Key
                Case System.Windows.Input.Key.Enter
                    e.Handled = True
                    RaiseEvent ClickX()
                Case System.Windows.Input.Key.Space
                    If actMultiSelekt Then
                        e.Handled = True
                        Me.IsChecked = Not Me.IsChecked
                    End If
            End Select
        Catch ex As Exception
            ModulMeldung.showError(ex)
        End Try
    End Sub
End Class
