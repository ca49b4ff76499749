''' <summary>
''' Builds each output character by XORing the low byte with the string length minus the index and
''' the high byte with the index. The result is returned through String.Intern, so equal results
''' share one pooled instance.
''' </summary>
Public Class StringDecoder
  Public Shared Function Decode(ByVal encoded As String) As String
    Dim length As Integer = encoded.Length : Dim chars(length - 1) As Char
    For index As Integer = 0 To length - 1
      Dim current As Char = encoded.Chars(index)
      Dim low As Byte = CByte((AscW(current) Xor length - index) And &HFF)
      Dim high As Byte = CByte(((AscW(current) >> 8) Xor index) And &HFF)
      chars(index) = ChrW(CInt(high) << 8 Or low)
    Next index
    Return String.Intern(New String(chars))
  End Function
End Class
