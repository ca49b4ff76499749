' Opens a TIFF-structured file, either from a path or from a stream the caller already holds. It
' reads the header's byte-order marker to choose a converter, then the first IFD offset, and
' builds a chain of FastIFD objects from mv_Root. Page lookups follow Child links from that root,
' and the metadata probes test tags in the root IFD. Width and Height choose a sub-IFD, a tag
' difference or bytes of a private tag according to the identifier string given at construction.
' Most queries depend on decode having finished, which mv_Init records, and Dispose closes the
' stream only when this class opened it.
Imports System.IO
Imports RenraRia.Types


Namespace Picture
Public Class FastTIFF
    Implements IDisposable, MetaPicture, UNI_Tiff

    ''' <summary>
    ''' Stream that every header and IFD read goes through; it is opened by the path constructor or
    ''' borrowed from the caller.
    ''' </summary>
    Private mv_IOFile As FileStream = Nothing
    Private mv_sFile As String = ak.gw("")
    ''' <summary>
    ''' True only when this instance opened the stream itself; the stream constructor clears it so
    ''' that Dispose leaves the caller's stream open.
    ''' </summary>
    Private mv_bIDisPosableIOFile As Boolean = True

    Protected Disposed As Boolean = False
    ''' <summary>
    ''' First IFD of the chain; later pages hang off it through Child links, and Exif, GPS and
    ''' sub-IFDs are reached through pointer tags stored in it.
    ''' </summary>
    Private mv_Root As FastIFD = Nothing
    ''' <summary>
    ''' Stream position where the header starts, handed to FastIFD together with the stream so that
    ''' a header not at position 0 can still be read.
    ''' </summary>
    Private mv_StartOffset As Long = 0               ' Bytes(!) nicht IFD_Entries
    ''' <summary>
    ''' Chosen once by decode from the two marker bytes and shared with FastIFD, so the header
    ''' offset and all IFD values are decoded with the same byte order.
    ''' </summary>
    Private mv_Conv As Convert                       ' ## ByteOrder ##
    ''' <summary>
    ''' Set only at the very end of a successful decode; most queries return Nothing or False while
    ''' it is False.
    ''' </summary>
    Private mv_Init As Boolean = False

    ''' <summary>
    ''' Error sink: both constructor failures and an unknown byte-order marker are reported here
    ''' through Raise rather than by an exception of this class.
    ''' </summary>
    Public [Error] As New ErrorContainer(ak.gw(""))
    ''' <summary>
    ''' Identifier that selects the Width and Height strategy; the path constructor overwrites it,
    ''' and the stream constructor keeps this default.
    ''' </summary>
    Private mv_IDName As String = ak.gw("PŪɤͧ")

    ''' <summary>
    ''' Opens the file read-only with shared read access, a 16384-byte buffer and the random-access
    ''' hint, because IFDs are reached by seeking. If opening fails, the error goes to Raise and the
    ''' constructor exits without decoding, which leaves mv_Init False and mv_IOFile Nothing.
    ''' </summary>
    Public Sub New(ByVal fileName As String, Optional ByVal idName As String = "Tiff")
        mv_sFile = fileName
        mv_IDName = idName
        Try
            mv_IOFile = New FileStream(mv_sFile, FileMode.Open, FileAccess.Read, FileShare.Read, 16384, FileOptions.RandomAccess)
        Catch ex As IOException
            [Error].Raise(-2147221503, ex.Message.ToString, Me.GetType.Name & ak.gw("?ľɍͧѶ"), fileName)
            Exit Sub
        Catch ex As Exception
            [Error].Raise(-2147221503, ex.Message.ToString, Me.GetType.Name & ak.gw("?ľɍͧѶ"), fileName)
            Exit Sub
        End Try
        decode()
    End Sub
    ''' <summary>
    ''' The stream must already be positioned at the header, and that position becomes the start
    ''' offset. The caller keeps ownership of the stream, so Dispose does not close it.
    ''' </summary>
    Public Sub New(ByRef stream As FileStream, Optional ByVal fileName As String = "")
        mv_sFile = fileName
        mv_IOFile = stream
        mv_StartOffset = stream.Position
        mv_bIDisPosableIOFile = False
        decode()
    End Sub
    ''' <summary>
    ''' The setter ignores its value because the byte order is fixed by the file header. The getter
    ''' needs mv_Conv, which exists only after decode saw a known marker.
    ''' </summary>
    Property ByteOrder() As String Implements UNI_Tiff.ByteOrder
        Get
            Return mv_Conv.ByteOrder
        End Get
        Set(ByVal Value As String)
        End Set
    End Property
    ReadOnly Property IDName() As String
        Get
            Return mv_IDName
        End Get
    End Property
#Region " -+- Decoder -+- "
    ''' <summary>
    ''' Reads the header from the current position: two marker bytes, two skipped bytes, then the
    ''' four-byte offset of the first IFD, decoded with the chosen converter. For example, the
    ''' offset bytes 08 00 00 00 decode to 8 under one byte order and to 134217728 under the other.
    ''' </summary>
    Private Sub decode()
        Dim buff As Byte()

        ' The two ReadByte calls run left to right, so the characters appear in file order; this
        ' requires the stream to sit exactly at the header start.
        Select Case Chr(mv_IOFile.ReadByte) & CStr(Chr(mv_IOFile.ReadByte))
            Case ak.gw("Kň")
                mv_Conv = New IConvert
            Case ak.gw("OŌ")
                mv_Conv = New MConvert
            ' With an unknown marker, mv_Conv and mv_Root stay Nothing and mv_Init stays False, so
            ' the later probes answer Nothing or False.
            Case Else
                [Error].Raise(-2147221502, ak.gw(""), Me.GetType.Name & ak.gw(""), ak.gw(""))
                Exit Sub
        End Select

        ' Steps over the two bytes after the marker without checking their value.
        mv_IOFile.Seek(2, IO.SeekOrigin.Current)
        buff = New Byte(3) {}
        Call mv_IOFile.Read(buff, 0, 4)
        ' FastIFD gets the shared stream, the converter, the header offset, this instance and the
        ' first IFD offset, and builds the page chain from there.
        mv_Root = New FastIFD(mv_IOFile, mv_Conv, mv_StartOffset, Me, mv_Conv.getUInteger(buff, 0))
        ' Reached only when the header parsed; an exception thrown while building the IFDs leaves
        ' this False and leaves the constructor.
        mv_Init = True
    End Sub
    Function Init() As Boolean Implements MetaPicture.Init
        Return mv_Init
    End Function
