' Shell: filled by the issue "Canon CRW (CIFF) and ICC colour profiles".
Namespace Picture
    Public Class ICCProfile
        Public Shared ReadOnly Property AdobeRGB() As Byte()
            Get
                Throw New NotImplementedException()
            End Get
        End Property
    End Class
End Namespace
