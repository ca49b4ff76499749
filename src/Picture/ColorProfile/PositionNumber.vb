' Pairs a start position with a length to mark one span of data.
Namespace Picture.ColorProfile
Public Structure PositionNumber
    Public Position As Integer
    Public Length As Integer
End Structure
End Namespace
