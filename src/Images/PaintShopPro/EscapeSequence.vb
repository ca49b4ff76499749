' Describes one named text encoding: a display name, a short name, a code page number and an
' optional escape string. ToString returns Name, so an instance shows by that name wherever it is
' displayed as text.
Namespace Images.PaintShopPro
Public Class EscapeSequence

#Region " Private Structures "

#End Region

#Region " Private Variables "

#End Region

#Region " Constructors "

    ''' <summary>
    ''' Leaves the defaults in place: empty strings and a CodePage of -1.
    ''' </summary>
    Public Sub New()
    End Sub

    Public Sub New( _
        ByVal p_Name As String, _
        ByVal p_CodePage As Integer, _
        Optional ByVal p_Escape As String = "" _
    )
        Name = p_Name
        ' With no separate short name given, ShortName repeats the full name.
        ShortName = p_Name
        CodePage = p_CodePage
        Escape = p_Escape
    End Sub

    Public Sub New( _
        ByVal p_Name As String, _
        ByVal p_ShortName As String, _
        ByVal p_CodePage As Integer, _
        Optional ByVal p_Escape As String = "" _
    )
        Name = p_Name
        ShortName = p_ShortName
        CodePage = p_CodePage
        Escape = p_Escape
    End Sub

#End Region

#Region " Class Interface "

    Public Overrides Function ToString() As [String]
        Return (Name)
    End Function

#End Region

#Region " Class Properties "

    Public Name As String = ""
    Public ShortName As String = ""
    Public CodePage As Integer = -1

    Public Escape As String = ""

#End Region

End Class
End Namespace
