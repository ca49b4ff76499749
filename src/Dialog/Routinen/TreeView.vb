' Sorts the nodes of a TreeView or of one TreeNode by Text, ignoring case, optionally through
' every level below. Both public overloads hand their node collection to a private recursive
' routine that copies the nodes into an array, sorts it with TreeNodeSorter, then clears the
' collection and adds the same node objects back in the new order, with their children still
' attached. The TreeView overload recurses by default, the TreeNode overload does not.
Imports System.Windows.Forms
Imports RenraRia.Enums.SortDirection

Namespace Dialog.Routinen
Public Class TreeView
   Public Shared Sub SortByText(ByVal TreeView As System.Windows.Forms.TreeView, Optional ByVal SubNodes As Boolean = True, Optional ByVal Direction As RenraRia.Enums.SortDirection = RenraRia.Enums.SortDirection.Asc)
      SortByText(TreeView.Nodes, SubNodes, Direction)
   End Sub

   Public Shared Sub SortByText(ByVal TreeNode As TreeNode, Optional ByVal SubNodes As Boolean = False, Optional ByVal Direction As RenraRia.Enums.SortDirection = RenraRia.Enums.SortDirection.Asc)
      SortByText(TreeNode.Nodes, SubNodes, Direction)
   End Sub

   Private Shared Sub SortByText(ByVal Nodes As TreeNodeCollection, Optional ByVal SubNodes As Boolean = True, Optional ByVal Direction As RenraRia.Enums.SortDirection = RenraRia.Enums.SortDirection.Asc)
      ' Returning here also skips recursion, so the children of a lone node stay unsorted.
      If Nodes.Count < 2 Then Return

      'copy to an array
      Dim lvTreeNodes(Nodes.Count - 1) As TreeNode
      Nodes.CopyTo(lvTreeNodes, 0)

      ' Array.Sort is not stable, so nodes with texts equal apart from case may change their
      ' relative order.
      System.Array.Sort(lvTreeNodes, New TreeNodeSorter(Direction))

      Nodes.Clear()
      Nodes.AddRange(lvTreeNodes)

      If Not SubNodes Then Return

      For Each lvTreeNode As TreeNode In lvTreeNodes
         SortByText(lvTreeNode.Nodes, SubNodes, Direction)
      Next
   End Sub

   Private Class TreeNodeSorter
      Implements IComparer(Of TreeNode)

      Private _Direction As RenraRia.Enums.SortDirection = RenraRia.Enums.SortDirection.Asc

      Public Sub New()
      End Sub

      Public Sub New(ByVal Direction As RenraRia.Enums.SortDirection)
         _Direction = Direction
      End Sub

      Public Function Compare(ByVal Node1 As TreeNode, ByVal Node2 As TreeNode) As Integer Implements IComparer(Of TreeNode).Compare
         ' The case-insensitive comparison is multiplied by the numeric value of Direction, which
         ' decides whether the order is kept or reversed.
         Return String.Compare(Node1.Text, Node2.Text, True) * _Direction
      End Function
   End Class
End Class
End Namespace
