Imports System.Drawing.Imaging

Namespace Picture
''' <summary>
''' Bilder aus unkomprimierten Sensordaten (Streifen oder Kacheln) eines RAW-Bildes: die Werte werden
''' mit 12 oder 16 Bit in der angegebenen Bytefolge gelesen, je ein 2x2-Block des Farbfilters (RGGB)
''' ergibt ein RGB-Pixel, skaliert mit den Weißabgleich-Faktoren und dem Schwarzwert. Ohne RAW-Typ
''' werden die Streifen nach Bit je Pixel als Grau- (8, 16) oder RGB-Werte (24, 48) gelesen.
''' </summary>
Public Class RawRoutines
    Public Enum ByteOrder
        II
        MM
    End Enum

    Public Enum RawType
        [Nothing]
        Leica
        Panasonic
        Leaf
    End Enum

    Private mv_Data() As Byte
    Private mv_Bits, mv_Width, mv_Stride, mv_Height As Integer
    Private mv_Order As ByteOrder
    Private mv_Type As RawType
    Private mv_White() As Double = {1, 1, 1}
    Private mv_Black As Integer = 0

    Public Sub New(ByVal Data() As Byte, ByVal BitsPerSample As Integer, ByVal Width As Integer, ByVal Stride As Integer, ByVal Order As ByteOrder, ByVal Type As RawType)
        mv_Data = Data : mv_Bits = BitsPerSample : mv_Width = Width : mv_Stride = Stride
        mv_Order = Order : mv_Type = Type
        ' The height counts only whole rows, so a trailing partial row is dropped; a Stride of 0
        ' gives a height of 0.
        mv_Height = If(Stride > 0, Data.Length \ Stride, 0)
    End Sub

    ''' <summary>
    ''' Weißabgleich: Rot, Grün und Blau als Pegel (Faktor = Pegel / Grün) und der Schwarzwert.
    ''' </summary>
    Public Sub WhiteAdjustment(ByVal Red As UShort, ByVal Green As UShort, ByVal Blue As UShort, ByVal Black As UShort)
        ' A Green level of 0 is divided by 1 instead, so no division by zero occurs.
        Dim g As Double = If(Green = 0, 1, Green)
        mv_White = New Double() {Red / g, Green / g, Blue / g}
        mv_Black = Black
    End Sub

    ''' <summary>Sensorwert in Zeile y, Spalte x.</summary>
    Private Function Sample(ByVal x As Integer, ByVal y As Integer) As Integer
        Dim o As Integer = y * mv_Stride
        If mv_Bits = 12 Then
            ' At 12 bits, two samples share three bytes. For bytes AB CD EF in MM order, the even
            ' sample is ABC and the odd one DEF; in II order they are DAB and EFC.
            o += (x \ 2) * 3
            Dim b0 As Integer = mv_Data(o), b1 As Integer = mv_Data(o + 1), b2 As Integer = mv_Data(o + 2)
            If mv_Order = ByteOrder.MM Then
                Return If(x Mod 2 = 0, (b0 << 4) Or (b1 >> 4), ((b1 And &HF) << 8) Or b2)
            End If
            Return If(x Mod 2 = 0, b0 Or ((b1 And &HF) << 8), (b1 >> 4) Or (b2 << 4))
        End If
        ' At any other width, each sample takes two bytes.
        o += x * 2
        If mv_Order = ByteOrder.MM Then Return (CInt(mv_Data(o)) << 8) Or mv_Data(o + 1)
        Return mv_Data(o) Or (CInt(mv_Data(o + 1)) << 8)
    End Function

    ''' <summary>Wert auf 0..255, nach Schwarzwert und Faktor des Kanals.</summary>
    Private Function Level(ByVal value As Integer, ByVal channel As Integer, ByVal max As Integer) As Byte
        ' The black level is subtracted, the channel's factor is applied and the range is scaled
        ' to 0..255, then clamped. For example, with value 1000, black 0, factor 1 and max 4095,
        ' the result is 62.
        Dim v As Double = (value - mv_Black) * mv_White(channel) * 255 / Math.Max(1, max - mv_Black)
        Return CByte(Math.Max(0, Math.Min(255, Math.Round(v))))
    End Function

    Public Function GetFastRawPicture() As Bitmap
        Dim w, h As Integer, rgb() As Byte
        If mv_Type = RawType.Nothing Then
            ' Without a raw type, bits per pixel select the layout: 8 is grey at 8 bits, 16 is
            ' grey at 16, 24 is RGB at 8 and 48 is RGB at 16.
            Dim bpp As Integer = mv_Bits \ 8, channels As Integer = If(bpp >= 3, 3, 1), depth As Integer = If(bpp Mod 2 = 0, 16, 8)
            w = mv_Width : h = mv_Height
            ReDim rgb(w * h * 3 - 1)
            Dim saveBits As Integer = mv_Bits
            ' Sample is forced to read two-byte values here and is restored after the loop. Its x
            ' then counts samples, which is why the index below is x times channels.
            mv_Bits = 16
            For y As Integer = 0 To h - 1
                For x As Integer = 0 To w - 1
                    For c As Integer = 0 To 2
                        ' For grey, the same sample fills all three channels, but Level still
                        ' applies each channel's factor.
                        Dim i As Integer = x * channels + If(channels = 3, c, 0), v As Integer
                        If depth = 16 Then v = Sample(i, y) Else v = mv_Data(y * mv_Stride + i)
                        rgb((y * w + x) * 3 + c) = Level(v, c, (1 << depth) - 1)
                    Next
                Next
            Next
            mv_Bits = saveBits
        Else
            ' Each 2x2 RGGB block becomes one pixel, so an odd last row or column is dropped.
            w = mv_Width \ 2 : h = mv_Height \ 2
            ReDim rgb(w * h * 3 - 1)
            Dim max As Integer = (1 << mv_Bits) - 1
            For y As Integer = 0 To h - 1
                For x As Integer = 0 To w - 1
                    Dim o As Integer = (y * w + x) * 3
                    rgb(o) = Level(Sample(2 * x, 2 * y), 0, max)
                    ' The two green sites of the block are averaged.
                    rgb(o + 1) = Level((Sample(2 * x + 1, 2 * y) + Sample(2 * x, 2 * y + 1)) \ 2, 1, max)
                    rgb(o + 2) = Level(Sample(2 * x + 1, 2 * y + 1), 2, max)
                Next
            Next
        End If
        Dim bmp As New Bitmap(w, h, PixelFormat.Format24bppRgb)
        Dim data As BitmapData = bmp.LockBits(New Rectangle(0, 0, w, h), ImageLockMode.WriteOnly, PixelFormat.Format24bppRgb)
        Dim line(w * 3 - 1) As Byte
        For y As Integer = 0 To h - 1
            For x As Integer = 0 To w - 1
                Dim o As Integer = (y * w + x) * 3
                ' Format24bppRgb keeps each pixel's bytes in blue, green, red order, so red and
                ' blue are swapped here.
                line(x * 3) = rgb(o + 2) : line(x * 3 + 1) = rgb(o + 1) : line(x * 3 + 2) = rgb(o)
            Next
            ' Each row is copied at its own Stride offset, because the bitmap pads its rows.
            Runtime.InteropServices.Marshal.Copy(line, 0, data.Scan0 + y * data.Stride, line.Length)
        Next
        bmp.UnlockBits(data)
        Return bmp
    End Function

    ''' <summary>Das Bild, verkleinert auf höchstens Size, Seitenverhältnis erhalten.</summary>
    Public Function ReadThumbnail(ByVal Size As Size) As Bitmap
        Using pic As Bitmap = GetFastRawPicture()
            ' The factor is capped at 1, so the picture is never enlarged. For example, 3000x2000
            ' into 300x300 gives a factor of 0.1, which yields 300x200.
            Dim f As Double = Math.Min(1, Math.Min(Size.Width / pic.Width, Size.Height / pic.Height))
            Return New Bitmap(pic, Math.Max(1, CInt(pic.Width * f)), Math.Max(1, CInt(pic.Height * f)))
        End Using
    End Function
End Class
End Namespace
