' Shell: filled by the issue "Read and write JPEG and TIFF".
Namespace Picture
Public Class MakerNotes
    Public Sub New(ByVal Root As Tiff, ByVal Parent As IFD, ByVal Reader As TiffStruct, ByVal Offset As UInteger, ByVal Count As UInteger, ByVal ReadSubIfds As Boolean, ByVal MSOffset As Integer)
        Throw New NotImplementedException()
    End Sub

    Public Sub New(ByVal Root As Tiff, ByVal Parent As IFD, ByVal Reader As TiffStruct, ByVal Offset As UInteger, ByVal Ifd As IFD, ByVal Name As String, ByVal Maker As MakerNoteManufaktor)
        Throw New NotImplementedException()
    End Sub

    Public Property ByteOrder() As String
        Get
            Throw New NotImplementedException()
        End Get
        Set(ByVal value As String)
            Throw New NotImplementedException()
        End Set
    End Property

    Public ReadOnly Property ClearMSOffset() As Boolean
        Get
            Throw New NotImplementedException()
        End Get
    End Property

    Public Function DataLength() As UInt32
        Throw New NotImplementedException()
    End Function

    Public Sub Write(ByRef Target As TiffStruct, ByVal Offset As UInt32)
        Throw New NotImplementedException()
    End Sub

    Public Function IFD() As IFD
        Throw New NotImplementedException()
    End Function

    Public Function ThumbNailExists() As Boolean
        Throw New NotImplementedException()
    End Function

    Public Function ThumbNail(ByVal Index As Integer) As Binary
        Throw New NotImplementedException()
    End Function

    Public Sub FillExifData()
        Throw New NotImplementedException()
    End Sub
End Class
End Namespace