#End Region


    ''' <summary>
    ''' Fits the source by its aspect ratio: landscape images are scaled to Size.Width, all others
    ''' to Size.Height. Example: 4000x3000 into 400x400 gives a ratio of 1.333 and a 400x300 result;
    ''' 3000x4000 gives 0.75 and a 300x400 result.
    ''' </summary>
    Shared Function FastResize(ByVal source As Bitmap, ByVal Size As Size) As Bitmap
        ' dppp schmeißt immer eine Exception beim GetThumbnailImage; weil er immer ein
        ' größere Bild zum Resizen zurück haben will; wir benutzen eine Dummy-Callback
        Dim dummycallback As New Image.GetThumbnailImageAbort(AddressOf ThumbnailCallback)
        Dim DummyIntPtr As IntPtr = Nothing
        Dim Koeffizient As Double
        Dim NewKoeff As Double

        ' The / operator on two Integers gives a Double in VB, so the ratio keeps its fraction.
        Koeffizient = source.Width / source.Height
        NewKoeff = source.Width / Size.Width
        If Koeffizient > NewKoeff Then
            NewKoeff = source.Height / Size.Height
        End If

        ' A ratio of exactly 1 takes the Else branch, so square sources are fitted to the height.
        If Koeffizient > 1 Then
            Return source.GetThumbnailImage(Size.Width, CInt(Size.Width / Koeffizient), dummycallback, DummyIntPtr)
        Else
            Return source.GetThumbnailImage(CInt(Size.Height * Koeffizient), Size.Height, dummycallback, DummyIntPtr)
        End If
    End Function

#Region " -+- IFD-Wrapper - "
    ''' <summary>
    ''' Counts the IFDs by following Child links from the root; it returns 0 when decode failed,
    ''' because mv_Root is then Nothing.
    ''' </summary>
    Public Function Pages() As Integer
        Dim Curr As FastIFD = mv_Root
        Dim Cnt As Integer = 0
        While Curr IsNot Nothing
            Cnt += 1
            Curr = Curr.Child
        End While
        Return Cnt
    End Function
    ''' <summary>
    ''' The index is zero-based. A negative or too-large index, or a failed decode, returns Nothing,
    ''' because the UInteger counter never matches it.
    ''' </summary>
    Function Page(ByVal index As Integer) As FastIFD
        Dim i As UInteger = 0
        Dim candidate As FastIFD = mv_Root
        While candidate IsNot Nothing
            If i = index Then
                Return candidate
            End If
            candidate = candidate.Child
            i += 1
        End While
        Return Nothing
    End Function
    ''' <summary>
    ''' Returning Nothing from a Boolean function yields False, so this probe and the ones below
    ''' answer False before decode. They test only the root IFD.
    ''' </summary>
    Function ExifExists() As Boolean Implements MetaPicture.HasExif, UNI_Tiff.ExifExists
        If Not mv_Init Then Return Nothing
        If mv_Root.TagExists(ExifTag.ExifIFDPointer) = False Then Return False
        Return True
    End Function
    Function HasICC() As Boolean Implements MetaPicture.HasICC
        If Not mv_Init Then Return Nothing
        If mv_Root.TagExists(ExifTag.ICCProfile) = False Then Return False
        Return True
    End Function
    Function IPTCExists() As Boolean Implements MetaPicture.HasIPTC, UNI_Tiff.IPTCExists
        If Not mv_Init Then Return Nothing
        If mv_Root.TagExists(ExifTag.IPTCNAA) = False Then Return False
        Return True
    End Function
    Function GPSExists() As Boolean Implements UNI_Tiff.GPSExists
        If Not mv_Init Then Return Nothing
        If mv_Root.TagExists(ExifTag.GPSInfoIFDPointer) = False Then Return False
        Return True
    End Function
    Function XMPExists() As Boolean
        If Not mv_Init Then Return Nothing
        If mv_Root.TagExists(ExifTag.XMP) = False Then Return False
        Return True
    End Function

    ''' <summary>
    ''' The getter wraps the raw bytes of the ICC tag, read as UNDEFINED, into a Binary. The setter
    ''' discards any value.
    ''' </summary>
    Property ICCData() As Binary Implements MetaPicture.ICCData
        Get
            If Not mv_Init Then Return Nothing
            If mv_Root.TagExists(ExifTag.ICCProfile) = False Then Return Nothing
            Return New Binary(mv_Root.Value(ExifTag.ICCProfile, TIFF_IFDType.UNDEFINED), ak.gw("OŌ"), ak.gw(""), BinaryCharSet.Default)
        End Get
        Set(ByVal Value As Binary)

        End Set
    End Property
    Property IPTCData() As Binary Implements MetaPicture.IPTCData
        Get
            If Not mv_Init Then Return Nothing
            If mv_Root.TagExists(ExifTag.IPTCNAA) = False Then Return Nothing
            Return New Binary(mv_Root.Value(ExifTag.IPTCNAA, TIFF_IFDType.UNDEFINED), ak.gw("OŌ"), ak.gw(""), BinaryCharSet.Default)
        End Get
        Set(ByVal Value As Binary)

        End Set
    End Property
    ''' <summary>
    ''' Falls back to 1 when there is no root, when the tag is missing, or when its value cannot be
    ''' converted to Integer.
    ''' </summary>
    Function Orientation() As Integer Implements MetaPicture.Orientation
        If Not mv_Root Is Nothing Then
            Try
                If mv_Root.TagExists(ExifTag.Orientation) = False Then Return 1
                Return CType(mv_Root.TagValue(ExifTag.Orientation), Integer)
            Catch
            End Try
        End If
        Return 1
    End Function
    ''' <summary>
    ''' Chooses the width source by mv_IDName. An exception outside the inner handlers returns 0,
    ''' and a missing root returns Nothing, which is 0 as an Integer.
    ''' </summary>
    Function Width() As Integer Implements MetaPicture.Width
        If mv_Root IsNot Nothing Then
            Try
                Select Case mv_IDName
                    Case ak.gw("@Őȳ")
                        Try
                            ' Related Image Width
                            With CType(UNI_ExifIFD(), FastIFD)
                                Dim t As FastIFD = .Value(ExifTag.InteroperabilityIFDPointer)(0)
                                If t.TagExists(ExifTag.RelatedImageWidth) Then
                                    Return t.TagValue(ExifTag.RelatedImageWidth)
                                Else
                                    t = Nothing
                                    Dim imageSize As UInt16() = .Value(ExifTag.MakerNotes, False, 0)(0).TagValue(CType(&H12, ExifTag))
                                    Return CType(imageSize(2), Integer)
                                End If
                            End With
                        Catch ex As NullReferenceException
                            Return mv_Root.TagValue(ExifTag.ImageWidth)
                        End Try

                    Case ak.gw("GŌɆ"), ak.gw("NŇɇ")
                        Try
                            Return CType(mv_Root.Value(ExifTag.SubIFDs)(0).TagValue(ExifTag.ImageWidth), Integer)
                        Catch
                            Return 0
                        End Try
                    Case ak.gw("MŇɇ"), ak.gw("MŐɖ")
                        Try
                            Return CType(mv_Root.Value(ExifTag.SubIFDs)(1).TagValue(ExifTag.ImageWidth), Integer)
                        Catch
                            Return 0
                        End Try
                    Case ak.gw("PŐȳ"), ak.gw("FŐɇ")
                        Try
                            Return CType(mv_Root.Value(ExifTag.SubIFDs)(0).TagValue(ExifTag.ImageWidth), Integer)
                        Catch
                            Return 0
                        End Try
                    Case ak.gw("BŐɖ")
                        ' geht bei dppp-Bild nicht, da habe ich SubIFD-Infos, die auch nicht korrekt sind; daher muß ein 2. Lauf her
                        Try
                            Dim subIfd As FastIFD = mv_Root.Value(ExifTag.SubIFDs)(0)
                            With subIfd
                                ' With an empty sub-IFD the Select does nothing, so execution
                                ' leaves the Try and reaches the root ImageWidth after End Select.
                                Select Case .Count
                                    Case 0
                                        ' sonst ist der ErW vorhanden
                                    Case Else  ' selbst DPPP 4.13 macht das nicht mehr; hier liegt die SubIFD-Info wahrscheinlich richtig
                                        Return CType(subIfd.TagValue(ExifTag.ImageWidth), Integer)
                                End Select
                            End With
                        Catch
                            Return 0
                        End Try
                    Case ak.gw("QŃɖ")
                        Try
                            ' Width is the right border minus the left border, so borders 4 and
                            ' 4020 give 4016. DirectCast requires both tags to be stored as
                            ' UShort; any other type goes to the handler and returns 0.
                            Return DirectCast(mv_Root.TagValue(ExifTag.SensorRightBorder), UShort) - DirectCast(mv_Root.TagValue(ExifTag.SensorLeftBorder), UShort)
                        Catch ex As Exception
                            Return 0
                        End Try
                    Case ak.gw("PŐɖ")
                        Try
                            Return CType(mv_Root.Value(ExifTag.SubIFDs)(1).TagValue(ExifTag.ImageWidth), Integer)
                        Catch
                            Return 0
                        End Try
                    Case ak.gw("Eńɇ")
                        Try
                            ' Reads three 16-bit values, high byte first, at offsets 80, 88 and 92
                            ' of the tag's bytes, and subtracts the second and third from the
                            ' first. Example: 4000, 16 and 32 give 3952. A swallowed exception
                            ' falls through to the root ImageWidth.
                            If mv_Root.TagExists(CType(&HB4C7, ExifTag)) Then
                                With CType(mv_Root.TagValue(CType(&HB4C7, ExifTag)), [Byte]())
                                    Return ((CInt(.Item(80)) << 8) Or .Item(81)) - ((CInt(.Item(88)) << 8) Or .Item(89)) - ((CInt(.Item(92)) << 8) Or .Item(93))
                                End With
                            End If
                            Return 0
                        Catch ex As Exception

                        End Try
                    ' If the second sub-IFD cannot be read, the empty handler lets execution fall
                    ' through to the root ImageWidth.
                    Case ak.gw("GŁɓ")
                        Try
                            Return CType(mv_Root.Value(ExifTag.SubIFDs)(1).TagValue(ExifTag.ImageWidth), Integer)
                        Catch ex As Exception
                        End Try
                End Select
                ' Used for identifiers matched by no case, and as the fall-through target of the
                ' cases above that do not return.
                Return CType(mv_Root.TagValue(ExifTag.ImageWidth), Integer)
            Catch
                Return 0
            End Try
        End If
        Return Nothing
    End Function
    ''' <summary>
    ''' Only the one identifier gets a value: the root ImageWidth, which must be stored as a UShort.
    ''' Every other identifier gets Nothing, which is 0.
    ''' </summary>
    Function RawWidth() As Integer  ' aus der Header-Info

        Select Case mv_IDName
            Case ak.gw("QŃɖ")
                Try
                    Return DirectCast(mv_Root.TagValue(ExifTag.ImageWidth), UShort)
                Catch ex As Exception
                    Return 0
                End Try
        End Select
        Return Nothing
    End Function
    ''' <summary>
    ''' Mirrors Width, using ImageLength, the top and bottom borders, element 3 of the maker-note
    ''' array and private-tag offsets 84, 96 and 100.
    ''' </summary>
    Function Height() As Integer Implements MetaPicture.Height
        If mv_Root IsNot Nothing Then
            Try
                Select Case mv_IDName
                    Case ak.gw("@Őȳ")
                        Try
                            ' Related Image Height
                            With CType(UNI_ExifIFD(), FastIFD)
                                Dim t As FastIFD = .Value(ExifTag.InteroperabilityIFDPointer)(0)
                                If t.TagExists(ExifTag.RelatedImageHeight) Then
                                    Return CType(t.TagValue(ExifTag.RelatedImageHeight), Integer)
                                Else
                                    t = Nothing
                                    Dim imageSize As UInt16() = .Value(ExifTag.MakerNotes, False, 0)(0).TagValue(CType(&H12, ExifTag))
                                    Return CType(imageSize(3), Integer)
                                End If
                            End With
                        Catch ex As NullReferenceException
                            Return CType(mv_Root.TagValue(ExifTag.ImageLength), Integer)
                        End Try

                    Case ak.gw("GŌɆ"), ak.gw("NŇɇ")
                        Try
                            Return CType(mv_Root.Value(ExifTag.SubIFDs)(0).TagValue(ExifTag.ImageLength), Integer)
                        Catch
                            Return 0
                        End Try
                    Case ak.gw("MŇɇ"), ak.gw("MŐɖ")
                        Try
                            Return CType(mv_Root.Value(ExifTag.SubIFDs)(1).TagValue(ExifTag.ImageLength), Integer)
                        Catch
                            Return 0
                        End Try
                    Case ak.gw("PŐȳ"), ak.gw("FŐɇ")
                        Try
                            Return CType(mv_Root.Value(ExifTag.SubIFDs)(0).TagValue(ExifTag.ImageLength), Integer)
                        Catch
                            Return 0
                        End Try
                    Case ak.gw("BŐɖ")
                        Try
                            Dim subIfd As FastIFD = mv_Root.Value(ExifTag.SubIFDs)(0)
                            With subIfd
                                Select Case .Count
                                    Case 0
                                        ' sonst ist der ErW vorhanden
                                    Case Else  ' selbst DPPP 4.13 macht das nicht mehr; hier liegt die SubIFD-Info wahrscheinlich richtig
                                        Return CType(.TagValue(ExifTag.ImageLength), Integer)
                                End Select
                            End With
                        Catch
                            Return 0
                        End Try
                    Case ak.gw("QŃɖ")
                        Try
                            Return DirectCast(mv_Root.TagValue(ExifTag.SensorBottomBorder), UShort) - DirectCast(mv_Root.TagValue(ExifTag.SensorTopBorder), UShort)
                        Catch ex As Exception
                            Return 0
                        End Try
                    Case ak.gw("PŐɖ")
                        Try
                            Return CType(mv_Root.Value(ExifTag.SubIFDs)(1).TagValue(ExifTag.ImageLength), Integer)
                        Catch
                            Return 0
                        End Try
                    Case ak.gw("Eńɇ")
                        Try
                            If mv_Root.TagExists(CType(&HB4C7, ExifTag)) Then
                                With CType(mv_Root.TagValue(CType(&HB4C7, ExifTag)), [Byte]())
                                    ' Example: 3000 at offset 84, 16 at offset 96 and 8 at offset
                                    ' 100 give 2976.
                                    Return ((CInt(.Item(84)) << 8) Or .Item(85)) - ((CInt(.Item(96)) << 8) Or .Item(97)) - ((CInt(.Item(100)) << 8) Or .Item(101))
                                End With
                            End If
                            Return 0
                        Catch ex As Exception

                        End Try
                    Case ak.gw("GŁɓ")
                        Try
                            Return CType(mv_Root.Value(ExifTag.SubIFDs)(1).TagValue(ExifTag.ImageLength), Integer)
                        Catch ex As Exception
                        End Try
                End Select
                Return CType(mv_Root.TagValue(ExifTag.ImageLength), Integer)
            Catch
                Return 0
            End Try
        End If
        Return Nothing
    End Function
    ''' <summary>
    ''' Same rule as RawWidth, but for the root ImageLength.
    ''' </summary>
    Function RawHeight() As Integer
        ' aus der Header-Info

        Select Case mv_IDName
            Case ak.gw("QŃɖ")
                Try
                    Return DirectCast(mv_Root.TagValue(ExifTag.ImageLength), UShort)
                Catch ex As Exception
                    Return 0
                End Try
        End Select
        Return Nothing
    End Function
    ''' <summary>
    ''' Returns the first IFD named by the root's Exif pointer tag, or Nothing before decode or when
    ''' the tag is absent. Width and Height rely on that Nothing to reach their
    ''' NullReferenceException fallback.
    ''' </summary>
    Function UNI_ExifIFD() As UNI_IFD Implements UNI_Tiff.ExifIFD
        If Not mv_Init Then Return Nothing
        If mv_Root.TagExists(ExifTag.ExifIFDPointer) = False Then Return Nothing
        Return mv_Root.Value(ExifTag.ExifIFDPointer)(0)
    End Function

    ''' <summary>
    ''' Same lookup as UNI_ExifIFD, but through the GPS pointer tag.
    ''' </summary>
    Function UNI_GPSIFD() As UNI_IFD Implements UNI_Tiff.GPSIFD
        If Not mv_Init Then Return Nothing
        If mv_Root.TagExists(ExifTag.GPSInfoIFDPointer) = False Then Return Nothing
        Return mv_Root.Value(ExifTag.GPSInfoIFDPointer)(0)
    End Function

    ' Wird für Rekursion benötigt (Ufff)
    Function ExifObject() As UNI_Tiff Implements UNI_Tiff.ExifObject
        Return Me
    End Function
    ''' <summary>
    ''' Returns the same IPTC bytes as the IPTCData getter.
    ''' </summary>
    Function UNI_IPTCObject() As Binary Implements UNI_Tiff.IPTCObject
        If Not mv_Init Then Return Nothing
        If mv_Root.TagExists(ExifTag.IPTCNAA) = False Then Return Nothing

        Return New Binary(mv_Root.Value(ExifTag.IPTCNAA, TIFF_IFDType.UNDEFINED), ak.gw("OŌ"), ak.gw(""), BinaryCharSet.Default)

    End Function
    ''' <summary>
    ''' Same zero-based walk as Page, typed to the interface.
    ''' </summary>
    Function UNI_Page(ByVal index As Integer) As UNI_IFD Implements UNI_Tiff.Page
        Dim i As UInteger = 0
        Dim candidate As FastIFD = mv_Root
        While candidate IsNot Nothing
            If i = index Then
                Return candidate
            End If
            candidate = candidate.Child
            i += 1
        End While
        Return Nothing
    End Function


