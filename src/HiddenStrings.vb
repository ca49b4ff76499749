' Stand-ins for the helpers that receive the program's hidden strings (ak.gw, StringCipher.Decode,
' TextResources.GetText, Localizer.Translate, NoTrans, DecodeText). The helpers themselves are not
' part of the project's files; each stand-in hands its argument back unchanged. They decode nothing.

''' <summary>Stand-in: hands the string back unchanged.</summary>
Public Class ak
    Public Shared Function gw(ByVal s As String) As String
        Return s
    End Function
End Class

''' <summary>Stand-in: hands the string back unchanged.</summary>
Public Class StringCipher
    Public Shared Function Decode(ByVal s As String) As String
        Return s
    End Function
End Class

''' <summary>Stand-in: hands the string back unchanged.</summary>
Public Class TextResources
    Public Shared Function GetText(ByVal s As String) As String
        Return s
    End Function
End Class

''' <summary>Stand-in: hands the string back unchanged.</summary>
Public Class Localizer
    Public Shared Function Translate(ByVal s As String) As String
        Return s
    End Function
End Class

''' <summary>Stand-ins: hand the string back unchanged.</summary>
Public Module HiddenStrings
    Public Function NoTrans(ByVal s As String) As String
        Return s
    End Function

    Public Function DecodeText(ByVal s As String) As String
        Return s
    End Function
End Module
