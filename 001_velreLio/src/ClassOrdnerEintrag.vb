''' <summary>
''' List box item for a file, a folder or a back entry: the file name goes to the base as display
''' text together with the style and image index, while the kind and name are also kept here;
''' setting dateiname changes only the stored name.
''' </summary>
Public Class ClassOrdnerEintrag

   Inherits ClassListBoxItem

   Public Enum eintragTyp As Integer
      datei = 1
      ordner = 2
      zurück = 3
   End Enum

   Public actTyp As eintragTyp
   Private actDatei As String
   Public Sub New(ByVal typ As eintragTyp, ByVal datei As String, ByVal style As ClassTextStyle, ByVal bildIndex As String)
      MyBase.New(style, datei, bildIndex)
      actTyp = typ
      actDatei = datei
   End Sub

   Public Property dateiname As String
      Get
         Return actDatei
      End Get
      Set(ByVal value As String)
         actDatei = value
      End Set
   End Property

End Class
