' Stand-in for Actipro "Ribbon for WPF" (ActiproSoftware.Windows.Controls.Ribbon, .Ribbon.Controls,
' ActiproSoftware.Windows.Themes): a small ribbon built on WPF's own controls. The ribbon is a DockPanel
' with an application button (its menu is a ContextMenu) and a TabControl; a tab holds its groups in a
' horizontal StackPanel, a group is a GroupBox; buttons are Buttons with image and label; popup and split
' buttons show their PopupContent in a Popup. Key tips are WPF access keys. Only what velreLio uses.

Namespace ActiproSoftware.Windows

    Public Class CancelRoutedEventArgs
        Inherits RoutedEventArgs

        Public Sub New(routedEvent As RoutedEvent, source As Object)
            MyBase.New(routedEvent, source)
        End Sub

        Public Property Cancel As Boolean
    End Class

End Namespace

Namespace ActiproSoftware.Windows.Controls

    ''' <summary>The same arguments under the Controls namespace, where ClassRibbonDropDownButton finds them.</summary>
    Public Class CancelRoutedEventArgs
        Inherits ActiproSoftware.Windows.CancelRoutedEventArgs

        Public Sub New(routedEvent As RoutedEvent, source As Object)
            MyBase.New(routedEvent, source)
        End Sub
    End Class

End Namespace

Namespace ActiproSoftware.Windows.Themes

    Public NotInheritable Class ThemeManager
        ''' <summary>Actipro's themes are not available; the element keeps WPF's own theme. The name is kept.</summary>
        Public Shared ReadOnly ThemeProperty As DependencyProperty =
            DependencyProperty.RegisterAttached("Theme", GetType(String), GetType(ThemeManager), New PropertyMetadata(""))

        Public Shared Sub SetTheme(element As DependencyObject, value As String)
            element.SetValue(ThemeProperty, value)
        End Sub

        Public Shared Function GetTheme(element As DependencyObject) As String
            Return CStr(element.GetValue(ThemeProperty))
        End Function
    End Class

End Namespace

