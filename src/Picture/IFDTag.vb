' Represents one TIFF/EXIF directory entry: a tag number, its TIFF value type, and a value. The
' value can be a scalar, an array, a string, a Binary buffer, a nested IFD or IFD array,
' MakerNotes or an embedded Tiff. The constructor and SetValue pass values through CastValue,
' which coerces them to the form the resolved ValueType expects and reports mismatches through
' Root.Error. Length, Width, IsOffset and DataLength together size the entry: the element count,
' the bytes per element, whether the data fits in the entry's four-byte value field, and how many
' bytes it needs in the external data area. Write then emits the value into a TiffStruct at
' ValueOffset or at a DataOffset the caller supplies, while Write2ByteArray builds a standalone
' byte image. Value and SetValue mark Root dirty, an embedded Tiff's IsChanged event is relayed
' the same way, and shared tables map tag numbers to their default value type and home directory.
Imports RenraRia.Types

Namespace Picture
<DebuggerDisplay("IFDTag({Tag}): Type={ValueType}, Length={Length}, OffsetType={IsOffset}")>
Partial Public Class IFDTag
    Implements ICloneable
    ''' <summary>
    ''' Tag number of this entry. GPS entries keep their GPSTag number in this same field, which is
    ''' why GPSName casts it back.
    ''' </summary>
    Public Tag As ExifTag = ExifTag.VersionID
    ''' <summary>
    ''' Resolved TIFF value type. CastValue, Length, Width and IsOffset all branch on it, so it must
    ''' be set before a value is cast.
    ''' </summary>
    Public ValueType As TIFF_IFDType = TIFF_IFDType.Unknown
    ''' <summary>
    ''' Owning directory, typed as Object. The error messages in CastValue and SetValue cast it to
    ''' IFD to read its name.
    ''' </summary>
    Public Parent As Object = Nothing
    ''' <summary>
    ''' Owning Tiff. While it is Nothing, dirty marking and error raising are skipped without any
    ''' report.
    ''' </summary>
    Public Root As Tiff = Nothing
    ''' <summary>
    ''' Position in the Write target of this entry's four-byte value field. Write puts inline data
    ''' or the data pointer here, and for MakerNotes, Binary and Tiff values it puts the count in
    ''' the four bytes before it.
    ''' </summary>
    Public ValueOffset As UInt32
    Public DirtyTag As Boolean = False
    ''' <summary>
    ''' Backing store for Value and InternValue. It holds a scalar, array, String, Binary, IFD,
    ''' IFD(), MakerNotes or Tiff, depending on how it was set.
    ''' </summary>
    Private mv_Value As Object
    ''' <summary>
    ''' True while IsChanged is subscribed to the Tiff held in mv_Value, so the Value setter knows
    ''' to unsubscribe before it replaces that Tiff.
    ''' </summary>
    Private DirtyHandler As Boolean = False

    ''' <summary>
    ''' Bare constructor used by Clone. It leaves Tag at VersionID, ValueType Unknown and the value
    ''' Nothing.
    ''' </summary>
    Public Sub New()
    End Sub
    ''' <summary>
    ''' Builds a tag and resolves its type first. An explicit TagType is used as given; otherwise
    ''' the type comes from GPSValueType or TiffValueType, depending on the parent IFD. The value is
    ''' cast only after that.
    ''' </summary>
    Public Sub New(ByVal TagNr As ExifTag, Optional ByVal Value As Object = Nothing, _
                   Optional ByVal RootTiff As Tiff = Nothing, Optional ByVal ParentIfd As IFD = Nothing, _
                   Optional ByVal TagType As TIFF_IFDType = TIFF_IFDType.Unknown)
        Me.Tag = TagNr
        ' TryCast to the parameter's own type acts only as a not-Nothing test; a missing root
        ' leaves Root unset.
        If Not TryCast(RootTiff, Tiff) Is Nothing Then Root = RootTiff
        Parent = ParentIfd
        ' A nested IFD passed as the value is adopted: it gets this tag as its Parent and, when a
        ' root is given, the same root, so its own writes and dirty marks reach the same Tiff.
        If Not TryCast(Value, IFD) Is Nothing Then
            Dim ifd1 As IFD = CType(Value, IFD)
            If Not TryCast(RootTiff, Tiff) Is Nothing Then ifd1.Root = RootTiff
            ifd1.Parent = Me
            ifd1 = Nothing
        End If
        ' Only TagType values 1 through 13 are taken as given. Unknown, or anything outside that
        ' range, makes the constructor look the type up from the tag number instead.
        If TagType > 0 And TagType < 14 Then
            Me.ValueType = TagType
        Else
            If Not TryCast(ParentIfd, IFD) Is Nothing Then
                ' The parent IFD's Name picks the lookup table. The first case label sends the tag
                ' number to the GPS table, and any other name sends it to the general TIFF table.
                Select Case ParentIfd.Name
                    Case ""
                        Me.ValueType = GPSValueType(CType(TagNr, GPSTag))
                        If Me.ValueType = TIFF_IFDType.Unknown Then
                            ' An unknown tag is reported with error &H80040014, but construction
                            ' continues with ValueType Unknown. CastValue will then reject any
                            ' value that is not a container or Nothing.
                            If Not TryCast(Root, Tiff) Is Nothing Then Root.Error.Raise(&H80040014, "", "", "未知 EXIF 标记： " & Tag.ToString())
                        End If
                    Case Else
                        Me.ValueType = TiffValueType(TagNr)
                        If Me.ValueType = TIFF_IFDType.Unknown Then
                            If Not TryCast(Root, Tiff) Is Nothing Then Root.Error.Raise(&H80040014, "", "", "未知 EXIF 标记： " & Tag.ToString())
                        End If
                End Select
            Else
                ' With no parent IFD, the general TIFF table is always used.
                Me.ValueType = TiffValueType(TagNr)
                If Me.ValueType = TIFF_IFDType.Unknown Then
                    If Not TryCast(Root, Tiff) Is Nothing Then Root.Error.Raise(&H80040014, "", "", "未知 EXIF 标记： " & Tag.ToString())
                End If
            End If
        End If
        ' Casting has to follow type resolution because CastValue branches on ValueType.
        mv_Value = CastValue(Value)
    End Sub

    ''' <summary>
    ''' Coerces a value to the form ValueType expects and returns it. When no conversion applies, it
    ''' reports error &amp;H8004000F and returns Nothing. Value is declared ByRef but is never
    ''' reassigned.
    ''' </summary>
    Private Function CastValue(ByRef Value As Object) As Object
        ' Container objects and Nothing pass through unchanged whatever ValueType says, so an IFD
        ' under a LONG pointer tag is kept as an IFD.
        If TypeOf Value Is IFD Then Return Value
        If TypeOf Value Is IFD() Then Return Value
        If TypeOf Value Is MakerNotes Then Return Value
        If TypeOf Value Is Tiff Then Return Value
        If Value Is Nothing Then Return Value
        Select Case ValueType
            Case TIFF_IFDType.BYTE, TIFF_IFDType.UNDEFINED
                ' BYTE and UNDEFINED accept a single Byte or a Byte array. Any other type except
                ' Binary falls through to the error at the end.
                If TypeOf Value Is Byte Then Return Value
                If TypeOf Value Is Byte() Then Return Value
                ' A Binary is unpacked by size: 0 bytes give Nothing, 1 byte gives a single Byte,
                ' and more give a Byte array. For example, a 3-byte Binary becomes a three-element
                ' Byte().
                If TypeOf Value Is Binary Then
                    Dim tmp As Binary = CType(Value, Binary)
                    Select Case tmp.Count
                        Case 0 : Return Nothing
                        Case 1 : Return tmp.getByte(0)
                    End Select
                    Return tmp.getByteArray(-1, -1)
                End If
            Case TIFF_IFDType.ASCIIZ
                ' ASCIIZ accepts only a String; a number given here reaches the error at the end.
                If TypeOf Value Is String Then Return Value
            Case TIFF_IFDType.SHORT
                ' SHORT keeps a UInt16 array as it is. Anything else goes through a runtime
                ' conversion, so 70000 or -1 overflows, the exception is swallowed, and the value
                ' reaches the error below.
                If TypeOf Value Is UInt16() Then Return Value
                Try
                    Return CType(Value, UInt16)
                Catch
                End Try
            Case TIFF_IFDType.LONG
                ' Unlike the other numeric branches, LONG catches only InvalidCastException. An
                ' overflow such as -1 therefore propagates out of CastValue to the caller.
                If TypeOf Value Is UInt32() Then Return Value
                Try
                    Return CUInt(Value)
                Catch ex As InvalidCastException
                    ' The only non-numeric value LONG keeps is a Binary under the IPTCNAA tag; any
                    ' other Binary under LONG is reported.
                    If TypeOf Value Is Binary AndAlso Tag = ExifTag.IPTCNAA Then Return Value
                End Try
            Case TIFF_IFDType.RATIONAL
                ' RATIONAL keeps Bruch_UINT values and Bruch_UINT arrays as they are.
                If TypeOf Value Is Bruch_UINT Then Return Value
                If TypeOf Value Is Bruch_UINT() Then Return Value
                If TypeOf Value Is Bruch_INT Then
                    ' A signed fraction is converted component by component. A negative numerator
                    ' or denominator makes CUInt fail, the exception is swallowed, and the value
                    ' reaches the error.
                    Dim tmp As Bruch_INT = CType(Value, Bruch_INT)
                    Try
                        Return New Bruch_UINT(CUInt(tmp.Numerator), CUInt(tmp.Denominator))
                    Catch
                    End Try : tmp = Nothing
                ElseIf TypeOf Value Is Int32 OrElse TypeOf Value Is UInt32 OrElse _
                    TypeOf Value Is UInt16 OrElse TypeOf Value Is Int16 Then
                    ' Integer types become a fraction through the one-argument Bruch_UINT
                    ' constructor. A negative Int32 or Int16 fails CUInt and is reported.
                    Try
                        Return New Bruch_UINT(CUInt(Value))
                    Catch
                    End Try
                ElseIf TypeOf Value Is String Then
                    Dim Rtn As Bruch_UINT = Nothing
                    ' A string is parsed with Bruch.TryParse. On failure Nothing is returned
                    ' directly, without the error report the other failures get.
                    If Bruch.TryParse(CStr(Value), Rtn) Then Return Rtn
                    Return Nothing
                End If
            Case TIFF_IFDType.SBYTE
                ' SBYTE keeps an SByte array. A scalar outside -128..127, such as 200, overflows
                ' the conversion and is reported.
                If TypeOf Value Is SByte() Then Return Value
                Try
                    Return CType(Value, SByte)
                Catch
                End Try
            Case TIFF_IFDType.SSHORT
                ' SSHORT keeps an Int16 array. A scalar such as 40000 overflows Int16 and is
                ' reported.
                If TypeOf Value Is Int16() Then Return Value
                Try
                    Return CType(Value, Int16)
                Catch
                End Try
            Case TIFF_IFDType.SLONG
                ' SLONG keeps an Int32 array. A value beyond Int32 range, such as a UInt32 above
                ' 2147483647, is reported.
                If TypeOf Value Is Int32() Then Return Value
                Try
                    Return CInt(Value)
                Catch
                End Try
            Case TIFF_IFDType.SRATIONAL
                ' SRATIONAL mirrors RATIONAL with signed components. A Bruch_UINT whose numerator
                ' exceeds Int32.MaxValue fails CInt and is reported.
                If TypeOf Value Is Bruch_INT Then Return Value
                If TypeOf Value Is Bruch_INT() Then Return Value
                If TypeOf Value Is Bruch_UINT Then
                    Try
                        Dim tmp As Bruch_UINT = CType(Value, Bruch_UINT)
                        Return New Bruch_INT(CInt(tmp.Numerator), CInt(tmp.Denominator))
                    Catch : End Try
                ElseIf TypeOf Value Is Int32 OrElse TypeOf Value Is UInt32 OrElse _
                    TypeOf Value Is UInt16 OrElse TypeOf Value Is Int16 Then
                    Try
                        Return New Bruch_INT(CInt(Value))
                    Catch
                    End Try
                ElseIf TypeOf Value Is String Then
                    Dim Rtn As Bruch_INT = Nothing
                    ' A failed parse returns Nothing here too, without raising an error.
                    If Bruch.TryParse(CStr(Value), Rtn) Then Return Rtn
                    Return Nothing
                End If
        End Select
        ' Reached by every value no branch returned: the types FLOAT, DOUBLE and SUBIFD, the type
        ' Unknown, and any input that could not be converted. The message names the Tiff, the
        ' parent IFD, the tag, the numeric type and the actual type name; the CType on Parent
        ' requires Parent to be an IFD.
        If Not TryCast(Root, Tiff) Is Nothing Then _
            Root.Error.Raise(&H8004000F, "路 " & TiffName() & " ： ", Me.GetType().Name & "： ", _
                "IFD： " & CType(Parent, IFD).Name & "， " & Tag.ToString() & "， 类型： " & CStr(CUInt(ValueType)) & "； 实际类型： " & TypeName(Value))
        ' With no root, a mismatch goes unreported and the tag simply holds Nothing.
        Return Nothing
    End Function

    ''' <summary>
    ''' Raw access to the value. It bypasses CastValue and never marks Root dirty, and its setter
    ''' adjusts input only while the tag is ASCIIZ.
    ''' </summary>
    Public Property InternValue() As Object
        Get
            Return mv_Value
        End Get
        Set(ByVal value As Object)
            ' The adjustments below apply only while ValueType is ASCIIZ; for any other type the
            ' value is stored unchanged by the final assignment.
            If ValueType = TIFF_IFDType.ASCIIZ Then
                Select Case True
                    Case value Is Nothing
                        mv_Value = Nothing
                        Exit Property
                    Case TypeOf value Is String
                        Dim str As String = CStr(value)
                        ' One trailing null char is stripped, so "ab" & vbNullChar is stored as
                        ' "ab", and Length later counts the terminator back in. A string without a
                        ' trailing null falls through to the final assignment unchanged.
                        If str.Length > 0 AndAlso str.EndsWith(vbNullChar) Then
                            mv_Value = str.Substring(0, str.Length - 1)
                            Exit Property
                        End If
                        str = Nothing
                    ' An IFD assigned while the tag is ASCIIZ turns the tag into a SUBIFD and is
                    ' stored as is.
                    Case TypeOf value Is IFD
                        mv_Value = value
                        ValueType = TIFF_IFDType.SUBIFD
                        Exit Property
                    Case TypeOf value Is Tiff
                        ' The handler on a previously stored Tiff is unhooked before the new one
                        ' is hooked. The Try absorbs the cast failure when mv_Value is no longer a
                        ' Tiff.
                        If DirtyHandler Then
                            Try
                                RemoveHandler CType(mv_Value, Tiff).IsChanged, AddressOf IsChanged
                            Catch
                            End Try
                        End If
                        mv_Value = value
                        ' Hooks IsChanged so edits inside the embedded Tiff mark Root dirty.
                        ' DirtyHandler is left as it was on this path.
                        AddHandler CType(mv_Value, Tiff).IsChanged, AddressOf IsChanged
                End Select
            End If
            ' Reached for every type other than ASCIIZ, for strings without a trailing null, for
            ' Tiff values and for any other input; cases that exited earlier never get here.
            mv_Value = value
        End Set
    End Property

    ''' <summary>
    ''' Public value. The getter returns the stored object; the setter marks Root dirty and stores
    ''' most input without casting it.
    ''' </summary>
    Public Property Value() As Object
        Get
            Return mv_Value
        End Get
        Set(ByVal value As Object)
            ' Drops the subscription to the previously stored Tiff before anything is replaced.
            ' DirtyHandler is cleared only when unhooking succeeds.
            If DirtyHandler Then
                Try
                    RemoveHandler CType(mv_Value, Tiff).IsChanged, AddressOf IsChanged
                    DirtyHandler = False
                Catch
                End Try
            End If
            ' Every assignment marks the root dirty, even one that stores an equal value.
            If Not TryCast(Root, Tiff) Is Nothing Then Root.Dirty = True
            If ValueType = TIFF_IFDType.ASCIIZ Then
                Dim str As String = CType(value, String)
                ' For ASCIIZ, a non-empty string ending in a null char is routed through
                ' CastValue, which returns a String unchanged, and the setter exits. Other strings
                ' and all non-ASCIIZ values are stored as given further down.
                If Not value Is Nothing AndAlso str.Length > 0 AndAlso Right(CStr(value), 1) = vbNullChar Then mv_Value = CastValue(value) : Exit Property
                str = Nothing
            End If
            Dim tmp As Tiff = TryCast(value, Tiff)
            ' A Tiff value gets IsChanged hooked so its edits mark this tag's root dirty, and
            ' DirtyHandler records the subscription for the next assignment.
            If Not tmp Is Nothing Then AddHandler CType(value, Tiff).IsChanged, AddressOf IsChanged : DirtyHandler = True
            mv_Value = value
        End Set
    End Property

    ''' <summary>
    ''' Handler for the embedded Tiff's IsChanged event; it only forwards the change as Root.Dirty.
    ''' </summary>
    Private Sub IsChanged()
        Dim tmp As Tiff = TryCast(Root, Tiff)
        If Not tmp Is Nothing Then Root.Dirty = True
    End Sub

    ''' <summary>
    ''' Replaces the whole value after casting it to ValueType. Unlike the Value setter, it leaves
    ''' the Tiff event subscription as it is.
    ''' </summary>
    Public Sub SetValue(ByVal Value As Object)
        If Not TryCast(Root, Tiff) Is Nothing Then Root.Dirty = True
        mv_Value = CastValue(Value)
    End Sub

    ''' <summary>
    ''' Replaces one element of an array value. Calls with Nothing, with an array, or with an index
    ''' outside 0 to Length()-1 are ignored; for example, Index 3 on a three-element array does
    ''' nothing.
    ''' </summary>
    Public Sub SetValue(ByVal Value As Object, ByVal Index As Int32)
        If Value Is Nothing Then Exit Sub
        If Information.IsArray(Value) Then Exit Sub
        If Index < 0 Then Exit Sub
        If Index >= Length() Then Exit Sub
        ' When the stored value is an array, the element is cast and written in place. An element
        ' type mismatch throws inside Array.SetValue and is reported. Root is not marked dirty on
        ' this path.
        Dim tmp As Array = TryCast(mv_Value, Array)
        If Not tmp Is Nothing Then
            Try
                tmp.SetValue(CastValue(Value), Index)
            Catch
                If Not TryCast(Root, Tiff) Is Nothing Then _
                    Root.Error.Raise(&H8004000F, "路 " & TiffName() & " ： ", Me.GetType().Name & "： ", _
                        "IFD： " & CType(Parent, IFD).Name & "， " & Tag.ToString() & "， 类型： " & CStr(CUInt(ValueType)) & "； 实际类型： " & TypeName(Value))
            End Try : tmp = Nothing : Exit Sub
        Else
            ' A non-array value is replaced as a whole. Because a scalar has Length 1, index 0 on
            ' a scalar tag acts like SetValue(Value).
            mv_Value = CastValue(Value)
        End If
    End Sub

    ''' <summary>
    ''' True when the value does not fit in the entry's four-byte value field and must be stored
    ''' elsewhere, with a pointer to it.
    ''' </summary>
    Public Function IsOffset() As Boolean
        ' Nested IFDs always go out of line; MakerNotes, Binary and Tiff values go out of line
        ' once they exceed four bytes.
        If TypeOf mv_Value Is IFD Then
            Return True
        ElseIf TypeOf mv_Value Is IFD() Then
            Return True
        ElseIf TypeOf mv_Value Is MakerNotes Then
            Dim tmp As MakerNotes = CType(mv_Value, MakerNotes) : Return tmp.DataLength > 4
        ElseIf TypeOf mv_Value Is Binary Then
            Dim tmp As Binary = CType(mv_Value, Binary) : Return tmp.Count > 4
        ElseIf TypeOf mv_Value Is Tiff Then
            Return CType(mv_Value, Tiff).DataLength > 4
        End If
        ' For plain data, the test is whether count times element size exceeds 4: BYTE with 5
        ' elements, SHORT with 3 (6 bytes) and LONG with 2 (8 bytes) all go out of line. ASCIIZ
        ' counts the terminator, so "abc" (4) fits and "abcd" (5) does not. RATIONAL, SRATIONAL
        ' and DOUBLE take 8 bytes per element, so they always go out of line.
        Select Case ValueType
            Case TIFF_IFDType.BYTE, TIFF_IFDType.SBYTE, TIFF_IFDType.UNDEFINED
                Return Length() > 4
            Case TIFF_IFDType.ASCIIZ
                Return Length() > 4
            Case TIFF_IFDType.SHORT, TIFF_IFDType.SSHORT
                Return Length() > 2
            Case TIFF_IFDType.LONG, TIFF_IFDType.SLONG, TIFF_IFDType.FLOAT, TIFF_IFDType.SUBIFD
                Return Length() > 1
            Case TIFF_IFDType.RATIONAL, TIFF_IFDType.SRATIONAL, TIFF_IFDType.DOUBLE
                Return True
        End Select : Return False
    End Function

    ''' <summary>
    ''' True for any .NET array, IFD() and Byte() included.
    ''' </summary>
    Public Function IsArray() As Boolean
        Return TypeOf mv_Value Is Array
    End Function

    ''' <summary>
    ''' Number of values, as written into the TIFF count field.
    ''' </summary>
    Public Function Length() As UInt32
        Select Case ValueType
            Case TIFF_IFDType.BYTE, TIFF_IFDType.SHORT, TIFF_IFDType.LONG, _
                TIFF_IFDType.RATIONAL, TIFF_IFDType.SBYTE, TIFF_IFDType.UNDEFINED, _
                TIFF_IFDType.SSHORT, TIFF_IFDType.SLONG, TIFF_IFDType.SRATIONAL, _
                TIFF_IFDType.FLOAT, TIFF_IFDType.DOUBLE, TIFF_IFDType.SUBIFD
                ' For numeric types an empty value counts 0 and an array counts its elements. A
                ' scalar or a Binary continues past this Select.
                If mv_Value Is Nothing Then Return 0
                If IsArray() Then Return CUInt(CType(mv_Value, Array).Length)
            Case TIFF_IFDType.ASCIIZ
                ' A string counts its characters plus the null terminator: "abc" gives 4, and
                ' Nothing gives 0. The stored value must be a String, or something CStr can
                ' convert.
                If mv_Value Is Nothing Then Return 0 Else Return CUInt(CStr(mv_Value).Length + 1)
            Case Else
                ' Unknown and the remaining types count 1 for any value that is not Nothing.
                If mv_Value Is Nothing Then Return 0
                Return 1
        End Select
        ' A Binary under a numeric type is counted in elements of that type, rounding up: 5 bytes
        ' give 5 BYTEs, 3 SHORTs, 2 LONGs or 1 RATIONAL. Any other scalar counts 1.
        If TypeOf mv_Value Is Binary Then
            Dim tmp As Binary = CType(mv_Value, Binary)
            Select Case ValueType
                Case TIFF_IFDType.BYTE, TIFF_IFDType.SBYTE, TIFF_IFDType.UNDEFINED
                    Return CUInt(tmp.Count)
                Case TIFF_IFDType.ASCIIZ
                    Return CUInt(tmp.Count + 1)
                Case TIFF_IFDType.SHORT, TIFF_IFDType.SSHORT
                    Return CUInt((tmp.Count + 1) >> 1)
                Case TIFF_IFDType.LONG, TIFF_IFDType.SLONG, TIFF_IFDType.FLOAT, TIFF_IFDType.SUBIFD
                    Return CUInt((tmp.Count + 3) >> 2)
                Case TIFF_IFDType.RATIONAL, TIFF_IFDType.SRATIONAL, TIFF_IFDType.DOUBLE
                    Return CUInt((tmp.Count + 7) >> 3)
            End Select : Return CUInt(tmp.Count)
        End If : Return 1
    End Function

    ''' <summary>
    ''' Bytes per element for plain data, or the padded total size for container values. DataLength
    ''' and Write2ByteArray build their sizes from it.
    ''' </summary>
    Public Function Width() As UInt32
        If TypeOf mv_Value Is IFD Then
            ' Adding v And 1 appends one byte when the size is odd, so a 13-byte IFD takes 14 and
            ' the next block starts on an even offset.
            Dim v As UInt32 = CType(mv_Value, IFD).DataLength : v += v And 1UI : Return v
        End If
        If TypeOf mv_Value Is MakerNotes Then
            ' MakerNotes are padded to an even size in the same way.
            Dim v As UInt32 = CType(mv_Value, MakerNotes).DataLength : v += v And 1UI : Return v
        End If
        ' An IFD array needs one four-byte pointer per IFD plus the IFDs themselves, the same
        ' layout Write produces. Two IFDs of 20 and 30 bytes give 50 + 8 = 58; this sum is not
        ' padded.
        If TypeOf mv_Value Is IFD() Then
            Width = 0 : Dim Ifds() As IFD = CType(mv_Value, IFD())
            For i As Int32 = 0 To Ifds.GetUpperBound(0)
                Width += CType(mv_Value, IFD())(i).DataLength()
            Next : Return Width + CUInt(Ifds.Length * 4)
        End If
        If TypeOf mv_Value Is Binary Then
            Dim tmp As Binary = CType(mv_Value, Binary)
            ' A Binary of at most four bytes fits inline and needs no external bytes. A larger one
            ' is padded to an even size, so 7 bytes give 8.
            If tmp.Count <= 4 Then Return 0
            Dim byteCount As UInt32 = CUInt(tmp.Count)
            Return byteCount + (byteCount And 1UI)
        End If
        If TypeOf mv_Value Is Tiff Then
            ' An embedded Tiff is sized by its DataLength, padded to even.
            Dim v As UInt32 = CUInt(CType(mv_Value, Tiff).DataLength) : v += v And 1UI : Return v
        End If
        ' Plain types give the TIFF element size. ASCIIZ counts one byte per character, and
        ' Unknown also gives 1.
        Select Case ValueType
            Case TIFF_IFDType.BYTE, TIFF_IFDType.SBYTE, TIFF_IFDType.UNDEFINED : Return 1
            Case TIFF_IFDType.ASCIIZ : Return 1
            Case TIFF_IFDType.SHORT, TIFF_IFDType.SSHORT : Return 2
            Case TIFF_IFDType.LONG, TIFF_IFDType.SLONG, TIFF_IFDType.FLOAT, TIFF_IFDType.SUBIFD : Return 4
            Case TIFF_IFDType.RATIONAL, TIFF_IFDType.SRATIONAL, TIFF_IFDType.DOUBLE : Return 8
        End Select : Return 1
    End Function

    ''' <summary>
    ''' Bytes this tag needs in the external data area, already padded to an even count.
    ''' </summary>
    Public Function DataLength() As UInt32
        Select Case True
            Case TypeOf mv_Value Is IFD, TypeOf mv_Value Is IFD(), TypeOf mv_Value Is Binary, _
                TypeOf mv_Value Is MakerNotes, TypeOf mv_Value Is Tiff
                ' Container values report their Width, which already includes padding and is 0 for
                ' an inline Binary.
                Return Width()
            ' Plain data that fits inline falls through to Return Nothing, which is 0 for a UInt32
            ' result.
            Case Else : If IsOffset() Then
                    Dim w As UInt32 = Width()
                    Dim l As UInt32 = Length()
                    ' Out-of-line plain data needs Width × Length rounded up to even: three SHORTs
                    ' give 6, and the string "abcdef" gives 7, padded to 8.
                    w *= l : w += w And 1UI : Return w
                End If
        End Select : Return Nothing
    End Function

    ''' <summary>
    ''' Writes the value into Target. Inline data goes at ValueOffset and out-of-line data at
    ''' DataOffset; for nested IFDs, MakerNotes and large Tiff values, a pointer to DataOffset is
    ''' also written at ValueOffset. The caller must reserve DataLength() bytes at DataOffset.
    ''' </summary>
    Public Sub Write(ByRef Target As TiffStruct, ByVal DataOffset As UInt32)
        If TypeOf mv_Value Is String Then
            ' Strings are written with an explicit terminator and a count of length + 1, matching
            ' Length(). IsOffset decides between the data area and the inline field.
            If IsOffset() Then
                Target.Write(ValueType, DataOffset, CStr(mv_Value) & vbNullChar, CUInt(CStr(mv_Value).Length + 1))
            Else
                Target.Write(ValueType, ValueOffset, CStr(mv_Value) & vbNullChar, CUInt(CStr(mv_Value).Length + 1))
            End If
        Else
            If TypeOf mv_Value Is Array Then
                ' An empty array writes nothing at all.
                If CType(mv_Value, Array).Length > 0 Then
                    If TypeOf mv_Value Is IFD() Then
                        Dim Ifds() As IFD = CType(mv_Value, IFD())
                        Dim LastIndex As Int32 = Ifds.GetUpperBound(0)
                        Select Case LastIndex
                            ' A single IFD: ValueOffset gets a pointer to DataOffset, and the IFD
                            ' itself is written there.
                            Case 0
                                Target.WriteLONG(ValueOffset, DataOffset)
                                Dim Ifd0 As IFD = CType(mv_Value, IFD())(0)
                                Ifd0.Write(Target, DataOffset) : Ifd0 = Nothing
                            Case Is > -1
                                ' Several IFDs (LastIndex is at least 1 here, since Case 0 matched
                                ' first): a pointer table of four bytes per IFD goes at
                                ' DataOffset, followed by the IFDs back to back. With DataOffset
                                ' 100 and two IFDs, the pointers sit at 100 and 104, the first IFD
                                ' at 108, and the second at 108 plus the first's DataLength.
                                Dim pointerOffset As UInt32 = DataOffset
                                DataOffset += CUInt((LastIndex + 1) * 4)
                                For i As Int32 = 0 To Ifds.GetUpperBound(0)
                                    Target.WriteLONG(pointerOffset, DataOffset) : pointerOffset += 4UI
                                    Dim subIfd As IFD = CType(mv_Value, IFD())(i)
                                    subIfd.Write(Target, DataOffset) : DataOffset += subIfd.DataLength : subIfd = Nothing
                                Next
                        End Select : Ifds = Nothing
                    ElseIf IsOffset() Then : Target.Write(ValueType, DataOffset, mv_Value, Length())
                    Else : Target.Write(ValueType, ValueOffset, mv_Value, Length())
                    End If
                End If
            Else
                ' TypeOf ... Is Object is False only for Nothing, which goes to the last two
                ' branches with a Nothing value.
                If TypeOf mv_Value Is Object Then
                    If TypeOf mv_Value Is IFD Then
                        ' A single nested IFD is written at DataOffset, and its address goes into
                        ' the inline value field.
                        Target.WriteLONG(ValueOffset, DataOffset)
                        Dim Ifd1 As IFD = CType(mv_Value, IFD) : Ifd1.Write(Target, DataOffset) : Ifd1 = Nothing
                    ElseIf TypeOf mv_Value Is MakerNotes Then
                        ' MakerNotes longer than four bytes put their length in the four bytes
                        ' before ValueOffset, a pointer in the value field, and the data at
                        ' DataOffset. Shorter MakerNotes are written directly into the value
                        ' field.
                        Dim Dat As MakerNotes = CType(mv_Value, MakerNotes) : Dim Wert As UInt32 = Dat.DataLength
                        If Wert > 4 Then
                            Target.WriteLONG(ValueOffset - 4UI, Wert) : Target.WriteLONG(ValueOffset, DataOffset) : Dat.Write(Target, DataOffset)
                        Else
                            Dat.Write(Target, ValueOffset)
                        End If
                        Dat = Nothing
                    ElseIf TypeOf mv_Value Is Binary Then
                        Dim Bin As Binary = CType(mv_Value, Binary)
                        ' A Binary over four bytes is written as raw bytes at DataOffset, and its
                        ' element count from Length, which depends on ValueType, goes into the
                        ' count field. Otherwise the bytes go inline at ValueOffset.
                        If Bin.Count > 4 Then
                            Target.Write(TIFF_IFDType.BYTE, DataOffset, Bin.getByteArray(0, -1), CUInt(Bin.Count))
                            Target.WriteLONG(ValueOffset - 4UI, Length())
                        Else
                            Target.Write(TIFF_IFDType.BYTE, ValueOffset, Bin.getByteArray(0, -1), CUInt(Bin.Count))
                        End If
                        Bin = Nothing
                    ElseIf TypeOf mv_Value Is Tiff Then
                        ' An embedded Tiff is written as its raw bytes. Over four bytes, the
                        ' length and a pointer go into the entry and the bytes go to DataOffset;
                        ' otherwise the bytes go inline.
                        Dim Dat As Tiff = CType(mv_Value, Tiff) : Dim Wert As UInt32 = CUInt(Dat.DataLength)
                        If Dat.DataLength > 4 Then
                            Target.WriteLONG(ValueOffset - 4UI, Wert) : Target.WriteLONG(ValueOffset, DataOffset)
                            Target.Write(TIFF_IFDType.BYTE, DataOffset, Dat.Data().getByteArray(0, -1), Wert)
                        Else
                            Target.Write(TIFF_IFDType.BYTE, ValueOffset, Dat.Data().getByteArray(0, -1), Wert)
                        End If : Dat = Nothing
                    ElseIf IsOffset() Then : Target.Write(ValueType, DataOffset, mv_Value, Length())
                    Else : Target.Write(ValueType, ValueOffset, mv_Value, Length())
                    End If
                ElseIf IsOffset() Then : Target.Write(ValueType, DataOffset, mv_Value, Length())
                Else : Target.Write(ValueType, ValueOffset, mv_Value, Length())
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Serializes only the value into a new byte array, in Root's byte order. Nested IFDs appear as
    ''' their ReadAddress pointers rather than their contents. Any exception, including one from a
    ''' missing Root, yields an empty array.
    ''' </summary>
    Public Function Write2ByteArray() As Byte()
        Try
            Dim dat As New TiffStruct() : dat.ByteOrder = Root.ByteOrder
            Dim valueCount As UInt32 = Length()
            ' The buffer starts at count × element size, so 3 SHORTs give 6 bytes. The branches
            ' below resize it where the value's own size differs.
            dat.Resize(valueCount * Width)
            ' VarType sorts the value: Object for class instances, values above VariantType.Array
            ' for typed arrays (the array flag plus the element type), String for strings, and the
            ' scalar codes for everything else.
            Select Case VarType(mv_Value)
                Case VariantType.Object
                    If TypeOf mv_Value Is IFD Then
                        ' A single IFD is represented by the four-byte address it was read from.
                        dat.Resize(4) : dat.WriteLONG(0, CType(mv_Value, IFD).ReadAddress)
                    ElseIf TypeOf mv_Value Is MakerNotes Then
                        ' MakerNotes get a buffer of their own DataLength and write themselves at
                        ' offset 0. A Binary returns its bytes directly, bypassing the buffer.
                        Dim Dat2 As MakerNotes = CType(mv_Value, MakerNotes) : dat.Resize(Dat2.DataLength) : Dat2.Write(dat, 0) : Dat2 = Nothing
                    ElseIf TypeOf mv_Value Is Binary Then : Return CType(mv_Value, Binary).getByteArray(0, -1)
                    Else : dat.Write(ValueType, 0, mv_Value, valueCount)
                    End If
                Case Is > VariantType.Array
                    Select Case True
                        ' An empty array leaves the buffer at zero length, and that becomes the
                        ' result.
                        Case CType(mv_Value, Array).Length <= 0
                        Case TypeOf mv_Value Is IFD()
                            Dim Ifds() As IFD = CType(mv_Value, IFD())
                            Select Case Ifds.GetUpperBound(0)
                                ' One IFD gives one pointer; several give a table of four-byte
                                ' ReadAddress values, so three IFDs give 12 bytes.
                                Case 0 : dat.Resize(4) : Dim Ifd1 As IFD = CType(mv_Value, IFD())(0) : dat.WriteLONG(0, Ifd1.ReadAddress) : Ifd1 = Nothing
                                Case Is > -1
                                    Dim pointerOffset As UInt32 = 0
                                    dat.Resize(CUInt(Ifds.Length * 4))
                                    For i As Int32 = 0 To Ifds.GetUpperBound(0)
                                        Dim subIfd As IFD = CType(mv_Value, IFD())(i)
                                        dat.WriteLONG(pointerOffset, subIfd.ReadAddress) : pointerOffset += 4UI : subIfd = Nothing
                                    Next
                            End Select : Ifds = Nothing
                        ' Other typed arrays are written as ValueType elements, with the count
                        ' taken from Length.
                        Case Else : dat.Write(ValueType, 0, mv_Value, valueCount)
                    End Select
                Case VariantType.String
                    ' Strings are written with their terminator, length + 1 bytes.
                    dat.Write(ValueType, 0, CStr(mv_Value) & vbNullChar, CUInt(CStr(mv_Value).Length + 1))
                Case Else
                    ' Scalars are written as a single element of ValueType.
                    dat.Write(ValueType, 0, mv_Value, valueCount)
            End Select : Return dat.Data().getByteArray(0, -1)
        Catch
            ' Any failure during serialization is returned as an empty array instead of an
            ' exception.
            Return New Byte() {}
        End Try
    End Function

    ''' <summary>
    ''' Names the tag by reading its number as a GPSTag, for entries in the GPS directory.
    ''' </summary>
    Public Function GPSName() As String
        Return CType(Tag, GPSTag).ToString()
    End Function

    ''' <summary>
    ''' Default TIFF value type for each listed tag number. Unlisted tags return Unknown, which the
    ''' constructor reports as an unknown EXIF tag unless an explicit TagType was passed.
    ''' </summary>
    Public Shared Function TiffValueType(ByVal TagNr As ExifTag) As TIFF_IFDType
        Select Case TagNr
            Case ExifTag.VersionID : Return TIFF_IFDType.UNDEFINED
            Case ExifTag.InterOperabilityIndex : Return TIFF_IFDType.ASCIIZ
            Case ExifTag.InterOperabilityVersion : Return TIFF_IFDType.UNDEFINED
            Case ExifTag.NewSubfileType : Return TIFF_IFDType.LONG
            Case ExifTag.SubfileType : Return TIFF_IFDType.SHORT
            Case ExifTag.ImageWidth : Return TIFF_IFDType.LONG
            Case ExifTag.ImageLength : Return TIFF_IFDType.LONG
            Case ExifTag.BitsPerSample : Return TIFF_IFDType.SHORT
            Case ExifTag.Compression : Return TIFF_IFDType.SHORT
            Case ExifTag.PhotometricInterpretation : Return TIFF_IFDType.SHORT
            Case ExifTag.Thresholding : Return TIFF_IFDType.SHORT
            Case ExifTag.CellWidth : Return TIFF_IFDType.SHORT
            Case ExifTag.CellLength : Return TIFF_IFDType.SHORT
            Case ExifTag.FillOrder : Return TIFF_IFDType.SHORT
            Case ExifTag.DocumentName : Return TIFF_IFDType.ASCIIZ
            Case ExifTag.ImageDescription : Return TIFF_IFDType.ASCIIZ
            Case ExifTag.Make : Return TIFF_IFDType.ASCIIZ
            Case ExifTag.Model : Return TIFF_IFDType.ASCIIZ
            Case ExifTag.StripOffsets : Return TIFF_IFDType.LONG
            Case ExifTag.Orientation : Return TIFF_IFDType.SHORT
            Case ExifTag.SamplesperPixel : Return TIFF_IFDType.SHORT
            Case ExifTag.RowsperStrip : Return TIFF_IFDType.LONG
            Case ExifTag.StripByteCounts : Return TIFF_IFDType.LONG
            Case ExifTag.MinSampleValue : Return TIFF_IFDType.SHORT
            Case ExifTag.MaxSampleValue : Return TIFF_IFDType.SHORT
            Case ExifTag.XResolution : Return TIFF_IFDType.RATIONAL
            Case ExifTag.YResolution : Return TIFF_IFDType.RATIONAL
            Case ExifTag.PlanarConfiguration : Return TIFF_IFDType.SHORT
            Case ExifTag.PageName : Return TIFF_IFDType.ASCIIZ
            Case ExifTag.XPosition : Return TIFF_IFDType.RATIONAL
            Case ExifTag.YPosition : Return TIFF_IFDType.RATIONAL
            Case ExifTag.FreeOffsets : Return TIFF_IFDType.LONG
            Case ExifTag.FreeByteCounts : Return TIFF_IFDType.LONG
            Case ExifTag.GrayResponseUnit : Return TIFF_IFDType.SHORT
            Case ExifTag.GrayResponseCurve : Return TIFF_IFDType.SHORT
            Case ExifTag.T4Options : Return TIFF_IFDType.LONG
            Case ExifTag.T6Options : Return TIFF_IFDType.LONG
            Case ExifTag.ResolutionUnit : Return TIFF_IFDType.SHORT
            Case ExifTag.PageNumber : Return TIFF_IFDType.SHORT
            Case ExifTag.TransferFunction : Return TIFF_IFDType.SHORT
            Case ExifTag.Software : Return TIFF_IFDType.ASCIIZ
            Case ExifTag.DateTime : Return TIFF_IFDType.ASCIIZ
            Case ExifTag.Artist : Return TIFF_IFDType.ASCIIZ
            Case ExifTag.HostComputer : Return TIFF_IFDType.ASCIIZ
            Case ExifTag.Predictor : Return TIFF_IFDType.SHORT
            Case ExifTag.WhitePoint : Return TIFF_IFDType.RATIONAL
            Case ExifTag.PrimaryChromaticities : Return TIFF_IFDType.RATIONAL
            Case ExifTag.ColorMap : Return TIFF_IFDType.SHORT
            Case ExifTag.HalftoneHints : Return TIFF_IFDType.SHORT
            Case ExifTag.TileWidth : Return TIFF_IFDType.LONG
            Case ExifTag.TileLength : Return TIFF_IFDType.LONG
            Case ExifTag.TileOffsets : Return TIFF_IFDType.LONG
            Case ExifTag.TileByteCounts : Return TIFF_IFDType.SHORT
            Case ExifTag.SubIFDS : Return TIFF_IFDType.LONG
            Case ExifTag.InkSet : Return TIFF_IFDType.SHORT
            Case ExifTag.InkNames : Return TIFF_IFDType.ASCIIZ
            Case ExifTag.NumberOfInks : Return TIFF_IFDType.SHORT
            Case ExifTag.DotRange : Return TIFF_IFDType.LONG
            Case ExifTag.TargetPrinter : Return TIFF_IFDType.ASCIIZ
            Case ExifTag.ExtraSamples : Return TIFF_IFDType.SHORT
            Case ExifTag.SampleFormat : Return TIFF_IFDType.SHORT
            Case ExifTag.SMinSampleValue : Return TIFF_IFDType.UNDEFINED
            Case ExifTag.SMaxSampleValue : Return TIFF_IFDType.UNDEFINED
            Case ExifTag.TransferRange : Return TIFF_IFDType.SHORT
            Case ExifTag.ClipPath : Return TIFF_IFDType.BYTE
            Case ExifTag.Indexed : Return TIFF_IFDType.SHORT
            Case ExifTag.OPIProxy : Return TIFF_IFDType.SHORT
            Case ExifTag.JPEGProc : Return TIFF_IFDType.SHORT
            Case ExifTag.JPEGInterchangeFormat : Return TIFF_IFDType.LONG
            Case ExifTag.JPEGInterchangeFormatLength : Return TIFF_IFDType.LONG
            Case ExifTag.JPEGRestartInterval : Return TIFF_IFDType.SHORT
            Case ExifTag.JPEGLossLessPredictors : Return TIFF_IFDType.SHORT
            Case ExifTag.JPEGPointTransforms : Return TIFF_IFDType.SHORT
            Case ExifTag.JPEGQTables : Return TIFF_IFDType.LONG
            Case ExifTag.JPEGDCTables : Return TIFF_IFDType.LONG
            Case ExifTag.JPEGACTables : Return TIFF_IFDType.LONG
            Case ExifTag.YCbCrCoefficients : Return TIFF_IFDType.RATIONAL
            Case ExifTag.YCbCrSubSampling : Return TIFF_IFDType.SHORT
            Case ExifTag.YCbCrPositioning : Return TIFF_IFDType.SHORT
            Case ExifTag.ReferenceBlackWhite : Return TIFF_IFDType.LONG
            Case ExifTag.XMP : Return TIFF_IFDType.BYTE
            Case ExifTag.RelatedImageFileFormat : Return TIFF_IFDType.ASCIIZ
            Case ExifTag.RelatedImageWidth : Return TIFF_IFDType.SHORT
            Case ExifTag.RelatedImageHeight : Return TIFF_IFDType.SHORT
            Case ExifTag.Rating : Return TIFF_IFDType.SHORT
            Case ExifTag.RatingPercent : Return TIFF_IFDType.SHORT
            Case ExifTag.MSThumbnail : Return TIFF_IFDType.BYTE
            Case ExifTag.MSThumbnailCompression : Return TIFF_IFDType.SHORT
            Case ExifTag.MSThumbnailXResolution : Return TIFF_IFDType.RATIONAL
            Case ExifTag.MSThumbnailYResolution : Return TIFF_IFDType.RATIONAL
            Case ExifTag.MSResolutionUnit : Return TIFF_IFDType.SHORT
            Case ExifTag.MSInterOperabilityIndex : Return TIFF_IFDType.ASCIIZ
            Case ExifTag.MSInterOperabilityVersion : Return TIFF_IFDType.UNDEFINED
            Case ExifTag.ImageID : Return TIFF_IFDType.ASCIIZ
            Case ExifTag.Copyright : Return TIFF_IFDType.ASCIIZ
            Case ExifTag.ExposureTime : Return TIFF_IFDType.RATIONAL
            Case ExifTag.FNumber : Return TIFF_IFDType.RATIONAL
            ' IPTCNAA is typed LONG here, and CastValue makes a special case so that a Binary
            ' value for this tag is kept.
            Case ExifTag.IPTCNAA : Return TIFF_IFDType.LONG
            Case ExifTag.IPTCNAA2 : Return TIFF_IFDType.LONG
            Case ExifTag.PhotoshopSettings : Return TIFF_IFDType.BYTE
            ' Pointer tags are LONG. When such a tag holds an IFD, CastValue passes it through and
            ' Write emits a pointer to it.
            Case ExifTag.ExifIFDPointer : Return TIFF_IFDType.LONG
            Case ExifTag.ICCProfile : Return TIFF_IFDType.UNDEFINED
            Case ExifTag.ExposureProgram : Return TIFF_IFDType.SHORT
            Case ExifTag.SpectralSensitivity : Return TIFF_IFDType.ASCIIZ
            Case ExifTag.GPSInfoIFDPointer : Return TIFF_IFDType.LONG
            Case ExifTag.ISOSpeedRatings : Return TIFF_IFDType.SHORT
            Case ExifTag.OECF : Return TIFF_IFDType.UNDEFINED
            Case ExifTag.TimeZoneOffset : Return TIFF_IFDType.SSHORT
            Case ExifTag.SensitivityType : Return TIFF_IFDType.SHORT
            Case ExifTag.StandardOutputSensitivity : Return TIFF_IFDType.LONG
            Case ExifTag.RecommendedExposureIndex : Return TIFF_IFDType.LONG
            Case ExifTag.ISOSpeed : Return TIFF_IFDType.LONG
            Case ExifTag.ISOSpeedLatitudeyyy : Return TIFF_IFDType.LONG
            Case ExifTag.ISOSpeedLatitudezzz : Return TIFF_IFDType.LONG
            Case ExifTag.ExifVersion : Return TIFF_IFDType.UNDEFINED
            Case ExifTag.DateTimeOriginal : Return TIFF_IFDType.ASCIIZ
            Case ExifTag.DateTimeDigitized : Return TIFF_IFDType.ASCIIZ
            Case ExifTag.ComponentsConfiguration : Return TIFF_IFDType.UNDEFINED
            Case ExifTag.CompressedBitsPerPixel : Return TIFF_IFDType.RATIONAL
            Case ExifTag.ShutterSpeedValue : Return TIFF_IFDType.SRATIONAL
            Case ExifTag.ApertureValue : Return TIFF_IFDType.RATIONAL
            Case ExifTag.BrightnessValue : Return TIFF_IFDType.SRATIONAL
            Case ExifTag.ExposureBiasValue : Return TIFF_IFDType.SRATIONAL
            Case ExifTag.MaxApertureValue : Return TIFF_IFDType.RATIONAL
            Case ExifTag.SubjectDistance : Return TIFF_IFDType.RATIONAL
            Case ExifTag.MeteringMode : Return TIFF_IFDType.SHORT
            Case ExifTag.LightSource : Return TIFF_IFDType.SHORT
            Case ExifTag.Flash : Return TIFF_IFDType.SHORT
            Case ExifTag.FocalLength : Return TIFF_IFDType.RATIONAL
            Case ExifTag.FlashEnergy : Return TIFF_IFDType.RATIONAL
            Case ExifTag.SecurityClassification : Return TIFF_IFDType.ASCIIZ
            Case ExifTag.ImageHistory : Return TIFF_IFDType.ASCIIZ
            Case ExifTag.SubjectArea : Return TIFF_IFDType.SHORT
            ' MakerNotes is typed UNDEFINED, but a MakerNotes object value skips the type check in
            ' CastValue and is sized and written through its own DataLength.
            Case ExifTag.MakerNotes : Return TIFF_IFDType.UNDEFINED
            Case ExifTag.UserComment : Return TIFF_IFDType.UNDEFINED
            Case ExifTag.SubSecTime : Return TIFF_IFDType.ASCIIZ
            Case ExifTag.SubSecTimeOriginal : Return TIFF_IFDType.ASCIIZ
            Case ExifTag.SubSecTimeDigitized : Return TIFF_IFDType.ASCIIZ
            Case ExifTag.XPTitle : Return TIFF_IFDType.UNDEFINED
            Case ExifTag.XPComment : Return TIFF_IFDType.UNDEFINED
            Case ExifTag.XPAuthor : Return TIFF_IFDType.UNDEFINED
            Case ExifTag.XPKeyWord : Return TIFF_IFDType.UNDEFINED
            Case ExifTag.XPTheme : Return TIFF_IFDType.UNDEFINED
            Case ExifTag.FlashPixVersion : Return TIFF_IFDType.UNDEFINED
            Case ExifTag.ColorSpace : Return TIFF_IFDType.SHORT
            Case ExifTag.PixelXDimension : Return TIFF_IFDType.LONG
            Case ExifTag.PixelYDimension : Return TIFF_IFDType.LONG
            Case ExifTag.RelatedSoundFile : Return TIFF_IFDType.ASCIIZ
            Case ExifTag.InteroperabilityIFDPointer : Return TIFF_IFDType.LONG
            Case ExifTag.FlashEnergy2 : Return TIFF_IFDType.RATIONAL
            Case ExifTag.SpatialFrequencyResponse : Return TIFF_IFDType.UNDEFINED
            Case ExifTag.FocalPlaneXResolution : Return TIFF_IFDType.RATIONAL
            Case ExifTag.FocalPlaneYResolution : Return TIFF_IFDType.RATIONAL
            Case ExifTag.FocalPlaneResolutionUnit : Return TIFF_IFDType.SHORT
            Case ExifTag.SubjectLocation : Return TIFF_IFDType.SHORT
            Case ExifTag.ExposureIndex : Return TIFF_IFDType.RATIONAL
            Case ExifTag.SensingMethod : Return TIFF_IFDType.SHORT
            Case ExifTag.FileSource : Return TIFF_IFDType.UNDEFINED
            Case ExifTag.SceneType : Return TIFF_IFDType.UNDEFINED
            Case ExifTag.CFAPattern : Return TIFF_IFDType.UNDEFINED
            Case ExifTag.CustomRendered : Return TIFF_IFDType.SHORT
            Case ExifTag.ExposureMode : Return TIFF_IFDType.SHORT
            Case ExifTag.WhiteBalance : Return TIFF_IFDType.SHORT
            Case ExifTag.DigitalZoomRatio : Return TIFF_IFDType.RATIONAL
            Case ExifTag.FocalLengthIn35mmFilm : Return TIFF_IFDType.SHORT
            Case ExifTag.SceneCaptureType : Return TIFF_IFDType.SHORT
            Case ExifTag.GainControl : Return TIFF_IFDType.SHORT
            Case ExifTag.Contrast : Return TIFF_IFDType.SHORT
            Case ExifTag.Saturation : Return TIFF_IFDType.SHORT
            Case ExifTag.Sharpness : Return TIFF_IFDType.SHORT
            Case ExifTag.DeviceSettingDescription : Return TIFF_IFDType.UNDEFINED
            Case ExifTag.SubjectDistanceRange : Return TIFF_IFDType.SHORT
            Case ExifTag.ImageUniqueID : Return TIFF_IFDType.ASCIIZ
            Case ExifTag.CameraOwnerName : Return TIFF_IFDType.ASCIIZ
            Case ExifTag.BodySerialNumber : Return TIFF_IFDType.ASCIIZ
            Case ExifTag.LensSpecification : Return TIFF_IFDType.RATIONAL
            Case ExifTag.LensMake : Return TIFF_IFDType.ASCIIZ
            Case ExifTag.LensModel : Return TIFF_IFDType.ASCIIZ
            Case ExifTag.LensSerialNumber : Return TIFF_IFDType.ASCIIZ
            Case ExifTag.Gamma : Return TIFF_IFDType.RATIONAL
            Case ExifTag.MPFVersion : Return TIFF_IFDType.UNDEFINED
            Case ExifTag.MPFNumberOfImages : Return TIFF_IFDType.LONG
            Case ExifTag.MPFEntry : Return TIFF_IFDType.UNDEFINED
            Case ExifTag.MPFImageUIDList : Return TIFF_IFDType.UNDEFINED
            Case ExifTag.MPFTotalFrames : Return TIFF_IFDType.LONG
            Case ExifTag.MPIndividualNum : Return TIFF_IFDType.LONG
            Case ExifTag.MPPanOrientation : Return TIFF_IFDType.LONG
            Case ExifTag.MPPanOverlap_H : Return TIFF_IFDType.RATIONAL
            Case ExifTag.MPPanOverlap_V : Return TIFF_IFDType.RATIONAL
            Case ExifTag.MPBaseViewpointNum : Return TIFF_IFDType.LONG
            Case ExifTag.MPConvergenceAngle : Return TIFF_IFDType.SRATIONAL
            Case ExifTag.MPBaselineLength : Return TIFF_IFDType.SRATIONAL
            Case ExifTag.MPVerticalDivergence : Return TIFF_IFDType.SRATIONAL
            Case ExifTag.MPAxisDistance_X : Return TIFF_IFDType.SRATIONAL
            Case ExifTag.MPAxisDistance_Y : Return TIFF_IFDType.SRATIONAL
            Case ExifTag.MPAxisDistance_Z : Return TIFF_IFDType.SRATIONAL
            Case ExifTag.MPYawAngle : Return TIFF_IFDType.SRATIONAL
            Case ExifTag.MPPitchAngle : Return TIFF_IFDType.SRATIONAL
            Case ExifTag.MPRollAngle : Return TIFF_IFDType.SRATIONAL
            Case ExifTag.PrintIM : Return TIFF_IFDType.UNDEFINED
            Case ExifTag.MSPadding : Return TIFF_IFDType.UNDEFINED
            Case ExifTag.MSOffsetMakerNotes : Return TIFF_IFDType.SLONG
            Case ExifTag.TIFF_EPCFAPattern : Return TIFF_IFDType.BYTE
            Case ExifTag.TIFF_EPCFARepeatPatternDim : Return TIFF_IFDType.SHORT
            Case ExifTag.TIFF_EPExposureIndex : Return TIFF_IFDType.RATIONAL
            Case ExifTag.TIFF_EPFocalPlaneResolutionUnit : Return TIFF_IFDType.SHORT
            Case ExifTag.TIFF_EPFocalPlaneXResolution : Return TIFF_IFDType.RATIONAL
            Case ExifTag.TIFF_EPFocalPlaneYResolution : Return TIFF_IFDType.RATIONAL
            Case ExifTag.TIFF_EPSensingMethod : Return TIFF_IFDType.SHORT
            Case ExifTag.TIFF_EPStandardID : Return TIFF_IFDType.BYTE
            Case ExifTag.BatteryLevel : Return TIFF_IFDType.RATIONAL
            Case ExifTag.SelfTimerMode : Return TIFF_IFDType.SHORT
            Case ExifTag.ImageNumber : Return TIFF_IFDType.LONG
            ' Noise and Interlace map explicitly to Unknown, so constructing them without an
            ' explicit TagType raises the unknown-tag error and leaves them unable to hold plain
            ' values.
            Case ExifTag.Noise : Return TIFF_IFDType.Unknown
            Case ExifTag.Interlace : Return TIFF_IFDType.Unknown
            Case ExifTag.SpatialFrequencyResponse : Return TIFF_IFDType.Unknown
            Case ExifTag.DNGVersion : Return TIFF_IFDType.BYTE
            Case ExifTag.DNGBackwardVersion : Return TIFF_IFDType.BYTE
            Case ExifTag.DNGUniqueCameraModel : Return TIFF_IFDType.ASCIIZ
            Case ExifTag.DNGLocalizedCameraModel : Return TIFF_IFDType.ASCIIZ
            Case ExifTag.DNGCFAPlaneColor : Return TIFF_IFDType.BYTE
            Case ExifTag.DNGCFALayout : Return TIFF_IFDType.SHORT
            Case ExifTag.DNGLinearizationTable : Return TIFF_IFDType.SHORT
            Case ExifTag.DNGBlackLevelRepeatDim : Return TIFF_IFDType.SHORT
            Case ExifTag.DNGBlackLevel : Return TIFF_IFDType.RATIONAL
            Case ExifTag.DNGBlackLevelDeltaH : Return TIFF_IFDType.SRATIONAL
            Case ExifTag.DNGBlackLevelDeltaV : Return TIFF_IFDType.SRATIONAL
            Case ExifTag.DNGWhiteLevel : Return TIFF_IFDType.LONG
            Case ExifTag.DNGDefaultScale : Return TIFF_IFDType.RATIONAL
            Case ExifTag.DNGDefaultCropOrigin : Return TIFF_IFDType.LONG
            Case ExifTag.DNGDefaultCropSize : Return TIFF_IFDType.LONG
            Case ExifTag.DNGColorMatrix1 : Return TIFF_IFDType.SRATIONAL
            Case ExifTag.DNGColorMatrix2 : Return TIFF_IFDType.SRATIONAL
            Case ExifTag.DNGCameraCalibration1 : Return TIFF_IFDType.SRATIONAL
            Case ExifTag.DNGCameraCalibration2 : Return TIFF_IFDType.SRATIONAL
            Case ExifTag.DNGReductionMatrix1 : Return TIFF_IFDType.SRATIONAL
            Case ExifTag.DNGReductionMatrix2 : Return TIFF_IFDType.SRATIONAL
            Case ExifTag.DNGAnalogBalance : Return TIFF_IFDType.RATIONAL
            Case ExifTag.DNGAsShotNeutral : Return TIFF_IFDType.RATIONAL
            Case ExifTag.DNGAsShotWhiteXY : Return TIFF_IFDType.RATIONAL
            Case ExifTag.DNGBaselineExposure : Return TIFF_IFDType.SRATIONAL
            Case ExifTag.DNGBaselineNoise : Return TIFF_IFDType.RATIONAL
            Case ExifTag.DNGBaselineSharpness : Return TIFF_IFDType.RATIONAL
            Case ExifTag.DNGBayerGreenSplit : Return TIFF_IFDType.LONG
            Case ExifTag.DNGLinearResponseLimit : Return TIFF_IFDType.RATIONAL
            Case ExifTag.DNGCameraSerialNumber : Return TIFF_IFDType.ASCIIZ
            Case ExifTag.DNGLensInfo : Return TIFF_IFDType.RATIONAL
            Case ExifTag.DNGChromaBlurRadius : Return TIFF_IFDType.RATIONAL
            Case ExifTag.DNGAntiAliasStrength : Return TIFF_IFDType.RATIONAL
            Case ExifTag.DNGShadowScale : Return TIFF_IFDType.RATIONAL
            Case ExifTag.DNGPrivateData : Return TIFF_IFDType.BYTE
            Case ExifTag.DNGMakerNoteSafety : Return TIFF_IFDType.SHORT
            Case ExifTag.DNGCalibrationIlluminant1 : Return TIFF_IFDType.SHORT
            Case ExifTag.DNGCalibrationIlluminant2 : Return TIFF_IFDType.SHORT
            Case ExifTag.DNGBestQualityScale : Return TIFF_IFDType.RATIONAL
            Case ExifTag.DNGRawDataUniqueID : Return TIFF_IFDType.BYTE
            Case ExifTag.DNGOriginalRawFileName : Return TIFF_IFDType.ASCIIZ
            Case ExifTag.DNGOriginalRawFileData : Return TIFF_IFDType.UNDEFINED
            Case ExifTag.DNGActiveArea : Return TIFF_IFDType.LONG
            Case ExifTag.DNGMaskedAreas : Return TIFF_IFDType.LONG
            Case ExifTag.DNGAsShotICCProfile : Return TIFF_IFDType.UNDEFINED
            Case ExifTag.DNGAsShotPreProfileMatrix : Return TIFF_IFDType.SRATIONAL
            Case ExifTag.DNGCurrentICCProfile : Return TIFF_IFDType.UNDEFINED
            Case ExifTag.DNGCurrentPreProfileMatrix : Return TIFF_IFDType.SRATIONAL
            Case ExifTag.DNGColorimetricReference : Return TIFF_IFDType.SHORT
            Case ExifTag.DNGCameraCalibrationSignature : Return TIFF_IFDType.ASCIIZ
            Case ExifTag.DNGProfileCalibrationSignature : Return TIFF_IFDType.ASCIIZ
            Case ExifTag.DNGExtraCameraProfiles : Return TIFF_IFDType.LONG
            Case ExifTag.DNGAsShotProfileName : Return TIFF_IFDType.ASCIIZ
            Case ExifTag.DNGNoiseReductionApplied : Return TIFF_IFDType.RATIONAL
            Case ExifTag.DNGProfileName : Return TIFF_IFDType.ASCIIZ
            Case ExifTag.DNGProfileHueSatMapDims : Return TIFF_IFDType.LONG
            Case ExifTag.DNGProfileHueSatMapData1 : Return TIFF_IFDType.FLOAT
            Case ExifTag.DNGProfileHueSatMapData2 : Return TIFF_IFDType.FLOAT
            Case ExifTag.DNGProfileToneCurve : Return TIFF_IFDType.FLOAT
            Case ExifTag.DNGProfileEmbedPolicy : Return TIFF_IFDType.LONG
            Case ExifTag.DNGProfileCopyright : Return TIFF_IFDType.ASCIIZ
            Case ExifTag.DNGForwardMatrix1 : Return TIFF_IFDType.SRATIONAL
            Case ExifTag.DNGForwardMatrix2 : Return TIFF_IFDType.SRATIONAL
            Case ExifTag.DNGPreviewApplicationName : Return TIFF_IFDType.ASCIIZ
            Case ExifTag.DNGPreviewApplicationVersion : Return TIFF_IFDType.ASCIIZ
            Case ExifTag.DNGPreviewSettingsName : Return TIFF_IFDType.ASCIIZ
            Case ExifTag.DNGPreviewSettingsDigest : Return TIFF_IFDType.BYTE
            Case ExifTag.DNGPreviewColorSpace : Return TIFF_IFDType.LONG
            Case ExifTag.DNGPreviewDateTime : Return TIFF_IFDType.ASCIIZ
            Case ExifTag.DNGRawImageDigest : Return TIFF_IFDType.BYTE
            Case ExifTag.DNGOriginalRawFileDigest : Return TIFF_IFDType.BYTE
            Case ExifTag.DNGSubTileBlockSize : Return TIFF_IFDType.LONG
            Case ExifTag.DNGRowInterleaveFactor : Return TIFF_IFDType.LONG
            Case ExifTag.DNGProfileLookTableDims : Return TIFF_IFDType.LONG
            Case ExifTag.DNGProfileLookTableData : Return TIFF_IFDType.FLOAT
            Case ExifTag.DNGOpcodeList1 : Return TIFF_IFDType.UNDEFINED
            Case ExifTag.DNGOpcodeList2 : Return TIFF_IFDType.UNDEFINED
            Case ExifTag.DNGOpcodeList3 : Return TIFF_IFDType.UNDEFINED
            Case ExifTag.DNGNoiseProfile : Return TIFF_IFDType.DOUBLE
            Case Else : Return TIFF_IFDType.Unknown
        End Select
    End Function

    ''' <summary>
    ''' Value types for tags in the GPS directory; the constructor uses this table when the parent
    ''' IFD's name selects it. Unlisted numbers return Unknown.
    ''' </summary>
    Public Shared Function GPSValueType(ByVal TagNr As GPSTag) As TIFF_IFDType
        Select Case TagNr
            Case GPSTag.VersionID : Return TIFF_IFDType.BYTE
            Case GPSTag.LatitudeRef : Return TIFF_IFDType.ASCIIZ
            Case GPSTag.Latitude : Return TIFF_IFDType.RATIONAL
            Case GPSTag.LongitudeRef : Return TIFF_IFDType.ASCIIZ
            Case GPSTag.Longitude : Return TIFF_IFDType.RATIONAL
            Case GPSTag.AltitudeRef : Return TIFF_IFDType.BYTE
            Case GPSTag.Altitude : Return TIFF_IFDType.RATIONAL
            ' TimeStamp is RATIONAL, so an array of Bruch_UINT values passes CastValue unchanged.
            Case GPSTag.TimeStamp : Return TIFF_IFDType.RATIONAL
            Case GPSTag.Satellites : Return TIFF_IFDType.ASCIIZ
            Case GPSTag.Status : Return TIFF_IFDType.ASCIIZ
            Case GPSTag.MeasureMode : Return TIFF_IFDType.ASCIIZ
            Case GPSTag.DOP : Return TIFF_IFDType.RATIONAL
            Case GPSTag.SpeedRef : Return TIFF_IFDType.ASCIIZ
            Case GPSTag.Speed : Return TIFF_IFDType.RATIONAL
            Case GPSTag.TrackRef : Return TIFF_IFDType.ASCIIZ
            Case GPSTag.Track : Return TIFF_IFDType.RATIONAL
            Case GPSTag.ImgDirectionRef : Return TIFF_IFDType.ASCIIZ
            Case GPSTag.ImgDirection : Return TIFF_IFDType.RATIONAL
            Case GPSTag.MapDate : Return TIFF_IFDType.ASCIIZ
            Case GPSTag.DestLatitudeRef : Return TIFF_IFDType.ASCIIZ
            Case GPSTag.DestLatitude : Return TIFF_IFDType.RATIONAL
            Case GPSTag.DestLongitudeRef : Return TIFF_IFDType.ASCIIZ
            Case GPSTag.DestLongitude : Return TIFF_IFDType.RATIONAL
            Case GPSTag.DestBearingRef : Return TIFF_IFDType.ASCIIZ
            Case GPSTag.DestBearing : Return TIFF_IFDType.RATIONAL
            Case GPSTag.DestDistanceRef : Return TIFF_IFDType.ASCIIZ
            Case GPSTag.DestDistance : Return TIFF_IFDType.RATIONAL
            Case GPSTag.ProcessingMethod : Return TIFF_IFDType.UNDEFINED
            Case GPSTag.AreaInformation : Return TIFF_IFDType.UNDEFINED
            Case GPSTag.DateStamp : Return TIFF_IFDType.ASCIIZ
            Case GPSTag.Differential : Return TIFF_IFDType.SHORT
        End Select : Return TIFF_IFDType.Unknown
    End Function

    ''' <summary>
    ''' Maps each tag number to the IFDPos directory it belongs in. Unlisted tags return Unknown,
    ''' and so do several listed ones.
    ''' </summary>
    Public Shared Function ParentIFD(ByVal TagNr As ExifTag) As IFDPos
        Select Case TagNr
            Case ExifTag.VersionID : Return IFDPos.Unknown
            Case ExifTag.InterOperabilityIndex : Return IFDPos.IOPIFD
            Case ExifTag.InterOperabilityVersion : Return IFDPos.IOPIFD
            Case ExifTag.NewSubfileType : Return IFDPos.Page
            Case ExifTag.SubfileType : Return IFDPos.Page
            Case ExifTag.ImageWidth : Return IFDPos.Page
            Case ExifTag.ImageLength : Return IFDPos.Page
            Case ExifTag.BitsPerSample : Return IFDPos.Page
            Case ExifTag.Compression : Return IFDPos.Page
            Case ExifTag.PhotometricInterpretation : Return IFDPos.Page
            Case ExifTag.Thresholding : Return IFDPos.Page
            Case ExifTag.CellWidth : Return IFDPos.Page
            Case ExifTag.CellLength : Return IFDPos.Page
            Case ExifTag.FillOrder : Return IFDPos.Page
            Case ExifTag.DocumentName : Return IFDPos.Page
            Case ExifTag.ImageDescription : Return IFDPos.Page
            Case ExifTag.Make : Return IFDPos.Page
            Case ExifTag.Model : Return IFDPos.Page
            Case ExifTag.StripOffsets : Return IFDPos.Page
            Case ExifTag.Orientation : Return IFDPos.Page
            Case ExifTag.SamplesperPixel : Return IFDPos.Page
            Case ExifTag.RowsperStrip : Return IFDPos.Page
            Case ExifTag.StripByteCounts : Return IFDPos.Page
            Case ExifTag.MinSampleValue : Return IFDPos.Page
            Case ExifTag.MaxSampleValue : Return IFDPos.Page
            Case ExifTag.XResolution : Return IFDPos.Page
            Case ExifTag.YResolution : Return IFDPos.Page
            Case ExifTag.PlanarConfiguration : Return IFDPos.Page
            Case ExifTag.PageName : Return IFDPos.Page
            Case ExifTag.XPosition : Return IFDPos.Page
            Case ExifTag.YPosition : Return IFDPos.Page
            Case ExifTag.FreeOffsets : Return IFDPos.Page
            Case ExifTag.FreeByteCounts : Return IFDPos.Page
            Case ExifTag.GrayResponseUnit : Return IFDPos.Page
            Case ExifTag.GrayResponseCurve : Return IFDPos.Page
            Case ExifTag.T4Options : Return IFDPos.Page
            Case ExifTag.T6Options : Return IFDPos.Page
            Case ExifTag.ResolutionUnit : Return IFDPos.Page
            Case ExifTag.PageNumber : Return IFDPos.Page
            Case ExifTag.TransferFunction : Return IFDPos.Page
            Case ExifTag.Software : Return IFDPos.Page
            Case ExifTag.DateTime : Return IFDPos.Page
            Case ExifTag.Artist : Return IFDPos.Page
            Case ExifTag.HostComputer : Return IFDPos.Page
            Case ExifTag.Predictor : Return IFDPos.Page
            Case ExifTag.WhitePoint : Return IFDPos.Page
            Case ExifTag.PrimaryChromaticities : Return IFDPos.Page
            Case ExifTag.ColorMap : Return IFDPos.Page
            Case ExifTag.HalftoneHints : Return IFDPos.Page
            Case ExifTag.TileWidth : Return IFDPos.Page
            Case ExifTag.TileLength : Return IFDPos.Page
            Case ExifTag.TileOffsets : Return IFDPos.Page
            Case ExifTag.TileByteCounts : Return IFDPos.Page
            Case ExifTag.SubIFDS : Return IFDPos.Page
            Case ExifTag.InkSet : Return IFDPos.Page
            Case ExifTag.InkNames : Return IFDPos.Page
            Case ExifTag.NumberOfInks : Return IFDPos.Page
            Case ExifTag.DotRange : Return IFDPos.Page
            Case ExifTag.TargetPrinter : Return IFDPos.Page
            Case ExifTag.ExtraSamples : Return IFDPos.Page
            Case ExifTag.SampleFormat : Return IFDPos.Page
            Case ExifTag.SMinSampleValue : Return IFDPos.Page
            Case ExifTag.SMaxSampleValue : Return IFDPos.Page
            Case ExifTag.TransferRange : Return IFDPos.Page
            Case ExifTag.ClipPath : Return IFDPos.Page
            Case ExifTag.Indexed : Return IFDPos.Page
            Case ExifTag.OPIProxy : Return IFDPos.Page
            Case ExifTag.JPEGProc : Return IFDPos.Page
            Case ExifTag.JPEGInterchangeFormat : Return IFDPos.Page
            Case ExifTag.JPEGInterchangeFormatLength : Return IFDPos.Page
            Case ExifTag.JPEGRestartInterval : Return IFDPos.Page
            Case ExifTag.JPEGLossLessPredictors : Return IFDPos.Page
            Case ExifTag.JPEGPointTransforms : Return IFDPos.Page
            Case ExifTag.JPEGQTables : Return IFDPos.Page
            Case ExifTag.JPEGDCTables : Return IFDPos.Page
            Case ExifTag.JPEGACTables : Return IFDPos.Page
            Case ExifTag.YCbCrCoefficients : Return IFDPos.Page
            Case ExifTag.YCbCrSubSampling : Return IFDPos.Page
            Case ExifTag.YCbCrPositioning : Return IFDPos.Page
            Case ExifTag.ReferenceBlackWhite : Return IFDPos.Page
            Case ExifTag.XMP : Return IFDPos.Page
            Case ExifTag.RelatedImageFileFormat : Return IFDPos.Page
            Case ExifTag.RelatedImageWidth : Return IFDPos.Page
            Case ExifTag.RelatedImageHeight : Return IFDPos.Page
            Case ExifTag.Rating : Return IFDPos.Page
            Case ExifTag.RatingPercent : Return IFDPos.Page
            ' The MS thumbnail tags map to Page0 rather than Page, except MSInterOperabilityIndex,
            ' which maps to Page.
            Case ExifTag.MSThumbnail : Return IFDPos.Page0
            Case ExifTag.MSThumbnailCompression : Return IFDPos.Page0
            Case ExifTag.MSThumbnailXResolution : Return IFDPos.Page0
            Case ExifTag.MSThumbnailYResolution : Return IFDPos.Page0
            Case ExifTag.MSResolutionUnit : Return IFDPos.Page0
            Case ExifTag.MSInterOperabilityIndex : Return IFDPos.Page
            Case ExifTag.MSInterOperabilityVersion : Return IFDPos.Page0
            Case ExifTag.ImageID : Return IFDPos.Page
            Case ExifTag.Copyright : Return IFDPos.Page
            Case ExifTag.ExposureTime : Return IFDPos.ExifIFD
            Case ExifTag.FNumber : Return IFDPos.ExifIFD
            Case ExifTag.IPTCNAA : Return IFDPos.Page0
            Case ExifTag.IPTCNAA2 : Return IFDPos.Page0
            Case ExifTag.PhotoshopSettings : Return IFDPos.Page0
            ' The directory pointer tags ExifIFDPointer and GPSInfoIFDPointer map to Page0, while
            ' InteroperabilityIFDPointer further down maps to ExifIFD.
            Case ExifTag.ExifIFDPointer : Return IFDPos.Page0
            Case ExifTag.ICCProfile : Return IFDPos.Page
            Case ExifTag.ExposureProgram : Return IFDPos.ExifIFD
            Case ExifTag.SpectralSensitivity : Return IFDPos.ExifIFD
            Case ExifTag.GPSInfoIFDPointer : Return IFDPos.Page0
            Case ExifTag.ISOSpeedRatings : Return IFDPos.ExifIFD
            Case ExifTag.OECF : Return IFDPos.ExifIFD
            Case ExifTag.TimeZoneOffset : Return IFDPos.ExifIFD
            Case ExifTag.SensitivityType : Return IFDPos.ExifIFD
            Case ExifTag.StandardOutputSensitivity : Return IFDPos.ExifIFD
            Case ExifTag.RecommendedExposureIndex : Return IFDPos.ExifIFD
            Case ExifTag.ISOSpeed : Return IFDPos.ExifIFD
            Case ExifTag.ISOSpeedLatitudeyyy : Return IFDPos.ExifIFD
            Case ExifTag.ISOSpeedLatitudezzz : Return IFDPos.ExifIFD
            Case ExifTag.ExifVersion : Return IFDPos.ExifIFD
            Case ExifTag.DateTimeOriginal : Return IFDPos.ExifIFD
            Case ExifTag.DateTimeDigitized : Return IFDPos.ExifIFD
            Case ExifTag.ComponentsConfiguration : Return IFDPos.ExifIFD
            Case ExifTag.CompressedBitsPerPixel : Return IFDPos.ExifIFD
            Case ExifTag.ShutterSpeedValue : Return IFDPos.ExifIFD
            Case ExifTag.ApertureValue : Return IFDPos.ExifIFD
            Case ExifTag.BrightnessValue : Return IFDPos.ExifIFD
            Case ExifTag.ExposureBiasValue : Return IFDPos.ExifIFD
            Case ExifTag.MaxApertureValue : Return IFDPos.ExifIFD
            Case ExifTag.SubjectDistance : Return IFDPos.ExifIFD
            Case ExifTag.MeteringMode : Return IFDPos.ExifIFD
            Case ExifTag.LightSource : Return IFDPos.ExifIFD
            Case ExifTag.Flash : Return IFDPos.ExifIFD
            Case ExifTag.FocalLength : Return IFDPos.ExifIFD
            Case ExifTag.FlashEnergy : Return IFDPos.Unknown
            Case ExifTag.SecurityClassification : Return IFDPos.ExifIFD
            Case ExifTag.ImageHistory : Return IFDPos.ExifIFD
            Case ExifTag.SubjectArea : Return IFDPos.ExifIFD
            Case ExifTag.MakerNotes : Return IFDPos.ExifIFD
            Case ExifTag.UserComment : Return IFDPos.ExifIFD
            Case ExifTag.SubSecTime : Return IFDPos.ExifIFD
            Case ExifTag.SubSecTimeOriginal : Return IFDPos.ExifIFD
            Case ExifTag.SubSecTimeDigitized : Return IFDPos.ExifIFD
            Case ExifTag.XPTitle : Return IFDPos.Page0
            Case ExifTag.XPComment : Return IFDPos.Page0
            Case ExifTag.XPAuthor : Return IFDPos.Page0
            Case ExifTag.XPKeyWord : Return IFDPos.Page0
            Case ExifTag.XPTheme : Return IFDPos.Page0
            Case ExifTag.FlashPixVersion : Return IFDPos.ExifIFD
            Case ExifTag.ColorSpace : Return IFDPos.ExifIFD
            Case ExifTag.PixelXDimension : Return IFDPos.ExifIFD
            Case ExifTag.PixelYDimension : Return IFDPos.ExifIFD
            Case ExifTag.RelatedSoundFile : Return IFDPos.ExifIFD
            Case ExifTag.InteroperabilityIFDPointer : Return IFDPos.ExifIFD
            Case ExifTag.FlashEnergy2 : Return IFDPos.ExifIFD
            Case ExifTag.SpatialFrequencyResponse : Return IFDPos.ExifIFD
            Case ExifTag.FocalPlaneXResolution : Return IFDPos.ExifIFD
            Case ExifTag.FocalPlaneYResolution : Return IFDPos.ExifIFD
            Case ExifTag.FocalPlaneResolutionUnit : Return IFDPos.ExifIFD
            Case ExifTag.SubjectLocation : Return IFDPos.ExifIFD
            Case ExifTag.ExposureIndex : Return IFDPos.ExifIFD
            Case ExifTag.SensingMethod : Return IFDPos.ExifIFD
            Case ExifTag.FileSource : Return IFDPos.ExifIFD
            Case ExifTag.SceneType : Return IFDPos.ExifIFD
            Case ExifTag.CFAPattern : Return IFDPos.ExifIFD
            Case ExifTag.CustomRendered : Return IFDPos.ExifIFD
            Case ExifTag.ExposureMode : Return IFDPos.ExifIFD
            Case ExifTag.WhiteBalance : Return IFDPos.ExifIFD
            Case ExifTag.DigitalZoomRatio : Return IFDPos.ExifIFD
            Case ExifTag.FocalLengthIn35mmFilm : Return IFDPos.ExifIFD
            Case ExifTag.SceneCaptureType : Return IFDPos.ExifIFD
            Case ExifTag.GainControl : Return IFDPos.ExifIFD
            Case ExifTag.Contrast : Return IFDPos.ExifIFD
            Case ExifTag.Saturation : Return IFDPos.ExifIFD
            Case ExifTag.Sharpness : Return IFDPos.ExifIFD
            Case ExifTag.DeviceSettingDescription : Return IFDPos.ExifIFD
            Case ExifTag.SubjectDistanceRange : Return IFDPos.ExifIFD
            Case ExifTag.ImageUniqueID : Return IFDPos.ExifIFD
            Case ExifTag.CameraOwnerName : Return IFDPos.ExifIFD
            Case ExifTag.BodySerialNumber : Return IFDPos.ExifIFD
            Case ExifTag.LensSpecification : Return IFDPos.ExifIFD
            Case ExifTag.LensMake : Return IFDPos.ExifIFD
            Case ExifTag.LensModel : Return IFDPos.ExifIFD
            Case ExifTag.LensSerialNumber : Return IFDPos.ExifIFD
            Case ExifTag.Gamma : Return IFDPos.ExifIFD
            Case ExifTag.PrintIM : Return IFDPos.Page0
            Case ExifTag.MSPadding : Return IFDPos.Unknown
            Case ExifTag.MSOffsetMakerNotes : Return IFDPos.ExifIFD
            Case ExifTag.TIFF_EPCFAPattern : Return IFDPos.Page0
            Case ExifTag.TIFF_EPCFARepeatPatternDim : Return IFDPos.Page0
            Case ExifTag.TIFF_EPExposureIndex : Return IFDPos.Page0
            Case ExifTag.TIFF_EPFocalPlaneResolutionUnit : Return IFDPos.Page0
            Case ExifTag.TIFF_EPFocalPlaneXResolution : Return IFDPos.Page0
            Case ExifTag.TIFF_EPFocalPlaneYResolution : Return IFDPos.Page0
            Case ExifTag.TIFF_EPSensingMethod : Return IFDPos.Page0
            Case ExifTag.TIFF_EPStandardID : Return IFDPos.Page0
            Case ExifTag.BatteryLevel : Return IFDPos.Page0
            Case ExifTag.SelfTimerMode : Return IFDPos.ExifIFD
            Case ExifTag.ImageNumber : Return IFDPos.ExifIFD
            Case ExifTag.Noise : Return IFDPos.Unknown
            Case ExifTag.Interlace : Return IFDPos.Unknown
            Case ExifTag.SpatialFrequencyResponse : Return IFDPos.Page0
            Case ExifTag.DNGVersion : Return IFDPos.Page0
            Case ExifTag.DNGBackwardVersion : Return IFDPos.Page0
            Case ExifTag.DNGUniqueCameraModel : Return IFDPos.Page0
            Case ExifTag.DNGLocalizedCameraModel : Return IFDPos.Page0
            Case ExifTag.DNGCFAPlaneColor : Return IFDPos.Unknown
            Case ExifTag.DNGCFALayout : Return IFDPos.Unknown
            Case ExifTag.DNGLinearizationTable : Return IFDPos.Unknown
            Case ExifTag.DNGBlackLevelRepeatDim : Return IFDPos.Unknown
            Case ExifTag.DNGBlackLevel : Return IFDPos.Unknown
            Case ExifTag.DNGBlackLevelDeltaH : Return IFDPos.Unknown
            Case ExifTag.DNGBlackLevelDeltaV : Return IFDPos.Unknown
            Case ExifTag.DNGWhiteLevel : Return IFDPos.Unknown
            Case ExifTag.DNGDefaultScale : Return IFDPos.Unknown
            Case ExifTag.DNGDefaultCropOrigin : Return IFDPos.Unknown
            Case ExifTag.DNGDefaultCropSize : Return IFDPos.Unknown
            Case ExifTag.DNGColorMatrix1 : Return IFDPos.Page0
            Case ExifTag.DNGColorMatrix2 : Return IFDPos.Page0
            Case ExifTag.DNGCameraCalibration1 : Return IFDPos.Page0
            Case ExifTag.DNGCameraCalibration2 : Return IFDPos.Page0
            Case ExifTag.DNGReductionMatrix1 : Return IFDPos.Page0
            Case ExifTag.DNGReductionMatrix2 : Return IFDPos.Page0
            Case ExifTag.DNGAnalogBalance : Return IFDPos.Page0
            Case ExifTag.DNGAsShotNeutral : Return IFDPos.Page0
            Case ExifTag.DNGAsShotWhiteXY : Return IFDPos.Page0
            Case ExifTag.DNGBaselineExposure : Return IFDPos.Page0
            Case ExifTag.DNGBaselineNoise : Return IFDPos.Page0
            Case ExifTag.DNGBaselineSharpness : Return IFDPos.Page0
            Case ExifTag.DNGBayerGreenSplit : Return IFDPos.Unknown
            Case ExifTag.DNGLinearResponseLimit : Return IFDPos.Page0
            Case ExifTag.DNGCameraSerialNumber : Return IFDPos.Page0
            Case ExifTag.DNGLensInfo : Return IFDPos.Page0
            Case ExifTag.DNGChromaBlurRadius : Return IFDPos.Unknown
            Case ExifTag.DNGAntiAliasStrength : Return IFDPos.Unknown
            Case ExifTag.DNGShadowScale : Return IFDPos.Page0
            Case ExifTag.DNGPrivateData : Return IFDPos.Unknown
            Case ExifTag.DNGMakerNoteSafety : Return IFDPos.Page0
            Case ExifTag.DNGCalibrationIlluminant1 : Return IFDPos.Page0
            Case ExifTag.DNGCalibrationIlluminant2 : Return IFDPos.Page0
            Case ExifTag.DNGBestQualityScale : Return IFDPos.Unknown
            Case ExifTag.DNGRawDataUniqueID : Return IFDPos.Page0
            Case ExifTag.DNGOriginalRawFileName : Return IFDPos.Page0
            Case ExifTag.DNGOriginalRawFileData : Return IFDPos.Page0
            Case ExifTag.DNGActiveArea : Return IFDPos.Unknown
            Case ExifTag.DNGMaskedAreas : Return IFDPos.Unknown
            Case ExifTag.DNGAsShotICCProfile : Return IFDPos.Page0
            Case ExifTag.DNGAsShotPreProfileMatrix : Return IFDPos.Page0
            Case ExifTag.DNGCurrentICCProfile : Return IFDPos.Page0
            Case ExifTag.DNGCurrentPreProfileMatrix : Return IFDPos.Page0
            Case ExifTag.DNGColorimetricReference : Return IFDPos.Page0
            Case ExifTag.DNGCameraCalibrationSignature : Return IFDPos.Page0
            Case ExifTag.DNGProfileCalibrationSignature : Return IFDPos.Page0
            Case ExifTag.DNGExtraCameraProfiles : Return IFDPos.Page0
            Case ExifTag.DNGAsShotProfileName : Return IFDPos.Page0
            Case ExifTag.DNGNoiseReductionApplied : Return IFDPos.Unknown
            Case ExifTag.DNGProfileName : Return IFDPos.Page0
            Case ExifTag.DNGProfileHueSatMapDims : Return IFDPos.Page0
            Case ExifTag.DNGProfileHueSatMapData1 : Return IFDPos.Page0
            Case ExifTag.DNGProfileHueSatMapData2 : Return IFDPos.Page0
            Case ExifTag.DNGProfileToneCurve : Return IFDPos.Page0
            Case ExifTag.DNGProfileEmbedPolicy : Return IFDPos.Page0
            Case ExifTag.DNGProfileCopyright : Return IFDPos.Page0
            Case ExifTag.DNGForwardMatrix1 : Return IFDPos.Page0
            Case ExifTag.DNGForwardMatrix2 : Return IFDPos.Page0
            Case ExifTag.DNGPreviewApplicationName : Return IFDPos.Page0
            Case ExifTag.DNGPreviewApplicationVersion : Return IFDPos.Page0
            Case ExifTag.DNGPreviewSettingsName : Return IFDPos.Page0
            Case ExifTag.DNGPreviewSettingsDigest : Return IFDPos.Page0
            Case ExifTag.DNGPreviewColorSpace : Return IFDPos.Page0
            Case ExifTag.DNGPreviewDateTime : Return IFDPos.Page0
            Case ExifTag.DNGRawImageDigest : Return IFDPos.Page0
            Case ExifTag.DNGOriginalRawFileDigest : Return IFDPos.Page0
            Case ExifTag.DNGSubTileBlockSize : Return IFDPos.Page0
            Case ExifTag.DNGRowInterleaveFactor : Return IFDPos.Page0
            Case ExifTag.DNGProfileLookTableDims : Return IFDPos.Page0
            Case ExifTag.DNGProfileLookTableData : Return IFDPos.Page0
            Case ExifTag.DNGOpcodeList1 : Return IFDPos.Unknown
            Case ExifTag.DNGOpcodeList2 : Return IFDPos.Unknown
            Case ExifTag.DNGNoiseProfile : Return IFDPos.Unknown
            Case Else : Return IFDPos.Unknown
        End Select
    End Function

    ''' <summary>
    ''' Shallow copy of the tag number, type and value; Parent, Root, ValueOffset and the dirty
    ''' flags are not copied. The Value setter stores the same reference, so arrays and nested
    ''' objects are shared with the original. With no Root, the assignment skips the dirty mark but
    ''' still hooks IsChanged for a Tiff value.
    ''' </summary>
    Public Function Clone() As Object Implements System.ICloneable.Clone
        Dim tmp As New IFDTag()
        tmp.Tag = Tag
        tmp.ValueType = ValueType
        tmp.Value = mv_Value
        Return tmp
    End Function

    ''' <summary>Name (IDName) of the Tiff the tag belongs to.</summary>
    Private Function TiffName() As String
        ' Both callers in this class check Root first, since a Nothing Root would fail when IDName
        ' is read.
        Return Root.IDName
    End Function
End Class
End Namespace
