' Parses, holds and re-serialises one TIFF image file directory and everything that hangs off it.
' The long constructor reads the entry count and the 12-byte entries from a TiffStruct at a given
' address. It turns pointer entries into nested IFD, Tiff or MakerNotes objects, follows the
' next-directory pointer into Child, and then loads strip, tile and JPEG thumbnail bytes into
' Binary buffers. Reader errors collected while it does this are raised again on the root Tiff
' with the directory name attached. TagAdd, TagDelete, SetStrips, ThumbNail and Rotate edit the
' tag array and the image buffers together and mark Root dirty. Write lays out the ID bytes,
' count, entries and next pointer, then out-of-line data, thumbnail, strips, tiles and the Child
' chain, and DataLength sums the same pieces.
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Runtime.InteropServices
Imports RenraRia.Types

Namespace Picture
  <System.Diagnostics.DebuggerDisplay("IFD({mv_Name}): Count={Count}")>
  Public Class IFD
    Implements UNI_IFD
    ''' <summary>
    ''' The owner of this directory: a Tiff, IFD, IFDTag or MakerNotes, as the constructors check.
    ''' IsAncestorAddress walks this chain upward for as long as it stays on IFD objects.
    ''' </summary>
    Public Parent As Object
    ''' <summary>
    ''' The next directory in the chain, built from the next-directory pointer. Write places it
    ''' after all of this directory's data, and DataLength adds its size.
    ''' </summary>
    Public Child As IFD = Nothing
    ''' <summary>
    ''' The owning Tiff. It receives every raised error and the Dirty flag, so methods that edit
    ''' tags need it set.
    ''' </summary>
    Public Root As Tiff = Nothing
    ''' <summary>
    ''' Address where this directory's entry count was read. IsAncestorAddress compares it with new
    ''' addresses to stop reading at circular pointers.
    ''' </summary>
    Public ReadAddress As UInteger

    ''' <summary>
    ''' Value taken from the MSOffsetMakerNotes tag when that tag exists. It is passed to
    ''' MakerNotes, and Write uses it as the base when it rewrites that tag.
    ''' </summary>
    Private mv_MakerNotesOffset As Integer
    ''' <summary>
    ''' Absolute file position where the maker notes data was read. Write subtracts it from the new
    ''' position to shift the MSOffsetMakerNotes value.
    ''' </summary>
    Private mv_MakerNotesAbsolutOffset As UInteger
    ''' <summary>
    ''' Directory entries. The array starts empty, so GetUpperBound gives -1 and every loop over it
    ''' is skipped until tags are read or added.
    ''' </summary>
    Private mv_Tags() As IFDTag = {}
    Private mv_Name As String = ak.gw("")
    ''' <summary>
    ''' The next-directory pointer read after the last entry, not the address of this directory. It
    ''' is set to 0 when reading it raised an error.
    ''' </summary>
    Private mv_IFDStart As UInteger = 0
    ''' <summary>
    ''' Image strips in file order. Write and DataLength pad each strip to an even length.
    ''' </summary>
    Private mv_Strips() As Binary = {}
    ''' <summary>
    ''' Rows per strip, written back into the RowsPerStrip slot by Write.
    ''' </summary>
    Private mv_RowsPerStrip As Integer = 0
    ''' <summary>
    ''' Image tiles in the order given by TileOffsets.
    ''' </summary>
    Private mv_Tiles() As Binary = {}
    Private mv_RowsPerTile As Integer
    Private mv_ColsPerTile As Integer
    ''' <summary>
    ''' JPEG thumbnail bytes. While this is set, Write needs the JPEGInterchangeFormat and
    ''' JPEGInterchangeFormatLength entries to exist so that it can patch them.
    ''' </summary>
    Private mv_JPEGThumbnail As Binary = Nothing
    ''' <summary>
    ''' The last error passed to CollectError since the last report. Only the most recent one is
    ''' kept.
    ''' </summary>
    Private mv_oErr As ErrorSingle
    ''' <summary>
    ''' Number of errors collected since the last report. Any value above zero makes the constructor
    ''' raise the stored error and reset the count.
    ''' </summary>
    Private mv_ErrCount As Integer = 0
    ''' <summary>
    ''' Bytes that come before the entry count, such as a maker-note header. Write emits them first.
    ''' When the constructor receives them, their string can force a byte order for this directory.
    ''' </summary>
    Private mv_ID As Binary = New Binary(Nothing, Nothing, ak.gw(""), BinaryCharSet.Default, -1)
    ''' <summary>
    ''' Set for directories treated in the maker-notes style. It turns off the special pointer
    ''' handling, so those entries are read as plain values.
    ''' </summary>
    Private mv_IsMakerNotes As Boolean = False
    ''' <summary>
    ''' Byte order forced by the ID bytes. Write switches the writer to it and restores the writer's
    ''' previous order at the end.
    ''' </summary>
    Private mv_LocalByteOrder As String = Nothing

    ''' <summary>
    ''' Error handler installed on the reader during construction. It records the error and
    ''' increments the count so that the constructor can add the directory name before raising it.
    ''' </summary>
    Private Function CollectError(ByRef errorItem As ErrorSingle) As Boolean
      mv_oErr = errorItem
      mv_ErrCount += 1
      Return True
    End Function

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Creates an empty directory attached to a parent. A parent of any type other than the four
    ''' allowed ones makes Root raise an error, so rootTiff must not be Nothing.
    ''' </summary>
    Public Sub New(ByVal rootTiff As Tiff, ByVal parentObject As Object, Optional ByVal ifdName As String = "")
      Root = rootTiff
      If Not TypeOf parentObject Is Tiff And Not TypeOf parentObject Is IFD And Not TypeOf parentObject Is IFDTag And Not TypeOf parentObject Is MakerNotes Then Root.Error.Raise(&H80040064, ak.gw(""), ak.gw(""), ifdName + ak.gw(";") + TypeName(parentObject))
      Parent = parentObject
      mv_Name = ifdName
    End Sub

    ''' <summary>
    ''' Creates a detached directory with only a name. Root and Parent stay Nothing, so TagAdd,
    ''' TagDelete and the other methods that set Root.Dirty fail until Root is assigned.
    ''' </summary>
    Public Sub New(ByVal ifdName As String)
      mv_Name = ifdName
    End Sub

    Public Sub New(ByRef rootTiff As Tiff, ByRef parentObject As Object, ByRef reader As TiffStruct, ByVal address As UInteger, Optional ByVal readSubIfds As Boolean = True, Optional ByRef ifdName As String = "", Optional ByVal subIfdTags() As ExifTag = Nothing, Optional ByVal subIfdIdLengths() As UInteger = Nothing, Optional ByVal idBytes As Binary = Nothing, Optional ByVal baseOffset As Integer = 0)
      ' Nothing arrays are replaced by empty ones so that Array.BinarySearch and indexing work on
      ' them later.
      If subIfdTags Is Nothing Then subIfdTags = {}
      If subIfdIdLengths Is Nothing Then subIfdIdLengths = {}
      If idBytes IsNot Nothing Then mv_ID = idBytes
      Dim entryCount As UShort, valueCount As UInteger, position As UInteger, valueOffset As UInteger, savedByteOrder As String = Nothing
      Root = rootTiff
      mv_Name = ifdName ' Name IFD
      ' A non-empty ID can carry one of two byte-order codes. If it differs from the reader's
      ' current order, the old order goes into savedByteOrder and the reader is switched. Every
      ' exit path below restores the saved order whenever one was stored.
      If mv_ID.Count > 0 Then
        Select Case mv_ID.getString(0, -1)
          Case ak.gw("Kň")
            If reader.ByteOrder <> ak.gw("Kň") Then
              savedByteOrder = reader.ByteOrder : mv_LocalByteOrder = ak.gw("Kň") : reader.ByteOrder = mv_LocalByteOrder
            End If
          Case ak.gw("OŌ")
            If reader.ByteOrder <> ak.gw("OŌ") Then
              savedByteOrder = reader.ByteOrder : mv_LocalByteOrder = ak.gw("OŌ") : reader.ByteOrder = mv_LocalByteOrder
            End If
        End Select
      End If
      If Not TypeOf parentObject Is Tiff And Not TypeOf parentObject Is IFD And Not TypeOf parentObject Is IFDTag And Not TypeOf parentObject Is MakerNotes Then Root.Error.Raise(&H80040064, ak.gw(""), ak.gw(""), ifdName + ak.gw(";") + TypeName(parentObject))
      Parent = parentObject
      ' Stops when any IFD ancestor was already read from this address, so a pointer loop in the
      ' file cannot recurse forever. The directory is left with no tags.
      If IsAncestorAddress(parentObject, address) Then
        If savedByteOrder IsNot Nothing Then reader.ByteOrder = savedByteOrder
        Exit Sub
      End If
      ' From here on, read failures are collected by CollectError instead of being raised
      ' directly, so each report can name the directory and the tag.
      reader.Error.InstallErrhandler(AddressOf CollectError)
      ReadAddress = address : position = address
      ' A TIFF directory begins with a 16-bit entry count.
      entryCount = reader.ReadSHORT(position) : valueCount = 0 : valueOffset = 0
      ' For a directory with a fixed name, or one whose name holds the sub-directory marker under
      ' a parent with a fixed name, a count above 1024 is taken as a wrong byte order. The order
      ' is flipped and the count read again. For example, bytes 0A 00 give 2560 in one order and
      ' 10 in the other. A count that now fits is copied to a MakerNotes or Tiff parent; otherwise
      ' the flip is undone.
      If mv_Name = ak.gw("") OrElse (mv_Name.Contains(ak.gw("VōɅ͆С")) AndAlso TypeOf parentObject Is IFD AndAlso CType(parentObject, IFD).Name = ak.gw("")) Then
        mv_IsMakerNotes = True
        If entryCount > 1024 Then ' Maybe big-endian written file
          If reader.ByteOrder = ak.gw("Kň") Then
            reader.ByteOrder = ak.gw("OŌ")
          Else
            reader.ByteOrder = ak.gw("Kň")
          End If
          entryCount = reader.ReadSHORT(position)
          If entryCount <= 1024 Then
            If TypeOf parentObject Is MakerNotes Then
              CType(parentObject, MakerNotes).ByteOrder = reader.ByteOrder
            ElseIf TypeOf parentObject Is Tiff Then
              CType(parentObject, Tiff).ByteOrder = reader.ByteOrder
            End If
          Else
            If reader.ByteOrder = ak.gw("Kň") Then
              reader.ByteOrder = ak.gw("OŌ")
            Else
              reader.ByteOrder = ak.gw("Kň")
            End If
            entryCount = reader.ReadSHORT(position)
          End If
        End If
      End If
      ' A count that is still above 1024 ends the read. Under an IFD parent with Compression 6 and
      ' a Make containing a fixed text, the directory is dropped without an error; in every other
      ' case error 0x80040007 is raised with the count.
      If entryCount > 1024 Then
        If TypeOf parentObject Is IFD Then
          Try
            Dim parentIfd As IFD = CType(parentObject, IFD)
            If parentIfd.TagExists(ExifTag.Compression) AndAlso CInt(parentIfd.Tag(ExifTag.Compression).Value) = 6 AndAlso parentIfd.TagExists(ExifTag.Make) AndAlso InStr(1, CStr(parentIfd.Tag(ExifTag.Make).Value), ak.gw(""), CompareMethod.Text) > 0 Then
              If savedByteOrder IsNot Nothing Then reader.ByteOrder = savedByteOrder
              Exit Sub
            End If
            parentIfd = Nothing
          Catch
          End Try
        End If
        rootTiff.Error.Raise(&H80040007, ak.gw("MŅɆ̩") + mv_Name + ak.gw(""), Me.GetType.Name + ak.gw("?ľɍͧѶ"), entryCount)
        If savedByteOrder IsNot Nothing Then reader.ByteOrder = savedByteOrder
        Exit Sub
      End If
      ' A failure while reading the count itself is raised with number 0x80040009. The collector
      ' is then reset and reading stops.
      If mv_ErrCount > 0 Then
        mv_oErr.Description = ak.gw("MŅɆ̩") + mv_Name + ak.gw("")
        mv_oErr.Number = &H80040009
        mv_oErr.Creator = Me.GetType.Name + ak.gw("?ľɍͧѶ")
        rootTiff.Error.Raise(mv_oErr)
        mv_oErr = Nothing : mv_ErrCount = 0 : reader.Error.Clear()
        If savedByteOrder IsNot Nothing Then reader.ByteOrder = savedByteOrder
        Exit Sub
      End If
      ' entryCount is unsigned, so this test only catches zero, which leaves a directory with no
      ' tags.
      If entryCount <= 0 Then
        If savedByteOrder IsNot Nothing Then reader.ByteOrder = savedByteOrder
        Exit Sub
      End If
      ' The maker notes tag is only recorded during the loop. It is parsed after the loop, once an
      ' MSOffsetMakerNotes entry that comes later in the file has been read.
      Dim hasMakerNotes As Boolean = False, makerNotesOffset As Integer = 0, makerNotesCount As UInteger = 0, makerNotesIndex As UInteger = 0
      ' After the decrement, the count serves as the upper bound. A count of 5 gives entries 0 to
      ' 4.
      entryCount -= 1US
      ReDim mv_Tags(entryCount)
      position += 2UI
      ' Each entry has a 2-byte tag, a 2-byte type, a 4-byte count and a 4-byte value or offset.
      ' After the count is read, position is left on the value field, so values of 4 bytes or
      ' fewer are read from position itself.
      For index As Integer = 0 To entryCount
        mv_Tags(index) = New IFDTag() : mv_Tags(index).Root = rootTiff : mv_Tags(index).Parent = Me
        mv_Tags(index).Tag = CType(reader.ReadSHORT(position), ExifTag) : position += 2UI
        mv_Tags(index).ValueType = CType(reader.ReadSHORT(position), TIFF_IFDType) : position += 2UI
        valueCount = reader.ReadLONG(position) : position += 4UI : valueOffset = reader.ReadLONG(position)
        ' A count larger than the whole reader cannot be valid. The entry is reported with error
        ' 0x80040008 and marked dirty so that TagDeleteDirties removes it.
        If valueCount <= reader.Size Then
          ' Type codes above SUBIFD get no value here.
          If mv_Tags(index).ValueType <= TIFF_IFDType.SUBIFD Then
            Dim handled As Boolean = False, readDirect As Boolean = False
            If Not mv_IsMakerNotes Then
              Select Case mv_Tags(index).Tag
                ' Several sub-directories keep their pointers in a LONG array at valueOffset, read
                ' 4 bytes apart, and each one is named by the marker plus its index. A single
                ' pointer sits directly in the value field. In both cases baseOffset is added to
                ' the pointer.
                Case ExifTag.SubIFDs
                  If valueCount > 1 Then
                    Dim subIfds(CInt(valueCount - 1UI)) As IFD
                    For subIndex As Integer = 0 To CInt(valueCount - 1UI)
                      subIfds(subIndex) = New IFD(Root, Me, reader, reader.ReadLONG(CUInt(valueOffset + subIndex * 4)) + baseOffset, readSubIfds, ak.gw("VōɅ͆С") + subIndex.ToString, Nothing, Nothing, Nothing, 0)
                    Next
                    mv_Tags(index).InternValue = subIfds
                  Else
                    mv_Tags(index).InternValue = New IFD(Root, Me, reader, valueOffset + baseOffset, readSubIfds, ak.gw(""), Nothing, Nothing, Nothing, 0)
                  End If
                  handled = True
                ' Only a directory whose name starts with a fixed prefix follows the EXIF pointer.
                ' Elsewhere readDirect stores it as a plain number and skips the subIfdTags
                ' lookup.
                Case ExifTag.ExifIFDPointer
                  If Left(mv_Name, 4) = ak.gw("TŢɥͤ") Then
                    mv_Tags(index).InternValue = New IFD(Root, Me, reader, valueOffset, readSubIfds, ak.gw(""), Nothing, Nothing, Nothing, 0)
                    handled = True
                  Else
                    readDirect = True
                  End If
                ' Under the fixed name this pointer is not handled here, so it falls through to
                ' the subIfdTags lookup or the plain read.
                Case ExifTag.InteroperabilityIFDPointer
                  If mv_Name <> ak.gw("") Then
                    mv_Tags(index).InternValue = New IFD(Root, Me, reader, valueOffset, readSubIfds, ak.gw(""), Nothing, Nothing, Nothing, 0)
                    handled = True
                  End If
                Case ExifTag.GPSInfoIFDPointer
                  ' The EXIF, interoperability and GPS pointers are followed without adding
                  ' baseOffset.
                  mv_Tags(index).InternValue = New IFD(Root, Me, reader, valueOffset, readSubIfds, ak.gw(""), Nothing, Nothing, Nothing, 0)
                  handled = True
                Case ExifTag.MakerNotes
                  ' Only the directory with the fixed name records maker notes. A count above 4
                  ' bytes means the data lies at valueOffset; otherwise it lies inline at
                  ' position. Since handled is set in both branches, the tag gets no value in
                  ' other directories.
                  If mv_Name = ak.gw("") Then
                    hasMakerNotes = True : makerNotesCount = valueCount : makerNotesIndex = CUInt(index)
                    If valueCount > 4 Then
                      mv_MakerNotesAbsolutOffset = valueOffset
                      makerNotesOffset = CInt(valueOffset)
                    Else
                      mv_MakerNotesAbsolutOffset = position
                      makerNotesOffset = CInt(position)
                    End If
                  End If
                  handled = True
                ' IPTC data is kept as raw bytes. With the LONG type the byte count is four times
                ' the value count, so a count of 3 reads 12 bytes.
                Case ExifTag.IPTCNAA
                  If mv_Tags(index).ValueType = TIFF_IFDType.BYTE Or mv_Tags(index).ValueType = TIFF_IFDType.UNDEFINED Then
                    If valueCount > 0 Then mv_Tags(index).InternValue = New Binary(reader.Read(TIFF_IFDType.BYTE, valueOffset, valueCount), ak.gw("OŌ"), ak.gw(""), BinaryCharSet.Default, -1)
                  ElseIf mv_Tags(index).ValueType = TIFF_IFDType.LONG Then
                    Dim byteCount As UInteger = valueCount * 4UI
                    If byteCount > 0 Then mv_Tags(index).InternValue = New Binary(reader.Read(TIFF_IFDType.BYTE, valueOffset, byteCount), ak.gw("OŌ"), ak.gw(""), BinaryCharSet.Default, -1)
                  End If
                  handled = True
              End Select
            End If
            If Not handled Then
              Dim found As Integer = -1
              ' subIfdTags must be sorted for BinarySearch, and subIfdIdLengths is indexed in
              ' parallel with it, giving the number of ID bytes in front of each sub-directory.
              If Not readDirect Then found = Array.BinarySearch(subIfdTags, mv_Tags(index).Tag)
              If found > -1 Then
                If valueOffset > 0 Then
                  ' With no ID bytes, the reader first returns to the outer byte order and peeks
                  ' at 4 bytes. If they match either of two fixed signatures, the data is parsed
                  ' as an embedded Tiff that reports through ForwardError and is dropped when Init
                  ' fails. Any other data is parsed as an IFD, and the local order is applied
                  ' again afterward.
                  If subIfdIdLengths(found) = 0 Then
                    If Not String.IsNullOrEmpty(savedByteOrder) Then reader.ByteOrder = savedByteOrder
                    Select Case reader.ReadSTRING(CUInt(valueOffset + baseOffset), 4)
                      Case ak.gw("MŊȨ́"), ak.gw("IŎȂ̫")
                        mv_Tags(index).InternValue = New Tiff(reader, CUInt(valueOffset + baseOffset), ak.gw("Qŭɥͤл") + CInt(mv_Tags(index).Tag).ToString, True, AddressOf ForwardError)
                        If Not CType(mv_Tags(index).InternValue, Tiff).Init Then mv_Tags(index).InternValue = Nothing
                      Case Else
                        mv_Tags(index).InternValue = New IFD(Root, Me, reader, CUInt(valueOffset + baseOffset), readSubIfds, ak.gw("VōɅ͆С") + mv_Tags(index).Tag.ToString, Nothing, Nothing, Nothing, baseOffset)
                        If Not String.IsNullOrEmpty(savedByteOrder) Then reader.ByteOrder = mv_LocalByteOrder
                    End Select
                  Else
                    ' With ID bytes, that many bytes are read as the ID, and the sub-directory
                    ' starts right after them. Its constructor can then pick its own byte order
                    ' from that ID.
                    If Not String.IsNullOrEmpty(savedByteOrder) Then reader.ByteOrder = savedByteOrder
                    Dim idBinary As New Binary(reader.Read(TIFF_IFDType.BYTE, CUInt(valueOffset + baseOffset), subIfdIdLengths(found)), reader.ByteOrder, mv_Name + ak.gw(")") + CStr(CUInt(mv_Tags(index).Tag)) + ak.gw("("), BinaryCharSet.Default, -1)
                    mv_Tags(index).InternValue = New IFD(Root, Me, reader, CUInt((valueOffset + subIfdIdLengths(found)) + baseOffset), readSubIfds, ak.gw("VōɅ͆С") + mv_Tags(index).Tag.ToString, Nothing, Nothing, idBinary, baseOffset)
                    If Not String.IsNullOrEmpty(savedByteOrder) Then reader.ByteOrder = mv_LocalByteOrder
                  End If
                End If
              Else
                ' Width times count is the size of the value in bytes. Zero marks the entry dirty,
                ' 4 bytes or fewer are read inline at position, and anything larger is read at
                ' valueOffset plus baseOffset. For example, SHORT with a count of 2 is 4 bytes and
                ' inline, while a count of 3 is 6 bytes and read through the offset.
                Select Case mv_Tags(index).Width * valueCount ' Only for check mv_Tags byte-size
                  Case 0 : mv_Tags(index).InternValue = Nothing : mv_Tags(index).DirtyTag = True
                  Case Is <= 4 : mv_Tags(index).InternValue = reader.Read(mv_Tags(index).ValueType, position, valueCount)
                  Case Else
                    Try
                      mv_Tags(index).InternValue = reader.Read(mv_Tags(index).ValueType, CUInt(valueOffset + baseOffset), valueCount)
                    Catch
                      mv_Tags(index).DirtyTag = True
                    End Try
                End Select
              End If
            End If
          End If
          ' A SUBIFD-typed entry is always parsed as a directory with sub-directory reading on.
          ' This replaces any value set above.
          Select Case mv_Tags(index).ValueType
            Case TIFF_IFDType.SUBIFD : mv_Tags(index).InternValue = New IFD(Root, Me, reader, CUInt(valueOffset + baseOffset), True, ak.gw(""), Nothing, Nothing, Nothing, baseOffset)
          End Select
        Else
          rootTiff.Error.Raise(&H80040008, ak.gw("MŅɆ̩") + mv_Name + ak.gw("/īɐ͢ѥԩ") + CStr(CUInt(mv_Tags(index).Tag)) + ak.gw(""), Me.GetType.Name + ak.gw("?ľɍͧѶ"), valueCount) : mv_Tags(index).DirtyTag = True
        End If
        ' Steps past the value field. After the last entry, position rests on the next-directory
        ' pointer.
        position += 4UI
        ' Errors raised while reading this entry are reported with the tag number and number
        ' 0x8004000A. The entry is then marked dirty and later removed.
        If mv_ErrCount > 0 Then
          mv_oErr.Description = ak.gw("MŅɆ̩") + mv_Name + ak.gw("/īɐ͢ѥԩ") + CStr(CUInt(mv_Tags(index).Tag)) + ak.gw("*ĸȡ") + mv_oErr.Description
          mv_oErr.Number = &H8004000A : mv_oErr.Creator = Me.GetType.Name + ak.gw("?ľɍͧѶ")
          rootTiff.Error.Raise(mv_oErr) : mv_oErr = Nothing : mv_ErrCount = 0 : reader.Error.Clear() : mv_Tags(index).DirtyTag = True
        End If
      Next
      ' Parsing the maker notes needs the offset tag, which may appear after them. When MakerNotes
      ' reports ClearMSOffset, the offset tag is removed. Otherwise a zero-valued one is made to
      ' exist, so that Write has a slot to patch.
      If hasMakerNotes Then
        If TagExists(ExifTag.MSOffsetMakerNotes) Then mv_MakerNotesOffset = CInt(Tag(ExifTag.MSOffsetMakerNotes).Value)
        mv_Tags(CInt(makerNotesIndex)).InternValue = New MakerNotes(Root, Me, reader, CUInt(makerNotesOffset), makerNotesCount, readSubIfds, mv_MakerNotesOffset)
        If CType(mv_Tags(CInt(makerNotesIndex)).Value, MakerNotes).ClearMSOffset Then
          If TagExists(ExifTag.MSOffsetMakerNotes) Then TagDelete(ExifTag.MSOffsetMakerNotes)
        Else
          If Not TagExists(ExifTag.MSOffsetMakerNotes) Then TagAdd(ExifTag.MSOffsetMakerNotes, 0)
        End If
        If mv_ErrCount > 0 Then
          mv_oErr.Description = ak.gw("MŅɆ̩") + mv_Name + ak.gw("/īɐ͢ѥԩ") + CStr(CUInt(mv_Tags(CInt(makerNotesIndex)).Tag)) + ak.gw("*ĸȡ") + mv_oErr.Description
          mv_oErr.Number = &H8004000A : mv_oErr.Creator = Me.GetType.Name + ak.gw("?ľɍͧѶ")
          rootTiff.Error.Raise(mv_oErr) : mv_oErr = Nothing : mv_ErrCount = 0 : reader.Error.Clear() : mv_Tags(CInt(makerNotesIndex)).DirtyTag = True
        End If
      End If
      ' Dirty entries are removed only now, so makerNotesIndex still points at the right slot
      ' while the maker notes are built.
      TagDeleteDirties()
      ' This is the 4-byte next-directory pointer that follows the last entry. A failed read sets
      ' it to 0, so no Child is built.
      mv_IFDStart = reader.ReadLONG(position)
      If mv_ErrCount > 0 Then
        mv_oErr.Description = ak.gw("MŅɆ̩") + mv_Name + ak.gw("") : mv_oErr.Number = &H8004000B : mv_oErr.Creator = Me.GetType.Name + ak.gw("?ľɍͧѶ")
        rootTiff.Error.Raise(mv_oErr) : mv_oErr = Nothing : mv_ErrCount = 0 : reader.Error.Clear() : mv_IFDStart = 0
      End If
      reader.Error.ClearErrhandler()
      ' Under the fixed name, the chain is followed only forward (beyond the current position) and
      ' inside the reader, with baseOffset added. In all other named directories any non-zero
      ' pointer inside the reader is followed. The child name takes the text from the sixth
      ' character onward as an integer plus one, so 2 becomes 3, and CInt throws when that text is
      ' not numeric.
      If mv_Name = ak.gw("") Then
        If mv_IFDStart > position And mv_IFDStart <= reader.Size Then
          If savedByteOrder IsNot Nothing Then reader.ByteOrder = savedByteOrder
          Me.Child = New IFD(Root, Me, reader, mv_IFDStart + baseOffset, readSubIfds, Left(mv_Name, 4) + ak.gw("""ı"), Nothing, Nothing, Nothing, baseOffset)
          If savedByteOrder IsNot Nothing Then reader.ByteOrder = mv_LocalByteOrder
        End If
      ElseIf mv_Name <> ak.gw("") AndAlso (mv_IFDStart > 0 And mv_IFDStart <= reader.Size) Then
        If savedByteOrder IsNot Nothing Then reader.ByteOrder = savedByteOrder
        Me.Child = New IFD(Root, Me, reader, mv_IFDStart, readSubIfds, Left(mv_Name, 4) + ak.gw("!") + (CInt(Mid(mv_Name, 6)) + 1).ToString, Nothing, Nothing, Nothing, 0)
        If savedByteOrder IsNot Nothing Then reader.ByteOrder = mv_LocalByteOrder
      End If
      ' Pixel and thumbnail data load only for two name prefixes whose number, read from the fifth
      ' character onward, is below 50.
      Select Case Left(Me.mv_Name, 4)
        Case ak.gw("TŢɥͤ"), ak.gw("WŊɄͅ")
          If CInt(Mid(mv_Name, 5).Trim) < 50 Then
            Dim byteCounts() As UInteger = {}, offsets() As UInteger = Nothing, tagItem As IFDTag
            ' Offsets and counts are each normalised to a UInteger array, whether the tag held one
            ' value or several.
            If TagExists(ExifTag.StripOffsets) Then
              tagItem = Tag(ExifTag.StripOffsets)
              If Not tagItem.IsArray Then
                offsets = New UInteger() {CUInt(tagItem.InternValue)}
              Else
                offsets = CType(tagItem.InternValue, UInteger())
              End If
              tagItem = Tag(ExifTag.StripByteCounts)
              ' When StripByteCounts is missing from an uncompressed image, the counts are
              ' derived: bytes per line times rows is split into equal parts, rounded up, with the
              ' remainder in the last strip. For example, 100 bytes times 10 rows with 3 strips
              ' gives 334, 334 and 332. Any missing tag leaves every count at zero.
              If tagItem Is Nothing Then
                Dim stripCount As Integer = CInt(Tag(ExifTag.StripOffsets).Length)
                ReDim byteCounts(stripCount - 1)
                Try
                  If CInt(Tag(ExifTag.Compression).Value) = TIFF_Compression.None Then ' Create strip infos
                    Dim lineBytes As Integer = BytesPerLine(CInt(Tag(ExifTag.ImageWidth).Value), BitsPerPixel())
                    Dim remaining As UInteger = lineBytes * CLng(Tag(ExifTag.ImageLength).Value)
                    Dim stripSize As UInteger = CUInt((remaining + stripCount - 1) \ stripCount)
                    For stripIndex As Integer = 0 To byteCounts.Length - 2
                      byteCounts(stripIndex) = stripSize : remaining -= stripSize
                    Next
                    byteCounts(byteCounts.GetUpperBound(0)) = remaining
                  End If
                Catch ex As Exception
                End Try
                tagItem = TagAdd(New IFDTag(ExifTag.StripByteCounts, Nothing, Nothing, Nothing, TIFF_IFDType.Unknown)) : tagItem.InternValue = byteCounts
              ElseIf Not tagItem.IsArray Then
                byteCounts = New UInteger() {CUInt(tagItem.InternValue)}
              Else
                byteCounts = CType(tagItem.InternValue, UInteger())
              End If
              If TagExists(ExifTag.RowsPerStrip) Then mv_RowsPerStrip = CInt(Tag(ExifTag.RowsPerStrip).InternValue)
              ' The loop runs over the StripByteCounts entries and indexes offsets in parallel, so
              ' both arrays must have the same length.
              ReDim mv_Strips(tagItem.Length - 1)
              For stripIndex As Integer = 0 To tagItem.Length - 1
                mv_Strips(stripIndex) = New Binary(reader.Read(TIFF_IFDType.BYTE, offsets(stripIndex), byteCounts(stripIndex)), reader.ByteOrder, ak.gw("UűɶͪѲԡ") + stripIndex.ToString, BinaryCharSet.Default, -1)
              Next
            End If
            ' Unlike strips, tiles need TileByteCounts to be present; without it the IsArray call
            ' fails on Nothing.
            If TagExists(ExifTag.TileOffsets) Then
              tagItem = Tag(ExifTag.TileOffsets)
              If Not tagItem.IsArray Then
                offsets = New UInteger() {CUInt(tagItem.InternValue)}
              Else
                offsets = CType(tagItem.InternValue, UInteger())
              End If
              tagItem = Tag(ExifTag.TileByteCounts)
              If Not tagItem.IsArray Then
                byteCounts = New UInteger() {CUInt(tagItem.InternValue)}
              Else
                byteCounts = CType(tagItem.InternValue, UInteger())
              End If
              If TagExists(ExifTag.TileLength) And TagExists(ExifTag.TileWidth) Then mv_RowsPerTile = CInt(Tag(ExifTag.TileLength).InternValue) : mv_ColsPerTile = CInt(Tag(ExifTag.TileWidth).InternValue)
              ReDim mv_Tiles(tagItem.Length - 1)
              For tileIndex As Integer = 0 To tagItem.Length - 1
                mv_Tiles(tileIndex) = New Binary(reader.Read(TIFF_IFDType.BYTE, offsets(tileIndex), byteCounts(tileIndex)), reader.ByteOrder, ak.gw("UűɶͪѲԡ") + tileIndex.ToString, BinaryCharSet.Default, -1)
              Next
            End If
            If TagExists(ExifTag.JPEGInterchangeFormat) AndAlso TagExists(ExifTag.JPEGInterchangeFormatLength) Then
              Dim formatTag As IFDTag = Tag(ExifTag.JPEGInterchangeFormat), lengthTag As IFDTag = Tag(ExifTag.JPEGInterchangeFormatLength)
              ' Only LONG-typed pointers are used, and only their first value. A zero or negative
              ' offset or length removes the thumbnail and its related tags through
              ' ThumbNailDelete.
              If formatTag.ValueType = TIFF_IFDType.LONG AndAlso lengthTag.ValueType = TIFF_IFDType.LONG Then
                If formatTag.IsArray Then formatTag.InternValue = CType(formatTag.InternValue, UInteger())(0) ' Only first value
                If lengthTag.IsArray Then lengthTag.InternValue = CType(lengthTag.InternValue, UInteger())(0)
                If CInt(lengthTag.Value) <= 0 OrElse CInt(formatTag.Value) <= 0 Then
                  ThumbNailDelete()
                Else
                  mv_JPEGThumbnail = New Binary(reader.Read(TIFF_IFDType.BYTE, CUInt(Tag(ExifTag.JPEGInterchangeFormat).InternValue) + CUInt(baseOffset), CUInt(Tag(ExifTag.JPEGInterchangeFormatLength).InternValue)), reader.ByteOrder, ak.gw(""), BinaryCharSet.Default, -1)
                  ' JPEG data starts with byte 0xFF. Data that does not start with it is
                  ' discarded, together with its two tags.
                  If mv_JPEGThumbnail.getByte(0) <> 255 Then TagDelete(ExifTag.JPEGInterchangeFormat) : TagDelete(ExifTag.JPEGInterchangeFormatLength) : mv_JPEGThumbnail = Nothing
                End If
              End If
            End If
            ' A JPEG-compressed MSThumbnail of more than 100 bytes becomes the thumbnail when it
            ' starts with 0xFF. Placeholder pointer and length tags are then added, so that Write
            ' has slots to patch. Any exception leaves whatever was set before.
            If TagExists(ExifTag.MSThumbnail) AndAlso TagExists(ExifTag.MSThumbnailCompression) Then
              Try
                If CInt(Tag(ExifTag.MSThumbnailCompression).Value) = TIFF_Compression.ThumbJpeg Then
                  Dim msThumbTag As IFDTag = Tag(ExifTag.MSThumbnail)
                  If msThumbTag.ValueType = TIFF_IFDType.BYTE AndAlso msThumbTag.Length > 100 Then mv_JPEGThumbnail = New Binary(CType(msThumbTag.Value, Byte()), ak.gw("OŌ"), ak.gw(""), BinaryCharSet.Default, -1) : If mv_JPEGThumbnail.getByte(0) <> 255 Then mv_JPEGThumbnail = Nothing
                  If mv_JPEGThumbnail IsNot Nothing AndAlso Not (TagExists(ExifTag.JPEGInterchangeFormat) AndAlso TagExists(ExifTag.JPEGInterchangeFormatLength)) Then TagAdd(ExifTag.JPEGInterchangeFormat, 0) : TagAdd(ExifTag.JPEGInterchangeFormatLength, mv_JPEGThumbnail.Count)
                End If
              Catch
              End Try
            End If
          End If
      End Select
      If savedByteOrder IsNot Nothing Then reader.ByteOrder = savedByteOrder
    End Sub

    ''' <summary>
    ''' Compares the address with ReadAddress of each ancestor. The walk stops at the first parent
    ''' that is not an IFD, so it does not see directories above a Tiff, IFDTag or MakerNotes
    ''' parent.
    ''' </summary>
    Private Shared Function IsAncestorAddress(ByVal parentObject As Object, ByVal address As UInteger) As Boolean
      Dim ancestor As IFD = TryCast(parentObject, IFD)
      Do While ancestor IsNot Nothing
        If ancestor.ReadAddress = address Then Return True
        ancestor = TryCast(ancestor.Parent, IFD)
      Loop
      Return False
    End Function

    ''' <summary>
    ''' Error handler given to embedded Tiff objects. It prefixes the creator with this class name
    ''' and raises the error on Root; with no Root it only returns True.
    ''' </summary>
    Private Function ForwardError(ByRef errorItem As ErrorSingle) As Boolean
      If Root Is Nothing Then Return True
      errorItem.Creator = Me.GetType.Name + ak.gw("") + errorItem.Creator
      Root.Error.Raise(errorItem)
      Return False
    End Function

    ''' <summary>
    ''' NewSubfileType wins over the older SubfileType when both exist. Only an exact NewSubfileType
    ''' of 1 or SubfileType of 2 counts as a thumbnail, so a NewSubfileType of 3 returns False. An
    ''' unreadable value also gives False.
    ''' </summary>
    Public Function IsThumbnail() As Boolean
      Try
        If TagExists(ExifTag.NewSubfileType) Then
          Return CInt(Tag(ExifTag.NewSubfileType).Value) = 1
        ElseIf TagExists(ExifTag.SubfileType) Then
          Return CInt(Tag(ExifTag.SubfileType).Value) = 2
        End If
      Catch
        Return False
      End Try
      Return False
    End Function

    ''' <summary>
    ''' A full image has NewSubfileType 0, or SubfileType 1 when only the older tag exists.
    ''' </summary>
    Public Function IsPicture() As Boolean
      Try
        If TagExists(ExifTag.NewSubfileType) Then
          Return CInt(Tag(ExifTag.NewSubfileType).Value) = 0
        ElseIf TagExists(ExifTag.SubfileType) Then
          Return CInt(Tag(ExifTag.SubfileType).Value) = 1
        End If
      Catch
        Return False
      End Try
      Return False
    End Function

    ''' <summary>
    ''' Only NewSubfileType is consulted, and only the exact value 4 counts as a mask.
    ''' </summary>
    Public Function IsMask() As Boolean
      Try
        If TagExists(ExifTag.NewSubfileType) Then Return CInt(Tag(ExifTag.NewSubfileType).Value) = 4
      Catch
        Return False
      End Try
      Return False
    End Function

    ''' <summary>
    ''' Returns the pointer to the next directory as read from the file; the address of this
    ''' directory is in ReadAddress.
    ''' </summary>
    Public Function IFDStart() As UInteger
      Return mv_IFDStart
    End Function

    Public Function Count() As Integer ' Number of mv_Tags
      Return mv_Tags.Length
    End Function

    Public Property Name() As String
      Get
        Return mv_Name
      End Get
      Set(value As String)
        mv_Name = value
      End Set
    End Property

    ''' <summary>
    ''' Removes only the first entry with this tag number, shifts the rest down and shrinks the
    ''' array by one. Deleting the last remaining entry leaves an empty array. Returns False,
    ''' without marking Root dirty, when the tag is absent.
    ''' </summary>
    Public Function TagDelete(ByVal TagNr As ExifTag) As Boolean
      ' True = Tag is deleted
      Dim upper As Integer = mv_Tags.GetUpperBound(0)
      For index As Integer = 0 To upper
        Select Case mv_Tags(index).Tag
          Case TagNr
            mv_Tags(index) = Nothing
            For shift As Integer = index To upper - 1
              mv_Tags(shift) = mv_Tags(shift + 1)
            Next
            ReDim Preserve mv_Tags(upper - 1)
            Root.Dirty = True : Return True
        End Select
      Next
      Return False
    End Function

    ''' <summary>
    ''' Compacts the array in place. After a removal the index is not advanced, so the entry shifted
    ''' into that slot is tested next. For example, with dirty flags F, T, T, F, both T entries go
    ''' and two entries remain. The array is resized only when something was removed.
    ''' </summary>
    Public Sub TagDeleteDirties()
      Dim changed As Boolean = False
      Dim index As Integer = 0
      Dim upper As Integer = mv_Tags.GetUpperBound(0)
      Do While index <= upper
        If mv_Tags(index).DirtyTag Then
          mv_Tags(index) = Nothing
          For shift As Integer = index To upper - 1
            mv_Tags(shift) = mv_Tags(shift + 1)
          Next
          upper = upper - 1 : Root.Dirty = True : changed = True
        Else
          index += 1
        End If
      Loop
      If changed Then ReDim Preserve mv_Tags(upper)
    End Sub

    ''' <summary>
    ''' Linear search, so it works on an unsorted array. A Nothing slot ends the search with False.
    ''' </summary>
    Public Function TagExists(ByVal TagNr As ExifTag) As Boolean Implements UNI_IFD.TagExists
      ' True = Tag exist
      For index As Integer = 0 To mv_Tags.GetUpperBound(0)
        Try
          If mv_Tags(index).Tag = TagNr Then Return True
        Catch ex As NullReferenceException
          Return False
        End Try
      Next
      Return False
    End Function

    ''' <summary>
    ''' Returns the first entry with the tag number, or Nothing when none matches. Many callers read
    ''' .Value at once and rely on the resulting NullReferenceException for a missing tag.
    ''' </summary>
    Public Function Tag(ByVal TagNr As ExifTag) As IFDTag
      Dim finder As New TagFinder(TagNr)
      Try
        Return Array.Find(mv_Tags, AddressOf finder.Test)
      Catch ex As ArgumentNullException
        Return Nothing
      End Try
    End Function

    ''' <summary>
    ''' A missing tag gives Unknown, through the NullReferenceException raised on a Nothing result.
    ''' </summary>
    Public Function TagType(ByVal TagNr As ExifTag) As TIFF_IFDType Implements UNI_IFD.TagType
      Dim finder As New TagFinder(TagNr)
      Try
        Return Array.Find(mv_Tags, AddressOf finder.Test).ValueType
      Catch ex As NullReferenceException
        Return TIFF_IFDType.Unknown ' Tag not available
      End Try
    End Function

    ''' <summary>
    ''' Interface accessor that returns Nothing for a missing tag.
    ''' </summary>
    Private Function TagValue(ByVal TagNr As ExifTag) As Object Implements UNI_IFD.TagValue
      Dim finder As New TagFinder(TagNr)
      Try
        Return Array.Find(mv_Tags, AddressOf finder.Test).Value
      Catch ex As NullReferenceException
        Return Nothing ' Tag not available
      End Try
    End Function

    ''' <summary>
    ''' Interface accessor that returns 0 for a missing tag.
    ''' </summary>
    Private Function TagLength(ByVal TagNr As ExifTag) As Integer Implements UNI_IFD.TagLength
      Dim finder As New TagFinder(TagNr)
      Try
        Return CInt(Array.Find(mv_Tags, AddressOf finder.Test).Length)
      Catch ex As NullReferenceException
        Return 0 ' Tag not available
      End Try
    End Function

    ''' <summary>
    ''' Builds a UNI_Tag copy of the entry's number, type and current Value, or returns Nothing when
    ''' the tag is absent.
    ''' </summary>
    Private Function UniTag(ByVal TagNr As ExifTag) As UNI_Tag Implements UNI_IFD.Tag
      Dim finder As New TagFinder(TagNr)
      Dim found As IFDTag = Array.Find(mv_Tags, AddressOf finder.Test)
      If found IsNot Nothing Then
        Dim result As New UNI_Tag
        With result
          .Tag = TagNr : .ValueType = found.ValueType : .Value = found.Value
        End With
        Return result
      End If
      Return Nothing
    End Function

    ''' <summary>
    ''' Reports the root's byte order, not a local order forced by ID bytes. Returns Nothing when
    ''' Root is missing.
    ''' </summary>
    Public Function ByteOrder() As String Implements UNI_IFD.ByteOrder
      Try
        Return Root.ByteOrder
      Catch
        Return Nothing
      End Try
    End Function

    ''' <summary>
    ''' Keeps the ascending tag order. A tag that already exists is replaced by a new object, which
    ''' drops its old value; otherwise the new tag goes before the first larger number or at the
    ''' end. For example, adding 257 to 256, 258, 273 puts it at index 1. Returns the tag now in the
    ''' array.
    ''' </summary>
    Public Function TagAdd(ByVal TagNr As ExifTag, Optional ByVal value As Object = Nothing, Optional ByVal valueType As TIFF_IFDType = TIFF_IFDType.Unknown) As IFDTag
      Dim upper As Integer, newTag As New IFDTag(TagNr, value, Root, Me, valueType)
      upper = mv_Tags.GetUpperBound(0)
      Select Case upper
        Case -1 : ReDim mv_Tags(0) : mv_Tags(0) = newTag : Root.Dirty = True : Return newTag
        Case Else
          For index As Integer = 0 To upper
            Select Case mv_Tags(index).Tag
              Case TagNr : mv_Tags(index) = Nothing : mv_Tags(index) = newTag : Root.Dirty = True : Return mv_Tags(index)
              Case Is > TagNr
                upper += 1 : ReDim Preserve mv_Tags(upper)
                For shift As Integer = upper - 1 To index Step -1
                  mv_Tags(shift + 1) = mv_Tags(shift)
                Next
                mv_Tags(index) = newTag : Root.Dirty = True : Return newTag
            End Select
          Next
          upper += 1 : ReDim Preserve mv_Tags(upper) : mv_Tags(upper) = newTag : Root.Dirty = True : Return newTag
      End Select
    End Function

    ''' <summary>
    ''' Same insertion as the other overload. The given tag is adopted by setting its Root and
    ''' Parent.
    ''' </summary>
    Public Function TagAdd(ByVal newTag As IFDTag) As IFDTag
      newTag.Root = Root : newTag.Parent = Me
      Dim upper As Integer = mv_Tags.GetUpperBound(0)
      Select Case upper
        Case -1 : ReDim mv_Tags(0) : mv_Tags(0) = newTag : Root.Dirty = True : Return newTag
        Case Else
          For index As Integer = 0 To upper
            Select Case mv_Tags(index).Tag
              Case newTag.Tag : mv_Tags(index) = Nothing : mv_Tags(index) = newTag : Root.Dirty = True : Return mv_Tags(index)
              Case Is > newTag.Tag
                upper += 1 : ReDim Preserve mv_Tags(upper)
                For shift As Integer = upper - 1 To index Step -1
                  mv_Tags(shift + 1) = mv_Tags(shift)
                Next
                mv_Tags(index) = newTag : Root.Dirty = True : Return newTag
            End Select
          Next
          upper += 1 : ReDim Preserve mv_Tags(upper) : mv_Tags(upper) = newTag : Root.Dirty = True : Return newTag
      End Select
    End Function

    ''' <summary>
    ''' Sorts by tag number. Entries read from a file stay in file order until this is called.
    ''' </summary>
    Public Sub TagSort()
      Array.Sort(mv_Tags, AddressOf CompareTags)
    End Sub

    ''' <summary>
    ''' Orders entries by ascending numeric tag.
    ''' </summary>
    Private Function CompareTags(ByVal first As IFDTag, ByVal second As IFDTag) As Integer
      If first.Tag <= second.Tag Then
        If first.Tag < second.Tag Then Return -1
        Return 0
      End If
      Return 1
    End Function

    ''' <summary>
    ''' Returns tag numbers as Integer, String or UShort arrays. Object returns the internal array
    ''' itself, so changes to it change this directory. Any other kind gives Nothing.
    ''' </summary>
    Public Function Tags(Optional ByVal kind As VariantType = VariantType.Integer) As Object
      Select Case kind
        Case VariantType.Integer
          Dim result(mv_Tags.GetUpperBound(0)) As Integer
          For index As Integer = 0 To mv_Tags.GetUpperBound(0)
            result(index) = mv_Tags(index).Tag
          Next
          Return result
        Case VariantType.String
          Dim result(mv_Tags.GetUpperBound(0)) As String
          For index As Integer = 0 To mv_Tags.GetUpperBound(0)
            result(index) = mv_Tags(index).Tag.ToString
          Next
          Return result
        Case VariantType.Short
          Dim result(mv_Tags.GetUpperBound(0)) As UShort
          For index As Integer = 0 To mv_Tags.GetUpperBound(0)
            result(index) = mv_Tags(index).Tag
          Next
          Return result
        Case VariantType.Object
          Return Me.mv_Tags
      End Select
      Return Nothing
    End Function

    ''' <summary>
    ''' Must match the space Write uses. Six bytes cover the 2-byte count and the 4-byte next
    ''' pointer, and ID bytes are added and rounded up to even. Each entry adds 12 bytes plus its
    ''' own DataLength, strips, tiles and thumbnail add their even-padded sizes, and the whole Child
    ''' chain follows. For example, no ID, three entries without outside data and no image data
    ''' gives 42.
    ''' </summary>
    Public Function DataLength() As UInteger
      Dim index As Integer, total As UInteger = 6UI, itemSize As UInteger = 0UI
      total += CUInt(mv_ID.Count) : If (total And 1UI) = 1UI Then total += 1UI
      For index = 0 To mv_Tags.GetUpperBound(0) : total += mv_Tags(index).DataLength + 12UI : Next
      For index = 0 To mv_Strips.GetUpperBound(0)
        itemSize = CUInt(mv_Strips(index).Count) : If (itemSize And 1UI) = 1UI Then itemSize += 1UI
        total += itemSize
      Next
      For index = 0 To mv_Tiles.GetUpperBound(0)
        itemSize = CUInt(mv_Tiles(index).Count) : If (itemSize And 1UI) = 1UI Then itemSize += 1UI
        total += itemSize
      Next
      If mv_JPEGThumbnail IsNot Nothing Then index = mv_JPEGThumbnail.Count : total += CUInt(index) : total += CUInt(index And 1)
      If Child IsNot Nothing Then total += Child.DataLength()
      Return total
    End Function

    ''' <summary>
    ''' Writes this directory and everything below it starting at offset. Entries are written first,
    ''' and each records the position of its 4-byte value field in ValueOffset. The later passes
    ''' write out-of-line data and patch those recorded slots, so those fields must be in place
    ''' before the patching starts.
    ''' </summary>
    Public Sub Write(ByRef writer As TiffStruct, ByVal offset As UInteger)
      Dim index As Integer, upper As Integer, offsetTagIndex As Integer = -1, itemLength As UInteger, nextIfdPointer As UInteger
      Dim savedByteOrder As String
      If mv_LocalByteOrder IsNot Nothing Then
        savedByteOrder = writer.ByteOrder : writer.ByteOrder = mv_LocalByteOrder
      Else
        savedByteOrder = Nothing
      End If
      ' In the directory with the fixed name, a UserComment that is not UNDEFINED is turned into
      ' text from a Binary, a byte array or a plain value, then stored back as UNDEFINED bytes
      ' before it is written.
      If Name = ak.gw("") AndAlso TagExists(ExifTag.UserComment) Then
        Dim comment As IFDTag = Tag(ExifTag.UserComment), text As String = ak.gw("")
        If comment.ValueType <> TIFF_IFDType.UNDEFINED Then
          Select Case VarType(comment.Value)
            Case VariantType.Object
              If TypeOf comment.Value Is Binary Then
                text = CType(comment.Value, Binary).getString(0, -1)
              Else
                text = ak.gw("")
              End If
            Case VariantType.Null : text = ak.gw("")
            Case VariantType.Array
              If TypeOf comment.Value Is Byte() Then text = New Binary(CType(comment.Value, Byte()), Nothing, ak.gw(""), BinaryCharSet.Default, -1).getString(0, -1)
            Case Else : text = CStr(comment.Value)
          End Select
          comment.ValueType = TIFF_IFDType.UNDEFINED : comment.Value = New Binary(text, Nothing, ak.gw(""), BinaryCharSet.Default, -1).getByteArray(0, -1)
        End If
      End If
      If mv_ID.Count > 0 Then writer.Write(TIFF_IFDType.BYTE, offset, mv_ID.getByteArray(0, -1), CUInt(mv_ID.Count)) : offset += CUInt(mv_ID.Count)
      ' The entry count is written as 16 bits, so more than 65535 tags cannot be written.
      writer.WriteSHORT(offset, CUShort(mv_Tags.Length)) : offset += 2UI ' Write count of tags
      For index = 0 To mv_Tags.GetUpperBound(0)
        writer.WriteSHORT(offset, CUShort(mv_Tags(index).Tag)) : offset += 2UI
        writer.WriteSHORT(offset, CUShort(mv_Tags(index).ValueType)) : offset += 2UI
        writer.WriteLONG(offset, mv_Tags(index).Length) : offset += 4UI
        mv_Tags(index).ValueOffset = offset
        ' Remembers the slot of the maker-notes offset tag so that it can be rewritten once the
        ' maker notes have been placed.
        If mv_Tags(index).Tag = ExifTag.MSOffsetMakerNotes Then offsetTagIndex = index
        ' Values stored inline are written straight into the value field. Offset values and nested
        ' IFD or MakerNotes objects get their slot filled in the next pass.
        If Not mv_Tags(index).IsOffset Then
          Dim subIfd As IFD = TryCast(mv_Tags(index).InternValue, IFD)
          Dim notes As MakerNotes = TryCast(mv_Tags(index).InternValue, MakerNotes)
          If subIfd Is Nothing AndAlso notes Is Nothing Then
            itemLength = mv_Tags(index).Length
            If itemLength > 0 Then writer.Write(mv_Tags(index).ValueType, offset, mv_Tags(index).InternValue, itemLength)
          End If
        End If
        offset += 4UI
      Next
      ' The next-directory pointer slot is reserved here and filled once the position of Child is
      ' known.
      nextIfdPointer = offset : offset += 4UI
      For index = 0 To mv_Tags.GetUpperBound(0) ' Write data of mv_Tags
        Dim notes As MakerNotes = TryCast(mv_Tags(index).InternValue, MakerNotes)
        If notes IsNot Nothing Then
          If Not CType(mv_Tags(index).InternValue, MakerNotes).ClearMSOffset Then
            ' The offset tag is moved by the same amount the maker notes moved. A stored value of
            ' 0, first read at 1000 and now written at 1200, becomes 200.
            If offsetTagIndex > -1 Then writer.WriteSLONG(mv_Tags(offsetTagIndex).ValueOffset, mv_MakerNotesOffset + CInt(CLng(offset) - mv_MakerNotesAbsolutOffset))
          End If
          writer.WriteLONG(mv_Tags(index).ValueOffset, offset)
          mv_Tags(index).Write(writer, offset) : offset += mv_Tags(index).DataLength
          ' Adds 1 when offset is odd, so the next block starts on an even position.
          offset += offset And 1UI
        ElseIf mv_Tags(index).IsOffset Or TypeOf mv_Tags(index).InternValue Is IFD Then
          writer.WriteLONG(mv_Tags(index).ValueOffset, offset)
          mv_Tags(index).Write(writer, offset)
          offset += mv_Tags(index).DataLength
          offset += offset And 1UI
        End If
      Next
      ' Relies on both thumbnail pointer entries existing, as ThumbNail and the reader make sure;
      ' their slots receive the length and the new offset.
      If mv_JPEGThumbnail IsNot Nothing Then
        Dim thumbLength As Integer = mv_JPEGThumbnail.Count
        writer.WriteLONG(Tag(ExifTag.JPEGInterchangeFormatLength).ValueOffset, CUInt(thumbLength))
        writer.WriteLONG(Tag(ExifTag.JPEGInterchangeFormat).ValueOffset, offset)
        writer.Write(TIFF_IFDType.BYTE, offset, mv_JPEGThumbnail.getByteArray(0, -1), CUInt(thumbLength))
        offset += CUInt(thumbLength) : offset += offset And 1UI
      End If
      upper = mv_Strips.GetUpperBound(0)
      If upper > -1 Then ' Normal strips
        Dim offsetsPointer As UInteger = Tag(ExifTag.StripOffsets).ValueOffset, countsPointer As UInteger = Tag(ExifTag.StripByteCounts).ValueOffset
        If TagExists(ExifTag.RowsPerStrip) Then writer.WriteLONG(Tag(ExifTag.RowsPerStrip).ValueOffset, CUInt(mv_RowsPerStrip))
        ' With one strip, the offset and count slots hold the values themselves. With several, the
        ' slots hold pointers to arrays written in the data pass, which are read back from the
        ' writer and filled entry by entry.
        If upper = 0 Then
          Dim stripLength As UInteger = CUInt(mv_Strips(0).Count)
          writer.WriteLONG(Tag(ExifTag.StripByteCounts).ValueOffset, stripLength)
          writer.WriteLONG(Tag(ExifTag.StripOffsets).ValueOffset, offset)
          writer.Write(TIFF_IFDType.BYTE, offset, mv_Strips(0).getByteArray(0, -1), stripLength)
          offset += stripLength : offset += offset And 1UI
        ElseIf upper > 0 Then
          offsetsPointer = writer.ReadLONG(offsetsPointer)
          countsPointer = writer.ReadLONG(countsPointer)
          For index = 0 To mv_Strips.GetUpperBound(0)
            Dim stripLength As UInteger = CUInt(mv_Strips(index).Count)
            writer.WriteLONG(offsetsPointer, offset) : offsetsPointer += 4UI : writer.WriteLONG(countsPointer, stripLength) : countsPointer += 4UI
            writer.Write(TIFF_IFDType.BYTE, offset, mv_Strips(index).getByteArray(0, -1), stripLength)
            offset += stripLength : offset += offset And 1UI
          Next
        End If
      End If
      upper = mv_Tiles.GetUpperBound(0)
      ' Tiles use the same slot rules as strips, and TileLength and TileWidth entries must exist
      ' because their slots are written without a check.
      If upper > -1 Then ' Normal tiles
        Dim offsetsPointer As UInteger = Tag(ExifTag.TileOffsets).ValueOffset, countsPointer As UInteger = Tag(ExifTag.TileByteCounts).ValueOffset
        writer.WriteLONG(Tag(ExifTag.TileLength).ValueOffset, CUInt(mv_RowsPerTile))
        writer.WriteLONG(Tag(ExifTag.TileWidth).ValueOffset, CUInt(mv_ColsPerTile))
        If upper = 0 Then
          Dim tileLength As UInteger = CUInt(mv_Tiles(0).Count)
          writer.WriteLONG(Tag(ExifTag.TileByteCounts).ValueOffset, tileLength)
          writer.WriteLONG(Tag(ExifTag.TileOffsets).ValueOffset, offset)
          writer.Write(TIFF_IFDType.BYTE, offset, mv_Tiles(0).getByteArray(0, -1), tileLength)
          offset += tileLength : offset += offset And 1UI
        ElseIf upper > 0 Then
          offsetsPointer = writer.ReadLONG(offsetsPointer)
          countsPointer = writer.ReadLONG(countsPointer)
          For index = 0 To mv_Tiles.GetUpperBound(0)
            Dim tileLength As UInteger = CUInt(mv_Tiles(index).Count)
            writer.WriteLONG(offsetsPointer, offset) : offsetsPointer += 4UI : writer.WriteLONG(countsPointer, tileLength) : countsPointer += 4UI
            writer.Write(TIFF_IFDType.BYTE, offset, mv_Tiles(index).getByteArray(0, -1), tileLength)
            offset += tileLength : offset += offset And 1UI
          Next
        End If
      End If
      ' Child is written right after this directory's data, and its DataLength moves the offset
      ' on; without a Child the pointer is 0, which ends the chain.
      If Child IsNot Nothing Then
        writer.WriteLONG(nextIfdPointer, offset) : Child.Write(writer, offset) : offset += Child.DataLength()
      Else
        writer.WriteLONG(nextIfdPointer, 0UI)
      End If
      If savedByteOrder IsNot Nothing Then
        writer.ByteOrder = savedByteOrder
      End If
    End Sub

    ''' <summary>
    ''' Formats a date with a fixed pattern.
    ''' </summary>
    Public Function fromDate(ByVal value As DateTime) As String
      Return Format(value, ak.gw(""))
    End Function

    ''' <summary>
    ''' True only for a thumbnail that is present and not empty.
    ''' </summary>
    Public Function ThumbNailExists() As Boolean
      If mv_JPEGThumbnail IsNot Nothing AndAlso mv_JPEGThumbnail.Count > 0 Then Return True
      Return False
    End Function

    ''' <summary>
    ''' Setting a thumbnail also adds a placeholder offset, which Write patches, the length,
    ''' Compression 6 and a resolution of 72/1 with unit 2. A Nothing value fails at value.Count
    ''' after the old thumbnail has already been cleared.
    ''' </summary>
    Public Property ThumbNail() As Binary
      Get
        Return mv_JPEGThumbnail
      End Get
      Set(value As Binary)
        mv_JPEGThumbnail = value
        Me.TagAdd(ExifTag.JPEGInterchangeFormat, 0)
        TagAdd(ExifTag.JPEGInterchangeFormatLength, value.Count)
        TagAdd(ExifTag.Compression, 6)
        TagAdd(ExifTag.XResolution, New Bruch_UINT(72UI, 1UI))
        TagAdd(ExifTag.YResolution, New Bruch_UINT(72UI, 1UI))
        TagAdd(ExifTag.ResolutionUnit, 2)
        Root.Dirty = True
      End Set
    End Property

    ''' <summary>
    ''' Removes the thumbnail and the same six tags the ThumbNail setter adds. A directory left with
    ''' no tags and no Child under an IFD parent has the parent drop it with PageDelete. A failure
    ''' there is raised as 0x80040014.
    ''' </summary>
    Public Sub ThumbNailDelete()
      If mv_JPEGThumbnail IsNot Nothing Then Root.Dirty = True
      mv_JPEGThumbnail = Nothing : TagDelete(ExifTag.JPEGInterchangeFormat) : TagDelete(ExifTag.JPEGInterchangeFormatLength) : TagDelete(ExifTag.Compression) : TagDelete(ExifTag.XResolution) : TagDelete(ExifTag.YResolution) : TagDelete(ExifTag.ResolutionUnit)
      Try
        If mv_Tags.Length = 0 AndAlso Child Is Nothing AndAlso Parent IsNot Nothing AndAlso TypeOf Parent Is IFD Then CType(Parent, IFD).PageDelete()
      Catch ex As Exception
        If Root IsNot Nothing AndAlso TypeOf Root Is Tiff Then Root.Error.Raise(&H80040014, Me.GetType.Name + ak.gw(""), Me.GetType.Name + ak.gw(""), Name)
      End Try
    End Sub

    ''' <summary>
    ''' Appends an empty directory only at the end of the chain, since it returns False when a Child
    ''' exists. Without a given name, the first four characters, a separator and the text from the
    ''' fifth character onward are used.
    ''' </summary>
    Public Function PageAdd(Optional ByVal pageName As String = "") As Boolean
      Dim pageNumber As Integer
      If Child Is Nothing Then
        If pageName = ak.gw("") Then
          Dim prefix As String = Left(mv_Name, 4) : Dim numberText As String = Mid(mv_Name, 5) : pageNumber = 0
          If IsNumeric(numberText) Then pageNumber = CInt(numberText)
          pageName = prefix + ak.gw("!") + numberText.ToString
        End If
        Child = New IFD(Root, Me, pageName) : Root.Dirty = True : Return True
      End If
      Return False
    End Function

    ''' <summary>
    ''' Clears the chain depth first, so every directory below this one is detached, not only the
    ''' direct Child.
    ''' </summary>
    Public Function PageDelete() As Boolean
      If Child IsNot Nothing Then
        Child.PageDelete()
        Child = Nothing : Root.Dirty = True : Return True
      End If
      Return False
    End Function

    ''' <summary>
    ''' Rotation of pixel data works only for uncompressed strips, which are merged into one strip
    ''' first. Bytes per pixel come from the sum of BitsPerSample rounded up to bytes, so 8,8,8
    ''' gives 3; without that tag SamplesPerPixel is used, or 1. Rows are assumed to have no
    ''' padding. Other compressions fall through to rotating the JPEG thumbnail.
    ''' </summary>
    Public Function Rotate(ByVal degrees As JPEG.RotateDegrees) As Boolean
      Select Case degrees
        Case JPEG.RotateDegrees.Rotate_0 : Return False
      End Select
      Dim rotated As Boolean = False
      If mv_Strips.Length > 0 Then
        Dim compressionTag As IFDTag = Tag(ExifTag.Compression)
        If compressionTag IsNot Nothing Then
          Select Case CInt(compressionTag.Value)
            Case 1 ' Normal strips
              Dim total As Integer = 0
              For stripIndex As Integer = 0 To mv_Strips.GetUpperBound(0) : total += mv_Strips(stripIndex).Count : Next
              Dim data As New Binary(Nothing, Root.ByteOrder, ak.gw(""), BinaryCharSet.Default, -1) : data.Resize(CUInt(total))
              ' Appends each strip after the previous one at the buffer cursor.
              For stripIndex As Integer = 0 To mv_Strips.GetUpperBound(0) : data.setByteArrayByCursor(mv_Strips(stripIndex).getByteArray(-1, -1), -1) : Next
              SetStrips(data, CInt(Tag(ExifTag.ImageLength).Value))
              Dim bytesPerPixel As Integer = 0
              Try : bytesPerPixel = CInt(Tag(ExifTag.SamplesPerPixel).Value) : Catch : bytesPerPixel = 1 : End Try
              Dim bitsPerSample() As UShort = {}
              Try : bitsPerSample = CType(Tag(ExifTag.BitsPerSample).Value, UShort()) : Catch : End Try
              If bitsPerSample.Length > 0 Then
                bytesPerPixel = 0
                For sampleIndex As Integer = 0 To bitsPerSample.GetUpperBound(0) : bytesPerPixel += bitsPerSample(sampleIndex) : Next
                bytesPerPixel += 7 : bytesPerPixel = bytesPerPixel \ 8 ' Bits per byte
              End If
              Dim source() As Byte = data.getByteArray(-1, -1)
              Dim width As Integer = CInt(Tag(ExifTag.ImageWidth).Value)
              Dim height As Integer = CInt(Tag(ExifTag.ImageLength).Value)
              Dim lineBytes As Integer = width * bytesPerPixel ' Bytes per line
              Select Case degrees
                ' The source pixel at row r and column c lands at row c and column newWidth-1-r,
                ' which turns the image clockwise. Width and height are swapped in the tags.
                Case JPEG.RotateDegrees.Rotate_90
                  Dim target() As Byte = New Byte(source.GetUpperBound(0)) {}
                  Dim newWidth As Integer = height, newHeight As Integer = width, newLineBytes As Integer = newWidth * bytesPerPixel, sourcePos As Integer = 0, targetPos As Integer = 0
                  For row As Integer = 0 To height - 1
                    targetPos = (newWidth - 1 - row) * bytesPerPixel
                    For col As Integer = 0 To width - 1
                      Array.Copy(source, sourcePos, target, targetPos, bytesPerPixel)
                      targetPos += newLineBytes : sourcePos += bytesPerPixel
                    Next
                  Next
                  Tag(ExifTag.ImageWidth).Value = newWidth : Tag(ExifTag.ImageLength).Value = newHeight
                  SetStrips(target, newHeight) : source = Nothing : target = Nothing
                ' The source pixel at row r and column c lands at row newHeight-1-c and column r,
                ' which turns the image the other way.
                Case JPEG.RotateDegrees.Rotate_270
                  Dim target() As Byte = New Byte(source.GetUpperBound(0)) {}
                  Dim newWidth As Integer = height, newHeight As Integer = width, newLineBytes As Integer = newWidth * bytesPerPixel, sourcePos As Integer = 0, targetPos As Integer = 0
                  For row As Integer = 0 To height - 1
                    targetPos = (newHeight - 1) * newLineBytes + row * bytesPerPixel
                    For col As Integer = 0 To width - 1
                      Array.Copy(source, sourcePos, target, targetPos, bytesPerPixel)
                      targetPos -= newLineBytes : sourcePos += bytesPerPixel
                    Next
                  Next
                  Tag(ExifTag.ImageWidth).Value = newWidth : Tag(ExifTag.ImageLength).Value = newHeight
                  SetStrips(target, newHeight) : source = Nothing : target = Nothing
                ' Any other angle reverses the pixel order, which turns the image half a turn
                ' while keeping width and height.
                Case Else
                  Dim target() As Byte = New Byte(source.GetUpperBound(0)) {}
                  Dim targetPos As Integer = total - bytesPerPixel
                  For sourcePos As Integer = 0 To total - 1 Step bytesPerPixel
                    Array.Copy(source, sourcePos, target, targetPos, bytesPerPixel)
                    targetPos -= bytesPerPixel
                  Next
                  SetStrips(target, height) : source = Nothing
              End Select
              Return True
            Case 5 : Return False ' LZW is not supported for rotate
          End Select
        End If
      End If
      If mv_JPEGThumbnail IsNot Nothing Then
        ' Returns True only when the JPEG rotation succeeded; the rotated data replaces the
        ' thumbnail only in that case.
        Dim jpegThumb As New JPEG(mv_JPEGThumbnail) : jpegThumb.Type = JPEGType.Thumbnail : rotated = jpegThumb.Rotate(degrees) : jpegThumb.ConvertToThumbnail() : If rotated Then mv_JPEGThumbnail = jpegThumb.Data : Return True
      End If
      Return False
    End Function

    ''' <summary>
    ''' Replaces all strips. StripOffsets and StripByteCounts become zero arrays with one element
    ''' per strip; they are placeholders that Write overwrites with real positions and lengths. A
    ''' positive rowsPerStrip updates the stored value, and a RowsPerStrip tag is written whenever a
    ''' positive value is known.
    ''' </summary>
    Public Sub SetStrips(ByRef strips() As Binary, Optional ByVal rowsPerStrip As Integer = 0)
      mv_Strips = Nothing : ReDim mv_Strips(strips.GetUpperBound(0))
      For index As Integer = 0 To strips.GetUpperBound(0) : mv_Strips(index) = strips(index) : Next
      TagAdd(ExifTag.StripOffsets).Value = New Integer(mv_Strips.GetUpperBound(0)) {}
      TagAdd(ExifTag.StripByteCounts).Value = New Integer(mv_Strips.GetUpperBound(0)) {}
      If rowsPerStrip > 0 Then mv_RowsPerStrip = rowsPerStrip
      If mv_RowsPerStrip > 0 Then TagAdd(ExifTag.RowsPerStrip, mv_RowsPerStrip)
    End Sub

    ''' <summary>
    ''' Wraps the bytes as one strip and updates the strip tags the same way.
    ''' </summary>
    Public Sub SetStrips(ByRef data() As Byte, Optional ByVal rowsPerStrip As Integer = 0)
      mv_Strips = Nothing : ReDim mv_Strips(0)
      mv_Strips(0) = New Binary(data, Root.ByteOrder, ak.gw("VŰɱͫѱ"), BinaryCharSet.Default, -1)
      TagAdd(ExifTag.StripOffsets).Value = New Integer(mv_Strips.GetUpperBound(0)) {}
      TagAdd(ExifTag.StripByteCounts).Value = New Integer(mv_Strips.GetUpperBound(0)) {}
      If rowsPerStrip > 0 Then mv_RowsPerStrip = rowsPerStrip
      If mv_RowsPerStrip > 0 Then TagAdd(ExifTag.RowsPerStrip, mv_RowsPerStrip)
    End Sub

    ''' <summary>
    ''' Uses the given Binary as the only strip.
    ''' </summary>
    Public Sub SetStrips(ByRef data As Binary, Optional ByVal rowsPerStrip As Integer = 0)
      mv_Strips = Nothing : ReDim mv_Strips(0)
      mv_Strips(0) = data
      TagAdd(ExifTag.StripOffsets).Value = New Integer(mv_Strips.GetUpperBound(0)) {}
      TagAdd(ExifTag.StripByteCounts).Value = New Integer(mv_Strips.GetUpperBound(0)) {}
      If rowsPerStrip > 0 Then mv_RowsPerStrip = rowsPerStrip
      If mv_RowsPerStrip > 0 Then TagAdd(ExifTag.RowsPerStrip, mv_RowsPerStrip)
    End Sub

    ''' <summary>
    ''' Joins all strips in order into one buffer. With no strips the result is an empty Binary of
    ''' size 0.
    ''' </summary>
    Public Function GetStripData() As Binary
      ' Calc length of data
      Dim total As Integer = 0
      For index As Integer = 0 To mv_Strips.GetUpperBound(0) : total += mv_Strips(index).Count : Next
      Dim result As New Binary(Nothing, Root.ByteOrder, ak.gw(""), BinaryCharSet.Default, -1) : result.Resize(CUInt(total))
      If total <> 0 Then
        For index As Integer = 0 To mv_Strips.GetUpperBound(0) : result.setByteArrayByCursor(mv_Strips(index).getByteArray(-1, -1), -1) : Next
      End If
      Return result
    End Function

    ''' <summary>
    ''' A negative index is treated as 0; an index past the last tile gives Nothing.
    ''' </summary>
    Public Function GetTileData(ByVal index As Integer) As Binary
      Dim requested As Integer = index
      If requested < 0 Then index = 0
      If mv_Tiles.Length = 0 Then Return Nothing
      If index < mv_Tiles.Length Then Return mv_Tiles(index)
      Return Nothing
    End Function

    ''' <summary>
    ''' Rebuilds the whole image from several uncompressed tiles, taken left to right and then top
    ''' to bottom. Edge tiles are clipped to the image. With a 100-pixel 8-bit image and 64-pixel
    ''' tiles there are 2 columns, and the second copies min(64, 100-64) = 36 bytes per line.
    ''' Compressed multi-tile data gives Nothing.
    ''' </summary>
    Public Function GetTileData() As Binary
      If mv_Tiles.Length = 0 Then Return Nothing
      If mv_Tiles.Length = 1 Then Return mv_Tiles(0)
      If CInt(Tag(ExifTag.Compression).Value) <> TIFF_Compression.None Then Return Nothing
      Dim tileLines As Integer, tileIndex As Integer, samples As Integer
      Dim tileWidth As Integer = CInt(Tag(ExifTag.TileWidth).Value) : tileLines = CInt(Tag(ExifTag.TileLength).Value)
      Dim bits As Integer = BitsPerPixel(samples)
      Dim imageWidth As Integer = CInt(Tag(ExifTag.ImageWidth).Value), imageHeight As Integer = CInt(Tag(ExifTag.ImageLength).Value), tileWidthPixels As Integer = CInt(Tag(ExifTag.TileWidth).Value), tileHeightPixels As Integer = CInt(Tag(ExifTag.TileLength).Value)
      Dim imageLineBytes As Integer = BytesPerLine(imageWidth, bits), tileLineBytes As Integer = BytesPerLine(tileWidthPixels, bits) ' Bytes
      Dim colCount As Integer = (imageWidth + tileWidthPixels - 1) \ tileWidthPixels, rowCount As Integer = (imageHeight + tileHeightPixels - 1) \ tileHeightPixels ' Cols, rows
      Dim targetPos As Integer = 0, targetStep As Integer = imageLineBytes, sourceStep As Integer = tileLineBytes, rowStart As Integer, sourcePos As Integer
      tileIndex = 0
      Dim result As New Binary(Nothing, Root.ByteOrder, ak.gw(""), BinaryCharSet.Default, -1)
      result.Resize(imageLineBytes * imageHeight) ' Resize to image size
      For tileRow As Integer = 0 To rowCount - 1
        rowStart = tileRow * imageLineBytes * tileHeightPixels ' Line
        For tileCol As Integer = 0 To colCount - 1
          targetPos = rowStart + tileCol * tileLineBytes ' Col
          sourcePos = 0 : Dim tile As Binary = mv_Tiles(tileIndex)
          Dim copyBytes As Integer = Math.Min(tileLineBytes, imageLineBytes - tileCol * tileLineBytes)
          For line As Integer = 0 To Math.Min(tileLines, imageHeight - tileRow * tileHeightPixels) - 1
            result.setByteArray(targetPos, tile.getByteArray(sourcePos, copyBytes), copyBytes) : targetPos += targetStep : sourcePos += sourceStep
          Next
          tile = Nothing : tileIndex += 1
        Next
      Next
      Return result
    End Function

    ''' <summary>
    ''' Returns the image scaled to the requested size. For uncompressed data a reduction of 8 times
    ''' or more at 16 bits per pixel or more is first decimated, with factor equal to the smaller
    ''' ratio halved. For example, 4000x3000 down to 400x300 gives ratios of 10, a factor of 5 and
    ''' an 800x600 intermediate image. FastResize then produces the final size.
    ''' </summary>
    Public Function Picture(ByVal requestedSize As Size) As Bitmap
      Dim pixelFmt As PixelFormat, samples As Integer, sourcePos As Integer
      Dim imageSize As Size, bmp As Bitmap = Nothing, compressionTag As IFDTag
      Try
        ' Missing width or length tags raise 0x8004001E and give Nothing.
        imageSize = New Size(CInt(Tag(ExifTag.ImageWidth).Value), CInt(Tag(ExifTag.ImageLength).Value))
      Catch ex As NullReferenceException
        Root.Error.Raise(&H8004001E, ak.gw(""), ak.gw(""), requestedSize.ToString)
        Return Nothing
      End Try
      compressionTag = Tag(ExifTag.Compression)
      If compressionTag IsNot Nothing Then
        Dim data() As Byte, palette() As Color, flipX As Boolean, lockData As BitmapData, rotate180 As Boolean, ratio As SizeF
        Dim targetLineBytes As Integer, bits As Integer, sourceLineBytes As Integer, lineBytes As Integer, paddedLineBytes As Integer
        Dim area As Rectangle, targetSize As Size, scan0 As IntPtr
        Select Case DirectCast(compressionTag.Value, TIFF_Compression)
          Case TIFF_Compression.None
            ' A request that is not smaller in both dimensions returns the full-size Picture
            ' without scaling.
            If requestedSize.Width >= imageSize.Width OrElse requestedSize.Height >= imageSize.Height Then Return Me.Picture()
            ratio = New SizeF
            ratio.Width = CSng(imageSize.Width / requestedSize.Width) : ratio.Height = CSng(imageSize.Height / requestedSize.Height)
            data = {}
            bits = BitsPerPixel(samples) ' Get bits per pixel
            palette = {}
            If (ratio.Width >= 8 OrElse ratio.Height >= 8) AndAlso bits > 15 Then
              Dim factor As Integer = Math.Max(1, CInt(IIf(ratio.Width < ratio.Height, CInt(ratio.Width), CInt(ratio.Height))) >> 1)
              targetSize = New Size(imageSize.Width \ factor, imageSize.Height \ factor)
              targetLineBytes = BytesPerLine(targetSize.Width, bits)
              sourceLineBytes = BytesPerLine(imageSize.Width, bits)
              Array.Resize(data, targetLineBytes * targetSize.Height)
              Dim pixelBytes As Integer = (bits + 7) >> 3
              Dim pixelStep As Integer = factor * pixelBytes
              Dim lineStep As Integer = factor * sourceLineBytes
              ' Each target line is built from the source line sourcePos points to, and sourcePos
              ' moves down factor source lines per target line.
              For targetPos As Integer = 0 To data.GetUpperBound(0) Step targetLineBytes
                CopyStripPixels(sourcePos, data, targetPos, pixelBytes, pixelStep, sourceLineBytes)
                sourcePos += lineStep
              Next
            Else
              data = GetStripData().getByteArray(-1, -1) : targetSize = imageSize
            End If
            flipX = False : rotate180 = False
            Select Case bits
              Case 1 : pixelFmt = PixelFormat.Format1bppIndexed
              Case 4 : pixelFmt = PixelFormat.Format4bppIndexed
              Case 8
                If TagExists(ExifTag.PhotometricInterpretation) Then
                  Select Case DirectCast(Tag(ExifTag.PhotometricInterpretation).Value, TIFF_PhotoMetricInterpretation)
                    Case TIFF_PhotoMetricInterpretation.BlackIsNull
                      ReDim palette(255) : For colorIndex As Integer = 0 To palette.GetUpperBound(0) : palette(colorIndex) = Color.FromArgb(255, colorIndex, colorIndex, colorIndex) : Next
                    Case TIFF_PhotoMetricInterpretation.WhiteIsNull
                      ReDim palette(255) : For colorIndex As Integer = 0 To palette.GetUpperBound(0) : palette(colorIndex) = Color.FromArgb(255, 255 - colorIndex, 255 - colorIndex, 255 - colorIndex) : Next
                    Case TIFF_PhotoMetricInterpretation.Palette : palette = ColorMap()
                    Case TIFF_PhotoMetricInterpretation.RGB
                  End Select
                End If
                pixelFmt = PixelFormat.Format8bppIndexed
              Case 15 : pixelFmt = PixelFormat.Format16bppRgb555
              Case 16
                If samples = 1 Then
                  Dim usable As Integer = data.Length
                  ' Single-sample 16-bit data keeps one byte of each 2-byte sample and becomes
                  ' 8-bit gray: the second byte under the first byte-order code and the first byte
                  ' otherwise. For example, 4 bytes become 2.
                  If usable Mod 1 <> 0 Then usable -= usable Mod 2
                  Dim lastIndex As Integer, firstIndex As Integer
                  If Root.ByteOrder = ak.gw("Kň") Then
                    lastIndex = usable - 1 : firstIndex = 1
                  Else
                    lastIndex = usable - 2 : firstIndex = 0
                  End If
                  Dim targetIndex As Integer = 0
                  For sourceIndex As Integer = firstIndex To lastIndex Step 2
                    data(targetIndex) = data(sourceIndex) : targetIndex += 1
                  Next
                  Array.Resize(data, data.Length >> 1) : bits = 8 : ReDim palette(255)
                  For colorIndex As Integer = 0 To palette.GetUpperBound(0) : palette(colorIndex) = Color.FromArgb(255, colorIndex, colorIndex, colorIndex) : Next
                  pixelFmt = PixelFormat.Format8bppIndexed
                Else
                  pixelFmt = PixelFormat.Format16bppRgb565
                End If
              ' GDI+ keeps 24-bit pixels in blue, green, red order. Reversing the buffer puts each
              ' pixel into that order but mirrors the image on both axes, and the 180-degree
              ' RotateFlip after the copy undoes the mirroring.
              Case 24 : rotate180 = True : Array.Reverse(data, 0, data.Length) : pixelFmt = PixelFormat.Format24bppRgb
              Case 32 : rotate180 = True : Array.Reverse(data, 0, data.Length) : pixelFmt = PixelFormat.Format32bppRgb
              Case 48
                ' 48-bit data keeps one byte of each 16-bit channel, chosen by byte order as for
                ' 16-bit gray, halves the length and then uses the same reverse-and-rotate step as
                ' 24-bit data.
                If Root.ByteOrder = ak.gw("Kň") Then
                  Dim usable As Integer = data.Length
                  If usable Mod 6 <> 0 Then usable -= usable Mod 6
                  Dim targetIndex As Integer = 0
                  For sourceIndex As Integer = 1 To usable Step 2
                    data(targetIndex) = data(sourceIndex) : targetIndex += 1
                  Next
                  Array.Resize(data, data.Length >> 1) : Array.Reverse(data, 0, data.Length) : rotate180 = True
                Else
                  Dim usable As Integer = data.Length
                  If usable Mod 6 <> 0 Then usable -= usable Mod 6
                  Dim targetIndex As Integer = 0
                  For sourceIndex As Integer = 0 To usable - 1 Step 2
                    data(targetIndex) = data(sourceIndex) : targetIndex += 1
                  Next
                  Array.Resize(data, data.Length >> 1) : Array.Reverse(data, 0, data.Length) : rotate180 = True
                End If
                bits = 24 : pixelFmt = PixelFormat.Format24bppRgb
            End Select ' Not all picture formats are RGB and LSB
            ' GDI+ rows are padded to a multiple of 4 bytes. Rows are moved from last to first so
            ' that the in-place widening never overwrites rows not yet moved. For example, 10
            ' pixels at 24 bits take 30 bytes and become 32.
            lineBytes = BytesPerLine(targetSize.Width, bits) : paddedLineBytes = PaddedBytesPerLine(targetSize.Width, bits)
            Try
              If lineBytes <> paddedLineBytes Then
                Array.Resize(data, paddedLineBytes * targetSize.Height)
                Dim sourceIndex As Integer = lineBytes * targetSize.Height - lineBytes
                For targetIndex As Integer = paddedLineBytes * targetSize.Height - paddedLineBytes To 0 Step -paddedLineBytes
                  Array.Copy(data, sourceIndex, data, targetIndex, lineBytes) : sourceIndex -= lineBytes
                Next
              End If
            Catch ex As Exception
              Return Nothing
            End Try
            bmp = New Bitmap(targetSize.Width, targetSize.Height, pixelFmt)
            ' Only non-empty palettes are copied. The loop runs over the bitmap's palette entries,
            ' so the given palette must have at least as many.
            If palette IsNot Nothing AndAlso palette.Length > 0 Then
              Dim colors As ColorPalette = bmp.Palette
              For colorIndex As Integer = 0 To colors.Entries.GetUpperBound(0) : colors.Entries(colorIndex) = palette(colorIndex) : Next
              bmp.Palette = colors : palette = Nothing
            End If
            area = New Rectangle(0, 0, bmp.Width, bmp.Height) : lockData = bmp.LockBits(area, ImageLockMode.ReadWrite, bmp.PixelFormat) : scan0 = lockData.Scan0
            Try
              ' The buffer is copied unchanged into the locked bits. On failure the bitmap is
              ' unlocked and disposed and Nothing is returned.
              Marshal.Copy(data, 0, scan0, data.Length)
            Catch ex As Exception
              bmp.UnlockBits(lockData) : bmp.Dispose() : bmp = Nothing : lockData = Nothing : Return Nothing
            End Try
            bmp.UnlockBits(lockData)
            If rotate180 Then bmp.RotateFlip(RotateFlipType.Rotate180FlipNone)
            If flipX Then bmp.RotateFlip(RotateFlipType.Rotate180FlipX)
            lockData = Nothing
          Case TIFF_Compression.ThumbJpeg
            ' A thumbnail present in this directory is decoded and returned as it is, without the
            ' resize applied at the end.
            If ThumbNailExists() Then Return New Bitmap(New MemoryStream(ThumbNail.getByteArray(-1, -1), False))
            Dim strips As Binary = GetStripData()
            Try
              If strips IsNot Nothing AndAlso strips.Count > 0 Then bmp = New Bitmap(New MemoryStream(strips.getByteArray(-1, -1), False))
            Finally
              strips = Nothing
            End Try
          ' These compressions produce no bitmap, so the method returns Nothing.
          Case TIFF_Compression.CCITTRLE, TIFF_Compression.CCITT_T4, TIFF_Compression.CCITT_T6, TIFF_Compression.LZW
        End Select
      End If
      ' The intermediate bitmap is always disposed after FastResize, which returns a separate
      ' bitmap.
      If bmp IsNot Nothing Then
        Try
          Return Tiff.FastResize(bmp, requestedSize, True)
        Finally
          bmp.Dispose()
        End Try
      End If
      Return Nothing
    End Function

    ''' <summary>
    ''' Builds a bitmap from raw sensor data through RawRoutines. Root.IDName selects the data
    ''' source and the RawType. Stride is the byte length divided by RawHeight, and Root.ByteOrder
    ''' must parse as a RawRoutines.ByteOrder name.
    ''' </summary>
    Public Function RawPicture() As Bitmap
      Dim info As New Size(Root.RawWidth, Root.RawHeight), bytes() As Byte
      Dim stride As Integer, raw As RawRoutines = Nothing
      Select Case Root.IDName
        Case ak.gw("QŃɖ")
          bytes = GetStripData.getByteArray(0, -1) : stride = bytes.Length \ info.Height
          ' The Make text chooses the RawType. A first six bytes of 16,0,16,0,16,0, or a tag 27
          ' whose first byte is 5, picks one type. Otherwise a stride of at least two bytes per
          ' pixel means 16 bits, so width 4000 with stride 8000 gives 16, and anything less means
          ' 12. Any other Make returns Nothing.
          Select Case CStr(Tag(ExifTag.Make).Value)
            Case ak.gw("IŁɊ́р")
              If bytes(0) = 16 AndAlso bytes(1) = 0 AndAlso bytes(2) = 16 AndAlso bytes(3) = 0 AndAlso bytes(4) = 16 AndAlso bytes(5) = 0 Then
                raw = New RawRoutines(bytes, 16, Root.Width, stride, DirectCast([Enum].Parse(GetType(RawRoutines.ByteOrder), Root.ByteOrder), RawRoutines.ByteOrder), RawRoutines.RawType.Leica)
              Else
                raw = New RawRoutines(bytes, 16, Root.Width, stride, DirectCast([Enum].Parse(GetType(RawRoutines.ByteOrder), Root.ByteOrder), RawRoutines.ByteOrder), RawRoutines.RawType.Panasonic)
              End If
            Case ak.gw("")
              If (TagExists(CType(27, ExifTag)) AndAlso CType(Tag(CType(27, ExifTag)).Value, Byte())(0) = 5) OrElse (bytes(0) = 16 AndAlso bytes(1) = 0 AndAlso bytes(2) = 16 AndAlso bytes(3) = 0 AndAlso bytes(4) = 16 AndAlso bytes(5) = 0) Then
                raw = New RawRoutines(bytes, 16, Root.Width, stride, DirectCast([Enum].Parse(GetType(RawRoutines.ByteOrder), Root.ByteOrder), RawRoutines.ByteOrder), RawRoutines.RawType.Leica)
              ElseIf info.Width * 2 <= stride Then
                raw = New RawRoutines(bytes, 16, Root.Width, stride, DirectCast([Enum].Parse(GetType(RawRoutines.ByteOrder), Root.ByteOrder), RawRoutines.ByteOrder), RawRoutines.RawType.Panasonic)
              Else
                raw = New RawRoutines(bytes, 12, Root.Width, stride, DirectCast([Enum].Parse(GetType(RawRoutines.ByteOrder), Root.ByteOrder), RawRoutines.ByteOrder), RawRoutines.RawType.Panasonic)
              End If
            Case Else : Return Nothing
          End Select
          ' White balance is taken from tags 36, 37, 38 and 11. If that fails, tags 17 and 18 are
          ' used with a fixed 256 and tag 11, and if that also fails, neutral factors 1,1,1,0 are
          ' used.
          Try
            raw.WhiteAdjustment(CUShort(Tag(CType(36, ExifTag)).Value), CUShort(Tag(CType(37, ExifTag)).Value), CUShort(Tag(CType(38, ExifTag)).Value), CUShort(Tag(CType(11, ExifTag)).Value))
          Catch
            Try
              raw.WhiteAdjustment(CUShort(Tag(CType(17, ExifTag)).Value), 256, CUShort(Tag(CType(18, ExifTag)).Value), CUShort(Tag(CType(11, ExifTag)).Value))
            Catch
              raw.WhiteAdjustment(1, 1, 1, 0)
            End Try
          End Try
        Case ak.gw("Nōɒ") ' Leaf
          bytes = GetTileData().getByteArray(0, -1)
          stride = bytes.Length \ info.Height
          raw = New RawRoutines(bytes, 16, Root.Width, stride, DirectCast([Enum].Parse(GetType(RawRoutines.ByteOrder), Root.ByteOrder), RawRoutines.ByteOrder), RawRoutines.RawType.Leaf)
          raw.WhiteAdjustment(1, 1, 1, 0)
        Case Else ' Standard
          bytes = GetStripData.getByteArray(0, -1)
          stride = bytes.Length \ info.Height
          ' Bits per sample are derived from the stride: 6000 bytes per line at width 4000 gives
          ' 12.
          raw = New RawRoutines(bytes, (stride << 3) \ info.Width, Root.Width, stride, DirectCast([Enum].Parse(GetType(RawRoutines.ByteOrder), Root.ByteOrder), RawRoutines.ByteOrder), RawRoutines.RawType.[Nothing])
      End Select
      Return raw.GetFastRawPicture()
    End Function

    ''' <summary>
    ''' Chooses the data source, RawType and white balance exactly as RawPicture does, but asks
    ''' RawRoutines for a thumbnail of the requested size.
    ''' </summary>
    Public Function RawThumbnail(ByVal requestedSize As Size) As Bitmap
      Dim info As New Size(Root.RawWidth, Root.RawHeight), bytes() As Byte
      Dim stride As Integer, raw As RawRoutines = Nothing
      Select Case Root.IDName
        Case ak.gw("QŃɖ")
          bytes = GetStripData.getByteArray(0, -1) : stride = bytes.Length \ info.Height
          Select Case CStr(Tag(ExifTag.Make).Value)
            Case ak.gw("IŁɊ́р")
              If bytes(0) = 16 AndAlso bytes(1) = 0 AndAlso bytes(2) = 16 AndAlso bytes(3) = 0 AndAlso bytes(4) = 16 AndAlso bytes(5) = 0 Then
                raw = New RawRoutines(bytes, 16, Root.Width, stride, DirectCast([Enum].Parse(GetType(RawRoutines.ByteOrder), Root.ByteOrder), RawRoutines.ByteOrder), RawRoutines.RawType.Leica)
              Else
                raw = New RawRoutines(bytes, 16, Root.Width, stride, DirectCast([Enum].Parse(GetType(RawRoutines.ByteOrder), Root.ByteOrder), RawRoutines.ByteOrder), RawRoutines.RawType.Panasonic)
              End If
            Case ak.gw("") 'Not all Leica have "Leica"
              If (TagExists(CType(27, ExifTag)) AndAlso CType(Tag(CType(27, ExifTag)).Value, Byte())(0) = 5) OrElse (bytes(0) = 16 AndAlso bytes(1) = 0 AndAlso bytes(2) = 16 AndAlso bytes(3) = 0 AndAlso bytes(4) = 16 AndAlso bytes(5) = 0) Then
                raw = New RawRoutines(bytes, 16, Root.Width, stride, DirectCast([Enum].Parse(GetType(RawRoutines.ByteOrder), Root.ByteOrder), RawRoutines.ByteOrder), RawRoutines.RawType.Leica)
              ElseIf info.Width * 2 <= stride Then
                raw = New RawRoutines(bytes, 16, Root.Width, stride, DirectCast([Enum].Parse(GetType(RawRoutines.ByteOrder), Root.ByteOrder), RawRoutines.ByteOrder), RawRoutines.RawType.Panasonic)
              Else
                raw = New RawRoutines(bytes, 12, Root.Width, stride, DirectCast([Enum].Parse(GetType(RawRoutines.ByteOrder), Root.ByteOrder), RawRoutines.ByteOrder), RawRoutines.RawType.Panasonic)
              End If
            Case Else : Return Nothing
          End Select
          Try
            raw.WhiteAdjustment(CUShort(Tag(CType(36, ExifTag)).Value), CUShort(Tag(CType(37, ExifTag)).Value), CUShort(Tag(CType(38, ExifTag)).Value), CUShort(Tag(CType(11, ExifTag)).Value))
          Catch
            Try
              raw.WhiteAdjustment(CUShort(Tag(CType(17, ExifTag)).Value), 256, CUShort(Tag(CType(18, ExifTag)).Value), CUShort(Tag(CType(11, ExifTag)).Value))
            Catch
              raw.WhiteAdjustment(1, 1, 1, 0)
            End Try
          End Try
        Case ak.gw("Nōɒ") ' Leaf
          bytes = GetTileData().getByteArray(0, -1) : stride = bytes.Length \ info.Height
          raw = New RawRoutines(bytes, 16, Root.Width, stride, DirectCast([Enum].Parse(GetType(RawRoutines.ByteOrder), Root.ByteOrder), RawRoutines.ByteOrder), RawRoutines.RawType.Leaf)
          raw.WhiteAdjustment(1, 1, 1, 0)
        Case Else ' Standard
          bytes = GetStripData.getByteArray(0, -1) : stride = bytes.Length \ info.Height
          raw = New RawRoutines(bytes, (stride << 3) \ info.Width, Root.Width, stride, DirectCast([Enum].Parse(GetType(RawRoutines.ByteOrder), Root.ByteOrder), RawRoutines.ByteOrder), RawRoutines.RawType.[Nothing])
      End Select
      Return raw.ReadThumbnail(requestedSize)
    End Function

    ''' <summary>
    ''' Finds the strip that holds sourceOffset, reads lineBytes from it and copies one pixel every
    ''' sourceStep bytes. For example, a 4000-pixel line of 3-byte pixels with a step of 15 yields
    ''' 800 pixels. The line must lie inside one strip. An offset past all strips copies nothing and
    ''' leaves the target zeroed.
    ''' </summary>
    Private Sub CopyStripPixels(ByVal sourceOffset As Integer, ByRef target() As Byte, ByVal targetOffset As Integer, ByVal pixelBytes As Integer, ByVal sourceStep As Integer, ByVal lineBytes As Integer)
      Dim stripStart As Integer = 0
      Dim stripLength As Integer, line() As Byte
      For stripIndex As Integer = 0 To mv_Strips.GetUpperBound(0)
        stripLength = mv_Strips(stripIndex).Count
        If sourceOffset < stripStart + stripLength Then
          sourceOffset -= stripStart
          line = mv_Strips(stripIndex).getByteArray(sourceOffset, lineBytes)
          For linePos As Integer = 0 To lineBytes - sourceStep Step sourceStep
            Array.Copy(line, linePos, target, targetOffset, pixelBytes) : targetOffset += pixelBytes
          Next
          Return
        End If
        stripStart += stripLength
      Next
    End Sub

    ''' <summary>
    ''' Sums the bits of all samples, counting any sample wider than 16 bits as 8; for example 8,8,8
    ''' gives 24 and 32,32,32 also gives 24. A missing SamplesPerPixel means 3 samples, and one
    ''' BitsPerSample value is repeated for every sample. An array whose length differs from the
    ''' sample count leaves zeros, as does a missing tag. The sample count is returned through
    ''' samples.
    ''' </summary>
    Private Function BitsPerPixel(Optional ByRef samples As Integer = 0) As Integer ' Bits per pixel
      Dim bits As Integer
      Dim sampleBits As UShort()
      Dim samplesPerPixel As Integer
      Dim bitsTag As IFDTag

      Try : samplesPerPixel = CInt(Tag(ExifTag.SamplesPerPixel).Value)
      Catch ex As NullReferenceException : samplesPerPixel = 3
      End Try
      ReDim sampleBits(samplesPerPixel - 1)

      Try
        bitsTag = Tag(ExifTag.BitsPerSample)
        If bitsTag IsNot Nothing Then
          Select Case Tag(ExifTag.BitsPerSample).Length
            Case 0 : Return 0
            Case 1 : For index As Integer = 0 To sampleBits.GetUpperBound(0) : sampleBits(index) = DirectCast(bitsTag.Value, UShort) : Next
            Case Else : If bitsTag.Length = samplesPerPixel Then sampleBits = CType(bitsTag.Value, UShort())
          End Select
        End If
      Catch ex As NullReferenceException
        Root.Error.Raise(&H8004001F, ak.gw(""), ak.gw(""), ak.gw(""))
        Return 0
      Catch ex As ApplicationException
        Root.Error.Raise(&H8004001F, ak.gw(""), ak.gw(""), ak.gw(""))
        Return 0
      Finally
        bitsTag = Nothing
      End Try

      If sampleBits.Length > 0 Then
        For index As Integer = 0 To sampleBits.GetUpperBound(0)
          Select Case sampleBits(index)
            Case Is <= 16 : bits += sampleBits(index)
            Case Else : bits += 8
          End Select
        Next
      End If
      samples = sampleBits.Length : Return bits
    End Function

    ''' <summary>
    ''' Bytes needed for one unpadded line. Sub-byte depths round up, so 1 bit at width 10 takes 2
    ''' bytes. Depths not listed give 0.
    ''' </summary>
    Private Function BytesPerLine(ByVal width As Integer, ByVal bits As Integer) As Integer ' Returns the bytes per line
      Dim value As Integer, shift As Integer
      Select Case bits
        Case 24 : Return width * 3
        Case 32 : value = width : shift = 2
        Case 48 : Return width * 6
        Case 8 : Return width
        Case 1 : Return (width + 7) >> 3
        Case 15, 16 : Return width << 1
        Case 64 : Return width << 3
        Case 2 : Return (width + 3) >> 2
        Case 4 : Return (width + 1) >> 1
        Case 3, 5 To 7, 9 To 14, 17 To 31, 33 To 47, 49 To 63
          Return 0
      End Select
      Return value << shift
    End Function

    ''' <summary>
    ''' Rounds the line length up to a multiple of 4, so 30 becomes 32.
    ''' </summary>
    Private Function PaddedBytesPerLine(ByVal width As Integer, ByVal bits As Integer) As Integer 'Returns the padded bytes per line
      Return (BytesPerLine(width, bits) + 3) >> 2 << 2
    End Function

    ''' <summary>
    ''' A TIFF colour map stores all reds, then all greens, then all blues as 16-bit values. The
    ''' high byte of each becomes the 8-bit channel, so 768 values give 256 colours with greens
    ''' starting at 256 and blues at 512. Fewer entries leave the rest at the default Color, and
    ''' more than 256 give Nothing.
    ''' </summary>
    Public Function ColorMap() As Color() ' Used for picture infos
      Dim mapTag As IFDTag = Tag(ExifTag.ColorMap)
      If mapTag IsNot Nothing Then
        Dim colors(255) As Color, values() As UShort = CType(mapTag.Value, UShort()), blueStart As Integer, entryCount As Integer = values.Length \ 3 : blueStart = entryCount << 1
        Try
          For index As Integer = 0 To entryCount - 1 : colors(index) = Color.FromArgb(255, values(index) >> 8, values(index + entryCount) >> 8, values(index + blueStart) >> 8) : Next
          Return colors
        Catch ex As System.IndexOutOfRangeException
          Return Nothing
        Finally
          values = Nothing
        End Try
      End If
      Return Nothing
    End Function

    ''' <summary>
    ''' Full-size bitmap from strip data. It is Nothing without strips, without a Compression tag,
    ''' or for the unsupported compressions. The byte handling for each depth matches the sized
    ''' Picture overload, without decimation.
    ''' </summary>
    Public Function Picture() As Bitmap ' Only RGB
      Dim pixelFmt As PixelFormat, samples As Integer
      If mv_Strips.Length > 0 Then
        Dim compressionTag As IFDTag = Tag(ExifTag.Compression)
        If compressionTag IsNot Nothing Then
          Select Case DirectCast(compressionTag.Value, TIFF_Compression)
            Case TIFF_Compression.None ' Normal strips
              Dim data() As Byte, palette() As Color, flipX As Boolean, lockData As BitmapData, rotate180 As Boolean
              Dim paddedLineBytes As UInteger, bits As Integer, lineBytes As UInteger, bmp As Bitmap, area As Rectangle, imageSize As Size, scan0 As IntPtr
              palette = {}
              Try
                ' Missing size tags, or a bit count that cannot be read, give Nothing instead of
                ' an error.
                imageSize = New Size(CInt(Tag(ExifTag.ImageWidth).Value), CInt(Tag(ExifTag.ImageLength).Value))
                bits = BitsPerPixel(samples)
              Catch
                Return Nothing
              End Try
              data = {}
              Try
                Dim strips As Binary = Nothing
                Try
                  strips = GetStripData() : data = strips.getByteArray(0, -1)
                Finally
                  strips = Nothing
                End Try
              Catch ex As Exception
                If data IsNot Nothing AndAlso data.Length > 0 Then data = Nothing
                Return Nothing
              End Try
              flipX = False : rotate180 = False
              Select Case bits
                Case 1 : pixelFmt = PixelFormat.Format1bppIndexed
                Case 4 : pixelFmt = PixelFormat.Format4bppIndexed
                Case 8
                  If TagExists(ExifTag.PhotometricInterpretation) Then
                    Select Case DirectCast(Tag(ExifTag.PhotometricInterpretation).Value, TIFF_PhotoMetricInterpretation)
                      Case TIFF_PhotoMetricInterpretation.BlackIsNull
                        ReDim palette(255) : For colorIndex As Integer = 0 To palette.GetUpperBound(0) : palette(colorIndex) = Color.FromArgb(255, colorIndex, colorIndex, colorIndex) : Next
                      Case TIFF_PhotoMetricInterpretation.WhiteIsNull
                        ReDim palette(255) : For colorIndex As Integer = 0 To palette.GetUpperBound(0) : palette(colorIndex) = Color.FromArgb(255, 255 - colorIndex, 255 - colorIndex, 255 - colorIndex) : Next
                      Case TIFF_PhotoMetricInterpretation.Palette : palette = ColorMap()
                      Case TIFF_PhotoMetricInterpretation.RGB
                    End Select
                  End If
                  pixelFmt = PixelFormat.Format8bppIndexed
                Case 15 : pixelFmt = PixelFormat.Format16bppRgb555
                Case 16
                  If samples = 1 Then
                    Dim usable As Integer = data.Length
                    If usable Mod 1 <> 0 Then usable -= usable Mod 2
                    Dim lastIndex As Integer, firstIndex As Integer
                    If Root.ByteOrder = ak.gw("Kň") Then
                      lastIndex = usable - 1 : firstIndex = 1
                    Else
                      lastIndex = usable - 2 : firstIndex = 0
                    End If
                    Dim targetIndex As Integer = 0
                    For sourceIndex As Integer = firstIndex To lastIndex Step 2
                      data(targetIndex) = data(sourceIndex) : targetIndex += 1
                    Next
                    Array.Resize(data, data.Length >> 1) : bits = 8 : ReDim palette(255)
                    For colorIndex As Integer = 0 To palette.GetUpperBound(0) : palette(colorIndex) = Color.FromArgb(255, colorIndex, colorIndex, colorIndex) : Next
                    pixelFmt = PixelFormat.Format8bppIndexed
                  Else
                    pixelFmt = PixelFormat.Format16bppRgb565
                  End If
                Case 24 : rotate180 = True : Array.Reverse(data, 0, data.Length) : pixelFmt = PixelFormat.Format24bppRgb
                Case 32 : rotate180 = True : Array.Reverse(data, 0, data.Length) : pixelFmt = PixelFormat.Format32bppRgb
                Case 48
                  If Root.ByteOrder = ak.gw("Kň") Then
                    Dim usable As Integer = data.Length
                    If usable Mod 6 <> 0 Then usable -= usable Mod 6
                    Dim targetIndex As Integer = 0
                    For sourceIndex As Integer = 1 To usable Step 2
                      data(targetIndex) = data(sourceIndex) : targetIndex += 1
                    Next
                    Array.Resize(data, data.Length >> 1) : Array.Reverse(data, 0, data.Length) : rotate180 = True
                  Else
                    Dim usable As Integer = data.Length
                    If usable Mod 6 <> 0 Then usable -= usable Mod 6
                    Dim targetIndex As Integer = 0
                    For sourceIndex As Integer = 0 To usable - 1 Step 2
                      data(targetIndex) = data(sourceIndex) : targetIndex += 1
                    Next
                    Array.Resize(data, data.Length >> 1) : Array.Reverse(data, 0, data.Length) : rotate180 = True
                  End If
                  bits = 24 : pixelFmt = PixelFormat.Format24bppRgb
              End Select ' Not all picture formats are RGB and LSB
              lineBytes = CUInt(BytesPerLine(imageSize.Width, bits)) : paddedLineBytes = CUInt(PaddedBytesPerLine(imageSize.Width, bits))
              Try
                If lineBytes <> paddedLineBytes Then
                  Array.Resize(data, CInt(paddedLineBytes * imageSize.Height))
                  Dim sourceIndex As Integer = CInt(lineBytes * imageSize.Height - lineBytes)
                  ' Lines move from the bottom up into the padded layout, so no line is
                  ' overwritten before it has been copied.
                  For targetIndex As Integer = CInt(paddedLineBytes * imageSize.Height - paddedLineBytes) To 0 Step CInt(-paddedLineBytes)
                    Array.Copy(data, CLng(sourceIndex), data, CLng(targetIndex), CLng(lineBytes)) : sourceIndex -= CInt(lineBytes)
                  Next
                End If
              Catch ex As Exception
                Return Nothing
              End Try
              bmp = New Bitmap(imageSize.Width, imageSize.Height, pixelFmt)
              If palette IsNot Nothing AndAlso palette.Length > 0 Then
                Dim colors As ColorPalette = bmp.Palette
                For colorIndex As Integer = 0 To colors.Entries.GetUpperBound(0) : colors.Entries(colorIndex) = palette(colorIndex) : Next
                bmp.Palette = colors : palette = Nothing
              End If
              area = New Rectangle(0, 0, bmp.Width, bmp.Height) : lockData = bmp.LockBits(area, ImageLockMode.ReadWrite, bmp.PixelFormat) : scan0 = lockData.Scan0
              Try
                Marshal.Copy(data, 0, scan0, data.Length)
              Catch ex As Exception
                bmp.UnlockBits(lockData) : bmp.Dispose() : bmp = Nothing : lockData = Nothing : Return Nothing
              End Try
              bmp.UnlockBits(lockData)
              If rotate180 Then bmp.RotateFlip(RotateFlipType.Rotate180FlipNone)
              If flipX Then bmp.RotateFlip(RotateFlipType.Rotate180FlipX)
              lockData = Nothing : Return bmp
            Case TIFF_Compression.ThumbJpeg
              ' A thumbnail of this directory wins over strip data; otherwise the joined strips
              ' are decoded as the JPEG stream.
              If ThumbNailExists() Then Return New Bitmap(New MemoryStream(ThumbNail.getByteArray(-1, -1), False))
              Dim strips As Binary = GetStripData()
              Try
                If strips IsNot Nothing AndAlso strips.Count > 0 Then Return New Bitmap(New MemoryStream(strips.getByteArray(-1, -1), False))
              Finally
                strips = Nothing
              End Try
            Case TIFF_Compression.CCITTRLE, TIFF_Compression.CCITT_T4, TIFF_Compression.CCITT_T6, TIFF_Compression.LZW
          End Select
        End If
      End If
      Return Nothing
    End Function

    Public ReadOnly Property [Me]() As IFD
      Get
        Return Me
      End Get
    End Property

    ''' <summary>
    ''' Holds a tag number so that Test can serve as the predicate for Array.Find. Test throws on a
    ''' Nothing slot in the array.
    ''' </summary>
    Private Class TagFinder
      Public TiffTag As ExifTag

      Public Sub New(ByVal TagNr As ExifTag)
        TiffTag = TagNr
      End Sub

      Public Sub New()
      End Sub

      Public Function Test(ByVal tagItem As IFDTag) As Boolean
        Return tagItem.Tag = TiffTag
      End Function
    End Class
  End Class
End Namespace
