' Holds a color management module code for an ICC profile and turns it into a readable vendor
' name. The code is set by either constructor or the CMM property and kept in one field.
' Description reads that field each time it is called, compares it with codes decoded by
' StringCipher.Decode, and returns either the matching name or the raw code.
Namespace Picture.ColorProfile
    ''' <summary>
    ''' Class to define "Color Management Modules" for ICC Profiles
    ''' </summary>
    Public Class ColorManagementEngine

#Region "Sub New and Variables"
        ''' <summary>
        ''' 4 character CMM name
        ''' </summary>
        Private _CMM As String
        ''' <summary>
        ''' Initializes a new Class
        ''' </summary>
        Sub New()
            ' Uses the same decoded value that the first case of Description tests, so a default
            ' instance takes that first branch.
            _CMM = StringCipher.Decode("")
        End Sub
        ''' <summary>
        ''' Initializes a new Class setting the CMM ID
        ''' </summary>
        Sub New(ByVal ID As String)
            ' The ID is stored as given, with no length or content check. An unrecognized ID is
            ' echoed back unchanged by Description.
            _CMM = ID
        End Sub
#End Region

        ''' <summary>
        ''' The 4 character CMM name
        ''' </summary>
        Public Property CMM() As String
            Get
                Return _CMM
            End Get
            Set(ByVal value As String)
                ' Nothing is cached from the old value, so the next Description read reflects the
                ' new code at once.
                _CMM = value
            End Set
        End Property
        ''' <summary>
        ''' The english description of the CMM
        ''' </summary>
        Public ReadOnly Property Description() As String
            Get
                ' Cases are tested top to bottom and the first match wins. Each case value is
                ' decoded anew on every read.
                Select Case _CMM
                    ' Nothing is caught here, so a null code never reaches the Else branch.
                    Case Nothing, StringCipher.Decode("") : Return StringCipher.Decode("")
                    Case StringCipher.Decode("7ıɀ͕") : Return "Pantone (Formerly Colorobia)"
                    Case StringCipher.Decode("Eŀɏ͒") : Return "Codron (Formerly Color Gear)"
                    Case StringCipher.Decode("EŇɀ̈́") : Return "LogoSync"
                    Case StringCipher.Decode("Eœɒ͍") : Return "Lino"
                    Case StringCipher.Decode("Eųɲͭ") : Return "PhotoGear"
                    ' Several codes share one name, for example this case and the one above it,
                    ' and the pairs on the lines marked 55 to 56 and 64 to 65.
                    Case StringCipher.Decode("eųɲͭ") : Return "PhotoGear"
                    Case StringCipher.Decode("eűɥͭ") : Return "Melissa"
                    Case StringCipher.Decode("Gŀɏ͒") : Return "Colorgear"
                    Case StringCipher.Decode("AŅɋ̡") : Return "ColorGear"
                    Case StringCipher.Decode("BŅȢ̡") : Return "ColorBox"
                    Case StringCipher.Decode("Lŀɏ͌") : Return "Logo Color Processing"
                    Case StringCipher.Decode("LŇɏ̡") : Return "Logo Color Processing"
                    Case StringCipher.Decode("Oŀɏ͒") : Return "Onyx 3D Color Transform Cache"
                    Case StringCipher.Decode("hŠɯͲ") : Return "Ratio Link International"
                    Case StringCipher.Decode("HŪɬͮ") : Return "ColorNizer"
                    Case StringCipher.Decode("HŤɭ͒") : Return "Harlequin"
                    Case StringCipher.Decode("Iŀɏ͍") : Return "Light Source"
                    Case StringCipher.Decode("IŐɄ͕") : Return "Microsoft ICM 1.0"
                    Case StringCipher.Decode("Vńɏ͒") : Return "Nikon"
                    Case StringCipher.Decode("WŊɁ͂") : Return "Digital Data Cache"
                    ' The final character is appended with ChrW before decoding rather than
                    ' written inside the literal.
                    Case StringCipher.Decode("WŊɅ" & ChrW(&H34F)) : Return "Digital Data Cache"
                    Case StringCipher.Decode("QŀɁ͌") : Return "Myriad"
                    Case StringCipher.Decode("SŪɬ̡") : Return "Samsung"
                    Case StringCipher.Decode("~ŠȲ̱") : Return "Toshiba"
                    ' Fallback: any code not listed above is returned verbatim as its own
                    ' description.
                    Case Else : Return _CMM
                End Select
            End Get
        End Property
    End Class
End Namespace
