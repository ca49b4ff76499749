' Keeps a growable byte buffer and reads and writes typed values, text and byte ranges in it,
' either at explicit offsets or at one shared cursor that the ...ByCursor methods and the
' parameterless get/set numeric methods advance by the width they consume. Multibyte integers go
' through a converter object picked by ByteOrder (IConvert for little-endian names, MConvert for
' big-endian). All text goes through one Encoding picked by CharSet or CodePageNumber, so both
' settings should be in place before values are read or written. ReadFile and WriteFile move the
' whole buffer to and from disk, and WriteFile can keep the old file aside until the new one is
' complete. On a detected failure the methods call Error.Raise and then return a neutral value (0,
' False, -1, an empty array or the ZeroLengthString resource), and many of them also move the
' cursor to the end of the buffer.
Imports System.IO
Imports System.Text
''' <summary>
''' Methoden zum Arbeiten mit strukturierten Binärdaten.
''' </summary>
<DebuggerDisplay("Binary: Size={Count}, ByteOrder={ByteOrder}, CharSet={mv_Code}, CodePage={mv_CodePageNumber}")> _
Public Class Binary

    '--- public ---------------------------------------------------------------

    Public [Error] As New ErrorContainer(Me.GetType.Name)

    ''' <summary>
    ''' Objekt Binary neu instanzieren.
    ''' </summary>
    ''' <param name="CharSet">Optional. Zeichensatz für die text-orientierten Aufrufe
    ''' </param>
    ''' <param name="CodePage">Optional. Nummer der Zeichensatztabelle, die nur anzugeben ist, wenn in "CharSet"
    ''' die Konstante "CodePage" verwendet wird.
    ''' </param>
    ''' <remarks></remarks>
    Public Sub New(Optional ByVal Value As Object = Nothing, Optional ByVal ByteOrder As String = Nothing, Optional ByVal Name As String = "", Optional ByVal CharSet As BinaryCharSet = BinaryCharSet.Default, Optional ByVal CodePage As Integer = -1)
        ' The field initializers at the end of the class have already run here, so mv_oConv starts
        ' as IConvert and mv_CodePageNumber as 28591 before the parameters are applied. Backup is
        ' switched on for every new instance, so WriteFile keeps the previous file aside unless a
        ' caller turns it off.
        MyBase.New()
        Me.Backup = True
        mv_Name = Name

        ' mv_ObjectName prefixes every error report of this instance; the Name property rebuilds
        ' it in the same way when the name changes.
        mv_ObjectName = MyBase.GetType.Name & My.Resources.BinaryClass_ObjectName_Sep2 & mv_Name & My.Resources.BinaryClass_ObjectName_Sep3
        ' ByteOrder is applied before CharSet because the Unicode charset reads mv_oConv to choose
        ' little- or big-endian UTF-16; in the reverse order the encoding would be chosen from the
        ' default converter.
        If Not String.IsNullOrEmpty(ByteOrder) Then Me.ByteOrder = ByteOrder
        Select Case CharSet
            Case BinaryCharSet.CodePage
                ' With CharSet = CodePage, a non-negative CodePage goes through CodePageNumber,
                ' which loads and records that table. With the default -1, the CharSet setter
                ' loads the preset mv_CodePageNumber instead, so New Binary(, , ,
                ' BinaryCharSet.CodePage) ends up with code page 28591.
                If CodePage >= 0 Then CodePageNumber = CodePage Else Me.CharSet = CharSet
            Case Else
                Me.CharSet = CharSet
        End Select

        '--- initialisierung
        If TypeOf Value Is [Byte]() Then
            ' A byte array is taken by reference, not copied, so later writes through this Binary
            ' change the caller's array, and the caller's changes show up here.
            mv_Array = CType(Value, [Byte]())
        ElseIf TypeOf Value Is Binary Then
            ' Another Binary is copied through getByteArray, so the two instances never share a
            ' buffer; the source's cursor is neither used nor changed.
            mv_Array = CType(Value, Binary).getByteArray(0)
        ElseIf TypeOf Value Is String Then
            ' A string is encoded with the encoding just selected above, which is why charset
            ' selection must come first; "ab" becomes 2 bytes under ASCII and 4 under Unicode.
            mv_Array = mv_TextConvert.GetBytes(CStr(Value))
        ElseIf Value Is Nothing Then
            mv_Array = New Byte() {}
        ElseIf TypeOf Value Is Byte Then
            ' A single Byte value becomes a one-element buffer.
            Dim a(0) As Byte
            a(0) = CByte(Value)
            mv_Array = a
        Else
            ' Any other kind of value leaves an empty buffer and is reported together with its VB
            ' type name.
            ReDim mv_Array(-1)
            [Error].Raise(-2147221503, , mv_ObjectName & My.Resources.BinaryClass_New_Exception01 _
                        , TypeName(Value))
        End If

    End Sub

    ''' <summary>
    ''' WriteFile reads this through its backing field _Backup. True renames an existing target file
    ''' first and restores it if writing fails. False overwrites the file in place and then
    ''' truncates it to the buffer length.
    ''' </summary>
    Public Property Backup() As Boolean

    ''' -----------------------------------------------------------------------------
    ''' Property ByteOrder AS String
    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Retrieve or set byteorder in multibyte types.
    ''' </summary>
    ''' <value>
    ''' "BigEndian" or "LittleEndian"
    ''' </value>
    ''' -----------------------------------------------------------------------------
    Public Property ByteOrder() As String
        Get
            ' Returns the name the current converter reports, not the text the caller assigned, so
            ' an alias such as "II" is never stored.
            Return mv_oConv.ByteOrder
        End Get
        Set(ByVal value As String)
            ' The comparison is exact, so an alias or different casing of the current order still
            ' falls through and rebuilds an equivalent converter.
            If value = mv_oConv.ByteOrder Then Exit Property
            ' Aliases are folded first, so "ii", "Intel" and "LittleEndian" all select the same
            ' branch; the ZeroLengthString resource also selects the little-endian converter.
            Select Case OrderName(value)
                Case "LITTLEENDIAN", My.Resources.ZeroLengthString
                    mv_oConv = New IConvert
                    ' A Unicode charset is assigned again so that the UTF-16 encoding follows the
                    ' new converter; the other charsets do not depend on byte order.
                    Select Case mv_Code
                        Case BinaryCharSet.Unicode
                            CharSet = BinaryCharSet.Unicode
                    End Select
                Case "BIGENDIAN"
                    mv_oConv = New MConvert
                    Select Case mv_Code
                        Case BinaryCharSet.Unicode
                            CharSet = BinaryCharSet.Unicode
                    End Select
                Case Else
                    ' An unknown name is reported and leaves the previous converter in place.
                    [Error].Raise(-2147221502, , mv_ObjectName, value)
            End Select
        End Set
    End Property

    ''' <summary>
    ''' Names every byte order a caller uses by "LITTLEENDIAN" or "BIGENDIAN": "II"/"Intel" and the
    ''' IConvert's name are little-endian, "MM"/"Motorola" and the MConvert's name big-endian.
    ''' </summary>
    Private Shared Function OrderName(ByVal value As String) As String
        ' The case labels are evaluated on each call, so two converter instances are created just
        ' to read their names. Any value not listed comes back only upper-cased, and callers test
        ' for exactly "LITTLEENDIAN" or "BIGENDIAN" to tell a known order from an unknown one.
        Select Case value.ToUpper
            Case "LITTLEENDIAN", "II", "INTEL", New IConvert().ByteOrder.ToUpper : Return "LITTLEENDIAN"
            Case "BIGENDIAN", "MM", "MOTOROLA", New MConvert().ByteOrder.ToUpper : Return "BIGENDIAN"
        End Select
        Return value.ToUpper
    End Function

    ''' -----------------------------------------------------------------------------
    ''' Property CharSet as BinaryCharSet = Default
    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Zeichensatz festlegen, in dem mit den Getroutinen ausgewertet oder mit den
    ''' Setroutinen eingefügt wird.
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Public Property CharSet() As BinaryCharSet
        Get
            ' Returns the last charset that was stored; when a code page could not be loaded, this
            ' reads Default rather than CodePage.
            Return mv_Code
        End Get
        Set(ByVal Value As BinaryCharSet)
            ' Each branch only swaps the Encoding used by all text methods; bytes already in the
            ' buffer are not re-encoded.
            Select Case Value
                Case BinaryCharSet.Default : mv_TextConvert = System.Text.Encoding.Default
                Case BinaryCharSet.Ascii : mv_TextConvert = System.Text.Encoding.ASCII
                Case BinaryCharSet.UTF7 : mv_TextConvert = System.Text.Encoding.UTF7
                Case BinaryCharSet.UTF8 : mv_TextConvert = System.Text.Encoding.UTF8
                Case BinaryCharSet.UTF32 : mv_TextConvert = System.Text.Encoding.UTF32
                ' UTF-16 has two byte orders, so the Unicode choice follows the current
                ' converter's order name: after big-endian "A" is written as 00 41, after
                ' little-endian as 41 00.
                Case BinaryCharSet.Unicode
                    Select Case OrderName(mv_oConv.ByteOrder)
                        Case "LITTLEENDIAN" : mv_TextConvert = System.Text.Encoding.Unicode
                        Case "BIGENDIAN" : mv_TextConvert = System.Text.Encoding.BigEndianUnicode
                    End Select
                ' The Macintosh charset is loaded through Encoding.GetEncoding with the fixed code
                ' page number 10000.
                Case BinaryCharSet.Macintosh : mv_TextConvert = System.Text.Encoding.GetEncoding(10000)
                Case BinaryCharSet.CodePage
                    Try
                        ' Uses the number already held in mv_CodePageNumber, because this branch
                        ' takes no number of its own; to pick another table, set CodePageNumber
                        ' instead.
                        mv_TextConvert = System.Text.Encoding.GetEncoding(mv_CodePageNumber)
                    Catch ex As ArgumentOutOfRangeException
                        ' Whichever exception GetEncoding throws, the charset falls back to the
                        ' system default encoding, and Value is rewritten so that mv_Code records
                        ' Default instead of CodePage.
                        [Error].Raise(-2147221499, , ex.Source, mv_CodePageNumber)
                        Value = BinaryCharSet.Default
                        mv_TextConvert = System.Text.Encoding.Default
                    Catch ex As NotSupportedException
                        [Error].Raise(-2147221499, , ex.Source, mv_CodePageNumber)
                        Value = BinaryCharSet.Default
                        mv_TextConvert = System.Text.Encoding.Default
                    Catch ex As Exception
                        [Error].Raise(-2147221499, ex.Message, ex.Source, mv_CodePageNumber)
                        Value = BinaryCharSet.Default
                        mv_TextConvert = System.Text.Encoding.Default
                    End Try
                Case Else
                    ' Values outside the listed enum members change nothing, not even mv_Code.
                    Exit Property
            End Select
            ' This is reached only after an encoding was assigned, so mv_Code and mv_TextConvert
            ' change together.
            mv_Code = Value
        End Set
    End Property

    ''' -----------------------------------------------------------------------------
    ''' Property CodePageNumber as Integer
    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Nummer der festzulegenden Zeichensatztabelle.
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Public Property CodePageNumber() As Integer
        Get
            Return mv_CodePageNumber
        End Get
        Set(ByVal Value As Integer)
            ' A number whose table loads switches the charset to CodePage. On any failure the
            ' charset falls back to Default and the system default encoding.
            Try
                mv_TextConvert = System.Text.Encoding.GetEncoding(Value)
                mv_Code = BinaryCharSet.CodePage
            Catch ex As ArgumentOutOfRangeException
                [Error].Raise(-2147221499, , ex.Source, mv_CodePageNumber)
                mv_Code = BinaryCharSet.Default
                mv_TextConvert = System.Text.Encoding.Default
            Catch ex As NotSupportedException
                [Error].Raise(-2147221499, , ex.Source, mv_CodePageNumber)
                mv_Code = BinaryCharSet.Default
                mv_TextConvert = System.Text.Encoding.Default
            Catch ex As Exception
                [Error].Raise(-2147221499, ex.Message, ex.Source, mv_CodePageNumber)
                mv_Code = BinaryCharSet.Default
                mv_TextConvert = System.Text.Encoding.Default
            End Try
            ' The number is stored even when loading failed, so CodePageNumber can return a number
            ' whose table is not in use; a later CharSet = CodePage tries that number again.
            mv_CodePageNumber = Value
        End Set
    End Property

    ''' -----------------------------------------------------------------------------
    ''' Property Cursor
    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Zeigt auf die Position für die get- bzw. set-Methoden "...ByCursor".
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Public Property Cursor() As Integer
        Get
            Return mv_PositionCursor
        End Get
        Set(ByVal value As Integer)
            ' Values are clamped to 0..Count, and Cursor = Count is the end-of-data position: with
            ' 10 bytes, Cursor = 15 stores 10 and Cursor = -3 stores 0. Code inside the class
            ' writes the field directly and does not go through this clamp.
            If value < 0 Then value = 0
            mv_PositionCursor = value
            If mv_PositionCursor > mv_Array.Length Then mv_PositionCursor = mv_Array.Length
        End Set
    End Property

    Public Property Name() As String
        Get
            Return mv_Name
        End Get
        Set(ByVal Value As String)
            mv_Name = Value
            ' Keeps the error prefix in step with the new name.
            mv_ObjectName = MyBase.GetType.Name & My.Resources.BinaryClass_ObjectName_Sep2 & mv_Name & My.Resources.BinaryClass_ObjectName_Sep3
        End Set
    End Property

    Public Property File() As String
        Get
            Return mv_File
        End Get
        Set(ByVal Value As String)
            ' Only remembers the path used by ReadFile and WriteFile calls without a file name;
            ' nothing is read or written here.
            mv_File = Value
        End Set
    End Property

    ''' -----------------------------------------------------------------------------
    ''' Sub Resize(size as Integer)
    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Pufferbereich in der Größe vergrößern/verkleinern.
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Public Sub Resize(ByVal Size As UInteger)
        ' Growing pads with zero bytes and shrinking drops the tail; in both cases the cursor goes
        ' back to 0, so cursor-based reads restart at the beginning. CInt throws OverflowException
        ' for sizes above Integer.MaxValue.
        Array.Resize(mv_Array, CInt(Size))
        ReDim Preserve mv_Array(CInt(Size) - 1)
        mv_PositionCursor = 0
    End Sub

    Public Sub Resize(ByVal iValue As Integer)
        ' A negative size makes Array.Resize throw ArgumentOutOfRangeException. Otherwise this
        ' behaves like the unsigned overload and also resets the cursor to 0.
        Array.Resize(mv_Array, iValue)
        mv_PositionCursor = 0
    End Sub

    ''' <summary>
    ''' Grösse des Puffers liefern.
    ''' </summary>
    Public ReadOnly Property Count() As Integer
        Get
            ' Count is also the largest value the Cursor property accepts.
            Return mv_Array.Length
        End Get
    End Property

    ''' -----------------------------------------------------------------------------
    ''' Function Add(ByRef value() As Byte) As Boolean
    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Bytes am Ende des Puffers anhängen.
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Public Overloads Function Add(ByRef Value() As Byte) As Boolean
        ' Appends a copy of the bytes and leaves the cursor where it was, so a following ByCursor
        ' read starts at its old place. For example, a 4-byte buffer plus 3 bytes gives Count 7,
        ' with the new bytes at 4..6.
        Dim AddLength As Integer = Value.Length
        Dim OldLength As Integer = mv_Array.Length

        System.Array.Resize(mv_Array, OldLength + AddLength)
        System.Array.Copy(Value, 0, mv_Array, OldLength, AddLength)

        Return True
    End Function

    ''' -----------------------------------------------------------------------------
    ''' Function Add(ByRef value As String) As Boolean
    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' String am Ende anhängen. Beispiel: Binary.Add("Test Text")
    ''' </summary>
    ''' <remarks>Der Aufruf von "Add" hat das selbe Resultat wie
    ''' ein "insString(Value)"</remarks>
    ''' -----------------------------------------------------------------------------
    Public Overloads Function Add(ByRef Value As String) As Boolean
        ' Delegates with the default position -1, which insString turns into an append at the end;
        ' the cursor is not moved.
        Return insString(Value)
    End Function

    ''' -----------------------------------------------------------------------------
    ''' Function Add(ByRef Value As Binary) As Boolean
    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Binary anhängen. Beispiel: Binary.Add(Other_Binary)
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Public Overloads Function Add(ByRef Value As Binary) As Boolean
        ' The source's bytes are appended through a getByteArray copy; this instance's cursor is
        ' left unchanged.
        Dim AddLength As Integer = Value.Count
        Dim OldLength As Integer = mv_Array.Length

        System.Array.Resize(mv_Array, OldLength + AddLength)
        System.Array.Copy(Value.getByteArray(), 0, mv_Array, OldLength, AddLength)

        Return True
    End Function

    ''' -----------------------------------------------------------------------------
    ''' Function ReadFile(Optional ByVal Filename As String = "", Optional ByRef BytesLength As Integer
    ''' = -1) As Boolean
    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Daten aus einer Datei lesen.
    ''' </summary>
    ''' <param name="BytesLength">Optional. Anzahl einzulesende Bytes. Default= -1 = ganzes File.</param>
    ''' -----------------------------------------------------------------------------
    Public Function ReadFile(Optional ByVal Filename As String = "", Optional ByRef BytesLength As Integer = -1) As Boolean
        Dim oInputStream As IO.FileStream = Nothing
        ' An empty name falls back to the path held by File, which is set by the File property and
        ' by successful ReadFile and WriteFile calls.
        If Filename.Length = 0 Then Filename = mv_File
        ReadFile = True
        Try
            ' A value of -1 reads the whole file in one call; any other value reads at most that
            ' many bytes from the start of the file.
            If BytesLength = -1 Then
                ' The buffer is replaced by the new array, so earlier contents are dropped, and
                ' the name is remembered only after the read succeeded.
                mv_Array = My.Computer.FileSystem.ReadAllBytes(Filename)
                mv_File = Filename
            Else
                Try
                    oInputStream = IO.File.OpenRead(Filename)
                    ' BytesLength is ByRef, so the caller sees the clamped count: asking for 1000
                    ' bytes from a 300-byte file sizes the buffer to 300 and hands back 300.
                    If BytesLength > oInputStream.Length Then BytesLength = CInt(oInputStream.Length)
                    System.Array.Resize(mv_Array, BytesLength)
                    oInputStream.Read(mv_Array, 0, BytesLength)
                    ' The stream is closed here on success and in the Catch on failure, so the
                    ' handle is released on both paths.
                    oInputStream.Close()
                    oInputStream.Dispose()
                    mv_File = Filename
                Catch ex As Exception
                    ' Errors of the partial read are handled here so that the stream can be
                    ' closed; errors of ReadAllBytes reach the outer Catch.
                    If oInputStream IsNot Nothing Then
                        oInputStream.Close()
                        oInputStream.Dispose()
                    End If
                    ReadFile = False
                    [Error].Raise(vbObjectError + Err.Number, Err.Number & My.Resources.BinaryClass_ReadFile_Exception1_Sep1 & ex.Message, mv_ObjectName _
                            , Filename & My.Resources.BinaryClass_ReadFile_Exception1_Sep2 & BytesLength.ToString & My.Resources.BinaryClass_ReadFile_Exception1_Sep3)
                End Try
                oInputStream = Nothing
            End If
        Catch ex As Exception
            ReadFile = False
            [Error].Raise(vbObjectError + Err.Number, Err.Number & My.Resources.BinaryClass_ReadFile_Exception1_Sep1 & ex.Message, mv_ObjectName _
                    , Filename)
        End Try
        ' Every path, successful or not, puts the cursor back to 0, so cursor-based reads start at
        ' the first loaded byte.
        mv_PositionCursor = 0
    End Function

    ''' -----------------------------------------------------------------------------
    ''' Function WriteFile(Optional ByVal Filename As String = "") As Boolean
    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Daten in eine Datei schreiben.
    ''' </summary>
    ''' <param name="Filename">Optional. Dateiname. Ist Defaultval="$lt;leer$gt;", wird der interne
    ''' Dateiname verwendet, der beim Lesen angegeben wurde.</param>
    ''' -----------------------------------------------------------------------------
    Public Function WriteFile(Optional ByVal Filename As String = "") As Boolean
        Dim bOK As Boolean = False

        ' Without an argument the remembered path is used. If there is none, the call returns
        ' False before the Try, so neither the disk nor the cursor is touched.
        If String.IsNullOrEmpty(Filename) Then Filename = mv_File
        If String.IsNullOrEmpty(Filename) Then Return False

        bOK = True
        Dim lngBytesWritten As Integer
        Dim strTempFileName As String = Nothing
        Dim bHasOriginalTemp As Boolean = False
        Try
            Try
                ' With Backup on, an existing file is moved to a temporary name obtained from
                ' RenraRia.Path.GetTemporaryFileName with the file's directory and name plus a
                ' marker resource, so that it can be moved back if writing fails.
                If _Backup Then
                    If System.IO.File.Exists(Filename) Then
                        strTempFileName = RenraRia.Path.GetTemporaryFileName(System.IO.Path.GetDirectoryName(Filename), False, System.IO.Path.GetFileName(Filename) & My.Resources.BinaryClass_WriteFile_Param1_Tempmarker)
                        System.IO.File.Move(Filename, strTempFileName)
                        bHasOriginalTemp = True
                    End If
                End If
                Dim FS As FileStream = Nothing
                Dim BuffMod As Integer
                Try
                    ' File.OpenWrite opens an existing file without truncating it, so the Finally
                    ' below sets the length when Backup is off; with Backup on, the old file was
                    ' moved away and a new file is created.
                    FS = System.IO.File.OpenWrite(Filename)
                    ' The buffer is written in 16384-byte blocks followed by one shorter rest. For
                    ' 40000 bytes, BuffMod = 7232 and the loop bound is 40000-16384-7232 = 16384,
                    ' so blocks go at 0 and 16384 and the rest covers 32768..39999. For 16384
                    ' bytes the loop runs once with no rest; for 100 bytes only the rest is
                    ' written.
                    BuffMod = mv_Array.Length Mod 16384
                    ' write big data...
                    For lngBytesWritten = 0 To mv_Array.Length - 16384 - BuffMod Step 16384
                        FS.Write(mv_Array, lngBytesWritten, 16384)
                    Next
                    ' write rest...
                    If BuffMod > 0 Then FS.Write(mv_Array, mv_Array.Length - BuffMod, BuffMod)
                Finally
                    If FS IsNot Nothing Then
                        ' Cuts off bytes left over from a longer previous file, which OpenWrite
                        ' would otherwise keep after the new data.
                        If _Backup = False Then FS.SetLength(mv_Array.Length)
                        FS.Flush()
                        FS.Close()
                        FS.Dispose()
                    End If
                End Try
                ' Only after the write succeeded is the new name remembered and the moved original
                ' deleted.
                mv_File = Filename
                If bHasOriginalTemp Then
                    System.IO.File.Delete(strTempFileName)
                End If
                Return True
            Catch ex As Exception
                [Error].Raise(vbObjectError + Err.Number, Err.Number & My.Resources.BinaryClass_ReadFile_Exception1_Sep1 & ex.Message _
                        , mv_ObjectName, Filename)
                ' On failure the previous state is restored: the partly written file is deleted
                ' and the moved original goes back under its name. Without a backup, the partial
                ' file stays on disk.
                If bHasOriginalTemp Then
                    If System.IO.File.Exists(Filename) Then
                        System.IO.File.Delete(Filename)
                    End If
                    System.IO.File.Move(strTempFileName, Filename)
                End If
                Return False
            End Try
        Finally
            ' This runs after either return inside the Try, so every write attempt that got this
            ' far leaves the cursor at Count.
            mv_PositionCursor = mv_Array.Length
        End Try
    End Function

    ''' <summary>
    ''' Decodes Length bytes at the cursor with the current encoding and moves the cursor past them;
    ''' -1 means up to the end of the buffer.
    ''' </summary>
    Public Function getStringByCursor(Optional ByVal Length As Integer = -1) As String
        Dim Pos As Integer
        Dim FuncName As String = mv_ObjectName & My.Resources.BinaryClass_getStringByCursor_FuncName

        ' At or past the end nothing is read, and the cursor keeps its value.
        If mv_PositionCursor >= mv_Array.Length Then
            [Error].Raise(-2147221500, , FuncName _
                    , mv_PositionCursor.ToString)
            Return My.Resources.ZeroLengthString
        End If

        Pos = mv_PositionCursor
        If Length = -1 Then Length = mv_Array.Length - Pos
        ' check position
        If Pos + Length > mv_Array.Length Then
            [Error].Raise(-2147221501, , FuncName _
                    , mv_PositionCursor.ToString & My.Resources.BinaryClass_getStringByCursor_Exception02_Sep1 & Length.ToString)
            ' Too long a request is reported but still served with what remains. With Count 10,
            ' cursor 4 and Length 8, the error carries 4 and 8, Length becomes 6, the cursor goes
            ' to 10 and bytes 4..9 are decoded.
            Length = mv_Array.Length - Pos
        End If
        ' the end...
        mv_PositionCursor = Pos + Length
        ' return
        Select Case Length
            Case Is > 0 : Return mv_TextConvert.GetString(mv_Array, Pos, Length)
            ' A length of 0, or a negative one other than -1, reads nothing, sends the cursor to
            ' the end and is reported, so a zero-length read counts as a failure.
            Case Else
                mv_PositionCursor = mv_Array.Length
                [Error].Raise(-2147221500, , FuncName _
                        , mv_PositionCursor.ToString & My.Resources.BinaryClass_getStringByCursor_Exception02_Sep1 & Length.ToString)
                Return My.Resources.ZeroLengthString
        End Select
    End Function

    ''' <summary>
    ''' Same decoding as getStringByCursor, but at an explicit Start and without touching the
    ''' cursor.
    ''' </summary>
    Public Function getString(Optional ByVal Start As Integer = 0, Optional ByVal Length As Integer = -1) As String
        Dim FuncName As String
        ' get len if not given
        If Length = -1 Then Length = mv_Array.Length - Start
        FuncName = mv_ObjectName & My.Resources.BinaryClass_getString_FuncName
        ' check position
        If Start + Length > mv_Array.Length Then
            ' Here the length is clamped before the report, so the error carries the shortened
            ' value: Count 10, Start 7, Length 5 decodes 3 bytes and reports 7 and 3.
            Length = mv_Array.Length - Start
            [Error].Raise(-2147221501, , FuncName _
                    , Start.ToString & My.Resources.BinaryClass_getStringByCursor_Exception02_Sep1 & Length.ToString)
        End If
        ' return
        Select Case Length
            Case Is > 0 : Return mv_TextConvert.GetString(mv_Array, Start, Length)
            ' A Start at or past Count leaves no positive length and ends up in this branch.
            Case Else
                [Error].Raise(-2147221500, , FuncName _
                        , Start.ToString & My.Resources.BinaryClass_getStringByCursor_Exception02_Sep1 & Length.ToString)
                Return My.Resources.ZeroLengthString
        End Select
    End Function

    ''' <summary>
    ''' Unlike the ByCursor variant, this leaves the cursor untouched, so the same string can be
    ''' read repeatedly.
    ''' </summary>
    Public Function getASCIIZ(Optional ByVal Start As Integer = 0, Optional ByVal Length As Integer = 0) As String
        '@C
        '----------------------------------------------------------------------
        'Name:              getASCIIZ
        'Zweck:             liefert einen ASCIIZ String
        '                   (String bis Byte 0)
        'Parameter:         Start = Startposition (optional)
        '                   Length = maximale Länge (optional)
        'Resultat:          gibt String zurück
        '----------------------------------------------------------------------
        '@H
        Dim endpos As Integer
        Dim FuncName As String

        FuncName = mv_ObjectName & My.Resources.ZeroLengthString

        ' Negative starts are moved to 0; a start at or beyond Count is reported and returns the
        ' ZeroLengthString resource.
        If Start < 0 Then Start = 0
        ' check pos
        If Start >= mv_Array.Length Then
            [Error].Raise(-2147221500, , FuncName, Start.ToString)
            Return My.Resources.ZeroLengthString
        End If
        ' Length < 1 searches for a zero byte up to the end of the buffer, and a positive Length
        ' limits the search window. For bytes 41 42 00 43 with Start 0, Length 0 gives the text of
        ' 41 42, while Length 1 finds no zero in its window and gives only 41.
        If Length < 1 Then
            endpos = System.Array.IndexOf(mv_Array, CType(0, Byte), Start)
            If endpos = -1 Then endpos = mv_Array.Length
        Else
            ' The window is clamped to the buffer before searching, so Array.IndexOf never
            ' receives a count that runs past the end.
            If Start + Length > mv_Array.Length Then Length = mv_Array.Length - Start
            If Length < 1 Then Return My.Resources.ZeroLengthString
            endpos = System.Array.IndexOf(mv_Array, CType(0, Byte), Start, Length)
            If endpos = -1 Then endpos = Start + Length
        End If
        ' The terminator is excluded because endpos points at it, or at the window or buffer end
        ' when none was found.
        Return mv_TextConvert.GetString(mv_Array, Start, endpos - Start)

    End Function

    ''' <summary>
    ''' Reads a zero-terminated string at the cursor and moves the cursor past the terminator, so
    ''' repeated calls walk a list of such strings. For 41 00 42 00 from cursor 0, the first call
    ''' gives the text of 41 with cursor 2, and the second gives 42 with cursor 4.
    ''' </summary>
    Public Function getASCIIZByCursor() As String
        Dim TermPos As Integer
        Dim FuncName As String
        Dim Start As Integer

        FuncName = mv_ObjectName & My.Resources.ZeroLengthString

        Start = mv_PositionCursor
        ' check pos
        If Start >= mv_Array.Length Then
            [Error].Raise(-2147221500, , FuncName, Start.ToString)
            mv_PositionCursor = mv_Array.Length
            Return My.Resources.ZeroLengthString
        End If
        ' get datas
        TermPos = System.Array.IndexOf(mv_Array, CType(0, Byte), Start)
        ' Without a following zero byte, the text runs to the end and the cursor becomes Count +
        ' 1; the next call of this method then reports an error and sets it back to Count.
        If TermPos = -1 Then TermPos = mv_Array.Length
        ' prepare next call
        mv_PositionCursor = TermPos + 1
        ' return value
        Return mv_TextConvert.GetString(mv_Array, Start, TermPos - Start)
    End Function

    ''' <summary>
    ''' Works like getASCIIZ without a length, but stops at the byte of Endmark instead of zero, and
    ''' does not use the cursor.
    ''' </summary>
    Public Function getString2EndMark(ByVal Endmark As Char, ByVal Start As Integer) As String
        Dim TermPos As Integer
        Dim FuncName As String

        FuncName = mv_ObjectName & My.Resources.ZeroLengthString

        If Start < 0 Then Start = 0
        ' check pos
        If (Start >= mv_Array.Length) Then
            [Error].Raise(-2147221500, , FuncName, Start.ToString)
            Return My.Resources.ZeroLengthString
        End If
        ' Only the low 8 bits of the character code are searched for, so a mark outside one byte
        ' is cut down: "€" (U+20AC) looks for byte AC.
        TermPos = System.Array.IndexOf(mv_Array, CByte(AscW(Endmark) And &HFF), Start)
        If TermPos = -1 Then TermPos = mv_Array.Length
        Return mv_TextConvert.GetString(mv_Array, Start, TermPos - Start)
    End Function

    ''' <summary>
    ''' Inserts the encoded text at the cursor, shifting the rest of the buffer right, and leaves
    ''' the cursor just after the inserted bytes so that consecutive inserts come out in order.
    ''' </summary>
    Public Function insStringByCursor(ByRef Value As String) As Boolean
        Dim OldLength, Start, AddLength As Integer

        ' The size comes from the encoding rather than Value.Length, since one character can take
        ' several bytes.
        AddLength = mv_TextConvert.GetByteCount(Value)
        OldLength = mv_Array.Length
        '----- position
        Start = mv_PositionCursor
        If Start < 0 Then Start = 0

        ' nothing to insert
        If AddLength = 0 Then Return True
        ' illegal value
        If Start > OldLength Then
            ' Inserting at Count is an append. Only a cursor beyond Count is rejected, and the
            ' buffer stays unchanged.
            [Error].Raise(-2147221500, , mv_ObjectName & My.Resources.ZeroLengthString, Start.ToString & My.Resources.BinaryClass_getStringByCursor_Exception02_Sep1 & AddLength.ToString)
            Return False
        End If
        ' resize array
        System.Array.Resize(mv_Array, OldLength + AddLength)
        ' if insert in the middle of array
        If Start < OldLength Then System.Array.Copy(mv_Array, Start, mv_Array, Start + AddLength, OldLength - Start)
        ' The tail is shifted before the text is copied in, and Array.Copy handles the overlapping
        ' source and target correctly. For ABCD with cursor 2 and xy in a one-byte encoding: the
        ' resize gives ABCD plus two zeros, the shift gives ABCDCD, the copy gives ABxyCD, and the
        ' cursor becomes 4.
        mv_PositionCursor = Start + AddLength
        ' insert text
        System.Array.Copy(mv_TextConvert.GetBytes(Value), 0, mv_Array, Start, AddLength)
        Return True
    End Function
    ''' -----------------------------------------------------------------------------
    ''' Function insString(ByRef value As String, Optional ByVal pos As Integer = -1) As Boolean
    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' String in Array einfügen
    ''' </summary>
    ''' <param name="Position">Wenn keine (-1) Position angegeben ist, wird der String
    ''' am Ende des Arrays eingefügt.</param>
    ''' -----------------------------------------------------------------------------
    Public Function insString(ByRef Value As String, Optional ByVal Position As Integer = -1) As Boolean
        ' Performs the same insertion as insStringByCursor at an explicit Position, but leaves the
        ' cursor alone.
        Dim OldLength, Start, AddLength As Integer

        AddLength = mv_TextConvert.GetByteCount(Value)
        OldLength = mv_Array.Length
        '----- position
        Start = Position
        ' Any negative Position appends; on a 10-byte buffer, Position -1 inserts at 10.
        If Start < 0 Then Start = OldLength

        ' nothing to insert
        If AddLength = 0 Then Return True
        ' illegal value
        If Start > OldLength Then
            ' A position past Count is rejected and the buffer is left as it was.
            [Error].Raise(-2147221500, , mv_ObjectName & My.Resources.ZeroLengthString, Start.ToString & My.Resources.BinaryClass_getStringByCursor_Exception02_Sep1 & AddLength.ToString)
            Return False
        End If
        ' resize array
        System.Array.Resize(mv_Array, OldLength + AddLength)
        ' if insert in the middle of array
        If Start < OldLength Then System.Array.Copy(mv_Array, Start, mv_Array, Start + AddLength, OldLength - Start)
        ' insert text
        System.Array.Copy(mv_TextConvert.GetBytes(Value), 0, mv_Array, Start, AddLength)
        Return True
    End Function

    ''' <summary>
    ''' The cursor form of getString2EndMark reads up to the low byte of Endmark and moves the
    ''' cursor past the mark, which splits delimited fields in sequence. For "a,b" with mark ","
    ''' from cursor 0, it gives a (cursor 2), then b (cursor 4, that is Count + 1, as no mark
    ''' followed).
    ''' </summary>
    Public Function getString2EndMark(ByVal Endmark As Char) As String
        Dim Start As Integer
        Dim TermPos As Integer
        Dim FuncName As String

        Start = mv_PositionCursor

        FuncName = mv_ObjectName & My.Resources.ZeroLengthString

        ' check pos
        If (Start >= mv_Array.Length) Then
            [Error].Raise(-2147221500, , FuncName, Start.ToString)
            mv_PositionCursor = mv_Array.Length
            Return My.Resources.ZeroLengthString
        End If
        TermPos = System.Array.IndexOf(mv_Array, CByte(AscW(Endmark) And &HFF), Start)
        If TermPos = -1 Then TermPos = mv_Array.Length
        mv_PositionCursor = TermPos + 1
        Return mv_TextConvert.GetString(mv_Array, Start, TermPos - Start)
    End Function

    ''' <summary>
    ''' Copies Length bytes from the cursor into a new array and advances the cursor; -1 copies the
    ''' rest. An empty buffer returns an empty array without a report. An overrun is reported,
    ''' returns an empty array and leaves the cursor unchanged.
    ''' </summary>
    Public Function getByteArrayByCursor(Optional ByVal Length As Integer = -1) As Byte()
        Dim a() As [Byte]
        Dim Start As Integer

        Start = mv_PositionCursor
        If Length < 0 Then Length = mv_Array.Length - Start
        If mv_Array.Length > 0 Then
            If (Start + Length) <= mv_Array.Length Then
                ReDim a(Length - 1)
                System.Array.Copy(mv_Array, Start, a, 0, Length)
                mv_PositionCursor = Start + Length
                Return a
            End If
            [Error].Raise(-2147221500, , mv_ObjectName & My.Resources.ZeroLengthString, Start.ToString & My.Resources.BinaryClass_getStringByCursor_Exception02_Sep1 & Length.ToString)
        End If
        Return New Byte() {}
    End Function

    ''' <summary>
    ''' Returns a copy, so changes to the result never reach the buffer; toArray is the method that
    ''' hands out the buffer itself. getByteArray() on 5 bytes copies all 5, and getByteArray(2)
    ''' copies bytes 2..4.
    ''' </summary>
    Public Function getByteArray(Optional ByVal Start As Integer = -1, Optional ByVal Length As Integer = -1) As Byte()
        Dim a() As [Byte]

        If Start < 0 Then Start = 0
        If Length < 0 Then Length = mv_Array.Length - Start
        If mv_Array.Length > 0 Then
            If Start + Length <= mv_Array.Length Then
                ReDim a(Length - 1)
                System.Array.Copy(mv_Array, Start, a, 0, Length)
                Return a
            End If
            [Error].Raise(-2147221500, , mv_ObjectName & My.Resources.ZeroLengthString, Start.ToString & My.Resources.BinaryClass_getStringByCursor_Exception02_Sep1 & Length.ToString)
        End If
        Return New Byte() {}
    End Function

    ''' <summary>
    ''' Cuts a new Binary from the bytes at the cursor and advances the cursor; the piece gets its
    ''' own copy of the bytes and this instance's charset and code page.
    ''' </summary>
    Public Function getSubBinaryByCursor(Optional ByVal Length As Integer = -1, Optional ByVal ByteOrder As String = "", Optional ByVal Name As String = Nothing) As Binary
        Dim BinPos As Integer
        Dim FuncName As String

        If mv_PositionCursor < 0 Then mv_PositionCursor = 0
        ' save position
        BinPos = mv_PositionCursor
        ' if not given, use Source's ByteOrder
        Select Case OrderName(ByteOrder)
            ' A recognised order name or alias is normalised; anything OrderName does not map,
            ' including the default argument, takes this instance's ByteOrder.
            Case "LITTLEENDIAN", "BIGENDIAN" : ByteOrder = OrderName(ByteOrder)
            Case Else : ByteOrder = Me.ByteOrder
        End Select

        ' get new binary
        FuncName = mv_ObjectName & My.Resources.BinaryClass_getSubBinary_OperationName
        ' At or past the end, an empty Binary is returned, named from this name plus the Info2
        ' resource unless a name was given, and the cursor stays where it was.
        If BinPos >= mv_Array.Length Then
            If Name Is Nothing Then Name = mv_Name & My.Resources.BinaryClass_getSubBinary_Info2
            [Error].Raise(-2147221500, , FuncName, BinPos.ToString)
            Return New Binary(Nothing, ByteOrder, Name, Me.mv_Code, Me.mv_CodePageNumber)
        End If

        If Length < 0 Then Length = Me.mv_Array.Length - BinPos
        ' The default name records where the piece came from: this Binary's name, the start
        ' position and the length, joined by separator resources.
        If Name Is Nothing Then Name = mv_Name & My.Resources.BinaryClass_ObjectName_Sep2 & BinPos.ToString & My.Resources.BinaryClass_getStringByCursor_Exception02_Sep1 & Length.ToString & My.Resources.BinaryClass_ReadFile_Exception1_Sep3
        ' A request that fits advances the cursor. An overrun moves the cursor to the end, is
        ' reported, and still returns everything from the start position on: with Count 10, cursor
        ' 6 and Length 8, the piece holds bytes 6..9 and the cursor becomes 10.
        If BinPos + Length <= mv_Array.Length Then
            mv_PositionCursor = BinPos + Length
            Return New Binary(getByteArray(BinPos, Length), ByteOrder, Name, Me.mv_Code, Me.mv_CodePageNumber)
        End If
        mv_PositionCursor = mv_Array.Length
        [Error].Raise(-2147221501, , mv_ObjectName & My.Resources.ZeroLengthString, BinPos.ToString & My.Resources.BinaryClass_getStringByCursor_Exception02_Sep1 & Length.ToString)
        Return New Binary(getByteArray(BinPos, -1), ByteOrder, Name, Me.mv_Code, Me.mv_CodePageNumber)
    End Function


    ''' <summary>
    ''' Same as getSubBinaryByCursor, but at an explicit Start and without touching the cursor.
    ''' </summary>
    Public Function getSubBinary(ByVal Start As Integer, Optional ByVal Length As Integer = -1, Optional ByVal ByteOrder As String = "", Optional ByVal Name As String = Nothing) As Binary
        Dim FuncName As String

        ' if not given, use Source's ByteOrder
        Select Case OrderName(ByteOrder)
            Case "LITTLEENDIAN", "BIGENDIAN" : ByteOrder = OrderName(ByteOrder)
            Case Else : ByteOrder = Me.ByteOrder
        End Select

        ' get new binary
        FuncName = mv_ObjectName & My.Resources.BinaryClass_getSubBinary_OperationName
        If Start >= mv_Array.Length Then
            If Name Is Nothing Then Name = mv_Name & My.Resources.BinaryClass_getSubBinary_Info2
            [Error].Raise(-2147221500, , FuncName, Start.ToString)
            Return New Binary(Nothing, ByteOrder, Name, Me.mv_Code, Me.mv_CodePageNumber)
        End If

        If Length < 0 Then Length = Me.mv_Array.Length - Start
        If Name Is Nothing Then Name = mv_Name & My.Resources.BinaryClass_ObjectName_Sep2 & Start.ToString & My.Resources.BinaryClass_getStringByCursor_Exception02_Sep1 & Length.ToString & My.Resources.BinaryClass_ReadFile_Exception1_Sep3
        If Start + Length <= mv_Array.Length Then
            Return New Binary(getByteArray(Start, Length), ByteOrder, Name, Me.mv_Code, Me.mv_CodePageNumber)
        End If
        [Error].Raise(-2147221501, , mv_ObjectName & My.Resources.ZeroLengthString, Start.ToString & My.Resources.BinaryClass_getStringByCursor_Exception02_Sep1 & Length.ToString)
        Return New Binary(getByteArray(Start, -1), ByteOrder, Name, Me.mv_Code, Me.mv_CodePageNumber)
    End Function

    ''' <summary>
    ''' Overwrites bytes at the cursor. The buffer never grows, so the whole write has to fit before
    ''' Count, and the cursor advances by Length on success.
    ''' </summary>
    Public Function setByteArrayByCursor(ByRef Value() As Byte, Optional ByVal Length As Integer = -1) As Boolean
        Dim Start As Integer

        If mv_PositionCursor < 0 Then mv_PositionCursor = 0
        Start = mv_PositionCursor
        If Length < 0 Then Length = Value.Length
        ' A cursor at or past Count is rejected first, even when Value is empty.
        If Start >= mv_Array.Length Then
            [Error].Raise(-2147221500, , mv_ObjectName & My.Resources.ZeroLengthString, Start.ToString)
            mv_PositionCursor = mv_Array.Length
            Return False
        End If
        ' An empty Value counts as success only when no bytes were asked for; a positive Length
        ' returns False without a report.
        If Value.Length = 0 Then
            If Length > 0 Then Return False
            Return True
        End If
        ' There are no partial writes. A Value that would run past Count writes nothing, is
        ' reported, and sends the cursor to the end: with Count 8, cursor 6 and 3 bytes, 6 + 3 >
        ' 8, so the buffer stays as it was.
        If Start + Length <= mv_Array.Length Then
            System.Array.Copy(Value, 0, mv_Array, Start, Length)
            mv_PositionCursor = Start + Length
            Return True
        Else
            [Error].Raise(-2147221500, , mv_ObjectName & My.Resources.ZeroLengthString _
                    , Start.ToString & My.Resources.BinaryClass_getStringByCursor_Exception02_Sep1 & Length.ToString)
            mv_PositionCursor = mv_Array.Length
            Return False
        End If
    End Function
    ''' <summary>
    ''' Overwrites at Offset with the first Length bytes of Value; the cursor is not used and the
    ''' buffer does not grow.
    ''' </summary>
    Public Function setByteArray(ByVal Offset As Integer, ByVal Value() As Byte, Optional ByVal Length As Integer = -1) As Boolean
        If Length < 0 Then Length = Value.Length
        If Value.Length = 0 Then
            If Length > 0 Then Return False
            Return True
        End If
        If Offset + Length <= mv_Array.Length Then
            System.Array.Copy(Value, 0, mv_Array, Offset, Length)
            Return True
        Else
            [Error].Raise(-2147221500, , mv_ObjectName & My.Resources.ZeroLengthString _
                    , Offset.ToString & My.Resources.BinaryClass_getStringByCursor_Exception02_Sep1 & Length.ToString)
            Return False
        End If
    End Function
    ''' <summary>
    ''' Copies from Value starting at SourcePosition. A negative Length takes the rest of Value, so
    ''' a 10-byte Value with SourcePosition 3 copies 7 bytes. A negative SourcePosition, or nothing
    ''' left to copy, returns False without a report.
    ''' </summary>
    Public Function setByteArray(ByVal Offset As Integer, ByVal Value() As Byte, ByVal SourcePosition As Integer, ByVal Length As Integer) As Boolean
        If SourcePosition < 0 Then Return False
        If Length < 0 Then
            Length = Value.Length - SourcePosition
            If Length <= 0 Then Return False
        End If
        If Value.Length = 0 Then
            If Length > 0 Then Return False
            Return True
        End If
        If Offset + Length <= mv_Array.Length Then
            System.Array.Copy(Value, SourcePosition, mv_Array, Offset, Length)
            Return True
        Else
            [Error].Raise(-2147221500, , mv_ObjectName & My.Resources.ZeroLengthString _
                    , Offset.ToString & My.Resources.BinaryClass_setByteArray_Exception01_Sep1 & SourcePosition.ToString & My.Resources.BinaryClass_setByteArray_Exception01_Sep2 & Length.ToString)
            Return False
        End If
    End Function

    ''' <summary>
    ''' Buffer.BlockCopy copies the raw bit pattern, so each SByte is stored in two's complement: -1
    ''' becomes FF and -128 becomes 80. Since an SByte is one byte wide, Length counts elements and
    ''' bytes alike.
    ''' </summary>
    Public Function setSByteArray(ByVal Start As Integer, ByVal Value() As SByte, Optional ByVal Length As Integer = -1) As Boolean
        If Length < 0 Then Length = Value.Length
        If Value.Length = 0 Then
            If Length > 0 Then Return False
            Return True
        End If
        If Start + Length <= mv_Array.Length Then
            System.Buffer.BlockCopy(Value, 0, mv_Array, Start, Length)
            Return True
        Else
            [Error].Raise(-2147221500, , mv_ObjectName & My.Resources.ZeroLengthString _
                    , Start.ToString & My.Resources.BinaryClass_getStringByCursor_Exception02_Sep1 & Length.ToString)
            Return False
        End If
    End Function

    ''' <summary>
    ''' Reads one byte at the cursor and advances it. A read at or past the end is reported, moves
    ''' the cursor to Count and returns 0, which by value alone cannot be told apart from a stored
    ''' zero.
    ''' </summary>
    Public Function getByte() As [Byte]
        Try
            Dim by As [Byte] = mv_Array(mv_PositionCursor)
            mv_PositionCursor += 1
            Return by
        Catch ex As Exception
            [Error].Raise(-2147221500, , mv_ObjectName & My.Resources.ZeroLengthString, mv_PositionCursor.ToString)
            mv_PositionCursor = mv_Array.Length
            Return 0
        End Try
    End Function
    ''' <summary>
    ''' Positional read that leaves the cursor untouched.
    ''' </summary>
    Public Function getByte(ByVal pos As Integer) As Byte
        Try
            Return mv_Array(pos)
        Catch ex As IndexOutOfRangeException
            [Error].Raise(-2147221500, , mv_ObjectName & My.Resources.ZeroLengthString, pos.ToString)
            Return 0
        Catch ex As NullReferenceException
            [Error].Raise(-2147221500, , mv_ObjectName & My.Resources.ZeroLengthString, pos.ToString)
            Return 0
        End Try
    End Function
    ''' <summary>
    ''' Cursor form of the signed read; the cursor advances only after the byte was read.
    ''' </summary>
    Public Function getSByte() As SByte
        Dim by As Byte
        Try
            by = mv_Array(mv_PositionCursor)
        Catch ex As System.IndexOutOfRangeException
            [Error].Raise(-2147221500, , mv_ObjectName & My.Resources.ZeroLengthString, mv_PositionCursor.ToString)
            mv_PositionCursor = mv_Array.Length
            Return 0
        End Try
        mv_PositionCursor += 1
        ' The byte is reinterpreted as signed. Bytes below 80 pass through unchanged. For 80..FF
        ' the byte is inverted and the result is minus that value minus one: FF inverts to 00 and
        ' gives -1, and 80 inverts to 7F and gives -128.
        If by < &H80 Then Return CType(by, SByte)
        by = CType(Not by, [Byte])
        Return CType(-CType(by, SByte) - 1, SByte)
    End Function

    ''' <summary>
    ''' Same signed conversion at an explicit position, without the cursor.
    ''' </summary>
    Public Function getSByte(ByVal Start As Integer) As SByte
        Dim by As Byte
        Try
            by = mv_Array(Start)
        Catch ex As System.IndexOutOfRangeException
            [Error].Raise(-2147221500, , mv_ObjectName & My.Resources.ZeroLengthString, Start.ToString)
            Return 0
        End Try
        ' not negative ?
        If by < &H80 Then Return CType(by, SByte)
        ' negative
        by = CType(Not by, [Byte])
        Return CType(-CType(by, SByte) - 1, SByte)
    End Function

    ''' <summary>
    ''' How the two bytes combine is left to the converter chosen by ByteOrder. The cursor moves on
    ''' by 2 only when the converter returned normally; any exception reports the position, sends
    ''' the cursor to Count and returns 0.
    ''' </summary>
    Public Function getUShort() As UShort
        Try
            getUShort = mv_oConv.getUShort(mv_Array, mv_PositionCursor)
            mv_PositionCursor += 2
        Catch ex As Exception
            [Error].Raise(-2147221500, , mv_ObjectName & My.Resources.ZeroLengthString _
                    , mv_PositionCursor.ToString)
            mv_PositionCursor = mv_Array.Length
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Offset form: failures return 0 and leave the cursor alone.
    ''' </summary>
    Public Function getUShort(ByVal Offset As Integer) As UShort
        Try
            Return mv_oConv.getUShort(mv_Array, Offset)
        Catch ex As Exception
            [Error].Raise(-2147221500, , mv_ObjectName & My.Resources.ZeroLengthString _
                    , Offset.ToString)
            Return 0
        End Try
    End Function
    ''' <summary>
    ''' Same pattern as getUShort for a signed 2-byte value.
    ''' </summary>
    Public Function getShort() As Short
        Try
            getShort = mv_oConv.getShort(mv_Array, mv_PositionCursor)
            mv_PositionCursor += 2
        Catch ex As Exception
            [Error].Raise(-2147221500, , mv_ObjectName & My.Resources.ZeroLengthString _
                    , mv_PositionCursor.ToString)
            mv_PositionCursor = mv_Array.Length
            Return 0
        End Try
    End Function


    ''' <summary>
    ''' Offset form of getShort; the cursor is not used.
    ''' </summary>
    Public Function getShort(ByVal Offset As Integer) As Short
        Try
            Return mv_oConv.getShort(mv_Array, Offset)
        Catch ex As Exception
            [Error].Raise(-2147221500, , mv_ObjectName & My.Resources.ZeroLengthString _
                    , Offset.ToString)
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Same pattern with a 4-byte step.
    ''' </summary>
    Public Function getUInteger() As UInteger
        Try
            getUInteger = mv_oConv.getUInteger(mv_Array, mv_PositionCursor)
            mv_PositionCursor += 4
        Catch ex As Exception
            [Error].Raise(-2147221500, , mv_ObjectName & My.Resources.ZeroLengthString _
                    , mv_PositionCursor.ToString)
            mv_PositionCursor = mv_Array.Length
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Offset form of getUInteger; the cursor is not used.
    ''' </summary>
    Public Function getUInteger(ByVal Offset As Integer) As UInteger
        Try
            Return mv_oConv.getUInteger(mv_Array, Offset)
        Catch ex As Exception
            [Error].Raise(-2147221500, , mv_ObjectName & My.Resources.ZeroLengthString _
                    , Offset.ToString)
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Same pattern as getUInteger for a signed 4-byte value.
    ''' </summary>
    Public Function getInteger() As Integer
        Try
            getInteger = mv_oConv.getInteger(mv_Array, mv_PositionCursor)
            mv_PositionCursor += 4
        Catch ex As Exception
            [Error].Raise(-2147221500, , mv_ObjectName & My.Resources.ZeroLengthString _
                    , mv_PositionCursor.ToString)
            mv_PositionCursor = mv_Array.Length
            Return 0
        End Try
    End Function
    ''' <summary>
    ''' Offset form of getInteger; the cursor is not used.
    ''' </summary>
    Public Function getInteger(ByVal Offset As Integer) As Integer
        Try
            Return mv_oConv.getInteger(mv_Array, Offset)
        Catch ex As Exception
            [Error].Raise(-2147221500, , mv_ObjectName & My.Resources.ZeroLengthString _
                    , Offset.ToString)
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Overwrites the byte at the cursor and advances it. Writing at Count fails, because the
    ''' buffer does not grow, and the cursor is then set to Count.
    ''' </summary>
    Public Function setByte(ByVal by As [Byte]) As Boolean
        Try
            mv_Array(mv_PositionCursor) = by
            mv_PositionCursor += 1
        Catch ex As Exception
            [Error].Raise(-2147221500, , mv_ObjectName & My.Resources.ZeroLengthString _
                    , mv_PositionCursor.ToString)
            mv_PositionCursor = mv_Array.Length
            Return False
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Positional write; the cursor is not used.
    ''' </summary>
    Public Function setByte(ByVal pos As Integer, ByVal by As Byte) As Boolean
        Try
            mv_Array(pos) = by
        Catch ex As Exception
            [Error].Raise(-2147221500, , mv_ObjectName & My.Resources.ZeroLengthString _
                    , pos.ToString)
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Stores a signed byte as two's complement by hand. Math.Sign(by) + 1 is 0 for negative, 1 for
    ''' zero and 2 for positive values. For a negative value, |by + 1| XOR FF gives the bit pattern:
    ''' -1 gives 0 XOR FF = FF, and -128 gives 127 XOR FF = 80. Positions outside the buffer are
    ''' reported and change nothing.
    ''' </summary>
    Public Function setSByte(ByVal pos As Integer, ByVal by As SByte) As Boolean
        If pos > -1 And pos < mv_Array.Length Then
            Select Case Math.Sign(by) + 1
                Case 1 : mv_Array(pos) = 0
                Case 2 : mv_Array(pos) = CType(by, Byte)
                Case 0 : mv_Array(pos) = CType(Math.Abs(by + 1) Xor &HFF, Byte)
            End Select
            Return True
        Else
            [Error].Raise(-2147221500, , mv_ObjectName & My.Resources.ZeroLengthString, pos.ToString)
            Return False
        End If
    End Function
    ''' <summary>
    ''' Cursor form of the same conversion. The cursor moves on only after a successful store and is
    ''' sent to Count when the position is bad.
    ''' </summary>
    Public Function setSByte(ByVal by As SByte) As Boolean
        If mv_PositionCursor > -1 And mv_PositionCursor < mv_Array.Length Then
            Select Case Math.Sign(by) + 1
                Case 1 : mv_Array(mv_PositionCursor) = 0
                Case 2 : mv_Array(mv_PositionCursor) = CType(by, Byte)
                Case 0 : mv_Array(mv_PositionCursor) = CType(Math.Abs(by + 1) Xor &HFF, Byte)
            End Select
        Else
            [Error].Raise(-2147221500, , mv_ObjectName & My.Resources.ZeroLengthString, mv_PositionCursor.ToString)
            mv_PositionCursor = mv_Array.Length
            Return False
        End If
        mv_PositionCursor += 1
        Return True
    End Function
    ''' <summary>
    ''' The converter writes the value in the current byte order and returns whether it succeeded;
    ''' only on True does the cursor move on by 2, otherwise it goes to Count.
    ''' </summary>
    Public Function setUShort(ByVal Value As UShort) As Boolean
        If mv_oConv.setUShort(mv_Array, mv_PositionCursor, Value) Then
            mv_PositionCursor += 2
        Else
            [Error].Raise(-2147221500, , mv_ObjectName & My.Resources.ZeroLengthString _
                    , mv_PositionCursor.ToString)
            mv_PositionCursor = mv_Array.Length
            Return False
        End If
        Return True
    End Function
    ''' <summary>
    ''' Offset form: a failed store is reported and returns False, and the cursor is not used.
    ''' </summary>
    Public Function setUShort(ByVal Offset As Integer, ByVal Value As UShort) As Boolean
        If mv_oConv.setUShort(mv_Array, Offset, Value) Then
            Return True
        Else
            [Error].Raise(-2147221500, , mv_ObjectName & My.Resources.ZeroLengthString _
                    , Offset.ToString)
            Return False
        End If
    End Function
    ''' <summary>
    ''' Same pattern as setUShort for a signed 2-byte value.
    ''' </summary>
    Public Function setShort(ByVal Value As Short) As Boolean
        If mv_oConv.setShort(mv_Array, mv_PositionCursor, Value) Then
            mv_PositionCursor += 2
        Else
            [Error].Raise(-2147221500, , mv_ObjectName & My.Resources.ZeroLengthString _
                    , mv_PositionCursor.ToString)
            mv_PositionCursor = mv_Array.Length
            Return False
        End If
        Return True
    End Function
    Public Function setShort(ByVal Offset As Integer, ByVal Value As Short) As Boolean
        If mv_oConv.setShort(mv_Array, Offset, Value) Then
            Return True
        Else
            [Error].Raise(-2147221500, , mv_ObjectName & My.Resources.ZeroLengthString _
                    , Offset.ToString)
            Return False
        End If
    End Function

    ''' <summary>
    ''' Same pattern with a 4-byte step.
    ''' </summary>
    Public Function setUInteger(ByVal Value As UInteger) As Boolean
        If mv_oConv.setUInteger(mv_Array, mv_PositionCursor, Value) Then
            mv_PositionCursor += 4
        Else
            [Error].Raise(-2147221500, , mv_ObjectName & My.Resources.ZeroLengthString _
                    , mv_PositionCursor.ToString)
            mv_PositionCursor = mv_Array.Length
            Return False
        End If
        Return True
    End Function
    Public Function setUInteger(ByVal Offset As Integer, ByVal Value As UInteger) As Boolean
        If mv_oConv.setUInteger(mv_Array, Offset, Value) Then
            Return True
        Else
            [Error].Raise(-2147221500, , mv_ObjectName & My.Resources.ZeroLengthString _
                    , Offset.ToString)
            Return False
        End If
    End Function

    ''' <summary>
    ''' Same pattern as setUInteger for a signed 4-byte value.
    ''' </summary>
    Public Function setInteger(ByVal Value As Integer) As Boolean
        If mv_oConv.setInteger(mv_Array, mv_PositionCursor, Value) Then
            mv_PositionCursor += 4
        Else
            [Error].Raise(-2147221500, , mv_ObjectName & My.Resources.ZeroLengthString _
                    , mv_PositionCursor.ToString)
            mv_PositionCursor = mv_Array.Length
            Return False
        End If
        Return True
    End Function
    Public Function setInteger(ByVal Offset As Integer, ByVal Value As Integer) As Boolean
        If mv_oConv.setInteger(mv_Array, Offset, Value) Then
            Return True
        Else
            [Error].Raise(-2147221500, , mv_ObjectName & My.Resources.ZeroLengthString _
                    , Offset.ToString)
            Return False
        End If
    End Function

    Public Function setString(ByRef Value As String) As Boolean
        Try
            ' Encodes straight into the existing buffer at the cursor, and Encoding.GetBytes
            ' throws when the bytes do not fit before Count, so the buffer never grows. The cursor
            ' advances by the number of bytes written: 3 for "abc" in a one-byte encoding, 6 in
            ' Unicode.
            mv_PositionCursor += mv_TextConvert.GetBytes(Value, 0, Value.Length, mv_Array, mv_PositionCursor)
            Return True
        Catch ex As Exception
            ' The report gives the character count of Value, not its encoded byte count.
            [Error].Raise(-2147221500, , mv_ObjectName & My.Resources.ZeroLengthString _
                    , mv_PositionCursor.ToString & My.Resources.BinaryClass_getStringByCursor_Exception02_Sep1 & Value.Length.ToString)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Writes at Start without using the cursor. Length -1, or one larger than the encoded size,
    ''' writes the whole encoded string. A smaller Length writes only the first bytes and can cut a
    ''' character in two: in UTF-8 "äb" encodes to 3 bytes, and Length 1 writes only the first byte
    ''' of ä.
    ''' </summary>
    Public Function setString(ByVal Start As Integer, ByRef Value As String, Optional ByVal Length As Integer = -1) As Boolean
        Try
            Select Case Length
                Case -1 : Length = mv_TextConvert.GetByteCount(Value)
                Case Is > mv_TextConvert.GetByteCount(Value) : Length = mv_TextConvert.GetByteCount(Value)
            End Select
            ' Values that do not fit before Count make Array.Copy throw, and the Catch reports
            ' them.
            Array.Copy(mv_TextConvert.GetBytes(Value), 0, mv_Array, Start, Length)
            Return True
        Catch ex As Exception
            [Error].Raise(-2147221500, , mv_ObjectName & My.Resources.ZeroLengthString _
                    , Start.ToString & My.Resources.BinaryClass_getStringByCursor_Exception02_Sep1 & Value.Length.ToString)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns how many bytes Value takes in the current encoding, which is what insString and
    ''' setString write: "ab" is 2 bytes in ASCII, 4 in Unicode and 8 in UTF-32.
    ''' </summary>
    Public Function GetCodedStringLen(ByRef Value As String) As Integer
        Try
            Return mv_TextConvert.GetByteCount(Value)
        Catch ex As NullReferenceException
            Return Value.Length
        End Try
    End Function

    ''' <summary>
    ''' Searches for the low byte of chr from Start onwards, as getString2EndMark does; it returns
    ''' -1 when nothing is found or when Start is at or past Count.
    ''' </summary>
    Public Function IndexOf(ByVal chr As Char, ByVal Start As Integer) As Integer
        If Start < 0 Then Start = 0
        If Start >= mv_Array.Length Then
            [Error].Raise(-2147221500, , mv_ObjectName & My.Resources.ZeroLengthString _
                    , Start.ToString)
            Return -1
        End If
        Return System.Array.IndexOf(mv_Array, CByte(AscW(chr) And &HFF), Start)
    End Function

    ''' <summary>
    ''' Array.LastIndexOf searches backwards from Start towards 0, so this finds the last occurrence
    ''' at or before Start: in "a,b,c" with "," and Start 4, it returns 3.
    ''' </summary>
    Public Function LastIndexOf(ByVal chr As Char, ByVal Start As Integer) As Integer
        If Start < 0 Then Start = 0
        If Start >= mv_Array.Length Then
            [Error].Raise(-2147221500, , mv_ObjectName & My.Resources.ZeroLengthString _
                    , Start.ToString)
            Return -1
        End If
        Return System.Array.LastIndexOf(mv_Array, CByte(AscW(chr) And &HFF), Start)
    End Function

    ''' <summary>
    ''' Bytefolge ab einer Startposition (Start) bis zu einer vorgegebenen Position im Array (Offset)
    ''' suchen
    ''' </summary>
    ''' <param name="Start">1.Position in Array</param>
    ''' <param name="Offset">bis zu dieser Position</param>
    ''' <param name="Value">nach diesen Bytes suchen</param>
    ''' <returns>pos im Array, an der der Wert steht oder -1 wenn nicht gefunden</returns>
    Public Function SearchPattern(ByVal Start As Integer, ByVal Offset As Integer, ByVal Value() As Byte) As Integer
        ' Offset bounds where a match may begin, not where it ends, so bytes after Offset can
        ' still be part of the match. In ABCABC with Start 3, Offset 4 and pattern BC, the result
        ' is 4, although the match ends at 5.
        Dim Punkt, PBytes As Integer, includesInhalt As Boolean
        Dim Searched() As Byte = Value
        includesInhalt = False
        If Start = -1 Then Start = 0
        ' A value of -1 for Start or Offset means the first or the last byte of the buffer.
        If Offset = -1 Then Offset = mv_Array.Length - 1
        For Punkt = Start To Offset
            If mv_Array(Punkt) = Searched(0) Then
                ' A candidate is compared only when the whole pattern fits before Count, so the
                ' inner loop never reads past the buffer.
                If Punkt + Searched.Length <= mv_Array.Length Then
                    includesInhalt = True
                    For PBytes = 1 To UBound(Searched)
                        If mv_Array(Punkt + PBytes) <> Searched(PBytes) Then includesInhalt = False : Exit For
                    Next
                    If includesInhalt Then Searched = Nothing : Return Punkt
                End If
            End If
        Next
        Searched = Nothing
        Return -1
    End Function
    ''' <summary>
    ''' A Binary pattern is searched for through a copy of all its bytes.
    ''' </summary>
    Public Function SearchPattern(ByVal Start As Integer, ByVal Offset As Integer, ByVal Value As Binary) As Integer
        Return SearchPattern(Start, Offset, Value.getByteArray(0, Value.Count))
    End Function
    ''' <summary>
    ''' A single byte is wrapped into a one-byte pattern.
    ''' </summary>
    Public Function SearchPattern(ByVal Start As Integer, ByVal Offset As Integer, ByVal Value As Byte) As Integer
        Return SearchPattern(Start, Offset, New Byte() {Value})
    End Function
    Public Function SearchPatternRev(ByVal Start As Integer, ByVal Offset As Integer, ByRef Value As Binary) As Integer
        Return SearchPatternRev(Start, Offset, Value.getByteArray(0, Value.Count))
    End Function
    ''' <summary>
    ''' Scans candidate start positions from Offset down to Start and returns the highest match; the
    ''' fit check and the -1 defaults work as in SearchPattern. ABCABC with -1, -1 and pattern BC
    ''' returns 4.
    ''' </summary>
    Public Function SearchPatternRev(ByVal Start As Integer, ByVal Offset As Integer, ByRef Value() As Byte) As Integer
        Dim Punkt, PBytes As Integer, includesInhalt As Boolean
        includesInhalt = False
        If Start = -1 Then Start = 0
        If Offset = -1 Then Offset = mv_Array.Length - 1
        For Punkt = Offset To Start Step -1
            If mv_Array(Punkt) = Value(0) Then
                If Punkt + Value.Length <= mv_Array.Length Then
                    includesInhalt = True
                    For PBytes = 1 To Value.Length - 1
                        If mv_Array(Punkt + PBytes) <> Value(PBytes) Then includesInhalt = False : Exit For
                    Next
                    If includesInhalt Then Return Punkt
                End If
            End If
        Next
        Return -1
    End Function
    ''' <summary>
    ''' A single byte is wrapped into a one-byte pattern for the backward search.
    ''' </summary>
    Public Function SearchPatternRev(ByVal Start As Integer, ByVal Offset As Integer, ByVal Value As Byte) As Integer
        Return SearchPatternRev(Start, Offset, New Byte() {Value})
    End Function

    Public Function toArray() As Byte()
        ' Hands out the internal buffer itself, not a copy, so writes through the result change
        ' this Binary. Calls that resize, such as Add, insString, Resize or ReadFile, replace the
        ' array and leave the returned reference pointing at the old one.
        Return mv_Array
    End Function

    '--- private --------------------------------------------------------------

    Protected mv_Array() As Byte = New Byte() {}

    ''' <summary>
    ''' Starts as IConvert, the converter the ByteOrder setter assigns for little-endian names, so a
    ''' new Binary is little-endian until ByteOrder is set.
    ''' </summary>
    Private mv_oConv As Convert = New IConvert
    ''' <summary>
    ''' The single position shared by every ...ByCursor method and the parameterless get/set numeric
    ''' methods; the Cursor property clamps it, but code inside the class assigns it directly.
    ''' </summary>
    Private mv_PositionCursor As Integer = 0
    Private mv_Name As String = My.Resources.ZeroLengthString
    Private mv_File As String = My.Resources.ZeroLengthString
    ''' <summary>
    ''' The table used when CharSet is set to CodePage without a number of its own.
    ''' </summary>
    Private mv_CodePageNumber As Integer = 28591
    ''' <summary>
    ''' Only a starting prefix; the constructor replaces it with the name-based form.
    ''' </summary>
    Private mv_ObjectName As String = Me.GetType.Name & My.Resources.BinaryClass_ObjectName_Sep1
    ''' <summary>
    ''' Set by the CharSet or CodePageNumber setter during construction and read by every text
    ''' method.
    ''' </summary>
    Private mv_TextConvert As Encoding
    ''' <summary>
    ''' Kept in step with mv_TextConvert and read back through the CharSet property.
    ''' </summary>
    Private mv_Code As BinaryCharSet

End Class
