' Parses a PNG byte stream into a list of chunks, lets callers query those chunks by name, index
' or range, and implements MetaPicture with fixed answers plus the size of an optional bitmap. The
' Binary constructor checks the signature and then builds Chunk objects one after another. Each
' Chunk moves a shared position past its length, type, data and CRC fields, and parsing stops at
' the first chunk that cannot be read. After parsing it selects two text chunk kinds through the
' name filter, extracts key/value pairs (inflating the compressed kind) and prints them to debug
' output. The chunk list is the state that all query methods share.
Imports System
Imports System.IO
Imports System.IO.Compression

Namespace Picture
  Public Class PNG
    Implements MetaPicture
    ''' <summary>
    ''' Set only by the bitmap constructor or Picture, and read by Width, Height and Init; parsing
    ''' from a stream leaves it Nothing.
    ''' </summary>
    Protected _Bitmap As Bitmap
    ''' <summary>
    ''' Chunks in file order, filled once by Initialize; the unfiltered List overload of GetChunks
    ''' returns this same instance rather than a copy.
    ''' </summary>
    Protected _Chunks As New List(Of Chunk)
    ''' <summary>
    ''' Expected at offset 0 of the stream; Initialize compares the first eight bytes to it as a
    ''' string and parses nothing on a mismatch.
    ''' </summary>
    Protected Shared FileSignatur As String = _
              Chr(&H89) & ak.gw("Wňɂ̉ЉԘ؋")
    '------------------------------------------------------------------------------------
    Public Sub New()
      MyBase.New()
    End Sub
    '------------------------------------------------------------------------------------
    Public Sub New(ByVal BitmapData As Bitmap)
      MyBase.New()
      Me._Bitmap = BitmapData
    End Sub
    '------------------------------------------------------------------------------------
    Public Sub New(ByVal Stream As Binary)
      MyBase.New()
      ' Only the chunk list is built from the stream; no bitmap is created, so Init reports False
      ' for such an instance.
      Me.Initialize(Stream)
    End Sub
    '------------------------------------------------------------------------------------
    Private Sub Initialize(ByVal Stream As Binary)
      Dim Pos As Integer
      If Stream Is Nothing Then Exit Sub
      ' Set before the first multi-byte read so that every chunk length and CRC is read in the
      ' byte order chosen here.
      Stream.ByteOrder = ak.gw("OŌ")
      ' A null stream or a wrong signature returns with an empty chunk list rather than throwing.
      If Not FileSignatur.Equals(Stream.getASCIIZ(0, 8)) Then Exit Sub
      '--- Erstelle die einzelnen Chunk's
      Pos = 8
      ' Pos is passed ByRef, so each Chunk constructor leaves it at the start of the next chunk;
      ' for example, a 13-byte chunk at 8 leaves Pos at 33 (4 length + 4 type + 13 data + 4 CRC).
      Do While Pos < Stream.Count
        Dim Chunk As Chunk
        ' Any failure, such as a length that runs past the end, ends parsing and keeps the chunks
        ' read so far.
        Try
          Chunk = New Chunk(Stream, Pos)
          _Chunks.Add(Chunk)
        Catch
          Exit Do
        End Try
      Loop
      '--- Probeweise mal alle "real" Chunks ausgeben ...
      Dim Chunks() As Chunk = _
            GetChunks(GetType(Chunk()), _
                      ak.gw("pņɚ͵"), _
                      ak.gw("~ŗɚ͵"))

      For I As Integer = 0 To Chunks.GetUpperBound(0)
        Dim Chunk As Chunk = Chunks(I)
        ' Both text kinds begin with the key, and their value starts just past the key and its
        ' one-byte separator.
        Dim Key As String = Chunk.ChunkData.getASCIIZ(0, 0)
        Dim Value As String = ak.gw("")
        Select Case Chunk.Name
          '--- "Plain text"-Schlüssel auslesen
          Case ak.gw("pņɚ͵")
            Value = Chunk.ChunkData.getASCIIZ(Key.Length + 1, 0)
          Case ak.gw("~ŗɚ͵")
            '--- Compressed "text"-Value auslesen
            Dim Pos2 As Integer = Key.Length + 1
            Dim Method As Byte = Chunk.ChunkData.getByte(Pos2)
            '--- Methoden-Byte und der zwei Byte lange zlib-Kopf, DeflateStream liest nur die Deflate-Daten
            Pos2 += 3
            Dim lCompressedData As Byte()
            lCompressedData = Chunk.ChunkData.getByteArray(Pos2, -1)
            Try
              Using InputStream As New MemoryStream(lCompressedData)
                Using OutputStream As New DeflateStream(InputStream, CompressionMode.Decompress)
                  Dim bCount As Integer
                  Dim Buffer(127) As Byte
                  Dim nCount As Integer = Buffer.Length
                  Dim Data As New Binary(Nothing, Nothing, ak.gw(""), BinaryCharSet.Default, -1)
                  Do
                    ' Each pass appends the whole 128-byte buffer and then cuts off the part the
                    ' read did not fill; a read of 50 bytes adds 128 and trims 78, and the final
                    ' read of 0 adds and removes a full 128, which also ends the loop.
                    bCount = OutputStream.Read(Buffer, 0, nCount)
                    If bCount = nCount Then
                      Data.Add(Buffer)
                    Else
                      Data.Add(Buffer)
                      Data.Resize(Data.Count - (nCount - bCount))
                    End If
                  Loop While bCount > 0
                  InputStream.Close()
                  Value = Data.getString(0, -1).Replace(ak.gw(ChrW(1)), ak.gw("±"))
                End Using
              End Using
            Catch ex As Exception
              Diagnostics.Debug.Print(ex.GetType.Name & ": " & ex.Message)
            End Try
        End Select
        ' Debug.Print is compiled only into debug builds, so release builds produce no output from
        ' this loop.
        Diagnostics.Debug.Print(Key & ak.gw(ChrW(12)) & Value)
        Chunk = Nothing
      Next
    End Sub
    '------------------------------------------------------------------------------------
    Public Function GetChunks( _
                  ByVal ReturnTyp As System.Type) As Object
      ' The result shape is chosen by exact Type identity: String() gives the names, Chunk() a new
      ' array, and List(Of Chunk) the internal list itself, so edits to that list change this
      ' object. Any other type throws, and with no chunks the ReDim to -1 yields an empty array.
      If ReturnTyp Is GetType(String()) Then
        Dim Names() As String
        ReDim Names(Me._Chunks.Count - 1)
        For I As Integer = 0 To Names.GetUpperBound(0)
          Names(I) = Me._Chunks(I).Name
        Next
        Return Names
      ElseIf ReturnTyp Is GetType(Chunk()) Then
        Return Me._Chunks.ToArray
      ElseIf ReturnTyp Is GetType(List(Of Chunk)) Then
        Return Me._Chunks
      Else
        Throw New ApplicationException(ak.gw(""))
      End If
    End Function
    '------------------------------------------------------------------------------------
    Public Function GetChunks( _
                  ByVal ReturnTyp As System.Type, _
                  ByVal ParamArray ChunkName() As String) As Object
      ' With no names given, the loop is skipped and Nothing is returned; otherwise the first pass
      ' always returns or throws, so the body runs at most once.
      Dim X As Integer = ChunkName.Length
      Do While X <> 0
        Dim Result As List(Of Chunk)
        ' FindAll scans in file order, so matches keep that order; each name is compared ordinally
        ' and case-sensitively.
        Dim filter As New ChunkNameFilter(ChunkName)
        Result = Me._Chunks.FindAll(AddressOf filter.Compare)
        If ReturnTyp Is GetType(String()) Then
          Dim Names() As String
          ReDim Names(Result.Count - 1)
          For I As Integer = 0 To Names.GetUpperBound(0)
            Names(I) = Result(I).Name
          Next
          Result.Clear()
          Return Names
        ElseIf ReturnTyp Is GetType(Chunk()) Then
          Return Result.ToArray
        ElseIf ReturnTyp Is GetType(List(Of Chunk)) Then
          Return Result
        Else
          Throw New ApplicationException(ak.gw(""))
        End If
      Loop
      Return Nothing
    End Function
    '------------------------------------------------------------------------------------
    Public Function GetChunks( _
                  ByVal ReturnTyp As System.Type, _
                  ByVal Start As Integer, _
                  ByVal [End] As Integer) As Object
      ' Start and End are both inclusive, so Start 1 and End 3 yield three entries in every
      ' branch; indices outside the list make the indexer or CopyTo throw.
      If ReturnTyp Is GetType(String()) Then
        Dim Result() As String
        ReDim Result(([End] - Start))
        Dim I As Integer = 0
        For M As Integer = Start To [End]
          Result(I) = Me._Chunks(M).Name
          I += 1
        Next
        Return Result

      ElseIf ReturnTyp Is GetType(Chunk()) Then
        Dim Anzahl As Integer = [End] - Start
        Dim Result() As Chunk
        ' VB array sizes give the upper bound, so this array holds Anzahl + 1 chunks, which
        ' matches the inclusive range.
        Result = New Chunk(Anzahl) {}
        Me._Chunks.CopyTo(Start, Result, 0, Result.Length)
        Return Result
      ElseIf ReturnTyp Is GetType(List(Of Chunk)) Then
        Dim Anzahl As Integer = [End] - Start
        Anzahl += 1
        Dim x() As Chunk
        ' Anzahl was raised by one, so this upper bound gives the same inclusive count as the
        ' Chunk() branch; the list returned here is new, unlike the one from the unfiltered
        ' overload.
        x = New Chunk(Anzahl - 1) {}
        Me._Chunks.CopyTo(Start, x, 0, x.Length)
        Dim Result As New List(Of Chunk)
        Result.AddRange(x)
        x = Nothing
        Return Result
      Else
        Throw New ApplicationException(ak.gw(""))
      End If
    End Function
    '------------------------------------------------------------------------------------
    Private Class ChunkNameFilter
      Private _Name() As String
      ''' <summary>
      ''' A value of -1 makes the loop in Compare run zero times, so a filter without names matches
      ''' nothing.
      ''' </summary>
      Private _UBound As Integer = -1
      '----------------------------------------------------------------------------------
      Public Sub New(ByVal Name As String)
        Me._Name = New String() {Name}
        Me._UBound = 0
      End Sub
      '----------------------------------------------------------------------------------
      Public Sub New(ByVal ParamArray Name() As String)
        Me._Name = Name
        ' An empty ParamArray has upper bound -1, which likewise matches nothing.
        Me._UBound = Me._Name.GetUpperBound(0)
      End Sub
      '----------------------------------------------------------------------------------
      Public Function Compare(ByVal Chunk As Chunk) As Boolean
        ' Used as the FindAll predicate; null chunks and chunks without a type never match.
        If Chunk Is Nothing Then Return False
        Dim ChunkName As String = Chunk.Name
        If ChunkName Is Nothing Then Return False
        For I As Integer = 0 To Me._UBound
          If ChunkName.Equals(Me._Name(I), StringComparison.Ordinal) Then Return True
        Next
        Return False
      End Function
    End Class
    '------------------------------------------------------------------------------------
    Public Function GetChunk(ByVal Index As Integer) As Chunk
      ' An index out of range throws from the list indexer.
      Return Me._Chunks(Index)
    End Function
    '------------------------------------------------------------------------------------
    Public Function GetChunkName(ByVal Index As Integer) As String
      Return Me._Chunks(Index).Name
    End Function
    '------------------------------------------------------------------------------------
    '--- Chunk
    '------------------------------------------------------------------------------------
    <System.Diagnostics.DebuggerDisplay("PNG.Chunk({_ChunkType}): Length={Length}")> _
    Public Class Chunk
      ''' <summary>
      ''' The four-character chunk type; Name returns it, and the name filter compares against it.
      ''' </summary>
      Private _ChunkType As String = Nothing
      Private _ChunkData As Binary = Nothing
      Private _CRC As UInt32
      '----------------------------------------------------------------------------------
      Public Sub New(ByVal ChunkType As String, _
                     ByVal ChunkData As Binary, _
                     ByVal CRC As UInt32)
        MyBase.New()
        ' Goes through the property setter, so a type that is not four characters long leaves the
        ' field at Nothing.
        Me.ChunkType = ChunkType
        Me._ChunkData = ChunkData
        Me._CRC = CRC
      End Sub
      '----------------------------------------------------------------------------------
      Public Sub New(ByVal Stream As Binary, _
                     ByRef Pos As Integer)
        Dim ChunkLänge As UInteger
        '--- Lese Länge
        ChunkLänge = Stream.getUInteger(Pos)
        Pos += 4
        '--- Lese Type
        Me._ChunkType = Stream.getString(Pos, 4)
        '--- Lese Daten
        Pos += 4
        ' Compared as Long so that a large unsigned length cannot overflow; passing this check
        ' also keeps the later CInt conversion within Integer range.
        If CLng(ChunkLänge) > CLng(Stream.Count) - CLng(Pos) Then
          Throw New InvalidDataException()
        End If
        ' The data slice is tagged with the chunk type and the same byte-order argument that
        ' Initialize uses.
        Me._ChunkData = Stream.getSubBinary(Pos, CInt(ChunkLänge), ak.gw("OŌ"), Me._ChunkType)
        '--- Lese CRC
        Pos += CInt(ChunkLänge)
        ' The CRC is stored as read; nothing in this class recomputes or compares it.
        Me._CRC = Stream.getUInteger(Pos)
        Pos += 4
      End Sub
      '-- Eigenschaft(en)
      '------------------------------------------------------------------------------------
      Public ReadOnly Property Length() As UInt32
        Get
          ' A chunk without data reports a length of 0.
          If Me._ChunkData Is Nothing Then Return 0
          Return CUInt(Me._ChunkData.Count)
        End Get
      End Property
      '------------------------------------------------------------------------------------
      Public Property ChunkType() As String
        Get
          Return Me._ChunkType
        End Get
        Set(ByVal Value As String)
          ' A non-null value whose length is not four is ignored, and the previous type stays.
          If Value Is Nothing Then
            Me._ChunkType = Nothing
          ElseIf Value.Length = 4 Then
            Me._ChunkType = Value
          End If
        End Set
      End Property
      '------------------------------------------------------------------------------------
      Public ReadOnly Property Name() As String
        Get
          Return Me._ChunkType
        End Get
      End Property
      '------------------------------------------------------------------------------------
      Public Property ChunkData() As Binary
        Get
          Return Me._ChunkData
        End Get
        Set(ByVal Value As Binary)
          ' Nothing is replaced by a new Binary built without data and tagged with this chunk's
          ' type, so the field is not left null after a set.
          If Value Is Nothing Then
            Value = New Binary(Nothing, ak.gw("OŌ"), _
                               Me._ChunkType, BinaryCharSet.Default, -1)
          End If
          Me._ChunkData = Value
        End Set
      End Property
      '------------------------------------------------------------------------------------
      Public Property CRC() As UInt32
        Get
          Return Me._CRC
        End Get
        Set(ByVal Value As UInt32)
          Me._CRC = Value
        End Set
      End Property
      '-- Methode(n)
#If TRACE Then
      Public Sub Test()
      End Sub
#End If
    End Class
    '------------------------------------------------------------------------------------
    '--- Im Interface "MetaPicture" definierte Eigenschaften und Funktionen:
    '------------------------------------------------------------------------------------
    Public Property DPI() As DPI Implements MetaPicture.DPI
      Get
        ' Reports no DPI, and the setter discards assigned values.
        Return Nothing
      End Get
      Set(ByVal Value As DPI)

      End Set
    End Property
    '------------------------------------------------------------------------------------
    Public Function HasExif() As Boolean Implements MetaPicture.HasExif
      ' HasExif, HasICC and HasIPTC each report False regardless of the parsed chunks.
      Return False
    End Function
    '------------------------------------------------------------------------------------
    Public Function HasICC() As Boolean Implements MetaPicture.HasICC
      Return False
    End Function
    '------------------------------------------------------------------------------------
    Public Function HasIPTC() As Boolean Implements MetaPicture.HasIPTC
      Return False
    End Function
    '------------------------------------------------------------------------------------
    Public Function Height() As Integer Implements MetaPicture.Height
      ' Returning Nothing from an Integer function yields 0, so a missing bitmap reads as height
      ' 0; Width behaves the same way.
      If Me._Bitmap Is Nothing Then Return Nothing
      Return Me._Bitmap.Height
    End Function
    '------------------------------------------------------------------------------------
    Public Property ICCData() As Binary Implements MetaPicture.ICCData
      Get
        Return Nothing
      End Get
      Set(ByVal Value As Binary)

      End Set
    End Property
    '------------------------------------------------------------------------------------
    Public Function Init() As Boolean Implements MetaPicture.Init
      ' True only when a bitmap has been supplied, not when chunks were parsed.
      If Me._Bitmap IsNot Nothing Then Return True
      Return False
    End Function
    '------------------------------------------------------------------------------------
    Public Property IPTCData() As Binary Implements MetaPicture.IPTCData
      Get
        Return Nothing
      End Get
      Set(ByVal Value As Binary)

      End Set
    End Property
    '------------------------------------------------------------------------------------
    Public Function Orientation() As Integer Implements MetaPicture.Orientation
      ' Always reports orientation 1, whatever the content.
      Return 1
    End Function
    '------------------------------------------------------------------------------------
    Public Function Width() As Integer Implements MetaPicture.Width
      If Me._Bitmap Is Nothing Then Return Nothing
      Return Me._Bitmap.Width
    End Function
    '------------------------------------------------------------------------------------
    Public Property Picture As System.Drawing.Bitmap
      Get
        ' Shares the bitmap field with Width, Height and Init, so setting a bitmap here makes Init
        ' return True.
        Return Me._Bitmap
      End Get
      Set(ByVal value As Bitmap)
        Me._Bitmap = value
      End Set
    End Property
    '------------------------------------------------------------------------------------
  End Class
End Namespace
