' A WPF tree view built from a Border whose single child is a scroll viewer holding a vertical
' StackPanel of items. Items get a reference to the tree through add. The public doSelectItem,
' bringItemIntoView and raise methods let code holding that reference turn item actions into
' events on the tree. One selected item is kept in actSelectedItem, which remove and clear reset.
' The tree uses that item to pull keyboard focus back when focus arrives from outside. Most
' methods report exceptions through ModulMeldung.showError instead of letting them propagate.
Imports System.Windows.Controls
Imports System.Windows
Imports System.Windows.Input
Imports elteTra

Public Class ClassTreeview
    Inherits Border


    Public actStyleSet As ClassStyleSet

    'Liste von Interfaces zu anderen Objekten
    Public Event ButtonDown(ByVal eintrag As ClassTreeViewItem, ByRef abbruch As Boolean)
    Public Event GotFocusEx()
    Public Event LostFocusEx()
    Public Event MouseDoubleClick()
    Public Event SelectedItemChanged()
    ''' <summary>
    ''' A handler may set abbruch to True to stop the expand or collapse; the value goes back
    ''' through raisePreviewChangeExpanded's ByRef parameter.
    ''' </summary>
    Public Event previewChangeExpanded(ByVal flagExpanding As Boolean, ByVal item As ClassTreeViewItem, ByRef abbruch As Boolean)


    Public WithEvents actScrollViewer As New ClassScrollViewer
    Public WithEvents actChildren As New StackPanel

    ''' <summary>
    ''' Nothing means no selection. doSelectItem does not assign this field itself; in this class
    ''' only remove and clear reset it.
    ''' </summary>
    Public actSelectedItem As ClassTreeViewItem

    ''' <summary>
    ''' When True, the PreviewGotKeyboardFocus handler lets focus go wherever it was headed.
    ''' </summary>
    Public actIgnoreFocus As Boolean = False


    Public Sub New(ByVal styleSet As ClassStyleSet)
        MyBase.New()
        Try
            actStyleSet = styleSet

            'ScrollViewer einrichten
            actScrollViewer.HorizontalScrollBarVisibility = ScrollBarVisibility.Auto
            actScrollViewer.VerticalScrollBarVisibility = ScrollBarVisibility.Auto

            ' The Border holds one child, so the panel sits inside the scroll viewer and
            ' scrollbars appear only when the items overflow.
            Me.Child = actScrollViewer

            'StackPanel einrichten
            actChildren.Orientation = Orientation.Vertical
            actScrollViewer.Content = actChildren
        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")
        End Try
    End Sub


    Public ReadOnly Property SelectedItem As ClassTreeViewItem
        Get
            Return actSelectedItem
        End Get
    End Property


    Public ReadOnly Property items As UIElementCollection
        Get
            Return actChildren.Children
        End Get
    End Property


    Public Sub add(ByVal item As ClassTreeViewItem)
        Try
            ' The item gets its tree reference before it is placed in the panel.
            item.setTreeView(Me)
            actChildren.Children.Add(item)
        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")
        End Try
    End Sub


    Public Sub remove(ByVal item As ClassTreeViewItem)
        Try
            ' Clearing the reference keeps SelectedItem from reporting an item that is no longer
            ' in the tree.
            If actSelectedItem Is item Then actSelectedItem = Nothing
            actChildren.Children.Remove(item)
        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")
        End Try
    End Sub


    Public Sub clear()
        Try
            actSelectedItem = Nothing
            actChildren.Children.Clear()
        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")
        End Try
    End Sub


#Region "Events der Objekte untereinander verknüpfen"
    Public Sub doSelectItem(ByVal newItem As ClassTreeViewItem, ByVal bringIntoView As Boolean)
        Try
            ' Prüfen, ob neuer Eintrag gesetzt werden soll oder überhaupt ein Eintrag angeklickt wurde
            If actSelectedItem Is newItem Then Return

            ' Bisherigen Eintrag abwählen
            If actSelectedItem IsNot Nothing Then
                actSelectedItem.doSelected(False, False)
            End If

            ' Neuen Eintrag behandeln
            If newItem IsNot Nothing Then
                newItem.doSelected(True, bringIntoView)
            End If

            RaiseEvent SelectedItemChanged()

        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")
        End Try
    End Sub


    Private Sub ClassTreeview_LostGotFocus(sender As Object, e As System.Windows.RoutedEventArgs) Handles Me.LostFocus, Me.GotFocus
        Try
            ' Übergeordneten Focus an gewählten Eintrag übergeben
            If actSelectedItem Is Nothing Then Return

            ' Runs on both gaining and losing focus, so the selected item can refresh its
            ' selection state each time.
            actSelectedItem.updateSelektion()

        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")
        End Try
    End Sub
#End Region


#Region "Events des Treeviews behandeln"
    ' Diese Routine stellt sicher, dass sich der Focus nicht ändern kann, wenn er außerhalb des Treeviews verändert wurde
    ' Sie kann übersteuert werden, falls gewünscht
    Private Sub ClassTreeview_PreviewGotKeyboardFocus(ByVal sender As Object, ByVal e As System.Windows.Input.KeyboardFocusChangedEventArgs) Handles Me.PreviewGotKeyboardFocus
        Try
            ' Falls gewünscht den Focus nicht validieren
            If actIgnoreFocus Then Return

            ' Prüfung, ob das Ereignis überhaupt behandelt werden muss
            If actSelectedItem Is Nothing Then Return

            ' Wenn der Fokus ohnehin innerhalb des InhaltsPanels bleibt, dann ist die Behandlung unnötig
            If Me.IsKeyboardFocusWithin Then Return

            ' Marking the preview event handled cancels the incoming focus change, so focus
            ' entering from outside lands on the selected item instead.
            e.Handled = True

            ' Zum letzten Fokus gehen
            actSelectedItem.Focus()

        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")
        End Try
    End Sub


    Public Sub raiseMouseDoubleClick()
        RaiseEvent MouseDoubleClick()
    End Sub


    Public Sub raiseGotFocus()
        RaiseEvent GotFocusEx()
    End Sub


    Public Sub raiseLostFocus()
        RaiseEvent LostFocusEx()
    End Sub


    Public Function raiseButtonDown(ByVal eintrag As ClassTreeViewItem) As Boolean
        Dim abbruch As Boolean = False
        Dim ergebnis As Boolean = False
        Try
            RaiseEvent ButtonDown(eintrag, abbruch)
            ' True means no handler cancelled; if a handler throws, the result stays False.
            ergebnis = Not abbruch
        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")
        End Try
        Return ergebnis
    End Function


    Public Sub bringItemIntoView(ByVal item As ClassTreeViewItem)
        Try
            Dim ueberlauf As Point

            ueberlauf = item.TranslatePoint(New Point(0, 0), Me.actScrollViewer)

            ' The first test uses the position inside the viewport: negative Y is above it, Y
            ' beyond the height is below it.
            If ueberlauf.Y < 0 Or ueberlauf.Y > Me.ActualHeight Then
                ueberlauf = item.TranslatePoint(New Point(0, 0), Me.actChildren)
                If ueberlauf.Y < Me.actScrollViewer.VerticalOffset Or ueberlauf.Y > Me.actScrollViewer.VerticalOffset + Me.actScrollViewer.ActualHeight Then
                    ' Centres the item. Example: viewport height 200, item at panel Y 1000, offset
                    ' 0 gives a new offset of 900, putting the item 100 down, mid-view.
                    Me.actScrollViewer.ScrollToVerticalOffset(ueberlauf.Y - Me.actScrollViewer.ActualHeight / 2)
                End If
            End If

        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")
        End Try
    End Sub


    Public Sub raisePreviewChangeExpanded(ByVal flagExpanding As Boolean, ByVal item As ClassObjektAuswahl, ByRef abbruch As Boolean)
        Try
            RaiseEvent previewChangeExpanded(flagExpanding, item, abbruch)
        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")
        End Try
    End Sub


    Private Sub actChildren_RequestBringIntoView(sender As Object, e As System.Windows.RequestBringIntoViewEventArgs) Handles actChildren.RequestBringIntoView
        ' Marking this handled stops the scroll viewer's automatic scrolling when an item requests
        ' it, leaving scrolling to bringItemIntoView.
        e.Handled = True

    End Sub
#End Region

End Class
