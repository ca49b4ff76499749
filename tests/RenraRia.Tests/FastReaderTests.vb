Imports RenraRia.Picture
Imports RenraRia.Types

Public Class FastReaderTests

    <Fact>
    Public Sub FastJPEGReadsSizeAndSamplingFromTheFrameHeader()
        Dim file As String = IO.Path.Combine(NewFolder(), "a.jpg")
        Using bmp As New Bitmap(40, 24)
            bmp.Save(file, Imaging.ImageFormat.Jpeg)
        End Using
        ' FastJPEG is disposed by the Using block when the checks end.
        Using fj As New FastJPEG(file)
            Assert.Equal(40, fj.Width())
            Assert.Equal(24, fj.Height())
            ' 2x2 luma sampling, as libjpeg writes by default
            Assert.Equal(New SOF With {.YSampling = &H22}.Sampling(), fj.Sampling())
        End Using
    End Sub

    <Fact>
    Public Sub FastIFDReadsTagsSubIFDAndThumbnailFromAFile()
        ' A TIFF is built byte by byte in little-endian order (II), with every offset counted from
        ' the header that follows the four leading bytes.
        Dim ms As New MemoryStream, w As New BinaryWriter(ms)
        ' Each IFD entry is 12 bytes: a 2-byte tag, a 2-byte type, a 4-byte count and a 4-byte
        ' value or offset.
        Dim entry = Sub(tag As UShort, type As UShort, count As UInteger, value As UInteger)
                        w.Write(tag) : w.Write(type) : w.Write(count) : w.Write(value)
                    End Sub
        ' 4 bytes ahead of the TIFF header, as in a JPEG's APP1; offsets count from the header
        w.Write(New Byte() {0, 0, 0, 0, &H49, &H49, 42, 0}) : w.Write(8UI)
        ' IFD0 holds 5 entries, so it ends at 8 + 2 + 60 + 4 = 74. Its out-of-line data follows
        ' from there.
        w.Write(5US) ' IFD0 at 8
        ' ImageWidth is a SHORT stored inline. Make is 8 ASCII bytes, too long for the value
        ' field, so it sits at 74. XResolution is a RATIONAL at 82. BitsPerSample is 3 SHORTs (6
        ' bytes) at 90. The Exif pointer leads to 96.
        entry(&H100, 3, 1, 64) : entry(&H10F, 2, 8, 74) : entry(&H11A, 5, 1, 82) : entry(&H102, 3, 3, 90) : entry(&H8769, 4, 1, 96)
        ' IFD0's next-IFD pointer is 114, which makes IFD1 IFD0's Child.
        w.Write(114UI)
        w.Write(Text.Encoding.ASCII.GetBytes("TestCam" & vbNullChar)) : w.Write(300UI) : w.Write(1UI)
        w.Write(8US) : w.Write(8US) : w.Write(8US)
        ' The Exif IFD is 2 + 12 + 4 = 18 bytes, from 96 to 114. Its next pointer of 0 leaves it
        ' without a Child.
        w.Write(1US) : entry(&H8827, 3, 1, 200) : w.Write(0UI) ' Exif IFD at 96
        ' IFD1 gives the thumbnail's offset (0x201) as 144, right after its own 30 bytes, and its
        ' length (0x202) as 4.
        w.Write(2US) : entry(&H201, 4, 1, 144) : entry(&H202, 4, 1, 4) : w.Write(0UI) ' IFD1 at 114
        w.Write(New Byte() {&HFF, &HD8, &HFF, &HD9})
        Dim file As String = IO.Path.Combine(NewFolder(), "a.tif")
        IO.File.WriteAllBytes(file, ms.ToArray())

        Using fs As New FileStream(file, FileMode.Open, FileAccess.Read)
            ' The call passes 4, the number of bytes ahead of the header, and 8, IFD0's offset
            ' from that header.
            Dim ifd0 As New FastIFD(fs, New IConvert, 4, Nothing, 8)
            Assert.Equal(5, ifd0.Count())
            Assert.Equal(64US, ifd0.TagValue(ExifTag.ImageWidth))
            Assert.Equal("TestCam", ifd0.TagValue(ExifTag.Make))
            ' The RATIONAL 300/1 converts to 300.0.
            Assert.Equal(300.0, CType(ifd0.TagValue(ExifTag.XResolution), Bruch_UINT).ToDouble())
            Assert.Equal(New UShort() {8, 8, 8}, ifd0.TagValue(ExifTag.BitsPerSample))
            ' Asked for as UNDEFINED, Make comes back as raw bytes that keep the trailing NUL,
            ' while TagValue returns the string without it.
            Assert.Equal(Text.Encoding.ASCII.GetBytes("TestCam" & vbNullChar), ifd0.Value(ExifTag.Make, TIFF_IFDType.UNDEFINED))
            Assert.False(ifd0.TagExists(ExifTag.Orientation))
            ' The first element of the pointer tag's value is the Exif sub-IFD, already read.
            Dim exif As FastIFD = ifd0.Value(ExifTag.ExifIFDPointer)(0)
            Assert.Equal(200US, exif.TagValue(ExifTag.ISOSpeedRatings))
            Assert.Null(exif.Child)
            Dim ifd1 As FastIFD = ifd0.Child
            Assert.Null(ifd1.Child)
            Assert.True(ifd1.ThumbNailExists())
            ' The four bytes written at offset 144 come back as the thumbnail.
            Assert.Equal(New Byte() {&HFF, &HD8, &HFF, &HD9}, ifd1.ThumbNail().getByteArray(0, -1))
        End Using
    End Sub

End Class
