Namespace Picture.ColorProfile

    ''' <summary>
    ''' Parses a binary ICC color profile: the header comes from the first 128 bytes, a 4-byte tag
    ''' count sits at offset 128, and 12-byte tag entries (4-character name, data offset, data
    ''' length) start at 132. Each entry becomes a TagStructure whose Value list InterpretICCTagData
    ''' fills with display entries, dispatching on the 4-character type signature found at the tag's
    ''' data offset. The constructor runs this whole sequence; Init, Header and Tags expose the
    ''' result.
    ''' </summary>
    Public Class ICC

#Region " PRIVATE Variables "

        ''' <summary>
        ''' Set only at the end of a constructor call that received data, so it stays False when the
        ''' constructor was given Nothing.
        ''' </summary>
        Protected _Init As Boolean = False

        Protected _Header As Header
        ''' <summary>
        ''' ReadTags appends to this list, so calling it again on the same instance adds a second
        ''' set of tags after the first.
        ''' </summary>
        Protected _Tags As New List(Of TagStructure)

#End Region

#Region " Constructor "

        ''' <summary>
        ''' Builds the header from bytes 0 to 127 first, then reads the tag table that follows it.
        ''' With Nothing the instance is left uninitialized and Header stays Nothing.
        ''' </summary>
        Public Sub New(ByVal Data As Binary)
            If Data Is Nothing Then Exit Sub

            _Header = New Header(Data.getSubBinary(0, 128, ChrW(&H4F), ""))
            ReadTags(Data)
            _Init = True
        End Sub

#End Region

