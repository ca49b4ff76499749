' Models one image resource block that starts with the "8BIM" signature, plus a private helper
' that finds such blocks by number. An Adobe8BIM keeps its 16-bit ID both as two bytes (Major,
' Minor) and as one number (TagNr), and every setter recomputes the other form. Length and
' Data8BIM must agree, because Length sizes the buffer that Data8BIM fills and App13 adds up
' Length over its blocks to size the whole segment. TagMatcher holds one tag number and is the
' predicate that App13 passes to List.Find and FindIndex.
Option Explicit On
Option Strict On
Option Infer Off

Namespace Picture
  Partial Public Class App13

    Private Class TagMatcher
      Public TagNr As Integer
      Sub New()
      End Sub
      Sub New(ByVal TagNr As Integer)
        Me.TagNr = TagNr
      End Sub
      Sub New(ByVal Tag As String)
        Try
          ' Parses the text as hexadecimal, so "0404" gives 1028. Text that fails to convert is
          ' rethrown as an ApplicationException, which App13's lookups catch and treat as not
          ' found.
          Me.TagNr = CInt("&H" & Tag)
        Catch e As Exception
          If Tag Is Nothing Then Tag = ""
          Throw New System.ApplicationException("Invalid Adobe Tag: 0x" & Tag)
        End Try
      End Sub
      Public Function Search(ByVal ADB8BIM As Adobe8BIM) As Boolean
        Return Me.TagNr = ADB8BIM.TagNr
      End Function
    End Class

  End Class

  Public Class Adobe8BIM
    Public Name As String = ""
    Public Data As Binary
    Private mv_Major As Byte
    Private mv_Minor As Byte
    Private mv_TagNr As Integer

    Public Sub New()
      Data = New Binary(Nothing, "Motorola", "", BinaryCharSet.Default, -1)
    End Sub
    Public Sub New(ByVal Major As Byte, ByVal Minor As Byte, ByVal Name As String, ByRef Data As Binary)
      mv_Major = Major
      mv_Minor = Minor
      mv_TagNr = (CInt(mv_Major) << 8) + mv_Minor
      Me.Name = Name
      Me.Data = Data
      Me.Data.ByteOrder = "Motorola"
    End Sub
    Public Sub New(ByVal Major As Byte, ByVal Minor As Byte)
      mv_Major = Major
      mv_Minor = Minor
      mv_TagNr = (CInt(mv_Major) << 8) + mv_Minor
      Data = New Binary(Nothing, "Motorola", "", BinaryCharSet.Default, -1)
    End Sub

    Public Property Tag() As String
      Get
        ' Pads to four hex digits, e.g. TagNr 1028 (hex 404) reads back as "0404".
        Return Right("000" & Hex(mv_TagNr), 4)
      End Get
      Set(ByVal Value As String)
        ' Only a four-character hex string changes the tag; any other value is ignored without an
        ' error.
        Select Case Len(Value)
          Case 4
            If IsNumeric("&H" & Value) Then
              mv_Major = CByte("&H" & Value.Substring(0, 2))
              mv_Minor = CByte("&H" & Value.Substring(2, 2))
              mv_TagNr = (CInt(mv_Major) << 8) + mv_Minor
            End If
        End Select
      End Set
    End Property
    Public Property TagNr() As Integer
      Get
        Return mv_TagNr
      End Get
      Set(ByVal Value As Integer)
        mv_TagNr = Value
        ' Major and Minor take bits 8–15 and 0–7 of the value, e.g. 1028 gives Major 4 and Minor
        ' 4.
        mv_Minor = CByte(Value And &HFF)
        mv_Major = CByte((Value >> 8) And &HFF)
      End Set
    End Property
    Public Property Major() As Byte
      Get
        Return mv_Major
      End Get
      Set(ByVal Value As Byte)
        mv_Major = Value
        mv_TagNr = (CInt(mv_Major) << 8) + mv_Minor
      End Set
    End Property
    Public Property Minor() As Byte
      Get
        Return mv_Minor
      End Get
      Set(ByVal Value As Byte)
        mv_Minor = Value
        mv_TagNr = (CInt(mv_Major) << 8) + mv_Minor
      End Set
    End Property

    Public Function Length() As Integer
      Dim i As Integer
      '   4Bytes +2Bytes +1Byte +Name Length, padded to 2 Bytes
      i = 4 + 2 + 1 + Name.Length
      ' The header through the name is padded to even, and so is the total. Example: a 3-character
      ' name gives 10, and 5 data bytes then give 10+4+5=19, returned as 20.
      If (i And 1) = 1 Then i = i + 1
      '   +4 Bytes +Data.Count
      i = i + 4 + Me.Data.Count
      If (i And 1) = 1 Then Return i + 1 Else Return i
    End Function
    Public Function Data8BIM() As Binary
      Dim bin As New Binary(Nothing, "Motorola", "", BinaryCharSet.Default, -1)
      bin.Resize(CUInt(Length()))
      'Tag - 4 Bytes
      bin.setString(0, "8BIM", -1)
      'ID - 2 Bytes
      bin.setByte(4, mv_Major)
      bin.setByte(5, mv_Minor)
      '1 Byte Name Length
      Dim NameLength As Integer = Name.Length And &HFF
      bin.setByte(6, CByte(NameLength))
      'Name, Package to 2 Bytes
      bin.setString(7, Left$(Name, NameLength), -1)
      Dim i As Integer
      ' Puts the data length right after the even-padded name: a 3-character name gives offset 10
      ' and an empty name gives 8, matching Length.
      Select Case NameLength And 1
        Case 1 : i = 7 + NameLength
        Case Else : i = 8 + NameLength
      End Select
      'Data length
      bin.setUInteger(i, CUInt(Data.Count))
      i = i + 4
      bin.setByteArray(i, Data.getByteArray(0, -1), -1)
      Return bin
    End Function
  End Class

End Namespace
