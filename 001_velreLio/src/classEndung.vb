' ComboBox entry that shows a description text and carries a file extension separately, readable
' and changeable through endung.
Imports System.Windows.Controls
Imports elteTra.ModulMeldung

Public Class ClassEndung
   Inherits ComboBoxItem

   Private actEndung As String

   ''' <summary>
   ''' Only info is displayed, and the extension is kept unseen beside it.
   ''' </summary>
   Public Sub New(ByVal info As String, ByVal extension As String)
      Try
         Me.Content = info

         actEndung = extension
      Catch ex As Exception
         showError(ex, 0, "")
      End Try
   End Sub

   Public Property endung As String
      Get
         Return actEndung
      End Get
      Set(ByVal value As String)
         actEndung = value
      End Set
   End Property

End Class
