' A tree node built from WPF panels: a Border holding a vertical stack with a header row
' (open/close icon, optional checkbox, info panel with optional image and label) above an
' indented, initially collapsed panel of child nodes. Each node points to its owning ClassTreeview
' and its parent. The selection lives only in the tree's actSelectedItem, and each node recolours
' itself from it in updateSelektion. User-driven expansion passes through expandEx so listeners
' can veto it before doExpand swaps the icon and shows or hides the children. Focus on the info
' panel selects the node and forwards focus to the tree, and drag events are re-raised; the
' methods report exceptions through showError instead of throwing.
Option Compare Text

Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports elteTra.ModulMeldung
Imports dalteVio.ModulIcons

Public Class ClassTreeViewItem
    Inherits Border

    ''' <summary>
    ''' Owning tree; Nothing until add, insert or setTreeView assigns it, and Focus and the mouse
    ''' and focus handlers use it directly, so the item must be attached before it gets input.
    ''' </summary>
    Public actTreeView As ClassTreeview = Nothing
    ''' <summary>
    ''' Parent node, assigned by add and insert of the parent.
    ''' </summary>
    Public actVater As ClassTreeViewItem = Nothing
    Public actIsOrdner As Boolean
    ''' <summary>
    ''' Background passed to the constructor, restored by updateSelektion whenever this node is not
    ''' the selected one.
    ''' </summary>
    Public actOrgBackground As Brush
    Private actStackPanel As New StackPanel
    Public WithEvents actKopfPanelGesamt As New DockPanel
    Public WithEvents actInfoPanel As New DockPanel
    Protected WithEvents actOpenCloseImage As ClassImage
    ''' <summary>
    ''' Created only when the constructor gets flagCheckbox True; otherwise it stays Nothing.
    ''' </summary>
    Private WithEvents actCheckBox As CheckBox = Nothing
    Private actInfoImage As ClassImage = Nothing
    Public WithEvents actInfoLabel As ClassLabel
    ''' <summary>
    ''' Holds the child nodes; it starts collapsed to match actIsExpanded = False and is shown only
    ''' by doExpand(True).
    ''' </summary>
    Private actChildren As New StackPanel

    Public Event Expanded()
    Public Event Collapsed()
    ''' <summary>
    ''' Handlers set abbruch to True to skip both the folder toggle and the tree's double-click
    ''' notification.
    ''' </summary>
    Public Event MouseDoubleClick(ByRef abbruch As Boolean)
    Public Event Selected()
    Public Event Unselected()
    Public Event GotFocusEx()
    Public Event LostFocusEx()

    Public Event DragEnterEx(sender As Object, e As DragEventArgs)
    Public Event DragOverEx(sender As Object, e As DragEventArgs)
    Public Event DropEx(sender As Object, e As DragEventArgs)
    ''' <summary>
    ''' Raised by expandEx before a change; setting abbruch to True vetoes it, while a direct
    ''' doExpand call never raises it.
    ''' </summary>
    Public Event previewChangeExpanded(flagExpanding As Boolean, ByRef abbruch As Boolean)

    Private actIsExpanded As Boolean = False

    ''' <summary>
    ''' Builds the visual tree once; an empty bildIndex creates no image, and a later setImage call
    ''' can still add one.
    ''' </summary>
    Public Sub New(textStyle As ClassTextStyle, text As String, bildIndex As String, Optional flagOrdner As Boolean = False, Optional flagAllowDrop As Boolean = False, Optional hintergrund As Brush = Nothing, Optional flagCheckbox As Boolean = False)
        MyBase.New()
        Try
            actIsOrdner = flagOrdner
            actStackPanel.Orientation = Orientation.Vertical
            Me.Child = actStackPanel
            'Kopfpanel
            actStackPanel.Children.Add(actKopfPanelGesamt)
            'Open/Close-Button
            actOpenCloseImage = New ClassImage("treeview_close.ico", 16, 16, True)
            actOpenCloseImage.Margin = New Thickness(0, 0, 2, 0)
            actOpenCloseImage.Width = 12
            actOpenCloseImage.Height = 12
            ' Hidden rather than Collapsed keeps the 12-pixel slot, so labels of leaves line up
            ' with labels of folders.
            If actIsOrdner = False Then actOpenCloseImage.Visibility = Visibility.Hidden
            DockPanel.SetDock(actOpenCloseImage, Dock.Left)
            actKopfPanelGesamt.Children.Add(actOpenCloseImage)
            'optional: CheckBox
            If flagCheckbox Then
                actCheckBox = New CheckBox
                actCheckBox.Margin = New Thickness(0, 0, 2, 0)
                actCheckBox.VerticalAlignment = VerticalAlignment.Center
                DockPanel.SetDock(actCheckBox, Dock.Left)
                actKopfPanelGesamt.Children.Add(actCheckBox)
            End If
            'Info-Inhalt
            actInfoPanel.AllowDrop = flagAllowDrop
            actInfoPanel.Background = hintergrund
            actInfoPanel.Focusable = True
            actKopfPanelGesamt.Children.Add(actInfoPanel)
            ' setImage inserts at index 0, so the image docks left of the label added next.
            If bildIndex <> "" Then setImage(bildIndex)
            actInfoLabel = New ClassLabel(text, HorizontalAlignment.Left, textStyle, Nothing)
            actInfoPanel.Children.Add(actInfoLabel)
            'Kinderpanel
            actChildren.Orientation = Orientation.Vertical
            actChildren.Visibility = Visibility.Collapsed
            ' Children are indented by the toggle width plus its right margin: 12 + 2 = 14 pixels.
            actChildren.Margin = New Thickness(actOpenCloseImage.Width + 2, 0, 0, 0)
            actStackPanel.Children.Add(actChildren)
            actOrgBackground = hintergrund
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    '###################################################
    '«abstractTreeViewItem» Öffentliche Eigenschaften
    '###################################################

    Public ReadOnly Property IsSelected As Boolean
        Get
            ' A node not attached to a tree is never selected.
            If actTreeView Is Nothing Then
                Return False
            Else
                Return actTreeView.SelectedItem Is Me
            End If
        End Get
    End Property

    ''' <summary>
    ''' The tree performs the selection; on a detached node the call fails and the error is shown.
    ''' </summary>
    Public Sub selectItem(Optional bringIntoView As Boolean = False)
        Try
            actTreeView.doSelectItem(Me, bringIntoView)
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    Public Property IsExpanded As Boolean
        Get
            Return actIsExpanded
        End Get
        Set(value As Boolean)
            ' Only a real change is passed on, and it goes through expandEx, so the veto applies
            ' and leaf nodes ignore it.
            If actIsExpanded <> value Then expandEx(value)
        End Set
    End Property

    Private Sub expandEx(flag As Boolean)
        Dim ab As Boolean = False
        Try
            ' Leaf nodes never expand and raise no preview event.
            If actIsOrdner = False Then Exit Sub
            RaiseEvent previewChangeExpanded(flag, ab)
            If ab Then Exit Sub
            doExpand(flag)
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    ''' <summary>
    ''' Sets state, icon and child visibility without asking previewChangeExpanded, and raises
    ''' Expanded or Collapsed even when the state was already the same.
    ''' </summary>
    Public Sub doExpand(flag As Boolean)
        Try
            If actIsOrdner = False Then Exit Sub
            actIsExpanded = flag
            actOpenCloseImage.Visibility = Visibility.Visible
            If flag Then
                actOpenCloseImage.Source = getIcon("treeview_open.ico")
                actChildren.Visibility = Visibility.Visible
                RaiseEvent Expanded()
            Else
                actOpenCloseImage.Source = getIcon("treeview_close.ico")
                actChildren.Visibility = Visibility.Collapsed
                RaiseEvent Collapsed()
            End If
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub


    Public Property textForeground As Brush
        Get
            Return actInfoLabel.Foreground
        End Get

        Set(value As Brush)
            actInfoLabel.Foreground = value
        End Set
    End Property

    Public Property textWeight As FontWeight
        Get
            Return actInfoLabel.FontWeight
        End Get

        Set(value As FontWeight)
            actInfoLabel.FontWeight = value
        End Set
    End Property

    Public Property header As Object
        Get
            Return actInfoLabel.Content
        End Get

        Set(value As Object)
            actInfoLabel.Content = value
        End Set
    End Property

    Public ReadOnly Property itemsCount As Integer
        Get
            ' Counts every element in the child panel, so only direct children are included.
            Return actChildren.Children.Count
        End Get
    End Property

    Public ReadOnly Property items As UIElementCollection
        Get
            ' The live collection; adding to it directly skips add, so actTreeView and actVater of
            ' the new element stay unset.
            Return actChildren.Children
        End Get
    End Property

    ''' <summary>
    ''' The child gets this node's current tree reference; if this node is still detached the child
    ''' gets Nothing until setTreeView runs on an ancestor.
    ''' </summary>
    Public Sub add(item As ClassTreeViewItem)
        Try
            item.actTreeView = actTreeView
            item.actVater = Me
            actChildren.Children.Add(item)
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    ''' <summary>
    ''' index must lie between 0 and itemsCount; an out-of-range index throws inside the Try and is
    ''' shown as an error.
    ''' </summary>
    Public Sub insert(index As Integer, item As ClassTreeViewItem)
        Try
            item.actTreeView = actTreeView
            item.actVater = Me
            actChildren.Children.Insert(index, item)
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    Public Sub removex(item As ClassTreeViewItem)
        Try
            ' Drops the tree's selection when the removed node is itself the selected one.
            If actTreeView IsNot Nothing AndAlso actTreeView.actSelectedItem Is item Then actTreeView.actSelectedItem = Nothing
            actChildren.Children.Remove(item)
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    Public Sub clear()
        Try
            ' If one of the removed children is the tree's selected item, the selection is cleared
            ' so the tree does not keep a removed item.
            If actTreeView IsNot Nothing AndAlso actChildren.Children.Contains(actTreeView.actSelectedItem) Then actTreeView.actSelectedItem = Nothing
            actChildren.Children.Clear()
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    ''' <summary>
    ''' The first call creates and docks the image; later calls only replace its Source through
    ''' getIcon.
    ''' </summary>
    Public Sub setImage(bildIndex As String)
        Try
            If actInfoImage Is Nothing Then
                actInfoImage = New ClassImage(bildIndex, 16, 16, True)
                actInfoImage.Margin = New Thickness(0, 0, 2, 0)
                DockPanel.SetDock(actInfoImage, Dock.Left)
                actInfoPanel.Children.Insert(0, actInfoImage)
            Else
                actInfoImage.Source = getIcon(bildIndex)
            End If
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    '###################################################
    '«abstractTreeViewItem» Private Ereignisroutinen der Elemente
    '###################################################

    Private Sub actInfoPanel_DragEnter(sender As Object, e As DragEventArgs) Handles actInfoPanel.DragEnter
        ' Drag events reach the panel only when flagAllowDrop was True, and they are passed on
        ' unchanged so handlers can set e.Effects or e.Handled.
        Try
            RaiseEvent DragEnterEx(sender, e)
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    Private Sub actInfoPanel_DragOver(sender As Object, e As DragEventArgs) Handles actInfoPanel.DragOver
        Try
            RaiseEvent DragOverEx(sender, e)
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    Private Sub actInfoPanel_Drop(sender As Object, e As DragEventArgs) Handles actInfoPanel.Drop
        Try
            RaiseEvent DropEx(sender, e)
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    ''' <summary>
    ''' actIgnoreFocus is True only while the panel's Focus call runs, which is when the GotFocus
    ''' handler below fires, so the tree can tell that the focus change came from code.
    ''' </summary>
    Public Overloads Function Focus() As Boolean
        Dim flag As Boolean = False
        Try
            actTreeView.actIgnoreFocus = True
            flag = actInfoPanel.Focus
            'Fehler in Vista-Window-Manager: ein konsekutiv aufgerufenes .DoEvents im Hauptthread verhindert die
            'korrekte Höhenberechnung von Popups (auch wenn der Focus von hier umgehend wieder abgegeben wird),
            '...Luxus-Schlampigkeit von M$ ...
            actTreeView.actIgnoreFocus = False
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
        ' True when the panel took keyboard focus, False if it did not or an error occurred.
        Return flag
    End Function

    ''' <summary>
    ''' Receiving focus selects this node first, then notifies the tree, then raises GotFocusEx.
    ''' </summary>
    Private Sub actInfoPanel_GotFocus(sender As Object, e As RoutedEventArgs) Handles actInfoPanel.GotFocus
        Try
            'WICHTIG: Hier muss am Anfang ein Focus-Update gerufen werden (...Luxusschlampigkeit M$, siehe oben)
            selectItem()
            actTreeView.raiseGotFocus()
            RaiseEvent GotFocusEx()
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    Private Sub actInfoPanel_LostFocus(sender As Object, e As RoutedEventArgs) Handles actInfoPanel.LostFocus
        Try
            ' The tree is told before this node's own LostFocusEx listeners.
            actTreeView.raiseLostFocus()
            RaiseEvent LostFocusEx()
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    Private Sub actInfoPanel_PreviewMouseDown(sender As Object, e As MouseButtonEventArgs) Handles actInfoPanel.PreviewMouseDown
        Try
            ' When the tree refuses the press, marking the preview event handled keeps
            ' MouseLeftButtonDown below from running, so the node is neither focused nor selected.
            If Not actTreeView.raiseButtonDown(Me) Then e.Handled = True
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    Private Sub actInfoPanel_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs) Handles actInfoPanel.MouseLeftButtonDown
        Try
            ' Focusing the info panel triggers its GotFocus handler, which selects the node.
            Me.Focus()
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    Private Sub actInfoLabel_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs) Handles actInfoLabel.MouseDoubleClick
        Dim ab As Boolean = False
        Try
            ' Marked handled before the listeners run; ab lets them cancel the rest.
            e.Handled = True
            RaiseEvent MouseDoubleClick(ab)
            If ab Then Exit Sub
            'Bei Ordnern zuerst den State austauschen
            If actIsOrdner Then IsExpanded = Not IsExpanded
            'Wenn die Auswahl sich geändert hat, darf das "selDoubleClick"-Ereignis nicht ausgelöst werden
            If Not actTreeView.actSelectedItem Is Me Then Exit Sub
            ' The tree hears of the double click only if this node is still selected after the
            ' listeners and the toggle have run.
            actTreeView.raiseMouseDoubleClick()
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    ''' <summary>
    ''' Walks the subtree depth-first so every descendant shares the tree; a child panel element
    ''' that is not a ClassTreeViewItem makes the cast fail inside the Try.
    ''' </summary>
    Public Sub setTreeView(tw As ClassTreeview)
        Try
            actTreeView = tw
            For Each item As ClassTreeViewItem In actChildren.Children
                item.setTreeView(tw)
            Next
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    Private Sub actOpenCloseImage_MouseDown(sender As Object, e As MouseButtonEventArgs) Handles actOpenCloseImage.MouseDown
        Try
            ' The toggle icon goes through expandEx, so the veto applies; for leaves the icon is
            ' hidden and expandEx exits anyway.
            expandEx(Not IsExpanded)
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    ' «abstractTreeViewItem» 
    Public Sub doSelected(flag As Boolean, bringIntoView As Boolean)
        ' Writes the tree's selection directly, and only this node's background is refreshed here;
        ' flag False clears the selection whichever node held it.
        Try
            If flag Then
                actTreeView.actSelectedItem = Me
                ' Scrolling happens before restyling, and the Selected event is raised last.
                If bringIntoView Then actTreeView.bringItemIntoView(Me)
                Me.updateSelektion()
                RaiseEvent Selected()
            Else
                actTreeView.actSelectedItem = Nothing
                Me.updateSelektion()
                RaiseEvent Unselected()
            End If
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    ''' <summary>
    ''' An unselected node gets its original brush; the selected one gets the active style's
    ''' background while keyboard focus is inside the tree and the inactive one otherwise, so
    ''' calling it again after the tree loses focus switches to the inactive brush.
    ''' </summary>
    Public Sub updateSelektion()
        Try
            ' style is assigned and read only in the selected branch.
            Dim style As ClassStyleSet.typTextStyles
            Dim backg As Brush
            If Not Me Is actTreeView.actSelectedItem Then
                'Nichtselektiert --> Original
                backg = actOrgBackground
            Else
                If actTreeView.IsKeyboardFocusWithin Then
                    style = ClassStyleSet.typTextStyles.styleSelectedAktiv
                Else
                    style = ClassStyleSet.typTextStyles.styleSelectedInaktiv
                End If
                backg = actTreeView.actStyleSet.getTextStylex(style).actBackgroundBrush
            End If
            actInfoPanel.Background = backg
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub


End Class
