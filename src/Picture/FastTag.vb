' Holds one TIFF/Exif directory entry and decides, from its element type and count, whether the
' entry's data fits inline in the four-byte ValueOffset field or is stored elsewhere at that
' offset.
Imports System.Runtime.InteropServices

Namespace Picture

    Public Structure FastTag
        Public Tag As ExifTag
        Public ValueType As TIFF_IFDType
        Public Length As UInteger
        Public ValueOffset As UInteger
        ''' <summary>
        ''' True when Length elements of this type need more than four bytes; e.g. SHORT with Length
        ''' 3 needs 6 bytes, so ValueOffset is an offset. Unlisted types return False.
        ''' </summary>
        Public Function IsOffset() As Boolean
            Select Case ValueType
                Case TIFF_IFDType.BYTE, TIFF_IFDType.ASCIIZ, TIFF_IFDType.SBYTE, _
                        TIFF_IFDType.UNDEFINED
                    If Length > 4 Then Return True
                Case TIFF_IFDType.SHORT, TIFF_IFDType.SSHORT
                    If Length > 2 Then Return True
                Case TIFF_IFDType.LONG, TIFF_IFDType.SLONG, TIFF_IFDType.FLOAT, TIFF_IFDType.SUBIFD
                    If Length > 1 Then Return True
                ' Each of these takes eight bytes, so even one element exceeds four.
                Case TIFF_IFDType.RATIONAL, TIFF_IFDType.SRATIONAL, TIFF_IFDType.DOUBLE
                    Return True
            End Select
            Return False
        End Function
        Public Function TypeLength() As Integer
            Return TypeLength(ValueType)
        End Function
        Public Shared Function TypeLength(ByVal ValueType As TIFF_IFDType) As Integer
            Select Case ValueType
                Case TIFF_IFDType.BYTE, TIFF_IFDType.ASCIIZ, TIFF_IFDType.SBYTE, TIFF_IFDType.UNDEFINED
                    Return 1
                Case TIFF_IFDType.SHORT, TIFF_IFDType.SSHORT
                    Return 2
                Case TIFF_IFDType.LONG, TIFF_IFDType.SLONG, TIFF_IFDType.SUBIFD, TIFF_IFDType.FLOAT
                    Return 4
                Case TIFF_IFDType.RATIONAL, TIFF_IFDType.SRATIONAL, TIFF_IFDType.DOUBLE
                    Return 8
                ' Unrecognised types report zero bytes per element.
                Case Else : Return 0
            End Select
        End Function
    End Structure

End Namespace
