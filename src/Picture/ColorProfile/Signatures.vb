Namespace Picture.ColorProfile
    ''' <summary>
    ''' Profile/device class of the header (bytes 12-15)
    ''' </summary>
    Public Class ProfileClass
        ''' <summary>
        ''' The constructor stores the profile/device class signature unchanged; nothing checks its
        ''' length or content.
        ''' </summary>
        Private _Signature As String
        Sub New(ByVal Signature As String)
            _Signature = Signature
        End Sub
        ''' <summary>
        ''' The english description of the profile class
        ''' </summary>
        Public ReadOnly Property Description() As String
            Get
                ' Only an exact match to one of the seven class codes is translated. For example,
                ' "abst" gives "Abstract profile", and any other value is returned exactly as
                ' stored.
                Select Case _Signature
                    Case "scnr" : Return "Input device profile"
                    Case "mntr" : Return "Display device profile"
                    Case "prtr" : Return "Output device profile"
                    Case "link" : Return "DeviceLink profile"
                    Case "spac" : Return "ColorSpace conversion profile"
                    Case "abst" : Return "Abstract profile"
                    Case "nmcl" : Return "Named colour profile"
                    Case Else : Return _Signature
                End Select
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Data colour space (bytes 16-19) or profile connection space (bytes 20-23)
    ''' </summary>
    Public Class ColorSpace
        ''' <summary>
        ''' The signature is kept exactly as passed. Several colour-space codes end in a space, so
        ''' "XYZ ", "Lab " and the like match only when that trailing space is kept.
        ''' </summary>
        Private _Signature As String
        Sub New(ByVal Signature As String)
            _Signature = Signature
        End Sub
        ''' <summary>
        ''' The english description of the colour space
        ''' </summary>
        Public ReadOnly Property Description() As String
            Get
                ' This Select Case has no Case Else, so a signature that matches none of these
                ' codes falls through to the multi-colour check below instead of returning at
                ' once.
                Select Case _Signature
                    Case "XYZ " : Return "CIEXYZ"
                    Case "Lab " : Return "CIELAB"
                    Case "Luv " : Return "CIELUV"
                    Case "YCbr" : Return "YCbCr"
                    Case "Yxy " : Return "CIEYxy"
                    Case "RGB " : Return "RGB"
                    Case "GRAY" : Return "Gray"
                    Case "HSV " : Return "HSV"
                    Case "HLS " : Return "HLS"
                    Case "CMYK" : Return "CMYK"
                    Case "CMY " : Return "CMY"
                End Select
                ' "2CLR" bis "FCLR": 2 bis 15 Farben
                If _Signature IsNot Nothing AndAlso _Signature.Length = 4 AndAlso _Signature.EndsWith("CLR") Then
                    ' The leading character's position in "23456789ABCDEF" is the colour count
                    ' minus 2. "5CLR" gives index 3 and "5 colour", and "FCLR" gives index 13 and
                    ' "15 colour". A leading character outside that list, such as "1", gives -1.
                    Dim n As Integer = "23456789ABCDEF".IndexOf(_Signature(0))
                    ' When n is -1 no text is built, and the code falls through to return the raw
                    ' signature.
                    If n > -1 Then Return String.Format("{0} colour", n + 2)
                End If
                ' This line is reached for every unmatched signature, including Nothing, which is
                ' returned as Nothing.
                Return _Signature
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Profile file signature (bytes 36-39), "acsp" in every profile
    ''' </summary>
    Public Class FileSignature
        ''' <summary>
        ''' The constructor stores the file signature exactly as passed.
        ''' </summary>
        Private _Signature As String
        Sub New(ByVal Signature As String)
            _Signature = Signature
        End Sub
        Public ReadOnly Property Description() As String
            Get
                ' Only the exact lowercase "acsp" is recognised. Any other value is echoed back,
                ' so the caller sees what the header actually contains.
                If _Signature = "acsp" Then Return "ICC profile"
                Return _Signature
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Primary platform (bytes 40-43)
    ''' </summary>
    Public Class PlatformSignature
        ''' <summary>
        ''' The constructor stores the primary-platform signature exactly as passed.
        ''' </summary>
        Private _Signature As String
        Sub New(ByVal Signature As String)
            _Signature = Signature
        End Sub
        Public ReadOnly Property Description() As String
            Get
                ' The match is exact, so "SGI " needs its trailing space to be recognised. Any
                ' code not listed is returned as stored.
                Select Case _Signature
                    Case "APPL" : Return "Apple Computer, Inc."
                    Case "MSFT" : Return "Microsoft Corporation"
                    Case "SGI " : Return "Silicon Graphics, Inc."
                    Case "SUNW" : Return "Sun Microsystems, Inc."
                    Case "TGNT" : Return "Taligent, Inc."
                    Case Else : Return _Signature
                End Select
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Device model (bytes 52-55): the manufacturer's own code
    ''' </summary>
    Public Class Device
        ''' <summary>
        ''' Device keeps no table of codes, because the model code is specific to each manufacturer.
        ''' </summary>
        Private _Signature As String
        Sub New(ByVal Signature As String)
            _Signature = Signature
        End Sub
        Public ReadOnly Property Description() As String
            Get
                ' The stored code is returned unchanged, whatever it contains.
                Return _Signature
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Profile ID (from byte 84), zero where it was not calculated
    ''' </summary>
    Public Class ProfileID
        ''' <summary>
        ''' The constructor stores the profile ID text as passed; this class never parses or
        ''' reformats it.
        ''' </summary>
        Private _ID As String
        Sub New(ByVal ID As String)
            _ID = ID
        End Sub
        Public ReadOnly Property Description() As String
            Get
                ' Only Nothing or empty text is reported as "Not calculated". Any other string is
                ' returned as is, so whoever builds this object decides how an uncalculated ID is
                ' represented.
                If String.IsNullOrEmpty(_ID) Then Return "Not calculated"
                Return _ID
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Profile flags (bytes 44-47): bit 0 embedded, bit 1 not to be used independently of the embedded colour data
    ''' </summary>
    Public Class ProfileFlags
        ''' <summary>
        ''' The constructor keeps the flags as one unsigned integer; Description tests single bits
        ''' of it.
        ''' </summary>
        Private _Flags As UInteger
        Sub New(ByVal Flags As UInteger)
            _Flags = Flags
        End Sub
        Public ReadOnly Property Description() As String
            Get
                ' Bit 0 selects the first phrase and bit 1 the second, and all higher bits are
                ' ignored. Flags of 3 give "Embedded, not independent", and 0 gives "Not embedded,
                ' independent".
                Return If((_Flags And 1UI) = 0, "Not embedded", "Embedded") & ", " &
                       If((_Flags And 2UI) = 0, "independent", "not independent")
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Device attributes (bits 0-3 of bytes 56-63): media reflective/transparency, glossy/matte, positive/negative, colour/black &amp; white
    ''' </summary>
    Public Class DeviceAttributes
        ''' <summary>
        ''' The constructor holds the attributes in a 32-bit UInteger, so the caller must pass the
        ''' part of the field that contains the low four bits.
        ''' </summary>
        Private _Attributes As UInteger
        Sub New(ByVal Attributes As UInteger)
            _Attributes = Attributes
        End Sub
        Public ReadOnly Property Description() As String
            Get
                ' Each of the low four bits picks one of two words, in order from bit 0 to bit 3,
                ' and higher bits are ignored. Attributes of 5 (bits 0 and 2 set) give
                ' "Transparency, Glossy, Negative, Colour"; 0 gives "Reflective, Glossy, Positive,
                ' Colour".
                Return If((_Attributes And 1UI) = 0, "Reflective", "Transparency") & ", " &
                       If((_Attributes And 2UI) = 0, "Glossy", "Matte") & ", " &
                       If((_Attributes And 4UI) = 0, "Positive", "Negative") & ", " &
                       If((_Attributes And 8UI) = 0, "Colour", "Black & white")
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Rendering intent (bytes 64-67)
    ''' </summary>
    Public Class RenderIntent
        ''' <summary>
        ''' The constructor stores the intent number unchanged, so values outside 0 to 3 are
        ''' accepted.
        ''' </summary>
        Private _Intent As UInteger
        Sub New(ByVal Intent As UInteger)
            _Intent = Intent
        End Sub
        Public ReadOnly Property Description() As String
            Get
                ' Values 0 to 3 have names. Any other value is returned as its decimal text, so 7
                ' gives "7".
                Select Case _Intent
                    Case 0UI : Return "Perceptual"
                    Case 1UI : Return "Media-relative colorimetric"
                    Case 2UI : Return "Saturation"
                    Case 3UI : Return "ICC-absolute colorimetric"
                    Case Else : Return _Intent.ToString
                End Select
            End Get
        End Property
    End Class
End Namespace
