' Encodes a bitmap as a baseline JPEG with 8x8 blocks, no chroma subsampling and the standard
' Huffman tables. The result goes either to a BinaryWriter as a complete byte stream or into a
' JPEG object as markers plus scan data. The static constructor builds shared tables once (size
' categories, bit codes, color conversion, Huffman codes, zigzag order), and every encode uses
' them. Each call wraps the image in a JPEGCodingData. That object scales the quantization tables
' from the quality and writes the headers through HeaderWriter or MarkerWriter. Then, for each
' block, it converts RGB to YCbCr, runs the float DCT with quantization, and Huffman-codes the
' result through a bit buffer it owns. The quantization tables must be set up before any header is
' written, because the DQT segment copies them.
Imports System.IO

Imports RenraRia.Picture

Namespace Picture.Encoding

    Public Class JPEGEncoder
        Inherits Encoder

        ''' <summary>
        ''' Bit count of a coefficient value v, read at index 32767 + v for v in -32767..32767; for
        ''' example 5 and -5 both give 3 (range 4..7), and index 32767 (v = 0) keeps 0.
        ''' </summary>
        Private Shared Category As Byte()
        ''' <summary>
        ''' Low bits that follow a category code, indexed the same way as Category: a positive v is
        ''' its own binary in Category(v) bits, a negative v is stored as v + 2^n - 1, so with n = 2
        ''' the values -3, -2, 2, 3 become 00, 01, 10, 11.
        ''' </summary>
        Private Shared BitCode As BitString()
        ''' <summary>
        ''' Base quantization tables of 64 entries in natural row-major order; scaleVector turns
        ''' them into per-quality tables in zigzag order.
        ''' </summary>
        Private Shared Standard_Luminance_Quantization_Table As Byte()
        Private Shared Standard_Chromiance_Quantization_Table As Byte()
        ''' <summary>
        ''' Each NRCodes array has 17 entries: index 0 is unused and index k counts the codes of
        ''' length k. The matching Values array lists the symbols in code order. The same arrays
        ''' feed computeHuffmanTable and both DHT writers, so the codes used and the codes declared
        ''' come from one source.
        ''' </summary>
        Private Shared Standard_DC_Luminance_NRCodes As Byte()
        Private Shared Standard_DC_Luminance_Values As Byte()
        Private Shared Standard_DC_Chromiance_NRCodes As Byte()
        Private Shared Standard_DC_Chromiance_Values As Byte()
        Private Shared Standard_AC_Luminance_NRCodes As Byte()
        Private Shared Standard_AC_Luminance_Values As Byte()
        Private Shared Standard_AC_Chromiance_NRCodes As Byte()
        Private Shared Standard_AC_Chromiance_Values As Byte()
        ''' <summary>
        ''' Maps a natural row-major index in an 8x8 block to its zigzag position; for example
        ''' ZigZag(1) = 1 and ZigZag(8) = 2, because the first entry of row 1 is the third
        ''' coefficient scanned.
        ''' </summary>
        Private Shared ZigZag As Byte()
        ''' <summary>
        ''' Per-channel lookup tables holding factor * value in 16.16 fixed point, so SplitImage
        ''' sums three entries and shifts right by 16 instead of multiplying floats for each pixel.
        ''' </summary>
        Private Shared Y_Red_Table As Int32()
        Private Shared Y_Green_Table As Int32()
        Private Shared Y_Blue_Table As Int32()
        Private Shared Cb_Red_Table As Int32()
        Private Shared Cb_Green_Table As Int32()
        Private Shared Cb_Blue_Table As Int32()
        Private Shared Cr_Red_Table As Int32()
        Private Shared Cr_Green_Table As Int32()
        Private Shared Cr_Blue_Table As Int32()
        ''' <summary>
        ''' Huffman code (length and value) for each symbol, indexed by the symbol itself; the Cb
        ''' tables also code Cr, matching the shared chrominance selectors in the SOS header.
        ''' </summary>
        Private Shared Y_DC_Huffman_Table As BitString()
        Private Shared Y_AC_Huffman_Table As BitString()
        Private Shared Cb_DC_Huffman_Table As BitString()
        Private Shared Cb_AC_Huffman_Table As BitString()

        ''' <summary>
        ''' Runs once before any shared member is used. The Huffman tables must stay after the
        ''' assignments of their NRCodes and Values arrays, since computeHuffmanTable reads them.
        ''' </summary>
        Shared Sub New()
            Category = initCategoryNumber()
            BitCode = initBitCode()
            Standard_Luminance_Quantization_Table = New Byte() {16, 11, 10, 16, 24, 40, 51, 61, 12, 12, 14, 19, 26, 58, 60, _
                55, 14, 13, 16, 24, 40, 57, 69, 56, 14, 17, 22, 29, 51, 87, 80, _
                62, 18, 22, 37, 56, 68, 109, 103, 77, 24, 35, 55, 64, 81, 104, 113, _
                92, 49, 64, 78, 87, 103, 121, 120, 101, 72, 92, 95, 98, 112, 100, 103, _
                99}
            Standard_Chromiance_Quantization_Table = New Byte() {17, 18, 24, 47, 99, 99, 99, 99, 18, 21, 26, 66, 99, 99, 99, 99, _
           24, 26, 56, 99, 99, 99, 99, 99, 47, 66, 99, 99, 99, 99, 99, 99, _
           99, 99, 99, 99, 99, 99, 99, 99, 99, 99, 99, 99, 99, 99, 99, 99, _
           99, 99, 99, 99, 99, 99, 99, 99, 99, 99, 99, 99, 99, 99, 99, 99}
            Standard_DC_Luminance_NRCodes = New Byte() {0, 0, 1, 5, 1, 1, 1, 1, 1, 1, 0, 0, _
            0, 0, 0, 0, 0}
            Standard_DC_Luminance_Values = New Byte() {0, 1, 2, 3, 4, 5, 6, 7, 8, 9, 10, 11}
            Standard_DC_Chromiance_NRCodes = New Byte() {0, 0, 3, 1, 1, 1, 1, 1, 1, 1, 1, 1, _
           0, 0, 0, 0, 0}
            Standard_DC_Chromiance_Values = New Byte() {0, 1, 2, 3, 4, 5, 6, 7, 8, 9, 10, 11}
            Standard_AC_Luminance_NRCodes = New Byte() {0, 0, 2, 1, 3, 3, 2, 4, 3, 5, 5, 4, _
           4, 0, 0, 1, 125}
            Standard_AC_Luminance_Values = New Byte() {1, 2, 3, 0, 4, 17, 5, 18, 33, 49, 65, 6, _
           19, 81, 97, 7, 34, 113, 20, 50, 129, 145, 161, 8, 35, 66, 177, 193, _
           21, 82, 209, 240, 36, 51, 98, 114, 130, 9, 10, 22, 23, 24, 25, 26, _
           37, 38, 39, 40, 41, 42, 52, 53, 54, 55, 56, 57, 58, 67, 68, 69, _
           70, 71, 72, 73, 74, 83, 84, 85, 86, 87, 88, 89, 90, 99, 100, 101, _
           102, 103, 104, 105, 106, 115, 116, 117, 118, 119, 120, 121, 122, 131, 132, 133, _
           134, 135, 136, 137, 138, 146, 147, 148, 149, 150, 151, 152, 153, 154, 162, 163, _
           164, 165, 166, 167, 168, 169, 170, 178, 179, 180, 181, 182, 183, 184, 185, 186, _
           194, 195, 196, 197, 198, 199, 200, 201, 202, 210, 211, 212, 213, 214, 215, 216, _
           217, 218, 225, 226, 227, 228, 229, 230, 231, 232, 233, 234, 241, 242, 243, 244, _
           245, 246, 247, 248, 249, 250}
            Standard_AC_Chromiance_NRCodes = New Byte() {0, 0, 2, 1, 2, 4, 4, 3, 4, 7, 5, 4, _
           4, 0, 1, 2, 119}
            Standard_AC_Chromiance_Values = New Byte() {0, 1, 2, 3, 17, 4, 5, 33, 49, 6, 18, 65, _
           81, 7, 97, 113, 19, 34, 50, 129, 8, 20, 66, 145, 161, 177, 193, 9, _
           35, 51, 82, 240, 21, 98, 114, 209, 10, 22, 36, 52, 225, 37, 241, 23, _
           24, 25, 26, 38, 39, 40, 41, 42, 53, 54, 55, 56, 57, 58, 67, 68, _
           69, 70, 71, 72, 73, 74, 83, 84, 85, 86, 87, 88, 89, 90, 99, 100, _
           101, 102, 103, 104, 105, 106, 115, 116, 117, 118, 119, 120, 121, 122, 130, 131, _
           132, 133, 134, 135, 136, 137, 138, 146, 147, 148, 149, 150, 151, 152, 153, 154, _
           162, 163, 164, 165, 166, 167, 168, 169, 170, 178, 179, 180, 181, 182, 183, 184, _
           185, 186, 194, 195, 196, 197, 198, 199, 200, 201, 202, 210, 211, 212, 213, 214, _
           215, 216, 217, 218, 226, 227, 228, 229, 230, 231, 232, 233, 234, 242, 243, 244, _
           245, 246, 247, 248, 249, 250}
            ZigZag = New Byte() {0, 1, 5, 6, 14, 15, 27, 28, 2, 4, 7, 13, 16, 26, 29, 42, _
           3, 8, 12, 17, 25, 30, 41, 43, 9, 11, 18, 24, 31, 40, 44, 53, _
           10, 19, 23, 32, 39, 45, 52, 54, 20, 22, 33, 38, 46, 51, 55, 60, _
           21, 34, 37, 47, 50, 56, 59, 61, 35, 36, 48, 49, 57, 58, 62, 63}
            ' Factors are scaled by 65536. A black pixel makes every term 0, giving Y = -128 and
            ' Cb = Cr = 0. For a white pixel the Y terms sum to about 255 * 65537, which shifts
            ' back to 255, giving Y = 127.
            Y_Red_Table = initColorTable(0.299 * 65536 + 0.5)
            Y_Green_Table = initColorTable(0.587 * 65536 + 0.5)
            Y_Blue_Table = initColorTable(0.114 * 65536 + 0.5)
            Cb_Red_Table = initColorTable(-0.16874 * 65536 + 0.5)
            Cb_Green_Table = initColorTable(-0.33126 * 65536 + 0.5)
            Cb_Blue_Table = initColorTable(0.5 * 65536)
            Cr_Red_Table = initColorTable(0.5 * 65536)
            Cr_Green_Table = initColorTable(-0.41869 * 65536 + 0.5)
            Cr_Blue_Table = initColorTable(-0.08131 * 65536 + 0.5)
            ' Size is the highest symbol: DC symbols are categories 0..11 and AC symbols are
            ' run/size bytes 0..255, so the tables get 12 and 256 entries; symbols not listed keep
            ' their default value.
            Y_DC_Huffman_Table = computeHuffmanTable(Standard_DC_Luminance_NRCodes, Standard_DC_Luminance_Values, 11)
            Y_AC_Huffman_Table = computeHuffmanTable(Standard_AC_Luminance_NRCodes, Standard_AC_Luminance_Values, 255)
            Cb_DC_Huffman_Table = computeHuffmanTable(Standard_DC_Chromiance_NRCodes, Standard_DC_Chromiance_Values, 11)
            Cb_AC_Huffman_Table = computeHuffmanTable(Standard_AC_Chromiance_NRCodes, Standard_AC_Chromiance_Values, 255)
        End Sub

        ''' <summary>
        ''' The whole file, SOI through EOI, goes to binWriter.
        ''' </summary>
        Public Shared Sub EncodeImage(ByVal Image As Image, ByVal binWriter As BinaryWriter, ByVal Quality As Single, Optional ByVal IsThumbnail As Boolean = False)
            ' A new JPEGCodingData per call gives each encode its own bit buffer and quantization
            ' tables; only the shared read-only tables are reused across calls.
            Using jpg As New JPEGCodingData(Image)
                jpg.Encode(QualityScaling(Quality), binWriter, IsThumbnail)
            End Using
        End Sub

        ''' <summary>
        ''' Same as the overload above with Quality and binWriter in the other order.
        ''' </summary>
        Public Shared Sub EncodeImage(ByVal Image As Image, ByVal Quality As Single, ByVal binWriter As BinaryWriter, Optional ByVal IsThumbnail As Boolean = False)
            Using jpg As New JPEGCodingData(Image)
                jpg.Encode(QualityScaling(Quality), binWriter, IsThumbnail)
            End Using
        End Sub

        ''' <summary>
        ''' The Integer quality is widened to Single for QualityScaling. A missing image returns
        ''' False without touching jpegFile; otherwise the result of JPEGCodingData.Encode is
        ''' returned.
        ''' </summary>
        Public Shared Function EncodeImage(ByVal Image As Image, ByVal Quality As Integer, ByVal jpegFile As JPEG, Optional ByVal IsThumbnail As Boolean = False) As Boolean
            If Image Is Nothing Then
                Return False
            End If

            Using jpg As New JPEGCodingData(Image)
                Return jpg.Encode(QualityScaling(Quality), jpegFile, IsThumbnail)
            End Using
        End Function

        ''' <summary>
        ''' Maps quality 1..100 to a percentage for scaleVector: below 50 it is 5000 / q, from 50 up
        ''' it is 200 - 2q. Quality 10 gives 500 (tables five times coarser), 50 gives 100 (base
        ''' tables), 75 gives 50, and 100 gives 0, which scaleVector clamps to 1 per entry. Inputs
        ''' at or below 0 act as 1, and inputs above 100 act as 100.
        ''' </summary>
        Private Shared Function QualityScaling(ByVal Quality As Single) As Single
            If Quality <= 0 Then Quality = 1
            If Quality > 100 Then Quality = 100

            If Quality < 50 Then
                Quality = 5000 / Quality
            Else
                Quality = 200 - Quality * 2
            End If

            Return Quality
        End Function

        ''' <summary>
        ''' Builds canonical Huffman codes: codes of one length are consecutive, and after each
        ''' length the running code doubles to start the next. With the DC luminance counts, length
        ''' 2 has one code (symbol 0 gets 00), then Code becomes 2 and length 3 gives symbols 1..5
        ''' the codes 010 through 110, then Code becomes 14 and symbol 6 gets 1110.
        ''' </summary>
        Private Shared Function computeHuffmanTable(ByVal NRCodes() As Byte, ByVal Values() As Byte, ByVal Size As Integer) As BitString()
            ' Table(Size) has Size + 1 entries because Visual Basic array bounds are inclusive.
            Dim Table(Size) As BitString
            Dim Code As Int32 = 0
            Dim Pos As Int32 = 0

            ' K starts at 1 because NRCodes(0) is unused; Pos walks Values in step with the codes
            ' handed out.
            For K As Byte = 1 To 16
                For J As Int32 = 1 To NRCodes(K)
                    Table(Values(Pos)).length = K
                    Table(Values(Pos)).value = CUShort(Code)
                    Pos += 1
                    Code += 1
                Next J
                Code <<= 1
            Next K

            Return Table
        End Function

        ''' <summary>
        ''' On pass Nr, the range 2^(Nr-1)..2^Nr - 1 and its negative both get Nr. So 1 gets 1, 2..3
        ''' get 2, and 16384..32767 get 15, which reaches the top index 65534.
        ''' </summary>
        Private Shared Function initCategoryNumber() As Byte()
            ' 65535 entries cover indices 0..65534, that is, values -32767..32767 after the 32767
            ' offset.
            Dim Categories(65534) As Byte
            Dim Nr As Byte
            Dim NrLower As Int32 = 1
            Dim NrUpper As Int32 = 2

            For Nr = 1 To 15
                'Positive numbers
                For K As Int32 = NrLower To NrUpper - 1
                    Categories(32767 + K) = Nr
                Next K

                'Negative numbers
                For K As Int32 = -(NrUpper - 1) To -NrLower
                    Categories(32767 + K) = Nr
                Next K

                NrLower <<= 1
                NrUpper <<= 1
            Next Nr

            Return Categories
        End Function

        ''' <summary>
        ''' Uses the same ranges as initCategoryNumber but stores the bits that follow the category.
        ''' A negative K is stored as NrUpper - 1 + K, its one's complement in Nr bits. So -5 (Nr 3,
        ''' NrUpper 8) becomes 2, binary 010, while 5 stays 101.
        ''' </summary>
        Private Shared Function initBitCode() As BitString()
            Dim Bits(65534) As BitString
            Dim Nr As Byte
            Dim K As Int32
            Dim NrLower As Int32 = 1
            Dim NrUpper As Int32 = 2

            For Nr = 1 To 15
                'Positive numbers
                For K = NrLower To NrUpper - 1
                    Bits(32767 + K).length = Nr
                    Bits(32767 + K).value = CUShort(K)
                Next K

                'Negative numbers
                For K = -(NrUpper - 1) To -NrLower
                    Bits(32767 + K).length = Nr
                    Bits(32767 + K).value = CUShort(NrUpper - 1 + K)
                Next K

                NrLower <<= 1
                NrUpper <<= 1
            Next Nr

            Return Bits
        End Function

        Private Shared Function initColorTable(ByVal Factor As Double) As Int32()
            Dim Table(255) As Int32

            For I As Int32 = 0 To 255
                Table(I) = CInt(Fix(Factor * I))
            Next I

            Return Table
        End Function

        ''' <summary>
        ''' Scales a base table by a percentage with rounding: (entry * Quality + 50) \ 100, clamped
        ''' to 1..255 so no divisor is zero and each entry fits a DQT byte. At 50 (input quality 75)
        ''' the first luminance entry 16 becomes (800 + 50) \ 100 = 8; at 500 it becomes 80.
        ''' </summary>
        Private Shared Function scaleVector(ByVal Table() As Byte, ByVal Quality As Single) As Byte()
            Dim Result(63) As Byte
            Dim Temp As Int32

            For I As Byte = 0 To 63
                Temp = CInt(Fix(Table(I) * Quality + 50.0F)) \ 100
                If Temp <= 0 Then Temp = 1
                If Temp > 255 Then Temp = 255
                ' The result is stored in zigzag order, the order the DQT segment carries;
                ' Fdct_Tables_Init reads it back through ZigZag to get natural order.
                Result(ZigZag(I)) = CByte(Temp)
            Next I

            Return Result
        End Function

#Region " JPEGCodingData "

        ''' <summary>
        ''' Per-encode state: the source bitmap (held by WPBitmapData), one 8x8 block of each
        ''' channel, the scaled quantization tables and the pending byte of the Huffman bit stream.
        ''' </summary>
        Public Class JPEGCodingData
            Inherits WPBitmapData

            ''' <summary>
            ''' Level-shifted sample blocks in natural row-major order, refilled by SplitImage for
            ''' each block; SByte fits the -128..127 range that the color conversion produces.
            ''' </summary>
            Public Y_Data(63) As SByte
            Public Cb_Data(63) As SByte
            Public Cr_Data(63) As SByte

            ''' <summary>
            ''' Quantization tables in zigzag order, exactly as written to the DQT segment.
            ''' </summary>
            Public Y_Table(63) As Byte
            Public CbCr_Table(63) As Byte

            ''' <summary>
            ''' Per-coefficient multipliers in natural order that fold the DCT's output scaling and
            ''' the division by the quantizer into one multiplication.
            ''' </summary>
            Public FDCT_Y_Quantization_Table(63) As Single
            Public FDCT_CbCr_Quantization_Table(63) As Single

            ''' <summary>
            ''' Bit buffer for Output_Bits: HuffByteNew holds the byte being filled and HuffBytePos
            ''' the next bit to set, counting down from 7 (most significant) to 0.
            ''' </summary>
            Public HuffBytePos As Integer = 7
            Public HuffByteNew As Integer = 0

            Public Sub New()
            End Sub

            ''' <summary>
            ''' A Bitmap source is used as it is; any other Image is copied into a new Bitmap so the
            ''' base class has pixel data to read.
            ''' </summary>
            Public Sub New(ByVal Source As Image)
                Dim bmp As Bitmap = TryCast(Source, Bitmap)

                If bmp IsNot Nothing Then
                    Me.Bitmap = bmp
                Else
                    Me.Bitmap = New Bitmap(Source)
                End If
            End Sub

            ''' <summary>
            ''' Separable scaled float DCT over one 8x8 block: one pass over each of the 8 rows,
            ''' then each of the 8 columns, done in place in Temp. The outputs carry per-row and
            ''' per-column scale factors, which Quant_Table removes together with the quantization.
            ''' The result is quantized coefficients in zigzag order, ready for Encode_DU.
            ''' </summary>
            Private Shared Function FDCT_Quantize(ByVal Data() As SByte, ByVal Quant_Table() As System.Single) As Int16()
                Dim I As Int32
                Dim Temp(63) As Single
                Dim Temp0 As Single, Temp1 As Single, Temp2 As Single, Temp3 As Single
                Dim Temp4 As Single, Temp5 As Single, Temp6 As Single, Temp7 As Single
                Dim Temp10 As Single, Temp11 As Single, Temp12 As Single, Temp13 As Single
                Dim z1 As Single, z2 As Single, z3 As Single, z4 As Single, z5 As Single, z11 As Single, z13 As Single
                Dim Column As SByte
                Dim Data_Offset As Int32 = 0
                ' Quantized output in zigzag order. Each value is rounded as truncation of x * q +
                ' 16384.5, minus 16384; the offset keeps the argument positive so truncation
                ' rounds to nearest. For example, x * q = -2.7 gives 16381 - 16384 = -3, and 2.5
                ' gives 3.
                Dim OutputData(63) As Short

                ' Copying into Single leaves the input block unchanged and lets both passes work
                ' in floating point.
                For I = 0 To 63
                    Temp(I) = Data(I)
                Next I

                'Transform elements 0-7 of a row.
                Column = 7
                ' Column only counts the eight passes; Data_Offset steps by 8, so each pass
                ' handles one row.
                Do
                    Temp0 = Temp(0 + Data_Offset) + Temp(7 + Data_Offset)
                    Temp7 = Temp(0 + Data_Offset) - Temp(7 + Data_Offset)
                    Temp1 = Temp(1 + Data_Offset) + Temp(6 + Data_Offset)
                    Temp6 = Temp(1 + Data_Offset) - Temp(6 + Data_Offset)
                    Temp2 = Temp(2 + Data_Offset) + Temp(5 + Data_Offset)
                    Temp5 = Temp(2 + Data_Offset) - Temp(5 + Data_Offset)
                    Temp3 = Temp(3 + Data_Offset) + Temp(4 + Data_Offset)
                    Temp4 = Temp(3 + Data_Offset) - Temp(4 + Data_Offset)
                    Temp10 = Temp0 + Temp3 'Phase 2
                    Temp13 = Temp0 - Temp3
                    Temp11 = Temp1 + Temp2
                    Temp12 = Temp1 - Temp2

                    ' Even part: outputs 0, 2, 4 and 6 come from the sums of the mirrored pairs.
                    Temp(0 + Data_Offset) = Temp10 + Temp11 'Phase 3
                    Temp(4 + Data_Offset) = Temp10 - Temp11

                    z1 = (Temp12 + Temp13) * 0.707106781F '0.707106781186548
                    Temp(2 + Data_Offset) = Temp13 + z1 'Phase 5
                    Temp(6 + Data_Offset) = Temp13 - z1

                    ' Odd part: outputs 1, 3, 5 and 7 come from the differences Temp4..Temp7.
                    Temp10 = Temp4 + Temp5 'Phase 2
                    Temp11 = Temp5 + Temp6
                    Temp12 = Temp6 + Temp7

                    'The Rotator is modified From fig 4-8 to avoid extra negations.
                    z5 = (Temp10 - Temp12) * 0.382683433F '0.382683432365090
                    z2 = 0.5411961F * Temp10 + z5 '0.541196100146197
                    z4 = 1.306562965F * Temp12 + z5 '1.306562964876376
                    z3 = Temp11 * 0.707106781F '0.707106781186548

                    z11 = Temp7 + z3 'Phase 5
                    z13 = Temp7 - z3

                    Temp(5 + Data_Offset) = z13 + z2 'Phase 6
                    Temp(3 + Data_Offset) = z13 - z2
                    Temp(1 + Data_Offset) = z11 + z4
                    Temp(7 + Data_Offset) = z11 - z4

                    Data_Offset += 8 'Advance pointer to next row
                    Column -= 1
                Loop While Column >= 0

                'Transform elements 0-7 of a column.
                Data_Offset = 0
                Column = 7
                Do
                    Temp0 = Temp(0 + Data_Offset) + Temp(56 + Data_Offset)
                    Temp7 = Temp(0 + Data_Offset) - Temp(56 + Data_Offset)
                    Temp1 = Temp(8 + Data_Offset) + Temp(48 + Data_Offset)
                    Temp6 = Temp(8 + Data_Offset) - Temp(48 + Data_Offset)
                    Temp2 = Temp(16 + Data_Offset) + Temp(40 + Data_Offset)
                    Temp5 = Temp(16 + Data_Offset) - Temp(40 + Data_Offset)
                    Temp3 = Temp(24 + Data_Offset) + Temp(32 + Data_Offset)
                    Temp4 = Temp(24 + Data_Offset) - Temp(32 + Data_Offset)

                    Temp10 = Temp0 + Temp3 'Phase 2
                    Temp13 = Temp0 - Temp3
                    Temp11 = Temp1 + Temp2
                    Temp12 = Temp1 - Temp2

                    Temp(0 + Data_Offset) = Temp10 + Temp11 'Phase 3
                    Temp(32 + Data_Offset) = Temp10 - Temp11
                    z1 = (Temp12 + Temp13) * 0.707106781F '0.707106781186548
                    Temp(16 + Data_Offset) = Temp13 + z1 'Phase 5
                    Temp(48 + Data_Offset) = Temp13 - z1

                    Temp10 = Temp4 + Temp5 'Phase 2
                    Temp11 = Temp5 + Temp6
                    Temp12 = Temp6 + Temp7

                    'The Rotator is modified From fig 4-8 to avoid extra negations.
                    z5 = (Temp10 - Temp12) * 0.382683433F '0.382683432365090
                    z2 = 0.5411961F * Temp10 + z5 '0.541196100146197
                    z4 = 1.306562965F * Temp12 + z5 '1.306562964876376
                    z3 = Temp11 * 0.707106781F '0.707106781186548

                    z11 = Temp7 + z3 'Phase 5
                    z13 = Temp7 - z3

                    Temp(40 + Data_Offset) = z13 + z2 'Phase 6
                    Temp(24 + Data_Offset) = z13 - z2
                    Temp(8 + Data_Offset) = z11 + z4
                    Temp(56 + Data_Offset) = z11 - z4

                    Data_Offset += 1                              'Advance pointer to next column
                    Column -= 1
                Loop While Column >= 0

                'Quantize/descale the coefficients
                For I = 0 To 63
                    'Apply the Quantization and scaling factor & Round to nearest integer.
                    OutputData(ZigZag(I)) = CShort(Fix(Temp(I) * Quant_Table(I) + 16384.5)) - 16384S
                Next I

                Return OutputData
            End Function

            ''' <summary>
            ''' Writes a complete JPEG stream: the header, then one Y, Cb and Cr data unit for each
            ''' 8x8 block, left to right and top to bottom, then padding and EOI. One unit per
            ''' channel per block matches the 1x1 sampling declared in the SOF header.
            ''' </summary>
            Public Sub Encode(ByVal Quality As Single, ByVal binWriter As BinaryWriter, Optional ByVal IsThumbnail As Boolean = False)
                Dim pt As Point = Point.Empty

                ' Must run before the header, since the DQT segment copies Y_Table and CbCr_Table.
                Setup_Tables(Quality)

                JPEGEncoder.HeaderWriter.WriteJpegHeader(binWriter, Me, IsThumbnail)

                ' Each channel predicts its DC from the previous block of the same channel,
                ' starting at 0 as a decoder does at the start of a scan; Encode_DU updates these
                ' ByRef.
                Dim DC_Y As Int16 = 0, DC_Cb As Int16 = 0, DC_Cr As Int16 = 0

                For Y As Integer = 0 To Size.Height - 1 Step 8
                    pt.Y = Y
                    For X As Integer = 0 To Size.Width - 1 Step 8
                        pt.X = X
                        SplitImage(pt)

                        'FDCT & quantization
                        Encode_DU(FDCT_Quantize(Y_Data, FDCT_Y_Quantization_Table), DC_Y, Y_DC_Huffman_Table, Y_AC_Huffman_Table, binWriter)
                        Encode_DU(FDCT_Quantize(Cb_Data, FDCT_CbCr_Quantization_Table), DC_Cb, Cb_DC_Huffman_Table, Cb_AC_Huffman_Table, binWriter)
                        ' Cr is coded with DC and AC table 1, the same tables as Cb, as the SOS
                        ' header declares.
                        Encode_DU(FDCT_Quantize(Cr_Data, FDCT_CbCr_Quantization_Table), DC_Cr, Cb_DC_Huffman_Table, Cb_AC_Huffman_Table, binWriter)
                    Next X
                Next Y

                ' The bits left in the last byte are filled with 1 bits.
                If HuffBytePos < 7 Then Output_Bits(New BitString With {.length = CByte(HuffBytePos + 1), .value = CUShort(BitMask(HuffBytePos + 1) - 1)}, binWriter)

                ' The padding above writes HuffBytePos + 1 bits, exactly the free bits of the
                ' pending byte, so Output_Bits writes that byte out and EOI starts on a byte
                ' boundary.
                binWriter.Write(CByte(&HFF))
                binWriter.Write(CByte(JPEG_Marker.EOI))

            End Sub

            ''' <summary>
            ''' Encodes into a JPEG object instead of a stream. The headers become markers through
            ''' MarkerWriter, and the entropy-coded data is collected in a MemoryStream and stored
            ''' as one marker of type None. No EOI byte goes into that data; WriteJpegMarker adds an
            ''' EOI marker when the file has none.
            ''' </summary>
            Public Function Encode(ByVal Quality As Single, ByVal jpegFile As JPEG, Optional ByVal IsThumbnail As Boolean = False) As Boolean
                Dim pt As Point = Point.Empty

                Setup_Tables(Quality)

                ' False is passed here, so APP0 is kept or added; ConvertToThumbnail runs at the
                ' end instead.
                JPEGEncoder.MarkerWriter.WriteJpegMarker(jpegFile, Me, False)

                Using ms As New MemoryStream

                    Using binWriter As New BinaryWriter(ms)
                        Dim DC_Y As Int16 = 0, DC_Cb As Int16 = 0, DC_Cr As Int16 = 0

                        For Y As Integer = 0 To Size.Height - 1 Step 8
                            pt.Y = Y
                            For X As Integer = 0 To Size.Width - 1 Step 8
                                pt.X = X
                                SplitImage(pt)

                                'FDCT & quantization
                                Encode_DU(FDCT_Quantize(Y_Data, FDCT_Y_Quantization_Table), DC_Y, Y_DC_Huffman_Table, Y_AC_Huffman_Table, binWriter)
                                Encode_DU(FDCT_Quantize(Cb_Data, FDCT_CbCr_Quantization_Table), DC_Cb, Cb_DC_Huffman_Table, Cb_AC_Huffman_Table, binWriter)
                                Encode_DU(FDCT_Quantize(Cr_Data, FDCT_CbCr_Quantization_Table), DC_Cr, Cb_DC_Huffman_Table, Cb_AC_Huffman_Table, binWriter)
                            Next X
                        Next Y

                        ' The bits left in the last byte are filled with 1 bits.
                        If HuffBytePos < 7 Then Output_Bits(New BitString With {.length = CByte(HuffBytePos + 1), .value = CUShort(BitMask(HuffBytePos + 1) - 1)}, binWriter)

                        ' Flush comes before ToArray so every byte written reaches the
                        ' MemoryStream.
                        binWriter.Flush()

                        ' Any DRI is removed because no restart markers are written into the data,
                        ' and existing None markers are removed before the new data is added as
                        ' one.
                        jpegFile.MarkerDelete(JPEG_Marker.DRI, JPEG_Marker.None, -1)
                        jpegFile.MarkerDelete(JPEG_Marker.None, JPEG_Marker.None, -1)

                        jpegFile.MarkerAdd(New JPEGMarker(JPEG_Marker.None, New Binary(ms.ToArray(), "", "", BinaryCharSet.Default, -1)))

                        binWriter.Close()
                        ms.Close()
                    End Using
                End Using

                If IsThumbnail Then
                    jpegFile.ConvertToThumbnail()
                End If

                ' Every path that reaches this point returns True.
                Return True
            End Function

            ''' <summary>
            ''' Huffman-codes one block of 64 quantized coefficients in zigzag order. It first codes
            ''' the DC difference from the previous block, then each non-zero AC value as a (zero
            ''' run, size) symbol followed by its bits, then EOB if the block ends in zeros. DC is
            ''' updated in place, so the next block of the same channel predicts from this one.
            ''' </summary>
            Private Sub Encode_DU(ByVal Data() As Int16, ByRef DC As Int16, ByVal DC_HTable() As BitString, ByVal AC_HTable() As BitString, ByVal binWriter As BinaryWriter)
                Dim EOB As BitString = AC_HTable(&H0),
                    M16_Zeroes As BitString = AC_HTable(&HF0),
                    DU_DIFF As Int16, Start_Pos As Int32, End_0_Pos As Int32,
                    I As Int32

                ' Example: DC values 40 then 35 give a difference of -5, coded as the Huffman code
                ' of DC symbol 3 followed by the BitCode bits 010.
                DU_DIFF = Data(0) - DC
                DC = Data(0)

                If DU_DIFF = 0 Then
                    'Encode DC difference of 0
                    Output_Bits(DC_HTable(&H0), binWriter)
                Else
                    'Encode DC difference
                    Output_Bits(DC_HTable(Category(32767 + DU_DIFF)), binWriter)
                    Output_Bits(BitCode(32767 + DU_DIFF), binWriter)
                End If

                'Encode ACs
                Start_Pos = 63
                ' Start_Pos becomes the index of the last non-zero coefficient, or 0 when every AC
                ' coefficient is zero; in that case the run loop does nothing and only EOB is
                ' written.
                Do While (Start_Pos > 0) AndAlso (Data(Start_Pos) = 0)
                    Start_Pos -= 1
                Loop
                End_0_Pos = 1

                Do While (End_0_Pos <= Start_Pos)
                    ' The inner loop always stops on a non-zero coefficient no later than
                    ' Start_Pos, because Data(Start_Pos) is non-zero, so End_0_Pos never passes 63
                    ' there.
                    Dim Start_0_Pos As Int32 = End_0_Pos

                    'Count all sequential zeros
                    Do While (Data(End_0_Pos) = 0) AndAlso (End_0_Pos <= Start_Pos)
                        End_0_Pos += 1
                    Loop
                    Dim Zero_Count As Int32 = End_0_Pos - Start_0_Pos
                    'Encode sequential zeros
                    If (Zero_Count >= 16) Then
                        'Encode compressed zeros
                        For I = 1 To Zero_Count >> 4
                            ' A run of 16 or more zeros is first sent as ZRL symbols of 16 zeros
                            ' each. For example, a run of 20 sends one ZRL and keeps 4, so the
                            ' next coefficient is coded with symbol (4 << 4) + its category.
                            Output_Bits(M16_Zeroes, binWriter)
                        Next I
                        Zero_Count = Zero_Count And &HF
                    End If

                    ' The symbol holds the run in the high nibble and the category in the low
                    ' nibble; for example, two zeros before -3 give (2 << 4) + 2 = 34, followed by
                    ' the bits 00.
                    Output_Bits(AC_HTable((Zero_Count << 4) + Category(32767 + Data(End_0_Pos))), binWriter)
                    Output_Bits(BitCode(32767 + Data(End_0_Pos)), binWriter)
                    End_0_Pos += 1
                Loop

                ' EOB is needed only when zeros follow the last non-zero coefficient; if
                ' coefficient 63 is non-zero the block ends without it, since the decoder has then
                ' read all 64.
                If (Start_Pos <> 63) Then
                    Output_Bits(EOB, binWriter)
                End If
            End Sub

            ''' <summary>
            ''' Appends the low Code.length bits of Code.value, most significant first, to the
            ''' pending byte, and writes each byte once it is full. A full byte equal to FF is
            ''' followed by 00 so a decoder does not read it as the start of a marker. A zero-length
            ''' code writes nothing. Example: value 5 with length 3 appends the bits 1, 0, 1.
            ''' </summary>
            Private Sub Output_Bits(ByVal Code As BitString, ByVal binWriter As BinaryWriter)
                Dim Value As UInt16 = Code.value
                Dim BitLength As Int32 = Code.length - 1

                Do While (BitLength >= 0)
                    If (Value And BitMask(BitLength)) <> 0 Then
                        HuffByteNew = HuffByteNew Or BitMask(HuffBytePos)
                    End If
                    BitLength -= 1
                    HuffBytePos -= 1
                    If (HuffBytePos < 0) Then
                        If (HuffByteNew = &HFF) Then
                            binWriter.Write(CByte(&HFF))
                            binWriter.Write(CByte(0))
                        Else
                            binWriter.Write(CByte(HuffByteNew))
                        End If
                        HuffBytePos = 7
                        HuffByteNew = 0
                    End If
                Loop
            End Sub

            ''' <summary>
            ''' Quality must already be the percentage from QualityScaling, not the 1..100 value.
            ''' </summary>
            Private Sub Setup_Tables(ByVal Quality As Single)
                Compute_Tables(Quality)
                Fdct_Tables_Init()
            End Sub

            ''' <summary>
            ''' scaleVector returns a new array, so the shared base tables are not changed here.
            ''' </summary>
            Private Sub Compute_Tables(ByVal quality As Single)
                Y_Table = JPEGEncoder.scaleVector(CType(JPEGEncoder.Standard_Luminance_Quantization_Table.Clone, Byte()), quality)
                CbCr_Table = JPEGEncoder.scaleVector(CType(JPEGEncoder.Standard_Chromiance_Quantization_Table.Clone, Byte()), quality)
            End Sub

            ''' <summary>
            ''' Builds the multipliers in natural order: for row Y and column X the value is 1 / (q
            ''' * Ci(Y) * Ci(X) * 8), where q is read back from zigzag order through ZigZag(idx).
            ''' Multiplying a DCT output by it removes the row and column scale factors and the 8 of
            ''' the 2-D normalization, and divides by q in the same step.
            ''' </summary>
            Private Sub Fdct_Tables_Init()
                ' Ci(0) is 1 and Ci(k) for k = 1..7 is sqrt(2) * cos(k * pi / 16), which makes
                ' Ci(4) also 1.
                Static Ci() As Double = New Double() {1.0, 1.387039845, 1.306562965, 1.175875602, 1.0, 0.785694958, 0.5411961, 0.275899379}

                Dim idx As Integer = 0

                For Y As Integer = 0 To 7
                    For X As Integer = 0 To 7
                        FDCT_Y_Quantization_Table(idx) = CSng((1 / ((Y_Table(ZigZag(idx)) * Ci(Y) * Ci(X)) * 8)))
                        FDCT_CbCr_Quantization_Table(idx) = CSng((1 / ((CbCr_Table(ZigZag(idx)) * Ci(Y) * Ci(X)) * 8)))
                        idx += 1
                    Next X
                Next Y
            End Sub

            ''' <summary>
            ''' Fills Y_Data, Cb_Data and Cr_Data from the 8x8 pixel block whose top-left corner is
            ''' pt. X steps right by 4 bytes, so the buffer is read as 4 bytes per pixel, and Y
            ''' steps down by one Stride. Samples are stored row-major at X + Y * 8.
            ''' </summary>
            Private Sub SplitImage(ByVal pt As Point)
                Dim Data_Pos As Integer, pix_off As Integer, col_off As Integer = GetPixelOffset(pt), r As Byte, g As Byte, b As Byte

                For X As Integer = 0 To 7
                    pix_off = col_off

                    For Y As Integer = 0 To 7
                        GetPixel(pix_off, r, g, b)

                        Data_Pos = X + (Y << 3)
                        ' Y subtracts 128 to center the sample on 0 for the DCT. Cb and Cr need no
                        ' shift because the three factors of each sum to 0, so they already center
                        ' on 0. Right shift on Int32 is arithmetic, so negative sums round down.
                        Y_Data(Data_Pos) = CType((((Y_Red_Table(r) + Y_Green_Table(g) + Y_Blue_Table(b)) >> 16) - 128), SByte)
                        Cb_Data(Data_Pos) = CType(((Cb_Red_Table(r) + Cb_Green_Table(g) + Cb_Blue_Table(b)) >> 16), SByte)
                        Cr_Data(Data_Pos) = CType(((Cr_Red_Table(r) + Cr_Green_Table(g) + Cr_Blue_Table(b)) >> 16), SByte)

                        pix_off += Stride
                    Next Y

                    col_off += 4
                Next X

            End Sub

            ''' <summary>
            ''' Releases the block buffers and tables once, guarded by _Disposed, then lets the base
            ''' class dispose the rest.
            ''' </summary>
            Protected Overrides Sub Dispose(ByVal disposing As Boolean)
                If Not _Disposed Then
                    Y_Data = Nothing
                    Cb_Data = Nothing
                    Cr_Data = Nothing

                    Y_Table = Nothing
                    CbCr_Table = Nothing
                    FDCT_Y_Quantization_Table = Nothing
                    FDCT_CbCr_Quantization_Table = Nothing
                End If

                MyBase.Dispose(disposing)
            End Sub

        End Class

#End Region

        ''' <summary>
        ''' Writes the header segments straight to a BinaryWriter. Each segment is FF, the marker
        ''' code, a two-byte big-endian length that counts itself but not the marker, and then the
        ''' payload.
        ''' </summary>
        Private Class HeaderWriter

#Region " Write JPEG header "

            ''' <summary>
            ''' Segments are written in the order SOI, APP0 (left out for thumbnails), DQT, SOF0,
            ''' DHT, SOS, after which Encode appends the scan data directly. The quantization tables
            ''' of jpg must already be set.
            ''' </summary>
            Public Shared Sub WriteJpegHeader(ByVal binWriter As BinaryWriter, ByVal jpg As JPEGCodingData, Optional ByVal IsThumbnail As Boolean = False)
                binWriter.Write(CByte(&HFF))
                binWriter.Write(CByte(JPEG_Marker.SOI))

                If Not IsThumbnail Then
                    Dim app0info As New APP0infotype()
                    app0info.write_APP0info(binWriter)
                End If

                Dim dhtinfo As New DHTinfotype()
                Dim dqtinfo As New DQTinfotype()
                Dim sof0info As New SOF0infotype()
                Dim sosinfo As New SOSinfotype()

                dqtinfo.write_DQT(binWriter, jpg)

                With jpg
                    sof0info.write_S0FInfo(binWriter, .Size.Width, .Size.Height)
                End With

                dhtinfo.write_DHT(binWriter)
                sosinfo.write_S0S(binWriter)
            End Sub

            ''' <summary>
            ''' Writes two bytes, high byte first; for example 418 is written as 01 A2.
            ''' </summary>
            Public Shared Sub WriteUShort(ByVal binWriter As BinaryWriter, ByVal Data As Int32)
                binWriter.Write(CByte(Data >> 8))
                binWriter.Write(CByte(Data And &HFF))
            End Sub

#Region " Helper Classes "

            'APP0infotype APP0Markers For Jpeg/Jfif
            Public Class APP0infotype

                Private length As UInt16
                Private versionhi As Byte
                Private versionlo As Byte
                Private xyunits As Byte
                Private xdensity As UInt16
                Private ydensity As UInt16
                Private thumbnwidth As Byte
                Private thumbnheight As Byte

                Public Sub New()
                    ' 16 = 2 length bytes + 5 identifier bytes (four letters and a zero) + 2
                    ' version + 1 units + 2 + 2 density + 1 + 1 thumbnail size.
                    length = 16                         'Length of APP0 field
                    versionhi = 1                       'The most significant part of the JFIF version
                    versionlo = 1                       'The least significant part of the JFIF version
                    xyunits = 0                         'Units for the densities
                    xdensity = 1                        'Horizontal pixel density
                    ydensity = 1                        'Vertical pixel density
                    thumbnwidth = 0                     'Width of the embedded thumbnail (0 if no thumbnail)
                    thumbnheight = 0                    'Height of the embedded thumbnail (0 if no thumbnail)
                End Sub

                Public Sub write_APP0info(ByVal binWriter As BinaryWriter)
                    binWriter.Write(CByte(&HFF))
                    binWriter.Write(CByte(JPEG_Marker.APP0))
                    WriteUShort(binWriter, length)
                    ' The four characters come out as one byte each when the writer uses an
                    ' ASCII-compatible encoding such as its default UTF-8; the zero byte after
                    ' them ends the identifier.
                    binWriter.Write((ChrW(&H4A) + ChrW(&H46) + ChrW(&H49) + ChrW(&H46)).ToCharArray) 'J F I F
                    binWriter.Write(CByte(0))
                    binWriter.Write(versionhi)
                    binWriter.Write(versionlo)
                    binWriter.Write(xyunits)
                    WriteUShort(binWriter, xdensity)
                    WriteUShort(binWriter, ydensity)
                    binWriter.Write(thumbnheight)
                    binWriter.Write(thumbnwidth)
                End Sub
            End Class

            'SOF0infotype SOF0 Markers For Jpeg/Jfif
            Public Class SOF0infotype

                Private length As UInt16
                Private precision As Byte
                Private nrofcomponents As Byte
                Private IdY As Byte
                Private HVY As Byte
                Private QTY As Byte
                Private IdCb As Byte
                Private HVCb As Byte
                Private QTCb As Byte
                Private IdCr As Byte
                Private HVCr As Byte
                Private QTCr As Byte

                Public Sub New()
                    ' 17 = 2 length + 1 precision + 2 height + 2 width + 1 count + 3 bytes for
                    ' each of the 3 components.
                    length = 17

                    precision = 8
                    nrofcomponents = 3

                    IdY = 1
                    HVY = &H11          'The Cb and Cr components are not subsampled.
                    QTY = 0

                    IdCb = 2
                    HVCb = &H11
                    ' Cb and Cr both use quantization table 1 and Y uses table 0, matching the two
                    ' tables sent in DQT.
                    QTCb = 1

                    IdCr = 3
                    HVCr = &H11
                    QTCr = 1
                End Sub

                Public Sub write_S0FInfo(ByVal binWriter As BinaryWriter, ByVal Width As Integer, ByVal Height As Integer)
                    binWriter.Write(CByte(&HFF))
                    binWriter.Write(CByte(JPEG_Marker.SOF0))                'Writing of the FFC0 marker.
                    WriteUShort(binWriter, length)
                    binWriter.Write(precision)
                    ' Height comes before width in the SOF layout.
                    WriteUShort(binWriter, Height)
                    WriteUShort(binWriter, Width)
                    binWriter.Write(nrofcomponents)             'Writing of Y Cb and Cr component information
                    binWriter.Write(IdY)
                    binWriter.Write(HVY)
                    binWriter.Write(QTY)
                    binWriter.Write(IdCb)
                    binWriter.Write(HVCb)
                    binWriter.Write(QTCb)
                    binWriter.Write(IdCr)
                    binWriter.Write(HVCr)
                    binWriter.Write(QTCr)
                End Sub
            End Class

            'DQTinfotype DQT Markers For Jpeg/Jfif
            Public Class DQTinfotype

                Private length As UInt16
                Private QTYinfo As Byte
                Private QTCbinfo As Byte

                Public Sub New()
                    ' 132 = 2 length + 2 tables of 1 id byte and 64 entries; an id byte with 0 in
                    ' its high nibble declares 8-bit entries.
                    length = 132
                    QTYinfo = 0
                    QTCbinfo = 1
                End Sub

                'Writing Of The Quantization Tables (DQT markers)
                Public Sub write_DQT(ByVal binWriter As BinaryWriter, ByVal jpg As JPEGCodingData)
                    binWriter.Write(CByte(&HFF))
                    binWriter.Write(CByte(JPEG_Marker.DQT))                    'Writing of the FFDB marker
                    WriteUShort(binWriter, length)
                    binWriter.Write(QTYinfo)                        'Writing The Luminance Table.
                    ' All 64 entries go out in the zigzag order that scaleVector stored.
                    binWriter.Write(jpg.Y_Table)
                    binWriter.Write(QTCbinfo)                       'Writing The Chrominance Table.
                    binWriter.Write(jpg.CbCr_Table)
                End Sub
            End Class

            'DHTinfotype DHT Markers For Jpeg/Jfif
            Public Class DHTinfotype

                Private length As UInt16
                Private HTYDCinfo As Byte
                Private YDC_nrcodes() As Byte
                Private YDC_values() As Byte
                Private HTYACinfo As Byte
                Private YAC_nrcodes() As Byte
                Private YAC_values() As Byte
                Private HTCbDCinfo As Byte
                Private CbDC_nrcodes() As Byte
                Private CbDC_values() As Byte
                Private HTCbACinfo As Byte
                Private CbAC_nrcodes() As Byte
                Private CbAC_values() As Byte

                Public Sub New()
                    ' 418 = 2 length + 4 class/id bytes + 4 * 16 code counts + 12 + 162 + 12 + 162
                    ' symbols.
                    length = 418
                    HTYDCinfo = 0
                    YDC_nrcodes = Standard_DC_Luminance_NRCodes
                    YDC_values = Standard_DC_Luminance_Values

                    ' The high nibble is the class (0 DC, 1 AC) and the low nibble the table id:
                    ' &H10 is AC table 0, 1 is DC table 1 and &H11 is AC table 1.
                    HTYACinfo = &H10
                    YAC_nrcodes = Standard_AC_Luminance_NRCodes
                    YAC_values = Standard_AC_Luminance_Values

                    HTCbDCinfo = 1
                    CbDC_nrcodes = Standard_DC_Chromiance_NRCodes
                    CbDC_values = Standard_DC_Chromiance_Values

                    HTCbACinfo = &H11
                    CbAC_nrcodes = Standard_AC_Chromiance_NRCodes
                    CbAC_values = Standard_AC_Chromiance_Values
                End Sub

                Public Sub write_DHT(ByVal binWriter As BinaryWriter)
                    binWriter.Write(CByte(&HFF))
                    binWriter.Write(CByte(JPEG_Marker.DHT))                'Writing of the FFC4 marker
                    WriteUShort(binWriter, length)

                    binWriter.Write(HTYDCinfo)                  'Writing the DC luminance huffman table information.
                    ' Offset 1 and length 16 skip the unused index 0, leaving the counts for code
                    ' lengths 1..16.
                    binWriter.Write(YDC_nrcodes, 1, YDC_nrcodes.Length - 1)
                    binWriter.Write(YDC_values)

                    binWriter.Write(HTYACinfo)                  'Writing the AC luminance huffman table information.
                    binWriter.Write(YAC_nrcodes, 1, YAC_nrcodes.Length - 1)
                    binWriter.Write(YAC_values)

                    binWriter.Write(HTCbDCinfo)                 'Writing the DC chrominance huffman table information.
                    binWriter.Write(CbDC_nrcodes, 1, CbDC_nrcodes.Length - 1)
                    binWriter.Write(CbDC_values)

                    binWriter.Write(HTCbACinfo)                 'Writing the AC chrominance huffman table information.
                    binWriter.Write(CbAC_nrcodes, 1, CbAC_nrcodes.Length - 1)
                    binWriter.Write(CbAC_values)
                End Sub
            End Class

            Public Class SOSinfotype

                Private length As UInt16
                Private nrofcomponents As Byte
                Private IdY As Byte
                Private HTY As Byte
                Private IdCb As Byte
                Private HTCb As Byte
                Private IdCr As Byte
                Private HTCr As Byte
                Private Ss As Byte
                Private Se As Byte
                Private Bf As Byte

                Public Sub New()
                    ' 12 = 2 length + 1 count + 2 bytes per component + Ss, Se and the
                    ' approximation byte.
                    length = 12
                    nrofcomponents = 3
                    IdY = 1
                    ' Each selector byte holds the DC table in the high nibble and the AC table in
                    ' the low nibble: 0 for Y means tables 0 and 0, and &H11 for Cb and Cr means
                    ' tables 1 and 1.
                    HTY = 0

                    IdCb = 2
                    HTCb = &H11

                    IdCr = 3
                    HTCr = &H11

                    ' Ss 0 to Se 63 with Bf 0 covers the whole spectrum in a single scan, as
                    ' baseline sequential coding requires.
                    Ss = 0
                    Se = 63
                    Bf = 0
                End Sub

                Public Sub write_S0S(ByVal binWriter As BinaryWriter)
                    binWriter.Write(CByte(&HFF))
                    binWriter.Write(CByte(JPEG_Marker.SOS))                'Writing of the FFDA marker for scan head with ColorSpaceInfo
                    WriteUShort(binWriter, length)              'Length of scanhead with colorspaceinfo
                    binWriter.Write(nrofcomponents)             'Nr of Components =3, Y, Cb & Cr

                    'Y information
                    binWriter.Write(IdY)
                    binWriter.Write(HTY)

                    'Cb information
                    binWriter.Write(IdCb)
                    binWriter.Write(HTCb)

                    'Cr information
                    binWriter.Write(IdCr)
                    binWriter.Write(HTCr)

                    binWriter.Write(Ss)
                    binWriter.Write(Se)
                    binWriter.Write(Bf)
                End Sub
            End Class

#End Region

#End Region

        End Class

        ''' <summary>
        ''' Builds the same header segments as JPEGMarker objects. Each payload is the matching
        ''' HeaderWriter length minus the 2 length bytes, with the same layout after that field.
        ''' </summary>
        Private Class MarkerWriter

#Region " Write JPEG Marker "

            Public Shared Function App0Marker() As JPEGMarker
                Dim ms = New Binary(Nothing, "BigEndian", ChrW(&H4A) + ChrW(&H46) + ChrW(&H49) + ChrW(&H46), BinaryCharSet.Default, -1)

                ' 14 bytes: identifier at 0..4, version at 5 and 6, units at 7, densities at
                ' 8..11, thumbnail size at 12 and 13.
                ms.Resize(14)

                Dim jm = New JPEGMarker(JPEG_Marker.APP0, ms)

                With ms
                    .setString(0, (ChrW(&H4A) + ChrW(&H46) + ChrW(&H49) + ChrW(&H46)).ToCharArray, -1)   'J F I F
                    .setByte(5, 1)      'The most significant part of the JFIF version
                    .setByte(6, 2)      'The least significant part of the JFIF version
                    .setByte(7, 0)      'Units for the densities
                    .setUShort(8, 1)    'Horizontal pixel density
                    .setUShort(10, 1)   'Vertical pixel density
                End With

                Return jm
            End Function

            Public Shared Function SOF0Marker(ByVal Width As Integer, ByVal Height As Integer) As JPEGMarker
                Dim ms = New Binary(Nothing, "BigEndian", "", BinaryCharSet.Default, -1)

                ' 15 bytes: precision, height, width, component count and three 3-byte component
                ' entries.
                ms.Resize(15)

                Dim jm = New JPEGMarker(JPEG_Marker.SOF0, ms)

                With ms
                    .setByte(0, 8)      'Precision
                    .setUShort(1, Height)
                    .setUShort(3, Width)

                    .setByte(5, 3)  'Number of components

                    ' Component Y
                    .setByte(6, 1)          ' Component id
                    .setByte(7, &H11)       ' h and v sampling factors
                    .setByte(8, 0)          ' Quantization table number

                    ' Component Cb
                    .setByte(9, 2)          ' Component id
                    .setByte(10, &H11)      ' h and v sampling factors
                    .setByte(11, 1)         ' Quantization table number


                    ' Component Cr
                    .setByte(12, 3)         ' Component id
                    .setByte(13, &H11)      ' h and v sampling factors
                    .setByte(14, 1)         ' Quantization table number
                End With

                Return jm
            End Function

            Public Shared Function DQTMarker(ByVal Data As JPEGCodingData) As JPEGMarker
                'Writing Of The Quantization Tables (DQT markers)
                Dim ms = New Binary(Nothing, "", "", BinaryCharSet.Default, -1)

                ms.Resize(130)  ' 1 + 64 + 1 + 64

                Dim jm = New JPEGMarker(JPEG_Marker.DQT, ms)

                With ms
                    ' indx starts at 1: offset 0, the luminance table's id byte, is not written
                    ' here, and in the stream header that position holds 0.
                    Dim indx As Int32 = 1

                    'Writing Luminance Table
                    .setByteArray(indx, Data.Y_Table, -1) ' Luminance Table
                    indx += Data.Y_Table.Length

                    'Writing Chrominance Pointer and Table
                    .setByte(indx, 1)   'information (uchar)
                    indx += 1
                    .setByteArray(indx, Data.CbCr_Table, -1) ' Chrominance Table
                End With

                Return jm
            End Function

            Public Shared Function DHTMarker() As JPEGMarker
                Dim ms = New Binary(Nothing, "", "", BinaryCharSet.Default, -1)

                ' 416 bytes laid out as in DHTinfotype without the length field; offset 0, the DC
                ' luminance class/id byte, is not set here, and in the stream header it is 0.
                ms.Resize(416)

                Dim jm = New JPEGMarker(JPEG_Marker.DHT, ms) '  DHT = C4 = 196

                With ms
                    Dim indx As Int32 = 1, Len As Int32

                    'Writing Luminance DC
                    Len = Standard_DC_Luminance_NRCodes.Length - 1
                    .setByteArray(indx, Standard_DC_Luminance_NRCodes, 1, Len) ' DC Luminance NR Codes
                    indx += Len

                    .setByteArray(indx, Standard_DC_Luminance_Values, -1) ' DC Luminance Values
                    indx += Standard_DC_Luminance_Values.Length

                    'Writing Luminance AC
                    .setByte(indx, &H10)    'information (uchar) = 16
                    indx += 1

                    Len = Standard_AC_Luminance_NRCodes.Length - 1
                    .setByteArray(indx, Standard_AC_Luminance_NRCodes, 1, Len)  ' AC Luminance NR Codes
                    indx += Len

                    .setByteArray(indx, Standard_AC_Luminance_Values, -1) ' AC Luminance Values
                    indx += Standard_AC_Luminance_Values.Length

                    'Writing Chrominance DC
                    .setByte(indx, 1)   'information (uchar) = 1
                    indx += 1

                    Len = Standard_DC_Chromiance_NRCodes.Length - 1
                    .setByteArray(indx, Standard_DC_Chromiance_NRCodes, 1, Len) ' DC Chromiance NR Codes
                    indx += Len

                    .setByteArray(indx, Standard_DC_Chromiance_Values, -1) ' DC Chromiance Values
                    indx += Standard_DC_Chromiance_Values.Length

                    'Writing Chrominance AC
                    .setByte(indx, &H11)   'information (uchar) = 17
                    indx += 1

                    Len = Standard_AC_Chromiance_NRCodes.Length - 1
                    .setByteArray(indx, Standard_AC_Chromiance_NRCodes, 1, Len) ' AC Chromiance NR Codes
                    indx += Len

                    .setByteArray(indx, Standard_AC_Chromiance_Values, -1) ' AC Chromiance Values
                End With

                Return jm
            End Function

            Public Shared Function SOSMarker() As JPEGMarker
                Dim ms = New Binary(Nothing, "", "", BinaryCharSet.Default, -1)

                ' 10 bytes: count, three 2-byte component entries, then Ss, Se and the
                ' approximation byte at 7, 8 and 9. Offsets 2, 7 and 9 are not set here; in the
                ' stream header they hold 0 (Y's table selectors, Ss and the approximation byte).
                ms.Resize(5 * 2)

                Dim jm = New JPEGMarker(JPEG_Marker.SOS, ms)  ' SOS = DA = 218

                With ms
                    .setByte(0, 3)      'Nr of Components =3, Y, Cb & Cr

                    'Y information
                    .setByte(1, 1)

                    'Cb information
                    .setByte(3, 2)
                    .setByte(4, &H11)

                    'Cr information
                    .setByte(5, 3)
                    .setByte(6, &H11)

                    .setByte(8, 63)     'Se
                End With

                Return jm
            End Function

            ''' <summary>
            ''' SOI and EOI are added only when missing. DQT, every SOF type from SOF0 to
            ''' SOF15, DHT and SOS are deleted and replaced, so the file is described as baseline
            ''' with this encoder's tables whatever it held before.
            ''' </summary>
            Public Shared Sub WriteJpegMarker(ByVal jpegFile As JPEG, ByVal jpg As JPEGCodingData, Optional ByVal IsThumbnail As Boolean = False)

                ' SOI and EOI are added as JPEGMarker objects with only the marker code set and no
                ' payload.
                If Not jpegFile.MarkerExists(JPEG_Marker.SOI) Then
                    Dim jm = New JPEGMarker
                    jm.Marker = JPEG_Marker.SOI
                    jpegFile.MarkerAdd(jm)
                End If

                If IsThumbnail Then
                    ' A thumbnail drops APP0 entirely; otherwise an existing APP0 is kept as it
                    ' is.
                    jpegFile.MarkerDelete(JPEG_Marker.APP0, JPEG_Marker.None, -1)
                Else
                    'Checks APP0 Marker For Exists And Add
                    If Not jpegFile.MarkerExists(JPEG_Marker.APP0) Then
                        jpegFile.MarkerAdd(App0Marker)
                    End If
                End If

                'Replaces The Quantization Tables
                jpegFile.MarkerDelete(JPEG_Marker.DQT, JPEG_Marker.None, -1)

                jpegFile.MarkerAdd(DQTMarker(jpg))

                'Replaces The Start Of Frame With Image Width And Height
                jpegFile.MarkerDelete(JPEG_Marker.SOF0, JPEG_Marker.SOF15, -1)

                With jpg
                    jpegFile.MarkerAdd(SOF0Marker(.Size.Width, .Size.Height))
                End With

                'Replaces The Huffman Tables
                jpegFile.MarkerDelete(JPEG_Marker.DHT, JPEG_Marker.None, -1)

                jpegFile.MarkerAdd(DHTMarker)

                'Replaces The Start Of Scan
                jpegFile.MarkerDelete(JPEG_Marker.SOS, JPEG_Marker.None, -1)

                jpegFile.MarkerAdd(SOSMarker)

                'Add The EOI Marker If There Is None Already.
                If Not jpegFile.MarkerExists(JPEG_Marker.EOI) Then
                    Dim jm = New JPEGMarker
                    jm.Marker = JPEG_Marker.EOI
                    jpegFile.MarkerAdd(jm)
                End If

            End Sub

#End Region

        End Class

    End Class

End Namespace
