''' <summary>
''' Hosts a window's content; the child element in XAML becomes its Content.
''' </summary>
<Markup.ContentProperty("Content")>
Public Class aBContentPresenter
    Inherits ContentPresenter
End Class
