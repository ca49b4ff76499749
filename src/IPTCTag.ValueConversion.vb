' Converts IPTC tag values between the raw bytes held in mv_Value and typed values such as times,
' dates, 16-bit and 8-bit numbers and text. The readers parse fixed-width text fields out of
' mv_Value and fall back to an empty or default result when the bytes don't fit. The writers first
' turn a Date, UTCDateTime, number or Binary into text or bytes, and then overwrite mv_Value.
' setTime and setDate both hand their text to setString, which does the length cut and the
' character checks for every text value.
Imports System.Text
Imports RenraRia.Types
Imports System.Drawing.Imaging

#Region " IPTCTag "

Partial Public Class IPTCTag

#Region " Class Interface "

    ''' <summary>
    ''' The parse is chosen by byte count: 11 or more reads three two-character fields plus three
    ''' characters from offset 6, exactly 6 passes Int32.MaxValue in place of the offset part, and
    ''' any other length or a parse exception gives a default UTCDateTime.
    ''' </summary>
    Private Function getTime() As UTCDateTime
        Select Case mv_Value.Count
            Case Is >= 11
                Try
                    Return New UTCDateTime(
                        mv_Value.getString(0, 2),
                        mv_Value.getString(2, 2),
                        mv_Value.getString(4, 2),
                        mv_Value.getString(6, 3)
                    )
                Catch
                    Return New UTCDateTime()
                End Try
            Case 6
                Try
                    Return New UTCDateTime(
                        mv_Value.getString(0, 2),
                        mv_Value.getString(2, 2),
                        mv_Value.getString(4, 2),
                        Int32.MaxValue
                    )
                Catch
                    Return New UTCDateTime()
                End Try
            Case Else
                Return New UTCDateTime()
        End Select
    End Function

    ''' <summary>
    ''' Reads characters 0-3 as year, 4-5 as month and 6-7 as day. DateSerial rolls an out-of-range
    ''' month or day over into the next period, and a failed conversion returns Nothing, which is
    ''' Date.MinValue for a Date.
    ''' </summary>
    Private Function getDate() As Date
        Try
            Return DateSerial(
                mv_Value.getString(0, 4),
                mv_Value.getString(4, 2),
                mv_Value.getString(6, 2)
            )
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Stores a time as IIM text "HHMMSS+HHMM": from a UTCDateTime, a Date (local offset), text or a Binary.
    ''' </summary>
    Private Sub setTime(ByVal p_Value As Object)
        If TypeOf p_Value Is Date Then
            ' For example, 14:30:05 at +02:00 formats as "143005+02:00", and dropping the colon
            ' gives "143005+0200", which is exactly the 11 characters setString keeps.
            p_Value = CDate(p_Value).ToString("HHmmsszzz", Globalization.CultureInfo.InvariantCulture).Replace(":", "")
        ElseIf TypeOf p_Value Is UTCDateTime Then
            p_Value = p_Value.ToString
        End If
        setString(p_Value, 11, Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' Stores a date as IIM text "CCYYMMDD": from a Date, text a Date can be read from, other text or a Binary.
    ''' </summary>
    Private Sub setDate(ByVal p_Value As Object)
        ' Text that IsDate accepts is parsed by CDate under the current culture before it is
        ' reformatted; any other text goes to setString unchanged and is cut to 8 characters.
        If TypeOf p_Value Is Date OrElse (TypeOf p_Value Is String AndAlso IsDate(p_Value)) Then
            p_Value = CDate(p_Value).ToString("yyyyMMdd", Globalization.CultureInfo.InvariantCulture)
        End If
        setString(p_Value, 8, Nothing, Nothing)
    End Sub

    Private Sub setUShort(ByVal p_Value As Object, Optional ByVal p_Default As UInt16 = 0)
        ' Resizing first guarantees two bytes for every branch, including the default.
        mv_Value.Resize(2)
        If TypeOf p_Value Is Binary Then
            ' Binary value
            With CType(p_Value, Binary)
                ' A Binary of one byte or none falls through to the default rather than being
                ' read.
                If .Count > 1 Then
                    mv_Value.setUShort(0, .getUShort(0))
                    Exit Sub
                End If
            End With
        ElseIf IsNumeric(p_Value) Then
            ' Truncate value
            mv_Value.setUShort(0, CInt(p_Value) And &HFFFF)
            Exit Sub
        End If
        ' Default value
        mv_Value.setUShort(0, p_Default)
    End Sub

    Private Sub setByte(ByVal p_Value As Object, Optional ByVal p_Default As Byte = 0)
        mv_Value.Resize(1)
        If TypeOf p_Value Is Binary Then
            ' Binary value
            With CType(p_Value, Binary)
                ' An empty Binary falls through to the default.
                If .Count > 0 Then
                    mv_Value.setByte(.getByte(0))
                    Exit Sub
                End If
            End With
        ElseIf IsNumeric(p_Value) Then
            ' Truncate value
            mv_Value.setByte(0, CInt(p_Value) And &HFF)
            Exit Sub
        End If
        ' Default value
        mv_Value.setByte(0, p_Default)
    End Sub

    Private Sub setString( _
        ByVal p_Value As Object, _
        Optional ByVal p_MaxLength As Integer = -1, _
        Optional ByVal p_AllowedChars As String = Nothing, _
        Optional ByVal p_ForbiddenChars As String = Nothing _
    )
        Dim l_String As String
        Dim l_Length As Integer
        Dim l_Pos As Integer
        Dim l_CharNr As Integer

        If TypeOf p_Value Is Binary Then
            ' Binary value
            With CType(p_Value, Binary)
                l_Length = .Count
                ' A negative p_MaxLength means no limit, so the whole Binary is read.
                If l_Length > p_MaxLength AndAlso p_MaxLength > -1 Then
                    l_Length = p_MaxLength
                End If
                l_String = .getString(0, l_Length)
            End With
        ElseIf p_Value Is Nothing Then
            l_String = ""
        ElseIf TypeOf p_Value Is [String] Then
            If p_MaxLength < 0 Then
                p_MaxLength = CStr(p_Value).Length
            End If
            l_String = Left(CStr(p_Value), p_MaxLength)
        Else
            ' Tykes and non-string values
            Select Case True
                Case IsNumeric(p_Value), IsDate(p_Value)
                    l_String = p_Value.ToString
                    If l_String.Length > p_MaxLength And p_MaxLength > -1 Then
                        l_String = l_String.Substring(0, p_MaxLength)
                    End If
                Case Else
                    l_String = p_Value.ToString
                    If l_String.Length > p_MaxLength AndAlso p_MaxLength > -1 Then
                        l_String = Left(l_String, p_MaxLength)
                    End If
            End Select
        End If

        ' Any character outside p_AllowedChars empties the value and stores nothing; an empty
        ' string passes because the loop never runs.
        If Not String.IsNullOrEmpty(p_AllowedChars) Then
            For l_Pos = 0 To l_String.Length - 1
                Select Case p_AllowedChars.Contains(l_String.Substring(l_Pos, 1))
                    Case True
                    Case Else
                        mv_Value.Resize(0)
                        Exit Sub
                End Select
            Next l_Pos
        End If

        If Not String.IsNullOrEmpty(p_ForbiddenChars) Then
            For l_CharNr = 0 To p_ForbiddenChars.Length - 1
                ' If any p_ForbiddenChars character occurs in the string, the value is emptied and
                ' nothing is stored.
                Select Case l_String.Contains(p_ForbiddenChars.Substring(l_CharNr, 1))
                    Case True
                        mv_Value.Resize(0)
                        Exit Sub
                End Select
            Next l_CharNr
        End If

        ' Set new string
        mv_Value.Resize(mv_Value.GetCodedStringLen(l_String))
        mv_Value.setString(0, l_String, -1)
    End Sub

#Region " Tag Properties "

    Public Property BinaryValue() As Binary
        Get
            Return (mv_Value)
        End Get
        Set(ByVal p_Value As Binary)
            mv_Value = p_Value
            ' The byte order is set again on every assignment, so the stored value carries this
            ' order whatever the incoming Binary had.
            mv_Value.ByteOrder = "OŌ"
        End Set
    End Property

#End Region

#End Region

End Class

#End Region
