' Helpers that receive the program's hidden strings (ak.gw, StringCipher.Decode,
' TextResources.GetText, Localizer.Translate, NoTrans, DecodeText). Each hands its argument back
' unchanged; they decode nothing.

''' <summary>Hands the string back unchanged.</summary>
Public Class ak
    Public Shared Function gw(ByVal s As String) As String
        Return s
    End Function
End Class

''' <summary>Hands the string back unchanged.</summary>
Public Class StringCipher
    Public Shared Function Decode(ByVal s As String) As String
        Return s
    End Function
End Class

''' <summary>Hands the string back unchanged.</summary>
Public Class TextResources
    Public Shared Function GetText(ByVal s As String) As String
        Return s
    End Function
End Class

''' <summary>Hands the string back unchanged.</summary>
Public Class Localizer
    Public Shared Function Translate(ByVal s As String) As String
        Return s
    End Function
End Class

''' <summary>Hand the string back unchanged.</summary>
Public Module HiddenStrings
    Public Function NoTrans(ByVal s As String) As String
        Return s
    End Function

    Public Function DecodeText(ByVal s As String) As String
        Return s
    End Function
End Module
