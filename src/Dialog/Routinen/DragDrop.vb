' Helpers for drag and drop: one pair builds the drag threshold rectangle around a mouse-down
' point on a ListView or TreeView, another extracts file paths from dropped data. The rectangle is
' SystemInformation.DragSize centred on the mouse, or Rectangle.Empty when nothing draggable is
' under the pointer. DragFiles accepts a file drop list, a line-separated string or a string
' array, and replaces paths of existing .lnk files with the Target of a ShellLink.
Imports System.Drawing
Imports System.IO
Imports System.Windows.Forms

Namespace Dialog.Routinen
Public Class DragDrop
   Public Shared Function GetDragBoxFromMouseDown(ByVal ListView As ListView, ByVal MouseEvent As MouseEventArgs) As Rectangle
      Dim lvItem = ListView.GetItemAt(MouseEvent.X, MouseEvent.Y)

      ' Only a selected item under the pointer counts, so pressing on an unselected item returns
      ' an empty box.
      Select Case lvItem IsNot Nothing AndAlso lvItem.Selected
         Case True
            Dim lvDragDropSize = SystemInformation.DragSize

            ' Example: DragSize 4 by 4 and mouse at (100, 50) give a 4 by 4 rectangle from (98,
            ' 48); the Double from / is converted back to Integer for Point.
            Dim lvDragDropCenter = New Point(MouseEvent.X - lvDragDropSize.Width / 2, MouseEvent.Y - lvDragDropSize.Height / 2)

            Return New Rectangle(lvDragDropCenter, lvDragDropSize)
         Case Else
            Return Rectangle.Empty
      End Select
   End Function

   Public Shared Function GetDragBoxFromMouseDown(ByVal TreeView As System.Windows.Forms.TreeView, ByVal MouseEvent As MouseEventArgs) As Rectangle
      With TreeView
         Dim lvTreeNode = .GetNodeAt(New Point(MouseEvent.X, MouseEvent.Y))

         ' Unlike the ListView overload, any node under the pointer qualifies, selected or not.
         Select Case lvTreeNode IsNot Nothing
            Case True
               Dim lvDragDropSize = SystemInformation.DragSize

               Dim lvDragDropCenter = New Point(MouseEvent.X - lvDragDropSize.Width / 2, MouseEvent.Y - lvDragDropSize.Height / 2)

               Return New Rectangle(lvDragDropCenter, lvDragDropSize)
            Case Else
               Return Rectangle.Empty
         End Select
      End With
   End Function

   Public Shared Function DragFiles(ByVal DragEventArgs As DragEventArgs) As String()
      Dim lvFiles() As String = {}

      ' Formats are checked in this order and only the first one present is used.
      If DragEventArgs.Data.GetDataPresent(DataFormats.FileDrop) Then
         lvFiles = DirectCast(DragEventArgs.Data.GetData(DataFormats.FileDrop), String())
      ElseIf DragEventArgs.Data.GetDataPresent(GetType(String)) Then
         Dim lvSingleString As String = CStr(DragEventArgs.Data.GetData(GetType(String)))

         ' Returns the empty array instead of the single empty element Split would give for an
         ' empty string.
         If lvSingleString.Length = 0 Then Return lvFiles

         lvFiles = Split(lvSingleString, vbCrLf)
      ElseIf DragEventArgs.Data.GetDataPresent(GetType(String())) Then
         lvFiles = DirectCast(DragEventArgs.Data.GetData(GetType(String())), String())
      End If

      ' Any exception ends the loop early; entries already processed keep their resolved targets
      ' and the array is still returned.
      Try
         For lvIndex = 0 To lvFiles.Length - 1
            ' Entries that are not existing files, such as plain text lines, stay in the result
            ' unchanged.
            If Not File.Exists(lvFiles(lvIndex)) Then Continue For

            Select Case IO.Path.GetExtension(lvFiles(lvIndex)).ToLower
               Case ".lnk"
                  Dim lvLink As New ShellLink(lvFiles(lvIndex))

                  lvFiles(lvIndex) = lvLink.Target

                  lvLink.Dispose()
            End Select
         Next
      Catch lvException As Exception
      End Try

      Return lvFiles
   End Function
End Class
End Namespace
