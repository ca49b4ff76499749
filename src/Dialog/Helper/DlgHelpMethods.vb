' Walks a control tree recursively and renders it as indented text, either as a plain list of
' control names or as generated declaration, assignment or release lines, and can copy the result
' to the clipboard. Each recursive call receives its depth as Index, used as the count of leading
' spaces, and its position among its siblings as ChildIndex, used to label unnamed SplitterPanel
' controls. Child results are joined by line breaks, then empty lines are collapsed and outer
' breaks trimmed, leaving one line per control.
Imports RenraRia.Enums
Imports System.Windows.Forms

Namespace Dialog.Helper
<HideModuleName()> _
Public Module DlgHelpMethods
   Public Sub ListControlsToClipboard(ByVal This As Control, Optional ByVal ConsoleOut As Boolean = False)
      ' The clipboard gets the whole tree text, while the optional message box shows only the root
      ' control's name.
      Clipboard.SetText(ListControls(This))

      If ConsoleOut Then
         MsgBox("" & This.Name & "")
      End If
   End Sub

   ''' <summary>
   ''' Example: a form named F with one child A yields "F" &amp; vbCrLf &amp; " A"; a leaf yields
   ''' just its indented name.
   ''' </summary>
   Public Function ListControls(ByVal This As Control, Optional ByVal Index As Integer = 0, Optional ByVal ChildIndex As Integer = -1) As String
      If This Is Nothing Then Return ""

      ' With no children this array is empty and Join returns an empty string, which leaves a
      ' trailing line break that the final Trim removes.
      Dim lvControls(This.Controls.Count - 1) As String

      For lvIndex = 0 To This.Controls.Count - 1
         lvControls(lvIndex) = ListControls(This.Controls(lvIndex), Index + 1, lvIndex)
      Next

      Dim lvReturnValue As String = This.Name

      ' Unnamed SplitterPanels are labelled by position, so ChildIndex 0 gives "(panel1"; other
      ' unnamed controls keep an empty name.
      If lvReturnValue.Length = 0 Then
         Select Case TypeOf This Is SplitterPanel
            Case True
               lvReturnValue = "(panel" & (ChildIndex + 1)
         End Select
      End If

      lvReturnValue = Space(Index) & lvReturnValue & vbCrLf & Join(lvControls, vbCrLf)

      ' Replace works on non-overlapping pairs, so three breaks in a row still leave two after one
      ' pass; the loop repeats until none are doubled.
      Do While InStr(lvReturnValue, vbCrLf & vbCrLf) > 0
         lvReturnValue = Replace(lvReturnValue, vbCrLf & vbCrLf, vbCrLf)
      Loop

      Dim lvTrim(1) As Char
      lvTrim(0) = vbLf
      lvTrim(1) = vbCr

      Return lvReturnValue.Trim(lvTrim)
   End Function

   Public Sub ListDefinitionsFromControlsToClipboard(ByVal This As Control, Optional ByVal ConsoleOut As Boolean = False, Optional ByVal Mode As ToDo = ToDo.Definition)
      ' Index and ChildIndex keep their defaults, so the root line is unindented.
      Clipboard.SetText(CreateVariableDefinitionFromControls(This, , , Mode))

      If ConsoleOut Then
         Dim lvTodo As String = Mode.ToString
         Dim lvDivider As String = ""

         MsgBox(lvTodo & lvDivider & This.Name & "")
      End If
   End Sub

   Public Function CreateVariableDefinitionFromControls(ByVal This As Control, Optional ByVal Index As Integer = 0, Optional ByVal ChildIndex As Integer = -1, Optional ByVal Mode As ToDo = ToDo.Definition) As String
      If This Is Nothing Then Return ""

      Dim lvControls(This.Controls.Count - 1) As String

      For lvIndex = 0 To This.Controls.Count - 1
         lvControls(lvIndex) = CreateVariableDefinitionFromControls(This.Controls(lvIndex), Index + 1, lvIndex, Mode)
      Next

      Dim lvReturnValue As String = This.Name

      If lvReturnValue.Length = 0 Then
         Select Case TypeOf This Is SplitterPanel
            Case True
               lvReturnValue = "(panel" & (ChildIndex + 1)
         End Select
      End If

      ' Example at depth 1 for a Button named btnOk: Definition gives " Friend WithEvents btnOk As
      ' hButton", Zuweisung " Me.btnOk = r", Aufheben " Me.btnOk = Nothing". A Mode outside these
      ' three leaves the bare, unindented name.
      Select Case Mode
         Case ToDo.Definition
            lvReturnValue = Space(Index) & "Friend WithEvents " & lvReturnValue & " As h" & TypeName(This)
         Case ToDo.Zuweisung
            lvReturnValue = Space(Index) & "Me." & lvReturnValue & " = r"
         Case ToDo.Aufheben
            lvReturnValue = Space(Index) & "Me." & lvReturnValue & " = Nothing"
      End Select

      lvReturnValue = lvReturnValue & vbCrLf & Join(lvControls, vbCrLf)

      Do While InStr(lvReturnValue, vbCrLf & vbCrLf) > 0
         lvReturnValue = Replace(lvReturnValue, vbCrLf & vbCrLf, vbCrLf)
      Loop

      Dim lvTrim(1) As Char
      lvTrim(0) = vbLf
      lvTrim(1) = vbCr

      Return lvReturnValue.Trim(lvTrim)
   End Function

   Public Enum ToDo
      Definition = 0
      Zuweisung = 1
      Aufheben = 2
   End Enum
End Module
End Namespace
