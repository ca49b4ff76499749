' Contract for a list item with a text value, a bold flag and an image.
Namespace Dialog.Routinen.ListBasics
Public Interface ExtendedListItem
  Property Value() As String
  Property Bold() As Boolean
  Property Image() As System.Drawing.Image
End Interface
End Namespace
