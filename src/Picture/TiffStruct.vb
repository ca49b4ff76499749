' Wraps a Binary byte buffer as a TIFF block and reads and writes the TIFF field types at byte
' offsets, checking each access against the buffer length. The parameterless constructor builds a
' fresh 8-byte header. The other constructors either adopt an existing buffer and check its
' identifier number, retrying under the alternative byte order, or adopt it as IFD-only data with
' a caller-supplied IFD start. Before touching the buffer, most operations store their index into
' mv_aFunctions in mv_FunctionNr. mp_ErrHandler, installed on the buffer's error container, then
' tags errors raised inside Binary with that operation name and forwards them to this object's
' Error. Out-of-range or unknown-type requests raise an ErrString message on Error and return
' Nothing, zero, an empty string, a default fraction or False instead of throwing.
Imports System.Text
Imports RenraRia.Types

Namespace Picture
Public Class TiffStruct

#Region "Declarations"

    'Error handling
    Public Enum ErrCode
        ''' <summary>
        ''' Codes handed to Error.Raise. The constructor and the Write catch blocks pass the raw
        ''' numbers 3, 2 and 1, which correspond to ByteOrder, HeaderType and System here.
        ''' </summary>
        NoError = 0
        System = 1
        HeaderType = 2
        ByteOrder = 3
        ReadMemoryBounds = 4
        WriteMemoryBound = 5
        ZeroLength = 6
        UnknownDataType = 7
    End Enum
    ''' <summary>
    ''' Collects errors raised by this class itself, errors forwarded from the buffer through
    ''' mp_ErrHandler, and errors copied over by ErrorMerge.
    ''' </summary>
    Public [Error] As New ErrorContainer("")
    ''' <summary>
    ''' Operation names indexed by mv_FunctionNr. Each method hard-codes its own index, for example
    ''' Read sets 4 and ErrorMerge sets 22, so inserting an entry anywhere but the end shifts every
    ''' later tag.
    ''' </summary>
    Private mv_aFunctions() As String = {"New", 'no. 0
                                         "Data", 'no.1
                                         "IFDStart", 'no.2
                                         "Resize", 'no. 3
                                         "Read", 'no. 4
                                         "Write", 'no. 5
                                         "ReadSTRING", 'no. 6
                                         "ReadBYTE", 'no. 7
                                         "ReadSHORT", 'no. 8
                                         "ReadLONG", 'no. 9
                                         "ReadRATIONAL", 'no. 10
                                         "ReadSSHORT", 'no. 11
                                         "ReadSLONG", 'no. 12
                                         "ReadSRATIONAL", 'no. 13
                                         "WriteSTRING", 'no. 14
                                         "WriteBYTE", 'no. 15
                                         "WriteSHORT", 'no. 16
                                         "WriteLONG", 'no. 17
                                         "WriteRATIONAL", 'no. 18
                                         "WriteSSHORT", 'no. 19
                                         "WriteSLONG", 'no. 20
                                         "WriteSRATIONAL", 'no. 21
                                         "ErrorMerge"} 'no. 22
    ''' <summary>
    ''' -1 means no operation is active. mp_ErrHandler then leaves the buffer's error entry untagged
    ''' and does not forward it.
    ''' </summary>
    Private mv_FunctionNr As Integer = -1

    'Member
    Private mv_Tiff As Binary
    ''' <summary>
    ''' Gates Read and Write. Only the constructors set it, and only once they have accepted the
    ''' buffer.
    ''' </summary>
    Private mv_Init As Boolean = False

    'New
    Private mv_IDNumber As UInt16 = 42
    ''' <summary>
    ''' Prefixed to the identifier-number error texts raised by the header-checking constructor.
    ''' </summary>
    Private mv_IDName As String = "TIFF"
    ''' <summary>
    ''' When True, IFDStart returns mv_bIFDOnlyIFDStart instead of reading header bytes 4 to 7.
    ''' </summary>
    Private mv_bIFDOnly As Boolean
    ''' <summary>
    ''' Start address supplied by the IFD-only constructor. It is kept outside the buffer because
    ''' IFD-only data carries no header.
    ''' </summary>
    Private mv_bIFDOnlyIFDStart As UInteger = 0

    ''' <summary>
    ''' Messages are looked up by position: 4 for read bounds, 5 for write bounds, 6 for zero-length
    ''' writes and 7 for unknown types. Only index 2 is filled through String.Format. The others are
    ''' raised with their placeholders as they stand, and the details travel in the last Raise
    ''' argument.
    ''' </summary>
    Private ReadOnly ErrString() As String = {"TiffStruct.New: Der Name des Tiff-IFDs wurde nicht übergeben.", 'no. 0
                                              "", 'no. 1
                                              "TiffStruct.New: Der IDNumber des Tiff-IFDs {0} ist ungültig.", 'no. 2
                                              "TiffStruct.New: Der IDNumber des Tiff-IFDs kann nicht hergestellt werden, da der ByteOrder wiedersprüchlich ist.", 'no. 3
                                              "TiffStruct.Read: IFDType: {0} Adresse: {1} oder Anzahl Datentypen: {2} außerhalb der Speichergröße: {3}; Überlauf: {4}", 'no. 4
                                              "TiffStruct.Write: Datentyp: {0} Adresse: {1} => außerhalb der Speichergröße: {2}; Anzahl: {3};", 'no. 5
                                              "TiffStruct.Read: Datentyp: {0} Adresse: {1} Anzahl Byte: {2} (Anzahl Datentypen: {3}) Speichergröße: {4}; Überlauf: {5}", 'no. 6
                                              "Unbekannter Datentyp in {0}: {1}"} 'no. 7

    ''' <summary>
    ''' Reinstalls mp_ErrHandler on the buffer, for example after Data() has cleared it, so buffer
    ''' errors are tagged and forwarded again.
    ''' </summary>
    Public Sub ActivateErrHandler()
        mv_Tiff.Error.InstallErrhandler(AddressOf mp_ErrHandler)
    End Sub

    ''' <summary>
    ''' Forwards a buffer error only while an operation is active, returning False after raising it
    ''' on Error and True otherwise. How the buffer reacts to the returned value is decided by its
    ''' own error container.
    ''' </summary>
    Private Function mp_ErrHandler(ByRef ErrEntry As ErrorSingle) As Boolean
        If mv_FunctionNr > -1 Then
            ' While Read is active (index 4), a creator is rewritten to the class name, "/Read/",
            ' the marker character and then the original creator text.
            ErrEntry.Creator = Me.GetType.Name & "/" & mv_aFunctions(mv_FunctionNr) & "/Ŀ" & ErrEntry.Creator
            Me.Error.Raise(ErrEntry)
            Return False
        End If
        Return True
    End Function
