Namespace Picture
    ''' <summary>
    ''' ICC-Profile, die das Programm selbst mitbringt.
    ''' </summary>
    Public Class ICCProfile
        ''' <summary>
        ''' Adobe RGB (1998) als ICC-v2-Monitorprofil ("mntr", "RGB ", PCS "XYZ "), aus den veröffentlichten Werten gebaut:
        ''' Primärfarben R 0.64/0.33, G 0.21/0.71, B 0.15/0.06, Weißpunkt D65 0.3127/0.3290, Gamma 563/256.
        ''' wtpt ist D65, rXYZ/gXYZ/bXYZ sind nach Bradford auf D50 angepasst; die drei TRC teilen sich eine Kurve.
        ''' </summary>
        Public Shared ReadOnly Property AdobeRGB() As Byte()
            Get
                ' Chromaticity becomes XYZ scaled to Y = 1; for D65 that gives about 0.9505, 1,
                ' 1.0891.
                Dim White() As Double = FromXY(0.3127, 0.329)
                ' Each inner array is one column (see Multiply and Solve), so the columns hold the
                ' XYZ of R, G and B in that order.
                Dim Primaries()() As Double = {FromXY(0.64, 0.33), FromXY(0.21, 0.71), FromXY(0.15, 0.06)}
                Dim Bradford()() As Double = {New Double() {0.8951, -0.7502, 0.0389}, New Double() {0.2664, 1.7135, -0.0685}, New Double() {-0.1614, 0.0367, 1.0296}}
                Dim D50() As Double = {0.9642, 1.0, 0.8249}
                ' Share holds the factor for each primary so that the scaled primary columns add
                ' up to White; scaling by it gives the rXYZ/gXYZ/bXYZ before adaptation.
                Dim Share() As Double = Solve(Primaries, White)
                Dim ConeWhite() As Double = Multiply(Bradford, White)
                Dim ConeD50() As Double = Multiply(Bradford, D50)

                Dim Blocks As New List(Of Byte())
                Blocks.Add(TextBlock("desc", 12, "Compatible with Adobe RGB (1998)", 78))
                Blocks.Add(TextBlock("text", 8, "No copyright, use freely", 0))
                Blocks.Add(XYZBlock(White))
                For i As Integer = 0 To 2
                    ' Each scaled primary goes into cone space, is scaled per channel by the ratio
                    ' of the D50 to the white cone response, and goes back through Solve, which
                    ' inverts the Bradford columns.
                    Dim Cone() As Double = Multiply(Bradford, New Double() {Primaries(i)(0) * Share(i), Primaries(i)(1) * Share(i), Primaries(i)(2) * Share(i)})
                    For k As Integer = 0 To 2
                        Cone(k) *= ConeD50(k) / ConeWhite(k)
                    Next
                    Blocks.Add(XYZBlock(Solve(Bradford, Cone)))
                Next
                ' The 14 bytes are the signature, 4 zero bytes, a count of 1 at byte 8 and one
                ' u8Fixed8 value at byte 12, so 563 means 563/256 ≈ 2.199.
                Dim Curve As New Binary(New Byte(13) {}, "BigEndian")
                Curve.setString(0, "curv")
                Curve.setInteger(8, 1)
                Curve.setUShort(12, 563US)
                Dim Gamma() As Byte = Curve.toArray()
                ' The same array instance is added three times; the loop below compares by
                ' reference, so it is stored once and all three TRC tags get its offset. Blocks
                ' must stay in the order of Names.
                Blocks.AddRange({Gamma, Gamma, Gamma})

                Dim Names() As String = {"desc", "cprt", "wtpt", "rXYZ", "gXYZ", "bXYZ", "rTRC", "gTRC", "bTRC"}
                ' Header (128) plus tag count (4) plus 12 bytes per tag gives 240 bytes before the
                ' first block.
                Dim Profile As New Binary(New Byte(128 + 4 + 12 * Names.Length - 1) {}, "BigEndian")
                Profile.setByte(8, 2) : Profile.setByte(9, &H10)
                Profile.setString(12, "mntrRGB XYZ ")
                Profile.setUShort(24, 1998US) : Profile.setUShort(26, 1US) : Profile.setUShort(28, 1US)
                Profile.setString(36, "acsp")
                For k As Integer = 0 To 2
                    Profile.setInteger(68 + 4 * k, Fixed(D50(k)))
                Next
                Profile.setInteger(128, Names.Length)
                ' Blocks are appended behind the tag table and each is padded to a multiple of 4,
                ' e.g. 123 bytes → 124.
                Dim Offset As Integer = 0
                For i As Integer = 0 To Names.Length - 1
                    If i = 0 OrElse Blocks(i) IsNot Blocks(i - 1) Then
                        Offset = Profile.Count
                        Profile.Add(Blocks(i))
                        Profile.Resize((Profile.Count + 3) And Not 3)
                    End If
                    Profile.setString(132 + 12 * i, Names(i))
                    Profile.setInteger(136 + 12 * i, Offset)
                    Profile.setInteger(140 + 12 * i, Blocks(i).Length)
                Next
                ' The size field at byte 0 is written last, once all blocks and padding are in.
                Profile.setInteger(0, Profile.Count)
                Return Profile.toArray()
            End Get
        End Property

        ''' <summary>
        ''' "desc" (Länge des ASCII-Texts an Byte 8, danach Unicode-/ScriptCode-Teil) oder "text"
        ''' </summary>
        Private Shared Function TextBlock(ByVal Signature As String, ByVal TextOffset As Integer, ByVal Text As String, ByVal Tail As Integer) As Byte()
            ' The array has TextOffset + Text.Length + Tail + 1 bytes; the extra zero byte ends
            ' the text. For "desc" that is 12 + 32 + 78 + 1 = 123 bytes.
            Dim b As New Binary(New Byte(TextOffset + Text.Length + Tail) {}, "BigEndian")
            b.setString(0, Signature)
            ' The count includes the ending zero, e.g. 33 for the 32-character description; "text"
            ' has no count field.
            If Tail > 0 Then b.setInteger(8, Text.Length + 1)
            b.setString(TextOffset, Text)
            Return b.toArray()
        End Function

        Private Shared Function XYZBlock(ByVal Value() As Double) As Byte()
            Dim b As New Binary(New Byte(19) {}, "BigEndian")
            b.setString(0, "XYZ ")
            For k As Integer = 0 To 2
                b.setInteger(8 + 4 * k, Fixed(Value(k)))
            Next
            Return b.toArray()
        End Function

        ''' <summary>s15Fixed16Number</summary>
        Private Shared Function Fixed(ByVal Value As Double) As Integer
            ' Rounds to 1/65536 steps: 1.0 → 65536, 0.9642 → 63190; negative values give negative
            ' integers.
            Return CInt(Math.Round(Value * 65536))
        End Function

        ''' <summary>XYZ mit Y = 1 aus der Normfarbwertanteilen x, y</summary>
        Private Shared Function FromXY(ByVal x As Double, ByVal y As Double) As Double()
            ' y must not be 0.
            Return New Double() {x / y, 1, (1 - x - y) / y}
        End Function

        ''' <summary>Matrix (als Spalten) mal Vektor</summary>
        Private Shared Function Multiply(ByVal Columns()() As Double, ByVal v() As Double) As Double()
            Dim r(2) As Double
            For k As Integer = 0 To 2
                ' Component k sums row k over the three columns.
                r(k) = Columns(0)(k) * v(0) + Columns(1)(k) * v(1) + Columns(2)(k) * v(2)
            Next
            Return r
        End Function

        ''' <summary>Löst Matrix (als Spalten) mal x = v nach der Cramerschen Regel</summary>
        Private Shared Function Solve(ByVal Columns()() As Double, ByVal v() As Double) As Double()
            Dim x(2) As Double
            For j As Integer = 0 To 2
                ' Clone is shallow, but only c(j) is replaced, so Columns stays unchanged; a zero
                ' determinant gives Infinity or NaN, not an exception.
                Dim c()() As Double = CType(Columns.Clone(), Double()())
                c(j) = v
                x(j) = Determinant(c) / Determinant(Columns)
            Next
            Return x
        End Function

        Private Shared Function Determinant(ByVal c()() As Double) As Double
            ' Cofactor expansion along the first column; the column-wise storage does not change
            ' the determinant.
            Return c(0)(0) * (c(1)(1) * c(2)(2) - c(1)(2) * c(2)(1)) -
                   c(0)(1) * (c(1)(0) * c(2)(2) - c(1)(2) * c(2)(0)) +
                   c(0)(2) * (c(1)(0) * c(2)(1) - c(1)(1) * c(2)(0))
        End Function
    End Class
End Namespace
