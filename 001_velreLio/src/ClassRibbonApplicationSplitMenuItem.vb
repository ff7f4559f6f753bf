' Builds a split button in the ribbon's application menu whose dropdown is a Menu; child menu
' items add themselves to that Menu. A click on the main part raises ClickX. Accessing its key tip
' also raises ClickX when keytipOnMainButton is set. Opening the popup raises SubmenuOpenedX.
' clear and count both depend on PopupContent still holding the Menu created in the constructor.
Option Compare Text
Imports ActiproSoftware.Windows.Controls.Ribbon.Controls
Imports System.Windows
Imports dalteVio
Imports elteTra

''' <summary>AppSplitMenuItem</summary>
''' <remarks>Diese Klasse dient nur zur Deklaration des Menue-Objekts vom Type splitbutton<br></br>
''' Anschließend erfolgt für jeden Menüpunkt ein <see cref="ClassRibbonApplicationMenuItem">new ClassRibbonApplicationMenuItem</see></remarks>
Public Class ClassRibbonApplicationSplitMenuItem
    Inherits SplitButton
    ''' <summary>Dient zur Durchreichung des Klick-Events zur aufrufenden Klasse.</summary>
    ''' <remarks>Dadurch wird erreicht, dass ohne Kenntnis des internen Aufbaus eine Ereignisbehandlung</remarks>
    Public Event ClickX()
    Public Event SubmenuOpenedX()
    ''' <summary>
    ''' When True, using this item's key tip acts like clicking the main button instead of going
    ''' through the base key tip handling.
    ''' </summary>
    Private keytipOnMainButton As Boolean

    Public Sub New(ByVal rib As ClassRibbon, ByVal btnText As String, ByVal bildIndex As String, Optional ByVal tooltipInfo As String = "", Optional ByVal withSeparator As Boolean = False, Optional ByVal keyTipAccessText As String = "", Optional ByVal keytipOnMainButton As Boolean = True)
        MyBase.New()
        Try
            Me.Label = btnText
            Me.KeyTipAccessText = keyTipAccessText
            Me.keytipOnMainButton = keytipOnMainButton
            setTooltipTime(Me)
            If tooltipInfo <> "" Then
                Me.ToolTip = tooltipInfo
            End If
            If bildIndex <> "" Then
                Me.ImageSourceLarge = ModulIcons.getIcon(bildIndex)
            End If
            ' The Menu must exist before any ClassRibbonApplicationMenuItem is constructed with
            ' this item as its parent, because that constructor casts PopupContent to Menu.
            Me.PopupContent = New Menu
            If withSeparator = True Then
                rib.addAppMenuSeparator()
            End If
            rib.ApplicationMenu.Items.Add(Me)
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    ''' <summary>
    ''' Returning True reports the key tip as handled and skips the base behaviour; with the
    ''' constructor default of True, key tip access always raises ClickX.
    ''' </summary>
    Protected Overrides Function OnKeyTipAccessed(KeyTipAccessText As String) As Boolean
        If keytipOnMainButton Then
            RaiseEvent ClickX()
            Return True
        End If

        Return MyBase.OnKeyTipAccessed(KeyTipAccessText)
    End Function

    Private Sub ClassRibbonApplicationSplitMenuItem_Click(ByVal sender As Object, ByVal e As ExecuteRoutedEventArgs) Handles Me.Click
        Try
            e.Handled = True
            RaiseEvent ClickX()
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    Private Sub ClassRibbonApplicationMenuItem_SubmenuOpened(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles Me.PopupOpened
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
        ' Starts at 0, so if the cast or lookup fails the error is shown and 0 is returned.
        Dim liData As Integer = 0
        Try
            liData = CType(Me.PopupContent, Menu).Items.Count
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
        Return liData
    End Function
End Class
