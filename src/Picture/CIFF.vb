' Parses a camera image heap file. A header gives the byte order, type strings and version, and
' the bytes after it form a heap whose last four bytes point at a table of 10-byte entries.
' CiffDir turns that table into CiffRecordEntry items, decodes each 16-bit type code through
' CiffTypeCode, and recurses into entries whose data type marks a nested heap. The outer class
' builds the tree once in its constructor, then looks records up by tag number to supply size,
' orientation, thumbnail and picture bytes, a text dump and a Tiff object with Exif tags, which
' THMExport merges into JPEG output.
Imports RenraRia.Types

Namespace Picture
Partial Public Class CIFF
    Implements MetaPicture

    ''' <summary>
    ''' Storage class held in the top two bits (14 and 15) of a type code: HEAP means Length and
    ''' Offset locate the value in the heap, RECORD means the value sits in the entry's own 8 data
    ''' bytes.
    ''' </summary>
    Enum MemType As UShort
        HEAP = 0
        RECORD = 1
        Reserved1 = 2
        Reserved2 = 3
    End Enum

    ''' <summary>
    ''' Data type held in bits 11 to 13 of a type code, so every 16-bit code maps to exactly one of
    ''' these eight members; the two heap property members mark entries that CiffDir parses as
    ''' nested directories.
    ''' </summary>
    Enum DataType As UShort
        [BYTE] = 0
        ASCII = 1
        WORD = 2
        DWORD = 3
        BYTE2 = 4
        HeapTypeProperty1 = 5
        HeapTypeProperty2 = 6
        Reserved = 7
    End Enum

    ''' <summary>
    ''' Wraps one 16-bit entry type code and splits it into storage class, data type and tag number
    ''' by masking. Example with Value &amp;H300A: storage (&amp;H300A And &amp;HC000) \ &amp;H4000
    ''' = 0, HEAP; data type (&amp;H300A And &amp;H3800) \ &amp;H800 = &amp;H3000 \ &amp;H800 = 6,
    ''' HeapTypeProperty2; tag number &amp;H300A.
    ''' </summary>
    Class CiffTypeCode
        Public Value As UShort
        Sub New(lValue As UShort)
            Me.Value = lValue
        End Sub
        Sub New()
            Me.Value = 0
        End Sub
        ''' <summary>
        ''' Masks bits 14-15 and shifts them down by dividing by &amp;H4000, giving 0 to 3; e.g.
        ''' &amp;H5810 And &amp;HC000 = &amp;H4000, so the result is 1, RECORD.
        ''' </summary>
        Function stg() As MemType
            Return (Value And &HC000US) \ &H4000US
        End Function
        ''' <summary>
        ''' Every possible result of stg() is covered by a case, so the fallback after the Select is
        ''' reached only through a value outside the four enum members.
        ''' </summary>
        Function stgName() As String
            Select Case stg()
                Case MemType.HEAP
                    Return NoTrans("Value is stored in Heap")
                Case MemType.RECORD
                    Return NoTrans("Value is stored in Record")
                Case MemType.Reserved1, MemType.Reserved2
                    Return NoTrans("Reserved! Don't mask here")
            End Select
            Return NoTrans("")
        End Function
        ''' <summary>
        ''' Masks bits 11-13 and divides by &amp;H800, giving 0 to 7; e.g. &amp;H1810 And &amp;H3800
        ''' = &amp;H1800, and &amp;H1800 \ &amp;H800 = 3, DWORD.
        ''' </summary>
        Function dataType() As CIFF.DataType
            Return (Value And &H3800US) \ &H800US
        End Function
        ''' <summary>
        ''' BYTE and BYTE2 both report the same name, so the text dump cannot tell those two data
        ''' types apart.
        ''' </summary>
        Function dataTypeName() As String
            Select Case dataType()
                Case CIFF.DataType.BYTE
                    Return NoTrans("BYTE")
                Case CIFF.DataType.ASCII
                    Return NoTrans("ASCII")
                Case CIFF.DataType.WORD
                    Return NoTrans("Word")
                Case CIFF.DataType.DWORD
                    Return NoTrans("DWord")
                Case CIFF.DataType.BYTE2
                    Return NoTrans("BYTE")
                Case CIFF.DataType.HeapTypeProperty1
                    Return NoTrans("Heap Type Property 1")
                Case CIFF.DataType.HeapTypeProperty2
                    Return NoTrans("Heap Type Property 2")
                Case CIFF.DataType.Reserved
                    Return NoTrans("Reserved")
            End Select
            Return NoTrans("")
        End Function
        ''' <summary>
        ''' Keeps the low 14 bits, which still include the three data type bits; the tag numbers
        ''' compared throughout this class are therefore full values such as &amp;H1810, not the
        ''' bits below the data type.
        ''' </summary>
        Function TagNr() As UShort
            Return (Value And &H3FFFUS)
        End Function
        ''' <summary>
        ''' Looks the 14-bit tag number up in a fixed table of display names; some numbers map to
        ''' NoTrans("") entries and numbers not listed fall through to the hex text built after the
        ''' Select.
        ''' </summary>
        Function TagName() As String
            Select Case TagNr()
                Case &H0 : Return NoTrans("<unknown>")
                Case &H1 : Return NoTrans("Null record")
                Case &H32 : Return NoTrans("Free")
                Case &H805 : Return NoTrans("Description of image")
                Case &H80A : Return NoTrans("From field (model)")
                Case &H80B : Return NoTrans("Decompressed data")
                Case &H80C : Return NoTrans("Image name/file name")
                Case &H80D : Return NoTrans("Image file description")
                Case &H810 : Return NoTrans("")
                Case &H815 : Return NoTrans("Owner name")
                Case &H816 : Return NoTrans("Sensor information")
                Case &H817 : Return NoTrans("CCD Model information")
                Case &H100A : Return NoTrans("Release method")
                Case &H1010 : Return NoTrans("Release timing information")
                Case &H1011 : Return NoTrans("Record ID")
                Case &H1016 : Return NoTrans("Selftimer time")
                Case &H101C : Return NoTrans("Image Descript")
                Case &H1028 : Return NoTrans("Raw Data")
                Case &H1029 : Return NoTrans("Canon Color Information 1")
                Case &H102A : Return NoTrans("Canon Color Information 2")
                Case &H102C : Return NoTrans("Canon Flash")
                Case &H102D : Return NoTrans("Measured EV")
                Case &H1030 : Return NoTrans("MakerNote")
                Case &H1031 : Return NoTrans("Jpg From Raw")
                Case &H1033 : Return NoTrans("Thumbnail Image Valid Area")
                Case &H1038 : Return NoTrans("DigitalMakerNote")
                Case &H1039 : Return NoTrans("Serial Number Format")
                Case &H1093 : Return NoTrans("SuperMacro")
                Case &H10A8 : Return NoTrans("DateTimeOriginalData")
                Case &H10A9 : Return NoTrans("Sharpness Information")
                Case &H10AA : Return NoTrans("Make and Model")
                Case &H10AE : Return NoTrans("Exposure Information")
                Case &H10B4 : Return NoTrans("Flash Information")
                Case &H10B5 : Return NoTrans("Record Information")
                Case &H10C0 : Return NoTrans("Custom Time Mode Information")
                Case &H10C1 : Return NoTrans("Taken Time")
                Case &H1803 : Return NoTrans("File Path")
                Case &H1804 : Return NoTrans("Image Type Name (CRW-Name)")
                Case &H1806 : Return NoTrans("Produced by ")
                Case &H1807 : Return NoTrans("Picture Style Information")
                Case &H180B : Return NoTrans("")
                Case &H180E : Return NoTrans("Image Information")
                Case &H1810 : Return NoTrans("Image Size Information")
                Case &H1813 : Return NoTrans("UnKnown Record")
                Case &H1814 : Return NoTrans("ISO Speed")
                Case &H1817 : Return NoTrans("UnKnown Image Informationen 1")
                Case &H1818 : Return NoTrans("Camera Settings")
                Case &H1834 : Return NoTrans("Preview Intro")
                Case &H1835 : Return NoTrans("Canon Focal Length/Lens Information")
                Case &H183B : Return NoTrans("Shot, Aufnahme Information")
                Case &H2005 : Return NoTrans("")
                Case &H2007 : Return NoTrans("")
                Case &H2008 : Return NoTrans("")
                Case &H2804 : Return NoTrans("Canon Huffmann Table")
                Case &H2807 : Return NoTrans("Spectral Luminescence ?")
                Case &H3002 : Return NoTrans("Black Dark Level")
                Case &H3003 : Return NoTrans("ColorTemperature")
                Case &H3004 : Return NoTrans("Makernote")
                Case &H300A : Return NoTrans("Serial Numbers")
                Case &H300B : Return NoTrans("")
            End Select
            ' The fallback formats the whole Value, storage bits included, and keeps only the last
            ' four characters of the text: &H4123 gives "4123", while &H12 gives "0x12" because
            ' the text "Register 0x12" is shorter than the prefix plus four digits.
            Dim strTmp = NoTrans("")
            Dim ret = NoTrans("Register 0x") & Hex(Value)
            Return strTmp & Right(ret, 4)
        End Function
    End Class

    ''' <summary>
    ''' One 10-byte directory table entry: a type code, the 32-bit Length and Offset fields, the raw
    ''' 8 data bytes, and a nested directory when the entry's data type is a heap property that
    ''' SetData could parse.
    ''' </summary>
    Class CiffRecordEntry
        Private mv_TypeCode As New CiffTypeCode
        ''' <summary>
        ''' Offset is relative to the start of the containing heap, not to the file; RecordValue
        ''' checks Offset + Length against the heap size before reading.
        ''' </summary>
        Public Length, Offset As UInteger
        ''' <summary>
        ''' The entry's 8 bytes after the type code, kept as they stand so RECORD-class values can
        ''' be read from them directly; for HEAP entries these same bytes are the Length and Offset
        ''' fields.
        ''' </summary>
        Public Binary As Binary
        ''' <summary>
        ''' Stays Nothing unless SetData built a sub-directory for this entry, which happens only
        ''' for heap property data types with a non-zero length that ends at or before the directory
        ''' table.
        ''' </summary>
        Public Directory As CiffDir

        Sub New()
            mv_TypeCode = New CiffTypeCode
            Directory = Nothing
        End Sub

        Public Property TypeCode As CiffTypeCode
            Get
                Return mv_TypeCode
            End Get
            Set(Value As CiffTypeCode)
                mv_TypeCode = Value
            End Set
        End Property

        ''' <summary>
        ''' The TypeOf test is False for Nothing, so this reports True only when SetData actually
        ''' attached a parsed sub-directory.
        ''' </summary>
        Function IsDirectory() As Boolean
            If TypeOf Directory Is CiffDir Then
                Return True
            End If
            Return False
        End Function

    End Class

    ''' <summary>
    ''' Parses one heap: the table offset is in the heap's last four bytes, the table starts with a
    ''' 16-bit entry count, and 10-byte entries follow. Nested heaps become further CiffDir
    ''' instances, so a file yields a tree of directories.
    ''' </summary>
    Class CiffDir
        ''' <summary>
        ''' The bytes of this heap; all offsets of this directory's entries and its table position
        ''' are relative to its first byte.
        ''' </summary>
        Public Heap As Binary
        ''' <summary>
        ''' Starts as an empty array so RecordCount, RecordName and Record work before or without a
        ''' successful SetData.
        ''' </summary>
        Private mv_Records As CiffRecordEntry() = New CiffRecordEntry() {}
        ''' <summary>
        ''' Entry count after clamping to the space left in the heap; the array is sized from it,
        ''' and RecordCount reads the array length.
        ''' </summary>
        Private mv_lRecords As Integer

        Public Sub New()

        End Sub

        Public Sub New(ByRef BinData As Binary)
            SetData(BinData)
        End Sub

        ''' <summary>
        ''' Rebuilds the entry list from BinData and stores it as Heap. Too-short data or a table
        ''' offset pointing past the end makes it return early without reading any entries.
        ''' </summary>
        Public Sub SetData(ByRef BinData As Binary)
            Dim offBinData As Integer
            Dim i As Integer
            Dim offset As Long

            Heap = BinData
            mv_lRecords = 0
            ' Fewer than 6 bytes cannot hold the 4-byte table pointer plus the 2-byte entry count.
            If Heap Is Nothing OrElse Heap.Count < 6 Then
                Return
            End If
            ' The table offset is read from the last four bytes of the heap, in whatever byte
            ' order the Binary is set to use.
            offset = Heap.getUInteger(Heap.Count - 4)
            ' Long arithmetic keeps a large 32-bit offset from overflowing; the 2-byte count must
            ' end before the trailing pointer. Example: Count 100 allows an offset up to 94.
            If offset + 2 > CLng(Heap.Count) - 4 Then
                Return
            End If
            offBinData = CInt(offset)

            mv_lRecords = Heap.getUShort(offBinData)
            offBinData += 2
            ' Caps the declared count at the number of whole 10-byte entries that fit between the
            ' table and the trailing pointer. Example: Count 100, table at 60, entries start at
            ' 62, (100 - 4 - 62) \ 10 = 3, so a declared count of 5 becomes 3.
            mv_lRecords = CInt(Math.Min(CLng(mv_lRecords), (CLng(Heap.Count) - 4 - offBinData) \ 10))

            ' With a count of 0 this produces an empty array, so RecordCount returns 0 and the
            ' loop below does not run.
            ReDim Preserve mv_Records(0 To mv_lRecords - 1)

            ' Each entry is 2 bytes of type code, then 4 bytes Length and 4 bytes Offset; the same
            ' 8 bytes are also kept whole as Binary for inline values.
            For i = 0 To mv_lRecords - 1
                mv_Records(i) = New CiffRecordEntry
                mv_Records(i).TypeCode = New CiffTypeCode(Heap.getUShort(offBinData))
                offBinData += 2
                mv_Records(i).Binary = Heap.getSubBinary(offBinData, 8, NoTrans("CiffDir"), Nothing)
                mv_Records(i).Length = Heap.getUInteger(offBinData)
                offBinData += 4
                mv_Records(i).Offset = Heap.getUInteger(offBinData)
                offBinData += 4
                Select Case mv_Records(i).TypeCode.dataType()
                    ' Nested heaps are parsed at once; the end bound must not pass the table
                    ' offset. Since the table offset is at most Count - 6, each nested heap is
                    ' strictly smaller than its parent, so the recursion ends.
                    Case DataType.HeapTypeProperty1, DataType.HeapTypeProperty2
                        If mv_Records(i).Length > 0 AndAlso
                           CLng(mv_Records(i).Offset) + CLng(mv_Records(i).Length) <= offset Then
                            mv_Records(i).Directory = New CiffDir(Heap.getSubBinary(mv_Records(i).Offset,
                                                                                    mv_Records(i).Length,
                                                                                    NoTrans("CiffDir"),
                                                                                    Nothing))
                        End If
                End Select
            Next i
        End Sub

        ''' <summary>
        ''' Returns the array length, which after a successful SetData equals the clamped count.
        ''' </summary>
        Function RecordCount() As Integer
            Return mv_Records.Length
        End Function

        ''' <summary>
        ''' Returns the tag display name of one entry; an index outside the array gives the NoTrans
        ''' text of an empty string instead of an exception.
        ''' </summary>
        Function RecordName(ByVal Index As Integer) As String
            Dim strTmp As String

            If Index < 0 Or Index > mv_Records.GetUpperBound(0) Then
                strTmp = ""
                Return NoTrans(strTmp)
            End If

            Return mv_Records(Index).TypeCode.TagName()
        End Function

        ''' <summary>
        ''' Decodes one entry's value according to its storage class and data type. HEAP values are
        ''' read from this heap at Offset for Length bytes; RECORD values come from the entry's own
        ''' 8 bytes. Return types vary: byte array, string, UShort or UInteger scalar or array,
        ''' CiffDir, or Nothing.
        ''' </summary>
        Function RecordValue(ByVal Index As Integer) As Object
            Dim offRecordHeap As Integer
            Dim lElementLen As Integer
            Dim i As Integer

            If Index < 0 Or Index > mv_Records.GetUpperBound(0) Then
                Dim strTmp = ""
                Return NoTrans(strTmp)
            End If
            Select Case mv_Records(Index).TypeCode.stg()
                Case MemType.HEAP
                    ' Values that would run past the end of the heap give Nothing rather than a
                    ' partial read.
                    If CLng(mv_Records(Index).Offset) + CLng(mv_Records(Index).Length) > CLng(Heap.Count) Then
                        Return Nothing
                    End If
                    offRecordHeap = mv_Records(Index).Offset
                    lElementLen = mv_Records(Index).Length
                    ' A zero-length heap value gives the NoTrans text of an empty string, not an
                    ' empty array, whatever the data type.
                    If lElementLen = 0 Then
                        Return NoTrans("")
                    End If

                    Select Case mv_Records(Index).TypeCode.dataType()
                        Case DataType.BYTE
                            Return Heap.getByteArray(offRecordHeap, lElementLen)
                        ' The string is read at its full length and then cut at the first NUL.
                        Case DataType.ASCII 'zero-terminated string
                            Return cleanZeroTerminatedString(Heap.getString(offRecordHeap, lElementLen))
                        Case DataType.WORD
                            ' Two bytes or fewer give one UShort; longer values give an array of
                            ' Length \ 2 elements, so Length 7 gives 3 values and the odd trailing
                            ' byte is ignored.
                            If lElementLen <= 2 Then
                                Return Heap.getUShort(offRecordHeap)
                            End If
                            Dim values16(lElementLen \ 2 - 1) As UShort
                            For i = 0 To values16.Length - 1
                                values16(i) = Heap.getUShort(offRecordHeap)
                                offRecordHeap += 2
                            Next
                            Return values16
                        Case DataType.DWORD
                            ' Four bytes or fewer give one UInteger; longer values give Length \ 4
                            ' elements, e.g. Length 10 gives 2 values. Width and Height index into
                            ' the array form.
                            If lElementLen <= 4 Then
                                Return Heap.getUInteger(offRecordHeap)
                            End If
                            Dim values32(lElementLen \ 4 - 1) As UInteger
                            For i = 0 To values32.Length - 1
                                values32(i) = Heap.getUInteger(offRecordHeap)
                                offRecordHeap += 4
                            Next
                            Return values32
                        Case DataType.BYTE2
                            Return Heap.getByteArray(offRecordHeap, lElementLen)
                        ' Returns the sub-directory built by SetData, which is Nothing when its
                        ' bounds check failed.
                        Case DataType.HeapTypeProperty1, DataType.HeapTypeProperty2
                            Return mv_Records(Index).Directory
                    End Select
                ' Inline values use the 8 data bytes of the entry: WORD always yields 4 UShorts
                ' and DWORD always yields 2 UInteger values, whatever Length says.
                Case MemType.RECORD
                    Select Case mv_Records(Index).TypeCode.dataType()
                        Case DataType.BYTE
                            Return mv_Records(Index).Binary.getByteArray(-1, -1)
                        Case DataType.ASCII
                            Return mv_Records(Index).Binary.getASCIIZ(0, 0)
                        Case DataType.WORD
                            Dim ret(0 To 3) As UShort
                            For i = 0 To 3
                                ret(i) = mv_Records(Index).Binary.getUShort(i * 2)
                            Next
                            Return ret
                        Case DataType.DWORD
                            Dim ret(0 To 1) As UInteger
                            For i = 0 To 1
                                ret(i) = mv_Records(Index).Binary.getUInteger(i * 4)
                            Next
                            Return ret
                        Case DataType.BYTE2
                            With mv_Records(Index)
                                Return .Binary.getByteArray(-1, -1)
                            End With
                    End Select
            End Select
            ' Reached for the Reserved data type, for the two reserved storage classes, and for
            ' heap property types stored in RECORD class.
            Return Nothing
        End Function

        ''' <summary>
        ''' Gives the raw entry so callers can read its TypeCode and Directory; an out-of-range
        ''' index gives Nothing.
        ''' </summary>
        Function Record(ByVal Index As Integer) As CiffRecordEntry
            If Index < 0 Or Index > mv_Records.GetUpperBound(0) Then
                Return Nothing
            End If

            Return mv_Records(Index)
        End Function

        ''' <summary>
        ''' Keeps the text before the first NUL, so "ABC" &amp; Chr(0) &amp; "xyz" becomes "ABC";
        ''' text without a NUL is returned unchanged.
        ''' </summary>
        Private Function cleanZeroTerminatedString(ByVal text As String) As String
            Dim index = text.IndexOf(Chr(0))
            If index > -1 Then
                Return text.Substring(0, index)
            End If
            Return text
        End Function

        ReadOnly Property Item As String
            Get
                Dim strTmp = NoTrans("")
                Return strTmp
            End Get
        End Property

        Public Shadows Function toString() As String
            Return NoTrans("")
        End Function
    End Class

    ''' <summary>
    ''' Collects errors raised while reading the header, e.g. an unknown byte order marker.
    ''' </summary>
    Public [Error] As New ErrorContainer(NoTrans(""))

    ''' <summary>
    ''' Root directory of the heap that follows the file header; set only when the header's byte
    ''' order marker was accepted.
    ''' </summary>
    Public Directory As CiffDir

    ''' <summary>
    ''' Built from the two 16-bit version fields of the header, joined in an order that depends on
    ''' the byte order.
    ''' </summary>
    Public Version As String

    Private mv_Type, mv_SubType As String
    Private mv_HeaderLength As Integer
    ''' <summary>
    ''' Becomes True only after the constructor has parsed the header and the root directory; every
    ''' lookup method returns its empty result while it is False.
    ''' </summary>
    Private mv_Init As Boolean = False
    ''' <summary>
    ''' Sub-directory of the root entry with tag &amp;H300A, from which Width and Height read the
    ''' image size record.
    ''' </summary>
    Private mv_ImageProps As CiffDir
    ''' <summary>
    ''' Cache for ExifObject, so repeated calls return the same Tiff and changes made to it carry
    ''' over between calls.
    ''' </summary>
    Private mv_Tiff As Tiff = Nothing

    Private mv_ByteOrder As String = NoTrans("")

    ''' <summary>
    ''' The header must be read first because GetHeader sets Source.ByteOrder, which the root
    ''' directory's multi-byte reads depend on; mv_Init must be True before cImageProperties runs,
    ''' or it returns Nothing.
    ''' </summary>
    Sub New(ByRef Source As Binary)
        Dim offset As Integer, BinData As Binary

        offset = GetHeader(Source)
        If offset = -1 Then
            mv_Init = False
            Return
        End If

        ' The root heap starts right after the fixed-size header, so all entry offsets in the tree
        ' are relative to that position, not to the start of the file.
        BinData = Source.getSubBinary(offset, -1, NoTrans(""), Nothing)
        Directory = New CiffDir(BinData)
        mv_Init = True
        mv_ImageProps = cImageProperties()
        mv_ByteOrder = Source.ByteOrder
    End Sub

    ''' <summary>
    ''' Returns the indented text listing of the whole tree, with 3 spaces of indent for each
    ''' nesting step.
    ''' </summary>
    Function Test() As String
        Return ShowTree(Directory, 0, 3)
    End Function

    ''' <summary>
    ''' Lists every entry as tag name, hex tag number, storage and data type names, then either the
    ''' listing of its sub-directory one level deeper or the value's type description and a dump cut
    ''' at 100 characters.
    ''' </summary>
    Private Function ShowTree(ByRef TreeData As CiffDir,
                              lPos As Integer,
                              lLevel As Integer) As String
        Dim i As Integer
        Dim strTmp As String = NoTrans("")

        ' A level below 1 is raised to 1, so the indent width per nesting step is at least one
        ' space; lPos 0 gives no indent at the root.
        If lLevel < 1 Then
            lLevel = 1
        End If
        For i = 0 To TreeData.RecordCount() - 1
            strTmp = strTmp & NoTrans("") &
                        Space(lPos * lLevel) &
                        TreeData.Record(i).TypeCode.TagName() &
                        NoTrans(", Hex: ") &
                        Hex(TreeData.Record(i).TypeCode.TagNr()) &
                        NoTrans(", ") &
                        TreeData.Record(i).TypeCode.stgName() &
                        NoTrans(", ") &
                        TreeData.Record(i).TypeCode.dataTypeName() &
                        NoTrans("")
            ' Heap property entries without a parsed sub-directory add nothing beyond their
            ' description line.
            Select Case TreeData.Record(i).TypeCode.dataType()
                Case DataType.HeapTypeProperty1, DataType.HeapTypeProperty2
                    If TreeData.Record(i).IsDirectory() Then
                        strTmp &= NoTrans("") & ShowTree(TreeData.Record(i).Directory, lPos + 1, lLevel)
                    End If
                Case Else
                    Dim TmpData As Object = TreeData.RecordValue(i)
                    strTmp = strTmp & typeDescription(TmpData) & NoTrans("") & dump(TmpData, NoTrans(""), 100)
            End Select
        Next
        ' Drops the first two characters of the assembled text.
        Return Mid(strTmp, 3)
    End Function

    ''' <summary>
    ''' Arrays are described by type name and element count; any other value by type name and the
    ''' length of its string form.
    ''' </summary>
    Private Function typeDescription(ByRef value As Object) As String
        If IsArray(value) Then
            Dim arrayValue As Object = value
            Return TypeName(arrayValue) & NoTrans("") & CType(value, Array).Length & NoTrans("")
        Else
            Return TypeName(value) & NoTrans("") & Len(CStr(value)) & NoTrans("")
        End If
    End Function

    ''' <summary>
    ''' Turns a record value into short text: byte, UShort and UInteger arrays become their decimal
    ''' numbers joined by separator, Binary objects their bytes, other arrays only their type name,
    ''' and any other value its CStr form.
    ''' </summary>
    Private Function dump(ByRef value As Object,
                          ByRef separator As String,
                          lLen As Integer) As String
        Dim ret As String = ""
        Dim index As Integer
        Dim data As String()
        Dim data16 As String()
        Dim data32 As String()
        Dim dataBin As String()

        If IsArray(value) Then
            Select Case True
                Case (TypeOf value Is Byte())
                    ReDim data(0 To CType(value, Byte()).GetUpperBound(0))
                    For index = 0 To data.GetUpperBound(0)
                        data(index) = CStr(CType(value, Byte())(index))
                    Next
                    ret = String.Join(separator, data)
                Case (TypeOf value Is UShort())
                    ReDim data16(0 To CType(value, UShort()).GetUpperBound(0))
                    For index = 0 To data16.GetUpperBound(0)
                        data16(index) = CStr(CType(value, UShort())(index))
                    Next
                    ret = String.Join(separator, data16)
                Case (TypeOf value Is UInteger())
                    ReDim data32(0 To CType(value, UInteger()).GetUpperBound(0))
                    For index = 0 To data32.GetUpperBound(0)
                        data32(index) = CStr(CType(value, UInteger())(index))
                    Next
                    ret = String.Join(separator, data32)
                Case Else
                    ret = TypeName(value)
            End Select
        ElseIf TypeOf value Is Binary Then
            Dim tmp As Binary = CType(value, Binary)
            ReDim dataBin(0 To tmp.Count - 1)
            For index = 0 To dataBin.GetUpperBound(0)
                dataBin(index) = CStr(tmp.getByte(index))
            Next
            ret = String.Join(separator, dataBin)
            tmp = Nothing
        Else
            ret = CStr(value)
        End If
        ' Text longer than lLen keeps its first lLen - 4 characters before the suffix is added;
        ' with lLen 100 a 150-character dump keeps 96.
        If ret.Length > lLen Then
            ret = ret.Substring(0, lLen - 4) & NoTrans("")
        End If
        ' NUL characters are shown as a degree sign; characters with codes below &H0E are then cut
        ' out and the NoTrans text put in their place.
        ret = ret.Replace(ControlChars.NullChar, "°"c)
        For index = 1 To Len(ret)
            If Asc(Mid(ret, index, 1)) < &HE Then
                ret = Left(ret, index - 1) & NoTrans("") & Mid(ret, index + 1)
            End If
        Next
        Return ret
    End Function

    Public WriteOnly Property Data() As Binary
        Set(value As Binary)
            ' GetHeader also updates mv_ByteOrder, the header fields, Version and the value's
            ' ByteOrder as side effects.
            Dim offset As Integer = GetHeader(value)

            If offset < 0 Then
                mv_Init = False
            End If
            mv_Init = False
        End Set
    End Property

    ''' <summary>
    ''' Checks the 2-byte byte order marker and reads the header fields in that order. It returns
    ''' the position where the heap starts, or -1 after raising an error on an unknown marker.
    ''' </summary>
    Private Function GetHeader(ByRef Source As Binary) As Integer
        Dim offset As Integer = 2

        mv_ByteOrder = Source.getString(0, 2)
        Select Case mv_ByteOrder
            Case NoTrans("II"), NoTrans("")
                ' The Binary's byte order must be set before the 32-bit and 16-bit header reads
                ' below, since those reads depend on it.
                Source.ByteOrder = mv_ByteOrder
            Case Else
                [Error].Raise(vbObjectError + 1, NoTrans(""), Me.GetType.Name & NoTrans(""), NoTrans(""))
                Return -1
        End Select

        ' Layout after the marker: 4-byte header length at 2, 4-character type at 6, 4-character
        ' subtype at 10, two 16-bit version fields at 14 and 16.
        mv_HeaderLength = Source.getInteger(offset) : offset += 4
        mv_Type = Source.getString(offset, 4) : offset += 4
        mv_SubType = Source.getString(offset, 4) : offset += 4

        Select Case Source.ByteOrder
            Case NoTrans("")
                Version = Source.getUShort(offset + 2) & NoTrans("") & Source.getUShort(offset)
            Case Else
                Version = Source.getUShort(offset) & NoTrans("") & Source.getUShort(offset + 2)
        End Select
        ' Skips the version fields and the 8 bytes after them, so the returned start is 2 + 4 + 4
        ' + 4 + 12 = 26, not mv_HeaderLength.
        offset += 12

        Return offset
    End Function

    ''' <summary>
    ''' Searches only the root entries for tag &amp;H300A and returns its sub-directory, which may
    ''' be Nothing; the first match wins.
    ''' </summary>
    Private Function cImageProperties() As CiffDir
        If mv_Init Then
            For i As Integer = 0 To Directory.RecordCount() - 1
                Select Case Directory.Record(i).TypeCode.TagNr()
                    Case &H300A
                        Return Directory.Record(i).Directory
                End Select
            Next
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Tag &amp;H2008 has data type (&amp;H2008 And &amp;H3800) \ &amp;H800 = 4, BYTE2, so
    ''' RecordValue returns a byte array for it; only root entries are searched.
    ''' </summary>
    Function ThumbNailExists() As Boolean
        If mv_Init Then
            For i As Integer = 0 To Directory.RecordCount() - 1
                Select Case Directory.Record(i).TypeCode.TagNr()
                    Case &H2008
                        Return True
                End Select
            Next
        End If
        Return False
    End Function

    ''' <summary>
    ''' Wraps the thumbnail bytes of the first root entry with tag &amp;H2008 in a new Binary;
    ''' returns Nothing before init or when no such entry exists.
    ''' </summary>
    Function ThumbNail() As Binary
        If mv_Init Then
            For i As Integer = 0 To Directory.RecordCount() - 1
                Select Case Directory.Record(i).TypeCode.TagNr()
                    Case &H2008
                        Return New Binary(CType(Directory.RecordValue(i), Byte()), Nothing,
                                          NoTrans("CIFF>ThumbNail"),
                                          BinaryCharSet.Default, -1)
                End Select
            Next
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Reports True whenever the file was parsed, because ExifObject can derive Exif data from any
    ''' parsed tree.
    ''' </summary>
    Function HasExif() As Boolean Implements MetaPicture.HasExif
        Return mv_Init
    End Function

    Function HasIPTC() As Boolean Implements MetaPicture.HasIPTC
        Return False
    End Function

    ''' <summary>
    ''' Reads the image size record &amp;H1810 (data type 3, DWORD) from mv_ImageProps; element 1 of
    ''' its UInteger array is the height, element 0 the width used by Width.
    ''' </summary>
    Function Height() As Integer Implements MetaPicture.Height
        If mv_Init Then
            Dim imageSize() As UInteger

            If Not mv_ImageProps Is Nothing Then
                For i As Integer = 0 To mv_ImageProps.RecordCount() - 1
                    Select Case mv_ImageProps.Record(i).TypeCode.TagNr()
                        Case &H1810
                            imageSize = mv_ImageProps.RecordValue(i)
                            Return imageSize(1)
                    End Select
                Next
            End If
        End If
        Return 0
    End Function

    Function Init() As Boolean Implements MetaPicture.Init
        Return mv_Init
    End Function

    Property IPTCData As Binary Implements MetaPicture.IPTCData
        Get
            Return Nothing
        End Get
        Set(value As Binary)

        End Set
    End Property

    ''' <summary>
    ''' Element 3 of the &amp;H1810 value is compared with 90 and 270, which map to the Exif
    ''' orientation codes 6 and 8; any other value, or no record, gives 1, the unrotated code.
    ''' </summary>
    Function Orientation() As Integer Implements MetaPicture.Orientation
        Dim imageSize As Object = FindTagValue(&H1810)
        If Not imageSize Is Nothing Then
            Select Case CType(imageSize, UInteger())(3)
                Case 90
                    Return 6
                Case 270
                    Return 8
            End Select
        End If
        Return 1
    End Function

    ''' <summary>
    ''' Uses the same &amp;H1810 record as Height, returning element 0 of the array.
    ''' </summary>
    Function Width() As Integer Implements MetaPicture.Width
        If mv_Init Then
            Dim imageSize() As UInteger

            If Not mv_ImageProps Is Nothing Then
                For i As Integer = 0 To mv_ImageProps.RecordCount() - 1
                    Select Case mv_ImageProps.Record(i).TypeCode.TagNr()
                        Case &H1810
                            imageSize = mv_ImageProps.RecordValue(i)
                            Return imageSize(0)
                    End Select
                Next
            End If
        End If
        Return 0
    End Function

    ''' <summary>
    ''' Tag &amp;H2007 also has data type 4, BYTE2, so its bytes come back as a byte array and are
    ''' wrapped in a new Binary; only root entries are searched.
    ''' </summary>
    Function Picture() As Binary
        If mv_Init Then
            For i As Integer = 0 To Directory.RecordCount() - 1
                Select Case Directory.Record(i).TypeCode.TagNr()
                    Case &H2007
                        Return New Binary(CType(Directory.RecordValue(i), Byte()), Nothing,
                                          NoTrans("CIFF>Picture"),
                                          BinaryCharSet.Default, -1)
                End Select
            Next
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Builds a Tiff with IFD0, an Exif IFD and a maker-note IFD from the parsed records, once,
    ''' then returns the cached object. It needs both a parsed file and the &amp;H300A
    ''' sub-directory; otherwise it returns Nothing.
    ''' </summary>
    Function ExifObject() As Tiff
        If mv_Init AndAlso Not mv_ImageProps Is Nothing Then
            If Not mv_Tiff Is Nothing Then Return mv_Tiff

            ' The Tiff uses the byte order read from the file header, so values keep the file's
            ' byte layout.
            mv_Tiff = New Tiff(mv_ByteOrder)
            mv_Tiff.ExifCreate()
            Dim Ifd0 As IFD = mv_Tiff.Page(0)
            'Make IFD0
            pAddTag(Ifd0, ExifTag.Make, &H80A)
            Ifd0.TagAdd(ExifTag.XResolution, New Bruch_UINT(180UI, 1UI), TIFF_IFDType.RATIONAL)
            Ifd0.TagAdd(ExifTag.YResolution, New Bruch_UINT(180UI, 1UI), TIFF_IFDType.RATIONAL)

            ' ResolutionUnit 2 means inches in Exif, matching the 180/1 resolutions above;
            ' YCbCrPositioning 1 means centered.
            Ifd0.TagAdd(ExifTag.ResolutionUnit, 2, TIFF_IFDType.SHORT)
            Ifd0.TagAdd(ExifTag.YCbCrPositioning, 1, TIFF_IFDType.SHORT)
            Ifd0.TagAdd(ExifTag.Orientation, Orientation(), TIFF_IFDType.Unknown)
            pAddTag(Ifd0, ExifTag.Software, &H80B)

            ' The Exif IFD is taken from the pointer tag in IFD0, and the maker-note IFD Subifd is
            ' attached to it through the MakerNotes value of the maker-note tag.
            Dim ExifIFD As IFD = Ifd0.Tag(ExifTag.ExifIFDPointer).Value
            ' Exif IFD initialisieren
            Dim makerNotesTag As IFDTag
            Dim Subifd As New IFD(mv_Tiff, ExifIFD, NoTrans(""))
            makerNotesTag = ExifIFD.TagAdd(ExifTag.MakerNotes, Nothing, TIFF_IFDType.UNDEFINED)
            makerNotesTag.InternValue = New MakerNotes(mv_Tiff, ExifIFD,
                                                        Nothing, Nothing, Subifd,
                                                        NoTrans(""), MakerNoteManufaktor.Canon)

            ' Each call pairs a maker-note tag number (second argument) with a CIFF tag number
            ' (third argument); the values read below from Subifd.Tag(4), Tag(16) and Tag(180) are
            ' the ones paired here with &H102A, &H1834 and &H10B4.
            pAddTag(Subifd, 1, &H102D)
            pAddTag(Subifd, 2, &H1029)
            pAddTag(Subifd, 3, &H1028)
            pAddTag(Subifd, 4, &H102A)
            pAddTag(Subifd, 6, &H815)
            pAddTag(Subifd, 7, &H80B)
            pAddTag(Subifd, 8, &H1817, 0)
            pAddTag(Subifd, 9, &H810)
            pAddTag(Subifd, 10, &H1030)
            pAddTag(Subifd, 12, &H180B, 0)
            pAddTag(Subifd, 13, &H102A)
            pAddTag(Subifd, 15, &H1033)
            pAddTag(Subifd, 16, &H1834, 0)
            pAddTag(Subifd, 18, &H1038)
            pAddTag(Subifd, 19, &H1039)
            pAddTag(Subifd, 21, &H183B)
            pAddTag(Subifd, 22, &H1810, 3)
            pAddTag(Subifd, 147, &H1093)
            pAddTag(Subifd, 168, &H10A8)
            pAddTag(Subifd, 169, &H10A9)
            pAddTag(Subifd, 170, &H10AA)
            pAddTag(Subifd, 174, &H10AE)
            pAddTag(Subifd, 180, &H10B4)
            pAddTag(Subifd, 181, &H10B5)
            pAddTag(Subifd, 192, &H10C0)
            pAddTag(Subifd, 193, &H10C1)

            Dim lValue As Double
            ' Exposure time is 2 raised to minus element 5 / 32. Example: element 5 = 192 gives
            ' 2^-6 = 1/64, stored as 1/64; -64 gives 2^2 = 4, stored as 4/1.
            lValue = 2 ^ (-(CType(Subifd.Tag(4).Value, Short())(5) / 32))
            ' Conversion errors while building ExposureTime are swallowed, so the tag is simply
            ' left out and the remaining tags are still added.
            Try
                If lValue < 1 Then
                    ExifIFD.TagAdd(ExifTag.ExposureTime, New Bruch_UINT(1UI, CUInt(1 / lValue)), TIFF_IFDType.RATIONAL)
                Else
                    ExifIFD.TagAdd(ExifTag.ExposureTime, New Bruch_UINT(CUInt(lValue), 1UI), TIFF_IFDType.RATIONAL)
                End If
            Catch ex As Exception

            End Try
            ' F-number is 2^(element 4 / 64) in tenths: element 4 = 192 gives 2^3 * 10 = 80,
            ' stored as 80/10, i.e. f/8; 128 gives 40/10.
            ExifIFD.TagAdd(ExifTag.FNumber, New Bruch_UINT(CUInt(2 ^ (CType(Subifd.Tag(4).Value, UShort())(4) / 64) * 10), 10UI), TIFF_IFDType.RATIONAL)
            ' Shutter speed keeps element 5 over 32 as a signed rational, so 192 gives 192/32 = 6,
            ' the same value whose negative power of 2 was used for ExposureTime.
            ExifIFD.TagAdd(ExifTag.ShutterSpeedValue, New Bruch_INT(CInt(CType(Subifd.Tag(4).Value, Short())(5)), 32), TIFF_IFDType.SRATIONAL)
            pAddTag(ExifIFD, ExifTag.ExposureBiasValue, &H1814, 0)

            ' Value 1 gives ColorSpace 1, sRGB; value 2 gives &HFFFF, uncalibrated, and sets the
            ' interoperability index to "R98"; other values add no ColorSpace tag, while a missing
            ' tag 180 gives sRGB.
            If Subifd.TagExists(180) Then
                Select Case CUShort(Subifd.Tag(180).Value)
                    Case 1
                        ExifIFD.TagAdd(ExifTag.ColorSpace, 1, TIFF_IFDType.Unknown)
                    Case 2
                        ExifIFD.TagAdd(ExifTag.ColorSpace, &HFFFF, TIFF_IFDType.Unknown)
                        CType(ExifIFD.Tag(ExifTag.InteroperabilityIFDPointer).Value, IFD).Tag(ExifTag.InterOperabilityIndex).Value = NoTrans("R98")
                End Select
            Else
                ExifIFD.TagAdd(ExifTag.ColorSpace, 1, TIFF_IFDType.Unknown)
            End If

            ExifIFD.TagAdd(ExifTag.PixelXDimension, Width(), TIFF_IFDType.Unknown)
            ExifIFD.TagAdd(ExifTag.PixelYDimension, Height(), TIFF_IFDType.Unknown)
            ' FileSource 3 marks a digital still camera in Exif; SceneCaptureType 0 below marks a
            ' standard scene.
            ExifIFD.TagAdd(ExifTag.FileSource, CByte(3), TIFF_IFDType.UNDEFINED)
            pAddTag(ExifIFD, ExifTag.ISOSpeedRatings, &H101C, 0)
            ExifIFD.TagAdd(ExifTag.SceneCaptureType, 0, TIFF_IFDType.SHORT)

            ' Focal length is element 1 of one maker-note tag over element 25 of another, both
            ' looked up in Subifd through the numbers of the two ExifTag constants named here.
            ExifIFD.TagAdd(ExifTag.FocalLength, New Bruch_UINT(CUInt(CType(Subifd.Tag(ExifTag.InterOperabilityVersion).Value, UShort())(1)),
                                                              CUInt(CType(Subifd.Tag(ExifTag.InterOperabilityIndex).Value, UShort())(25))), TIFF_IFDType.RATIONAL)
            ' Tag 16 in the maker-note IFD supplies the value that picks the Model text; without
            ' it no Model tag is added.
            Dim modelIdTag As IFDTag = Subifd.Tag(16)
            If modelIdTag IsNot Nothing Then

                ' lData and sData are parallel arrays: the index of the value found in lData
                ' selects the text at the same index in sData.
                Dim lData As UInteger() = {&H1010000UI,
                                           &H1040000UI,
                                           &H1060000UI,
                                           &H1080000UI,
                                           &H1090000UI,
                                           &H1100000UI,
                                           &H1110000UI,
                                           &H1120000UI,
                                           &H1130000UI,
                                           &H1140000UI,
                                           &H1150000UI,
                                           &H1160000UI,
                                           &H1170000UI,
                                           &H1180000UI,
                                           &H1190000UI,
                                           &H1210000UI,
                                           &H1230000UI,
                                           &H1240000UI,
                                           &H1250000UI,
                                           &H1260000UI,
                                           &H1270000UI,
                                           &H1290000UI,
                                           &H1300000UI,
                                           &H1310000UI,
                                           &H1340000UI,
                                           &H1350000UI,
                                           &H1360000UI,
                                           &H1370000UI,
                                           &H1380000UI,
                                           &H1390000UI,
                                           &H1400000UI,
                                           &H1410000UI,
                                           &H1420000UI,
                                           &H1440000UI,
                                           &H1450000UI,
                                           &H1470000UI,
                                           &H1490000UI,
                                           &H1520000UI,
                                           &H1530000UI,
                                           &H1540000UI,
                                           &H1550000UI,
                                           &H1560000UI,
                                           &H1570000UI,
                                           &H1590000UI,
                                           &H1640000UI,
                                           &H1650000UI,
                                           &H1660000UI,
                                           &H1668000UI,
                                           &H1700000UI,
                                           &H1740000UI,
                                           &H1750000UI,
                                           &H1760000UI,
                                           &H1780000UI,
                                           &H1790000UI,
                                           &H1800000UI,
                                           &H1810000UI,
                                           &H1870000UI,
                                           &H1880000UI,
                                           &H1900000UI,
                                           &H1920000UI,
                                           &H1940000UI,
                                           &H1950000UI,
                                           &H1960000UI,
                                           &H1970000UI,
                                           &H1990000UI,
                                           &H3010000UI,
                                           &H4040000UI,
                                           &H6040000UI,
                                           &H80000001UI,
                                           &H80000167UI,
                                           &H80000168UI,
                                           &H80000170UI,
                                           &H80000174UI,
                                           &H80000175UI,
                                           &H80000188UI,
                                           &H80000189UI,
                                           &H80000213UI,
                                           &H80000232UI,
                                           &H80000234UI,
                                           &H80000236UI,
                                           &H80000176UI,
                                           &H80000190UI,
                                           &H80000218UI,
                                           &H2550000UI}
                Dim sData As String() = {NoTrans(""),
                                         NoTrans("PowerShot TX1"),
                                         NoTrans("PowerShot SD990 / IXUS 980IS / Digital IXUS 1100"),
                                         NoTrans("PowerShot SD770 / IXUS 85 / Digital IXUS 115"),
                                         NoTrans("PowerShot D10 / IXY Digital 50/Digital IXUS 110 IS/Digital ELPH 100 HS"),
                                         NoTrans("PowerShot A2500"),
                                         NoTrans("PowerShot G12"),
                                         NoTrans("PowerShot SX30 IS"),
                                         NoTrans("PowerShot SX230 HS"),
                                         NoTrans("PowerShot ELPH 115/310 IS"),
                                         NoTrans("PowerShot SD760 IS"),
                                         NoTrans("PowerShot A1300"),
                                         NoTrans("PowerShot A810"),
                                         NoTrans("PowerShot SX260 HS"),
                                         NoTrans("PowerShot ELPH 110 HS"),
                                         NoTrans("PowerShot SX150 IS"),
                                         NoTrans("0x6 (Canon: 2 Modelle)"),
                                         NoTrans("EOS M"),
                                         NoTrans("PowerShot ELPH 320"),
                                         NoTrans("PowerShot SX160 IS"),
                                         NoTrans("PowerShot ELPH 510 HS"),
                                         NoTrans("PowerShot A2400"),
                                         NoTrans("PowerShot A1200"),
                                         NoTrans("PowerShot SX280 HS"),
                                         NoTrans("PowerShot SX270 HS"),
                                         NoTrans("PowerShot A3400 IS"),
                                         NoTrans("PowerShot A2600"),
                                         NoTrans("PowerShot ELPH 600 HS"),
                                         NoTrans("PowerShot SD980 IS"),
                                         NoTrans("PowerShot SD940 IS"),
                                         NoTrans("PowerShot SX170 IS"),
                                         NoTrans("PowerShot SD950 IS"),
                                         NoTrans("0x13 (Canon: 7 Modelle)"),
                                         NoTrans("PowerShot G1 X"),
                                         NoTrans("0x15 (Canon: 2 Modelle)"),
                                         NoTrans("PowerShot S90"),
                                         NoTrans("PowerShot S95"),
                                         NoTrans("PowerShot S100 / Digital IXUS 300 / IXY Digital 2000"),
                                         NoTrans("PowerShot S100V"),
                                         NoTrans("PowerShot S110"),
                                         NoTrans("PowerShot S120"),
                                         NoTrans("EOS 5D Mark III"),
                                         NoTrans("EOS 70D"),
                                         NoTrans("EOS 6D"),
                                         NoTrans("EOS 650D / EOS KISS X6i / EOS Rebel T4i"),
                                         NoTrans("EOS 10D"),
                                         NoTrans("EOS D30"),
                                         NoTrans("EOS D60"),
                                         NoTrans("0x21 (Canon: 2 Modelle)"),
                                         NoTrans("PowerShot A620"),
                                         NoTrans("PowerShot A610"),
                                         NoTrans("PowerShot S3 IS Toggle Sensor Toggle"),
                                         NoTrans("EOS DIGITAL REBEL xTi / EOS 400D DIGITAL / EOS KISS Digital X"),
                                         NoTrans("0x3B (Canon: 9 Modelle)"),
                                         NoTrans("Digital Camera ----"),
                                         NoTrans("EOS R50"),
                                         NoTrans("EOS R8"),
                                         NoTrans("EOS RP"),
                                         NoTrans("0x4001360 (Canon: 2 Modelle)"),
                                         NoTrans("EOS 90D"),
                                         NoTrans(""),
                                         NoTrans(""),
                                         NoTrans(""),
                                         NoTrans(""),
                                         NoTrans(""),
                                         NoTrans(""),
                                         NoTrans(""),
                                         NoTrans(""),
                                         NoTrans(""),
                                         NoTrans(""),
                                         NoTrans(""),
                                         NoTrans(""),
                                         NoTrans(""),
                                         NoTrans(""),
                                         NoTrans(""),
                                         NoTrans(""),
                                         NoTrans(""),
                                         NoTrans(""),
                                         NoTrans(""),
                                         NoTrans(""),
                                         NoTrans(""),
                                         NoTrans(""),
                                         NoTrans(""),
                                         NoTrans("")}
                ' mv_uiSearch is set right before the search that uses IsSearchValue as its
                ' predicate; an index of -1 means no match, and then no Model tag is added.
                mv_uiSearch = CUInt(modelIdTag.Value)
                Dim Idx As Integer = Array.FindIndex(lData, AddressOf IsSearchValue)
                If Idx > -1 Then
                    Ifd0.TagAdd(ExifTag.Model, NoTrans("") & sData(Idx), TIFF_IFDType.Unknown)
                End If
            End If


            ' Element 0 of the &H180E value is taken as seconds after the Unix epoch, and the same
            ' timestamp fills DateTime, DateTimeDigitized and DateTimeOriginal.
            Dim imageInfo As Object = FindTagValue(&H180E)
            If Not imageInfo Is Nothing Then
                Dim TimeStamp As Date = New Date(1970, 1, 1)
                TimeStamp = TimeStamp.AddSeconds(CType(imageInfo, UInteger())(0))
                Ifd0.TagAdd(ExifTag.DateTime, Ifd0.fromDate(TimeStamp), TIFF_IFDType.ASCIIZ)
                ExifIFD.TagAdd(ExifTag.DateTimeDigitized, Ifd0.fromDate(TimeStamp), TIFF_IFDType.ASCIIZ)
                ExifIFD.TagAdd(ExifTag.DateTimeOriginal, Ifd0.fromDate(TimeStamp), TIFF_IFDType.ASCIIZ)
            End If

            ' Ifd0 is reused here for the interoperability IFD reached through the Exif IFD, which
            ' also receives the image width and height.
            Ifd0 = CType(ExifIFD.Tag(ExifTag.InteroperabilityIFDPointer).Value, IFD)
            Ifd0.TagAdd(ExifTag.RelatedImageWidth, Width(), TIFF_IFDType.SHORT)
            Ifd0.TagAdd(ExifTag.RelatedImageHeight, Height(), TIFF_IFDType.SHORT)
            Ifd0 = Nothing
            ExifIFD = Nothing
            Return mv_Tiff
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Produces JPEG bytes carrying the Exif data: the stored thumbnail if there is one, otherwise
    ''' a reduced copy of the main picture re-encoded at quality 75 with 4:2:0 subsampling. Returns
    ''' Nothing before init.
    ''' </summary>
    Public Function THMExport() As Binary
        If mv_Init Then
            Dim J As JPEG

            If ThumbNailExists() Then
                J = New JPEG(ThumbNail())
            Else
                J = New JPEG(Picture())
                Dim b As System.Drawing.Bitmap = J.GetThumbFromPicture()
                J = Nothing
                J = New JPEG(b, 75L, SubSampling.Sampling_4_2_0, False)
                ' The bitmap is disposed once the new JPEG has been built from it.
                b.Dispose()
            End If
            J.ConvertToThumbnail()
            ' This edit lasts because ExifObject caches its Tiff, so the ExifImport call on the
            ' next line receives the same object with the changed interoperability index.
            CType(CType(ExifObject().Page(0).Tag(ExifTag.ExifIFDPointer).Value, IFD).Tag(ExifTag.InteroperabilityIFDPointer).Value, IFD).Tag(ExifTag.InterOperabilityIndex).Value = NoTrans("")
            J.ExifImport(ExifObject())
            Return J.Data()
        End If
        Return Nothing
    End Function

End Class
End Namespace
