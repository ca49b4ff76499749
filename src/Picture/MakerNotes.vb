Namespace Picture
''' <summary>
''' The maker note of an Exif IFD (tag MakerNotes). Its bytes are kept and written back unchanged. Where the note
''' is an IFD - at its start, behind an ID with offsets from the note's or from the TIFF's start, or behind its own
''' TIFF header - that IFD is read, and Write lays it out again at the new offset, with the JPEG previews it points at.
''' </summary>
Public Class MakerNotes
    Private mv_Parent As IFD
    Private mv_Data As Binary
    Private mv_IFD As IFD
    Private mv_Tiff As Tiff
    Private mv_Prefix() As Byte = {}
    Private mv_Base As UInteger = 0
    Private mv_ByteOrder As String
    Private mv_Maker As MakerNoteManufaktor = MakerNoteManufaktor.None
    Private mv_Previews As New List(Of KeyValuePair(Of IFDTag, Binary))
    ' Bytes per value of each TIFF_IFDType
    Private Shared ReadOnly mv_TypeSize() As Integer = {0, 1, 1, 2, 4, 8, 1, 1, 2, 4, 8, 4, 8, 4}

    ''' <summary>
    ''' Reads the note of Count bytes at Offset of the reader; the maker is taken from the Make tag above Parent.
    ''' </summary>
    Public Sub New(ByVal Root As Tiff, ByVal Parent As IFD, ByVal Reader As TiffStruct, ByVal Offset As UInteger, ByVal Count As UInteger, ByVal ReadSubIfds As Boolean, ByVal MSOffset As Integer)
        mv_Parent = Parent : mv_ByteOrder = Reader.ByteOrder
        mv_Data = New Binary(Reader.Read(TIFF_IFDType.BYTE, Offset, Count), Reader.ByteOrder)
        Dim up As Object = Parent
        Do While TypeOf up Is IFD OrElse TypeOf up Is IFDTag
            If TypeOf up Is IFD AndAlso CType(up, IFD).TagExists(ExifTag.Make) Then
                For Each maker As MakerNoteManufaktor In [Enum].GetValues(GetType(MakerNoteManufaktor))
                    If maker > MakerNoteManufaktor.Camera AndAlso CStr(CType(up, IFD).Tag(ExifTag.Make).Value).IndexOf(maker.ToString, StringComparison.OrdinalIgnoreCase) >= 0 Then mv_Maker = maker : Exit For
                Next
                Exit Do
            End If
            up = If(TypeOf up Is IFD, CType(up, IFD).Parent, CType(up, IFDTag).Parent)
        Loop
        Dim saved As String = Reader.ByteOrder, at As UInteger = 0
        Try
            Do While at + 8UI <= Count AndAlso at <= 16UI
                Dim order As String = Reader.ReadSTRING(Offset + at, 2)
                If order = "II" OrElse order = "MM" Then ' own TIFF header, offsets from there
                    Reader.ByteOrder = order
                    If Reader.ReadSHORT(Offset + at + 2UI) = 42 Then
                        mv_Tiff = New Tiff(Reader, Offset + at, "Tiff", False)
                        If mv_Tiff.Page(0) Is Nothing Then mv_Tiff = Nothing : Exit Do
                        mv_Prefix = mv_Data.getByteArray(0, CInt(at)) : mv_ByteOrder = order
                        FindPreviews(Reader, mv_Tiff.Page(0), Offset + at)
                        Exit Do
                    End If
                End If
                For Each order In New String() {saved, If(saved = New MConvert().ByteOrder, "II", "MM")}
                    Reader.ByteOrder = order
                    Dim kind As Integer = Layout(Reader, Offset, at, Count)
                    If kind >= 0 Then
                        mv_ByteOrder = Reader.ByteOrder : mv_Base = If(kind = 1, Offset, 0UI)
                        mv_IFD = New IFD(Root, Me, Reader, Offset + at, ReadSubIfds, "", Nothing, Nothing, If(at > 0, New Binary(mv_Data.getByteArray(0, CInt(at)), order), Nothing), CInt(mv_Base))
                        FindPreviews(Reader, mv_IFD, mv_Base)
                        Exit Do
                    End If
                Next
                Reader.ByteOrder = saved : at += 2UI
            Loop
        Finally
            Reader.ByteOrder = saved
        End Try
    End Sub

    ''' <summary>
    ''' Builds a note around an IFD whose offsets count from the TIFF's start (Canon from CRW).
    ''' </summary>
    Public Sub New(ByVal Root As Tiff, ByVal Parent As IFD, ByVal Reader As TiffStruct, ByVal Offset As UInteger, ByVal Ifd As IFD, ByVal Name As String, ByVal Maker As MakerNoteManufaktor)
        mv_Parent = Parent : mv_IFD = Ifd : mv_Maker = Maker : mv_ByteOrder = Root.ByteOrder
        mv_Data = New Binary(Nothing, mv_ByteOrder)
    End Sub

    ''' <summary>
    ''' -1 when no IFD lies at At of the note, else 1 when the offsets of its values count from the note's start, 0 when from the TIFF's.
    ''' </summary>
    Private Shared Function Layout(ByVal Reader As TiffStruct, ByVal Offset As UInteger, ByVal At As UInteger, ByVal Count As UInteger) As Integer
        Dim entries As Long = Reader.ReadSHORT(Offset + At), fromTiff As Boolean = True, fromNote As Boolean = True
        If entries = 0 OrElse At + 6L + entries * 12L > Count Then Return -1
        For index As Long = 0 To entries - 1
            Dim entry As UInteger = CUInt(Offset + At + 2L + index * 12L), valueType As UShort = Reader.ReadSHORT(entry + 2UI)
            If valueType = 0 OrElse valueType > 13 Then Return -1
            Dim size As Long = Reader.ReadLONG(entry + 4UI) * CLng(mv_TypeSize(valueType)), value As Long = Reader.ReadLONG(entry + 8UI)
            If size > 4 Then
                fromTiff = fromTiff AndAlso value >= Offset AndAlso value + size <= CLng(Offset) + Count
                fromNote = fromNote AndAlso value + size <= Count
            End If
        Next
        Return If(fromNote AndAlso Not fromTiff, 1, 0)
    End Function

    ''' <summary>
    ''' A LONG tag whose value, from Base, points at a JPEG, and the LONG tag after it with its length, give a preview.
    ''' </summary>
    Private Sub FindPreviews(ByVal Reader As TiffStruct, ByVal Dir As IFD, ByVal Base As UInteger)
        For Each item As IFDTag In CType(Dir.Tags(VariantType.Object), IFDTag())
            If TypeOf item.Value Is IFD Then FindPreviews(Reader, CType(item.Value, IFD), Base) : Continue For
            Dim length As IFDTag = If(item.Tag < UShort.MaxValue, Dir.Tag(CType(item.Tag + 1, ExifTag)), Nothing)
            If item.ValueType <> TIFF_IFDType.LONG OrElse item.IsArray OrElse length Is Nothing OrElse length.ValueType <> TIFF_IFDType.LONG OrElse length.IsArray Then Continue For
            Dim start As Long = CLng(item.Value) + Base, size As Long = CLng(length.Value)
            If size > 2 AndAlso start + size <= Reader.Size AndAlso Reader.ReadBYTE(CUInt(start)) = &HFF AndAlso Reader.ReadBYTE(CUInt(start + 1)) = &HD8 Then
                mv_Previews.Add(New KeyValuePair(Of IFDTag, Binary)(item, New Binary(Reader.Read(TIFF_IFDType.BYTE, CUInt(start), CUInt(size)), "MM")))
            End If
        Next
    End Sub

    ''' <summary>
    ''' Byte order of the note's IFD.
    ''' </summary>
    Public Property ByteOrder() As String
        Get
            Return mv_ByteOrder
        End Get
        Set(ByVal value As String)
            mv_ByteOrder = value
        End Set
    End Property

    ''' <summary>
    ''' True when the note is laid out again wherever it is written; False when its bytes are written back unchanged,
    ''' so that MSOffsetMakerNotes must record how far it moved.
    ''' </summary>
    Public ReadOnly Property ClearMSOffset() As Boolean
        Get
            Return IFD() IsNot Nothing
        End Get
    End Property

    Public Function DataLength() As UInt32
        If IFD() Is Nothing Then Return CUInt(mv_Data.Count)
        Dim total As UInt32 = If(mv_Tiff IsNot Nothing, CUInt(mv_Prefix.Length + mv_Tiff.DataLength), mv_IFD.DataLength)
        For Each preview In mv_Previews
            total += CUInt(preview.Value.Count + (preview.Value.Count And 1))
        Next
        Return total
    End Function

    ''' <summary>
    ''' Writes the note at Offset; an IFD note with offsets from the note's start or its own TIFF header is laid out
    ''' on its own and copied there.
    ''' </summary>
    Public Sub Write(ByRef Target As TiffStruct, ByVal Offset As UInt32)
        If IFD() Is Nothing Then Target.Write(TIFF_IFDType.BYTE, Offset, mv_Data.getByteArray(0, -1), CUInt(mv_Data.Count)) : Exit Sub
        Dim dest As TiffStruct = Target, at As UInt32 = Offset, saved As String = Target.ByteOrder
        If mv_Tiff IsNot Nothing Then
            Dim tiffData As Binary = mv_Tiff.Data()
            at = CUInt(tiffData.Count) : dest = New TiffStruct(tiffData, mv_ByteOrder) : dest.ByteOrder = mv_ByteOrder
        Else
            If mv_Base > 0 Then dest = New TiffStruct() : at = 0
            dest.ByteOrder = mv_ByteOrder
        End If
        If dest IsNot Target Then dest.Resize(DataLength() - CUInt(mv_Prefix.Length))
        If mv_Tiff Is Nothing Then mv_IFD.Write(dest, at) : at += mv_IFD.DataLength
        For Each preview In mv_Previews
            dest.Write(TIFF_IFDType.BYTE, at, preview.Value.getByteArray(0, -1), CUInt(preview.Value.Count))
            dest.WriteLONG(preview.Key.ValueOffset, at) : at += CUInt(preview.Value.Count) : at += at And 1UI
        Next
        Target.ByteOrder = saved
        If dest IsNot Target Then
            If mv_Prefix.Length > 0 Then Target.Write(TIFF_IFDType.BYTE, Offset, mv_Prefix, CUInt(mv_Prefix.Length))
            Target.Write(TIFF_IFDType.BYTE, Offset + CUInt(mv_Prefix.Length), dest.Data().getByteArray(0, -1), dest.Size)
        End If
    End Sub

    ''' <summary>
    ''' The note's IFD, or Nothing when the note is not an IFD.
    ''' </summary>
    Public Function IFD() As IFD
        If mv_Tiff IsNot Nothing Then Return mv_Tiff.Page(0)
        Return mv_IFD
    End Function

    Public Function ThumbNailExists() As Boolean
        Return mv_Previews.Count > 0
    End Function

    Public Function ThumbNail(ByVal Index As Integer) As Binary
        Return mv_Previews(Index).Value
    End Function

    ''' <summary>
    ''' Copies into the Exif IFD, where it lacks them, the lens model and body serial number the maker keeps in its note.
    ''' </summary>
    Public Sub FillExifData()
        If IFD() Is Nothing OrElse mv_Parent Is Nothing Then Exit Sub
        Dim fill(,) As UShort ' Exif tag, tag of the note
        Select Case mv_Maker
            Case MakerNoteManufaktor.Canon : fill = {{ExifTag.LensModel, &H95US}}
            Case MakerNoteManufaktor.Nikon : fill = {{ExifTag.BodySerialNumber, &H1DUS}}
            Case MakerNoteManufaktor.Olympus : fill = {{ExifTag.BodySerialNumber, &H101US}, {ExifTag.LensModel, &H203US}}
            Case MakerNoteManufaktor.Panasonic : fill = {{ExifTag.LensModel, &H51US}}
            Case MakerNoteManufaktor.Pentax : fill = {{ExifTag.BodySerialNumber, &H229US}}
            Case Else : Exit Sub
        End Select
        For index As Integer = 0 To fill.GetUpperBound(0)
            Dim value As String = FindText(IFD(), CType(fill(index, 1), ExifTag))
            If Not mv_Parent.TagExists(CType(fill(index, 0), ExifTag)) AndAlso Not String.IsNullOrEmpty(value) Then mv_Parent.TagAdd(CType(fill(index, 0), ExifTag), value, TIFF_IFDType.ASCIIZ)
        Next
    End Sub

    ''' <summary>
    ''' The text of a tag in Dir or in the IFDs its tags hold.
    ''' </summary>
    Private Shared Function FindText(ByVal Dir As IFD, ByVal TagNr As ExifTag) As String
        If Dir.TagExists(TagNr) AndAlso TypeOf Dir.Tag(TagNr).Value Is String Then Return CStr(Dir.Tag(TagNr).Value).Trim(" "c, ChrW(0))
        For Each item As IFDTag In CType(Dir.Tags(VariantType.Object), IFDTag())
            If TypeOf item.Value Is IFD Then FindText = FindText(CType(item.Value, IFD), TagNr) : If Not String.IsNullOrEmpty(FindText) Then Exit Function
        Next
        Return Nothing
    End Function
End Class
End Namespace
