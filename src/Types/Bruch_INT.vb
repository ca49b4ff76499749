' Represents a fraction as a pair of Integer fields and converts it to and from Double values,
' strings and the unsigned Bruch_UINT variant. Constructors either store the pair as given or pass
' it through set_bruch, which moves a negative sign to the numerator and divides both parts by
' GCF. The Double constructor splits the value into a whole part and a remainder. It turns the
' remainder into a fraction via FindPeriod or decimal scaling, reduces it, and then folds the
' whole part back into the numerator. Formatting and conversion members read the fields directly,
' and several of them check for a zero denominator first.
#Disable Warning IDE1006 ' Do not show naming style Warning
#Disable Warning BC42303
#Disable Warning BC42301

Namespace Types
''' <summary>
''' The debugger shows the plain ToString form: numerator and denominator joined by the text for key
''' ".".
''' </summary>
<System.Diagnostics.DebuggerDisplay("Bruch_INT: {ToString}")> Public Class Bruch_INT : Inherits Bruch

    ''' <summary>
    ''' The defaults give the value zero as 0/1, and the parameterless constructor keeps them.
    ''' </summary>
    Private mv_Numerator As Integer = 0
    Private mv_Denominator As Integer = 1
    Public Sub New()

    End Sub
    Public Sub New(ByVal value As Integer)
        mv_Numerator = value
        mv_Denominator = 1
    End Sub

    ''' <summary>
    ''' Stores the pair unchanged, without reducing or moving the sign, so (2, -4) stays 2/-4.
    ''' </summary>
    Public Sub New(ByVal num As Integer, ByVal den As Integer)
        mv_Numerator = num
        mv_Denominator = den
    End Sub

    ''' <summary>
    ''' With reduce True the pair goes through set_bruch, so (3, -6) becomes -1/2; otherwise it is
    ''' stored as given.
    ''' </summary>
    Public Sub New(ByVal num As Integer, ByVal den As Integer, ByVal reduce As Boolean)
        Select Case reduce
            Case True : Me.set_bruch(num, den)
            Case Else
                With Me
                    .mv_Numerator = num
                    .mv_Denominator = den
                End With
        End Select
    End Sub

    ''' <summary>
    ''' Builds a mixed number. The fraction part is reduced first, then whole times the reduced
    ''' denominator is added: (2, 1, 3) gives 1/3 and then 2*3+1 = 7, so 7/3.
    ''' </summary>
    Public Sub New(ByVal whole As Integer, ByVal num As Integer, ByVal den As Integer)
        set_bruch(num, den)
        mv_Numerator = whole * mv_Denominator + mv_Numerator
    End Sub

    Public Sub New(ByVal value As Double)
        '1) Negative möglich?
        value = Math.Round(value, 8)
        ' Magnitudes beyond the Integer range return early and leave the default 0/1.
        If Math.Abs(value) > Integer.MaxValue Then Return
        '2) Deklarationen
        Dim _rest As Double, _len As Integer, _whole As Integer
        'Analysis dimension.
        _len = Len(value.ToString) ' Converted Double Value, reconverted as String! 
        ' Fix truncates toward zero, so -2.5 gives -2, and the remainder -0.5 keeps the sign of
        ' the value.
        _whole = Fix(value) ' e.x: 5.0 -> 5
        _rest = value - _whole ' Decimal Remainder (=rest)
        Select Case _rest
            Case Is = 0 : mv_Numerator = 0 : mv_Denominator = 1
            Case Else
                ' Mid skips the first two characters of the remainder text and passes at most
                ' eight characters. The second argument is the number of characters after the
                ' whole part in the value's text, but never less than 5.
                Dim _period As String = FindPeriod(Mid(_rest.ToString, 3, 8), _
                              IIf((_len - (_whole.ToString.Length + 1)) < 5, 5, (_len - (_whole.ToString.Length + 1))))
                ' A non-empty result is used as a repeating block: n digits d give d over 10^n −
                ' 1, so "3" gives 3/9.
                If _period.Length > 0 Then
                    mv_Denominator = CInt(Math.Pow(10, _period.Length)) - 1
                    mv_Numerator = Math.Sign(_rest) * CInt(_period)
                Else
                    ' Otherwise the remainder is rounded to the value's decimal digits and scaled
                    ' by ten to the number of characters after the first two; 0.25 gives 25/100.
                    _rest = Math.Round(_rest, _len - (_whole.ToString.Length + 1))
                    mv_Denominator = Math.Pow(10, (_rest.ToString.Length - 2))
                    mv_Numerator = _rest * mv_Denominator
                End If
        End Select
        ' Reducing before the whole part is added keeps the product below small: for 1.25, 25/100
        ' becomes 1/4, and then 4*1+1 gives 5/4.
        Me.set_bruch(mv_Numerator, mv_Denominator)
        Try
            ' Folds the whole part back in; the multiplication throws OverflowException when
            ' denominator times whole leaves the Integer range.
            mv_Numerator = (mv_Denominator * _whole) + mv_Numerator
        Catch e As OverflowException
            ' On overflow, the fraction part and the denominator are divided by 10, then 100, and
            ' so on, until the sum fits, giving up digits of the remainder.
            Dim _divisor As Integer = 10
            Do
                Try
                    ' Comparing with False means comparing with zero: once the divisor exceeds the
                    ' denominator, only the whole part is kept, as whole/1.
                    If (mv_Denominator \ _divisor) = False Then
                        mv_Numerator = _whole : mv_Denominator = 1 : Return
                    Else
                        mv_Numerator = (mv_Numerator \ _divisor) + ((mv_Denominator \ _divisor) * _whole)
                        mv_Denominator = (mv_Denominator \ _divisor) : Return
                    End If
                Catch e1 As OverflowException
                    ' The sum still overflowed, so the next power of ten is tried.
                    _divisor *= 10
                End Try
            Loop
        End Try
    End Sub


    ''' <summary>
    ''' Normalizes so the denominator is not negative and the fraction is reduced. A zero
    ''' denominator is kept; since GCF(a, 0) = |a|, a nonzero numerator then becomes ±1/0.
    ''' </summary>
    Private Sub set_bruch(ByVal a As Integer, ByVal b As Integer)
        Select Case b
            Case Is < 0
                With Me
                    .mv_Numerator = -a
                    .mv_Denominator = -b
                End With
            Case Else
                mv_Numerator = a
                mv_Denominator = b
        End Select
        Dim _gcf = GCF(mv_Numerator, mv_Denominator)
        Select Case _gcf > 1
            Case True
                mv_Numerator \= _gcf
                mv_Denominator \= _gcf
            Case Else
        End Select
    End Sub

    ''' <summary>
    ''' Euclid's algorithm on absolute values: (12, 18) runs 12,18 → 18,12 → 12,6 → 6,0 and returns
    ''' 6. GCF(0, 0) returns 0.
    ''' </summary>
    Public Shared Function GCF(ByVal a As Integer, ByVal b As Integer) As Integer
        a = Math.Abs(a)
        b = Math.Abs(b)

        Do While b <> 0
            Dim temp = a Mod b
            a = b
            b = temp
        Loop

        Return a
    End Function

    Public Overrides Function ToString(ByVal reduce As Boolean) As String ' Mit oder Ohne Kürzen.
        ' With reduce, both parts are divided by their GCF only for the output; the stored fields
        ' stay unchanged.
        Return If(reduce = False, mv_Numerator.ToString & TextResources.GetText(".") & mv_Denominator.ToString, (mv_Numerator \ GCF(mv_Numerator, mv_Denominator)).ToString & TextResources.GetText(".") & (mv_Denominator \ GCF(mv_Numerator, mv_Denominator)).ToString)
    End Function
    Public Overloads Overrides Function ToString() As String ' V. Objekt
        Return mv_Numerator.ToString & TextResources.GetText(".") & mv_Denominator.ToString
    End Function
    Public Overrides Function ToDouble() As Double ' Wichtig!
        ' A zero denominator, compared with False, yields 0.0 instead of a division.
        Return If(mv_Denominator = False, New Double, CDbl(mv_Numerator) / mv_Denominator)
    End Function
    ''' <summary>
    ''' Formats as a mixed number: the whole part, the text for "!", the leftover numerator, the
    ''' text for "." and the denominator. For -7/3, Fix(-2.33) gives whole -2 and the leftover is
    ''' |-7 - (-2*3)| = 1.
    ''' </summary>
    Public Overrides Function ToStringEx(Optional ByVal reduce As Boolean = False) As String
        Dim _num, _den, _whole As Integer, _gcf As Integer, _rest As Double
        Dim _s As String = TextResources.GetText("")
        ' A zero denominator skips the mixed form and falls through to the plain
        ' numerator/denominator text at the end.
        Select Case mv_Denominator
            Case Is <> False
                _gcf = 1
                Select Case reduce
                    Case True : _gcf = GCF(mv_Numerator, mv_Denominator)
                    Case Else
                End Select
                _num = mv_Numerator \ _gcf
                _den = mv_Denominator \ _gcf
                _rest = _num / _den
                _whole = Fix(_rest)
                Select Case _whole
                    Case Is <> 0 : _s = _whole.ToString
                End Select
                Select Case _den
                    Case Is <> 1
                        ' When the whole part is zero, the numerator is printed as is and keeps
                        ' its sign; otherwise the whole part carries the sign and the leftover is
                        ' taken as an absolute value.
                        _s &= TextResources.GetText("!") & If(_whole = 0, _num, Math.Abs(_num - (_whole * _den))).ToString
                        _s &= TextResources.GetText(".") & _den.ToString
                End Select
                ' Leading spaces are trimmed; if _s is still empty, the text for key "1" is
                ' returned.
                Select Case Len(_s)
                    Case Is > New Integer
                        Return LTrim(_s)
                    Case Else
                        Return TextResources.GetText("1")
                End Select
            Case Else
        End Select
        Return mv_Numerator.ToString & TextResources.GetText(".") & mv_Denominator.ToString
    End Function

    ''' <summary>Zähler</summary>
    Property Numerator As Integer
        Get
            Return mv_Numerator
        End Get
        Set(value As Integer)
            mv_Numerator = value
        End Set
    End Property
    ''' <summary>Nenner</summary>
    Property Denominator As Integer
        Get
            Return mv_Denominator
        End Get
        Set(value As Integer)
            mv_Denominator = value
        End Set
    End Property

    ''' <summary>
    ''' Copies the pair as stored, without reducing or normalizing the sign.
    ''' </summary>
    Public Overrides Function Clone() As Object
        Return New Bruch_INT(mv_Numerator, mv_Denominator)
    End Function
    ''' <summary>
    ''' Reduces in place and leaves the sign where it is, so 2/-4 becomes 1/-2.
    ''' </summary>
    Public Overrides Sub FractionReduce()
        Dim _gcf = GCF(mv_Numerator, mv_Denominator)

        mv_Numerator \= _gcf
        mv_Denominator \= _gcf
    End Sub
    Public Overrides Function ReducedFraction() As Bruch
        ' A zero denominator returns an unchanged copy, so 0/0 never reaches the division by a GCF
        ' of 0.
        Select Case mv_Denominator
            Case Is = False : Return New Bruch_INT(Me.Numerator, mv_Denominator)
            Case Else
        End Select
        Dim _gcf = GCF(mv_Numerator, mv_Denominator)
        Return New Bruch_INT(mv_Numerator \ _gcf, mv_Denominator \ _gcf)
    End Function
    Public Overrides ReadOnly Property Sign() As Integer
        Get
            ' Both signs are multiplied because the plain constructors may store a negative
            ' denominator: 1/-2 gives -1, -1/-2 gives 1, and a zero numerator gives 0.
            Return Math.Sign(Me.Numerator) * Math.Sign(Me.Denominator)
        End Get
    End Property

    Public Overrides Function IsInteger() As Boolean
        Select Case mv_Denominator
            Case Is = False : Return False
            Case Else
        End Select
        ' A zero denominator counts as not integral; otherwise exact division, such as 6/3, counts
        ' as integral.
        Return If(mv_Numerator Mod mv_Denominator = 0, True, False)
    End Function
    Public Overrides Function toInteger() As Long
        Select Case mv_Denominator
            ' Error code 1 marks a zero denominator and code 2 a fraction that does not divide
            ' evenly; otherwise the quotient is returned as a Long.
            Case Is = False : Throw New InvalidCastException(TextResources.GetText(""), 1)
            Case Else
        End Select
        Select Case mv_Numerator Mod mv_Denominator
            Case Is <> 0 : Throw New InvalidCastException(TextResources.GetText(""), 2)
            Case Else : Return mv_Numerator \ mv_Denominator
        End Select
    End Function

    ''' <summary>
    ''' Konvertiert die angegebene Expression in einen Bruch_INT Ausdruck.
    ''' </summary>
    ''' <returns>Bruch_Int</returns>
    Public Overloads Shared Narrowing Operator CType(ByVal value As Double) As Bruch_INT
        ' Delegates to the Double constructor, including its rounding and overflow fallback.
        Return New Bruch_INT(value)
    End Operator
    ''' <summary>
    ''' Konvertiert den angegebenen Bruch_INT Ausdruck in eine Bruch_UINT-Darstellung.
    ''' </summary>
    ''' <returns>Bruch_UINT</returns>
    Public Overloads Shared Narrowing Operator CType(ByVal value As Bruch_INT) As Bruch_UINT
        ' Rejects negative fractions with code 3. -1/-2 has Sign 1 and passes, and Math.Abs then
        ' turns it into 1/2.
        Select Case value.Sign
            Case Is >= 0
            Case Else : Throw New InvalidCastException(TextResources.GetText(""), 3)
        End Select
        Try
            Return New Bruch_UINT(Math.Abs(value.Numerator), Math.Abs(value.Denominator))
        Catch e As Exception
            ' Any failure, such as Math.Abs overflowing on Integer.MinValue, is rethrown as
            ' InvalidCastException with the original exception as inner exception.
            Throw New InvalidCastException(TextResources.GetText(""), e)
        End Try
    End Operator
    ''' <summary>
    ''' Konvertiert den angegebenen Bruch_UINT Ausdruck in eine Bruch_INT-Darstellung.
    ''' </summary>
    ''' <returns>Bruch_INT</returns>
    Public Overloads Shared Narrowing Operator CType(ByVal value As Bruch_UINT) As Bruch_INT
        Try
            ' A part above Integer.MaxValue fails the conversion to Integer, and that failure is
            ' wrapped in InvalidCastException.
            Return New Bruch_INT(value.Numerator, value.Denominator)
        Catch e As Exception
            Throw New InvalidCastException(TextResources.GetText(""), e)
        End Try
    End Operator
    ''' <summary>
    ''' Gibt den Bruch als String zurück.
    ''' </summary>
    ''' <returns>String</returns>
    Public Overloads Shared Widening Operator CType(ByVal value As Bruch_INT) As String
        ' Uses the unreduced ToString form.
        Return value.ToString
    End Operator
    ''' <summary>
    ''' Bildet den Value xy bzw. xy.(0) Value als Double-Value ab.
    ''' </summary>
    ''' <returns>Double</returns>
    Public Overloads Shared Widening Operator CType(ByVal value As Bruch_INT) As Double
        Return value.ToDouble
    End Operator

End Class
End Namespace
