' Holds the resource blocks of an APP13 segment as a list of Adobe8BIM objects, parsed from one
' Binary and serialized back into one. The constructor walks the blocks after a 14-byte header,
' and Data writes a text header and then each block's Data8BIM output from the same offset, so
' both sides keep blocks on even offsets. Lookups by hex string or by number build a TagMatcher
' and search the list, and additions go through TagAdd, which re-sorts the list each time.
' Additions and replacements made through the default properties set the Dirty flag, and callers
' can also set or clear it.
Option Explicit On
Option Strict On
Option Infer Off

Namespace Picture
  Partial Public Class App13
    Private mv_a8BIM As New List(Of Adobe8BIM)
    Private mv_Dirty As Boolean = False


    Public Sub New()
    End Sub
    Public Sub New(ByVal APP13Data As Binary)
      Dim p As Integer
      'Binary length
      Dim l As Integer = APP13Data.Count
      ' Blocks start at offset 14, the same offset at which Data writes them after its header.
      p = 14
      Dim iDataLength As Integer = 0
      Dim a8BIM As Adobe8BIM
      With APP13Data
        .ByteOrder = "Motorola"
        If .getASCIIZ(0, 0).ToLower = "" Then
          Do
            'Is present the next information in Adobe Resource Block ?
            If .getString(p, 4) = "8BIM" Then
              a8BIM = New Adobe8BIM(.getByte(p + 4), .getByte(p + 5))
              p = p + 6
              'Name length
              iDataLength = .getByte(p)
              'Increase read position
              p = p + 1
              If iDataLength > 0 Then
                a8BIM.Name = .getString(p, iDataLength)
                p = p + iDataLength
              End If
              ' The length byte plus the name is padded to an even size, so an even name length,
              ' including 0, means one pad byte. Example at offset 14 with an empty name: the ID
              ' is at 18–19, the length byte at 20, the pad at 21 and the data length at 22.
              If (iDataLength And 1) = 0 Then
                p = p + 1
              End If
              iDataLength = CInt(.getUInteger(p))
              p = p + 4
              If iDataLength > 0 Then
                a8BIM.Data = .getSubBinary(p, iDataLength, "Motorola", Nothing)
              Else
                a8BIM.Data = New Binary(Nothing, "Motorola", "Intel", BinaryCharSet.Default, -1)
              End If
              p = p + iDataLength
              mv_a8BIM.Add(a8BIM)
              ' Keeps the next block on an even offset. In the example above, 5 data bytes end at
              ' 31, so the next block starts at 32.
              If (p And 1) = 1 Then
                p = p + 1
              End If
            Else
              Exit Do
            End If
          Loop While p < l
          mv_a8BIM.TrimExcess()
        End If
      End With
    End Sub

    Public Property Dirty() As Boolean
      Get
        Return (mv_Dirty)
      End Get
      Set(ByVal value As Boolean)
        mv_Dirty = value
      End Set
    End Property

    Public Function Count() As Integer
      Return mv_a8BIM.Count
    End Function
    Public Function Data() As Binary
      Dim i As Integer
      Dim bin As New Binary(Nothing, "Motorola", "Intel", BinaryCharSet.Default, -1)
      Dim p As Integer = 14
      ' With no blocks, the result is an empty Binary that has no header.
      If mv_a8BIM.Count > 0 Then
        For i = 0 To mv_a8BIM.Count - 1
          ' Sizes the buffer as the 14-byte header plus each block's padded Length, so the blocks
          ' written by cursor exactly fill it.
          p = p + mv_a8BIM(i).Length()
        Next i
        bin.Resize(CUInt(p))
        bin.setString(0, "Photoshop 3.0", -1)
        bin.Cursor = 14
        For i = 0 To mv_a8BIM.Count - 1
          bin.setByteArrayByCursor(mv_a8BIM(i).Data8BIM.getByteArray(0, -1), -1)
        Next i
      End If
      Return bin
    End Function

    Default Public Property Tag(ByVal TagHex As String) As Adobe8BIM
      Get
        Try
          ' An invalid hex string makes the TagMatcher constructor throw. The exception is caught
          ' below, so the getter returns Nothing for a bad key just as for a missing one.
          With New TagMatcher(TagHex)
            Return mv_a8BIM.Find(AddressOf .Search)
          End With
        Catch Exc As ApplicationException
          Return Nothing
        Catch Exc As Exception
          Return Nothing
        End Try
      End Get
      Set(ByVal Value As Adobe8BIM)
        Dim p As Integer
        Try
          With New TagMatcher(TagHex)
            p = mv_a8BIM.FindIndex(AddressOf .Search)
          End With
        Catch Exc As ApplicationException
          p = -1
        Catch Exc As Exception
          p = -1
        End Try
        ' A match is replaced in place without re-sorting, and the stored object keeps its own
        ' TagNr, so the key only selects the slot. With no match, the value is appended and sorted
        ' through TagAdd.
        If p >= 0 Then
          mv_a8BIM(p) = Value
          mv_Dirty = True
        Else
          TagAdd(Value)
        End If
      End Set
    End Property
    Default Public Property Tag(ByVal TagNr As Integer) As Adobe8BIM
      Get
        Try
          With New TagMatcher(TagNr)
            Return mv_a8BIM.Find(AddressOf .Search)
          End With
        Catch Exc As ApplicationException
          Return Nothing
        Catch Exc As Exception
          Return Nothing
        End Try
      End Get
      Set(ByVal Value As Adobe8BIM)
        Dim p As Integer
        Try
          With New TagMatcher(TagNr)
            p = mv_a8BIM.FindIndex(AddressOf .Search)
          End With
        Catch Exc As ApplicationException
          p = -1
        Catch Exc As Exception
          p = -1
        End Try
        If p >= 0 Then
          mv_a8BIM(p) = Value
          mv_Dirty = True
        Else
          TagAdd(Value)
        End If
      End Set
    End Property

    Public Function TagAdd(ByVal Tag As String) As Adobe8BIM
      Dim ADB8BIM As Adobe8BIM
      ADB8BIM = New Adobe8BIM
      ' A string that is not four hex digits is ignored by the Tag setter, which leaves a block
      ' with TagNr 0. No overload of TagAdd checks for an existing block with the same number.
      ADB8BIM.Tag = Tag
      TagAdd = ADB8BIM
      mv_a8BIM.Add(TagAdd)
      mv_Dirty = True
      TagSort()
    End Function
    Public Function TagAdd(ByVal TagNr As Integer) As Adobe8BIM
      Dim ADB8BIM As Adobe8BIM
      ADB8BIM = New Adobe8BIM
      ADB8BIM.TagNr = TagNr
      TagAdd = ADB8BIM
      mv_a8BIM.Add(TagAdd)
      mv_Dirty = True
      TagSort()
    End Function
    Public Function TagAdd(ByVal Tag As Adobe8BIM) As Adobe8BIM
      mv_a8BIM.Add(Tag)
      mv_Dirty = True
      TagSort()
      Return Tag
    End Function
    Public Function TagDelete(ByVal TagNr As Integer) As Boolean
      Dim p As Integer
      Try
        With New TagMatcher(TagNr)
          p = mv_a8BIM.FindIndex(AddressOf .Search)
        End With
        ' Removes only the first block with that number.
        If p >= 0 Then
          mv_a8BIM.RemoveAt(p)
          TagDelete = True
          Exit Function
        End If
      Catch Exc As ApplicationException
        TagDelete = False
        Exit Function
      Catch Exc As Exception
      End Try
      Return False
    End Function
    Public Function TagDelete(ByVal Tag As String) As Boolean
      Dim p As Integer
      Try
        With New TagMatcher(Tag)
          p = mv_a8BIM.FindIndex(AddressOf .Search)
        End With
        If p >= 0 Then
          mv_a8BIM.RemoveAt(p)
          Return True
        End If
      Catch Exc As ApplicationException
        Return False
      Catch Exc As Exception
      End Try
      Return False
    End Function
    Public Function TagExists(ByVal Tag As String) As Boolean
      Try
        With New TagMatcher(Tag)
          Return mv_a8BIM.FindIndex(AddressOf .Search) > -1
        End With
      Catch Exc As ApplicationException
        Return False
      Catch Exc As Exception
      End Try
      Return False
    End Function
    Public Function TagExists(ByVal TagNr As Integer) As Boolean
      Try
        With New TagMatcher(TagNr)
          Return mv_a8BIM.FindIndex(AddressOf .Search) > -1
        End With
      Catch Exc As ApplicationException
        Return False
      Catch Exc As Exception
      End Try
      Return False
    End Function
    Public Function Tags() As String()
      ' An empty list gives a zero-length array, because the bounds are 0 To -1.
      Dim ret(0 To mv_a8BIM.Count - 1) As String
      For i As Integer = 0 To ret.Length - 1
        ret(i) = mv_a8BIM(i).Tag
      Next i
      Return ret
    End Function
    ''' <summary>
    ''' Bubble sort by ascending TagNr, except that tag 1028 (hex 0404) is pulled to the front: it
    ''' swaps leftward past any other tag and is never moved rightward. Passes repeat until one
    ''' makes no swap. Example: the first pass turns 1005, 1028, 1000 into 1028, 1005, 1000 and then
    ''' into 1028, 1000, 1005, and the second pass swaps nothing.
    ''' </summary>
    Private Sub TagSort()
      Dim swap As Boolean = False
      Dim tmp As Adobe8BIM

      If mv_a8BIM.Count > 0 Then
        Do
          Dim Pos As Integer
          swap = True
          For Pos = 0 To mv_a8BIM.Count - 2
            If mv_a8BIM(Pos + 1).TagNr = 1028 AndAlso mv_a8BIM(Pos).TagNr <> 1028 Then
              tmp = mv_a8BIM(Pos)
              mv_a8BIM(Pos) = mv_a8BIM(Pos + 1)
              mv_a8BIM(Pos + 1) = tmp
              swap = False
            Else
              If mv_a8BIM(Pos).TagNr > mv_a8BIM(Pos + 1).TagNr Then
                If mv_a8BIM.Item(Pos).TagNr = 1028 Then
                  'Do nothing
                Else
                  tmp = mv_a8BIM(Pos)
                  mv_a8BIM(Pos) = mv_a8BIM(Pos + 1)
                  mv_a8BIM(Pos + 1) = tmp
                  swap = False
                End If
              End If
            End If
          Next Pos
        Loop Until swap = True
      End If
    End Sub
  End Class
End Namespace