#End Region

#Region " -+- CleanUp -+- "
    ''' <summary>
    ''' Only the first call does any work, because Disposed is set even when disposing is False.
    ''' After it, [Error] is Nothing and the queries that check mv_Init return Nothing.
    ''' </summary>
    Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
        If Disposed = False Then
            If disposing Then
                ' FREE OTHER STATE (MANAGED OBJECTS).
                If mv_bIDisPosableIOFile AndAlso mv_IOFile IsNot Nothing Then
                    mv_IOFile.Close()
                    mv_IOFile.Dispose()
                End If
                [Error] = Nothing
                If Not mv_Root Is Nothing Then
                    mv_Root.Dispose()
                End If
                mv_Root = Nothing
                mv_Init = False
            End If
        End If
        Disposed = True
    End Sub
    ''' <summary>
    ''' Frees everything at once and turns off finalization, since nothing is left to clean up.
    ''' </summary>
    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
    ''' <summary>
    ''' Builds a DPI from the root resolution tags. Rational values are cloned, and plain numbers
    ''' are wrapped in Bruch_UINT. A missing axis copies the other, and a result with no usable
    ''' value is Nothing. The setter ignores its value.
    ''' </summary>
    Public Property DPI() As DPI Implements MetaPicture.DPI
        Get
            If Not mv_Init Then Return Nothing
            Dim d As New DPI

            ' ## DPI ##
            With mv_Root
                Dim help As Object
                Dim unit As Integer
                ' nun das DPI
                help = .TagValue(ExifTag.XResolution)
                If help IsNot Nothing Then
                    Select Case True
                        Case TypeOf (help) Is Bruch
                            d.XResolution = CType(CType(help, Bruch).Clone, Bruch)
                        Case IsNumeric(help)
                            Try
                                d.XResolution = New Bruch_UINT(CUInt(help))
                            Catch
                                ' CUInt throws on a negative value, so the retry uses the absolute
                                ' value: -300 becomes 300.
                                d.XResolution = New Bruch_UINT(CUInt(Math.Abs(CInt(help))))
                            End Try
                    End Select
                End If
                help = .TagValue(ExifTag.YResolution)
                If help IsNot Nothing Then
                    Select Case True
                        Case TypeOf (help) Is Bruch
                            d.YResolution = CType(CType(help, Bruch).Clone, Bruch)
                        Case IsNumeric(help)
                            Try
                                d.YResolution = New Bruch_UINT(CUInt(help))
                            Catch
                                d.YResolution = New Bruch_UINT(CUInt(Math.Abs(CInt(help))))
                            End Try
                    End Select
                    ' Only the Y resolution is usable, so X copies it and both axes match.
                    If d.XResolution Is Nothing Then
                        d.XResolution = CType(d.YResolution.Clone, Bruch)
                    End If
                Else
                    If d.XResolution Is Nothing Then
                        Return Nothing
                    End If
                    d.YResolution = CType(d.XResolution.Clone, Bruch)
                End If
                ' Shifts unit codes 1, 2 and 3 down by one, so code 2 becomes 1 and maps to DPI,
                ' and code 3 maps to DPCM. Zero and non-numeric types end at Unit, and negative
                ' values end at Unknown.
                help = .TagValue(ExifTag.ResolutionUnit)
                If help IsNot Nothing Then
                    Try
                        Select Case True
                            Case TypeOf (help) Is Bruch
                                unit = CInt(CType(help, Bruch).ToDouble)
                            Case IsNumeric(help)
                                unit = CInt(help)
                            Case Else
                                unit = 1
                        End Select
                        If unit > 0 Then
                            unit -= 1
                        End If
                        Select Case unit
                            Case 0
                                d.Unit = DPIUnit.Unit
                            Case 1
                                d.Unit = DPIUnit.DPI
                            Case 2
                                d.Unit = DPIUnit.DPCM
                            Case Else
                                d.Unit = DPIUnit.Unknown
                        End Select
                    Catch
                        d.Unit = DPIUnit.Unknown
                    End Try
                Else
                    d.Unit = DPIUnit.Unknown
                End If

            End With
            Return d
        End Get
        Set(ByVal value As DPI)

        End Set
    End Property
#End Region

    ''' <summary>
    ''' Supplies the abort delegate that FastResize passes to GetThumbnailImage; it takes no
    ''' arguments and always returns True.
    ''' </summary>
    Private Shared Function ThumbnailCallback() As Boolean
        Return True
    End Function

End Class

''' <summary>
''' Item(i) on a byte array, as the maker-note readers above call it.
''' </summary>
Friend Module ByteArrayItem
    ''' <summary>
    ''' Plain index access used inside the With blocks of Width and Height. An index past the end
    ''' throws IndexOutOfRangeException, which those handlers catch.
    ''' </summary>
    <Runtime.CompilerServices.Extension()> _
    Friend Function Item(ByVal bytes() As Byte, ByVal index As Integer) As Byte
        Return bytes(index)
    End Function
End Module
End Namespace
