Imports System.Drawing.Imaging
Imports RenraRia.Picture
Imports RenraRia.Types

''' <summary>
''' The tests build a two-frame stereo MPO from encoded JPEGs and check the bit layout of the MP
''' entry attribute.
''' </summary>
Public Class MpoTests

    <Fact>
    Public Sub StereoPictureIsWrittenAsMpoWithBothPictures()
        ' The two pictures differ only in blue (40 against 220), so decoding the wrong frame would
        ' show up in the B channel.
        Dim pictures(1) As Bitmap, jpegs(1) As JPEG
        For i = 0 To 1
            pictures(i) = New Bitmap(24, 16, PixelFormat.Format24bppRgb)
            For y = 0 To 15
                For x = 0 To 23
                    pictures(i).SetPixel(x, y, Color.FromArgb(x * 10, y * 15, If(i = 0, 40, 220)))
                Next
            Next
            ' Type Thumbnail skips the APP0 rewrite, which stops at App0Read's emptied JFIF test
            jpegs(i) = New JPEG(pictures(i), 90, SubSampling.Sampling_4_4_4) With {.Type = JPEGType.Thumbnail}
        Next
        Assert.True(jpegs(0).MPOAddStereoPicture(jpegs(1), Nothing, Nothing, New Bruch_UINT(1, 1)))
        ' After the stereo picture is added, the first JPEG reports two pages.
        Assert.Equal(2, jpegs(0).Pages())
        Dim file = jpegs(0).Data().toArray()
        ' the MPF structure is counted once, however often Data runs
        Assert.Equal(file, jpegs(0).Data().toArray())

        Dim entries = jpegs(0).MPOEntries()
        Assert.Equal(MPTypeCode.MultiFrameImageDisparity, entries(1).MPTypeCode)
        ' The two image sizes together cover the whole file: the first frame's size includes its
        ' MPF header and the second frame fills the rest.
        Assert.Equal(file.Length, entries(0).ImageSize + entries(1).ImageSize)
        ' MP offsets count from the byte right after the "MPF" identifier and its NUL, hence the
        ' +4.
        Dim mpfStart = System.Text.Encoding.ASCII.GetString(file).IndexOf("MPF" & ChrW(0)) + 4
        ' The stream is limited to the second frame's bytes, so GDI+ decodes only that frame.
        Using decoded As New Bitmap(New MemoryStream(file, mpfStart + entries(1).ImageOffset, entries(1).ImageSize))
            For Each p In {New Point(0, 0), New Point(23, 15), New Point(12, 8)}
                Dim a = pictures(1).GetPixel(p.X, p.Y), b = decoded.GetPixel(p.X, p.Y)
                ' A summed error of up to 12 levels over the three channels is allowed at each
                ' sampled point.
                Assert.InRange(Math.Abs(CInt(a.R) - b.R) + Math.Abs(CInt(a.G) - b.G) + Math.Abs(CInt(a.B) - b.B), 0, 12)
            Next
        End Using
        Assert.True(New JPEG(New Binary(file)).IsMPO())
    End Sub

    <Fact>
    Public Sub MpEntryFlagsUseTheirOwnAttributeBits()
        ' representative image, baseline MP primary image
        Dim entry As New MPEntry With {.ImageAttribute = &H20030000UI}
        ' Bit 29 (0x20000000) marks the representative image, and 0x030000 is the type code.
        Assert.True(entry.FlagRepresentativeImage)
        Assert.False(entry.DependentParentImageFlag)
        ' Setting the parent flag adds bit 31: 0x20030000 Or 0x80000000 = 0xA0030000.
        entry.DependentParentImageFlag = True
        ' Bit 30, the child flag, stays clear, so each flag reads only its own bit.
        Assert.False(entry.DependentChildImageFlag)
        Assert.Equal(&HA0030000UI, entry.ImageAttribute)
    End Sub

End Class
