' Shell: filled by the issue "The fast read-only readers: FastJPEG, FastTIFF and FastIFD".
Imports System.IO

Namespace Picture
Public Class FastIFD
    Implements UNI_IFD

    Public Child As FastIFD

    Public Sub New(ByVal File As FileStream, ByVal Conv As Convert, ByVal StartOffset As Long, ByVal Parent As FastTIFF, ByVal Offset As UInteger)
        Throw New NotImplementedException()
    End Sub

    Public Function TagExists(ByVal TagNr As ExifTag) As Boolean Implements UNI_IFD.TagExists
        Throw New NotImplementedException()
    End Function

    Public Function TagValue(ByVal TagNr As ExifTag) As Object Implements UNI_IFD.TagValue
        Throw New NotImplementedException()
    End Function

    Public Function TagType(ByVal TagNr As ExifTag) As TIFF_IFDType Implements UNI_IFD.TagType
        Throw New NotImplementedException()
    End Function

    Public Function TagLength(ByVal TagNr As ExifTag) As Integer Implements UNI_IFD.TagLength
        Throw New NotImplementedException()
    End Function

    Public Function Tag(ByVal TagNr As ExifTag) As UNI_Tag Implements UNI_IFD.Tag
        Throw New NotImplementedException()
    End Function

    Public Function ByteOrder() As String Implements UNI_IFD.ByteOrder
        Throw New NotImplementedException()
    End Function

    Public Function Value(ByVal TagNr As ExifTag, Optional ByVal Type As Object = Nothing, Optional ByVal Index As Integer = 0) As Object
        Throw New NotImplementedException()
    End Function

    Public Function Count() As Integer
        Throw New NotImplementedException()
    End Function

    Public Function ThumbNailExists() As Boolean
        Throw New NotImplementedException()
    End Function

    Public Function ThumbNail() As Binary
        Throw New NotImplementedException()
    End Function

    Public Sub Dispose()
        Throw New NotImplementedException()
    End Sub
End Class
End Namespace
