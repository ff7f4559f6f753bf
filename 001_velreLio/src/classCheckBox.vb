' Binds a WPF check box to one ClassTextelement, showing the result of getValueX as the checked
' state. The constructor sets the enabled state and tooltip from the element's formatting, then
' loads the value through showDaten. A user toggle is written back with doSetValue only after
' beginEdit succeeds; otherwise the old value is put back. actIgnoreChanged is raised around every
' programmatic IsChecked change, so those changes are not taken as user edits.
Option Compare Text

Imports System.Windows
Imports System.Windows.Controls

Imports elteTra.ModulMeldung

Public Class ClassCheckBox
    Inherits CheckBox

    ' Connection
    Public actTextelement As ClassTextelement

    Private actIgnoreChanged As Boolean = False
    Private actTextbox As New TextBox

    Public Sub New(ByVal textelement As ClassTextelement)
        MyBase.New()

        Try
            Me.actTextelement = textelement

            Dim actFormatierung As ClassTextelementFormatierung
            actFormatierung = textelement.actFormatierung


            Me.VerticalAlignment = VerticalAlignment.Center
            Me.Margin = New Thickness(2, 0, 0, 0)

            ' And binds tighter than Or, so the box is disabled when actSchreibschutz is set, or
            ' when actNurLöschbar is set and the current value is False.
            Me.IsEnabled = Not (actFormatierung.actSchreibschutz Or actFormatierung.actNurLöschbar And Not CBool(actTextelement.getValueX()))

            If actFormatierung.actTooltip <> "" Then
                Me.ToolTip = actFormatierung.actTooltip
            End If

            Me.showDaten()

            Me.Content = " "

        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    Public Sub showDaten()

        Try
            actIgnoreChanged = True

            Me.IsChecked = CBool(actTextelement.getValueX())

            actIgnoreChanged = False
        Catch ex As Exception
            showError(ex, 0, "")
        End Try

    End Sub

    Private Sub ClassCheckBox_Checked(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Checked, Me.Unchecked
        Try

            If actIgnoreChanged Then Exit Sub

            If actTextelement.beginEdit = False Then
                ' Inhalt kann nicht verändert werden: Alten Inhalt wieder herstellen
                actIgnoreChanged = True
                Me.IsChecked = CBool(actTextelement.getValueX())
                actIgnoreChanged = False
                Exit Sub
            End If

            actTextelement.doSetValue(Me.IsChecked)

        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

End Class
