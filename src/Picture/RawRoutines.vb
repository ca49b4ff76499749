' Shell: filled by the issue "The Picture class: the -bin, -thm, -meta and -mn actions, and -rotate".
Namespace Picture
Public Class RawRoutines
    Public Enum ByteOrder
        II
        MM
    End Enum

    Public Enum RawType
        [Nothing]
        Leica
        Panasonic
        Leaf
    End Enum

    Public Sub New(ByVal Data() As Byte, ByVal BitsPerSample As Integer, ByVal Width As Integer, ByVal Stride As Integer, ByVal Order As ByteOrder, ByVal Type As RawType)
        Throw New NotImplementedException()
    End Sub

    Public Sub WhiteAdjustment(ByVal Red As UShort, ByVal Green As UShort, ByVal Blue As UShort, ByVal Black As UShort)
        Throw New NotImplementedException()
    End Sub

    Public Function GetFastRawPicture() As Bitmap
        Throw New NotImplementedException()
    End Function

    Public Function ReadThumbnail(ByVal Size As Size) As Bitmap
        Throw New NotImplementedException()
    End Function
End Class
End Namespace
