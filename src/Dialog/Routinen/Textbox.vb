' Replaces a TextBox selection with a value and puts the caret after it.
Namespace Dialog.Routinen
Public Class Textbox
   Public Shared Sub InsertValue(ByVal Textbox As System.Windows.Forms.TextBox, ByVal Value As String)
      Dim lvSelectionStart As Integer = Textbox.SelectionStart
      Dim lvSelectionLength As Integer = Textbox.SelectionLength
      Dim lvText As String = Textbox.Text

      If lvText Is Nothing Then lvText = ""

      ' Example: "abcdef", start 2, length 2, Value "XY" gives "ab" & "XY" & "ef", so "abXYef",
      ' caret 4.
      Textbox.Text = Left(lvText, lvSelectionStart) & Value & Mid(lvText, lvSelectionStart + 1 + lvSelectionLength)

      Textbox.SelectionStart = lvSelectionStart + Value.Length
      Textbox.SelectionLength = 0
   End Sub
End Class
End Namespace
