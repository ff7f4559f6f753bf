''' <summary>
''' An empty subclass of the WPF TabControl with no behaviour of its own.
''' </summary>
Public Class ClassTabControl
    Inherits System.Windows.Controls.TabControl

End Class
