' Contract for list items that carry their own foreground and background colours, with a separate
' pair used while selected.
Namespace Dialog.Routinen.ListBasics
Public Interface ColorListItem
  Property ForeColor() As System.Drawing.Color
  Property BackColor() As System.Drawing.Color
  Property SelectedForeColor() As System.Drawing.Color
  Property SelectedBackColor() As System.Drawing.Color
End Interface
End Namespace
