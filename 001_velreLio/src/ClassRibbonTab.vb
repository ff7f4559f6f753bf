Imports ActiproSoftware.Windows.Controls.Ribbon.Controls
Imports elteTra

''' <summary>Wird eine Registerkarte der Ribbonleiste</summary>
Public Class ClassRibbonTab
    Inherits Tab
    ''' <summary>
    ''' Kept so doSelect can set the owning ribbon's SelectedTab.
    ''' </summary>
    Dim actRibbon As ClassRibbon
    Public Sub New(ByVal rib As ClassRibbon, ByVal tabText As String, ByVal keytipAccessText As String)
        MyBase.New()
        Try
            actRibbon = rib
            Me.Label = tabText
            Me.KeyTipAccessText = keytipAccessText
            ' Tabs are appended, so they appear in creation order.
            rib.Tabs.Add(Me)
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub
    ''' <summary>Löscht alle Gruppen innerhalb des Tabs</summary>
    ''' <remarks>Im Prinzip kann dann der Tab neu aufgebaut werden, ohne dass dessen Position verändert wird</remarks>
    Public Sub clear()
        Try
            Me.Items.Clear()
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub
    Public Property isSelectedx As Boolean
        Set(value As Boolean)
            Me.IsSelected = value
        End Set
        Get
            Return Me.IsSelected
        End Get
    End Property 'Sets or gets the IsSelected property of the Tab.

    ''' <summary>
    ''' Selects this tab through the ribbon and not through IsSelected. Errors are reported, not
    ''' rethrown.
    ''' </summary>
    Public Sub doSelect()
        Try
            actRibbon.SelectedTab = Me
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub
End Class
