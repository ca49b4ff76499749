Imports RenraRia.Picture
Imports RenraRia.Picture.ColorProfile

Public Class CiffIccTests

    <Fact>
    Public Sub IccReadsTheAdobeRgbProfileBack()
        ' ICC profiles are big-endian, so the Binary is given the "BigEndian" order name.
        Dim icc As New ICC(New Binary(ICCProfile.AdobeRGB, "BigEndian"))
        Assert.Equal("Display device profile", icc.Header.ProfileClass.Description)
        Assert.Equal("RGB", icc.Header.SourceColorSpace.Description)
        Assert.Equal("CIEXYZ", icc.Header.DestColorSpace.Description)
        Assert.Equal("ICC profile", icc.Header.Signatur.Description)
        Assert.Equal("Perceptual", icc.Header.RenderIntent.Description)
        Assert.Equal({"desc", "cprt", "wtpt", "rXYZ", "gXYZ", "bXYZ", "rTRC", "gTRC", "bTRC"}, icc.Tags.Select(Function(t) t.Name.Name))
        ' The offsets are the tag table's data positions; the three TRC tags share offset 480, so
        ' one curve is stored once and referenced three times.
        Assert.Equal({240, 364, 400, 420, 440, 460, 480, 480, 480}, icc.Tags.Select(Function(t) t.DataOffset))
        Assert.Equal({"desc", "text", "XYZ ", "XYZ ", "XYZ ", "XYZ ", "curv", "curv", "curv"}, icc.Tags.Select(Function(t) t.Type.Name))
    End Sub

    <Fact>
    Public Sub IccHeaderReadsVendorAttributesAndTheWholeProfileID()
        ' The profile is cloned so the shared ICCProfile.AdobeRGB array stays unchanged for the
        ' later read of the original header.
        Dim data As Byte() = CType(ICCProfile.AdobeRGB.Clone(), Byte())
        ' Bytes 56 to 63 of the header are the device attributes; setting bytes 60 and 63 gives
        ' big-endian 0x01000001 = 16777217 in its low four bytes.
        data(60) = 1 : data(63) = 1
        ' Bytes 84 to 99 are the 16-byte profile ID; filling them with 1 to 16 checks both the
        ' byte order and the full width of the hex description.
        For i As Integer = 0 To 15 : data(84 + i) = CByte(i + 1) : Next
        Dim header As Header = New ICC(New Binary(data, "BigEndian")).Header
        Assert.Equal(16777217UL, header.VenderAttributes)
        Assert.Equal("0102030405060708090A0B0C0D0E0F10", header.ProfileID.Description)
        Assert.Equal("Not calculated", New ICC(New Binary(ICCProfile.AdobeRGB, "BigEndian")).Header.ProfileID.Description)
    End Sub

    ''' <summary>A CIFF heap: the data, then the table (count, 10-byte records), then the table's offset.
    ''' A record's value is Byte() (kept in the heap) or UInteger (kept in the record).</summary>
    Private Shared Function Heap(ParamArray records() As Object) As Byte()
        ' The table starts with the record count as a UShort; BitConverter writes in machine
        ' order, which the CIFF reader takes as the "II" order of the file.
        Dim data As New List(Of Byte), table As New List(Of Byte)(BitConverter.GetBytes(CUShort(records.Length \ 2)))
        For i As Integer = 0 To records.Length - 1 Step 2
            ' Each record is 10 bytes: a 2-byte type, then either length plus offset into the data
            ' area, or a 4-byte value followed by 4 zero bytes.
            table.AddRange(BitConverter.GetBytes(CUShort(records(i))))
            If TypeOf records(i + 1) Is Byte() Then
                table.AddRange(BitConverter.GetBytes(CType(records(i + 1), Byte()).Length))
                ' The offset is relative to the heap's start, because the data area begins the
                ' heap.
                table.AddRange(BitConverter.GetBytes(data.Count))
                data.AddRange(CType(records(i + 1), Byte()))
            Else
                table.AddRange(BitConverter.GetBytes(CUInt(records(i + 1)))) : table.AddRange(New Byte(3) {})
            End If
        Next
        ' The table's offset is written as the heap's last four bytes, so a reader finds the table
        ' from the end. For example, one 3-byte record gives 3 data bytes, a 12-byte table at
        ' offset 3, and 19 bytes ending in 3.
        Dim offset As Integer = data.Count
        data.AddRange(table) : data.AddRange(BitConverter.GetBytes(offset))
        Return data.ToArray()
    End Function

    ''' <summary>A CRW: header, then a heap with the thumbnail and the image properties' heap.</summary>
    Private Shared Function Crw(ByRef thumb As Byte()) As CIFF
        Using bmp As New Bitmap(16, 12), ms As New MemoryStream()
            bmp.Save(ms, Imaging.ImageFormat.Jpeg) : thumb = ms.ToArray()
        End Using
        ' words(n) yields the UShorts 1 to n, so words(2) is 01 00 02 00.
        Dim words As Func(Of Integer, Byte()) = Function(n) Enumerable.Range(1, n).SelectMany(Function(w) BitConverter.GetBytes(CUShort(w))).ToArray()
        ' make/model text, model ID, taken time (2000-01-02 03:04:05), shot info, camera settings, focal length
        Dim props As Byte() = Heap(&H80A, Text.Encoding.ASCII.GetBytes("Canon" & vbNullChar & "Canon EOS D30" & vbNullChar),
                                   &H5834, &H1250000UI, &H580E, 946782245UI, &H102A, words(8), &H102D, words(26), &H1029, words(4))
        Dim file As New List(Of Byte)(Text.Encoding.ASCII.GetBytes("II"))
        ' The header is "II", the Int32 header length 26, "HEAPCCDR" and 12 zero bytes: 2 + 4 + 8
        ' + 12 = 26, so the root heap starts right after it.
        file.AddRange(BitConverter.GetBytes(26)) : file.AddRange(Text.Encoding.ASCII.GetBytes("HEAPCCDR")) : file.AddRange(New Byte(11) {})
        ' The root heap holds the thumbnail record (type 0x2008) and a sub-heap record (type
        ' 0x300A) whose data is the properties heap.
        file.AddRange(Heap(&H2008, thumb, &H300A, props))
        Return New CIFF(New Binary(file.ToArray()))
    End Function

    <Fact>
    Public Sub CiffWalksTheHeapsOfACrw()
        Dim thumb As Byte() = Nothing
        Dim c As CIFF = Crw(thumb)
        Assert.True(c.Init())
        ' The root has two records, and the second is read as a directory because its data is
        ' itself a heap.
        Assert.Equal(2, c.Directory.RecordCount())
        Dim props As CIFF.CiffDir = c.Directory.Record(1).Directory
        Assert.Equal(6, props.RecordCount())
        Assert.Equal("Canon", props.RecordValue(0))
        ' The value record yields two UIntegers: the stored value and the four zero padding bytes
        ' after it.
        Assert.Equal({946782245UI, 0UI}, props.RecordValue(2))
        ' The thumbnail must come back as exactly the JPEG bytes stored in the heap.
        Assert.Equal(thumb, c.ThumbNail().toArray())
    End Sub

    <Fact>
    Public Sub CiffBuildsExifAndTheThmOfACrw()
        Dim thumb As Byte() = Nothing
        Dim c As CIFF = Crw(thumb)
        Dim ifd0 As IFD = c.ExifObject().Page(0)
        Assert.Equal("Canon", ifd0.Tag(ExifTag.Make).Value)
        ' found by the model ID; its value stops at the IFDs' emptied names
        Assert.True(ifd0.TagExists(ExifTag.Model))
        ' written in a hidden date format
        Assert.Equal(New Date(2000, 1, 2, 3, 4, 5), CDate(CType(ifd0.Tag(ExifTag.ExifIFDPointer).Value, IFD).Tag(ExifTag.DateTimeOriginal).Value))
        ' The THM export must be a JPEG, starting with SOI (FF D8), that carries an Exif with the
        ' camera make.
        Dim thm As Byte() = c.THMExport().toArray()
        Assert.Equal(New Byte() {&HFF, &HD8}, thm.Take(2).ToArray())
        Assert.Equal("Canon", New JPEG(New Binary(thm)).ExifObject().Page(0).Tag(ExifTag.Make).Value)
    End Sub

End Class
