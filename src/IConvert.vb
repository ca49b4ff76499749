''' <summary>
''' Implements Convert in little-endian order, with the least significant byte at the lowest offset.
''' Scalar getters assemble values with shifts. Scalar setters write bytes one by one and report
''' whether they fit. Array methods copy raw memory with Buffer.BlockCopy. MConvert implements the
''' same members in big-endian order.
''' </summary>
Public Class IConvert
    Implements Convert
    ''' <summary>
    ''' Returns Byter-Order
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property ByteOrder() As String Implements Convert.ByteOrder
        Get
            Return "Kň"
        End Get
    End Property

    Public Function getUShort(ByVal Source() As Byte, ByVal Offset As Integer) As UShort Implements Convert.getUShort
        ' The low byte comes first, so bytes 34 12 at Offset give &H1234.
        Return (Source(Offset) Or (CUShort(Source(Offset + 1)) << 8))
    End Function

    Public Function getShort(ByVal Source() As Byte, ByVal Offset As Integer) As Short Implements Convert.getShort
        ' Shifting within Short keeps the sign bit, so bytes FE FF give -2 rather than 65534.
        Return (Source(Offset) Or ((CShort(Source(Offset + 1)) << 8)))
    End Function

    Public Function getUInteger(ByVal Source() As Byte, ByVal Offset As Integer) As UInteger Implements Convert.getUInteger
        Return (Source(Offset) Or _
        (CUInt(Source(Offset + 1)) << 8) Or _
        (CUInt(Source(Offset + 2)) << 16) Or _
        (CUInt(Source(Offset + 3)) << 24))
    End Function

    Public Function getInteger(ByVal Source() As Byte, ByVal Offset As Integer) As Integer Implements Convert.getInteger
        ' Bytes FF FF FF FF give -1, because the top byte shifted by 24 fills the sign bit.
        Return Source(Offset) Or _
        (CInt(Source(Offset + 1)) << 8) Or _
        (CInt(Source(Offset + 2)) << 16) Or _
        (CInt(Source(Offset + 3)) << 24)
    End Function

    Public Function setUShort(ByVal Source() As Byte, ByVal Offset As Integer, ByVal Value As UShort) As Boolean Implements Convert.setUShort
        ' The loop serves only as a bounds check. Its body runs once when both bytes fit inside
        ' Source and returns True. If Offset+1 is past the end, the loop is skipped and the
        ' function returns False without writing.
        For i As Integer = Offset + 1 To Source.Length - 1
            Source(Offset) = CByte(Value And &HFF)
            Source(Offset + 1) = CByte((Value >> 8) And &HFF)
            Return 1
        Next
    End Function

    Public Function setShort(ByVal Source() As Byte, ByVal Offset As Integer, ByVal Value As Short) As Boolean Implements Convert.setShort
        For i As Integer = Offset + 1 To Source.Length - 1
            ' Sign plus one selects the case: 0 for negative, 1 for zero, 2 for positive.
            Select Case Math.Sign(Value) + 1
                Case 0
                    ' Negative values are written as two's complement by inverting the bits of
                    ' |Value+1|, and adding one first keeps Abs from overflowing at
                    ' Short.MinValue. For -2, |-1| is 1, which gives FE FF, and getShort reads
                    ' that back as -2.
                    Value = Math.Abs(CShort(Value + 1))
                    Source(Offset) = CByte((Value And &HFF) Xor &HFF)
                    Source(Offset + 1) = CByte((Value >> 8) Xor &HFF)
                Case 1
                    Source(Offset) = &H0
                    Source(Offset + 1) = &H0
                Case 2
                    Source(Offset) = CByte(Value And &HFF)
                    Source(Offset + 1) = CByte((Value >> 8) And &HFF)
            End Select

            Return 1
        Next
    End Function

    Public Function setUInteger(ByVal Source() As Byte, ByVal Offset As Integer, ByVal Value As UInteger) As Boolean Implements Convert.setUInteger
        ' Same bounds check for four bytes: the body runs only when Offset+3 is within Source.
        For i As Integer = Offset + 3 To Source.Length - 1
            Source(Offset) = CByte(Value And &HFFUI)
            Source(Offset + 1) = CByte((Value >> 8) And &HFFUI)
            Source(Offset + 2) = CByte((Value >> 16) And &HFFUI)
            Source(Offset + 3) = CByte((Value >> 24) And &HFFUI)
            Return 1
        Next
    End Function

    Public Function setInteger(ByVal Source() As Byte, ByVal Offset As Integer, ByVal Value As Integer) As Boolean Implements Convert.setInteger
        For i As Integer = Offset + 3 To Source.Length - 1
            Select Case Math.Sign(Value) + 1
                Case 0
                    ' Uses the same inversion as setShort. For -1 the value becomes |0|, so all
                    ' four bytes are FF. Integer.MinValue becomes 2147483647 and yields 00 00 00
                    ' 80.
                    Value = Math.Abs(Value + 1)
                    Source(Offset) = CByte((Value And &HFF) Xor &HFF)
                    Source(Offset + 1) = CByte(((Value >> 8) And &HFF) Xor &HFF)
                    Source(Offset + 2) = CByte(((Value >> 16) And &HFF) Xor &HFF)
                    Source(Offset + 3) = CByte(((Value >> 24) And &HFF) Xor &HFF)
                Case 1
                    For z As Integer = 0 To 3
                        Source(Offset + z) = &H0
                    Next
                Case 2
                    Source(Offset) = CByte(Value And &HFF)
                    Source(Offset + 1) = CByte((Value >> 8) And &HFF)
                    Source(Offset + 2) = CByte((Value >> 16) And &HFF)
                    Source(Offset + 3) = CByte((Value >> 24) And &HFF)
            End Select

            Return 1
        Next
    End Function

    Public Function getIntegerArray(ByVal Source() As Byte, ByVal Offset As Integer, ByVal Length As Integer) As Integer() Implements Convert.getIntegerArray
        Dim dest() As Integer

        ' Length counts elements, so Length*4 bytes are copied. BlockCopy copies raw memory, so
        ' values are decoded in the machine's native byte order. A Length of 0 gives an empty
        ' array.
        ReDim dest(Length - 1)
        Buffer.BlockCopy(Source, Offset, dest, 0, Length * 4)

        Return dest
    End Function

    Public Function getUIntegerArray(ByVal Source() As Byte, ByVal Offset As Integer, ByVal Length As Integer) As UInteger() Implements Convert.getUIntegerArray
        Dim dest() As UInteger

        ReDim dest(Length - 1)
        Buffer.BlockCopy(Source, Offset, dest, 0, Length * 4)

        Return dest
    End Function

    Public Function getShortArray(ByVal Source() As Byte, ByVal Offset As Integer, ByVal Length As Integer) As Short() Implements Convert.getShortArray
        Dim dest() As Short

        ReDim dest(Length - 1)
        ' The Short and UShort variants copy two bytes per element.
        Buffer.BlockCopy(Source, Offset, dest, 0, Length * 2)

        Return dest
    End Function

    Public Function getUShortArray(ByVal Source() As Byte, ByVal Offset As Integer, ByVal Length As Integer) As UShort() Implements Convert.getUShortArray
        Dim dest() As UShort

        ReDim dest(Length - 1)
        Buffer.BlockCopy(Source, Offset, dest, 0, Length * 2)

        Return dest
    End Function

    Public Function setIntegerArray(ByVal Source() As Byte, ByVal Offset As Integer, ByVal Values() As Integer, Optional ByVal Length As Integer = -1) As Boolean Implements Convert.setIntegerArray
        ' A Length of -1 means all of Values. Unlike the scalar setters there is no bounds check
        ' here, so an overrun raises BlockCopy's ArgumentException instead of returning False.
        If Length = -1 Then Length = Values.Length

        Buffer.BlockCopy(Values, 0, Source, Offset, Length * 4)

        Return 1
    End Function

    Public Function setUIntegerArray(ByVal Source() As Byte, ByVal Offset As Integer, ByVal Values() As UInteger, Optional ByVal Length As Integer = -1) As Boolean Implements Convert.setUIntegerArray
        If Length = -1 Then Length = Values.Length

        Buffer.BlockCopy(Values, 0, Source, Offset, Length * 4)

        Return 1
    End Function

    Public Function setShortArray(ByVal Source() As Byte, ByVal Offset As Integer, ByVal Values() As Short, Optional ByVal Length As Integer = -1) As Boolean Implements Convert.setShortArray
        If Length = -1 Then Length = Values.Length

        Buffer.BlockCopy(Values, 0, Source, Offset, Length * 2)

        Return 1
    End Function

    Public Function setUShortArray(ByVal Source() As Byte, ByVal Offset As Integer, ByVal Values() As UShort, Optional ByVal Length As Integer = -1) As Boolean Implements Convert.setUShortArray
        If Length = -1 Then Length = Values.Length

        Buffer.BlockCopy(Values, 0, Source, Offset, Length * 2)

        Return 1
    End Function

End Class
