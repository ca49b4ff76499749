Namespace Picture.Routinen.Drawing
''' <summary>
''' Error of the stereo views: a missing left or right picture, or two sizes.
''' </summary>
Public Class Exception3D
    Inherits Exception

    Public Enum ErrorType
        LeftImageMissing
        RightImageMissing
        ImageSize
    End Enum

    Public ReadOnly Type As ErrorType

    Public Sub New(ByVal message As String, ByVal type As ErrorType)
        MyBase.New(message)
        Me.Type = type
    End Sub
End Class
End Namespace