#End Region

    'New
    Sub New()
        'start Tiff struct with header
        mv_FunctionNr = 0
        ' Creates an empty buffer carrying the same byte-order marker that is written at offset 0.
        ' The handler is installed before Resize, so sizing errors are tagged as "New".
        mv_Tiff = New Binary(Nothing, "Kň", "", BinaryCharSet.Default, -1)
        mv_Tiff.Error.InstallErrhandler(AddressOf mp_ErrHandler)
        ' Eight header bytes: two for the byte-order marker, two for the identifier number and
        ' four for the IFD start, which IFDStart reads with getUInteger(4). The last four bytes
        ' keep whatever Resize fills them with.
        mv_Tiff.Resize(8)
        ' The marker is written into the data as well as set on the buffer, so a later adopting
        ' constructor reads the same byte order back from bytes 0 and 1.
        mv_Tiff.setString(0, "Kň", -1) ' Little Endian
        ' Writes the literal 42, matching the default of mv_IDNumber, in the byte order just set.
        mv_Tiff.setUShort(2, 42)
        mv_Init = True
    End Sub

    ''' <summary>
    ''' Adopts the buffer only when bIFDOnly is True. With False, nothing is assigned, so mv_Tiff
    ''' and mv_Init keep their defaults.
    ''' </summary>
    Sub New(ByRef dataTiff As Binary, _
            ByVal IDName As String, _
            ByVal bIFDOnly As Boolean, _
            Optional ByVal IFDStart As UInteger = 0)
        If bIFDOnly Then
            ' The reference is shared, so reads and writes through this object change the caller's
            ' buffer.
            mv_Tiff = dataTiff
            mv_Tiff.Error.InstallErrhandler(AddressOf mp_ErrHandler)
            mv_IDName = IDName
            ' An empty or Nothing name falls back to the buffer's own Name.
            If String.IsNullOrEmpty(mv_IDName) Then mv_IDName = mv_Tiff.Name
            mv_bIFDOnly = True
            ' Stored for IFDStart, which returns it without reading the buffer.
            mv_bIFDOnlyIFDStart = IFDStart
            mv_Init = True
        End If
    End Sub

    ''' <summary>
    ''' Neu Instanzieren mit einer Binary Klasse die ggf. ein Tiff enthält (Exif)
    ''' </summary>
    ''' <param name="IDNumber">Kennzeichnung des Tiff</param>
    ''' <param name="IDName">Bezeichnung, wird für Fehlermeldungen verwendet</param>
    ''' <remarks>Nach dem Instanzieren wird geprüft ob der IDNumber/Name korrekt angegeben wurde und die Daten darauf angepasst, oder ob ein Tiff überhaupt vorliegt.</remarks>
    Sub New(ByRef dataTiff As Binary, _
            Optional ByVal IDNumber As UInt16 = 42, _
            Optional ByRef IDName As String = "Tiff")
        ' Index 0 tags any buffer errors raised during the header check below as "New".
        mv_FunctionNr = 0
        mv_IDNumber = IDNumber
        mv_IDName = IDName
        ' The buffer is shared by reference, so the byte-order change made below also applies to
        ' the caller's instance.
        mv_Tiff = dataTiff
        mv_Tiff.Error.InstallErrhandler(AddressOf mp_ErrHandler)
        Dim uiNumber As UInt16

        'Prüfen ob bereits Header enthalten sind
        If mv_Tiff.Count > 8 Then
            ' Only buffers longer than 8 bytes are examined. A shorter buffer leaves mv_Init
            ' False, so Read and Write refuse it. The byte order comes from the first two bytes.
            mv_Tiff.ByteOrder = mv_Tiff.getString(0, 2)
            ' The identifier number is read under the byte order just taken from the data.
            uiNumber = mv_Tiff.getUShort(2)
            ' On a mismatch, code 3 is raised first and the data is then retried under the other
            ' byte order. This error stays on Error even when the retry succeeds and mv_Init
            ' becomes True.
            If uiNumber <> mv_IDNumber Then
                Me.Error.Raise(3, mv_IDName & "#įȡ" & ErrString(3), Me.GetType.Name & "/" & mv_aFunctions(mv_FunctionNr), mv_Tiff.getUShort(2))
                'Wenn das Tiff-Flag falsch gesetzt ist, wird ein IDNumber-Fehler ausgelöst (Exception)
                'Trotzdem die Daten ins neue Format konvertieren
                mv_Tiff.ByteOrder = New String(ChrW(Asc(mv_Tiff.getString(0, 2)) Xor 4), 2)
                ' The code of the first marker character, Xor 4 and repeated twice, gives the
                ' alternative marker. The identifier is re-read under it.
                uiNumber = mv_Tiff.getUShort(2)
                ' If neither byte order gives the expected number, code 2 is raised and the
                ' constructor leaves with mv_Init False.
                If uiNumber <> mv_IDNumber Then
                    Me.Error.Raise(2, String.Format(ErrString(2), mv_IDName), Me.GetType.Name & "/" & mv_aFunctions(mv_FunctionNr), mv_Tiff.getUShort(2))
                    mv_FunctionNr = -1
                    Exit Sub
                End If
            End If
            'Bereits Vorhandenes Format übernehmen
            mv_Init = True
        End If
        ' Reached both when the header is accepted and when the buffer is too short. In both cases
        ' no operation stays active.
        mv_FunctionNr = -1
    End Sub

    ''' <summary>
    ''' Sets the byte order without reading any header. Only the one listed marker is accepted as
    ''' given, and any other string falls back to the default marker. The object is marked
    ''' initialised whatever the buffer size.
    ''' </summary>
    Friend Sub New(ByRef dataTiff As Binary, ByVal ByteOrder As String, Optional ByVal IDName As String = "")
        mv_FunctionNr = 0
        mv_IDNumber = 42
        mv_IDName = IDName
        mv_Tiff = dataTiff
        mv_Tiff.Error.InstallErrhandler(AddressOf mp_ErrHandler)
        Select Case ByteOrder
            Case "OŌ"
                mv_Tiff.ByteOrder = ByteOrder
            Case Else
                'Little Endian Byte Order voreinstellen
                mv_Tiff.ByteOrder = "Kň"
        End Select
        mv_Init = True
        mv_FunctionNr = -1
    End Sub

    ''' <summary>
    ''' Daten als Binary Klasse-Instanz zurückgeben. Die Zuordnung ist irreversibel: Änderungen wirken sich auf beide Klassen aus.
    ''' </summary>
    Public Function Data() As Binary
        ' Clearing the handler stops buffer errors from being tagged and forwarded until
        ' ActivateErrHandler is called. The returned buffer is the same instance this object keeps
        ' using.
        mv_FunctionNr = 1
        mv_Tiff.Error.ClearErrhandler()
        mv_FunctionNr = -1
        Return mv_Tiff
    End Function

    ''' <summary>
    ''' Die Klasse muss beim Instanzieren mit dem IDNumber instanziert werden.
    ''' </summary>
    Public Property IDNumber() As UInt16
        Get
            ' Only stores or returns the number. Setting it neither re-checks nor rewrites header
            ' bytes 2 and 3.
            mv_FunctionNr = -1
            IDNumber = mv_IDNumber
        End Get
        Set(ByVal Value As UInt16)
            mv_FunctionNr = -1
            mv_IDNumber = Value
        End Set
    End Property
    ''' <summary>
    ''' Körperschaft, welche für das Tiff steht (Auch für die Sortierung benutzt)
    ''' </summary>
    Public Property IDName() As String
        Get
            ' Only stored. The constructors read it when composing their identifier-number errors.
            mv_FunctionNr = -1
            IDName = mv_IDName
        End Get
        Set(ByVal Value As String)
            mv_FunctionNr = -1
            mv_IDName = Value
        End Set
    End Property

    ''' <summary>
    ''' Tiff-Start in der Gesamtdaten (TiffStruct optimal an der Gesamtdaten ausrichten). Wenn keine Daten vorhanden sind, wird ein Fehler ausgelöst!
    ''' </summary>
    Public ReadOnly Property IFDStart() As UInteger
        Get
            'Index 0 IFD-Startadresse
            mv_FunctionNr = 2
            ' The Finally block resets the operation tag even when getUInteger raises inside the
            ' buffer. For example, a header shorter than 8 bytes produces a buffer error tagged
            ' "IFDStart".
            Try
                Select Case mv_bIFDOnly
                    Case True
                        Return mv_bIFDOnlyIFDStart
                    Case Else
                        ' Reads the 4-byte value at offset 4 under the current byte order, which
                        ' is the slot the parameterless constructor reserves.
                        Return mv_Tiff.getUInteger(4)
                End Select
            Finally
                mv_FunctionNr = -1
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Die Klasse muss beim Instanzieren mit dem ByteOrder instanziert werden.
    ''' </summary>
    Public Property ByteOrder() As String
        Get
            mv_FunctionNr = -1
            ' Goes straight to the buffer, so changing it changes how every later multi-byte read
            ' and write interprets the bytes. The marker stored in bytes 0 and 1 is not rewritten.
            Return mv_Tiff.ByteOrder
        End Get
        Set(ByVal Value As String)
            mv_FunctionNr = -1
            mv_Tiff.ByteOrder = Value
        End Set
    End Property

    ''' <summary>
    ''' Größe des Tiff ändern. 
    ''' </summary>
    ''' <param name="Length">Entspricht einer Länge in Byte</param>
    ''' <remarks>Die Startadresse beim Vergrößern ist das Ende der bisherigen (Proportionales Aufblähen). Beim Verringern werden die Daten vom Ende her verkürzt.</remarks>
    Public Sub Resize(ByVal Length As UInteger)
        ' Index 3 tags buffer errors from resizing. How data is kept when growing or shrinking is
        ' decided by Binary.Resize.
        mv_FunctionNr = 3
        mv_Tiff.Resize(Length)
        mv_FunctionNr = -1
    End Sub

    ''' <summary>
    ''' Leaves mv_FunctionNr untouched. It returns the same count as Length, but as UInteger.
    ''' </summary>
    Public Function Size() As UInteger
        Return mv_Tiff.Count
    End Function

    ''' <summary>
    ''' Daten aus der Tiff-Struktur einlesen (Die Länge der Werte muss unbedingt zutreffen). Kombinationen von Datentyp und Anzahl sind möglich. Zur Kombination müssen jedoch alle Datenwerte dieselbe Struktur aufweisen (Datentyp). Die Datenlängen werden daher zusammengerechnet, und dann entsprechend als Kombinationen geparst.
    ''' </summary>
    ''' <param name="IFDType">TIFF_IFDType: Parameter für den Datentyp</param>
    ''' <param name="Offset">Startadresse im Byte</param>
    ''' <param name="Count">Anzahl von 'Datentypen'</param>
    ''' <returns>Es werden skalare und Arrays zurückgegeben</returns>
    Public Function Read(ByVal IFDType As TIFF_IFDType, ByVal Offset As UInteger, Optional ByVal Count As UInteger = 1) As Object
        ' End address shown in the overrun message. It stays 0 when the error path is entered with
        ' Count = 0.
        Dim iNEnd As UInteger
        mv_FunctionNr = 4
        ' Requires at least one element, an initialised object and a start no further than the
        ' buffer length. Each type then checks its own last byte. A failure here and every GoTo
        ' below both land in the RangeUeberlauf branch.
        If Count > 0 And Offset >= 0 And mv_Init And Offset <= CLng(mv_Tiff.Count) Then ' Adresse 0 ist der Header
            Dim iLen As Integer

            Select Case IFDType
                Case TIFF_IFDType.BYTE, TIFF_IFDType.UNDEFINED
                    ' The last byte read is Offset + Count·size − 1, and it must be below the
                    ' buffer length. For BYTE and UNDEFINED the size is 1.
                    If Offset + Count - 1 >= mv_Tiff.Count Then
                        GoTo RangeUeberlauf
                    End If
                    ' One element comes back as a scalar and several as an array, so callers must
                    ' check which shape they got.
                    If Count = 1 Then
                        Return mv_Tiff.getByte(Offset)
                    Else
                        Return mv_Tiff.getByteArray(Offset, Count)
                    End If
                Case TIFF_IFDType.ASCIIZ
                    If Offset + Count - 1 >= mv_Tiff.Count Then
                        GoTo RangeUeberlauf
                    End If
                    ' Count is the number of characters taken as they stand. No terminator is
                    ' searched for here.
                    Return mv_Tiff.getString(Offset, Count)
                Case TIFF_IFDType.SHORT
                    ' Example: Offset 10 and Count 3 give a last byte of 10 + 6 − 1 = 15, so the
                    ' buffer needs at least 16 bytes.
                    If Offset + Count * 2 - 1 >= mv_Tiff.Count Then
                        GoTo RangeUeberlauf
                    End If

                    If Count = 1 Then
                        Return mv_Tiff.getUShort(Offset)
                    Else
                        ' The array has exactly Count elements. Offset is passed ByVal, so
                        ' advancing it here does not affect the caller.
                        Dim aRet(Count - 1) As UInt16
                        For iLen = 0 To Count - 1
                            aRet(iLen) = mv_Tiff.getUShort(Offset)
                            Offset += 2
                        Next
                        Return aRet
                    End If
                ' FLOAT follows the LONG path and returns the raw UInt32 bits, not a Single.
                Case TIFF_IFDType.LONG, TIFF_IFDType.FLOAT
                    If Offset + Count * 4 - 1 >= mv_Tiff.Count Then
                        GoTo RangeUeberlauf
                    End If

                    If Count = 1 Then
                        Return mv_Tiff.getUInteger(Offset)
                    Else
                        Dim aRet(Count - 1) As UInt32
                        For iLen = 0 To Count - 1
                            aRet(iLen) = mv_Tiff.getUInteger(Offset)
                            Offset += 4
                        Next
                        Return aRet
                    End If
                ' RATIONAL and DOUBLE both return a Bruch_UINT with the numerator at Offset and
                ' the denominator at Offset + 4. For DOUBLE this splits its 8 bytes into two
                ' UInt32 values.
                Case TIFF_IFDType.RATIONAL, TIFF_IFDType.DOUBLE
                    If Offset + Count * 8 - 1 >= mv_Tiff.Count Then
                        GoTo RangeUeberlauf
                    End If

                    If Count = 1 Then
                        ' Both halves are read under the current byte order, each as an
                        ' independent 4-byte value.
                        Return New Bruch_UINT(mv_Tiff.getUInteger(Offset), mv_Tiff.getUInteger(Offset + 4))
                    Else
                        Dim aRet(Count - 1) As Bruch_UINT
                        For iLen = 0 To Count - 1
                            aRet(iLen) = New Bruch_UINT(mv_Tiff.getUInteger(Offset), mv_Tiff.getUInteger(Offset + 4))
                            Offset += 8
                        Next
                        Return aRet
                    End If

                ' Signed bytes are read one at a time into an SByte array, because getByteArray is
                ' used only for the unsigned types.
                Case TIFF_IFDType.SBYTE
                    If Offset + Count - 1 >= mv_Tiff.Count Then
                        GoTo RangeUeberlauf
                    End If

                    If Count = 1 Then
                        Return mv_Tiff.getSByte(Offset)
                    Else
                        Dim aRet(Count - 1) As SByte
                        For iLen = 0 To Count - 1
                            aRet(iLen) = mv_Tiff.getSByte(Offset)
                            Offset += 1
                        Next
                        Return aRet
                    End If
                ' Same layout as SHORT but read through getShort, so values above 32767 come back
                ' negative.
                Case TIFF_IFDType.SSHORT
                    If Offset + Count * 2 - 1 >= mv_Tiff.Count Then
                        GoTo RangeUeberlauf
                    End If

                    If Count = 1 Then
                        Return mv_Tiff.getShort(Offset)
                    Else
                        Dim aRet(Count - 1) As Int16
                        For iLen = 0 To Count - 1
                            aRet(iLen) = mv_Tiff.getShort(Offset)
                            Offset += 2
                        Next
                        Return aRet
                    End If
                ' Same 4-byte stride as LONG, read signed through getInteger.
                Case TIFF_IFDType.SLONG
                    If Offset + Count * 4 - 1 >= mv_Tiff.Count Then
                        GoTo RangeUeberlauf
                    End If

                    If Count = 1 Then
                        Return mv_Tiff.getInteger(Offset)
                    Else
                        Dim aRet(Count - 1) As Int32
                        For iLen = 0 To Count - 1
                            aRet(iLen) = mv_Tiff.getInteger(Offset)
                            Offset += 4
                        Next
                        Return aRet
                    End If
                ' Signed counterpart of RATIONAL, giving Bruch_INT values built from two Int32
                ' halves.
                Case TIFF_IFDType.SRATIONAL
                    If Offset + Count * 8 - 1 >= mv_Tiff.Count Then
                        GoTo RangeUeberlauf
                    End If

                    If Count = 1 Then
                        Return New Bruch_INT(mv_Tiff.getInteger(Offset), mv_Tiff.getInteger(Offset + 4))
                    Else
                        Dim aRet(Count - 1) As Bruch_INT
                        For iLen = 0 To Count - 1
                            aRet(iLen) = New Bruch_INT(mv_Tiff.getInteger(Offset), mv_Tiff.getInteger(Offset + 4))
                            Offset += 8
                        Next
                        Return aRet
                    End If

                ' Read exactly like LONG. Each element is a 4-byte value returned as UInt32.
                Case TIFF_IFDType.SUBIFD
                    If Offset + Count * 4 - 1 >= mv_Tiff.Count Then
                        GoTo RangeUeberlauf
                    End If

                    If Count = 1 Then
                        Return mv_Tiff.getUInteger(Offset)
                    Else
                        Dim aRet(Count - 1) As UInt32
                        For iLen = 0 To Count - 1
                            aRet(iLen) = mv_Tiff.getUInteger(Offset)
                            Offset += 4
                        Next
                        Return aRet
                    End If

                ' Unknown returns Nothing without raising anything.
                Case TIFF_IFDType.Unknown
                    Return Nothing
                Case Else
                    ' Any type not handled above raises code 7 and returns Nothing.
                    Me.Error.Raise(ErrCode.UnknownDataType, ErrString(7), Me.GetType.Name & "/" & mv_aFunctions(mv_FunctionNr), "Datentyp: " & IFDType.ToString)
                    Return Nothing
            End Select
        Else
RangeUeberlauf:
            ' With Count = 0 an Unknown type is silent. Any other type raises a bounds error whose
            ' end address is still 0.
            If Count = 0 Then
                If IFDType = TIFF_IFDType.Unknown Then Return Nothing
                Me.Error.Raise(ErrCode.ReadMemoryBounds, ErrString(4), Me.GetType.Name & "/" & mv_aFunctions(mv_FunctionNr), "Datentyp: " & ReadIFDType_Ascii(IFDType) & ", Offset: " & Offset.ToString & ", Count: " & Count.ToString & ", Byte: " & (Count * ReadIFDLength(IFDType)).ToString & ", Endadresse: " & CStr(iNEnd) & ", Speichergröße: " & mv_Tiff.Count.ToString & ", Speicherverlust: " & CStr(iNEnd - mv_Tiff.Count))
            Else
                ' Also reached with Count > 0 when mv_Init is False or Offset exceeds the buffer
                ' length. Those cases are reported as bounds errors too.
                Try
                    ' Example: LONG at Offset 20 with Count 3 ends at 20 + 12 = 32. Against a
                    ' 24-byte buffer, the message shows a shortfall of 8.
                    iNEnd = Offset + Count * CUInt(ReadIFDLength(IFDType))
                    Me.Error.Raise(ErrCode.ReadMemoryBounds, ErrString(4), Me.GetType.Name & "/" & mv_aFunctions(mv_FunctionNr), "Datentyp: " & ReadIFDType_Ascii(IFDType) & ", Offset: " & Offset.ToString & ", Count: " & Count.ToString & ", Byte: " & (Count * ReadIFDLength(IFDType)).ToString & ", Endadresse: " & CStr(iNEnd) & ", Speichergröße: " & mv_Tiff.Count.ToString & ", Speicherverlust: " & CStr(iNEnd - mv_Tiff.Count))
                Catch
                    ' If building the first message throws, the same error is raised again without
                    ' the shortfall field.
                    Me.Error.Raise(ErrCode.ReadMemoryBounds, ErrString(4), Me.GetType.Name & "/" & mv_aFunctions(mv_FunctionNr), "Datentyp: " & ReadIFDType_Ascii(IFDType) & ", Offset: " & Offset.ToString & ", Count: " & Count.ToString & ", Byte: " & (Count * ReadIFDLength(IFDType)).ToString & ", Endadresse: " & CStr(iNEnd) & ", Speichergröße: " & CStr(mv_Tiff.Count))
                End Try
            End If
        End If
        ' Every error path ends here with Nothing.
        Return Nothing
    End Function


    ''' <summary>
    ''' Daten in ein TiffStruct schreiben.
    ''' </summary>
    ''' <param name="IFDType">TIFF_DATATYPE: Parameter für den Datentyp</param>
    ''' <param name="Offset">Startadresse im Byte</param>
    ''' <param name="Value">Wert der zum Typ und in die Länge passt</param>
    ''' <param name="Count">Anzahl von 'Datentypen'</param>
    ''' <returns>Schreibstatus (false = Fehler)</returns>
    ''' <history>05.11.2008 erstellt</history>
    ''' <history>04.11.2009 Character wurde in Byte umbenannt und Integer in UInteger</history>
    Public Function Write(ByVal IFDType As TIFF_IFDType, ByVal Offset As UInteger, ByRef Value As Object, Optional ByVal Count As UInteger = 1) As Boolean
        mv_FunctionNr = 5
        ' Needs at least one element, an initialised object and a Value that is not Nothing. Any
        ' failure goes to the RangeUeberlauf branch below, as do the per-type overruns.
        If Count > 0 And Offset >= 0 And mv_Init And Not Value Is Nothing Then ' Adresse 0 ist der Header
            Select Case IFDType
                Case TIFF_IFDType.BYTE, TIFF_IFDType.UNDEFINED
                    ' The same last-byte rule as Read applies: Offset + Count·size − 1 must be
                    ' below the buffer length.
                    If Offset + Count - 1 >= mv_Tiff.Count Then
                        GoTo RangeUeberlauf
                    End If
                    Try
                        If IsArray(Value) = False Then
                            ' A scalar byte is written through setByte, whose result is not used,
                            ' so Write becomes True unless an exception occurs.
                            mv_Tiff.setByte(Offset, Value)
                        Else
                            mv_Tiff.setByteArray(Offset, Value, -1)
                        End If
                        Write = True
                    Catch ex As Exception
                        ' Exceptions such as a failed conversion of Value are raised as code 1,
                        ' together with the field type and the type name of Value.
                        Me.Error.Raise(1, ex.Message, Me.GetType.Name & "/" & mv_aFunctions(mv_FunctionNr), IFDType.ToString & ";" & TypeName(Value))
                        Write = False
                    End Try
                Case TIFF_IFDType.ASCIIZ
                    If Offset + Count - 1 >= mv_Tiff.Count Then
                        GoTo RangeUeberlauf
                    End If
                    Try
                        ' Count is passed on to setString, so the text written is governed by the
                        ' same length that was checked.
                        Write = mv_Tiff.setString(Offset, Value.ToString, Count)
                    Catch ex As Exception
                        Me.Error.Raise(1, ex.Message, Me.GetType.Name & "/" & mv_aFunctions(mv_FunctionNr), IFDType.ToString & ";" & TypeName(Value))
                        Write = False
                    End Try
                Case TIFF_IFDType.SHORT
                    If Offset + Count * 2 - 1 >= mv_Tiff.Count Then
                        GoTo RangeUeberlauf
                    End If
                    Try
                        If IsArray(Value) = False Then
                            ' Value is an Object and is converted to UInt16 at the call. A value
                            ' that does not convert throws and is caught below.
                            Write = mv_Tiff.setUShort(Offset, Value)
                        Else
                            Write = True
                            Dim i As Integer
                            ' The loop count comes from the array's upper bound, while the range
                            ' check above uses Count, so callers pass Count equal to the array
                            ' length.
                            For i = 0 To CType(Value, UInt16()).GetUpperBound(0)
                                ' And evaluates both sides, so one failed element makes the result
                                ' False, but the remaining elements are still written.
                                Write = Write And mv_Tiff.setUShort(Offset, CType(Value, UInt16())(i))
                                Offset += 2
                            Next 'i
                        End If
                    Catch ex As Exception
                        Me.Error.Raise(1, ex.Message, Me.GetType.Name & "/" & mv_aFunctions(mv_FunctionNr), IFDType.ToString & ";" & TypeName(Value))
                        Write = False
                    End Try
                Case TIFF_IFDType.LONG, TIFF_IFDType.FLOAT
                    If Offset + Count * 4 - 1 >= mv_Tiff.Count Then
                        GoTo RangeUeberlauf
                    End If
                    Try
                        If IsArray(Value) = False Then
                            ' For FLOAT, Value is converted to UInt32 as a number rather than
                            ' having its bits reinterpreted.
                            Write = mv_Tiff.setUInteger(Offset, Value)
                        Else
                            Write = True
                            Dim i As Integer
                            ' Writes Count elements. An array shorter than Count throws on the
                            ' index and is reported through the catch block.
                            For i = 0 To Count - 1
                                Write = Write And mv_Tiff.setUInteger(Offset, CType(Value, UInt32())(i))
                                Offset += 4
                            Next
                        End If
                    Catch ex As Exception
                        Me.Error.Raise(1, ex.Message, Me.GetType.Name & "/" & mv_aFunctions(mv_FunctionNr), IFDType.ToString & ";" & TypeName(Value))
                        Write = False
                    End Try
                ' Expects a Bruch_UINT, or a Bruch_UINT array for several values. The numerator
                ' goes to Offset and the denominator to Offset + 4, mirroring Read.
                Case TIFF_IFDType.RATIONAL, TIFF_IFDType.DOUBLE
                    If Offset + Count * 8 - 1 >= mv_Tiff.Count Then
                        GoTo RangeUeberlauf
                    End If
                    Try
                        Write = True
                        If IsArray(Value) = False Then
                            Write = Write And mv_Tiff.setUInteger(Offset, CType(Value, Bruch_UINT).Numerator)
                            Write = Write And mv_Tiff.setUInteger(Offset + 4, CType(Value, Bruch_UINT).Denominator)
                        Else
                            Dim i As Integer
                            For i = 0 To Count - 1
                                Write = Write And mv_Tiff.setUInteger(Offset, CType(Value, Bruch_UINT())(i).Numerator)
                                Write = Write And mv_Tiff.setUInteger(Offset + 4, CType(Value, Bruch_UINT())(i).Denominator)
                                Offset += 8
                            Next
                        End If
                    Catch ex As Exception
                        Me.Error.Raise(1, ex.Message, Me.GetType.Name & "/" & mv_aFunctions(mv_FunctionNr), IFDType.ToString & ";" & TypeName(Value))
                        Write = False
                    End Try
                Case TIFF_IFDType.SBYTE
                    If Offset + Count - 1 >= mv_Tiff.Count Then
                        GoTo RangeUeberlauf
                    End If
                    Try
                        If IsArray(Value) = False Then
                            ' A scalar is converted to SByte at the call, so an out-of-range
                            ' number throws and is caught.
                            Write = mv_Tiff.setSByte(Offset, Value)
                        Else
                            Write = True
                            Dim i As Integer
                            For i = 0 To Count - 1
                                Write = Write And mv_Tiff.setSByte(Offset, CType(Value, SByte())(i))
                                Offset += 1
                            Next 'i
                        End If
                    Catch ex As Exception
                        Me.Error.Raise(1, ex.Message, Me.GetType.Name & "/" & mv_aFunctions(mv_FunctionNr), IFDType.ToString & ";" & TypeName(Value))
                        Write = False
                    End Try
                Case TIFF_IFDType.SSHORT
                    If Offset + Count * 2 - 1 >= mv_Tiff.Count Then
                        GoTo RangeUeberlauf
                    End If
                    Try
                        If IsArray(Value) = False Then
                            ' Signed 2-byte counterpart of the SHORT branch, but the loop here
                            ' runs over Count elements.
                            Write = mv_Tiff.setShort(Offset, Value)
                        Else
                            Write = True
                            Dim i As Integer
                            For i = 0 To Count - 1
                                Write = Write And mv_Tiff.setShort(Offset, CType(Value, Int16())(i))
                                Offset += 2
                            Next 'i
                        End If
                    Catch ex As Exception
                        Me.Error.Raise(1, ex.Message, Me.GetType.Name & "/" & mv_aFunctions(mv_FunctionNr), IFDType.ToString & ";" & TypeName(Value))
                        Write = False
                    End Try
                Case TIFF_IFDType.SLONG
                    If Offset + Count * 4 - 1 >= mv_Tiff.Count Then
                        GoTo RangeUeberlauf
                    End If
                    Try
                        If IsArray(Value) = False Then
                            ' Signed 4-byte counterpart of the LONG branch, written through
                            ' setInteger.
                            Write = mv_Tiff.setInteger(Offset, Value)
                        Else
                            Write = True
                            Dim i As Integer
                            For i = 0 To Count - 1
                                Write = Write And mv_Tiff.setInteger(Offset, CType(Value, Int32())(i))
                                Offset += 4
                            Next 'i
                        End If
                    Catch ex As Exception
                        Me.Error.Raise(1, ex.Message, Me.GetType.Name & "/" & mv_aFunctions(mv_FunctionNr), IFDType.ToString & ";" & TypeName(Value))
                        Write = False
                    End Try
                Case TIFF_IFDType.SRATIONAL
                    If Offset + Count * 8 - 1 >= mv_Tiff.Count Then
                        GoTo RangeUeberlauf
                    End If
                    ' This branch has no Try, so a Value that is not a Bruch_INT, or an array
                    ' shorter than Count, throws out of Write to the caller.
                    Write = True
                    If IsArray(Value) = False Then
                        Write = Write And mv_Tiff.setInteger(Offset, CType(Value, Bruch_INT).Numerator)
                        Write = Write And mv_Tiff.setInteger(Offset + 4, CType(Value, Bruch_INT).Denominator)
                    Else
                        Dim i As Integer
                        For i = 0 To Count - 1
                            Write = Write And mv_Tiff.setInteger(Offset, CType(Value, Bruch_INT())(i).Numerator)
                            Write = Write And mv_Tiff.setInteger(Offset + 4, CType(Value, Bruch_INT())(i).Denominator)
                            Offset += 8
                        Next
                    End If
                    ' Returns the accumulated result of all the setInteger calls.
                    Exit Function
                Case TIFF_IFDType.SUBIFD
                    If Offset + Count * 4 - 1 >= mv_Tiff.Count Then
                        GoTo RangeUeberlauf
                    End If
                    Try
                        ' Scalar or array is chosen by Count, not by IsArray. An array passed with
                        ' Count = 1 fails to convert and is caught.
                        Select Case Count
                            Case 1
                                Write = mv_Tiff.setUInteger(Offset, Value)
                            Case Else
                                Write = True
                                Dim i As Integer
                                For i = 0 To Count - 1
                                    Write = Write And mv_Tiff.setUInteger(Offset, CType(Value, UInt32())(i))
                                    Offset += 4
                                Next 'i
                        End Select
                    Catch ex As Exception
                        Me.Error.Raise(1, ex.Message, Me.GetType.Name & "/" & mv_aFunctions(mv_FunctionNr), IFDType.ToString & ";" & TypeName(Value))
                        Write = False
                    End Try
                Case Else
                    Me.Error.Raise(ErrCode.UnknownDataType, ErrString(7), Me.GetType.Name & "/" & mv_aFunctions(mv_FunctionNr), "Datentyp: " & IFDType.ToString)
                    ' Unknown types return False, the default value of Write, after raising code
                    ' 7.
                    Exit Function
            End Select
        Else
RangeUeberlauf:
            ' Count = 0 raises ZeroLength. Any other entry failure, including Value = Nothing or
            ' mv_Init False, is reported as a write bounds error.
            If Count = 0 Then
                Me.Error.Raise(ErrCode.ZeroLength, ErrString(6), Me.GetType.Name & "/" & mv_aFunctions(mv_FunctionNr), "Datentyp: " & ReadIFDType_Ascii(IFDType) & ", Offset: " & Offset.ToString)
            Else
                Dim iNEnd As Integer
                ' Example: SLONG at Offset 20 with Count 2 gives an end address of 20 + 8 = 28.
                ' Against a 24-byte buffer, the shortfall reported is 4.
                iNEnd = CInt(Offset) + CInt(Count) * ReadIFDLength(IFDType)
                Me.Error.Raise(ErrCode.WriteMemoryBound, ErrString(5), Me.GetType.Name & "/" & mv_aFunctions(mv_FunctionNr), "Datentyp: " & ReadIFDType_Ascii(IFDType) & ", Offset: " & Offset.ToString & ", Count: " & Count.ToString & ", Byte: " & (Count * ReadIFDLength(IFDType)).ToString & ", Endadresse: " & iNEnd.ToString & ", Speichergröße: " & mv_Tiff.Count.ToString & ", Speicherverlust: " & (iNEnd - mv_Tiff.Count).ToString)
            End If
            ' All error paths return False.
            Return False
        End If
    End Function

    ''' <summary>
    ''' Einen Text (String) aus dem Tiff lesen
    ''' </summary>
    ''' <param name="Offset">Start-Byte für die Daten (bei verschiedenen Winkeln z.B. Start-Bit)</param>
    ''' <param name="Count">Anzahl der Character, die nach der Start-Position gelesen werden (Nur bis zum Nullbyte (außer bei Binären Daten))</param>
    ''' <returns>Der gelesene Text oder ein Leerstring bei Fehlern</returns>
    ''' <history>
    ''' 05.03.2008 Count hinzugefügt für Only-ASCII Strings
    ''' </history>
    Public Function ReadSTRING(ByVal Offset As UInteger, Optional ByVal Count As Integer = -1) As String
        ' Count = −1 reads a zero-terminated string from Offset through getASCIIZ. Any other Count
        ' takes exactly that many characters, and its last index must lie inside the buffer.
        mv_FunctionNr = 6
        Select Case Count
            Case -1
                If Offset >= 0 And Offset < mv_Tiff.Count Then
                    Return mv_Tiff.getASCIIZ(Offset, 0)
                End If
            Case Else
                If Offset >= 0 And Offset + Count - 1 < mv_Tiff.Count Then
                    Return mv_Tiff.getString(Offset, Count)
                End If
        End Select
        ' Reached from both cases whenever their check fails, because a failed If falls out of the
        ' Select. It raises with the offset and count as details and returns an empty string.
        Me.Error.Raise(ErrCode.ReadMemoryBounds, ErrString(4), Me.GetType.Name & "/" & mv_aFunctions(mv_FunctionNr), Offset.ToString & ";" & Count.ToString)
        Return ""
    End Function

    ''' <summary>
    ''' Byte lesen
    ''' </summary>
    ''' <param name="Offset">Start-Byte für die Daten (bei verschiedenen Winkeln z.B. Start-Bit)</param>
    ''' <returns>Der Wert</returns>
    Public Function ReadBYTE(ByVal Offset As UInteger) As Byte
        mv_FunctionNr = 7
        ' A single byte is in range when Offset is below the buffer length. On failure the method
        ' returns 0 after raising.
        If Offset >= 0 And Offset < mv_Tiff.Count Then
            Return mv_Tiff.getByte(Offset)
        End If
        Me.Error.Raise(ErrCode.ReadMemoryBounds, ErrString(4), Me.GetType.Name & "/" & mv_aFunctions(mv_FunctionNr), Offset.ToString)
        Return 0
    End Function

    ''' <summary>
    ''' SHORT lesen
    ''' </summary>
    ''' <param name="Offset">Start-Byte für die Daten (bei verschiedenen Winkeln z.B. Start-Bit)</param>
    ''' <returns>Der Wert</returns>
    Public Function ReadSHORT(ByVal Offset As UInteger) As UInt16
        mv_FunctionNr = 8
        ' The last byte read is Offset + 1. With a 10-byte buffer, Offset 8 passes and Offset 9
        ' fails.
        If Offset >= 0 And Offset + 1 < mv_Tiff.Count Then
            Return mv_Tiff.getUShort(Offset)
        End If
        Me.Error.Raise(ErrCode.ReadMemoryBounds, ErrString(4), Me.GetType.Name & "/" & mv_aFunctions(mv_FunctionNr), Offset.ToString)
        Return 0
    End Function

    ''' <summary>
    ''' LONG lesen
    ''' </summary>
    ''' <param name="Offset">Start-Byte für die Daten (bei verschiedenen Winkeln z.B. Start-Bit)</param>
    ''' <returns>Der Wert</returns>
    Public Function ReadLONG(ByVal Offset As UInteger) As UInt32
        mv_FunctionNr = 9
        ' Example: with the 8-byte header, Offset 4 passes because 4 + 3 = 7 < 8, while Offset 5
        ' fails because 8 is not below 8.
        If Offset >= 0 And Offset + 3 < mv_Tiff.Count Then
            Return mv_Tiff.getUInteger(Offset)
        End If
        Me.Error.Raise(ErrCode.ReadMemoryBounds, ErrString(4), Me.GetType.Name & "/" & mv_aFunctions(mv_FunctionNr), Offset.ToString)
        Return 0
    End Function

    ''' <summary>
    ''' RATIONAL nach einer 'Numerator', 'Denominator'-Struktur lesen
    ''' </summary>
    ''' <param name="Offset">Start-Byte für die Daten (bei verschiedenen Winkeln z.B. Start-Bit)</param>
    ''' <returns>Der Wert als Bruchzahl</returns>
    Public Function ReadRATIONAL(ByVal Offset As UInteger) As Bruch_UINT
        mv_FunctionNr = 10
        ' Needs eight bytes, the numerator then the denominator. On failure it returns a default
        ' Bruch_UINT after raising.
        If Offset >= 0 And Offset + 7 < mv_Tiff.Count Then
            Return New Bruch_UINT(mv_Tiff.getUInteger(Offset), mv_Tiff.getUInteger(Offset + 4))
        End If
        Me.Error.Raise(ErrCode.ReadMemoryBounds, ErrString(4), Me.GetType.Name & "/" & mv_aFunctions(mv_FunctionNr), Offset.ToString)
        Return New Bruch_UINT
    End Function

    ''' <summary>
    ''' SSHORT lesen
    ''' </summary>
    ''' <param name="Offset">Start-Byte für die Daten (bei verschiedenen Winkeln z.B. Start-Bit)</param>
    ''' <returns>Der Wert</returns>
    Public Function ReadSSHORT(ByVal Offset As UInteger) As Int16
        mv_FunctionNr = 11
        ' Same 2-byte check as ReadSHORT, but the value is read as signed.
        If Offset >= 0 And Offset + 1 < mv_Tiff.Count Then
            Return mv_Tiff.getShort(Offset)
        End If
        Me.Error.Raise(ErrCode.ReadMemoryBounds, ErrString(4), Me.GetType.Name & "/" & mv_aFunctions(mv_FunctionNr), Offset.ToString)
        Return 0
    End Function

    ''' <summary>
    ''' SLONG lesen
    ''' </summary>
    ''' <param name="Offset">Start-Byte für die Daten (bei verschiedenen Winkeln z.B. Start-Bit)</param>
    ''' <returns>Der Wert</returns>
    Public Function ReadSLONG(ByVal Offset As UInteger) As Int32
        mv_FunctionNr = 12
        ' Same 4-byte check as ReadLONG, but the value is read as signed.
        If Offset >= 0 And Offset + 3 < mv_Tiff.Count Then
            Return mv_Tiff.getInteger(Offset)
        End If
        Me.Error.Raise(ErrCode.ReadMemoryBounds, ErrString(4), Me.GetType.Name & "/" & mv_aFunctions(mv_FunctionNr), Offset.ToString)
        Return 0
    End Function

    ''' <summary>
    ''' SRATIONAL nach einer 'Numerator', 'Denominator'-Struktur lesen
    ''' </summary>
    ''' <param name="Offset">Start-Byte für die Daten (bei verschiedenen Winkeln z.B. Start-Bit)</param>
    ''' <returns>Der Wert als Bruchzahl</returns>
    Public Function ReadSRATIONAL(ByVal Offset As UInteger) As Bruch_INT
        mv_FunctionNr = 13
        ' Signed counterpart of ReadRATIONAL. On failure it returns a default Bruch_INT.
        If Offset >= 0 And Offset + 7 < mv_Tiff.Count Then
            Return New Bruch_INT(mv_Tiff.getInteger(Offset), mv_Tiff.getInteger(Offset + 4))
        End If
        Me.Error.Raise(ErrCode.ReadMemoryBounds, ErrString(4), Me.GetType.Name & "/" & mv_aFunctions(mv_FunctionNr), Offset)
        Return New Bruch_INT
    End Function

    ''' <summary>
    ''' Einen Text (String) in das Tiff schreiben
    ''' </summary>
    ''' <param name="Offset">Start-Byte für die Daten (bei verschiedenen Winkeln z.B. Start-Bit)</param>
    ''' <param name="Value">auszugebender Text</param>
    ''' <returns>Schreibstatus (false = Fehler)</returns>
    Public Function WriteSTRING(ByVal Offset As UInteger, ByVal Value As String) As Boolean
        mv_FunctionNr = 14
        ' The range is checked by the number of characters in Value. A Nothing Value throws on
        ' Value.Length before any check.
        If Offset >= 0 And Offset + Value.Length - 1 < mv_Tiff.Count Then
            Return mv_Tiff.setString(Offset, Value, -1)
        End If
        Me.Error.Raise(ErrCode.WriteMemoryBound, ErrString(5), Me.GetType.Name & "/" & mv_aFunctions(mv_FunctionNr), Offset.ToString & ";" & Value)
        Return False
    End Function

    ''' <summary>
    ''' Byte schreiben
    ''' </summary>
    ''' <param name="Offset">Start-Byte für die Daten (bei verschiedenen Winkeln z.B. Start-Bit)</param>
    ''' <param name="Value">Wert, der geschrieben werden soll</param>
    ''' <returns>Schreibstatus (false = Fehler)</returns>
    Public Function WriteBYTE(ByVal Offset As UInteger, ByVal Value As Byte) As Boolean
        mv_FunctionNr = 15
        ' A byte can be written at any offset below the buffer length. The buffer's own result is
        ' returned as is.
        If Offset >= 0 And Offset < mv_Tiff.Count Then
            Return mv_Tiff.setByte(Offset, Value)
        End If
        Me.Error.Raise(ErrCode.WriteMemoryBound, ErrString(5), Me.GetType.Name & "/" & mv_aFunctions(mv_FunctionNr), Offset.ToString & ";" & Value.ToString)
        Return False
    End Function


    ''' <summary>
    ''' SHORT schreiben
    ''' </summary>
    ''' <param name="Offset">Start-Byte für die Daten (bei verschiedenen Winkeln z.B. Start-Bit)</param>
    ''' <param name="Value">Wert, der geschrieben werden soll</param>
    ''' <returns>Schreibstatus (false = Fehler)</returns>
    Public Function WriteSHORT(ByVal Offset As UInteger, ByVal Value As UInt16) As Boolean
        mv_FunctionNr = 16
        ' The last byte written is Offset + 1. The buffer is never grown, so callers must Resize
        ' first.
        If Offset >= 0 And Offset + 1 < mv_Tiff.Count Then
            Return mv_Tiff.setUShort(Offset, Value)
        End If
        Me.Error.Raise(ErrCode.WriteMemoryBound, ErrString(5), Me.GetType.Name & "/" & mv_aFunctions(mv_FunctionNr), Offset.ToString & ";" & Value.ToString)
        Return False
    End Function

    ''' <summary>
    ''' LONG schreiben
    ''' </summary>
    ''' <param name="Offset">Start-Byte für die Daten (bei verschiedenen Winkeln z.B. Start-Bit)</param>
    ''' <param name="Value">Wert, der geschrieben werden soll</param>
    ''' <returns>Schreibstatus (false = Fehler)</returns>
    Public Function WriteLONG(ByVal Offset As UInteger, ByVal Value As UInt32) As Boolean
        mv_FunctionNr = 17
        ' Needs four bytes from Offset. The value is stored under the current byte order.
        If Offset >= 0 And Offset + 3 < mv_Tiff.Count Then
            Return mv_Tiff.setUInteger(Offset, Value)
        End If
        Me.Error.Raise(ErrCode.WriteMemoryBound, ErrString(5), Me.GetType.Name & "/" & mv_aFunctions(mv_FunctionNr), Offset.ToString & ";" & Value.ToString)
        Return False
    End Function

    ''' <summary>
    ''' RATIONAL nach einer 'Numerator', 'Denominator'-Struktur schreiben
    ''' </summary>
    ''' <param name="Offset">Start-Byte für die Daten (bei verschiedenen Winkeln z.B. Start-Bit)</param>
    ''' <param name="Value">Wert als Bruchzahl</param>
    ''' <returns>Schreibstatus (false = Fehler)</returns>
    Public Function WriteRATIONAL(ByVal Offset As UInteger, ByVal Value As Bruch_UINT) As Boolean
        mv_FunctionNr = 18
        If Offset >= 0 And Offset + 7 < mv_Tiff.Count Then
            ' And evaluates both calls, so the denominator is written even if writing the
            ' numerator reported failure.
            Return mv_Tiff.setUInteger(Offset, Value.Numerator) And mv_Tiff.setUInteger(Offset + 4, Value.Denominator)
        End If
        Me.Error.Raise(ErrCode.WriteMemoryBound, ErrString(5), Me.GetType.Name & "/" & mv_aFunctions(mv_FunctionNr), Offset.ToString & ";" & Value.ToString)
        Return False
    End Function
    ''' <summary>
    ''' SSHORT schreiben
    ''' </summary>
    ''' <param name="Offset">Start-Byte für die Daten (bei verschiedenen Winkeln z.B. Start-Bit)</param>
    ''' <param name="Value">Wert, der geschrieben werden soll</param>
    ''' <returns>Schreibstatus (false = Fehler)</returns>
    Public Function WriteSSHORT(ByVal Offset As UInteger, ByVal Value As Int16) As Boolean
        mv_FunctionNr = 19
        If Offset >= 0 And Offset + 1 < mv_Tiff.Count Then
            ' Same 2-byte check as WriteSHORT, for a signed value.
            Return mv_Tiff.setShort(Offset, Value)
        End If
        Me.Error.Raise(ErrCode.WriteMemoryBound, ErrString(5), Me.GetType.Name & "/" & mv_aFunctions(mv_FunctionNr), Offset.ToString & ";" & Value.ToString)
        Return False
    End Function

    ''' <summary>
    ''' SLONG schreiben
    ''' </summary>
    ''' <param name="Offset">Start-Byte für die Daten (bei verschiedenen Winkeln z.B. Start-Bit)</param>
    ''' <param name="Value">Wert, der geschrieben werden soll</param>
    ''' <returns>Schreibstatus (false = Fehler)</returns>
    Public Function WriteSLONG(ByVal Offset As UInteger, ByVal Value As Int32) As Boolean
        mv_FunctionNr = 20
        If Offset >= 0 And Offset + 3 < mv_Tiff.Count Then
            ' Same 4-byte check as WriteLONG, for a signed value.
            Return mv_Tiff.setInteger(Offset, Value)
        End If
        Me.Error.Raise(ErrCode.WriteMemoryBound, ErrString(5), Me.GetType.Name & "/" & mv_aFunctions(mv_FunctionNr), Offset.ToString & ";" & Value.ToString)
        Return False
    End Function

    ''' <summary>
    ''' SRATIONAL nach einer 'Numerator', 'Denominator'-Struktur schreiben
    ''' </summary>
    ''' <param name="Offset">Start-Byte für die Daten (bei verschiedenen Winkeln z.B. Start-Bit)</param>
    ''' <param name="Value">Wert als Bruchzahl</param>
    ''' <returns>Schreibstatus (false = Fehler)</returns>
    Public Function WriteSRATIONAL(ByVal Offset As Integer, ByVal Value As Bruch_INT) As Boolean
        mv_FunctionNr = 21
        ' Offset is an Integer here, so a negative offset fails the >= 0 test and raises a write
        ' bounds error.
        If Offset >= 0 And Offset + 7 < mv_Tiff.Count Then
            Return mv_Tiff.setInteger(Offset, Value.Numerator) And mv_Tiff.setInteger(Offset + 4, Value.Denominator)
        End If
        Me.Error.Raise(ErrCode.WriteMemoryBound, ErrString(5), Me.GetType.Name & "/" & mv_aFunctions(mv_FunctionNr), Offset.ToString & ";" & Value.ToString)
        Return False
    End Function

    ''' <summary>
    ''' Länge der Tiff-Struktur 
    ''' </summary>
    ''' <returns>Anzahl der Bytes im Stream</returns>
    Function Length() As Integer
        mv_FunctionNr = -1
        ' Same count as Size, returned as Integer.
        Return mv_Tiff.Count
    End Function

    ''' <summary>
    ''' Geschrieben und korrekt verwaltet false=Fehler? (Intern Errhandler ActiveStatus)
    ''' </summary>
    Function Init() As Boolean
        mv_FunctionNr = -1
        ' True once a constructor has accepted the buffer. Read and Write refuse to work while it
        ' is False.
        Init = mv_Init
    End Function

    ''' <summary>
    ''' Alle Fehler der Binary klasse in die Liste übertragen und dort dann löschen
    ''' </summary>
    Public Sub ErrorMerge()
        mv_FunctionNr = 22
        ' Copies the errors collected in the buffer's own container into Error, then empties that
        ' container so they are not merged twice.
        If mv_Tiff.Error.Count > 0 Then
            Me.Error.Add(mv_Tiff.Error)
            mv_Tiff.Error.Clear()
        End If
    End Sub

    ''' <summary>
    ''' Byte size of one element of each type. Read's bounds check and both error messages use it.
    ''' Unknown and unlisted types give 0, so their messages show a byte count of 0.
    ''' </summary>
    Private Function ReadIFDLength(ByVal IFDType As TIFF_IFDType) As Integer
        Select Case IFDType
            Case TIFF_IFDType.ASCIIZ, TIFF_IFDType.BYTE, TIFF_IFDType.UNDEFINED, TIFF_IFDType.SBYTE
                Return 1
            Case TIFF_IFDType.SHORT, TIFF_IFDType.SSHORT
                Return 2
            Case TIFF_IFDType.LONG, TIFF_IFDType.FLOAT, TIFF_IFDType.SLONG, TIFF_IFDType.SUBIFD
                Return 4
            Case TIFF_IFDType.RATIONAL, TIFF_IFDType.SRATIONAL, TIFF_IFDType.DOUBLE
                Return 8
        End Select
        Return 0
    End Function

    ''' <summary>
    ''' Type name used in the bounds messages. Unknown and unlisted types give an empty string.
    ''' </summary>
    Private Function ReadIFDType_Ascii(ByVal IFDType As TIFF_IFDType) As String
        Select Case IFDType
            Case TIFF_IFDType.ASCIIZ
                Return "ASCIIZ"
            Case TIFF_IFDType.BYTE
                Return "BYTE"
            Case TIFF_IFDType.LONG
                Return "LONG"
            Case TIFF_IFDType.RATIONAL
                Return "RATIONAL"
            Case TIFF_IFDType.SBYTE
                Return "SBYTE"
            Case TIFF_IFDType.SHORT
                Return "SHORT"
            Case TIFF_IFDType.SLONG
                Return "SLONG"
            Case TIFF_IFDType.SRATIONAL
                Return "SRATIONAL"
            Case TIFF_IFDType.SSHORT
                Return "SSHORT"
            Case TIFF_IFDType.SUBIFD
                Return "SUBIFD"
            Case TIFF_IFDType.UNDEFINED
                Return "UNDEFINED"
            Case TIFF_IFDType.FLOAT
                Return "FLOAT"
            Case TIFF_IFDType.DOUBLE
                Return "DOUBLE"
        End Select
        Return ""
    End Function

End Class
End Namespace
