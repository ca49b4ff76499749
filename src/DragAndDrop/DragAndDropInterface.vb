' Contract for drop targets. A target reports a version and a type, tests an offered data type, or
' a directory, raw or file-list drop, and consumes string data, returning the Windows Forms
' DragDropEffects that result.
Namespace DragAndDrop
Public Interface DragAndDropInterface
  ReadOnly Property DropVersion() As Integer
  Function DropTestType(ByVal DataType As String) As Boolean
  ReadOnly Property DropType() As String
  Function DropUseData(ByVal DataType As String, ByVal oData As String) As DragDropEffects
  Function DropTestData(ByVal DataType As String, ByVal IsDirectory As Boolean, ByVal IsRaw As Boolean, Optional ByVal Files As String() = Nothing) As Boolean
End Interface
End Namespace
