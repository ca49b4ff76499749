' Shells of the ICC tag types: filled by the issue "Canon CRW (CIFF) and ICC colour profiles".
Namespace Picture.ColorProfile
    Public Class TagStructure
        Public Name As ICCTag
        Public DataOffset As Integer
        Public DataLength As Integer
        Public Type As ICCTagType
        Public Value As New List(Of ICCData)
    End Class

    Public Class ICCTagType
        Sub New(ByVal Signature As String)
            Throw New NotImplementedException()
        End Sub
        Public ReadOnly Property Name() As String
            Get
                Throw New NotImplementedException()
            End Get
        End Property
    End Class

    Public Class ICCData
        Public Description As String
        Public Value As Object
        Public Image As Bitmap
    End Class

    Public Class MultiLocalizedUnicodeEntry
        Sub New(ByVal Data As Binary, ByVal Offset As Integer, ByVal BaseOffset As Integer)
            Throw New NotImplementedException()
        End Sub
        Public ReadOnly Property Language() As String
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public ReadOnly Property Country() As String
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public ReadOnly Property Value() As String
            Get
                Throw New NotImplementedException()
            End Get
        End Property
    End Class

    Public Class MultiLocalizedUnicodeType
        Public Function ReadEntries(ByVal Data As Binary, ByVal Offset As Integer) As Integer
            Throw New NotImplementedException()
        End Function
        Public Function DefaultDescription() As String
            Throw New NotImplementedException()
        End Function
    End Class
End Namespace