#Region " Public Methods "

        ''' <summary>
        ''' Needs at least 132 bytes so the count at 128 can be read. The declared count is clamped
        ''' to the whole 12-byte entries that fit after offset 132: with 200 bytes and a declared
        ''' count of 10, 68 bytes remain and only 5 entries are read.
        ''' </summary>
        Public Sub ReadTags(ByVal Data As Binary)
            If Data Is Nothing Then Exit Sub
            If Data.Count < 132 Then Exit Sub

            Dim NumOfTags As Integer = Data.getInteger(128)
            Dim CurrOff As Integer = 132
            NumOfTags = FitCount(NumOfTags, Data, CurrOff, 12)
            Dim Tag As TagStructure

            For a As Integer = 0 To NumOfTags - 1
                Tag = New TagStructure
                ' The tag is listed before its data is interpreted, so a tag whose interpretation
                ' fails still appears with its name, offset, length and whatever values were added
                ' before the failure.
                _Tags.Add(Tag)

                With Tag
                    .Name = New ICCTag(Data.getASCIIZ(CurrOff, 4))
                    .DataOffset = Data.getInteger(CurrOff + 4)
                    .DataLength = Data.getInteger(CurrOff + 8)
                End With

                ' The cursor moves to the next entry before interpretation, so an exception in one
                ' tag cannot shift the positions of later entries.
                CurrOff += 12

                ' Any exception while decoding one tag's data is discarded so the remaining tags
                ' are still read.
                Try
                    InterpretICCTagData(Tag, Data)
                Catch ex As System.Exception
                End Try
            Next
        End Sub

        ''' <summary>
        ''' Reads the 4-character type signature at DataOffset and appends display entries to the
        ''' list taken from Tag.Value according to that type. Every branch reads its own fields from
        ''' DataOffset + 8 onward, past the signature and the 4 bytes after it. A type without a
        ''' branch adds no entries. Out-of-range indexes raise exceptions that ReadTags catches.
        ''' </summary>
        Public Sub InterpretICCTagData(ByVal Tag As TagStructure, ByVal Data As Binary)
            Tag.Type = New ICCTagType(Data.getASCIIZ(Tag.DataOffset, 4))
            Dim TagValues As List(Of ICCData) = Tag.Value

            Select Case Tag.Type.Name

                ' The entry count is a UShort at +8 and a segment type index a UShort at +10. The
                ' index selects from a 5-element array, so a value above 4 throws and leaves only
                ' the count entry. Entries are 8 bytes each from +12, each shown as two u16Fixed16
                ' numbers.
                Case Is = ChrW(&H67) & ChrW(&HF5) & ChrW(&H27A) & ChrW(&H32C)

                    Dim NumOfInputEntries As Integer = Data.getUShort(Tag.DataOffset + 8)
                    TagValues.Add(New ICCData With {.Description = ChrW(&H39A), .Value = NumOfInputEntries})
                    Dim SegmentTypes() As String = {"", "", "", "", "Sİȳ"}
                    TagValues.Add(New ICCData With {.Description = ChrW(&H398), .Value = SegmentTypes(Data.getUShort(Tag.DataOffset + 10))})
                    Dim Offset As Integer = Tag.DataOffset + 12

                    ' The count is not clamped here; Getu16Fixed16Number returns 0 for positions
                    ' past the end of the data, so a count larger than the data yields zero values
                    ' rather than stopping the loop.
                    For a As Integer = 0 To NumOfInputEntries - 1
                        TagValues.Add(New ICCData With {.Description = String.Format(ChrW(&H2EC) & ChrW(&H2F5) & ChrW(&H2FD) & ChrW(&H36D) & ChrW(&H32E), a + 1), .Value = String.Format(ChrW(&H2F5) & ChrW(&H3B2), Getu16Fixed16Number(Data, Offset), Getu16Fixed16Number(Data, Offset + 4))})
                        Offset += 8
                    Next

                ' Same count at +8 as the previous branch, but each entry is a single byte
                ' starting at +12.
                Case Is = ChrW(&H67) & ChrW(&HF5) & ChrW(&H27A) & ChrW(&H32E)

                    Dim NumOfInputEntries As Integer = Data.getUShort(Tag.DataOffset + 8)
                    TagValues.Add(New ICCData With {.Description = ChrW(&H39A), .Value = NumOfInputEntries})
                    Dim Offset As Integer = Tag.DataOffset + 12

                    For a As Integer = 0 To NumOfInputEntries - 1
                        TagValues.Add(New ICCData With {.Description = String.Format(ChrW(&H2EC) & ChrW(&H2F5) & ChrW(&H2FD) & ChrW(&H36D) & ChrW(&H32E), a + 1), .Value = Data.getByte(Offset)})
                        Offset += 1
                    Next

                ' Entries start at +12 and are 38 bytes each: a 32-byte ASCIIZ name, then three
                ' UShorts combined into one formatted value, so each entry produces two values.
                Case Is = ChrW(&H67) & ChrW(&HF5) & ChrW(&H27A) & ChrW(&H32F)
                    Dim NumOfInputEntries As Integer = Data.getUShort(Tag.DataOffset + 8)
                    TagValues.Add(New ICCData With {.Description = ChrW(&H39A), .Value = NumOfInputEntries})
                    Dim Offset As Integer = Tag.DataOffset + 12

                    For a As Integer = 0 To NumOfInputEntries - 1
                        TagValues.Add(New ICCData With {.Description = String.Format(ChrW(&H2EC) & ChrW(&H2F5) & ChrW(&H2FD) & ChrW(&H36D) & ChrW(&H32E), a + 1), .Value = Data.getASCIIZ(Offset, 32)})
                        Offset += 32
                        TagValues.Add(New ICCData With {.Description = String.Format(ChrW(&H2EC) & ChrW(&H2F5) & ChrW(&H2FD) & ChrW(&H36D) & ChrW(&H32E), a + 1), .Value = String.Format(ChrW(&H2F5) & ChrW(&H2F5) & ChrW(&H2F5), Data.getUShort(Offset), Data.getUShort(Offset + 2), Data.getUShort(Offset + 4))})
                        Offset += 6
                    Next

                ' Here the count is a 4-byte integer at +8, clamped to the 2-byte entries left in
                ' the data. Zero entries and one entry each add a single line, and one entry is
                ' read as a u8Fixed8 number. More entries are drawn as a curve image.
                Case Is = ChrW(&H67) & ChrW(&HF5) & ChrW(&H27A) & ChrW(&H337)

                    Dim NumOfOutputEntries As Integer = Data.getInteger(Tag.DataOffset + 8)
                    TagValues.Add(New ICCData With {.Description = ChrW(&H3A0), .Value = NumOfOutputEntries.ToString})
                    Dim Offset As Integer = Tag.DataOffset + 12
                    NumOfOutputEntries = FitCount(NumOfOutputEntries, Data, Offset, 2)

                    Select Case NumOfOutputEntries
                        Case 0
                            TagValues.Add(New ICCData With {.Description = ChrW(&H3A1), .Value = ChrW(&H3A2)})
                        Case 1
                            TagValues.Add(New ICCData With {.Description = ChrW(&H3A1), .Value = Getu8Fixed8Number(Data, Offset).ToString})
                        Case Else
                            ' The raw UShort values are rescaled so that the last one maps to 100:
                            ' with entries 0, 32768 and 65535 the scale is 100 / 65535 and the
                            ' curve becomes 0, about 50.0 and 100.
                            Dim Curve(NumOfOutputEntries - 1) As Single

                            For a As Integer = 0 To NumOfOutputEntries - 1
                                Curve(a) = Data.getUShort(Offset)
                                Offset += 2
                            Next
                            Dim Scale As Single = 100 / Curve(NumOfOutputEntries - 1)

                            For a As Integer = 0 To NumOfOutputEntries - 1
                                Curve(a) *= Scale
                            Next

                            ' Draws onto a 100 by 100 pixel bitmap: a white background, light grid
                            ' lines every 10 pixels, a red diagonal from bottom left to top right,
                            ' then the curve in green. Y is drawn as 100 - value because bitmap
                            ' rows grow downward, so larger values sit higher.
                            Dim Img As New Bitmap(100, 100, Imaging.PixelFormat.Format24bppRgb)
                            Using Graph As Graphics = Graphics.FromImage(Img)
                                Graph.Clear(Color.White)
                                Using GridPen As New Pen(Color.FromArgb(225, 225, 225))
                                    For d As Integer = 0 To 99 Step 10
                                        Graph.DrawLine(GridPen, 0, d, NumOfOutputEntries, d)
                                        Graph.DrawLine(GridPen, d, 0, d, NumOfOutputEntries)
                                    Next
                                End Using
                                Graph.DrawLine(Pens.Red, 0, 100, 100, 0)
                                ' Each of the NumOfOutputEntries - 1 segments spans 100 /
                                ' NumOfOutputEntries pixels horizontally; with 4 entries each
                                ' segment is 25 pixels wide.
                                Dim Incr As Single = CSng(100 / NumOfOutputEntries)
                                Dim x1 As Single = 0
                                Graph.PixelOffsetMode = Drawing2D.PixelOffsetMode.HighQuality
                                Graph.CompositingQuality = Drawing2D.CompositingQuality.HighQuality
                                For b As Integer = 0 To NumOfOutputEntries - 2
                                    Graph.DrawLine(Pens.Green, x1, 100 - Curve(b), x1 + Incr, 100 - Curve(b + 1))
                                    x1 += Incr
                                Next
                                Graph.DrawRectangle(Pens.Black, New Rectangle(1, 1, 99, 99))
                            End Using
                            ' The bitmap goes into the Image field rather than Value and is not
                            ' disposed here, so the entry owns it.
                            TagValues.Add(New ICCData With {.Description = ChrW(&H3A3), .Image = Img})

                    End Select

                ' An encoding flag at +8 selects the layout: 0 adds the text stored from +12 with
                ' length DataLength - 12, 1 adds a hex dump of the same bytes, and any other value
                ' adds nothing.
                Case Is = ChrW(&H63) & ChrW(&H162) & ChrW(&H282) & ChrW(&H34D)

                    Dim Encode As Integer = Data.getInteger((Tag.DataOffset + 8))

                    Select Case Encode
                        Case 0
                            TagValues.Add(New ICCData With {.Description = ChrW(&H2E8) & ChrW(&H2FF) & ChrW(&H2FE) & ChrW(&H2E9) & ChrW(&H37D) & ChrW(&H2FA) & ChrW(&H2FC), .Value = Data.getASCIIZ(Tag.DataOffset + 12, Tag.DataLength - 12)})
                        Case 1
                            Dim ascii As New System.Text.StringBuilder
                            Dim hexText As New System.Text.StringBuilder
                            Dim utf As New System.Text.StringBuilder
                            Dim c As Integer = 0
                            Dim Val As Byte
                            ' The loop stops at TagEnd, so a DataLength that runs past the buffer
                            ' is cut at the buffer's end.
                            For a As Integer = Tag.DataOffset + 12 To TagEnd(Tag, Data) - 1
                                Val = Data.getByte(a)
                                hexText.Append(Val.ToString("X") & ChrW(&H21))
                                ' Bytes 32 to 192 appear as characters in the text column, and
                                ' every other byte as a fixed substitute character.
                                Select Case Val
                                    Case 32 To 192
                                        utf.Append(Chr(Val))
                                    Case Else
                                        utf.Append(ChrW(&H2F))
                                End Select
                                c += 1

                                ' Every 16 bytes the hex and character columns are joined into one
                                ' output line and both buffers are emptied.
                                If c = 16 Then
                                    c = 0
                                    ascii.AppendLine(hexText.ToString & ChrW(&H24) & ChrW(&H3A1) & ChrW(&H3A2) & ChrW(&H3A3) & utf.ToString)
                                    hexText.Length = 0
                                    utf.Length = 0
                                End If

                            Next

                            ' Flushes the last partial line: 20 bytes give one full 16-byte line
                            ' plus one 4-byte line, and a multiple of 16 leaves nothing here.
                            If c > 0 Then
                                ascii.AppendLine(hexText.ToString & ChrW(&H24) & ChrW(&H3A1) & ChrW(&H3A2) & ChrW(&H3A3) & utf.ToString)
                                hexText.Length = 0
                                utf.Length = 0
                            End If

                            TagValues.Add(New ICCData With {.Description = "ASCII", .Value = ascii.ToString})
                    End Select

                ' A single date-time value read from +8; date fields that do not form a valid date
                ' give Date.MinValue through the offset overload of GetDateTimeFromICCDate.
                Case Is = ChrW(&H64) & ChrW(&H165) & ChrW(&H27C) & ChrW(&H36B)

                    TagValues.Add(New ICCData With {.Description = ChrW(&H397) & ChrW(&H3A2) & ChrW(&H3A3) & ChrW(&H3A0) & ChrW(&H3A4) & ChrW(&H3A5), .Value = GetDateTimeFromICCDate(Data, Tag.DataOffset + 8).ToString()})

                ' Layout: three single bytes at +8, +9 and +10; three groups of three s15Fixed16
                ' numbers at +0x0C, +0x18 and +0x24, 12 bytes per group; two UShorts at +48 and
                ' +50. The last three entries are constant text, not read from the data.
                Case Is = ChrW(&H69) & ChrW(&H165) & ChrW(&H27D) & ChrW(&H333)

                    Dim TempOff As Integer = Tag.DataOffset
                    Dim Red As Byte = Data.getByte(TempOff + 8)
                    Dim Green As Byte = Data.getByte(TempOff + 9)
                    TagValues.Add(New ICCData With {.Description = ChrW(&H2EC) & ChrW(&H2F5) & ChrW(&H2FD) & ChrW(&H36D) & ChrW(&H32E) & ChrW(&H2EE), .Value = Red.ToString})
                    TagValues.Add(New ICCData With {.Description = ChrW(&H2EC) & ChrW(&H2F5) & ChrW(&H2FD) & ChrW(&H36D) & ChrW(&H32E) & ChrW(&H2EF), .Value = Green.ToString})
                    Dim Blue As Byte = Data.getByte(TempOff + 10)
                    TagValues.Add(New ICCData With {.Description = ChrW(&H2EC) & ChrW(&H2F5) & ChrW(&H2FD) & ChrW(&H36D) & ChrW(&H32E) & ChrW(&H2F0), .Value = Blue.ToString})
                    TagValues.Add(New ICCData With {.Description = ChrW(&H2EC) & ChrW(&H2FC) & ChrW(&H36D) & ChrW(&H39E) & ChrW(&H3A8), .Value = String.Format(ChrW(&H2F5) & ChrW(&H2F5) & ChrW(&H2F5), Gets15Fixed16Number(Data, TempOff + &HC), Gets15Fixed16Number(Data, TempOff + &H10), Gets15Fixed16Number(Data, TempOff + &H14))})
                    TagValues.Add(New ICCData With {.Description = ChrW(&H2EC) & ChrW(&H2F1) & ChrW(&H2F2) & ChrW(&H39E) & ChrW(&H3A8), .Value = String.Format(ChrW(&H2F5) & ChrW(&H2F5) & ChrW(&H2F5), Gets15Fixed16Number(Data, TempOff + &H18), Gets15Fixed16Number(Data, TempOff + &H1C), Gets15Fixed16Number(Data, TempOff + &H20))})
                    TagValues.Add(New ICCData With {.Description = ChrW(&H2EC) & ChrW(&H2F8) & ChrW(&H2F7) & ChrW(&H39E) & ChrW(&H3A8), .Value = String.Format(ChrW(&H2F5) & ChrW(&H2F5) & ChrW(&H2F5), Gets15Fixed16Number(Data, TempOff + &H24), Gets15Fixed16Number(Data, TempOff + &H28), Gets15Fixed16Number(Data, TempOff + &H2C))})
                    Dim Segmentation As UShort = Data.getUShort(TempOff + 48)
                    Dim Embedded As UShort = Data.getUShort(TempOff + 50)
                    TagValues.Add(New ICCData With {.Description = ChrW(&H2EC) & ChrW(&H2FD) & ChrW(&H358) & ChrW(&H37A) & ChrW(&H3A9), .Value = Segmentation.ToString})
                    TagValues.Add(New ICCData With {.Description = ChrW(&H2EC) & ChrW(&H31A) & ChrW(&H358) & ChrW(&H37A) & ChrW(&H3A9), .Value = Embedded.ToString})
                    TagValues.Add(New ICCData With {.Description = ChrW(&H2EC) & ChrW(&H37F) & ChrW(&H3A4) & ChrW(&H3A5), .Value = ChrW(&H2EA) & ChrW(&H2EF) & ChrW(&H2F0)})
                    TagValues.Add(New ICCData With {.Description = ChrW(&H2F2) & ChrW(&H300), .Value = ChrW(&H2EA) & ChrW(&H2EF) & ChrW(&H2F3)})
                    TagValues.Add(New ICCData With {.Description = ChrW(&H2EC) & ChrW(&H37F) & ChrW(&H3A4) & ChrW(&H3A5), .Value = ChrW(&H2EA) & ChrW(&H2EF) & ChrW(&H2F3)})

                ' Same layout as the previous branch up to the third s15Fixed16 group, but without
                ' the two UShorts at +48 and +50.
                Case Is = ChrW(&H69) & ChrW(&H165) & ChrW(&H27D) & ChrW(&H330)

                    Dim TempOff As Integer = Tag.DataOffset
                    Dim Primary1 As Byte = Data.getByte(TempOff + 8)
                    Dim Primary2 As Byte = Data.getByte(TempOff + 9)
                    TagValues.Add(New ICCData With {.Description = ChrW(&H2EC) & ChrW(&H2F5) & ChrW(&H2FD) & ChrW(&H36D) & ChrW(&H32E) & ChrW(&H2EE), .Value = Primary1.ToString})
                    TagValues.Add(New ICCData With {.Description = ChrW(&H2EC) & ChrW(&H2F5) & ChrW(&H2FD) & ChrW(&H36D) & ChrW(&H32E) & ChrW(&H2EF), .Value = Primary2.ToString})
                    Dim Secondary As Byte = Data.getByte(TempOff + 10)
                    TagValues.Add(New ICCData With {.Description = ChrW(&H2EC) & ChrW(&H2F5) & ChrW(&H2FD) & ChrW(&H36D) & ChrW(&H32E) & ChrW(&H2F0), .Value = Secondary.ToString})
                    TagValues.Add(New ICCData With {.Description = ChrW(&H2EC) & ChrW(&H2FC) & ChrW(&H36D) & ChrW(&H39E) & ChrW(&H3A8), .Value = String.Format(ChrW(&H2F5) & ChrW(&H2F5) & ChrW(&H2F5), Gets15Fixed16Number(Data, TempOff + &HC), Gets15Fixed16Number(Data, TempOff + &H10), Gets15Fixed16Number(Data, TempOff + &H14))})
                    TagValues.Add(New ICCData With {.Description = ChrW(&H2EC) & ChrW(&H2F1) & ChrW(&H2F2) & ChrW(&H39E) & ChrW(&H3A8), .Value = String.Format(ChrW(&H2F5) & ChrW(&H2F5) & ChrW(&H2F5), Gets15Fixed16Number(Data, TempOff + &H18), Gets15Fixed16Number(Data, TempOff + &H1C), Gets15Fixed16Number(Data, TempOff + &H20))})
                    TagValues.Add(New ICCData With {.Description = ChrW(&H2EC) & ChrW(&H2F8) & ChrW(&H2F7) & ChrW(&H39E) & ChrW(&H3A8), .Value = String.Format(ChrW(&H2F5) & ChrW(&H2F5) & ChrW(&H2F5), Gets15Fixed16Number(Data, TempOff + &H24), Gets15Fixed16Number(Data, TempOff + &H28), Gets15Fixed16Number(Data, TempOff + &H2C))})
                    TagValues.Add(New ICCData With {.Description = ChrW(&H2EC) & ChrW(&H37F) & ChrW(&H3A4) & ChrW(&H3A5), .Value = ChrW(&H2EA) & ChrW(&H2EF) & ChrW(&H2F0)})
                    TagValues.Add(New ICCData With {.Description = ChrW(&H2F2) & ChrW(&H300), .Value = ChrW(&H2EA) & ChrW(&H2EF) & ChrW(&H2F3)})
                    TagValues.Add(New ICCData With {.Description = ChrW(&H2EC) & ChrW(&H37F) & ChrW(&H3A4) & ChrW(&H3A5), .Value = ChrW(&H2EA) & ChrW(&H2EF) & ChrW(&H2F3)})

                ' Two bytes at +8 and +9, then five UInteger values at +0x0C through +0x1C, 4
                ' bytes apart.
                Case Is = ChrW(&H69) & ChrW(&H141) & ChrW(&H27B) & ChrW(&H320)

                    Dim TempOff As Integer = Tag.DataOffset
                    Dim Red As Byte = Data.getByte(TempOff + 8)
                    Dim Green As Byte = Data.getByte(TempOff + 9)
                    TagValues.Add(New ICCData With {.Description = ChrW(&H2EC) & ChrW(&H2F5) & ChrW(&H2FD) & ChrW(&H36D) & ChrW(&H32E) & ChrW(&H2EE), .Value = Red.ToString})
                    TagValues.Add(New ICCData With {.Description = ChrW(&H2EC) & ChrW(&H2F5) & ChrW(&H2FD) & ChrW(&H36D) & ChrW(&H32E) & ChrW(&H2EF), .Value = Green.ToString})
                    TagValues.Add(New ICCData With {.Description = ChrW(&H2EC) & ChrW(&H2F1) & ChrW(&H2FA) & ChrW(&H370) & ChrW(&H2F0), .Value = Data.getUInteger(TempOff + &HC).ToString})
                    TagValues.Add(New ICCData With {.Description = ChrW(&H2EC) & ChrW(&H2F1) & ChrW(&H2FA) & ChrW(&H370) & ChrW(&H365), .Value = Data.getUInteger(TempOff + &H10).ToString})
                    TagValues.Add(New ICCData With {.Description = ChrW(&H2EC) & ChrW(&H2F1) & ChrW(&H2FA) & ChrW(&H370) & ChrW(&H366), .Value = Data.getUInteger(TempOff + &H14).ToString})
                    TagValues.Add(New ICCData With {.Description = ChrW(&H2EC) & ChrW(&H2F1) & ChrW(&H2FA) & ChrW(&H370) & ChrW(&H367), .Value = Data.getUInteger(TempOff + &H18).ToString})
                    TagValues.Add(New ICCData With {.Description = ChrW(&H2EC) & ChrW(&H2F1) & ChrW(&H2FA) & ChrW(&H370) & ChrW(&H368), .Value = Data.getUInteger(TempOff + &H1C).ToString})

                ' Reads exactly the same fields as the previous branch; only the matched signature
                ' differs.
                Case Is = ChrW(&H69) & ChrW(&H141) & ChrW(&H27B) & ChrW(&H321)

                    Dim TempOff As Integer = Tag.DataOffset
                    Dim Red As Byte = Data.getByte(TempOff + 8)
                    Dim Green As Byte = Data.getByte(TempOff + 9)
                    TagValues.Add(New ICCData With {.Description = ChrW(&H2EC) & ChrW(&H2F5) & ChrW(&H2FD) & ChrW(&H36D) & ChrW(&H32E) & ChrW(&H2EE), .Value = Red.ToString})
                    TagValues.Add(New ICCData With {.Description = ChrW(&H2EC) & ChrW(&H2F5) & ChrW(&H2FD) & ChrW(&H36D) & ChrW(&H32E) & ChrW(&H2EF), .Value = Green.ToString})
                    TagValues.Add(New ICCData With {.Description = ChrW(&H2EC) & ChrW(&H2F1) & ChrW(&H2FA) & ChrW(&H370) & ChrW(&H2F0), .Value = Data.getUInteger(TempOff + &HC).ToString})
                    TagValues.Add(New ICCData With {.Description = ChrW(&H2EC) & ChrW(&H2F1) & ChrW(&H2FA) & ChrW(&H370) & ChrW(&H365), .Value = Data.getUInteger(TempOff + &H10).ToString})
                    TagValues.Add(New ICCData With {.Description = ChrW(&H2EC) & ChrW(&H2F1) & ChrW(&H2FA) & ChrW(&H370) & ChrW(&H366), .Value = Data.getUInteger(TempOff + &H14).ToString})
                    TagValues.Add(New ICCData With {.Description = ChrW(&H2EC) & ChrW(&H2F1) & ChrW(&H2FA) & ChrW(&H370) & ChrW(&H367), .Value = Data.getUInteger(TempOff + &H18).ToString})
                    TagValues.Add(New ICCData With {.Description = ChrW(&H2EC) & ChrW(&H2F1) & ChrW(&H2FA) & ChrW(&H370) & ChrW(&H368), .Value = Data.getUInteger(TempOff + &H1C).ToString})

                ' The integers at +8, +24 and +32 are used directly as indexes into fixed arrays
                ' of 3, 3 and 9 names, so values outside those ranges throw and end this tag. The
                ' XYZ triple occupies +12 to +23, and a u16Fixed16 number sits at +28.
                Case Is = ChrW(&H69) & ChrW(&H16A) & ChrW(&H27F) & ChrW(&H32B)

                    Dim TempOff As Integer = Tag.DataOffset
                    Dim Red As Byte = Data.getByte(TempOff + 8)
                    Dim Green As Byte = Data.getByte(TempOff + 9)
                    TagValues.Add(New ICCData With {.Description = ChrW(&H2EC) & ChrW(&H2F5) & ChrW(&H2FD) & ChrW(&H36D) & ChrW(&H32E) & ChrW(&H2EE), .Value = Red.ToString})
                    TagValues.Add(New ICCData With {.Description = ChrW(&H2EC) & ChrW(&H2F5) & ChrW(&H2FD) & ChrW(&H36D) & ChrW(&H32E) & ChrW(&H2EF), .Value = Green.ToString})

                    Dim RenderingIntent() As String = {ChrW(&H39A) & ChrW(&H397) & ChrW(&H3A5) & ChrW(&H3A4), ChrW(&H39D) & ChrW(&H37B) & ChrW(&H397) & ChrW(&H3A3) & ChrW(&H3A0) & ChrW(&H3A5), ChrW(&H392) & ChrW(&H3A0) & ChrW(&H37B) & ChrW(&H3A5) & ChrW(&H2EF)}
                    TagValues.Add(New ICCData With {.Description = ChrW(&H39D) & ChrW(&H37B) & ChrW(&H397) & ChrW(&H3A3) & ChrW(&H3A0) & ChrW(&H3A5), .Value = RenderingIntent(Data.getInteger(TempOff + 8))})
                    Dim Data_XYZ() As Double = GetXYZNumber(Data, TempOff + 12)
                    TagValues.Add(New ICCData With {.Description = ChrW(&H2EC) & ChrW(&H39B) & ChrW(&H2FE), .Value = String.Format(ChrW(&H2F5) & ChrW(&H2F5) & ChrW(&H2F5), Data_XYZ(0), Data_XYZ(1), Data_XYZ(2))})
                    Dim Illum() As String = {ChrW(&H2EE) & ChrW(&H3A5) & ChrW(&H37B) & ChrW(&H3A9) & ChrW(&H3A1) & ChrW(&H3A8), ChrW(&H2EF) & ChrW(&H3A0) & ChrW(&H2F4), ChrW(&H2F0) & ChrW(&H2E9) & ChrW(&H393) & ChrW(&H39C) & ChrW(&H3A8)}
                    TagValues.Add(New ICCData With {.Description = ChrW(&H2F2) & ChrW(&H3A5) & ChrW(&H37B) & ChrW(&H3A9) & ChrW(&H3A1) & ChrW(&H3A8), .Value = Illum(Data.getInteger(TempOff + 24))})
                    TagValues.Add(New ICCData With {.Description = ChrW(&H2EC) & ChrW(&H2F5) & ChrW(&H2FD) & ChrW(&H36D) & ChrW(&H32E), .Value = String.Format(ChrW(&H2F5) & ChrW(&H2F5), Getu16Fixed16Number(Data, TempOff + 28))})
                    Dim Cusp() As String = {ChrW(&H42F) & ChrW(&H2ED) & ChrW(&H2F8), ChrW(&H2F2) & ChrW(&H36D) & ChrW(&H2F6), ChrW(&H2F2) & ChrW(&H2FD) & ChrW(&H2F0), ChrW(&H2F2) & ChrW(&H2FE) & ChrW(&H2EF), ChrW(&H2F5) & ChrW(&H3A5), ChrW(&H2F2) & ChrW(&H2FD) & ChrW(&H2F7), ChrW(&H2F5) & ChrW(&H39A), ChrW(&H42F) & ChrW(&H2EE), ChrW(&H2F4) & ChrW(&H3A5)}
                    TagValues.Add(New ICCData With {.Description = ChrW(&H43B) & ChrW(&H3A4) & ChrW(&H36D), .Value = Cusp(Data.getInteger(TempOff + 32))})

                ' The record count at +8 and record size at +12 are shown as read. Records start
                ' at +16 and are stepped 12 bytes apart whatever the stored size, and the count is
                ' clamped to the 12-byte records that fit. Each record is decoded from its own
                ' position and is also given the tag's start offset.
                Case Is = ChrW(&H69) & ChrW(&H16F) & ChrW(&H27E) & ChrW(&H337)

                    Dim TempOff As Integer = Tag.DataOffset
                    Dim RecordCount As Integer = Data.getInteger(TempOff + &H8)
                    Dim RecordSize As Integer = Data.getInteger(TempOff + &HC)
                    TagValues.Add(New ICCData With {.Description = ChrW(&H2EC) & ChrW(&H2FD) & ChrW(&H358) & ChrW(&H37A) & ChrW(&H3A9), .Value = RecordCount.ToString})
                    TagValues.Add(New ICCData With {.Description = ChrW(&H2EC) & ChrW(&H31A) & ChrW(&H358) & ChrW(&H37A) & ChrW(&H3A9), .Value = RecordSize.ToString})
                    TempOff += 16
                    RecordCount = FitCount(RecordCount, Data, TempOff, 12)

                    For a As Integer = 0 To RecordCount - 1
                        Dim o As New MultiLocalizedUnicodeEntry(Data, TempOff, Tag.DataOffset)
                        TagValues.Add(New ICCData With {.Description = o.Language & ChrW(&H2EC) & o.Country, .Value = o.Value})
                        TempOff += 12
                    Next

                ' Output and input channel counts are UShorts at +8 and +10, and the element count
                ' is an integer at +12. The position table starts at +16 with 8 bytes per element
                ' (position, then length), and the count is clamped to the entries that fit. Each
                ' position is relative to the tag start and points at the element's 4-character
                ' signature, shown with the name GetMultiProcessElementName gives it.
                Case Is = ChrW(&H69) & ChrW(&H171) & ChrW(&H27E) & ChrW(&H335)

                    Dim TempOff As Integer = Tag.DataOffset
                    Dim NumOfOutChannels As Integer = Data.getUShort(TempOff + 8)
                    Dim NumOfInChannels As Integer = Data.getUShort(TempOff + 10)
                    Dim NumOfFunctions As Integer = Data.getInteger(TempOff + 12)
                    TagValues.Add(New ICCData With {.Description = ChrW(&H2EC) & ChrW(&H37F) & ChrW(&H3A4) & ChrW(&H3A5), .Value = NumOfOutChannels.ToString})
                    TagValues.Add(New ICCData With {.Description = ChrW(&H2EC) & ChrW(&H43B) & ChrW(&H3A4) & ChrW(&H3A5), .Value = NumOfInChannels.ToString})
                    TagValues.Add(New ICCData With {.Description = ChrW(&H2EC) & ChrW(&H3A1) & ChrW(&H368), .Value = NumOfFunctions.ToString})
                    NumOfFunctions = FitCount(NumOfFunctions, Data, TempOff + 16, 8)
                    ' Declared with upper bound NumOfFunctions, so it has one slot more than the
                    ' loop fills.
                    Dim ProcElePosition(NumOfFunctions) As PositionNumber
                    TempOff += 16

                    For a As Integer = 0 To NumOfFunctions - 1
                        ProcElePosition(a).Position = Data.getInteger(TempOff) : TempOff += 4
                        ProcElePosition(a).Length = Data.getInteger(TempOff) : TempOff += 4
                        Dim Brand As String = Data.getASCIIZ(Tag.DataOffset + ProcElePosition(a).Position, 4)
                        TagValues.Add(New ICCData With {.Description = ChrW(&H2EC), .Value = Brand & ChrW(&H29) & GetMultiProcessElementName(Brand) & ChrW(&H28)})
                    Next

                ' The vendor flags at +8 are split into the low 16 bits and the high 16 bits; the
                ' high part is masked but not shifted, so 0x00020001 shows 1 and 131072. The color
                ' count is at +0x0C, the device coordinate count at +0x10, and two 32-byte ASCIIZ
                ' strings sit at +0x14 and +0x34.
                Case Is = ChrW(&H6A) & ChrW(&H167) & ChrW(&H27C) & ChrW(&H333)

                    Dim Off As Integer = Tag.DataOffset
                    Dim ColorCount As Integer = Data.getInteger(Off + &HC)
                    Dim VendorFlags As UInteger = Data.getUInteger(Off + 8)
                    TagValues.Add(New ICCData With {.Description = ChrW(&H2F5) & ChrW(&H42F) & ChrW(&H2ED) & ChrW(&H2ED) & ChrW(&H2F8), .Value = (VendorFlags And 65535).ToString})
                    TagValues.Add(New ICCData With {.Description = ChrW(&H2F5) & ChrW(&H1D5) & ChrW(&H2ED) & ChrW(&H2ED) & ChrW(&H2F8), .Value = (VendorFlags And &HFFFF0000UI).ToString})
                    TagValues.Add(New ICCData With {.Description = ChrW(&H2F5) & ChrW(&H42F) & ChrW(&H2ED) & ChrW(&H2ED) & ChrW(&H2F7), .Value = ColorCount.ToString})
                    Dim DeviceCoordCount As Integer = Data.getInteger(Off + &H10)
                    TagValues.Add(New ICCData With {.Description = ChrW(&H2F5) & ChrW(&H1D5) & ChrW(&H2ED) & ChrW(&H2ED) & ChrW(&H2F7), .Value = DeviceCoordCount.ToString})
                    TagValues.Add(New ICCData With {.Description = ChrW(&H2EC) & ChrW(&H2F1) & ChrW(&H2FC), .Value = Data.getASCIIZ(Off + &H14, 32)})
                    TagValues.Add(New ICCData With {.Description = ChrW(&H2EC) & ChrW(&H39B) & ChrW(&H2FD), .Value = Data.getASCIIZ(Off + &H34, 32)})
                    ' Color records start at +0x54 and are 32 + 6 + 2 * coordinate count bytes
                    ' long; with 3 device coordinates each record is 44 bytes. Both counts are
                    ' clamped to what the data can hold.
                    Off = Tag.DataOffset + &H54
                    DeviceCoordCount = FitCount(DeviceCoordCount, Data, Off, 2)
                    ColorCount = FitCount(ColorCount, Data, Off, 38 + 2 * Math.Max(DeviceCoordCount, 0))
                    ' One buffer of coordinate strings and one triple are reused for every color;
                    ' each color overwrites all their slots before they are formatted.
                    Dim DeviceCoords(DeviceCoordCount - 1) As String
                    Dim Data_XYZ(2) As Double

                    For ColorIndex As Integer = 0 To ColorCount - 1
                        Dim ColorName As String = Data.getASCIIZ(Off, 32)
                        Off += 32

                        For a As Integer = 0 To 2
                            ' Three 2-byte values decoded with GetPCSLAB, using 6 bytes after the
                            ' name.
                            Data_XYZ(a) = GetPCSLAB(Data, Off)
                            Off += 2
                        Next

                        For a As Integer = 0 To DeviceCoordCount - 1
                            DeviceCoords(a) = Data.getUShort(Off).ToString : Off += 2
                        Next
                        TagValues.Add(New ICCData With {.Description = ColorName, .Value = String.Format(ChrW(&H39F) & ChrW(&H2F5) & ChrW(&H390) & ChrW(&H2EA), Data_XYZ(0), Data_XYZ(1), Data_XYZ(2)) & String.Join(ChrW(&H2EB) & ChrW(&H120) & ChrW(&H2FC), DeviceCoords)})
                    Next

                ' The function type is a UShort at +8 and sets how many s15Fixed16 parameters
                ' follow from +12: types 0 to 4 give 1, 3, 4, 5 and 7 parameters, and any other
                ' type adds only an empty label line and no parameters.
                Case Is = ChrW(&H74) & ChrW(&H162) & ChrW(&H27C) & ChrW(&H330)

                    Dim Off As Integer = Tag.DataOffset
                    Dim FunctionType As Integer = Data.getUShort(Off + 8)
                    Dim ParamNames() As String = {"f", "`", "c", "b", "e", "d", "g"}
                    Dim vec() As Double
                    Dim Names As String
                    Select Case FunctionType
                        Case 0
                            vec = New Double(0) {}
                            Names = ChrW(&H38F) & ChrW(&H393) & ChrW(&H397) & ChrW(&H3A5)

                        Case 1
                            vec = New Double(2) {}
                            Names = ChrW(&H38F) & ChrW(&H397) & ChrW(&H3A5)

                        Case 2
                            vec = New Double(3) {}
                            Names = ChrW(&H38F) & ChrW(&H3A9) & ChrW(&H39C) & ChrW(&H3A0) & ChrW(&H3A4)

                        Case 3
                            vec = New Double(4) {}
                            Names = ChrW(&H38F) & ChrW(&H30D) & ChrW(&H396) & ChrW(&H3A9)

                        Case 4
                            vec = New Double(6) {}
                            Names = ChrW(&H38F) & ChrW(&H30D) & ChrW(&H396) & ChrW(&H3A9) & ChrW(&H3A7)

                        Case Else
                            vec = New Double(-1) {}
                            Names = ""
                    End Select
                    Off += 12
                    TagValues.Add(New ICCData With {.Description = "", .Value = Names})

                    ' Parameters are read 4 bytes apart; vec only supplies the count, and
                    ' ParamNames has exactly 7 entries for the largest case.
                    For a As Integer = 0 To vec.GetUpperBound(0)
                        TagValues.Add(New ICCData With {.Description = String.Format("", ParamNames(a)), .Value = Gets15Fixed16Number(Data, Off).ToString})
                        Off += 4
                    Next

                ' Only the input and output channel counts at +8 and +10 are shown; nothing
                ' further of this type is read.
                Case Is = ChrW(&H76) & ChrW(&H141) & ChrW(&H27C) & ChrW(&H331)

                    Dim Off As Integer = Tag.DataOffset
                    Dim InChannels As UInteger = Data.getUShort(Off + 8)
                    Dim OutChannels As UInteger = Data.getUShort(Off + 10)
                    TagValues.Add(New ICCData With {.Description = ChrW(&H2EC) & ChrW(&H43B) & ChrW(&H3A4) & ChrW(&H3A5), .Value = InChannels.ToString})
                    TagValues.Add(New ICCData With {.Description = ChrW(&H2EC) & ChrW(&H3A1) & ChrW(&H368), .Value = OutChannels.ToString})

                ' An array of s15Fixed16 numbers from +8 to the end of the tag, 4 bytes each,
                ' numbered from 0; a DataLength of 20 gives entries at +8, +12 and +16.
                Case Is = ChrW(&H77) & ChrW(&H16A) & ChrW(&H27D) & ChrW(&H33D)

                    Dim Off As Integer = Tag.DataOffset + 8
                    Dim pos As Integer = 0

                    For q As Integer = Off To TagEnd(Tag, Data) - 1 Step 4
                        TagValues.Add(New ICCData With {.Description = ChrW(&H30D) & ChrW(&H39C) & ChrW(&H3A0) & ChrW(&H37C) & ChrW(&H3A8) & pos.ToString, .Value = Gets15Fixed16Number(Data, q).ToString})
                        pos += 1
                    Next

                ' A 4-character signature at +8, translated by TechSignature, which returns the
                ' signature itself when it is unknown.
                Case Is = ChrW(&H77) & ChrW(&HED) & ChrW(&H27A) & ChrW(&H34B)
                    TagValues.Add(New ICCData With {.Description = ChrW(&H2EC) & ChrW(&H3A5), .Value = TechSignature(Data.getASCIIZ(Tag.DataOffset + 8, 4))})

                ' Text from +8 with length DataLength - 8. Trailing characters from a
                ' two-character set are trimmed, then the text is split on three separators. The
                ' first part gets its own label, and every later part shares another label.
                Case Is = ChrW(&H70) & ChrW(&H165) & ChrW(&H27C) & ChrW(&H333)

                    Dim Sep As String() = {ChrW(&H2ED), ChrW(&HB), ChrW(&HC)}
                    Dim Parts() As String = Data.getASCIIZ(Tag.DataOffset + 8, Tag.DataLength - 8).TrimEnd({ChrW(&HD), ChrW(&HA)}).Split(Sep, StringSplitOptions.None)
                    TagValues.Add(New ICCData With {.Description = ChrW(&H2EC) & ChrW(&H165) & ChrW(&H27C) & ChrW(&H333), .Value = Parts(0)})

                    For a As Integer = 1 To Parts.GetUpperBound(0)
                        TagValues.Add(New ICCData With {.Description = ChrW(&H2EC) & ChrW(&H2EF) & ChrW(&H2F0), .Value = Parts(a)})
                    Next

                ' An array of u16Fixed16 numbers from +8 to the tag end, 4 bytes each.
                Case Is = ChrW(&H71) & ChrW(&H165) & ChrW(&H27C) & ChrW(&H331)

                    Dim Off As Integer = Tag.DataOffset + 8, pos As Integer = 0

                    For q As Integer = Off To TagEnd(Tag, Data) - 1 Step 4
                        TagValues.Add(New ICCData With {.Description = ChrW(&H30D) & ChrW(&H39C) & ChrW(&H3A0) & ChrW(&H37C) & ChrW(&H3A8) & pos.ToString, .Value = Getu16Fixed16Number(Data, q).ToString})
                        pos += 1
                    Next

                ' An array of UShort values from +8 to the tag end, 2 bytes each.
                Case Is = ChrW(&H71) & ChrW(&H16A) & ChrW(&H27C) & ChrW(&H335)

                    Dim Off As Integer = Tag.DataOffset + 8, pos As Integer = 0

                    For q As Integer = Off To TagEnd(Tag, Data) - 1 Step 2
                        TagValues.Add(New ICCData With {.Description = ChrW(&H30D) & ChrW(&H39C) & ChrW(&H3A0) & ChrW(&H37C) & ChrW(&H3A8) & pos.ToString, .Value = Data.getUShort(q).ToString})
                        pos += 1
                    Next

                ' An array of UInteger values from +8 to the tag end, 4 bytes each.
                Case Is = ChrW(&H71) & ChrW(&H16A) & ChrW(&H27C) & ChrW(&H331)

                    Dim Off As Integer = Tag.DataOffset + 8, pos As Integer = 0

                    For q As Integer = Off To TagEnd(Tag, Data) - 1 Step 4
                        TagValues.Add(New ICCData With {.Description = ChrW(&H30D) & ChrW(&H39C) & ChrW(&H3A0) & ChrW(&H37C) & ChrW(&H3A8) & pos.ToString, .Value = Data.getUInteger(q).ToString})
                        pos += 1
                    Next

                ' This signature matches and adds nothing; Visual Basic Select Case does not fall
                ' through, so it does not reach the next branch.
                Case Is = ChrW(&H71) & ChrW(&H16A) & ChrW(&H27C) & ChrW(&H332)

                ' Raw bytes from +8 to the tag end are written as two-digit hex, each after a
                ' one-character separator, and grouped eight bytes per entry; leading characters
                ' are cut from each group before it is stored.
                Case Is = ChrW(&H71) & ChrW(&H16A) & ChrW(&H27C) & ChrW(&H339)

                    Dim Off As Integer = Tag.DataOffset + 8
                    Dim S As New System.Text.StringBuilder
                    Dim appends As Integer = 0

                    For a As Integer = Off To TagEnd(Tag, Data) - 1
                        S.Append(ChrW(&H21) & Data.getByte(a).ToString("X2"))
                        appends += 1

                        If appends = 8 Then
                            appends = 0
                            TagValues.Add(New ICCData With {.Description = ChrW(&H2EC) & ChrW(&H36D) & ChrW(&H391), .Value = S.ToString(2, S.Length - 2)})
                            S.Length = 0
                        End If
                    Next

                    ' Stores the final group of fewer than eight bytes; 20 bytes give two full
                    ' groups and one of four.
                    If appends > 0 Then
                        TagValues.Add(New ICCData With {.Description = ChrW(&H2EC) & ChrW(&H36D) & ChrW(&H391), .Value = S.ToString(2, S.Length - 2)})
                    End If

                ' Two XYZ triples at +8 and +20, of which only the second component is shown, with
                ' a fixed suffix. An integer at +32 follows, used as an index into 9 fixed names;
                ' an index outside 0 to 8 throws.
                Case Is = ChrW(&H72) & ChrW(&H16A) & ChrW(&H27D) & ChrW(&H336)

                    Dim Off As Integer = Tag.DataOffset + 8
                    TagValues.Add(New ICCData With {.Description = ChrW(&H2EC) & ChrW(&H39C) & ChrW(&H36D) & ChrW(&H37A) & ChrW(&H3A3) & ChrW(&H3A3) & ChrW(&H37C) & ChrW(&H39B), .Value = GetXYZNumber(Data, Off)(1).ToString & ChrW(&H26) & ChrW(&H3B1) & ChrW(&H3A5) & ChrW(&H3A5) & ChrW(&H3A9) & ChrW(&H37E) & ChrW(&H390)})
                    Off += 12
                    TagValues.Add(New ICCData With {.Description = ChrW(&H2EC) & ChrW(&H3B7) & ChrW(&H37B) & ChrW(&H39B), .Value = GetXYZNumber(Data, Off)(1).ToString & ChrW(&H26) & ChrW(&H3B1) & ChrW(&H3A5) & ChrW(&H3A5) & ChrW(&H3A9) & ChrW(&H37E) & ChrW(&H390)})
                    Off += 12
                    Dim Illum() As String = {ChrW(&H42F) & ChrW(&H2ED) & ChrW(&H2F8), ChrW(&H2F2) & ChrW(&H36D) & ChrW(&H2F6), ChrW(&H2F2) & ChrW(&H2FD) & ChrW(&H2F0), ChrW(&H2F2) & ChrW(&H2FE) & ChrW(&H2EF), ChrW(&H2F5) & ChrW(&H3A5), ChrW(&H2F2) & ChrW(&H2FD) & ChrW(&H2F7), ChrW(&H2F5) & ChrW(&H39A), ChrW(&H42F) & ChrW(&H2EE), ChrW(&H2F4) & ChrW(&H3A5)}
                    TagValues.Add(New ICCData With {.Description = ChrW(&H2F2) & ChrW(&H3A5) & ChrW(&H37B) & ChrW(&H3A9) & ChrW(&H3A1) & ChrW(&H3A8), .Value = Illum(Data.getInteger(Off))})

                ' Consecutive 12-byte XYZ triples from +8 to the tag end, one numbered entry per
                ' triple.
                Case Is = ChrW(&H74) & ChrW(&H165) & ChrW(&H27D) & ChrW(&H321)

                    Dim Off As Integer = Tag.DataOffset + 8
                    Dim pos As Integer = 0

                    For a As Integer = Off To TagEnd(Tag, Data) - 1 Step 12
                        Dim Data_XYZ() As Double = GetXYZNumber(Data, a)
                        TagValues.Add(New ICCData With {.Description = ChrW(&H30D) & ChrW(&H39C) & ChrW(&H3A0) & ChrW(&H37C) & ChrW(&H3A8) & pos.ToString, .Value = String.Format(ChrW(&H2F5) & ChrW(&H3B2), Data_XYZ(0), Data_XYZ(1), Data_XYZ(2))})
                        pos += 1
                    Next

                ' The descriptor count is an integer at +8, and records start at +12. Each record
                ' has 20 fixed bytes (five 4-byte fields) followed by two variable-length
                ' localized text blocks. The count is therefore clamped on the fixed part only,
                ' and the cursor moves by whatever ReadEntries returns.
                Case Is = ChrW(&H75) & ChrW(&H165) & ChrW(&H28E) & ChrW(&H36D)

                    Dim Off As Integer = Tag.DataOffset
                    Dim Count As Integer = Data.getInteger(Off + 8)
                    TagValues.Add(New ICCData With {.Description = ChrW(&H2F5) & ChrW(&H3A1) & ChrW(&H368) & ChrW(&H368) & ChrW(&H384) & ChrW(&H3A1), .Value = Count.ToString})
                    Off += 12
                    Count = FitCount(Count, Data, Off, 20)

                    For a As Integer = 0 To Count - 1
                        Dim DeviceManufacturer As Manufacturer = New Manufacturer(Data.getASCIIZ(Off, 4))
                        Off += 4
                        Dim ModelName As String = Data.getASCIIZ(Off, 4)

                        Off += 4
                        Dim DeviceAttrib As New DeviceAttributes(Data.getUInteger(Off))
                        Off += 4
                        ' Only 4 bytes are read, even though the value is held as a ULong.
                        Dim VendorAttributes As ULong = Data.getUInteger(Off)
                        Off += 4
                        Dim ProfClass As New ProfileClass(Data.getASCIIZ(Off, 4))
                        Off += 4
                        TagValues.Add(New ICCData With {.Description = String.Format(ChrW(&H2EC) & ChrW(&H2F1) & ChrW(&H36D) & ChrW(&H2F8), a + 1), .Value = DeviceManufacturer.Description})
                        TagValues.Add(New ICCData With {.Description = String.Format(ChrW(&H2EC) & ChrW(&H2F1) & ChrW(&H36D) & ChrW(&H2F5), a + 1), .Value = ModelName})
                        TagValues.Add(New ICCData With {.Description = String.Format(ChrW(&H2EC) & ChrW(&H2FC) & ChrW(&H385) & ChrW(&H36D) & ChrW(&H2F8), a + 1), .Value = DeviceAttrib.Description})
                        TagValues.Add(New ICCData With {.Description = String.Format(ChrW(&H2ED) & ChrW(&H37E) & ChrW(&H36C) & ChrW(&H36D) & ChrW(&H2EC) & ChrW(&H31A) & ChrW(&H3A4) & ChrW(&H39B) & ChrW(&H3A9) & ChrW(&H2F5), a + 1), .Value = VendorAttributes.ToString})
                        TagValues.Add(New ICCData With {.Description = String.Format(ChrW(&H2EC) & ChrW(&H2F3) & ChrW(&H2EE) & ChrW(&H391) & ChrW(&H2F5), a + 1), .Value = ProfClass.Description})
                        Dim LocalizedText As New MultiLocalizedUnicodeType
                        ' The offset returned by ReadEntries becomes the cursor for the next
                        ' field, so each record's length depends on its text blocks.
                        Off = LocalizedText.ReadEntries(Data, Off)
                        TagValues.Add(New ICCData With {.Description = String.Format(ChrW(&H36C) & ChrW(&H391) & ChrW(&H2F2) & ChrW(&H3A5) & ChrW(&H2EC) & ChrW(&H31A) & ChrW(&H386) & ChrW(&H2F5), a + 1), .Value = LocalizedText.DefaultDescription()})
                        LocalizedText = New MultiLocalizedUnicodeType
                        Off = LocalizedText.ReadEntries(Data, Off)
                        TagValues.Add(New ICCData With {.Description = String.Format(ChrW(&H36C) & ChrW(&H391) & ChrW(&H2F2) & ChrW(&H3A5) & ChrW(&H2EC) & ChrW(&H31A) & ChrW(&H3A6) & ChrW(&H3A5) & ChrW(&H2F5), a + 1), .Value = LocalizedText.DefaultDescription()})
                    Next

                ' A single integer read from +8.
                Case Is = ChrW(&H75) & ChrW(&H165) & ChrW(&H27D) & ChrW(&H325)
                    TagValues.Add(New ICCData With {.Description = ChrW(&H2EC) & ChrW(&H3B4) & ChrW(&H370) & ChrW(&H2F8), .Value = Data.getInteger(Tag.DataOffset + 8).ToString})

                ' The record count is at +8 and the size at +12, with records from +16. Each
                ' record holds (offset, length) pairs relative to the tag start, and sizes 16, 24
                ' and 32 read two, three and four strings. Any other size adds nothing but still
                ' advances the cursor by that size. Math.Max keeps FitCount from dividing by zero
                ' when the size is 0.
                Case Is = ChrW(&H77) & ChrW(&H162) & ChrW(&H27B) & ChrW(&H321)

                    Dim Off As Integer = Tag.DataOffset
                    Dim RecordCount As Integer = Data.getInteger(Off + 8)
                    Dim RecordSize As Integer = Data.getInteger(Off + 12)
                    Off += 16
                    RecordCount = FitCount(RecordCount, Data, Off, Math.Max(RecordSize, 1))
                    Dim Base As Integer = Tag.DataOffset

                    For a As Integer = 0 To RecordCount - 1
                        ' A record whose offsets or lengths cannot be read is skipped without
                        ' ending the loop.
                        Try
                            Dim MainCeil As String = Data.getASCIIZ(Base + Data.getInteger(Off), Data.getInteger(Off + 4))
                            Dim TempStr As String = Data.getASCIIZ(Base + Data.getInteger(Off + 8), Data.getInteger(Off + 12))
                            Dim EndCeil As String

                            Select Case RecordSize
                                Case 16
                                    Dim BeginCeil As String = ChrW(&H2F7)
                                    EndCeil = ChrW(&H2F7)
                                    TagValues.Add(New ICCData With {.Description = MainCeil, .Value = TempStr})
                                Case 24
                                    Dim BeginCeil As String = Data.getASCIIZ(Base + Data.getInteger(Off + 16), Data.getInteger(Off + 20))
                                    EndCeil = ChrW(&H2F7)
                                    TagValues.Add(New ICCData With {.Description = BeginCeil & ChrW(&H29) & MainCeil & ChrW(&H28), .Value = TempStr})
                                Case 32
                                    Dim BeginCeil As String = Data.getASCIIZ(Base + Data.getInteger(Off + 16), Data.getInteger(Off + 20))
                                    EndCeil = Data.getASCIIZ(Base + Data.getInteger(Off + 24), Data.getInteger(Off + 28))
                                    TagValues.Add(New ICCData With {.Description = BeginCeil & ChrW(&H29) & MainCeil & ChrW(&H28), .Value = EndCeil & ChrW(&H29) & TempStr & ChrW(&H28)})
                            End Select
                        Catch

                        End Try

                        ' Advanced outside the Try, so a failing record still moves the cursor to
                        ' the next one.
                        Off += RecordSize
                    Next

                ' A sequence of length-prefixed strings from +8: a 4-byte length, then that many
                ' bytes of text, with zero characters replaced by a degree sign. After the text
                ' the cursor skips 7 further bytes; with the cursor at +8 and length 3, text is
                ' read at +12 and the next length at +22. The loop ends on a non-positive length
                ' or when fewer than 5 bytes of the tag remain.
                Case Is = ChrW(&H78) & ChrW(&H16A) & ChrW(&H2A5) & ChrW(&H33D)

                    Dim Offset As Integer = Tag.DataOffset
                    Offset += 8

                    Do While Offset <= TagEnd(Tag, Data) - 5
                        Dim Length As Integer = Data.getInteger(Offset)

                        Select Case Length
                            Case Is <= 0
                                Exit Do
                            Case Else
                                Offset += 4
                                TagValues.Add(New ICCData With {.Value = Data.getASCIIZ(Offset, Length).Replace(ChrW(0), "°"c)})
                                Offset += Length + 7
                        End Select
                    Loop

            End Select
        End Sub

        ''' <summary>
        ''' Translates a 4-character processing element signature into a display name; signatures
        ''' not listed are returned unchanged.
        ''' </summary>
        Public Function GetMultiProcessElementName(ByVal Signature As String) As String
            Select Case Signature
                Case Is = ChrW(&H67) & ChrW(&H15F) & ChrW(&H27C) & ChrW(&H333) : Return ChrW(&H2F6) & ChrW(&H3A5) & ChrW(&H37B) & ChrW(&H37C)
                Case Is = ChrW(&H67) & ChrW(&HF5) & ChrW(&H27A) & ChrW(&H333) : Return ChrW(&H3A0) & ChrW(&H3A2) & ChrW(&H37D) & ChrW(&H36D)
                Case Is = ChrW(&H74) & ChrW(&H165) & ChrW(&H27A) & ChrW(&H333) : Return ChrW(&H3A9) & ChrW(&H2FC) & ChrW(&H2FE) & ChrW(&H387) & ChrW(&H3A5) & ChrW(&H39A) & ChrW(&H2FC)
                Case Is = ChrW(&H77) & ChrW(&H165) & ChrW(&H27C) & ChrW(&H333) : Return ChrW(&H2EE) & ChrW(&H358) & ChrW(&H2F8) & ChrW(&H37D) & ChrW(&H387) & ChrW(&H3A5) & ChrW(&H39A) & ChrW(&H2FC)
                Case Is = ChrW(&H69) & ChrW(&H165) & ChrW(&H27C) & ChrW(&H333) : Return ChrW(&H2F6) & ChrW(&H3B2) & ChrW(&H3A6) & ChrW(&H47) & ChrW(&H31D) & ChrW(&H37B) & ChrW(&H37D) & ChrW(&H2E8) & ChrW(&H36D) & ChrW(&H38B) & ChrW(&H120) & ChrW(&H36D) & ChrW(&H2ED) & ChrW(&H3A8) & ChrW(&H31B) & ChrW(&H385) & ChrW(&H2CE)
                Case Is = "gůɷ͵" : Return ""
                Case Is = ChrW(&H66) & ChrW(&H17E) & ChrW(&H192) : Return ChrW(&H2EB) & ChrW(&H2EB) & ChrW(&H2E8) & ChrW(&H2E8) & ChrW(&H192)
                Case Is = ChrW(&H61) & ChrW(&H17E) & ChrW(&H192) : Return ChrW(&H2F2) & ChrW(&H3A0) & ChrW(&H3A0) & ChrW(&H384) & ChrW(&H38B) & ChrW(&H2E9) & ChrW(&H2F3) & ChrW(&H2EE) & ChrW(&H2EB) & ChrW(&H2E7) & ChrW(&H192)

            End Select

            Return Signature
        End Function

        ''' <summary>
        ''' Clamps Count to the whole EntrySize-byte entries between Offset and the end of Data,
        ''' using Long so large offsets cannot overflow. With Data.Count 100, Offset 84, EntrySize 2
        ''' and Count 10, 16 bytes remain and 8 is returned. A negative Count comes back unchanged,
        ''' so loops to Count - 1 run zero times. When nothing remains, a positive Count becomes 0.
        ''' EntrySize must be positive.
        ''' </summary>
        Private Shared Function FitCount(ByVal Count As Integer, ByVal Data As Binary, ByVal Offset As Integer, ByVal EntrySize As Integer) As Integer
            Dim Available As Long = CLng(Data.Count) - Offset
            If Available <= 0 Then Return Math.Min(Count, 0)
            Return CInt(Math.Min(CLng(Count), Available \ EntrySize))
        End Function

        ''' <summary>
        ''' End offset of the tag's data, capped at the buffer length and computed in Long so
        ''' DataOffset + DataLength cannot overflow; offset 100 with length 50 in a 120-byte buffer
        ''' gives 120.
        ''' </summary>
        Private Shared Function TagEnd(ByVal Tag As TagStructure, ByVal Data As Binary) As Integer
            Return CInt(Math.Min(CLng(Tag.DataOffset) + CLng(Tag.DataLength), CLng(Data.Count)))
        End Function

#End Region

#Region " Public Properties "

        ''' <summary>
        ''' True only after a constructor call with data has finished; ReadTags does not change it.
        ''' </summary>
        Public ReadOnly Property Init As Boolean
            Get
                Return _Init
            End Get
        End Property

        Public ReadOnly Property Header As Header
            Get
                Return _Header
            End Get
        End Property

        ''' <summary>
        ''' Returns the internal list itself, so changes made by callers affect this instance.
        ''' </summary>
        Public ReadOnly Property Tags As List(Of TagStructure)
            Get
                Return _Tags
            End Get
        End Property

#End Region

#Region " Public Shared Methods "

        ''' <summary>
        ''' Reads six UShorts at 0, 2, 4, 6, 8 and 10 as year, month, day, hour, minute and second.
        ''' Unlike the offset overload there is no Try, so field values that do not form a valid
        ''' date throw.
        ''' </summary>
        Public Shared Function GetDateTimeFromICCDate(ByVal Data As Binary) As Date
            If Data Is Nothing Then Return Date.MinValue
            If Data.Count < 12 Then Return Date.MinValue

            Return New Date(Data.getUShort(&H0), Data.getUShort(&H2), Data.getUShort(&H4), Data.getUShort(&H6), Data.getUShort(&H8), Data.getUShort(&HA))
        End Function

        ''' <summary>
        ''' Same six fields starting at Offset; fewer than 12 bytes or an invalid date give
        ''' Date.MinValue.
        ''' </summary>
        Public Shared Function GetDateTimeFromICCDate(ByVal Data As Binary, ByVal Offset As Integer) As Date
            If Data Is Nothing Then Return Date.MinValue
            If Data.Count < Offset + 12 Then Return Date.MinValue

            Try : Return New Date(Data.getUShort(Offset + &H0), Data.getUShort(Offset + &H2), Data.getUShort(Offset + &H4), Data.getUShort(Offset + &H6), Data.getUShort(Offset + &H8), Data.getUShort(Offset + &HA))
            Catch : Return Date.MinValue : End Try
        End Function

        ''' <summary>
        ''' Signed 16.16 fixed point: the first two bytes are the signed integer part and the next
        ''' two an unsigned fraction over 65536, so an integer part of -1 with fraction 0x8000 gives
        ''' -0.5. Fewer than 4 bytes give 0.
        ''' </summary>
        Public Shared Function Gets15Fixed16Number(ByVal Data As Binary) As Double
            If Data Is Nothing Then Return 0
            If Data.Count < 4 Then Return 0

            Return Data.getShort(0) + Data.getUShort(2) / 65536
        End Function

        Public Shared Function Gets15Fixed16Number(ByVal Data As Binary, ByVal Offset As Integer) As Double
            If Data Is Nothing Then Return 0
            If Data.Count < Offset + 4 Then Return 0

            Return Data.getShort(Offset) + Data.getUShort(Offset + 2) / 65536
        End Function

        ''' <summary>
        ''' Unsigned 16.16 fixed point: an integer part of 1 with fraction 0x4000 gives 1.25, and
        ''' fewer than 4 bytes give 0.
        ''' </summary>
        Public Shared Function Getu16Fixed16Number(ByVal Data As Binary) As Double
            If Data Is Nothing Then Return 0
            If Data.Count < 4 Then Return 0

            Return Data.getUShort(0) + Data.getUShort(2) / 65536
        End Function

        Public Shared Function Getu16Fixed16Number(ByVal Data As Binary, ByVal Offset As Integer) As Double
            If Data Is Nothing Then Return 0
            If Data.Count < Offset + 4 Then Return 0

            Return Data.getUShort(Offset) + Data.getUShort(Offset + 2) / 65536
        End Function

        ''' <summary>
        ''' Unsigned 1.15 fixed point from one UShort: the top bit is the integer part and the low
        ''' 15 bits a fraction over 32768, so 0xC000 gives 1 + 0.5 = 1.5.
        ''' </summary>
        Public Shared Function Getu1Fixed15Number(ByVal Data As Binary) As Double
            If Data Is Nothing Then Return 0
            If Data.Count < 2 Then Return 0

            Dim x As Integer = Data.getUShort(0)
            Return ((x And &H8000) >> 15) + (x And &H7FFF) / 32768
        End Function

        Public Shared Function Getu1Fixed15Number(ByVal Data As Binary, ByVal Offset As Integer) As Double
            If Data Is Nothing Then Return 0
            If Data.Count < Offset + 2 Then Return 0

            Dim x As Integer = Data.getUShort(Offset)
            Return ((x And &H8000) >> 15) + (x And &H7FFF) / 32768
        End Function

        ''' <summary>
        ''' Unsigned 8.8 fixed point: bytes 0x01 and 0x80 give 1 + 128 / 256 = 1.5, and fewer than 2
        ''' bytes give 0.
        ''' </summary>
        Public Shared Function Getu8Fixed8Number(ByVal Data As Binary) As Double
            If Data Is Nothing Then Return 0
            If Data.Count < 2 Then Return 0

            Return Data.getByte(0) + Data.getByte(1) / &H100
        End Function

        Public Shared Function Getu8Fixed8Number(ByVal Data As Binary, ByVal Offset As Integer) As Double
            If Data Is Nothing Then Return 0
            If Data.Count < Offset + 2 Then Return 0

            Return Data.getByte(Offset) + Data.getByte(Offset + 1) / &H100
        End Function

        ''' <summary>
        ''' Three s15Fixed16 numbers at 0, 4 and 8. With fewer than 12 bytes an empty array is
        ''' returned, so callers that index the result need at least 12 bytes.
        ''' </summary>
        Public Shared Function GetXYZNumber(ByVal Data As Binary) As Double()
            If Data Is Nothing Then Return New Double() {}
            If Data.Count < 12 Then Return New Double() {}

            Dim x(2) As Double
            x(0) = Gets15Fixed16Number(Data, 0)
            x(1) = Gets15Fixed16Number(Data, 4)
            x(2) = Gets15Fixed16Number(Data, 8)

            Return x
        End Function

        Public Shared Function GetXYZNumber(ByVal Data As Binary, ByVal Offset As Integer) As Double()
            If Data Is Nothing Then Return New Double() {}
            If Data.Count < Offset + 12 Then Return New Double() {}

            Dim x(2) As Double
            x(0) = Gets15Fixed16Number(Data, Offset)
            x(1) = Gets15Fixed16Number(Data, Offset + 4)
            x(2) = Gets15Fixed16Number(Data, Offset + 8)

            Return x
        End Function

        ''' <summary>
        ''' The first byte minus 128 plus the second byte over 256, with no bounds check: bytes 130
        ''' and 64 give 2.25.
        ''' </summary>
        Public Shared Function GetPCSLABab(ByVal Data As Binary, ByVal Offset As Integer) As Double
            Return Data.getByte(Offset) - 128 + Data.getByte(Offset + 1) / 256
        End Function

        ''' <summary>
        ''' The same two-byte value as GetPCSLABab, then multiplied by 65535 / 65280; bytes 130 and
        ''' 64 give 2.25 * 65535 / 65280, about 2.2588.
        ''' </summary>
        Public Shared Function GetPCSLAB(ByVal Data As Binary, ByVal Offset As Integer) As Double
            Return (Data.getByte(Offset) - 128 + Data.getByte(Offset + 1) / 256) / 65280 * 65535
        End Function

        ''' <summary>
        ''' Maps a 4-character technology signature to display text; unknown signatures are returned
        ''' unchanged.
        ''' </summary>
        Public Shared Function TechSignature(ByVal Signature As String) As String

            Select Case Signature
                Case Is = ChrW(&H62) & ChrW(&H15E) & ChrW(&H27D) & ChrW(&H333) : Return ChrW(&H2EC) & ChrW(&H302) & ChrW(&H2ED)
                Case Is = ChrW(&H63) & ChrW(&H165) & ChrW(&H27A) & ChrW(&H333) : Return ChrW(&H393) & ChrW(&H2FC) & ChrW(&H2EE)
                Case Is = ChrW(&H63) & ChrW(&H165) & ChrW(&H27C) & ChrW(&H333) : Return ChrW(&H303) & ChrW(&H2EF) & ChrW(&H37D)
                Case Is = ChrW(&H64) & ChrW(&H141) & ChrW(&H27C) & ChrW(&H333) : Return ChrW(&H37D) & ChrW(&H2F4) & ChrW(&H358)
                Case Is = ChrW(&H64) & ChrW(&H141) & ChrW(&H27D) & ChrW(&H333) : Return ChrW(&H3B4) & ChrW(&H2F3) & ChrW(&H300)

                Case Is = ChrW(&H65) & ChrW(&H15E) & ChrW(&H27D) & ChrW(&H333) : Return ChrW(&H2F7) & ChrW(&H393) & ChrW(&H31A)
                Case Is = ChrW(&H66) & ChrW(&H162) & ChrW(&H27A) & ChrW(&H33B) : Return ChrW(&H2EB) & ChrW(&H2F9) & ChrW(&H303) & ChrW(&H2F4) & ChrW(&H2F5) & ChrW(&H3B1) & ChrW(&H3A4)
                Case Is = ChrW(&H66) & ChrW(&HED) & ChrW(&H27A) & ChrW(&H333) : Return ChrW(&H2FF) & ChrW(&H3A4) & ChrW(&H2F0) & ChrW(&H2F2)
                Case Is = ChrW(&H67) & ChrW(&HF5) & ChrW(&H27C) & ChrW(&H333) : Return ChrW(&H37D) & ChrW(&H3A1) & ChrW(&H399)
                Case Is = ChrW(&H67) & ChrW(&HF5) & ChrW(&H27E) & ChrW(&H333) : Return ChrW(&H42F) & ChrW(&H37D) & ChrW(&H3A1)

                Case Is = ChrW(&H68) & ChrW(&H141) & ChrW(&H27C) & ChrW(&H333) : Return ChrW(&H2EB) & ChrW(&H2F9) & ChrW(&H303) & ChrW(&H2F4)
                Case Is = ChrW(&H6B) & ChrW(&H162) & ChrW(&H27C) & ChrW(&H333) : Return ChrW(&H368) & ChrW(&H2F8) & ChrW(&H2FB)
                Case Is = ChrW(&H6D) & ChrW(&H153) & ChrW(&H27C) & ChrW(&H333) : Return ChrW(&H384) & ChrW(&H2F2) & ChrW(&H2FB)
                Case Is = ChrW(&H6D) & ChrW(&H15D) & ChrW(&H27D) & ChrW(&H333) : Return ChrW(&H2F2) & ChrW(&H3A4) & ChrW(&H3A1)
                Case Is = ChrW(&H6D) & ChrW(&H16F) & ChrW(&H27C) & ChrW(&H333) : Return ChrW(&H2EE) & ChrW(&H358)

                Case Is = ChrW(&H70) & ChrW(&H161) & ChrW(&H27C) & ChrW(&H332) : Return ChrW(&H2FA) & ChrW(&H3A0)
                Case Is = ChrW(&H70) & ChrW(&H165) & ChrW(&H27C) & ChrW(&H331) : Return ChrW(&H2FA) & ChrW(&H3A5)
                Case Is = ChrW(&H70) & ChrW(&H16F) & ChrW(&H27C) & ChrW(&H332) : Return ChrW(&H2FA) & ChrW(&H302)
                Case Is = ChrW(&H72) & ChrW(&H16A) & ChrW(&H27B) & ChrW(&H33D) : Return ChrW(&H385) & ChrW(&H2F5) & ChrW(&H2F1) & ChrW(&H2F8)
                Case Is = ChrW(&H72) & ChrW(&H16A) & ChrW(&H27C) & ChrW(&H33D) : Return ChrW(&H2F5) & ChrW(&H2F1) & ChrW(&H2F8) & ChrW(&H2F4)


                Case Is = ChrW(&H73) & ChrW(&H165) & ChrW(&H27C) & ChrW(&H33D) : Return ChrW(&H2EC) & ChrW(&H2F1) & ChrW(&H2F8)
                Case Is = ChrW(&H73) & ChrW(&H162) & ChrW(&H27C) & ChrW(&H333) : Return ChrW(&H2F5) & ChrW(&H2EC) & ChrW(&H336)
                Case Is = ChrW(&H74) & ChrW(&H165) & ChrW(&H27C) & ChrW(&H333) : Return ChrW(&H2E8) & ChrW(&H2FF) & ChrW(&H2FE) & ChrW(&H2E9)
                Case Is = ChrW(&H76) & ChrW(&H141) & ChrW(&H27C) & ChrW(&H333) : Return ChrW(&H2F9) & ChrW(&H2E8) & ChrW(&H394) & ChrW(&H2FE) & ChrW(&H2F4)
                Case Is = ChrW(&H76) & ChrW(&H167) & ChrW(&H27C) & ChrW(&H333) : Return ChrW(&H2EC) & ChrW(&H37F) & ChrW(&H3A4) & ChrW(&H3A5) & ChrW(&H2EF)

            End Select

            Return Signature
        End Function

#End Region

    End Class

End Namespace
