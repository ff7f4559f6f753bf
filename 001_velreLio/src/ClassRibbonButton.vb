Option Compare Text
Imports ActiproSoftware.Windows.Controls.Ribbon.Controls
Imports System.Windows
Imports dalteVio
Imports elteTra

''' <summary>Wird als Button auf der Ribbonleiste verwendet (im Gegensatz zu splitbutton)</summary>
Public Class ClassRibbonButton
    Inherits Button

    ''' <summary>Dient zur Durchreichung des Klick-Events zur aufrufenden Klasse.</summary>
    ''' <remarks>Dadurch wird erreicht, dass ohne Kenntnis des internen Aufbaus eine Ereignisbehandlung</remarks>
    Public Event ClickX()
    ''' <summary>
    ''' The button is added to the end of the group only after label, key tip, tooltip and image are
    ''' set. Errors go to showError, so a failed button may be missing from the group.
    ''' </summary>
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
            group.Items.Add(Me)
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub
    Private Sub ClassRibbonButton_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles Me.Click
        Try
            ' Handled here so the click goes no further along the route. Callers react only
            ' through ClickX.
            e.Handled = True
            RaiseEvent ClickX()
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub
End Class