Namespace ActiproSoftware.Windows.Controls.Ribbon

    Public Enum QuickAccessToolBarLocation
        Above
        Below
    End Enum

    Public Class Ribbon
        Inherits DockPanel

        Private ReadOnly tabControl As New TabControl
        Private ReadOnly applicationButton As New System.Windows.Controls.Button With {.Visibility = Visibility.Collapsed, .Padding = New Thickness(4)}
        Private actApplicationMenu As Controls.ApplicationMenu

        Public Sub New()
            DockPanel.SetDock(applicationButton, Dock.Left)
            applicationButton.VerticalAlignment = VerticalAlignment.Top
            Children.Add(applicationButton)
            Children.Add(tabControl)
            AddHandler applicationButton.Click, Sub()
                                                    If actApplicationMenu Is Nothing Then Return
                                                    actApplicationMenu.PlacementTarget = applicationButton
                                                    actApplicationMenu.Placement = PlacementMode.Bottom
                                                    actApplicationMenu.IsOpen = True
                                                End Sub
        End Sub

        Public Property ApplicationMenu As Controls.ApplicationMenu
            Get
                Return actApplicationMenu
            End Get
            Set(value As Controls.ApplicationMenu)
                actApplicationMenu = value
                applicationButton.ContextMenu = value
            End Set
        End Property

        ''' <summary>Actipro's "scenic" (Office 2010) layout; this ribbon has one layout only.</summary>
        Public Property UseScenicLayout As Boolean

        Public Property ApplicationButtonImageSource As ImageSource
            Get
                Dim bild = TryCast(applicationButton.Content, Image)
                Return If(bild Is Nothing, Nothing, bild.Source)
            End Get
            Set(value As ImageSource)
                applicationButton.Content = New Image With {.Source = value, .Width = 32, .Height = 32}
            End Set
        End Property

        Public Property ApplicationButtonScreenTipHeader As String
            Get
                Return CStr(applicationButton.ToolTip)
            End Get
            Set(value As String)
                applicationButton.ToolTip = value
            End Set
        End Property

        Public Property IsApplicationButtonVisible As Boolean
            Get
                Return applicationButton.Visibility = Visibility.Visible
            End Get
            Set(value As Boolean)
                applicationButton.Visibility = If(value, Visibility.Visible, Visibility.Collapsed)
            End Set
        End Property

        ''' <summary>The title bar belongs to the host window here; the flag is kept for it.</summary>
        Public Property IsTitleBarAreaVisible As Boolean = True

        ''' <summary>This ribbon has no quick access toolbar; the place is kept.</summary>
        Public Property QuickAccessToolBarLocation As QuickAccessToolBarLocation

        Public ReadOnly Property Tabs As ItemCollection
            Get
                Return tabControl.Items
            End Get
        End Property

        Public Property SelectedTab As Controls.Tab
            Get
                Return TryCast(tabControl.SelectedItem, Controls.Tab)
            End Get
            Set(value As Controls.Tab)
                tabControl.SelectedItem = value
            End Set
        End Property
    End Class

End Namespace

Namespace ActiproSoftware.Windows.Controls.Ribbon.Controls

    Public Class ExecuteRoutedEventArgs
        Inherits RoutedEventArgs

        Public Sub New(routedEvent As RoutedEvent, source As Object)
            MyBase.New(routedEvent, source)
        End Sub
    End Class

    ''' <summary>Builds the content of a ribbon control: image over (large) or before (small) the label.</summary>
    Friend Module RibbonInhalt
        Friend Function neuerInhalt(label As String, bild As ImageSource, gross As Boolean) As Object
            Dim panel As New StackPanel With {.Orientation = If(gross, Orientation.Vertical, Orientation.Horizontal)}
            If bild IsNot Nothing Then
                panel.Children.Add(New Image With {.Source = bild, .Width = If(gross, 32, 16), .Height = If(gross, 32, 16), .Margin = New Thickness(2)})
            End If
            panel.Children.Add(New AccessText With {.Text = label, .HorizontalAlignment = HorizontalAlignment.Center, .VerticalAlignment = VerticalAlignment.Center, .Margin = New Thickness(2, 0, 2, 0)})
            Return panel
        End Function

        ''' <summary>A key tip is a WPF access key (Alt + text).</summary>
        Friend Sub setzeKeyTip(element As IInputElement, alterText As String, neuerText As String)
            If Not String.IsNullOrEmpty(alterText) Then System.Windows.Input.AccessKeyManager.Unregister(alterText, element)
            If Not String.IsNullOrEmpty(neuerText) Then System.Windows.Input.AccessKeyManager.Register(neuerText, element)
        End Sub
    End Module

    Public Class ApplicationMenu
        Inherits ContextMenu

        Public Property KeyTipAccessText As String
    End Class

    Public Class Tab
        Inherits TabItem

        Private ReadOnly gruppen As New StackPanel With {.Orientation = Orientation.Horizontal}
        Private actKeyTip As String = ""

        Public Sub New()
            Content = gruppen
        End Sub

        Public Property Label As String
            Get
                Return CStr(Header)
            End Get
            Set(value As String)
                Header = value
            End Set
        End Property

        Public Property KeyTipAccessText As String
            Get
                Return actKeyTip
            End Get
            Set(value As String)
                setzeKeyTip(Me, actKeyTip, value)
                actKeyTip = value
            End Set
        End Property

        Public ReadOnly Property Items As UIElementCollection
            Get
                Return gruppen.Children
            End Get
        End Property

        Protected Overrides Sub OnAccessKey(e As System.Windows.Input.AccessKeyEventArgs)
            IsSelected = True
        End Sub
    End Class

    Public Class Group
        Inherits GroupBox

        ''' <summary>
        ''' Controls wrap to a new row inside the group when space runs short. Actipro's groups
        ''' instead shrink their controls to smaller variants and finally collapse into a popup
        ''' button.
        ''' </summary>
        Private ReadOnly elemente As New WrapPanel With {.Orientation = Orientation.Horizontal}

        Public Sub New()
            Content = elemente
        End Sub

        Public Property Label As String
            Get
                Return CStr(Header)
            End Get
            Set(value As String)
                Header = value
            End Set
        End Property

        ''' <summary>Groups take no key tip of their own; the text is kept.</summary>
        Public Property KeyTipAccessText As String

        Public ReadOnly Property Items As UIElementCollection
            Get
                Return elemente.Children
            End Get
        End Property
    End Class

    Public Class Menu
        Inherits ItemsControl
    End Class

    Public Class Button
        Inherits System.Windows.Controls.Button

        Private actLabel As String = ""
        Private actKeyTip As String = ""
        Private actBildGross As ImageSource
        Private actBildKlein As ImageSource

        Public Shadows Event Click As EventHandler(Of ExecuteRoutedEventArgs)

        Public Property Label As String
            Get
                Return actLabel
            End Get
            Set(value As String)
                actLabel = value
                erneuereInhalt()
            End Set
        End Property

        Public Property KeyTipAccessText As String
            Get
                Return actKeyTip
            End Get
            Set(value As String)
                setzeKeyTip(Me, actKeyTip, value)
                actKeyTip = value
            End Set
        End Property

        Public Property ImageSourceLarge As ImageSource
            Get
                Return actBildGross
            End Get
            Set(value As ImageSource)
                actBildGross = value
                erneuereInhalt()
            End Set
        End Property

        Public Property ImageSourceSmall As ImageSource
            Get
                Return actBildKlein
            End Get
            Set(value As ImageSource)
                actBildKlein = value
                erneuereInhalt()
            End Set
        End Property

        Private Sub erneuereInhalt()
            ' Whenever a large image is set, it is used and the label sits below it. The small
            ' image appears only when there is no large one. Actipro instead picks the image by
            ' the variant size the ribbon gives the button.
            Content = neuerInhalt(actLabel, If(actBildGross, actBildKlein), actBildGross IsNot Nothing)
        End Sub

        Protected Overrides Sub OnClick()
            MyBase.OnClick()
            RaiseEvent Click(Me, New ExecuteRoutedEventArgs(ButtonBase.ClickEvent, Me))
        End Sub
    End Class

    Public Class CheckBox
        Inherits System.Windows.Controls.CheckBox

        Private actLabel As String = ""
        Private actBildGross As ImageSource

        Public Property Label As String
            Get
                Return actLabel
            End Get
            Set(value As String)
                actLabel = value
                Content = neuerInhalt(actLabel, actBildGross, False)
            End Set
        End Property

        Public Property ImageSourceLarge As ImageSource
            Get
                Return actBildGross
            End Get
            Set(value As ImageSource)
                actBildGross = value
                Content = neuerInhalt(actLabel, actBildGross, False)
            End Set
        End Property
    End Class

    ''' <summary>A button that opens its PopupContent below itself.</summary>
    Public Class PopupButton
        Inherits System.Windows.Controls.Button

        Private ReadOnly popup As New Popup With {.StaysOpen = False, .Placement = PlacementMode.Bottom}
        Private ReadOnly popupRahmen As New Border With {.BorderThickness = New Thickness(1), .BorderBrush = Brushes.Gray, .Background = SystemColors.MenuBrush}
        Private actLabel As String = ""
        Private actKeyTip As String = ""
        Private actBildGross As ImageSource

        Public Event PopupOpening As EventHandler(Of ActiproSoftware.Windows.Controls.CancelRoutedEventArgs)
        Public Event PopupOpened As RoutedEventHandler

        Public Sub New()
            popup.Child = popupRahmen
            popup.PlacementTarget = Me
        End Sub

        Public Property Label As String
            Get
                Return actLabel
            End Get
            Set(value As String)
                actLabel = value
                erneuereInhalt()
            End Set
        End Property

        Public Property KeyTipAccessText As String
            Get
                Return actKeyTip
            End Get
            Set(value As String)
                setzeKeyTip(Me, actKeyTip, value)
                actKeyTip = value
            End Set
        End Property

        Public Property ImageSourceLarge As ImageSource
            Get
                Return actBildGross
            End Get
            Set(value As ImageSource)
                actBildGross = value
                erneuereInhalt()
            End Set
        End Property

        Public Property PopupContent As Object
            Get
                Return popupRahmen.Child
            End Get
            Set(value As Object)
                popupRahmen.Child = DirectCast(value, UIElement)
            End Set
        End Property

        ''' <summary>When True, the button is disabled while its PopupContent is disabled.</summary>
        Public Property AutoDisableWhenPopupContentIsDisabled As Boolean = True

        Private Sub erneuereInhalt()
            Content = baueInhalt(neuerInhalt(actLabel, actBildGross, actBildGross IsNot Nothing))
        End Sub

        Protected Overridable Function baueInhalt(inhalt As Object) As Object
            Return inhalt
        End Function

        Protected Sub öffnePopup()
            If popupRahmen.Child Is Nothing Then Return
            If AutoDisableWhenPopupContentIsDisabled AndAlso Not popupRahmen.Child.IsEnabled Then Return
            Dim e As New ActiproSoftware.Windows.Controls.CancelRoutedEventArgs(ButtonBase.ClickEvent, Me)
            RaiseEvent PopupOpening(Me, e)
            If e.Cancel Then Return
            popup.IsOpen = True
            RaiseEvent PopupOpened(Me, New RoutedEventArgs(ButtonBase.ClickEvent, Me))
        End Sub

        Protected Overrides Sub OnClick()
            öffnePopup()
        End Sub

        ''' <summary>Called when the key tip is used; opens the popup. Returns True if handled.</summary>
        Protected Overridable Function OnKeyTipAccessed(KeyTipAccessText As String) As Boolean
            öffnePopup()
            Return True
        End Function

        Protected Overrides Sub OnAccessKey(e As System.Windows.Input.AccessKeyEventArgs)
            OnKeyTipAccessed(e.Key)
        End Sub
    End Class

    ''' <summary>A button with a main part (Click) and an arrow part that opens the popup.</summary>
    Public Class SplitButton
        Inherits PopupButton

        Private ReadOnly pfeil As New ToggleButton With {.Content = "▾", .Padding = New Thickness(2, 0, 2, 0), .Focusable = False}

        Public Shadows Event Click As EventHandler(Of ExecuteRoutedEventArgs)

        Public Sub New()
            AddHandler pfeil.Click, Sub(s, e)
                                        pfeil.IsChecked = False
                                        e.Handled = True
                                        öffnePopup()
                                    End Sub
        End Sub

        Protected Overrides Function baueInhalt(inhalt As Object) As Object
            Dim teile As New DockPanel
            If pfeil.Parent IsNot Nothing Then DirectCast(pfeil.Parent, Panel).Children.Remove(pfeil)
            DockPanel.SetDock(pfeil, Dock.Right)
            teile.Children.Add(pfeil)
            teile.Children.Add(DirectCast(inhalt, UIElement))
            Return teile
        End Function

        Protected Overrides Sub OnClick()
            RaiseEvent Click(Me, New ExecuteRoutedEventArgs(ButtonBase.ClickEvent, Me))
        End Sub
    End Class

End Namespace
