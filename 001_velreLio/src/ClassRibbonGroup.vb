' Creates a labelled ribbon group and adds it to the given tab right away. The key tip text is set
' after the group is inserted, and any exception is reported through showError.
Imports ActiproSoftware.Windows.Controls.Ribbon.Controls
Imports elteTra

''' <summary>Wird als logischer Container innerhalb einer Registerkarte der Ribbonleiste verwendet</summary>
Public Class ClassRibbonGroup
    Inherits Group

    Public Sub New(ByVal tab As ClassRibbonTab, ByVal groupText As String, Optional ByVal keytipAccessText As String = "")
        MyBase.New()
        Try
            Me.Label = groupText
            tab.Items.Add(Me)
            Me.KeyTipAccessText = keytipAccessText
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub
End Class
