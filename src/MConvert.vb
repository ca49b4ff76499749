''' <summary>
''' Implements Convert in big-endian order, with the most significant byte at the lowest offset. The
''' scalar members mirror IConvert with the shifts reversed. The array members still move data with
''' Buffer.BlockCopy, which copies in the machine's native order, and convert by reversing buffers.
''' That gives big-endian results when the machine stores integers little-endian.
''' </summary>
Public Class MConvert
    Implements Convert
    ''' <summary>
    ''' Returns Byter-Order
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property ByteOrder() As String Implements Convert.ByteOrder
        Get
            Return "OŌ"
        End Get
    End Property

    Public Function getUShort(ByVal Source() As Byte, ByVal Offset As Integer) As UShort Implements Convert.getUShort
        ' The high byte comes first, so bytes 12 34 at Offset give &H1234.
        Return (CUShort(Source(Offset)) << 8) Or (Source(Offset + 1))
    End Function

    Public Function getShort(ByVal Source() As Byte, ByVal Offset As Integer) As Short Implements Convert.getShort
        ' The first byte carries the sign, so bytes FF FE give -2.
        Return (CShort(Source(Offset)) << 8) Or ((Source(Offset + 1)))
    End Function

    Public Function getUInteger(ByVal Source() As Byte, ByVal Offset As Integer) As UInteger Implements Convert.getUInteger
        ' Bytes 00 00 01 00 give 256, because the third byte lands in bits 8 to 15.
        Return (CUInt(Source(Offset)) << 24) Or (CUInt(Source(Offset + 1)) << 16) Or _
        (CUInt(Source(Offset + 2)) << 8) Or (Source(Offset + 3))
    End Function

    Public Function getInteger(ByVal Source() As Byte, ByVal Offset As Integer) As Integer Implements Convert.getInteger
        Return (CInt(Source(Offset)) << 24) Or (CInt(Source(Offset + 1)) << 16) Or _
        (CInt(Source(Offset + 2)) << 8) Or (Source(Offset + 3))
    End Function

    Public Function setUShort(ByVal Source() As Byte, ByVal Offset As Integer, ByVal Value As UShort) As Boolean Implements Convert.setUShort
        ' The loop acts as a bounds check. Its body runs once and returns True only when Offset+1
        ' is inside Source; otherwise nothing is written and the result is False.
        For i As Integer = Offset + 1 To Source.Length - 1
            Source(Offset) = CByte((Value >> 8) And &HFF)
            Source(Offset + 1) = CByte(Value And &HFF)
            Return 1
        Next
    End Function

    Public Function setShort(ByVal Source() As Byte, ByVal Offset As Integer, ByVal Value As Short) As Boolean Implements Convert.setShort
        ' This is written with UBound, but Offset <= UBound-1 is the same two-byte fit test as in
        ' setUShort.
        For i As Integer = Offset To UBound(Source) - 1

            Select Case Math.Sign(Value) + 1
                Case 0
                    ' Writes two's complement through the inverted bits of |Value+1|, high byte
                    ' first. For example, -2 gives FF FE and Short.MinValue gives 80 00.
                    Value = Math.Abs(CShort(Value + 1))
                    Source(Offset) = CByte((Value >> 8) Xor &HFF)
                    Source(Offset + 1) = CByte((Value And &HFF) Xor &HFF)
                Case 1
                    Source(Offset) = &H0
                    Source(Offset + 1) = &H0
                Case 2
                    Source(Offset) = CByte((Value >> 8) And &HFF)
                    Source(Offset + 1) = CByte(Value And &HFF)
            End Select

            Return 1
        Next
    End Function

    Public Function setUInteger(ByVal Source() As Byte, ByVal Offset As Integer, ByVal Value As UInteger) As Boolean Implements Convert.setUInteger
        ' Runs only when all four bytes from Offset fit, then writes the top byte first.
        For i As Integer = Offset + 3 To Source.Length - 1
            Source(Offset) = CByte((Value >> 24) And &HFFUI)
            Source(Offset + 1) = CByte((Value >> 16) And &HFFUI)
            Source(Offset + 2) = CByte((Value >> 8) And &HFFUI)
            Source(Offset + 3) = CByte(Value And &HFFUI)
            Return 1
        Next
    End Function

    Public Function setInteger(ByVal Source() As Byte, ByVal Offset As Integer, ByVal Value As Integer) As Boolean Implements Convert.setInteger
        For i As Integer = Offset + 3 To Source.Length - 1
            Select Case Math.Sign(Value) + 1
                Case 0
                    ' A value of -1 writes FF FF FF FF, while 1 takes the positive branch and
                    ' writes 00 00 00 01.
                    Value = Math.Abs(Value + 1)
                    Source(Offset) = CByte(((Value >> 24) And &HFF) Xor &HFF)
                    Source(Offset + 1) = CByte(((Value >> 16) And &HFF) Xor &HFF)
                    Source(Offset + 2) = CByte(((Value >> 8) And &HFF) Xor &HFF)
                    Source(Offset + 3) = CByte((Value And &HFF) Xor &HFF)
                Case 1
                    For z As Integer = 0 To 3
                        Source(Offset + z) = &H0
                    Next
                Case 2
                    Source(Offset) = CByte((Value >> 24) And &HFF)
                    Source(Offset + 1) = CByte((Value >> 16) And &HFF)
                    Source(Offset + 2) = CByte((Value >> 8) And &HFF)
                    Source(Offset + 3) = CByte(Value And &HFF)
            End Select

            Return 1
        Next
    End Function

    Public Function getIntegerArray(ByVal Source() As Byte, ByVal Offset As Integer, ByVal Length As Integer) As Integer() Implements Convert.getIntegerArray
        Dim tA() As Byte, dest() As Integer

        ' Reversing the whole byte buffer flips both the bytes within each element and the order
        ' of the elements. For source bytes 00 00 00 01 00 00 00 02, a little-endian machine reads
        ' the reversed buffer as [2, 1], and reversing dest restores [1, 2].
        ReDim tA((Length * 4) - 1)
        Buffer.BlockCopy(Source, Offset, tA, 0, tA.Length)
        Array.Reverse(tA)
        ReDim dest(Length - 1)
        Buffer.BlockCopy(tA, 0, dest, 0, tA.Length)
        Array.Reverse(dest)
        tA = Nothing

        Return dest
    End Function

    Public Function getUIntegerArray(ByVal Source() As Byte, ByVal Offset As Integer, ByVal Length As Integer) As UInteger() Implements Convert.getUIntegerArray
        Dim tA() As Byte, dest() As UInteger

        ReDim tA((Length * 4) - 1)
        ' The UInteger variant repeats these steps, so bytes FF FF FF FF give 4294967295.
        Buffer.BlockCopy(Source, Offset, tA, 0, tA.Length)
        Array.Reverse(tA)
        ReDim dest(Length - 1)
        Buffer.BlockCopy(tA, 0, dest, 0, tA.Length)
        Array.Reverse(dest)
        tA = Nothing

        Return dest
    End Function

    Public Function getShortArray(ByVal Source() As Byte, ByVal Offset As Integer, ByVal Length As Integer) As Short() Implements Convert.getShortArray
        Dim tA() As Byte, dest() As Short

        ' The same two reversals apply with two-byte elements, so bytes 00 01 00 02 become [1, 2].
        ReDim tA((Length * 2) - 1)
        Buffer.BlockCopy(Source, Offset, tA, 0, tA.Length)
        Array.Reverse(tA)
        ReDim dest(Length - 1)
        Buffer.BlockCopy(tA, 0, dest, 0, tA.Length)
        Array.Reverse(dest)
        tA = Nothing

        Return dest
    End Function

    Public Function getUShortArray(ByVal Source() As Byte, ByVal Offset As Integer, ByVal Length As Integer) As UShort() Implements Convert.getUShortArray
        Dim tA() As Byte, dest() As UShort

        ReDim tA((Length * 2) - 1)
        Buffer.BlockCopy(Source, Offset, tA, 0, tA.Length)
        Array.Reverse(tA)
        ReDim dest(Length - 1)
        Buffer.BlockCopy(tA, 0, dest, 0, tA.Length)
        Array.Reverse(dest)
        tA = Nothing

        Return dest
    End Function

    Public Function setIntegerArray(ByVal Source() As Byte, ByVal Offset As Integer, ByVal Values() As Integer, Optional ByVal Length As Integer = -1) As Boolean Implements Convert.setIntegerArray
        ' A Length of -1 means all of Values. There is no bounds check, so an overrun raises
        ' BlockCopy's ArgumentException rather than returning False.
        If Length = -1 Then Length = Values.Length

        Dim srcsA() As Integer, tI As Integer

        ' Works on a copy so the caller's Values array is left unreversed.
        ReDim srcsA(Length - 1)
        tI = Length * 4
        'Byteweise umdrehen
        '---------------------------------
        Buffer.BlockCopy(Values, 0, srcsA, 0, tI)
        ' Reversing the element order first lets the later byte reversal of the whole range put
        ' the elements back in order while turning each one big-endian. For [1, 2] the copy
        ' becomes [2, 1], with native bytes 02 00 00 00 01 00 00 00. Reversing those bytes in
        ' Source gives 00 00 00 01 00 00 00 02.
        Array.Reverse(srcsA)

        'und umgekehrt reinkopieren
        '---------------------------------
        Buffer.BlockCopy(srcsA, 0, Source, Offset, tI)
        ' Only the tI bytes just written are reversed, and bytes of Source outside Offset to
        ' Offset+tI-1 are untouched.
        Array.Reverse(Source, Offset, tI)
        srcsA = Nothing

        Return 1
    End Function

    Public Function setUIntegerArray(ByVal Source() As Byte, ByVal Offset As Integer, ByVal Values() As UInteger, Optional ByVal Length As Integer = -1) As Boolean Implements Convert.setUIntegerArray
        If Length = -1 Then Length = Values.Length

        Dim srcsA() As UInteger, tI As Integer

        ReDim srcsA(Length - 1)
        tI = Length * 4
        'Byteweise umdrehen
        '---------------------------------
        Buffer.BlockCopy(Values, 0, srcsA, 0, tI)
        Array.Reverse(srcsA)

        'und umgekehrt reinkopieren
        '---------------------------------
        Buffer.BlockCopy(srcsA, 0, Source, Offset, tI)
        Array.Reverse(Source, Offset, tI)
        srcsA = Nothing

        Return 1
    End Function

    Public Function setShortArray(ByVal Source() As Byte, ByVal Offset As Integer, ByVal Values() As Short, Optional ByVal Length As Integer = -1) As Boolean Implements Convert.setShortArray
        If Length = -1 Then Length = Values.Length

        Dim srcsA() As Short, tI As Integer

        ReDim srcsA(Length - 1)
        ' Uses two bytes per element, so [1, 2] ends up as 00 01 00 02 in Source.
        tI = Length * 2
        'Byteweise umdrehen
        '---------------------------------
        Buffer.BlockCopy(Values, 0, srcsA, 0, tI)
        Array.Reverse(srcsA)

        'und umgekehrt reinkopieren
        '---------------------------------
        Buffer.BlockCopy(srcsA, 0, Source, Offset, tI)
        Array.Reverse(Source, Offset, tI)
        srcsA = Nothing

        Return 1
    End Function

    Public Function setUShortArray(ByVal Source() As Byte, ByVal Offset As Integer, ByVal Values() As UShort, Optional ByVal Length As Integer = -1) As Boolean Implements Convert.setUShortArray
        If Length = -1 Then Length = Values.Length

        Dim srcsA() As UShort, tI As Integer

        ReDim srcsA(Length - 1)
        tI = Length * 2
        'Byteweise umdrehen
        '---------------------------------
        Buffer.BlockCopy(Values, 0, srcsA, 0, tI)
        Array.Reverse(srcsA)

        'und umgekehrt reinkopieren
        '---------------------------------
        Buffer.BlockCopy(srcsA, 0, Source, Offset, tI)
        Array.Reverse(Source, Offset, tI)
        srcsA = Nothing

        Return 1
    End Function

End Class
