' A ScrollViewer that is made non-focusable in its constructor.
Imports System.Windows.Controls
Imports elteTra

Public Class ClassScrollViewer
    Inherits ScrollViewer
    Public Sub New()
        Try
            Focusable = False
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

End Class
