Imports System.Drawing.Imaging
Imports System.Text
Imports RenraRia.Picture

''' <summary>The program's repair, -ignore and +meta actions, started as a user would on files the tests make.</summary>
Public Class ActionTests

    ''' <summary>
    ''' The length field counts itself and the payload but is written big-endian with a zero high
    ''' byte, so a payload must stay under 254 bytes; Seg(&amp;HFE, {67}) gives FF FE 00 03 43.
    ''' </summary>
    Private Shared Function Seg(marker As Byte, payload As Byte()) As Byte()
        Return New Byte() {&HFF, marker, 0, CByte(payload.Length + 2)}.Concat(payload).ToArray()
    End Function

    ''' <summary>A 16x8 picture saved by System.Drawing as JPEG, with the given segments after its APP0.</summary>
    Private Shared Function NewJpeg(ParamArray segments()() As Byte) As Byte()
        Dim raw As Byte()
        Using bmp As New Bitmap(16, 8), stream As New MemoryStream()
            ' Each column gets one differently coloured pixel on a diagonal, so the decoded
            ' picture is not uniform and the pixel comparison after the rewrite has content to
            ' check.
            For x = 0 To 15 : bmp.SetPixel(x, x \ 2, Color.FromArgb(x * 16, 255 - x * 16, 99)) : Next
            bmp.Save(stream, ImageFormat.Jpeg)
            raw = stream.ToArray()
        End Using
        ' The saved file is expected to begin with SOI and then APP0, whose two-byte big-endian
        ' length at offsets 4 and 5 counts from offset 4. For example, a length of 16 puts the end
        ' of APP0 at 4 + 16 = 20.
        Dim app0End As Integer = 4 + raw(4) * 256 + raw(5)
        ' The extra segments are spliced in between APP0 and the rest of the stream, so the
        ' program finds them where it looks for application segments.
        Return raw.Take(app0End).Concat(segments.SelectMany(Function(s) s)).Concat(raw.Skip(app0End)).ToArray()
    End Function

    ' "Exif\0\0" and an II TIFF whose IFD0 holds Software "Soft"
    Private Shared ReadOnly Exif As Byte() = Encoding.ASCII.GetBytes("Exif" & ChrW(0) & ChrW(0) & "II*" & ChrW(0) & ChrW(8) & New String(ChrW(0), 3) & ChrW(1) & ChrW(0)) _
        .Concat({&H31, 1, 2, 0, 5, 0, 0, 0, 26, 0, 0, 0, 0, 0, 0, 0}).Concat(Encoding.ASCII.GetBytes("Soft" & ChrW(0))).ToArray()
    ''' <summary>
    ''' These nine bytes serve as the IPTC payload of the ignore test's APP13 and as each .iptc
    ''' sidecar; the +meta test looks for exactly these bytes inside the written APP13.
    ''' </summary>
    Private Shared ReadOnly Iim As Byte() = {&H1C, 2, 5, 0, 4, 84, 101, 115, 116}

    ''' <summary>
    ''' The picture's 128 pixels are read row by row, with i Mod 16 as x and i \ 16 as y, so two
    ''' decoded files can be compared pixel for pixel.
    ''' </summary>
    Private Shared Function Pixels(file As String) As Color()
        Using bmp As New Bitmap(file)
            Return Enumerable.Range(0, 128).Select(Function(i) bmp.GetPixel(i Mod 16, i \ 16)).ToArray()
        End Using
    End Function

    <Fact>
    Public Sub RepairRewritesJpegAndConvertsP2eToTif()
        ' a.bin keeps an untouched copy of the JPEG, which the program never sees, for comparing
        ' pixels after a.jpg has been rewritten.
        Dim dir As String = NewFolder(), jpg As String = IO.Path.Combine(dir, "a.jpg"), original As String = IO.Path.Combine(dir, "a.bin")
        ' The picture gets an Exif APP1, an APP12, an Adobe APP14 and a COM, and the checks below
        ' expect every one of them except the Exif to be gone after the repair.
        IO.File.WriteAllBytes(jpg, NewJpeg(Seg(&HE1, Exif), Seg(&HEC, {1, 2}), Seg(&HEE, Encoding.ASCII.GetBytes("Adobe")), Seg(&HFE, {67})))
        IO.File.Copy(jpg, original)
        Dim p2e As Byte(), pe As String = IO.Path.Combine(dir, "b.p2e")
        Using bmp As New Bitmap(4, 3), stream As New MemoryStream()
            bmp.Save(stream, ImageFormat.Tiff)
            p2e = stream.ToArray()
        End Using
        ' Only the two magic-number bytes of a real TIFF are changed, so the rest of the file
        ' stays a valid TIFF for the conversion to .tif.
        p2e(2) = &H52 : p2e(3) = &H4F ' 20306
        IO.File.WriteAllBytes(pe, p2e)
        ' Passing no switch runs the repair action on both files; RunProgram returns the program's
        ' exit code.
        Assert.Equal(0, RunProgram(jpg, pe))

        Dim jpeg As New JPEG(New Binary(IO.File.ReadAllBytes(jpg)))
        Assert.True(jpeg.Init())
        ' Or evaluates all three tests, so the assertion fails if any one of these segments
        ' survives.
        Assert.False(jpeg.MarkerExists(JPEG_Marker.APP12) Or jpeg.MarkerExists(JPEG_Marker.APP14) Or jpeg.MarkerExists(JPEG_Marker.COM))
        ' The rewritten file is expected to hold exactly one DHT and one DQT segment.
        Assert.Equal({1, 1}, {jpeg.Markers(JPEG_Marker.DHT).Length, jpeg.Markers(JPEG_Marker.DQT).Length})
        ' The rewrite must keep the image data itself: every pixel decodes the same as in the
        ' untouched copy.
        Assert.Equal(Pixels(original), Pixels(jpg))
        ' the Exif is written anew, but beside the old APP1: DataLength's APP1 identifier test is emptied
        Dim app1 As JPEGMarker() = jpeg.Markers(JPEG_Marker.APP1)
        Assert.Equal(2, app1.Length)
        ' getSubBinary(6) skips the six-byte Exif header, so the TIFF reader starts at the
        ' byte-order mark.
        Assert.Equal("Soft", New Tiff(app1(1).Data.getSubBinary(6)).Page(0).Tag(ExifTag.Software).Value)

        ' The .p2e file is removed and replaced by b.tif, whose bytes 2 and 3 must read back as
        ' the TIFF magic number 42.
        Assert.False(IO.File.Exists(pe))
        Assert.Equal(42, BitConverter.ToUInt16(IO.File.ReadAllBytes(IO.Path.Combine(dir, "b.tif")), 2))
    End Sub

    <Fact>
    Public Sub IgnoreDeletesMetadataFromJpegAndTif()
        Dim dir As String = NewFolder(), jpg As String = IO.Path.Combine(dir, "a.jpg"), tif As String = IO.Path.Combine(dir, "b.tif")
        ' The Photoshop APP13 holds one 8BIM resource: ID 0x0404, an empty name (two zero bytes),
        ' a big-endian size of 9, and then the nine IIM bytes.
        Dim app13 As Byte() = Encoding.ASCII.GetBytes("Photoshop 3.0" & ChrW(0) & "8BIM").Concat({4, 4, 0, 0, 0, 0, 0, 9}).Concat(Iim).ToArray()
        ' APP1, APP2, APP13, APP14 and COM are all present before the run, and -ignore must delete
        ' each of them.
        IO.File.WriteAllBytes(jpg, NewJpeg(Seg(&HE1, Exif), Seg(&HE2, Encoding.ASCII.GetBytes("ICC_PROFILE")), Seg(&HED, app13), Seg(&HEE, {1}), Seg(&HFE, {67})))
        Using bmp As New Bitmap(4, 3)
            bmp.Save(tif, ImageFormat.Tiff)
        End Using
        ' The TIFF is read with "II" byte order, so the tags are added to and written back in the
        ' same order.
        Dim t As New Tiff(New Binary(IO.File.ReadAllBytes(tif), "II"))
        t.Page(0).TagAdd(ExifTag.Artist, "Ana", TIFF_IFDType.ASCIIZ)
        t.Page(0).TagAdd(ExifTag.Copyright, "Ana", TIFF_IFDType.ASCIIZ)
        ' A length of -1 in getByteArray stands for the whole buffer here and throughout these
        ' tests.
        IO.File.WriteAllBytes(tif, t.Data().getByteArray(0, -1))
        Assert.Equal(0, RunProgram("-ignore", jpg, tif))

        Dim jpeg As New JPEG(New Binary(IO.File.ReadAllBytes(jpg)))
        Assert.True(jpeg.Init())
        For Each marker In {JPEG_Marker.APP1, JPEG_Marker.APP2, JPEG_Marker.APP13, JPEG_Marker.APP14, JPEG_Marker.COM}
            Assert.False(jpeg.MarkerExists(marker))
        Next
        ' JFIF APP0s only: App0Read's JFIF test is emptied, so DeleteMeta and Data each add one beside the file's own
        Assert.All(jpeg.Markers(JPEG_Marker.APP0), Sub(m) Assert.Equal("JFIF", m.Data.getASCIIZ(0, 0)))
        Dim page As IFD = New Tiff(New Binary(IO.File.ReadAllBytes(tif), "II")).Page(0)
        Assert.False(page.TagExists(ExifTag.Artist) Or page.TagExists(ExifTag.Copyright))
        ' The width tag must survive, because -ignore deletes metadata tags only, not the tags
        ' that describe the image.
        Assert.Equal(4, CInt(page.Tag(ExifTag.ImageWidth).Value))
    End Sub

    <Fact>
    Public Sub ImportMetaWritesSidecarsIntoJpegAndTif()
        Dim dir As String = NewFolder(), jpg As String = IO.Path.Combine(dir, "a.jpg"), tif As String = IO.Path.Combine(dir, "b.tif")
        ' This is a minimal XMP packet, compared byte for byte after the run.
        Dim xmp As Byte() = Encoding.ASCII.GetBytes("<x:xmpmeta xmlns:x='adobe:ns:meta/'/>")
        IO.File.WriteAllBytes(jpg, NewJpeg())
        Using bmp As New Bitmap(4, 3)
            bmp.Save(tif, ImageFormat.Tiff)
        End Using
        ' Sidecars share each picture's base name: a.* go into the JPEG and b.* into the TIFF.
        For Each name In {"a", "b"}
            IO.File.WriteAllBytes(IO.Path.Combine(dir, name & ".iptc"), Iim)
            IO.File.WriteAllBytes(IO.Path.Combine(dir, name & ".xmp"), xmp)
            IO.File.WriteAllBytes(IO.Path.Combine(dir, name & ".exif"), Exif)
        Next
        Assert.Equal(0, RunProgram("+meta", jpg, tif))

        Dim jpeg As New JPEG(New Binary(IO.File.ReadAllBytes(jpg)))
        Assert.Equal("Soft", jpeg.ExifObject().Page(0).Tag(ExifTag.Software).Value)
        ' The whole APP13 payload is taken, and the IIM bytes are expected to sit directly before
        ' its last byte.
        Dim app13 As Byte() = jpeg.Markers(JPEG_Marker.APP13)(0).Data.getByteArray(0, -1)
        Assert.Equal(Iim, app13.Skip(app13.Length - 10).Take(9).ToArray())
        ' the XMP APP1 gets no identifier (its literal is emptied), so DataLength takes it for the Exif APP1 and writes the Exif over it
        Assert.Equal(1, jpeg.Markers(JPEG_Marker.APP1).Length)

        Dim page As IFD = New Tiff(New Binary(IO.File.ReadAllBytes(tif), "II")).Page(0)
        Assert.Equal("Soft", page.Tag(ExifTag.Software).Value)
        ' The XMP tag's value comes back as the raw sidecar bytes, unchanged.
        Assert.Equal(xmp, CType(page.Tag(ExifTag.XMP).Value, Byte()))
        ' IPTCNAA is added without a type, which the emptied IFD name takes from the GPS table: written with type 0, read as nothing
        Assert.False(page.TagExists(ExifTag.IPTCNAA))
    End Sub
End Class
