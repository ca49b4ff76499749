' Reads and writes one 16-byte entry of a multi-picture index: a 32-bit attribute word, a 32-bit
' image size, a 32-bit offset and two 16-bit dependent entry numbers. Values are read in the byte
' order of the source Binary, which is remembered and reused by the Data overload that builds a
' new buffer. The overloads that take a position p advance it by 16, so a caller can walk
' consecutive entries with one variable. The flag, format and type-code properties are views onto
' bit fields of the attribute word, and each changes only its own bits.
Option Explicit On
Option Strict On
Option Infer Off

Namespace Picture
  <System.Diagnostics.DebuggerDisplay("MPEntry: ByteOrder={_ByteOrder}, ImageOffset={_ImageOffset}, ImageSize={_ImageSize}")>
  Public Class MPEntry
    Private _ImageAttribute As UInteger
    Private _ImageSize As Integer
    Private _ImageOffset As Integer
    Private _DependentImage1EntryNo As Integer
    Private _DependentImage2EntryNo As Integer
    Private _ByteOrder As String

    Public Property ImageAttribute() As UInteger
      Get
        Return _ImageAttribute
      End Get
      Set(ByVal value As UInteger)
        _ImageAttribute = value
      End Set
    End Property
    Public Property ImageSize() As Integer
      Get
        Return _ImageSize
      End Get
      Set(ByVal value As Integer)
        _ImageSize = value
      End Set
    End Property
    Public Property ImageOffset() As Integer
      Get
        Return _ImageOffset
      End Get
      Set(ByVal value As Integer)
        _ImageOffset = value
      End Set
    End Property
    Public Property DependentImage1EntryNo() As Integer
      Get
        Return _DependentImage1EntryNo
      End Get
      Set(ByVal value As Integer)
        _DependentImage1EntryNo = value
      End Set
    End Property
    Public Property DependentImage2EntryNo() As Integer
      Get
        Return _DependentImage2EntryNo
      End Get
      Set(ByVal value As Integer)
        _DependentImage2EntryNo = value
      End Set
    End Property
    Public Property ByteOrder() As String
      Get
        Return _ByteOrder
      End Get
      Set(ByVal value As String)
        _ByteOrder = value
      End Set
    End Property

    Public Sub New()
      Me.ByteOrder = "Intel"
    End Sub
    Public Sub New(ByVal MPEntryData As Binary)
      Me.ByteOrder = "Intel"
      ' Replaces the default at once with the source's byte order, which Data later reuses.
      Me._ByteOrder = MPEntryData.ByteOrder
      With MPEntryData
        Me._ImageAttribute = .getUInteger(0)
        Me._ImageSize = .getInteger(4)
        Me._ImageOffset = .getInteger(8)
        Me._DependentImage1EntryNo = .getUShort(12)
        Me._DependentImage2EntryNo = .getUShort(14)
      End With
    End Sub
    Public Sub New(ByVal MPEntryData As Binary, ByRef p As Integer)
      Me.ByteOrder = "Intel"
      Me._ByteOrder = MPEntryData.ByteOrder
      With MPEntryData
        Me._ImageAttribute = .getUInteger(p)
        Me._ImageSize = .getInteger(p + 4)
        Me._ImageOffset = .getInteger(p + 8)
        Me._DependentImage1EntryNo = .getUShort(p + 12)
        Me._DependentImage2EntryNo = .getUShort(p + 14)
        ' Moves p past this entry to where the next one begins.
        p = p + 16
      End With
    End Sub

    Public Function Data(Optional ByVal ByteOrder As String = Nothing) As Binary
      Dim bin As Binary

      ' Without an explicit order, the entry is written in the order it was read in, or in "Intel"
      ' order for a new entry.
      If String.IsNullOrEmpty(ByteOrder) Then ByteOrder = Me._ByteOrder
      bin = New Binary(Nothing, ByteOrder, "", BinaryCharSet.Default, -1)
      bin.Resize(16)
      bin.setUInteger(0, Me._ImageAttribute)
      bin.setInteger(4, Me._ImageSize)
      bin.setInteger(8, Me._ImageOffset)
      ' CUShort raises an OverflowException if an entry number is outside 0 to 65535.
      bin.setUShort(12, CUShort(Me._DependentImage1EntryNo))
      bin.setUShort(14, CUShort(Me._DependentImage2EntryNo))
      Return bin
    End Function
    ''' <summary>
    ''' Writes into the caller's buffer at p instead of allocating a new one, and advances p by 16
    ''' like the reading constructor.
    ''' </summary>
    Public Sub Data(ByVal MPEntryData As Binary, ByRef p As Integer)
      MPEntryData.setUInteger(p, Me._ImageAttribute)
      MPEntryData.setInteger(p + 4, Me._ImageSize)
      MPEntryData.setInteger(p + 8, Me._ImageOffset)
      MPEntryData.setUShort(p + 12, CUShort(Me._DependentImage1EntryNo))
      MPEntryData.setUShort(p + 14, CUShort(Me._DependentImage2EntryNo))
      p = p + 16
    End Sub

    ''' <summary>
    ''' Bit 29 of the attribute word; the two properties below use bits 30 and 31.
    ''' </summary>
    Public Property FlagRepresentativeImage() As Boolean
      Get
        Return (Me._ImageAttribute And &H20000000) <> 0
      End Get
      Set(ByVal value As Boolean)
        If value = True Then
          Me._ImageAttribute = Me._ImageAttribute Or &H20000000UI
        Else
          Me._ImageAttribute = Me._ImageAttribute And (Not &H20000000UI)
        End If
      End Set
    End Property
    Public Property DependentChildImageFlag() As Boolean
      Get
        Return (Me._ImageAttribute And &H40000000) <> 0
      End Get
      Set(ByVal value As Boolean)
        If value = True Then
          Me._ImageAttribute = Me._ImageAttribute Or &H40000000UI
        Else
          Me._ImageAttribute = Me._ImageAttribute And (Not &H40000000UI)
        End If
      End Set
    End Property
    Public Property DependentParentImageFlag() As Boolean
      Get
        Return (Me._ImageAttribute And &H80000000) <> 0
      End Get
      Set(ByVal value As Boolean)
        If value = True Then
          Me._ImageAttribute = Me._ImageAttribute Or &H80000000UI
        Else
          Me._ImageAttribute = Me._ImageAttribute And (Not &H80000000UI)
        End If
      End Set
    End Property
    Public Property ImageDataFormat() As MPFileFormat
      Get
        ' The format occupies bits 24–26. For example, attribute &H20030000 gives format 0, type
        ' code &H030000 and the representative flag set.
        Return CType(((Me._ImageAttribute >> 24) And &H7), MPFileFormat)
      End Get
      Set(ByVal value As MPFileFormat)
        ' Clears bits 24–26 and ORs in the new format shifted into place, keeping the type code
        ' and the flags.
        Me._ImageAttribute = (Me._ImageAttribute And (Not &H7000000UI)) Or (CUInt(value) << 24)
      End Set
    End Property
    Public Property MPTypeCode() As MPTypeCode
      Get
        Return CType((Me._ImageAttribute And &HFFFFFF), MPTypeCode)
      End Get
      Set(ByVal value As MPTypeCode)
        ' Replaces only the low 24 bits and keeps the format and flag bits above them.
        Me._ImageAttribute = CType(
                (Me._ImageAttribute And (Not &HFFFFFFUI)) Or (CInt(value) And &HFFFFFF), UInteger
                                  )
      End Set
    End Property
  End Class

End Namespace
