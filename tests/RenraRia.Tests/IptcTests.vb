''' <summary>The IIM tag list (IPTC) and its tags.</summary>
Public Class IptcTests

    ''' <summary>An IIM block of the given datasets (record, number, data), padded to four bytes.</summary>
    Private Shared Function Iim(ParamArray datasets()() As Byte) As Byte()
        ' Each dataset is written as 0x1C, the record, the dataset number, a 2-byte big-endian
        ' data length and then the data. For example, {2, 5, 97} becomes 1C 02 05 00 01 61.
        Dim s As New MemoryStream()
        For Each d As Byte() In datasets
            s.Write({&H1C, d(0), d(1), CByte((d.Length - 2) >> 8), CByte((d.Length - 2) And 255)}, 0, 5)
            s.Write(d, 2, d.Length - 2)
        Next
        ' Zero bytes pad the block to a multiple of four.
        Do While s.Length Mod 4 <> 0 : s.WriteByte(0) : Loop
        Return s.ToArray()
    End Function

    <Fact>
    Public Sub ExtendedDatasetIsReadAndWrittenInTheStandardLayout()
        ' 2:202 as an extended dataset: 0x8004, then a four-byte length of 5
        Dim block As Byte() = Iim({2, 0, 0, 4}, {2, 5, 97}, {2, 120, 104, 105}).Take(20) _
            .Concat({&H1C, 2, 202, &H80, 4, 0, 0, 0, 5, 1, 2, 3, 4, 5, 0, 0}).ToArray()
        ' The three standard datasets take 7 + 6 + 7 = 20 bytes, so there is no padding to cut.
        ' Adding the 16-byte extended dataset (5 + 4 + 5 data + 2 padding) gives 36 bytes in all.
        Dim list As New IPTC(New Binary(block, "MM"))
        ' The data length comes from the four length bytes that 0x8004 announces, giving exactly
        ' five bytes.
        Assert.Equal({1, 2, 3, 4, 5}, list.Tag(IPTCRecord.Application, 202)(0).BinaryValue.getByteArray(0, -1))
        Assert.Equal("hi", list.Tag(IPTCRecord.Application, 120)(0).BinaryValue.getString(0, 2))
        ' Writing back must reproduce the extended header, the length and the padding byte for
        ' byte.
        Assert.Equal(block, list.Data.getByteArray(0, -1))
    End Sub

    <Fact>
    Public Sub DataLongerThan32767BytesIsReadBack()
        Dim list As New IPTC()
        ' 40000 bytes cannot fit the 2-byte length field, whose top bit is taken by the extended
        ' form, so the write has to use an extended dataset.
        list.TagAdd(IPTCRecord.Application, 202, New String("x"c, 40000))
        Dim again As New IPTC(list.Data)
        Assert.Equal(40000, again.Tag(IPTCRecord.Application, 202)(0).BinaryValue.Count)
    End Sub

    <Fact>
    Public Sub NewsPhotoSupplementTypeReadsBackItsValue()
        ' The tag is record 3, dataset 55, and the value 3 must come back as a number.
        Dim t As New IPTCTag(New Byte() {3, 55}, 3)
        Assert.Equal(3, CInt(t.Value))
    End Sub

    <Fact>
    Public Sub NewsPhotoNamesFollowTheDatasetNumbers()
        ' Dataset 60 of record 3 carries the name, while dataset 40 must not.
        Assert.Equal("ColorRepresentation", New IPTCTag(New Byte() {3, 60}, 1).Name)
        Assert.NotEqual("ColorRepresentation", New IPTCTag(New Byte() {3, 40}, 1).Name)
    End Sub

    <Fact>
    Public Sub HexTagWithLettersIsFoundAndDeleted()
        ' 2:90 (0x5A), City
        Dim list As New IPTC(New Binary(Iim({2, 5, 97}, {2, 90, 98}), "MM"))
        ' The string key joins the record digit with the dataset number in hex, so "25A" means
        ' record 2, dataset 0x5A, letters included.
        Assert.Single(list.Tag("25A"))
        Assert.True(list.TagDelete("25A"))
        ' After the delete, the numeric lookup for 2:90 finds nothing.
        Assert.Empty(list.Tag(IPTCRecord.Application, 90))
    End Sub
End Class
