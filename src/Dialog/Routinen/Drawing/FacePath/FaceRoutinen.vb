' Builds an outline path for a rectangle whose four corners are each stepped in by one pixel.
' Twelve points run clockwise from the top edge, each derived from earlier ones, and the right and
' bottom edges sit at Right - 1 and Bottom - 1, inside the area. Example with Area (0, 0, 10, 10):
' (1,0) (8,0) (8,1) (9,1) (9,8) (8,8) (8,9) (1,9) (1,8) (0,8) (0,1) (1,1).
Imports System.Drawing
Imports System.Drawing.Drawing2D

Namespace Dialog.Routinen.Drawing.FacePath
<HideModuleName()> _
Public Module FaceRoutinen
   Public Function CalculateStandardFacePath(ByVal Area As Rectangle) As GraphicsPath
      Dim lvPoints(11) As Point

      ' With on an array element edits the stored Point in place, because the array holds the
      ' structures themselves.
      With lvPoints(0)
         .X = Area.X + 1
         .Y = Area.Y
      End With

      With lvPoints(1)
         .X = Area.Right - 2
         .Y = lvPoints(0).Y
      End With

      With lvPoints(2)
         .X = lvPoints(1).X
         .Y = lvPoints(1).Y + 1
      End With

      With lvPoints(3)
         .X = lvPoints(2).X + 1
         .Y = lvPoints(2).Y
      End With

      With lvPoints(4)
         .X = lvPoints(3).X
         .Y = Area.Bottom - 2
      End With

      With lvPoints(5)
         .X = lvPoints(1).X
         .Y = lvPoints(4).Y
      End With

      With lvPoints(6)
         .X = lvPoints(5).X
         .Y = lvPoints(5).Y + 1
      End With

      With lvPoints(7)
         .X = lvPoints(0).X
         .Y = lvPoints(6).Y
      End With

      With lvPoints(8)
         .X = lvPoints(7).X
         .Y = lvPoints(4).Y
      End With

      With lvPoints(9)
         .X = lvPoints(0).X - 1
         .Y = lvPoints(8).Y
      End With

      With lvPoints(10)
         .X = lvPoints(9).X
         .Y = lvPoints(3).Y
      End With

      With lvPoints(11)
         .X = lvPoints(8).X
         .Y = lvPoints(2).Y
      End With

      Dim lvTypes(lvPoints.GetUpperBound(0)) As Byte

      ' Every point is typed Line with no CloseSubpath marker, so the path ends at the twelfth
      ' point.
      For lvIndex = 0 To lvTypes.GetUpperBound(0)
         lvTypes(lvIndex) = PathPointType.Line
      Next

      Return New GraphicsPath(lvPoints, lvTypes)
   End Function
End Module
End Namespace
