Imports System.Text
Imports RenraRia.Picture

''' <summary>The actions that open pictures through the Picture class, run as a user would.</summary>
Public Class PictureTests

    ' Exif TIFF with one IFD0 tag: Artist "Ana"
    Private Shared ReadOnly ArtistExif As Byte() = {&H49, &H49, 42, 0, 8, 0, 0, 0, 1, 0, &H3B, 1, 2, 0, 4, 0, 0, 0, &H41, &H6E, &H61, 0, 0, 0, 0, 0}
    ''' <summary>
    ''' This minimal XMP packet is searched for as plain text in the files.
    ''' </summary>
    Private Const Xmp As String = "<x:xmpmeta xmlns:x='adobe:ns:meta/'/>"

    ''' <summary>A 32x24 JPEG; with exif, an Exif APP1 holding it right after SOI.</summary>
    Private Shared Function Jpeg(file As String, Optional exif As Byte() = Nothing) As String
        Using bmp As New Bitmap(32, 24), ms As New MemoryStream()
            bmp.Save(ms, Imaging.ImageFormat.Jpeg)
            Dim data As Byte() = ms.ToArray()
            If exif IsNot Nothing Then
                ' Only the low byte of the APP1 length is set. The length is exif.Length + 8 (2
                ' length bytes and the 6-byte "Exif\0\0" header), which is 34 for ArtistExif.
                Dim app1 As Byte() = {&HFF, &HE1, 0, CByte(exif.Length + 8), &H45, &H78, &H69, &H66, 0, 0}
                ' The APP1 segment goes in right after the 2-byte SOI marker.
                data = data.Take(2).Concat(app1).Concat(exif).Concat(data.Skip(2)).ToArray()
            End If
            IO.File.WriteAllBytes(file, data)
        End Using
        Return file
    End Function

    ''' <summary>A 1x1 grey uncompressed TIFF; with xmp, an XMP tag (700) too.</summary>
    Private Shared Function Tiff(file As String, xmp As String) As String
        ' The IFD gets six entries, plus one more for XMP.
        Dim ms As New MemoryStream, w As New BinaryWriter(ms), n As UShort = If(xmp Is Nothing, 6US, 7US)
        Dim entry = Sub(tag As UShort, type As UShort, count As Integer, value As Integer)
                        w.Write(tag) : w.Write(type) : w.Write(count) : w.Write(value)
                    End Sub
        w.Write({&H49, &H49, 42, 0, 8, 0, 0, 0}) : w.Write(n)
        ' The pixel byte follows the 8-byte header, the 2-byte count, the 12-byte entries and the
        ' 4-byte next pointer: 86 with six entries, 98 with seven.
        Dim pixel As Integer = 8 + 2 + 12 * n + 4
        ' Width and length are 1, BitsPerSample is 8, Compression 1 means uncompressed, and there
        ' is one strip of one byte at the pixel offset.
        entry(256, 3, 1, 1) : entry(257, 3, 1, 1) : entry(258, 3, 1, 8) : entry(259, 3, 1, 1) : entry(273, 4, 1, pixel) : entry(279, 4, 1, 1)
        ' The XMP bytes sit at pixel + 2 because a 2-byte short holds the pixel.
        If xmp IsNot Nothing Then entry(700, 1, xmp.Length, pixel + 2)
        ' The 0 ends the IFD chain. The short writes the grey value 200 and then a 0, which fills
        ' the gap before the XMP.
        w.Write(0) : w.Write(CShort(200))
        If xmp IsNot Nothing Then w.Write(Encoding.ASCII.GetBytes(xmp))
        IO.File.WriteAllBytes(file, ms.ToArray())
        Return file
    End Function

    Private Shared Function Holds(file As String, text As String) As Boolean
        ' The file is decoded as ASCII so that a plain substring search can find the metadata
        ' text.
        Return Encoding.ASCII.GetString(IO.File.ReadAllBytes(file)).Contains(text)
    End Function

    <Fact>
    Public Sub BinWritesTheExifBesideEachPictureThatHasIt()
        Dim dir As String = NewFolder()
        ' Only a.jpg carries Exif, and the program must still exit with 0.
        Assert.Equal(0, RunProgram("-raus", "-bin", Jpeg(IO.Path.Combine(dir, "a.jpg"), ArtistExif), Jpeg(IO.Path.Combine(dir, "b.jpg"))))
        Dim exif As Byte() = IO.File.ReadAllBytes(IO.Path.Combine(dir, "a.exif"))
        ' The sidecar starts with the "Exif\0\0" header, followed by the little-endian TIFF
        ' header.
        Assert.Equal({&H45, &H78, &H69, &H66, 0, 0, &H49, &H49, 42, 0}, exif.Take(10).ToArray())
        Assert.True(Holds(IO.Path.Combine(dir, "a.exif"), "Ana"))
        ' A picture without Exif must get no sidecar.
        Assert.False(IO.File.Exists(IO.Path.Combine(dir, "b.exif")))
    End Sub

    <Fact>
    Public Sub ThmMakesAThumbnailFromAJpegWithoutExif()
        Dim dir As String = NewFolder()
        Assert.Equal(0, RunProgram("-raus", "-thm", Jpeg(IO.Path.Combine(dir, "a.jpg"))))
        Using thm As New Bitmap(IO.Path.Combine(dir, "a.THM"))
            Assert.Equal(Imaging.ImageFormat.Jpeg, thm.RawFormat)
            ' The thumbnail's longer side is 160 pixels, whatever the 32×24 source's orientation.
            Assert.Equal(160, Math.Max(thm.Width, thm.Height))
        End Using
    End Sub

    <Fact>
    Public Sub MetaWritesTheSidecarsThatPlusMetaPutsBack()
        Dim dir As String = NewFolder()
        Dim j As String = Jpeg(IO.Path.Combine(dir, "a.jpg"), ArtistExif), t As String = Tiff(IO.Path.Combine(dir, "b.tif"), Xmp)
        Assert.Equal(0, RunProgram("-raus", "-meta", j, t))
        Assert.True(Holds(IO.Path.Combine(dir, "a.exif"), "Ana"))
        ' The XMP sidecar holds exactly the packet from tag 700.
        Assert.Equal(Xmp, IO.File.ReadAllText(IO.Path.Combine(dir, "b.xmp")))

        ' Both files are rebuilt without metadata, so whatever +meta restores can only come from
        ' the sidecars.
        Jpeg(j) : Tiff(t, Nothing)
        Assert.Equal(0, RunProgram("-raus", "+meta", j, t))
        ' Artist is read back through the JPEG's Exif, first page.
        Assert.Equal("Ana", New JPEG(New Binary(IO.File.ReadAllBytes(j), "MM")).ExifObject().Page(0).Tag(ExifTag.Artist).Value)
        Assert.True(Holds(t, Xmp))
    End Sub
End Class
