Imports System.Drawing.Imaging
Imports RenraRia.Picture
Imports RenraRia.Picture.Encoding
Imports RenraRia.Picture.Routinen.Drawing

Public Class EncoderTests

    ''' <summary>
    ''' Decodes the JPEG bytes with GDI+ and requires the decoded picture to match the original's
    ''' size. It then sums the absolute R, G and B differences over every pixel and divides by width
    ''' × height × 3, which gives the mean error per channel on the 0–255 scale. If every channel is
    ''' off by exactly 1, the result is 1.0.
    ''' </summary>
    Private Shared Function MeanError(original As Bitmap, jpeg As Byte()) As Double
        Dim sum As Double = 0
        Using decoded As New Bitmap(New MemoryStream(jpeg))
            Assert.Equal(original.Size, decoded.Size)
            For y = 0 To original.Height - 1
                For x = 0 To original.Width - 1
                    Dim a = original.GetPixel(x, y), b = decoded.GetPixel(x, y)
                    ' CInt widens the first operand, so the subtraction runs in Integer and a
                    ' negative difference such as 3 − 5 does not overflow a Byte.
                    sum += Math.Abs(CInt(a.R) - b.R) + Math.Abs(CInt(a.G) - b.G) + Math.Abs(CInt(a.B) - b.B)
                Next
            Next
        End Using
        Return sum / (original.Width * original.Height * 3)
    End Function

    <Fact>
    Public Sub BitmapEncodedAt444DecodesBackWithinAFewLevels()
        ' 37x21 cuts blocks at the right and lower edges
        Dim bmp As New Bitmap(37, 21, PixelFormat.Format24bppRgb)
        ' The colour ramps stay inside 0–255 for every pixel. At x=36, y=20: R = 252 mod 256 =
        ' 252, G = 240, B = 255 − 108 − 80 = 67.
        For y = 0 To 20
            For x = 0 To 36
                bmp.SetPixel(x, y, Color.FromArgb((x * 7) Mod 256, y * 12, 255 - x * 3 - y * 4))
            Next
        Next
        Using ms As New MemoryStream, w As New BinaryWriter(ms)
            JPEGEncoder.EncodeImage(bmp, w, 90)
            ' Flush pushes anything the writer still buffers into the MemoryStream before ToArray
            ' copies it.
            w.Flush()
            ' A mean error of up to 2 levels per channel is accepted at quality 90.
            Assert.InRange(MeanError(bmp, ms.ToArray()), 0, 2)
        End Using
        ' the same through the markers of a JPEG object
        Dim jpg As New JPEG(bmp, 90, SubSampling.Sampling_4_4_4)
        ' The sampling chosen in the constructor must be reported back unchanged.
        Assert.Equal(SubSampling.Sampling_4_4_4, jpg.SubSampling)
        Assert.InRange(MeanError(bmp, jpg.Data().toArray()), 0, 2)
    End Sub

    <Fact>
    Public Sub RedBlueViewTakesRedFromTheLeftAndBlueFromTheRight()
        Dim left As New Bitmap(6, 4), right As New Bitmap(6, 4)
        Using g = Graphics.FromImage(left) : g.Clear(Color.FromArgb(200, 100, 50)) : End Using
        Using g = Graphics.FromImage(right) : g.Clear(Color.FromArgb(20, 60, 240)) : End Using
        ' Both inputs are 6×4, so the size check passes and every output pixel combines the two
        ' flat colours.
        Dim view As Bitmap = Work3D.Convert2RedBlueView(left, right)
        ' the grey of each picture at half strength: 0.5 * 124.2 and 0.5 * 68.6
        For Each p In {New Point(0, 0), New Point(5, 3)}
            Dim c = view.GetPixel(p.X, p.Y)
            ' Half of 124.2 is 62.1, so the range 60–64 allows for rounding. The green channel is
            ' always 0 in this view.
            Assert.InRange(c.R, 60, 64)
            Assert.Equal(0, c.G)
            ' Half of 68.56 is about 34.3, centred in the range 32–36.
            Assert.InRange(c.B, 32, 36)
        Next

        ' A 5×4 right picture against the 6×4 left one must raise Exception3D rather than produce
        ' a picture.
        Dim ex = Assert.Throws(Of Exception3D)(Function() Work3D.Convert2RedBlueView(left, New Bitmap(5, 4)))
        Assert.Equal(Exception3D.ErrorType.ImageSize, ex.Type)
        ' The message embeds both sizes in the Size.ToString form "{Width=…, Height=…}".
        Assert.Equal("The images differ in size: left {Width=6, Height=4}, right {Width=5, Height=4}.", ex.Message)
    End Sub

End Class
