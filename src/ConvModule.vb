''' <summary>
''' Packs a Long into eight characters, one per byte, with the lowest byte first.
''' </summary>
Public Module ConvModule
    Public Function MKL(ByVal value As Long) As String
        Dim tA(7) As Char, i As Integer

        For i = 0 To 7
            tA(i) = Chr(value And 255)
            value = value >> 8
        Next i

        Return New String(tA)
    End Function
End Module
