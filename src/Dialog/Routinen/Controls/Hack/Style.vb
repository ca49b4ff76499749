' Reaches the protected SetStyle and GetStyle methods of a WinForms control through reflection,
' and sets a ComboBox item height by sending a window message. An instance looks both methods up
' once in its constructor and reuses them for its wrapped control, while the Shared overloads
' repeat the lookup on every call. GetMethod with NonPublic and Instance also finds protected
' methods inherited from Control, whatever derived type the control has.
Imports System.Windows.Forms
Imports System.Runtime.InteropServices
Imports System.Reflection

Namespace Dialog.Routinen.Controls.Hack
Public Class Style
   Private _Control As Control
   Private _MethodInfoSet As MethodInfo
   Private _MethodInfoGet As MethodInfo

   Public Sub New(ByVal Control As Control)
      _Control = Control

      _MethodInfoSet = Control.GetType().GetMethod("SetStyle", BindingFlags.NonPublic Or BindingFlags.Instance)
      _MethodInfoGet = Control.GetType().GetMethod("GetStyle", BindingFlags.NonPublic Or BindingFlags.Instance)
   End Sub

   Public Sub SetStyle(ByVal ControlStyles As ControlStyles, ByVal enabled As Boolean)
      ' Exceptions thrown inside SetStyle arrive wrapped in a TargetInvocationException, as Invoke
      ' does for any invoked method.
      _MethodInfoSet.Invoke(_Control, New Object() {ControlStyles, enabled})
   End Sub

   Public Function GetStyle(ByVal ControlStyles As ControlStyles, ByVal enabled As Boolean) As Boolean
      Return DirectCast(_MethodInfoGet.Invoke(_Control, New Object() {ControlStyles}), Boolean)
   End Function

   Public Shared Sub SetStyle(ByVal Control As Control, ByVal ControlStyles As ControlStyles, ByVal enabled As Boolean)
      Dim lvMethodInfoSet As MethodInfo = Control.GetType().GetMethod("SetStyle", BindingFlags.NonPublic Or BindingFlags.Instance)

      lvMethodInfoSet.Invoke(Control, New Object() {ControlStyles, enabled})
   End Sub

   Public Shared Function GetStyle(ByVal Control As Control, ByVal ControlStyles As ControlStyles) As Boolean
      Dim lvMethodInfoGet As MethodInfo = Control.GetType().GetMethod("GetStyle", BindingFlags.NonPublic Or BindingFlags.Instance)

      Return DirectCast(lvMethodInfoGet.Invoke(Control, New Object() {ControlStyles}), Boolean)
   End Function

   Public Shared Sub SetComboHeight(ByVal Combobox As System.Windows.Forms.ComboBox, ByVal Height As Integer)
      ' Under the Win32 CB_SETITEMHEIGHT message, a wParam of -1 applies the height to the
      ' selection field rather than to list items. Reading Handle creates the window handle if it
      ' does not exist yet.
      SendMessage(Combobox.Handle, Messages.SetItemHeight, New IntPtr(-1), New IntPtr(Height))
   End Sub

   ''' <summary>
   ''' The empty body is bound at runtime to the user32 export of the same name.
   ''' </summary>
   <DllImport("user32.dll", CharSet:=CharSet.Auto, SetLastError:=True)> Public Shared Function SendMessage(ByVal hWnd As IntPtr, ByVal msg As Messages, ByVal wParam As IntPtr, ByVal lParam As IntPtr) As IntPtr
   End Function

   Public Enum Messages As UInteger
      SetItemHeight = &H153
   End Enum
End Class
End Namespace
