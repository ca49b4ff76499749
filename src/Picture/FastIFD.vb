Imports System.IO
Imports RenraRia.Types

Namespace Picture
''' <summary>
''' Read-only twin of IFD on a FileStream: the constructor reads only the entry count and the
''' next-IFD pointer; each entry is read from the file when it is asked for.
''' </summary>
Public Class FastIFD
    Implements UNI_IFD

    Public Child As FastIFD = Nothing

    Private mv_IOFile As FileStream
    Private mv_Conv As Convert                       ' ## ByteOrder ##
    Private mv_StartOffset As Long                   ' Bytes(!) bis zum TIFF-Header
    Private mv_Parent As FastTIFF
    Private mv_Offset As UInteger                    ' IFD-Adresse ab dem TIFF-Header
    Private mv_Count As Integer = 0
    Private mv_ThumbNail As Binary = Nothing

    Public Sub New(ByVal File As FileStream, ByVal Conv As Convert, ByVal StartOffset As Long, ByVal Parent As FastTIFF, ByVal Offset As UInteger)
        Dim buff As Byte() = New Byte(3) {}
        mv_IOFile = File : mv_Conv = Conv : mv_StartOffset = StartOffset : mv_Parent = Parent : mv_Offset = Offset
        mv_IOFile.Seek(mv_StartOffset + mv_Offset, SeekOrigin.Begin)
        mv_IOFile.Read(buff, 0, 2)
        mv_Count = mv_Conv.getUShort(buff, 0)
        If mv_Count > 1024 Then mv_Count = 0 : Exit Sub
        ' nächstes IFD (wie IFD: nur vorwärts und innerhalb der Datei)
        mv_IOFile.Seek(mv_StartOffset + mv_Offset + 2 + mv_Count * 12, SeekOrigin.Begin)
        If mv_IOFile.Read(buff, 0, 4) < 4 Then Exit Sub
        Dim NextIFD As UInteger = mv_Conv.getUInteger(buff, 0)
        If NextIFD > mv_Offset AndAlso mv_StartOffset + NextIFD < mv_IOFile.Length Then
            Child = New FastIFD(mv_IOFile, mv_Conv, mv_StartOffset, mv_Parent, NextIFD)
        End If
    End Sub

    ''' <summary>
    ''' Sucht den Eintrag in der Datei; ValueOffset zeigt danach immer auf die Werte (bei kurzen
    ''' Werten auf das Wertefeld des Eintrags selbst).
    ''' </summary>
    Private Function FindTag(ByVal TagNr As ExifTag, ByRef Entry As FastTag) As Boolean
        Dim buff As Byte() = New Byte(11) {}
        For i As Integer = 0 To mv_Count - 1
            Dim Position As UInteger = CUInt(mv_Offset + 2 + i * 12)
            mv_IOFile.Seek(mv_StartOffset + Position, SeekOrigin.Begin)
            If mv_IOFile.Read(buff, 0, 12) < 12 Then Return False
            If mv_Conv.getUShort(buff, 0) = TagNr Then
                Entry.Tag = TagNr
                Entry.ValueType = CType(mv_Conv.getUShort(buff, 2), TIFF_IFDType)
                Entry.Length = mv_Conv.getUInteger(buff, 4)
                Entry.ValueOffset = If(Entry.IsOffset, mv_Conv.getUInteger(buff, 8), Position + 8UI)
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Liest die Werte eines Eintrags als Type, in der Form von IFD.Tag(...).Value: ein Wert
    ''' einzeln, mehrere als Array, Text ohne die abschließende 0, Brüche als Bruch_UINT/Bruch_INT.
    ''' </summary>
    Private Function ReadValue(ByVal Entry As FastTag, ByVal Type As TIFF_IFDType) As Object
        Dim Size As Long = CLng(Entry.Length) * Entry.TypeLength()
        If Size <= 0 OrElse FastTag.TypeLength(Type) = 0 OrElse mv_StartOffset + Entry.ValueOffset + Size > mv_IOFile.Length Then Return Nothing
        Dim buff As Byte() = New Byte(CInt(Size) - 1) {}
        Dim Cnt As Integer = CInt(Size) \ FastTag.TypeLength(Type)
        Dim Values As Array
        mv_IOFile.Seek(mv_StartOffset + Entry.ValueOffset, SeekOrigin.Begin)
        mv_IOFile.Read(buff, 0, buff.Length)
        Select Case Type
            Case TIFF_IFDType.BYTE, TIFF_IFDType.UNDEFINED
                Values = buff
            Case TIFF_IFDType.ASCIIZ
                Dim Text As String = System.Text.Encoding.Default.GetString(buff)
                If Text.EndsWith(vbNullChar) Then Text = Text.Substring(0, Text.Length - 1)
                Return Text
            Case TIFF_IFDType.SBYTE
                Dim sb As SByte() = New SByte(Cnt - 1) {}
                Buffer.BlockCopy(buff, 0, sb, 0, Cnt)
                Values = sb
            Case TIFF_IFDType.SHORT
                Values = mv_Conv.getUShortArray(buff, 0, Cnt)
            Case TIFF_IFDType.SSHORT
                Values = mv_Conv.getShortArray(buff, 0, Cnt)
            Case TIFF_IFDType.LONG, TIFF_IFDType.FLOAT, TIFF_IFDType.SUBIFD
                Values = mv_Conv.getUIntegerArray(buff, 0, Cnt)
            Case TIFF_IFDType.SLONG
                Values = mv_Conv.getIntegerArray(buff, 0, Cnt)
            Case TIFF_IFDType.RATIONAL, TIFF_IFDType.DOUBLE
                Dim u As UInteger() = mv_Conv.getUIntegerArray(buff, 0, Cnt * 2)
                Dim r As Bruch_UINT() = New Bruch_UINT(Cnt - 1) {}
                For i As Integer = 0 To Cnt - 1 : r(i) = New Bruch_UINT(u(2 * i), u(2 * i + 1)) : Next
                Values = r
            Case TIFF_IFDType.SRATIONAL
                Dim s As Integer() = mv_Conv.getIntegerArray(buff, 0, Cnt * 2)
                Dim r As Bruch_INT() = New Bruch_INT(Cnt - 1) {}
                For i As Integer = 0 To Cnt - 1 : r(i) = New Bruch_INT(s(2 * i), s(2 * i + 1)) : Next
                Values = r
            Case Else
                Return Nothing
        End Select
        If Values.Length = 1 Then Return Values.GetValue(0)
        Return Values
    End Function

    Public Function TagExists(ByVal TagNr As ExifTag) As Boolean Implements UNI_IFD.TagExists
        Dim Entry As FastTag
        Return FindTag(TagNr, Entry)
    End Function

    Public Function TagValue(ByVal TagNr As ExifTag) As Object Implements UNI_IFD.TagValue
        Dim Entry As FastTag
        If Not FindTag(TagNr, Entry) Then Return Nothing ' Tag not available
        Return ReadValue(Entry, Entry.ValueType)
    End Function

    Public Function TagType(ByVal TagNr As ExifTag) As TIFF_IFDType Implements UNI_IFD.TagType
        Dim Entry As FastTag
        If Not FindTag(TagNr, Entry) Then Return TIFF_IFDType.Unknown ' Tag not available
        Return Entry.ValueType
    End Function

    Public Function TagLength(ByVal TagNr As ExifTag) As Integer Implements UNI_IFD.TagLength
        Dim Entry As FastTag
        If Not FindTag(TagNr, Entry) Then Return 0 ' Tag not available
        Return CInt(Entry.Length)
    End Function

    Public Function Tag(ByVal TagNr As ExifTag) As UNI_Tag Implements UNI_IFD.Tag
        Dim Entry As FastTag
        If Not FindTag(TagNr, Entry) Then Return Nothing
        Return New UNI_Tag With {.Tag = TagNr, .ValueType = Entry.ValueType, .Value = ReadValue(Entry, Entry.ValueType)}
    End Function

    Public Function ByteOrder() As String Implements UNI_IFD.ByteOrder
        Return mv_Conv.ByteOrder
    End Function

    ''' <summary>
    ''' Type as TIFF_IFDType: the values read as that type (UNDEFINED gives the bytes).
    ''' Otherwise (Nothing, False): the sub-IFDs the tag points at, as FastIFD(); a LONG/SUBIFD tag
    ''' holds their offsets, any other type (maker notes) holds the IFD itself, Index bytes into it.
    ''' </summary>
    Public Function Value(ByVal TagNr As ExifTag, Optional ByVal Type As Object = Nothing, Optional ByVal Index As Integer = 0) As Object
        Dim Entry As FastTag
        If Not FindTag(TagNr, Entry) Then Return Nothing
        If TypeOf Type Is TIFF_IFDType Then Return ReadValue(Entry, CType(Type, TIFF_IFDType))
        Dim Offsets As UInteger() = {Entry.ValueOffset}
        Select Case Entry.ValueType
            Case TIFF_IFDType.LONG, TIFF_IFDType.SUBIFD
                Dim v As Object = ReadValue(Entry, TIFF_IFDType.LONG)
                Offsets = If(TypeOf v Is UInteger(), CType(v, UInteger()), New UInteger() {CUInt(v)})
        End Select
        Dim Result As FastIFD() = New FastIFD(Offsets.Length - 1) {}
        For i As Integer = 0 To Offsets.Length - 1
            Result(i) = New FastIFD(mv_IOFile, mv_Conv, mv_StartOffset, mv_Parent, CUInt(Offsets(i) + Index))
        Next
        Return Result
    End Function

    Public Function Count() As Integer ' Number of tags
        Return mv_Count
    End Function

    Public Function ThumbNailExists() As Boolean
        Dim Thumb As Binary = ThumbNail()
        Return Thumb IsNot Nothing AndAlso Thumb.Count > 0
    End Function

    ''' <summary>
    ''' The JPEG thumbnail JPEGInterchangeFormat(Length) point at, read once; Nothing when the tags
    ''' are missing or the data does not start with &amp;HFF.
    ''' </summary>
    Public Function ThumbNail() As Binary
        If mv_ThumbNail Is Nothing AndAlso TagExists(ExifTag.JPEGInterchangeFormat) AndAlso TagExists(ExifTag.JPEGInterchangeFormatLength) Then
            Dim Start As UInteger = CUInt(TagValue(ExifTag.JPEGInterchangeFormat))
            Dim Length As UInteger = CUInt(TagValue(ExifTag.JPEGInterchangeFormatLength))
            If Start > 0 AndAlso Length > 0 AndAlso mv_StartOffset + Start + Length <= mv_IOFile.Length Then
                Dim buff As Byte() = New Byte(CInt(Length) - 1) {}
                mv_IOFile.Seek(mv_StartOffset + Start, SeekOrigin.Begin)
                mv_IOFile.Read(buff, 0, buff.Length)
                If buff(0) = 255 Then mv_ThumbNail = New Binary(buff, mv_Conv.ByteOrder, "", BinaryCharSet.Default, -1)
            End If
        End If
        Return mv_ThumbNail
    End Function

    Public Sub Dispose()
        If Child IsNot Nothing Then Child.Dispose()
        Child = Nothing
        mv_ThumbNail = Nothing
        mv_IOFile = Nothing
        mv_Parent = Nothing
    End Sub
End Class
End Namespace
