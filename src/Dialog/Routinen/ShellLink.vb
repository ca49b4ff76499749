' Shell: filled by the issue "The WinForms helpers (RenraRia.Dialog), drag and drop, and PNG".
Namespace Dialog.Routinen
Public Class ShellLink
   Implements IDisposable

   Public Sub New(ByVal LinkFile As String)
      Throw New NotImplementedException()
   End Sub

   Public ReadOnly Property Target() As String
      Get
         Throw New NotImplementedException()
      End Get
   End Property

   Public Sub Dispose() Implements IDisposable.Dispose
      Throw New NotImplementedException()
   End Sub
End Class
End Namespace
