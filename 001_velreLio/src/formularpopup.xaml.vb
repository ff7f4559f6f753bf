' Shows given content in a window owned by another window, placed at given screen coordinates
' within minimum and maximum sizes.
Imports System.Windows

Imports elteTra.ModulMeldung

Imports elteTra.ModulDialoge

Public Class FormularPopup

    Public Sub New(ByVal inhalt As Object, ByVal parent As Window, ByVal x As Double, ByVal y As Double, ByVal minBreite As Double, ByVal minHöhe As Double, ByVal maxBreite As Double, ByVal maxHöhe As Double)

        Try

            Me.InitializeComponent()

            ' As owner, parent keeps the popup above itself and closes it together with itself.
            Me.Owner = parent
            Me.Content = inhalt

            Me.MinWidth = minBreite
            Me.MinHeight = minHöhe
            Me.MaxWidth = maxBreite
            Me.MaxHeight = maxHöhe

            Me.Left = x
            Me.Top = y

        Catch ex As Exception
            showError(ex, 0, "")
        End Try

    End Sub

End Class
