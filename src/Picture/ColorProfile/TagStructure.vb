Namespace Picture.ColorProfile
    ''' <summary>
    ''' One entry of the tag table with the values read from its data
    ''' </summary>
    Public Class TagStructure
        Public Name As ICCTag
        Public DataOffset As Integer
        Public DataLength As Integer
        Public Type As ICCTagType
        Public Value As New List(Of ICCData)
    End Class

    ''' <summary>
    ''' Type signature in the first 4 bytes of a tag's data
    ''' </summary>
    Public Class ICCTagType
        Private _Name As String
        Sub New(ByVal Signature As String)
            _Name = Signature
        End Sub
        Public ReadOnly Property Name() As String
            Get
                Return _Name
            End Get
        End Property
    End Class

    Public Class ICCData
        Public Description As String
        Public Value As Object
        Public Image As Bitmap
    End Class

    ''' <summary>
    ''' One record of a "mluc" structure: language (ISO 639), country (ISO 3166), length and offset of its UTF-16BE text
    ''' </summary>
    Public Class MultiLocalizedUnicodeEntry
        Private _Language, _Country, _Value As String
        ''' <param name="Offset">Position of the 12-byte record</param>
        ''' <param name="BaseOffset">Start of the "mluc" structure, the text offsets count from there</param>
        Sub New(ByVal Data As Binary, ByVal Offset As Integer, ByVal BaseOffset As Integer)
            _Language = Data.getASCIIZ(Offset, 2)
            _Country = Data.getASCIIZ(Offset + 2, 2)
            _Value = Text.Encoding.BigEndianUnicode.GetString(Data.getByteArray(BaseOffset + Data.getInteger(Offset + 8), Data.getInteger(Offset + 4)))
        End Sub
        Public ReadOnly Property Language() As String
            Get
                Return _Language
            End Get
        End Property
        Public ReadOnly Property Country() As String
            Get
                Return _Country
            End Get
        End Property
        Public ReadOnly Property Value() As String
            Get
                Return _Value
            End Get
        End Property
    End Class

    ''' <summary>
    ''' A "mluc" structure: signature, reserved, number of records, record size, records, texts
    ''' </summary>
    Public Class MultiLocalizedUnicodeType
        Private _Entries As New List(Of MultiLocalizedUnicodeEntry)

        ''' <summary>
        ''' Reads the structure at Offset and returns the position behind it
        ''' </summary>
        Public Function ReadEntries(ByVal Data As Binary, ByVal Offset As Integer) As Integer
            Dim Count As Integer = Data.getInteger(Offset + 8)
            Dim Size As Integer = Data.getInteger(Offset + 12)
            Dim EndPos As Integer = Offset + 16 + Count * Size
            For a As Integer = 0 To Count - 1
                Dim Pos As Integer = Offset + 16 + a * Size
                _Entries.Add(New MultiLocalizedUnicodeEntry(Data, Pos, Offset))
                EndPos = Math.Max(EndPos, Offset + Data.getInteger(Pos + 8) + Data.getInteger(Pos + 4))
            Next
            Return EndPos
        End Function

        ''' <summary>
        ''' The english text, else the first one
        ''' </summary>
        Public Function DefaultDescription() As String
            For Each o As MultiLocalizedUnicodeEntry In _Entries
                If o.Language = "en" Then Return o.Value
            Next
            If _Entries.Count > 0 Then Return _Entries(0).Value
            Return ""
        End Function
    End Class
End Namespace
