''' <summary>
''' IIM time value "HHMMSS+HHMM": hour, minute, second and the offset from UTC in hours
''' (Int32.MaxValue: no offset given).
''' </summary>
<DebuggerDisplay("UTCDateTime: {ToString}")> _
Public Class UTCDateTime
    ''' <summary>
    ''' Hour, Minute and Second hold the parsed parts; the parameterless constructor leaves them at
    ''' zero, so ToString then prints "000000" with no offset.
    ''' </summary>
    Public ReadOnly Hour As Integer
    Public ReadOnly Minute As Integer
    Public ReadOnly Second As Integer
    ''' <summary>
    ''' Int32.MaxValue stands for "no offset given": ToString tests for this exact value and then
    ''' leaves out the sign and the offset digits.
    ''' </summary>
    Public ReadOnly OffsetHours As Integer = Int32.MaxValue

    Public Sub New()
    End Sub

    Public Sub New(ByVal hour As String, ByVal minute As String, ByVal second As String, ByVal offsetHours As String)
        ' The offset text may carry a leading sign but nothing else, since AllowLeadingSign
        ' replaces the default styles and so rejects surrounding whitespace; for example "-5"
        ' becomes -5.
        Me.New(hour, minute, second, Integer.Parse(offsetHours, Globalization.NumberStyles.AllowLeadingSign, Globalization.CultureInfo.InvariantCulture))
    End Sub

    Public Sub New(ByVal hour As String, ByVal minute As String, ByVal second As String, ByVal offsetHours As Integer)
        Me.Hour = Integer.Parse(hour, Globalization.CultureInfo.InvariantCulture)
        Me.Minute = Integer.Parse(minute, Globalization.CultureInfo.InvariantCulture)
        Me.Second = Integer.Parse(second, Globalization.CultureInfo.InvariantCulture)
        ' Only the upper bounds are tested, after all three parts have been parsed; an hour of 24
        ' throws here, and the exception names the hour parameter whichever part failed.
        If Me.Hour > 23 OrElse Me.Minute > 59 OrElse Me.Second > 59 Then Throw New ArgumentOutOfRangeException(NameOf(hour))
        Me.OffsetHours = offsetHours
    End Sub

    ''' <summary>"HHMMSS+HHMM", or "HHMMSS" without an offset.</summary>
    Public Overrides Function ToString() As String
        Dim s As String = String.Format("{0:00}{1:00}{2:00}", Hour, Minute, Second)
        If OffsetHours = Int32.MaxValue Then Return s
        ' The offset is always written as whole hours followed by "00". For example 14:30:15 with
        ' offset -5 gives "143015" & "-" & "05" & "00" = "143015-0500".
        Return s & If(OffsetHours < 0, "-", "+") & Math.Abs(OffsetHours).ToString("00") & "00"
    End Function
End Class
