#Disable Warning IDE1006 ' Do not show naming style Warning

Namespace Types
''' <summary>
''' Gemeinsame Basis von Bruch_UINT und Bruch_INT (Brüche der EXIF-Typen RATIONAL und SRATIONAL).
''' </summary>
Public MustInherit Class Bruch : Implements ICloneable

    Public MustOverride Overloads Function ToString(ByVal reduce As Boolean) As String
    Public MustOverride Function ToDouble() As Double
    Public MustOverride Function ToStringEx(Optional ByVal reduce As Boolean = False) As String
    Public MustOverride Function Clone() As Object Implements ICloneable.Clone
    Public MustOverride Sub FractionReduce()
    Public MustOverride Function ReducedFraction() As Bruch
    Public MustOverride ReadOnly Property Sign() As Integer
    Public MustOverride Function IsInteger() As Boolean
    Public MustOverride Function toInteger() As Long

    ''' <summary>
    ''' Liest "Zähler/Nenner", eine ganze Zahl oder eine Dezimalzahl.
    ''' </summary>
    Public Shared Function TryParse(ByVal s As String, ByRef result As Bruch_UINT) As Boolean
        Dim num, den As Long
        If Not ParseParts(s, num, den) OrElse num < 0 OrElse den < 0 OrElse num > UInteger.MaxValue OrElse den > UInteger.MaxValue Then Return False
        result = New Bruch_UINT(CUInt(num), CUInt(den))
        Return True
    End Function

    ''' <summary>
    ''' Liest "Zähler/Nenner", eine ganze Zahl oder eine Dezimalzahl.
    ''' </summary>
    Public Shared Function TryParse(ByVal s As String, ByRef result As Bruch_INT) As Boolean
        Dim num, den As Long
        If Not ParseParts(s, num, den) OrElse Math.Abs(num) > Integer.MaxValue OrElse Math.Abs(den) > Integer.MaxValue Then Return False
        result = New Bruch_INT(CInt(num), CInt(den))
        Return True
    End Function

    Private Shared Function ParseParts(ByVal s As String, ByRef num As Long, ByRef den As Long) As Boolean
        If s Is Nothing Then Return False
        Dim inv = Globalization.CultureInfo.InvariantCulture
        Dim parts() As String = s.Trim.Split("/"c)
        Select Case parts.Length
            Case 2
                Return Long.TryParse(parts(0).Trim, Globalization.NumberStyles.Integer, inv, num) AndAlso _
                       Long.TryParse(parts(1).Trim, Globalization.NumberStyles.Integer, inv, den)
            Case 1
                If Long.TryParse(parts(0), Globalization.NumberStyles.Integer, inv, num) Then den = 1 : Return True
                Dim d As Decimal
                If Not Decimal.TryParse(parts(0), Globalization.NumberStyles.Float, inv, d) Then Return False
                den = 1
                Do While d <> Decimal.Truncate(d) AndAlso den < 1000000000
                    d *= 10 : den *= 10
                Loop
                If Math.Abs(d) > Long.MaxValue Then Return False
                num = CLng(Decimal.Round(d))
                Return True
        End Select
        Return False
    End Function

    ''' <summary>
    ''' Sucht in den Nachkommastellen (ohne "0,") eine sofort beginnende Periode und gibt sie zurück,
    ''' "" wenn keine gefunden wird. Gelesen werden höchstens maxLength Stellen; unter 5 gilt keine Periode.
    ''' Die letzte Stelle bleibt ungeprüft, da sie gerundet sein kann; andere Zeichen als Ziffern
    ''' (etwa der Punkt, der bei negativen Werten noch vorne steht) zählen nicht.
    ''' </summary>
    Protected Shared Function FindPeriod(ByVal digits As String, ByVal maxLength As Object) As String
        digits = Left(New String(digits.Where(AddressOf Char.IsDigit).ToArray()), CInt(maxLength))
        If digits.Length < 5 Then Return ""
        For p As Integer = 1 To digits.Length \ 2
            Dim ok As Boolean = True
            For i As Integer = p To digits.Length - 2
                If digits(i) <> digits(i Mod p) Then ok = False : Exit For
            Next
            If ok Then Return digits.Substring(0, p)
        Next
        Return ""
    End Function

End Class
End Namespace
