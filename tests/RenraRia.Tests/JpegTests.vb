Imports RenraRia.Picture

Public Class JpegTests

    Private Shared Function Segment(marker As Byte, payload As Byte()) As Byte()
        Return New Byte() {&HFF, marker, CByte((payload.Length + 2) >> 8), CByte((payload.Length + 2) And 255)}.Concat(payload).ToArray()
    End Function

    <Fact>
    Public Sub JpegParsesAndWritesBackByteIdentical()
        Dim raw As Byte()
        Using bmp As New Bitmap(16, 8), stream As New MemoryStream()
            For x = 0 To 15 : bmp.SetPixel(x, x \ 2, Color.FromArgb(x * 16, 255 - x * 16, 99)) : Next
            bmp.Save(stream, Imaging.ImageFormat.Jpeg)
            raw = stream.ToArray()
        End Using
        ' JPEG.Data merges the tables into one DHT and one DQT; Type Thumbnail skips the APP0 rewrite,
        ' which stops at App0Read's emptied JFIF test
        raw = New JPEG(New Binary(raw)) With {.Type = JPEGType.Thumbnail}.Data().toArray()
        Dim ascii = System.Text.Encoding.ASCII
        Dim iim As Byte() = {&H1C, 2, 5, 0, 4, 84, 101, 115, 116}
        Dim app13 = ascii.GetBytes("Photoshop 3.0" & ChrW(0) & "8BIM").Concat({4, 4, 0, 0, 0, 0, 0, 9}).Concat(iim).Concat({0}).ToArray()
        Dim app0End = 4 + raw(4) * 256 + raw(5)
        ' entropy data with a restart marker and a stuffed FF 00
        Dim file = raw.Take(app0End).Concat(Segment(&HED, app13)).Concat(Segment(&HFE, ascii.GetBytes("comment"))) _
            .Concat(raw.Skip(app0End).Take(raw.Length - app0End - 2)).Concat({&HFF, &HD0, 7, &HFF, 0, &HFF, &HD9}).ToArray()

        Dim jpeg As New JPEG(New Binary(file)) With {.Type = JPEGType.Thumbnail}
        Assert.True(jpeg.Init())
        Assert.Equal({16, 8}, {jpeg.Width(), jpeg.Height()})
        Assert.Equal(1, jpeg.MarkerPositions(JPEG_Marker.DATA).Length)
        Assert.Equal(file, jpeg.Data().toArray())
        ' APP13 written again from its 8BIM block: big-endian length, same bytes
        jpeg.IPTCData = New Binary(iim)
        Assert.Equal(file, jpeg.Data().toArray())

        ' a little-endian Exif APP1 is read into the Tiff: Orientation 6
        Dim exif = ascii.GetBytes("Exif" & ChrW(0) & ChrW(0) & "II").Concat({42, 0, 8, 0, 0, 0, 1, 0, &H12, 1, 3, 0, 1, 0, 0, 0, 6, 0, 0, 0, 0, 0, 0, 0}).ToArray()
        Assert.Equal(6, New JPEG(New Binary(file.Take(2).Concat(Segment(&HE1, exif)).Concat(file.Skip(2)).ToArray())).Orientation())

        Assert.False(New JPEG(New Binary(ascii.GetBytes("not a JPEG file"))).Init())
    End Sub

    <Fact>
    Public Sub EncodedJpegTakesANewPictureAndAnIccProfileOfOneFullSegment()
        Dim jpeg As New JPEG(New Bitmap(16, 8), 90, SubSampling.Sampling_4_4_4) With {.Type = JPEGType.Thumbnail}
        jpeg.Picture = New Bitmap(24, 16)
        Assert.Equal({24, 16}, {jpeg.Width(), jpeg.Height()})
        ' 65519 bytes and the 14-byte header fill one APP2 of length 65535; the last byte goes to a second
        jpeg.ICCData = New Binary(New Byte(65519) {})
        Assert.NotNull(jpeg.Data())
        Assert.Equal({65535, 17}, jpeg.Markers(JPEG_Marker.APP2).Select(Function(m) m.Length))
    End Sub

    <Fact>
    Public Sub App13SortsASecondIptcBlockWithoutLooping()
        Dim app13 As New App13()
        app13.TagAdd(1028) : app13.TagAdd(1061)
        Assert.True(Threading.Tasks.Task.Run(Sub() app13.TagAdd(1028)).Wait(5000))
        Assert.Equal({"0404", "0404", "0425"}, app13.Tags())
    End Sub

End Class
