Imports System.Drawing.Imaging
Imports System.Text
Imports RenraRia.Images.PaintShopPro
Imports RenraRia.Picture

Public Class TiffTests

    <Fact>
    Public Sub TiffInEachByteOrderIsReadEditedWrittenAndReadAgain()
        Dim file As String = IO.Path.Combine(NewFolder(), "a.tif")
        Using bmp As New Bitmap(4, 3)
            ' GDI+ writes this TIFF, which the following assert expects in II order.
            bmp.Save(file, ImageFormat.Tiff)
        End Using
        Dim t As New Tiff(New Binary(IO.File.ReadAllBytes(file), "II"))
        Assert.Equal("II", t.ByteOrder)
        t.Page(0).TagAdd(ExifTag.Artist, "Ana", TIFF_IFDType.ASCIIZ)
        ' Each pass writes the current Tiff in the new order and re-reads it into t, so the MM
        ' pass starts from the object re-read in II.
        For Each order As String In {"II", "MM"}
            t.ByteOrder = order
            Dim data As Byte() = t.Data().getByteArray(0, -1)
            Assert.Equal(order, Encoding.ASCII.GetString(data, 0, 2))
            t = New Tiff(New Binary(data, order))
            Assert.Equal(order, t.ByteOrder)
            Assert.Equal("Ana", t.Page(0).Tag(ExifTag.Artist).Value)
            ' The width from the GDI+ file must survive both rewrites.
            Assert.Equal(4, CInt(t.Page(0).Tag(ExifTag.ImageWidth).Value))
        Next
    End Sub

    <Fact>
    Public Sub MakerNoteIfdIsLaidOutAgainWithItsOffsetsMended()
        ' II TIFF: IFD0 (Make "Canon", Exif pointer) at 8, Exif IFD (MakerNote) at 44, note at 62: an IFD whose
        ' offsets count from the TIFF's start, with the lens model (0x95) and a preview (0x201/0x202) behind it
        Dim s As New MemoryStream(), w As New BinaryWriter(s)
        w.Write({&H49, &H49, 42, 0, 8, 0, 0, 0})
        ' IFD0 takes 2 + 24 + 4 = 30 bytes, ending at 38, where the 6-byte "Canon\0" ends at 44.
        w.Write(2S) : Entry(w, &H10F, 2, 6, 38) : Entry(w, &H8769, 4, 1, 44) : w.Write(0)
        w.Write(Encoding.ASCII.GetBytes("Canon" & vbNullChar))
        ' The Exif IFD is 18 bytes, from 44 to 62. The 58-byte MakerNote runs from 62 to 120.
        w.Write(1S) : Entry(w, &H927C, 7, 58, 62) : w.Write(0)
        ' The note's IFD takes 42 bytes and ends at 104. The 12-byte lens string then lies at 104
        ' and the 4-byte preview at 116.
        w.Write(3S) : Entry(w, &H95, 2, 12, 104) : Entry(w, &H201, 4, 1, 116) : Entry(w, &H202, 4, 1, 4) : w.Write(0)
        w.Write(Encoding.ASCII.GetBytes("EF 50mm f/2" & vbNullChar)) : w.Write({&HFF, &HD8, &HFF, &HD9})
        Dim bin As New Binary(s.ToArray(), "II"), t As New Tiff(bin), reader As New TiffStruct(bin)
        ' what IFD.New does for the MakerNote tag of the Exif IFD
        Dim exif As New IFD(t, t.Page(0), reader, 44, True, "")
        Dim note As New MakerNotes(t, exif, reader, 62, 58, True, 0)
        ' The test requires ClearMSOffset to be set after reading this note.
        Assert.True(note.ClearMSOffset)
        Assert.Equal("EF 50mm f/2", note.IFD().Tag(CType(&H95, ExifTag)).Value)
        Assert.Equal({&HFF, &HD8, &HFF, &HD9}, note.ThumbNail(0).getByteArray(0, -1))
        exif.TagAdd(ExifTag.MakerNotes, note, TIFF_IFDType.UNDEFINED)
        t.Page(0).TagAdd(ExifTag.ExifIFDPointer, exif, TIFF_IFDType.LONG)

        ' The whole TIFF is written out and parsed again from the new bytes.
        Dim data As Byte() = t.Data().getByteArray(0, -1), t2 As New Tiff(New Binary(data, "II"))
        Dim exif2 As New IFD(t2, t2.Page(0), New TiffStruct(New Binary(data, "II")), CUInt(t2.Page(0).Tag(ExifTag.ExifIFDPointer).Value), True, "")
        Assert.Equal("EF 50mm f/2", exif2.Tag(ExifTag.LensModel).Value) ' FillExifData
        Dim moved As Byte() = CType(exif2.Tag(ExifTag.MakerNotes).Value, Byte())
        ' In the rewritten note, entry 0's value field sits at 2 + 8 = 10, and entry 1 (0x201)
        ' starts at 14, so its value is at 22.
        Dim lens As Integer = BitConverter.ToInt32(moved, 10), preview As Integer = BitConverter.ToInt32(moved, 22)
        ' The lens string has moved from 104, yet the offset still counts from the start of the
        ' TIFF, as the next assert reads it there.
        Assert.NotEqual(104, lens)
        Assert.Equal("EF 50mm f/2", Encoding.ASCII.GetString(data, lens, 11))
        Assert.Equal({&HFF, &HD8}, data.Skip(preview).Take(2).ToArray())
    End Sub

    <Fact>
    Public Sub DpiReadsShortResolutionsIntoTheirOwnAxes()
        Dim s As New MemoryStream(), w As New BinaryWriter(s)
        w.Write({&H49, &H49, 42, 0, 8, 0, 0, 0})
        ' Both resolutions are SHORTs stored inline, not RATIONALs.
        w.Write(2S) : Entry(w, &H11A, 3, 1, 96) : Entry(w, &H11B, 3, 1, 72) : w.Write(0)
        Dim d As DPI = New Tiff(New Binary(s.ToArray(), "II")).DPI
        Assert.Equal(96.0, d.XResolution.ToDouble())
        Assert.Equal(72.0, d.YResolution.ToDouble())
    End Sub

    <Fact>
    Public Sub ThirdOpcodeListIsFoundByItsOwnTagAndMissingTagsReadAsAbsent()
        Dim s As New MemoryStream(), w As New BinaryWriter(s)
        w.Write({&H49, &H49, 42, 0, 8, 0, 0, 0})
        ' The UNDEFINED 4-byte values are inline. Little-endian &H8070605 is stored as 05 06 07
        ' 08.
        w.Write(2S) : Entry(w, &HC741, 7, 4, &H4030201) : Entry(w, &HC742, 7, 4, &H8070605) : w.Write(0)
        Dim page As IFD = New Tiff(New Binary(s.ToArray(), "II")).Page(0), u As UNI_IFD = page
        Assert.Equal(New Byte() {5, 6, 7, 8}, u.TagValue(ExifTag.DNGOpcodeList3))
        ' A missing tag reads as Nothing, with length 0 and type Unknown.
        Assert.Null(u.TagValue(ExifTag.Artist))
        Assert.Equal(0, u.TagLength(ExifTag.Artist))
        Assert.Equal(TIFF_IFDType.Unknown, page.TagType(ExifTag.Artist))
    End Sub

    <Fact>
    Public Sub EmbeddedTiffIsWrittenWholeWithItsLength()
        Dim s As New MemoryStream(), w As New BinaryWriter(s)
        w.Write({&H49, &H49, 42, 0, 8, 0, 0, 0})
        ' The four ASCII bytes of the Artist value fit in the value field, and the copy read later
        ' must yield "Ana".
        w.Write(1S) : Entry(w, &H13B, 2, 4, &H616E41) : w.Write(0)
        Dim inner As New Tiff(New Binary(s.ToArray(), "II")) With {.IsMakerNotes = True} ' as IFD.New reads an embedded TIFF
        Dim t As New Tiff("II")
        t.Page(0).TagAdd(ExifTag.DNGPrivateData, inner, TIFF_IFDType.UNDEFINED)
        ' The first entry starts after the 8-byte header and the 2-byte count.
        Dim data As Byte() = t.Data().getByteArray(0, -1), pos As Integer = 10
        ' The scan steps 12 bytes at a time to the DNGPrivateData entry (0xC634).
        Do While BitConverter.ToUInt16(data, pos) <> &HC634 : pos += 12 : Loop
        ' The entry's count is at +4 and its offset at +8.
        Dim count As Integer = BitConverter.ToInt32(data, pos + 4), at As Integer = BitConverter.ToInt32(data, pos + 8)
        Assert.Equal(inner.DataLength(), count)
        ' The slice parses as a standalone TIFF, so the inner offsets must count from its own
        ' start.
        Dim copy As New Tiff(New Binary(data.Skip(at).Take(count).ToArray(), "II"))
        Assert.Equal("Ana", copy.Page(0).Tag(ExifTag.Artist).Value)
    End Sub

    <Fact>
    Public Sub ReadAndWriteOfTheByteAtTheEndAreBoundsErrors()
        ' The buffer is 14 bytes, so offset 14 is one past the end, and a SHORT at 13 would need
        ' byte 14.
        Dim reader As New TiffStruct(New Binary(New Byte() {&H49, &H49, 42, 0, 8, 0, 0, 0, 0, 0, 0, 0, 0, 0}, "II")), one As Object = CByte(1)
        Assert.Null(reader.Read(TIFF_IFDType.BYTE, 14, 1))
        Assert.Null(reader.Read(TIFF_IFDType.SHORT, 13, 1))
        Assert.False(reader.Write(TIFF_IFDType.BYTE, 14, one, 1))
        ' Each of the three failed accesses is recorded in Error.
        Assert.Equal(3, reader.Error.Count())
    End Sub

    <Fact>
    Public Sub ExifImportCopiesEachPageOntoItsOwnPage()
        Dim source As New Tiff("II"), target As New Tiff("II")
        For Each t As Tiff In {source, target}
            ' Each Tiff is given a second page.
            t.Page(0).PageAdd()
        Next
        source.Page(0).TagAdd(ExifTag.Artist, "A", TIFF_IFDType.ASCIIZ)
        source.Page(1).TagAdd(ExifTag.Artist, "B", TIFF_IFDType.ASCIIZ)
        Assert.True(target.ExifImport(source))
        Assert.Equal("A", target.Page(0).Tag(ExifTag.Artist).Value)
        Assert.Equal("B", target.Page(1).Tag(ExifTag.Artist).Value)
    End Sub

    <Fact>
    Public Sub PictureShrinksAStripImageWithOneSmallRatio()
        Dim page As IFD = New Tiff("II").Page(0)
        page.TagAdd(ExifTag.ImageWidth, 64US, TIFF_IFDType.SHORT) : page.TagAdd(ExifTag.ImageLength, 10US, TIFF_IFDType.SHORT)
        page.TagAdd(ExifTag.Compression, 1US, TIFF_IFDType.SHORT) : page.TagAdd(ExifTag.SamplesPerPixel, 3US, TIFF_IFDType.SHORT)
        page.TagAdd(ExifTag.BitsPerSample, New UShort() {8, 8, 8}, TIFF_IFDType.SHORT)
        ' An uncompressed RGB strip needs 64 × 10 × 3 = 1920 bytes.
        page.SetStrips(New Byte(64 * 10 * 3 - 1) {})
        ' The width ratio is 8/64 = 0.125 and the height ratio is 9/10 = 0.9.
        Using bmp As Bitmap = page.Picture(New Size(8, 9))
            Assert.NotNull(bmp)
        End Using
    End Sub

    ''' <summary>
    ''' BinaryWriter writes little-endian, which matches the II header these tests use.
    ''' </summary>
    Private Shared Sub Entry(w As BinaryWriter, tag As Integer, type As Integer, count As Integer, value As Integer)
        w.Write(CUShort(tag)) : w.Write(CUShort(type)) : w.Write(count) : w.Write(value)
    End Sub

    <Fact>
    Public Sub IimBlockIsReadBigEndianAndWrittenBackByteForByte()
        Dim s As New MemoryStream()
        ' Record 1:90 carries ESC % G, which matches the escape sequence given to the reader. 2:25
        ' appears twice. 2:120 has 300 data bytes, so its length bytes are 01 2C.
        For Each record As Integer() In {({1, 0, 0, 4}), ({1, 90, 27, 37, 71}), ({2, 0, 0, 4}), ({2, 5, 65}), ({2, 25, 66}), ({2, 25, 67}), {2, 120}.Concat(Enumerable.Repeat(120, 300)).ToArray()}
            s.Write({&H1C, CByte(record(0)), CByte(record(1)), CByte((record.Length - 2) >> 8), CByte((record.Length - 2) And 255)}, 0, 5)
            s.Write(record.Skip(2).Select(Function(b) CByte(b)).ToArray(), 0, record.Length - 2)
        Next
        ' The datasets take 345 bytes, padded to 348.
        Do While s.Length Mod 4 <> 0 : s.WriteByte(0) : Loop
        Dim iim As New IPTC(New Binary(s.ToArray(), "MM"), {New EscapeSequence("UTF-8", 65001, ChrW(27) & "%G")})
        ' Both 2:25 datasets count, for 7 in all.
        Assert.Equal(7, iim.Count())
        Assert.Equal(300, iim.Tag(IPTCRecord.Application, 120)(0).BinaryValue.Count)
        ' Writing back reproduces every length field, the duplicate datasets and the padding.
        Assert.Equal(s.ToArray(), iim.Data.getByteArray(0, -1))
    End Sub
End Class
