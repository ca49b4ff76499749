' Declares queries on one tag directory, each keyed by an ExifTag, plus the directory's byte order
' as a string.
Namespace Picture
Public Interface UNI_IFD
    Function TagExists(ByVal TagNr As ExifTag) As Boolean
    Function TagValue(ByVal TagNr As ExifTag) As Object
    Function TagType(ByVal TagNr As ExifTag) As TIFF_IFDType
    Function TagLength(ByVal TagNr As ExifTag) As Integer
    Function Tag(ByVal TagNr As ExifTag) As UNI_Tag
    Function ByteOrder() As String
End Interface
End Namespace
