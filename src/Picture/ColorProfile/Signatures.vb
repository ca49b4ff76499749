' Shells of the ICC header's signature classes: filled by the issue "Canon CRW (CIFF) and ICC colour profiles".
Namespace Picture.ColorProfile
    Public Class ProfileClass
        Sub New(ByVal Signature As String)
            Throw New NotImplementedException()
        End Sub
        Public ReadOnly Property Description() As String
            Get
                Throw New NotImplementedException()
            End Get
        End Property
    End Class

    Public Class ColorSpace
        Sub New(ByVal Signature As String)
            Throw New NotImplementedException()
        End Sub
        Public ReadOnly Property Description() As String
            Get
                Throw New NotImplementedException()
            End Get
        End Property
    End Class

    Public Class FileSignature
        Sub New(ByVal Signature As String)
            Throw New NotImplementedException()
        End Sub
        Public ReadOnly Property Description() As String
            Get
                Throw New NotImplementedException()
            End Get
        End Property
    End Class

    Public Class PlatformSignature
        Sub New(ByVal Signature As String)
            Throw New NotImplementedException()
        End Sub
        Public ReadOnly Property Description() As String
            Get
                Throw New NotImplementedException()
            End Get
        End Property
    End Class

    Public Class Device
        Sub New(ByVal Signature As String)
            Throw New NotImplementedException()
        End Sub
        Public ReadOnly Property Description() As String
            Get
                Throw New NotImplementedException()
            End Get
        End Property
    End Class

    Public Class ProfileID
        Sub New(ByVal ID As String)
            Throw New NotImplementedException()
        End Sub
        Public ReadOnly Property Description() As String
            Get
                Throw New NotImplementedException()
            End Get
        End Property
    End Class

    Public Class ProfileFlags
        Sub New(ByVal Flags As UInteger)
            Throw New NotImplementedException()
        End Sub
        Public ReadOnly Property Description() As String
            Get
                Throw New NotImplementedException()
            End Get
        End Property
    End Class

    Public Class DeviceAttributes
        Sub New(ByVal Attributes As UInteger)
            Throw New NotImplementedException()
        End Sub
        Public ReadOnly Property Description() As String
            Get
                Throw New NotImplementedException()
            End Get
        End Property
    End Class

    Public Class RenderIntent
        Sub New(ByVal Intent As UInteger)
            Throw New NotImplementedException()
        End Sub
        Public ReadOnly Property Description() As String
            Get
                Throw New NotImplementedException()
            End Get
        End Property
    End Class
End Namespace
