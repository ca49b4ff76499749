Imports System.Runtime.InteropServices
Imports System.Drawing
Imports System.Windows.Forms

Namespace Dialog.Routinen.Forms
<HideModuleName()> _
Public Module Form
   <StructLayout(LayoutKind.Sequential)> _
   Private Structure WINDOWPLACEMENT
      Public length As Integer
      Public flags As Integer
      Public showCmd As ShowParams
      Public ptMinPosition As Point
      Public ptMaxPosition As Point
      Public rcNormalPosition As Rectangle
   End Structure

   <DllImport("user32.dll")> _
   Private Function SetWindowPlacement(ByVal handle As IntPtr, _
      ByRef wndpl As WINDOWPLACEMENT) As Boolean
   End Function

   <DllImport("user32.dll")> _
   Private Function GetWindowPlacement(ByVal handle As IntPtr, _
      ByRef wndpl As WINDOWPLACEMENT) As Boolean
   End Function

   Public Enum ShowParams As UInteger
      'Hides the window and activates another window.
      Hide = 0
      ' Activates and displays a window. If the window is minimized or  
      ' maximized, the system restores it to its original size and position.  
      ' An application should specify this flag when displaying the window  
      ' for the first time.  
      ShowNormal = 1
      Normal = 1
      ' Activates the window and displays it as a minimized window.  
      ShowMinimized = 2
      ' Activates the window and displays it as a maximized window.        
      ShowMaximized = 3
      Maximize = 3
      ' Displays a window in its most recent size and position.   
      ' The active window remains active.  
      ShowNoActivate = 4
      ' Activates the window and displays it in its current size and position.   
      Show = 5
      ' Minimizes the specified window and activates the next top-level window  
      ' in the Z order.  
      Minimize = 6
      ' Displays the window as a minimized window.   
      ' The active window remains active.  
      ShowMinNoActive = 7
      ' Displays the window in its current size and position.  
      ' The active window remains active.  
      ShowNA = 8
      ' Activates and displays the window. If the window is minimized or  
      ' maximized, the system restores it to its original size and position.  
      ' An application should specify this flag when restoring a minimized window. 
      Restore = 9
   End Enum

   Public Sub ShowForm(ByVal Form As Windows.Forms.Form, ByVal ShowParams As ShowParams)
      Dim hWnd As IntPtr = Form.Handle
      Dim lpWindowPlacement As New WINDOWPLACEMENT
      lpWindowPlacement.length = System.Runtime.InteropServices.Marshal.SizeOf(lpWindowPlacement)

      Call GetWindowPlacement(hWnd, lpWindowPlacement)

      lpWindowPlacement.length = System.Runtime.InteropServices.Marshal.SizeOf(lpWindowPlacement)
      lpWindowPlacement.flags = 0
      lpWindowPlacement.showCmd = ShowParams

      Call SetWindowPlacement(hWnd, lpWindowPlacement)
   End Sub
End Module
End Namespace
