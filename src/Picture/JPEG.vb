' Holds a JPEG file as an ordered list of JPEGMarker segments, filled by parsing bytes or by
' encoding a Bitmap, edited in place and written back out by Data. Metadata lives in its own
' segments: an Exif Tiff read from APP1, a multi-picture Tiff with child JPEG pages and MPEntry
' records carried in APP2, a stereo Tiff in APP3, ICC data split over APP2 segments, an IPTC block
' inside APP13, and resolution values in APP0. Edits go through MarkerAdd and MarkerDelete, which
' set the Dirty flag; MarkerAdd also re-sorts the list by each segment's Ordnung. Data first calls
' DataLength, which rebuilds the Exif segment, adjusts APP0, merges DHT/DQT, appends EOI and
' stores each marker's TemporaryOffset, and then uses those offsets to place MPO child images.
Imports RenraRia.Picture.ColorProfile
Imports RenraRia.Picture.Encoding
Imports System.IO
Imports System.Drawing.Imaging
Imports System.Drawing

Namespace Picture

	''' <summary>
	''' Klasse zum Bearbeiten von JPEG-Dateien
	''' </summary>
	''' <remarks></remarks>
	<System.Diagnostics.DebuggerDisplay("JPEG: Markers={mv_aMarkers.Count}")> _
	Partial Public Class JPEG
		Implements MetaPicture

		''' <summary>
		''' Segments in output order. MarkerSort reorders them by Ordnung, and Data and GetStream
		''' walk the list from front to back, so the list order is the byte order of the written
		''' file. DATA entries carry raw bytes that are written without a marker header.
		''' </summary>
		Private mv_aMarkers As New List(Of JPEGMarker)
		''' <summary>
		''' Set by every add, delete, sort or metadata write. GetStream saves and restores it around
		''' its merge step so that reading pixels does not count as an edit.
		''' </summary>
		Private mv_bDirty As Boolean = False
		''' <summary>
		''' While False, Height, Width and Pages report 0. The 4:4:4 constructor sets it only once a
		''' frame marker has been found and decoded into mv_oSOF.
		''' </summary>
		Private mv_bInit As Boolean = False
		''' <summary>
		''' Exif structure. ReadExifMarker decodes it from APP1, and ExifCreate or ThumbnailCreate
		''' can create it. DataLength serializes it back into an APP1 segment on every call, so
		''' changes made to this object reach the file.
		''' </summary>
		Private mv_Tiff As Tiff = Nothing
		''' <summary>
		''' Multi-picture structure. Its first page carries the MPFEntry table and the image count.
		''' Data serializes it into _MPOMarker's data, after the four identifier bytes, only for the
		''' length of one write.
		''' </summary>
		Private _MPF As Tiff = Nothing
		''' <summary>
		''' Kept index-parallel to _MPOJPEGs: entry i describes page i, and entry 0 describes this
		''' image. PageDelete and MPOAddStereoPicture change both lists together.
		''' </summary>
		Private _MPEntries As New List(Of MPEntry)
		''' <summary>
		''' Index 0 is this instance itself (CreateMPO adds Me). Child pages start at index 1, which
		''' is why the loops over children begin at 1.
		''' </summary>
		Private _MPOJPEGs As New List(Of JPEG)
		''' <summary>
		''' APP2 segment whose data normally holds only the MPO identifier. Data grows it to carry
		''' _MPF and then shrinks it back to that identifier's length.
		''' </summary>
		Private _MPOMarker As JPEGMarker = Nothing
		''' <summary>
		''' APP3 segment holding the stereo Tiff. IsSSI tests for it, SSIStructure reads and writes
		''' it, and ClearAll3DData removes it.
		''' </summary>
		Private _StimMarker As JPEGMarker = Nothing
		''' <summary>
		''' In this class it is only checked and removed, by ClearAll3DData.
		''' </summary>
		Private _JPSMarker As JPEGMarker = Nothing
		''' <summary>
		''' Decoded frame header that Width and Height read. It is rebuilt whenever the image is
		''' re-encoded or rotated, so the dimensions follow the current pixel data.
		''' </summary>
		Private mv_oSOF As SOFx
		''' <summary>
		''' Kind of thumbnail present. ThumbnailCreate in IfNotExist mode only proceeds while this
		''' is Auto, and Rotate only rebuilds a thumbnail when the value is above Auto, so Auto
		''' serves as the no-thumbnail state.
		''' </summary>
		Private mv_tThumbnail As ThumbType
		''' <summary>
		''' Encoder quality that ThumbnailWrite uses for every thumbnail it creates, whatever
		''' Quality is set for the main image.
		''' </summary>
		Private mv_ThumbQuality As Byte = 70
		''' <summary>
		''' The constructor overwrites it with its jpegQuality argument, and the Picture setters use
		''' it when they re-encode.
		''' </summary>
		Public Property Quality As Long = 96
		''' <summary>
		''' Collects errors raised here and the errors copied over from nested Tiff and Binary
		''' objects; the nested containers are cleared after copying.
		''' </summary>
		Public [Error] As New ErrorContainer("")
		''' <summary>
		''' Only JPEGType.JPEG gets its APP0 segment managed in DataLength. ThumbnailWrite marks the
		''' images it builds as Thumbnail so they skip that step.
		''' </summary>
		Public [Type] As JPEGType = JPEGType.JPEG
		''' <summary>
		''' Cached flag rather than a scan. The ICCData getter returns Nothing while it is False
		''' even if matching APP2 segments exist. The ICCData setter sets it, and the Picture
		''' setters clear it when they strip ICC segments.
		''' </summary>
		Private _ICCExists As Boolean = False
		''' <summary>
		''' Chooses the encoder path in the Picture setter and in ThumbnailWrite. The 4:4:4
		''' constructor overwrites it with the sampling read from the frame header.
		''' </summary>
		Private _SubSampling As SubSampling = RenraRia.Picture.SubSampling.Sampling_4_2_0

		Public ReadOnly Property SubSampling As SubSampling
			Get
				Return _SubSampling
			End Get
		End Property

#Region "Konstruktoren/Destruktoren & temporäre Bilder"
		''' <summary>
		''' Klasse zum Bearbeiten von JPEG-Dateien
		''' </summary>
		''' <param name="picture">Bild, das als JPEG abgelegt wird</param>
		''' <remarks></remarks>
		Public Sub New(ByRef picture As Bitmap, Optional ByVal jpegQuality As Long = 75, _
		  Optional ByVal sampling As SubSampling = RenraRia.Picture.SubSampling.Sampling_4_2_0, Optional ByVal IsThumbnail As Boolean = False)
			' Builds the image by encoding the bitmap. The 4:2:0 path uses the GDI+ JPEG codec and
			' parses the bytes it produces. The 4:4:4 path lets JPEGEncoder write the markers
			' straight into this instance. Any other sampling throws NotSupportedException.
			Dim codec As ImageCodecInfo
			Dim buffer As Binary
			Dim index As Integer
			Dim finder As NameFinder

			' Only negative values fall back to 75. Values above 100 are passed to the encoder
			' parameter unchanged.
			If jpegQuality < 0 Then jpegQuality = 75
			_Quality = jpegQuality
			Select Case sampling
				Case RenraRia.Picture.SubSampling.Sampling_4_2_0
					'Das Bitmap wird in einen Blob umgewandelt und dann an die Variable übergeben!
					Using stream As New MemoryStream
						codec = GetEncoderInfo()
						Using parameters As New EncoderParameters(1)
							Using parameter As New EncoderParameter(Encoder.Quality, jpegQuality)
								parameters.Param(0) = parameter
								picture.Save(stream, codec, parameters)
								' The encoded stream is copied into a big-endian Binary because
								' JPEG segment lengths are stored most significant byte first.
								buffer = New Binary(stream.ToArray, cBigEndian, "", BinaryCharSet.Default, -1)
								stream.Close()
								Parse(buffer)
							End Using
						End Using
					End Using

					' The thumbnail conversion merges the tables and strips COM and every APP0 to
					' APP15 segment, including any the GDI+ encoder wrote.
					If IsThumbnail Then ConvertToThumbnail()

				Case RenraRia.Picture.SubSampling.Sampling_4_4_4
					JPEGEncoder.EncodeImage(picture, CInt(jpegQuality), Me, IsThumbnail)
					_SubSampling = RenraRia.Picture.SubSampling.Sampling_4_4_4
					' SearchTile is a substring match on the marker's Name. FindIndex therefore
					' returns the first marker whose name contains cSearchFrameMarker, or -1 when
					' the encoder produced none, in which case mv_bInit stays False.
					finder = New NameFinder(cSearchFrameMarker)
					index = mv_aMarkers.FindIndex(AddressOf finder.SearchTile)
					If index > -1 Then
						mv_oSOF = New SOFx(mv_aMarkers(index).Marker, mv_aMarkers(index).Data)
						_SubSampling = mv_oSOF.YSampling
						mv_bInit = True
					End If
					finder = Nothing

				Case Else
					' The message takes five characters after the enum name's nine-character
					' prefix and turns underscores into colons. For example, Sampling_4_2_2
					' becomes 4:2:2.
					Throw New NotSupportedException(cNoSubSampling & sampling.ToString.Substring(9, 5).Replace("_"c, ":"c) & ")")
			End Select

		End Sub

		''' <summary>
		''' Klasse zum Bearbeiten von JPEG-Dateien
		''' </summary>
		''' <remarks></remarks>
		Public Sub New(ByVal source As Binary)
			Parse(source)
		End Sub

		''' <summary>
		''' Predicate holder for List.FindIndex that matches markers by Name. SearchExact uses
		''' String.Compare, which is case-sensitive and culture-sensitive; SearchTile accepts any
		''' name that contains Name.
		''' </summary>
		Private Class NameFinder
			Public Name As String

			Public Sub New()
				Name = ""
			End Sub

			Public Sub New(ByVal searchName As String)
				Name = searchName
			End Sub

			Public Function SearchExact(jpegMarker As JPEGMarker) As Boolean
				Return (String.Compare(jpegMarker.Name, Name) = 0)
			End Function

			Public Function SearchTile(jpegMarker As JPEGMarker) As Boolean
				Return jpegMarker.Name.Contains(Name)
			End Function

		End Class

		''' <summary>
		''' Predicate holder for List searches by marker type. Search matches one type;
		''' SearchBetween matches the inclusive enum range from Marker to ToMarker. Only the
		''' two-argument constructor sets ToMarker.
		''' </summary>
		Private Class MarkerFinder
			Public Marker As JPEG_Marker
			Public ToMarker As JPEG_Marker

			Public Sub New()

			End Sub

			Public Sub New(ByVal fromMarker As JPEG_Marker)
				Marker = fromMarker
			End Sub

			Public Sub New(ByVal fromMarker As JPEG_Marker, ByVal lastMarker As JPEG_Marker)
				Marker = fromMarker
				ToMarker = lastMarker
			End Sub

			Public Function Search(jpegMarker As JPEGMarker) As Boolean
				Return jpegMarker.Marker.Equals(Marker)
			End Function

			Public Function SearchBetween(jpegMarker As JPEGMarker) As Boolean
				Select Case jpegMarker.Marker
					' Anything outside the inclusive range is rejected. If Marker is greater than
					' ToMarker, no marker matches at all.
					Case Is < Marker, Is > ToMarker
						Return False
					Case Else
						Return True
				End Select
			End Function

		End Class

#End Region

#Region "JPEG-Memberfunktionen"

		Public Function Init() As Boolean Implements MetaPicture.Init
			Return mv_bInit
		End Function

		''' <summary>
		''' An initialised image with no MPO pages counts as one page. After CreateMPO the list
		''' already holds this image at index 0, so its count is the total number of pages.
		''' </summary>
		Public Function Pages() As Integer
			Dim count As Integer

			If mv_bInit Then
				count = _MPOJPEGs.Count
				If count = 0 Then count = 1
				Return count
			End If
			Return 0
		End Function

		Public Function Page(ByVal index As Integer) As JPEG
			' Index 0 returns this instance even before initialisation; other indices must be
			' below Pages() and index into _MPOJPEGs.
			If index = 0 Then Return Me
			If index >= 0 AndAlso index < Pages() Then Return _MPOJPEGs(index)
			Return Nothing
		End Function

		''' <summary>
		''' Removes child page index (index 0, the main image, is rejected) from both parallel
		''' lists. Dependent-image links pointing at that page are reset to 0 first, and the
		''' MPFEntry tag is rebuilt from the remaining entries. Any exception makes it return False.
		''' </summary>
		Public Function PageDelete(ByVal index As Integer) As Boolean
			Dim offset As Integer
			Dim buffer As Binary

			If index < 1 OrElse index >= _MPOJPEGs.Count Then Return False

			Try
				For i As Integer = 0 To _MPEntries.Count - 1
					With _MPEntries(i)
						If .DependentImage1EntryNo = index Then .DependentImage1EntryNo = 0
						If .DependentImage2EntryNo = index Then .DependentImage2EntryNo = 0
					End With
				Next
				_MPOJPEGs.RemoveAt(index)
				_MPEntries.RemoveAt(index)
				buffer = New Binary(Nothing, _MPF.ByteOrder, "", BinaryCharSet.Default, -1)
				' Each MP entry takes 16 bytes, so three remaining entries need a 48-byte buffer.
				' Each entry then writes its record into this buffer through its Data method.
				buffer.Resize(_MPEntries.Count * 16)
				offset = 0
				For i As Integer = 0 To _MPEntries.Count - 1
					_MPEntries(i).Data(buffer, offset)
				Next
				_MPF.Page(0).Tag(ExifTag.MPFEntry).Value = buffer.toArray()
			Catch ex As Exception
				Return False
			End Try
			Return True
		End Function

		''' <summary>
		''' The first 6 bytes of the APP1 data are the identifier header, so the Tiff is parsed from
		''' offset 6. If the parsed Tiff has a second page carrying a thumbnail, the thumbnail kind
		''' is recorded as Exif.
		''' </summary>
		Private Sub ReadExifMarker(ByVal exifMarker As JPEGMarker)
			Dim buffer As Binary

			buffer = exifMarker.Data.getSubBinary(6, -1, cExifEXIF, Nothing)
			mv_Tiff = New Tiff(buffer, 42, cExifEXIF, True, Nothing, Nothing, Nothing)
			If mv_Tiff.Error.Count() > 0 Then
				[Error].Add(mv_Tiff.Error)
				mv_Tiff.Error.Clear()
			End If
			If mv_Tiff.Pages() > 1 Then
				If mv_Tiff.Page(1).ThumbNailExists() Then mv_tThumbnail = ThumbType.Exif
			End If
		End Sub

		''' <summary>
		''' The index counts occurrences of the same marker type, not positions in the list, and
		''' negative values count as 0. For example, with DHT at list positions 4, 5 and 9, index 2
		''' steps through 4, 5 and 9 and returns the segment at 9. Too few occurrences, or a start
		''' index past the end, gives Nothing.
		''' </summary>
		Default Public Property Marker(ByVal markerType As JPEG_Marker, Optional ByVal index As Integer = 0) As JPEGMarker
			Get
				Dim finder As MarkerFinder
				Dim position As Integer

				If index < 0 Then index = 0
				finder = New MarkerFinder(markerType)
				position = -1
				Try
					For i As Integer = 0 To index
						position = mv_aMarkers.FindIndex(position + 1, AddressOf finder.Search)
						If position = -1 Then Return Nothing
					Next
				Catch ex As ArgumentOutOfRangeException
					Return Nothing
				End Try
				Return mv_aMarkers(position)
			End Get
			Set(value As JPEGMarker)
				' Replaces the index-th occurrence in place, with no re-sort and without setting
				' Dirty. A missing occurrence becomes an error on the Error container instead of
				' an exception.
				Dim finder As MarkerFinder
				Dim position As Integer

				If index < 0 Then index = 0
				Try
					finder = New MarkerFinder(markerType)
					position = -1
					Try
						For i As Integer = 0 To index
							position = mv_aMarkers.FindIndex(position + 1, AddressOf finder.Search)
							If position = -1 Then Throw New ApplicationException()
						Next
					Catch ex As ArgumentOutOfRangeException
						Throw New ApplicationException()
					End Try
					mv_aMarkers(position) = value
				Catch ex As ApplicationException
					[Error].Raise(-2147221499, "", "", value.Name & "" & CStr(index))
				End Try
			End Set
		End Property

		Public Property Dirty As Boolean
			Get
				Return mv_bDirty
			End Get
			Set(value As Boolean)
				mv_bDirty = value
			End Set
		End Property

		''' <summary>
		''' Only the first APP0 is examined. Its zero-terminated identifier, upper-cased, must equal
		''' a fixed literal; otherwise the result is Nothing, even if a later APP0 would match.
		''' </summary>
		Public Function App0Read() As App0
			Dim segment As JPEGMarker

			segment = Me(JPEG_Marker.APP0, 0)
			If segment IsNot Nothing Then
				If segment.Data.getASCIIZ(0, 0).ToUpper() = "" Then
					Return New App0(segment.Data)
				End If
				Return Nothing
			End If
			Return Nothing
		End Function

		''' <summary>
		''' Handles only ExtensionCode 0; other codes fall through and return False. The first APP0
		''' is overwritten when its identifier matches; otherwise a new APP0 is added. A Nothing
		''' argument ends in the caught NullReferenceException and returns False.
		''' </summary>
		Public Function App0Write(ByRef appSegment As App0) As Boolean
			Dim segment As JPEGMarker

			Try
				If appSegment.ExtensionCode = 0 Then
					segment = Me(JPEG_Marker.APP0, 0)
					If segment IsNot Nothing AndAlso segment.Data.getASCIIZ(0, 0).ToUpper() = "" Then
						segment.Data = appSegment.Data()
						mv_bDirty = True
						Return True
					End If
					segment = New JPEGMarker(JPEG_Marker.APP0, appSegment.Data())
					If MarkerAdd(segment) Then
						' MarkerAdd has already sorted the list; this second sort leaves the order
						' unchanged.
						MarkerSort()
						mv_bDirty = True
						Return True
					End If
				End If
			Catch ex As NullReferenceException
			End Try
			Return False
		End Function

		''' <summary>
		''' Reads only the first APP13 segment. Later APP13 segments are ignored here, and
		''' App13Write merges them away.
		''' </summary>
		Public Function App13Read() As App13
			Dim segment As JPEGMarker

			segment = Me(JPEG_Marker.APP13, 0)
			If segment IsNot Nothing Then Return New App13(segment.Data)
			Return Nothing
		End Function

		''' <summary>
		''' A non-empty block goes into the first APP13, and every further APP13 is removed so the
		''' data is not split or duplicated. With no APP13 present, a new one is added. An empty
		''' block deletes all APP13 segments, and False means there was nothing to write or delete.
		''' </summary>
		Public Function App13Write(ByVal appSegment As App13) As Boolean
			Dim segments() As JPEGMarker

			segments = Markers(JPEG_Marker.APP13)
			If appSegment.Count() > 0 Then
				If segments IsNot Nothing AndAlso segments.Length <> 0 Then
					segments(0).Data = appSegment.Data()
					For i As Integer = 1 To segments.GetUpperBound(0)
						mv_aMarkers.Remove(segments(i))
					Next
					mv_bDirty = True
					Return True
				End If
				mv_bDirty = True
				Return MarkerAdd(New JPEGMarker(JPEG_Marker.APP13, appSegment.Data()))
			End If

			If segments IsNot Nothing AndAlso segments.Length > 0 Then
				mv_bDirty = True
				' DATA as the end marker together with index -1 makes MarkerDelete remove every
				' marker of the given type.
				MarkerDelete(JPEG_Marker.APP13, JPEG_Marker.DATA, -1)
				Return True
			End If
			Return False
		End Function

		Public Function ThumbnailExists() As ThumbType
			Return mv_tThumbnail
		End Function

		''' <summary>
		''' IfNotExist returns False as soon as any thumbnail kind is recorded. Auto picks an Exif
		''' thumbnail when an Exif structure exists and an APP0 thumbnail otherwise. RGB and Palette
		''' requests are written as APP0 JPEG thumbnails.
		''' </summary>
		Public Function ThumbnailCreate(ByVal thumbType As ThumbType, ByVal mode As ThumbCreate) As Boolean
			Dim ifd As IFD

			If mode = ThumbCreate.IfNotExist AndAlso mv_tThumbnail <> ThumbType.Auto Then Return False

			Select Case thumbType
				Case ThumbType.Auto
					If mv_Tiff IsNot Nothing Then Return ThumbnailWrite(GetThumbFromPicture(), ThumbType.Exif)
					Return ThumbnailWrite(GetThumbFromPicture(), ThumbType.JPEG)
				Case ThumbType.Exif
					' The Exif branch creates the Exif structure if needed, stores the thumbnail,
					' and adds resolution, resolution unit and software tags to the first IFD. It
					' returns True whatever ThumbnailWrite returned.
					If mv_Tiff Is Nothing Then mv_Tiff = New Tiff(cNewMotorolaTiff)
					mv_Tiff.ExifCreate()
					ThumbnailWrite(GetThumbFromPicture(), ThumbType.Exif)
					ifd = mv_Tiff.Page(0)
					ifd.TagAdd(ExifTag.XResolution, 300, TIFF_IFDType.Unknown)
					ifd.TagAdd(ExifTag.YResolution, 300, TIFF_IFDType.Unknown)
					' The software tag joins the application's product name and version with an
					' exclamation mark.
					ifd.TagAdd(ExifTag.Software, System.Windows.Forms.Application.ProductName & "!" & System.Windows.Forms.Application.ProductVersion, TIFF_IFDType.Unknown)
					ifd.TagAdd(ExifTag.ResolutionUnit, 2, TIFF_IFDType.Unknown)
					ifd = Nothing
					Return True
				Case ThumbType.JPEG, ThumbType.RGB, ThumbType.Palette
					Return ThumbnailWrite(GetThumbFromPicture(), ThumbType.JPEG)
				Case Else
					Return False
			End Select
		End Function

		''' <summary>
		''' Encodes the given image as a small JPEG and stores it either in the Exif structure's
		''' second page or in an APP0 extension. The thumbnail image is disposed here, so callers
		''' must not use it afterwards. DirectCast requires it to be a Bitmap.
		''' </summary>
		Private Function ThumbnailWrite(ByVal thumbnail As Image, ByVal thumbType As ThumbType) As Boolean
			Dim thumb As JPEG
			Dim segments() As JPEGMarker
			Dim found As Boolean
			Dim appSegment As App0
			Dim source As Bitmap

			If thumbnail Is Nothing Then Return False

			' The thumbnail keeps 4:2:0 only when the main image uses it; every other sampling
			' encodes the thumbnail as 4:4:4.
			Select Case _SubSampling
				Case RenraRia.Picture.SubSampling.Sampling_4_2_0
					source = DirectCast(thumbnail, Bitmap)
					thumb = New JPEG(source, mv_ThumbQuality, RenraRia.Picture.SubSampling.Sampling_4_2_0, True)
				Case Else
					source = DirectCast(thumbnail, Bitmap)
					thumb = New JPEG(source, mv_ThumbQuality, RenraRia.Picture.SubSampling.Sampling_4_4_4, True)
			End Select
			thumb.Type = JPEGType.Thumbnail
			thumb.ConvertToThumbnail()
			thumbnail.Dispose()

			Select Case thumbType
				Case ThumbType.Exif
					If mv_Tiff Is Nothing Then Return False
					' An Exif thumbnail lives on the second Tiff page, so a page is appended when
					' only one exists.
					If mv_Tiff.Pages() <= 1 Then mv_Tiff.Page(0).PageAdd("")
					mv_Tiff.Page(1).ThumbNail = thumb.Data()
					mv_bDirty = True
					Return True
				Case ThumbType.JPEG
					segments = Markers(JPEG_Marker.APP0)
					found = False
					appSegment = New App0(Nothing)
					' Extension code 16 marks the APP0 as a thumbnail extension. Every APP0 whose
					' Name matches receives the new data; if none matches, a new APP0 is added. An
					' empty array has upper bound -1, so the loop is then skipped.
					appSegment.ExtensionCode = 16
					appSegment.ThumbData = thumb.Data()
					For i As Integer = 0 To segments.GetUpperBound(0)
						If segments(i).Name = "" Then
							segments(i).Data = appSegment.Data()
							found = True
						End If
					Next
					If Not found Then MarkerAdd(New JPEGMarker(JPEG_Marker.APP0, appSegment.Data()))
					mv_bDirty = True
					Return True
				Case Else
					Return False
			End Select
		End Function

		''' <summary>
		''' Each call appends a new COM segment rather than replacing an existing one, and the
		''' result is always True.
		''' </summary>
		Public Function CommentAdd(ByVal comment As String) As Boolean
			Dim segment As JPEGMarker
			Dim buffer As New Binary(comment, cBigEndian, "", BinaryCharSet.Default, -1)

			segment = New JPEGMarker(JPEG_Marker.COM, buffer)
			MarkerAdd(segment)
			segment = Nothing
			mv_bDirty = True
			Return True
		End Function

		''' <summary>
		''' Serializes the file. DataLength computes this image's size and marker offsets, and the
		''' MP entries then receive sizes and offsets. The main image is written marker by marker,
		''' and each child page's own serialized bytes are copied to its computed position. Returns
		''' Nothing when there are no markers or when a marker is too long for its two-byte length
		''' field.
		''' </summary>
		Public Function Data() As Binary
			Dim mpfOffset As Integer
			Dim i, length, markerLength As Integer
			Dim bytes() As Byte
			Dim result As New Binary(Nothing, cBigEndian, "", BinaryCharSet.Default, -1)
			Dim source As String = ""

			length = 0
			If mv_aMarkers.Count = 0 Then
				[Error].Raise(-2147221500, "", source, 0)
				Return Nothing
			End If

			' Passing False excludes the child pages so that length ends at the main image. The
			' loop below then extends it one child at a time.
			length = DataLength(False)
			If _MPEntries.Count > 0 Then
				With _MPEntries(0)
					.ImageOffset = 0
					.ImageSize = length
				End With
				' Data writes a marker as 0xFF, its code and a two-byte length before its data,
				' and the MPF bytes start four bytes into the APP2 data. TemporaryOffset + 8 is
				' therefore where the MPF structure begins in the output, and MP offsets are
				' counted from there.
				mpfOffset = _MPOMarker.TemporaryOffset + 8
				For i = 1 To _MPEntries.Count - 1
					With _MPEntries(i)
						.ImageSize = _MPOJPEGs(i).DataLength(True)
						' Worked example: main length 5000 and an MPO marker at 20 give mpfOffset
						' 28. A 3000-byte child gets offset 4972 and length grows to 8000; a
						' 2000-byte child then gets offset 7972 and length 10000.
						.ImageOffset = length - mpfOffset
						length += .ImageSize
					End With
				Next
				' The entry table must be rewritten before _MPF is serialized below, or the file
				' would carry the previous sizes and offsets.
				WriteMPEntries()
			End If

			' DataLength counted _MPF separately while this segment held only the identifier.
			' Growing it here and shrinking it afterwards keeps the next DataLength call from
			' counting the MPF bytes twice.
			If _MPF IsNot Nothing AndAlso _MPOMarker IsNot Nothing Then
				With _MPOMarker.Data
					.Resize(_MPF.DataLength() + 4)
					.setByteArray(4, _MPF.Data().toArray(), -1)
				End With
			End If

			' The buffer is sized once for the whole file, children included. The writes below
			' advance the Binary's cursor, except for the child copies, which go to absolute
			' positions.
			result.Resize(CUInt(length))
			For i = 0 To mv_aMarkers.Count - 1
				Select Case mv_aMarkers(i).Marker
					Case JPEG_Marker.SOI, JPEG_Marker.EOI
						result.setByte(255)
						result.setByte(CByte(mv_aMarkers(i).Marker))
					Case JPEG_Marker.DATA
						bytes = mv_aMarkers(i).Data.getByteArray(-1, -1)
						result.setByteArrayByCursor(bytes, -1)
					Case Else
						result.setByte(255)
						result.setByte(CByte(mv_aMarkers(i).Marker))
						markerLength = mv_aMarkers(i).Length
						' A segment's length must fit the two-byte length field. Anything at 65536
						' or above aborts serialization with an error.
						If markerLength >= 65536 Then
							[Error].Raise(-2147221501, "", source, mv_aMarkers(i).Name & "" & markerLength.ToString())
							Return Nothing
						End If
						result.setUShort(CUShort(mv_aMarkers(i).Length))
						bytes = mv_aMarkers(i).Data.getByteArray(-1, -1)
						result.setByteArrayByCursor(bytes, -1)
				End Select
			Next
			'DataLength zählt die MPF-Struktur zur Kennung hinzu
			If _MPOMarker IsNot Nothing Then _MPOMarker.Data.Resize(cMPOID.Length)

			For i = 1 To _MPOJPEGs.Count - 1
				With _MPEntries(i)
					' ImageOffset + mpfOffset turns the MPF-relative offset back into an absolute
					' position. In the example above, the children land at 5000 and 8000.
					result.setByteArray(.ImageOffset + mpfOffset, _MPOJPEGs(i).Data().toArray(), .ImageSize)
				End With
			Next

			If result.Error.Count() > 0 Then
				[Error].Add(result.Error)
				result.Error.Clear()
			End If
			Return result
		End Function

		''' <summary>
		''' Rebuilds the MPFEntry tag from _MPEntries at 16 bytes per entry and sets
		''' MPFNumberOfImages to the entry count. This is the step that keeps the tag in line with
		''' the in-memory lists.
		''' </summary>
		Private Sub WriteMPEntries()
			Dim offset As Integer
			Dim buffer As New Binary(Nothing, _MPF.ByteOrder, "", BinaryCharSet.Default, -1)
			Dim ifd As IFD

			buffer.Resize(_MPEntries.Count * 16)
			offset = 0
			For i As Integer = 0 To _MPEntries.Count - 1
				_MPEntries(i).Data(buffer, offset)
			Next
			If _MPF IsNot Nothing Then
				ifd = _MPF.Page(0)
				ifd.TagAdd(ExifTag.MPFEntry, Nothing, TIFF_IFDType.Unknown).Value = buffer.toArray()
				_MPF.Page(0).Tag(ExifTag.MPFNumberOfImages).Value = _MPEntries.Count
				ifd = Nothing
			End If
		End Sub

		''' <summary>
		''' Computes the serialized size, and first brings the markers into their final form. It
		''' refreshes and reinserts the Exif APP1, adds or removes APP0 depending on other metadata,
		''' merges DHT/DQT, appends EOI when missing, and records each marker's start offset in
		''' TemporaryOffset. Calling it therefore changes the marker list.
		''' </summary>
		Public Function DataLength(Optional ByVal includeChildren As Boolean = True) As Integer
			Dim hasTiff As Boolean
			Dim i, length As Integer
			' APP0 is read before any change so that the branches below can tell whether an APP0
			' already existed.
			Dim appSegment As App0 = App0Read()
			Dim segments() As JPEGMarker
			Dim found As Boolean
			Dim tiffData, exifSegment As Binary
			Dim exifIfd As IFD
			Dim resolution As IFDTag

			hasTiff = False
			If mv_Tiff IsNot Nothing Then
				hasTiff = True
				If mv_Tiff.ExifExists() Then
					exifIfd = CType(mv_Tiff.Page(0).Tag(ExifTag.ExifIFDPointer).Value, IFD)
					If exifIfd IsNot Nothing Then
						' The Exif pixel dimensions are refreshed from the frame header, and the
						' stored subsampling tag is removed, before the Tiff is serialized.
						exifIfd.TagAdd(ExifTag.PixelXDimension, Width(), TIFF_IFDType.Unknown)
						exifIfd.TagAdd(ExifTag.PixelYDimension, Height(), TIFF_IFDType.Unknown)
						exifIfd.TagDelete(ExifTag.YCbCrSubSampling)
						exifIfd = Nothing
					End If
				End If
				tiffData = mv_Tiff.Data()
				exifSegment = New Binary(Nothing, mv_Tiff.ByteOrder, cExifEXIF, BinaryCharSet.Default, -1)
				' The APP1 payload is a 6-byte header that starts with cExifEXIF, followed by the
				' serialized Tiff. This mirrors ReadExifMarker, which skips 6 bytes when parsing.
				exifSegment.Resize(CUInt(tiffData.Count + 6))
				exifSegment.setString(0, cExifEXIF, -1)
				exifSegment.setByteArray(6, tiffData.getByteArray(0, -1), -1)
				tiffData = Nothing
				segments = Markers(JPEG_Marker.APP1)
				found = False
				If segments.Length > 0 Then
					For i = 0 To segments.Length - 1
						' Only the first APP1 whose lower-cased identifier matches a fixed literal
						' is replaced; if none matches, a new APP1 is added.
						If segments(i).Data.getASCIIZ(0, 0).ToLower() = "" Then
							segments(i).Data = exifSegment
							found = True
							Exit For
						End If
					Next
				End If
				If Not found Then MarkerAdd(New JPEGMarker(JPEG_Marker.APP1, exifSegment))
				exifSegment = Nothing
			End If

			If Me.Type = JPEGType.JPEG Then
				' When IPTC, XMP or a comment is present, an APP0 is kept or created and filled
				' with Exif resolution values. When Exif alone is present, every APP0 is dropped.
				' With no metadata, a default APP0 is created if missing.
				If HasIPTC() Or XMPExists() Or MarkerExists(JPEG_Marker.COM) Then
					If appSegment Is Nothing Then appSegment = New App0(Nothing)
					If hasTiff Then
						If mv_Tiff.Page(0).TagExists(ExifTag.XResolution) Then
							resolution = mv_Tiff.Page(0).Tag(ExifTag.XResolution)
							Select Case resolution.ValueType
								Case TIFF_IFDType.RATIONAL, TIFF_IFDType.SRATIONAL
									' Rational resolutions are converted through their double
									' value and integer ones through CShort. Both use the absolute
									' value, and a result of 0 is forced to 1 below.
									appSegment.XResolution = CUShort(Math.Abs(CType(resolution.Value, RenraRia.Types.Bruch).ToDouble()))
								Case TIFF_IFDType.SHORT, TIFF_IFDType.LONG, TIFF_IFDType.SSHORT, TIFF_IFDType.SLONG
									appSegment.XResolution = CUShort(Math.Abs(CShort(resolution.Value)))
							End Select
							If appSegment.XResolution = 0 Then appSegment.XResolution = 1
						End If
						If mv_Tiff.Page(0).TagExists(ExifTag.YResolution) Then
							resolution = mv_Tiff.Page(0).Tag(ExifTag.YResolution)
							Select Case resolution.ValueType
								Case TIFF_IFDType.RATIONAL, TIFF_IFDType.SRATIONAL
									appSegment.YResolution = CUShort(Math.Abs(CType(resolution.Value, RenraRia.Types.Bruch).ToDouble()))
								Case TIFF_IFDType.SHORT, TIFF_IFDType.LONG, TIFF_IFDType.SSHORT, TIFF_IFDType.SLONG
									appSegment.YResolution = CUShort(Math.Abs(CShort(resolution.Value)))
							End Select
							If appSegment.YResolution = 0 Then appSegment.YResolution = 1
						End If
					End If
					appSegment.VersionMinor = 2
					App0Write(appSegment)
				ElseIf HasExif() Then
					If appSegment IsNot Nothing Then
						MarkerDelete(JPEG_Marker.APP0, JPEG_Marker.DATA, -1)
						appSegment = Nothing
					End If
				ElseIf appSegment Is Nothing Then
					appSegment = New App0(Nothing)
					appSegment.VersionMinor = 2
					App0Write(appSegment)
				End If
			End If

			MergeDHTDQT()
			If Not MarkerExists(JPEG_Marker.EOI) Then
				MarkerAdd(New JPEGMarker(JPEG_Marker.EOI, New Binary(Nothing, Nothing, "", BinaryCharSet.Default, -1)))
			End If

			' Example: markers of size 2, 18, 1000 and 2 get TemporaryOffset 0, 2, 20 and 1020,
			' and the length becomes 1022 before MPF and child sizes are added.
			length = 0
			For i = 0 To mv_aMarkers.Count - 1
				With mv_aMarkers(i)
					.TemporaryOffset = length
					length += .Size
				End With
			Next
			If _MPF IsNot Nothing Then length = length + _MPF.DataLength()
			If includeChildren Then
				For i = 1 To _MPOJPEGs.Count - 1
					length += _MPOJPEGs(i).DataLength(True)
				Next
			End If
			Return length
		End Function

		''' <summary>
		''' Produces a stream for decoding. Passing False gives the full serialized file. Passing
		''' True gives only SOI/EOI, DATA, frame, scan, table, restart and APP2 segments, so the
		''' other APP segments and comments are left out. The ICC data in APP2 stays available to
		''' Image.FromStream.
		''' </summary>
		Private Function GetStream(Optional ByVal imageDataOnly As Boolean = True) As MemoryStream
			Dim wasDirty As Boolean
			Dim i As Integer
			Dim length As Integer = 0
			Dim stream As MemoryStream
			Dim source As String = ""
			Dim buffer As Binary
			Dim markerLength As UShort

			If Not imageDataOnly Then Return New MemoryStream(Data().getByteArray(0, -1))

			If mv_aMarkers.Count = 0 Then
				[Error].Raise(-2147221500, "", source, 0)
				Return Nothing
			End If

			' MergeDHTDQT may set Dirty through its sort. The saved value is put back so that
			' merging alone does not mark the image as edited.
			wasDirty = mv_bDirty
			MergeDHTDQT()
			mv_bDirty = wasDirty
			If Not MarkerExists(JPEG_Marker.EOI) Then
				MarkerAdd(New JPEGMarker(JPEG_Marker.EOI, New Binary(Nothing, Nothing, "", BinaryCharSet.Default, -1)))
			End If

			For i = 0 To mv_aMarkers.Count - 1
				length += mv_aMarkers(i).Length + 2
			Next
			' This sum is only the initial capacity; MemoryStream grows if the segments need more.
			length = length - 2
			stream = New MemoryStream(length)

			For i = 0 To mv_aMarkers.Count - 1
				Select Case mv_aMarkers(i).Marker
					Case JPEG_Marker.SOI, JPEG_Marker.EOI
						stream.WriteByte(255)
						stream.WriteByte(CByte(mv_aMarkers(i).Marker))
					Case JPEG_Marker.DATA
						buffer = mv_aMarkers(i).Data
						If buffer IsNot Nothing Then stream.Write(buffer.getByteArray(0, -1), 0, buffer.Count)
					' SOF0 To SOF15 covers every enum value in that range. Any marker type not
					' listed in these cases is skipped.
					Case JPEG_Marker.SOF0 To JPEG_Marker.SOF15, JPEG_Marker.SOS, JPEG_Marker.DQT, JPEG_Marker.DHT, JPEG_Marker.DRI, JPEG_Marker.APP2
						stream.WriteByte(255)
						stream.WriteByte(CByte(mv_aMarkers(i).Marker))
						markerLength = CUShort(mv_aMarkers(i).Length)
						stream.WriteByte(CByte((markerLength >> 8) And 255))
						stream.WriteByte(CByte(markerLength And 255))
						buffer = mv_aMarkers(i).Data
						If buffer IsNot Nothing Then stream.Write(buffer.getByteArray(0, -1), 0, buffer.Count)
				End Select
			Next
			Return stream
		End Function

		''' <summary>
		''' One-entry cache held in Static locals that all callers share. A repeated MIME type
		''' returns the previous result without scanning, including a cached Nothing when no encoder
		''' matched.
		''' </summary>
		Public Shared Function GetEncoderInfo(ByVal mimeType As String) As ImageCodecInfo
			Static lastMimeType As String = ""
			Static lastCodec As ImageCodecInfo = Nothing
			Dim codecs() As ImageCodecInfo

			If mimeType = lastMimeType Then Return lastCodec
			lastMimeType = mimeType
			codecs = ImageCodecInfo.GetImageEncoders()
			For i As Integer = 0 To codecs.Length - 1
				If codecs(i).MimeType = mimeType Then
					lastCodec = codecs(i)
					Return lastCodec
				End If
			Next
			lastCodec = Nothing
			Return lastCodec
		End Function

		''' <summary>
		''' Caches the first encoder whose MimeType equals a fixed literal. If none is found, the
		''' cache stays Nothing and the next call scans again.
		''' </summary>
		Public Shared Function GetEncoderInfo() As ImageCodecInfo
			Static jpegCodec As ImageCodecInfo = Nothing
			Dim codecs() As ImageCodecInfo

			If jpegCodec Is Nothing Then
				codecs = ImageCodecInfo.GetImageEncoders()
				For i As Integer = 0 To codecs.Length - 1
					If codecs(i).MimeType = "" Then
						jpegCodec = codecs(i)
						Return jpegCodec
					End If
				Next
			End If
			Return jpegCodec
		End Function

		''' <summary>
		''' Abort delegate that GetThumbnailImage requires; it always returns True.
		''' </summary>
		Private Function ThumbnailAbort() As Boolean
			Return True
		End Function

		''' <summary>
		''' Steuert die Verarbeitungsart der Exif-Klasse innerhalb von WPRepair
		''' </summary>
		''' <remarks></remarks>
		Public Enum ThumbCreate
			''' <summary>
			''' Thumbnail wird immer erstellt. Vorhandene werden überschrieben.
			''' </summary>
			Allways

			''' <summary>
			''' Thumbnail wird erstllt, wenn keins vorhanden ist
			''' </summary>
			IfNotExist
		End Enum

		''' <summary>
		''' Dreht die Seite soweit, dass die Darstellung korrekt ist
		''' </summary>
		''' <remarks></remarks>
		Public Function ExifRotate() As Boolean
			' Applies the Exif orientation to the pixels. Value 1 needs nothing; 6 rotates by 90
			' and 8 by 270, and after a successful rotation the tag is set back to 1 so the turn
			' is not applied twice. Child pages are then handled the same way, and the result is
			' True if any page reports success.
			Dim tag As IFDTag
			Dim rotated As Boolean
			Dim result As Boolean = False

			If mv_Tiff IsNot Nothing Then
				tag = mv_Tiff.Page(0).Tag(ExifTag.Orientation)
				If tag IsNot Nothing Then
					Select Case CInt(tag.Value)
						Case 1
							result = True
						Case 2, 3, 4, 5, 7 'Bisher nicht unterstützt
						Case 6
							rotated = Rotate(RotateDegrees.Rotate_90)
							If rotated Then
								tag.Value = 1
								result = True
							End If
						Case 8
							rotated = Rotate(RotateDegrees.Rotate_270)
							If rotated Then
								tag.Value = 1
								result = True
							End If
					End Select
				End If
			End If

			' Loops from 1 because index 0 is this instance, which was handled above.
			If _MPOJPEGs.Count > 1 Then
				For I As Integer = 1 To _MPOJPEGs.Count - 1
					result = result Or _MPOJPEGs(I).ExifRotate
				Next
			End If

			Return result

		End Function

		''' <summary>
		''' Delegates to the page returned by Page, so index 0 rotates this image. An index without
		''' a page returns False.
		''' </summary>
		Public Function Rotate(ByVal Page As Integer, ByVal Degrees As RotateDegrees) As Boolean
			Dim target As JPEG

			target = Me.Page(Page)
			If target IsNot Nothing Then Return target.Rotate(Degrees)
			Return False

		End Function

		''' <summary>
		''' Member values equal the angle in degrees, so a RotateDegrees value reads directly as its
		''' angle.
		''' </summary>
		Public Enum RotateDegrees
			''' <summary>
			''' Not used, but needed to match degrees to the enum number !!!
			''' </summary>
			Rotate_0

			Rotate_90 = 90
			Rotate_180 = 180
			Rotate_270 = 270
		End Enum

		''' <summary>
		''' Dreht das Bild im angegebenen Winkel um 90, 180 oder 270 Grad
		''' </summary>
		''' <param name="Degrees"></param>
		''' <returns></returns>
		''' <remarks></remarks>
		Public Function Rotate(ByVal Degrees As RotateDegrees) As Boolean
			' Decodes the image-only stream and re-encodes it with a GDI+ Transformation
			' parameter. The coding segments of the result then replace this image's DATA, DQT,
			' DHT, DRI, frame and scan segments. APP and COM segments stay untouched, and an
			' existing thumbnail is rebuilt and rotated as well.
			Dim source As MemoryStream
			Dim bitmap As Bitmap
			Dim codec As System.Drawing.Imaging.ImageCodecInfo
			Dim encoderType As System.Drawing.Imaging.Encoder
			Dim parameter As System.Drawing.Imaging.EncoderParameter, parameters As System.Drawing.Imaging.EncoderParameters
			Dim thumbnail As Image
			Dim ratio As Double, thumbWidth, thumbHeight As Integer
			Dim rotated As JPEG, segment As JPEGMarker
			Dim flip As Drawing.RotateFlipType
			Dim segments() As JPEGMarker
			Dim target As MemoryStream

			If Degrees = RotateDegrees.Rotate_0 Then Return True

			source = Me.GetStream(True)
			bitmap = New Bitmap(source)
			codec = JPEG.GetEncoderInfo()
			encoderType = System.Drawing.Imaging.Encoder.Transformation
			parameters = New EncoderParameters(1)

			Select Case Degrees
				Case RotateDegrees.Rotate_90
					parameter = New EncoderParameter(encoderType, Fix(EncoderValue.TransformRotate90))
					flip = System.Drawing.RotateFlipType.Rotate90FlipNone
				Case RotateDegrees.Rotate_270
					parameter = New EncoderParameter(encoderType, Fix(EncoderValue.TransformRotate270))
					flip = System.Drawing.RotateFlipType.Rotate270FlipNone
				Case RotateDegrees.Rotate_180
					parameter = New EncoderParameter(encoderType, Fix(EncoderValue.TransformRotate180))
					flip = System.Drawing.RotateFlipType.Rotate180FlipNone
				Case Else
					source.Close() : source.Dispose() : source = Nothing
					bitmap.Dispose() : bitmap = Nothing
					encoderType = Nothing : codec = Nothing
					parameters.Dispose() : parameters = Nothing
					Return False
			End Select

			'Create Thumbnail
			thumbnail = Nothing
			Select Case ThumbnailExists()
				' Runs only when a thumbnail exists. The long side becomes 160, so 4000×3000 gives
				' ratio 1.333 and a 160×120 thumbnail, while 3000×4000 gives 120×160.
				Case Is > ThumbType.Auto
					If bitmap.Width > bitmap.Height Then
						ratio = (bitmap.Width / bitmap.Height)
						thumbWidth = 160
						thumbHeight = CInt(160 / ratio)
					Else
						ratio = (bitmap.Height / bitmap.Width)
						thumbHeight = 160
						thumbWidth = CInt(160 / ratio)
					End If
					thumbnail = bitmap.GetThumbnailImage(thumbWidth, thumbHeight, New Image.GetThumbnailImageAbort(AddressOf ThumbnailAbort), IntPtr.Zero)

					thumbnail.RotateFlip(flip) 'Kann nicht gleich am Anfang der Thumbnailverarbeitung erledgt werden,
					'weil sonst die benutzerdefinierten Bemaßungen verloren gehen, da wir die Breite und Höhe ja umkehren!
				Case Else
			End Select

			parameters.Param(0) = parameter 'Mit diesem Wert wird die Bilddrehung an die encoder angepasst

			'Rotate
			target = New MemoryStream()
			bitmap.Save(target, codec, parameters)
			bitmap.Dispose()
			parameters.Dispose()
			parameter.Dispose()
			' ThumbnailWrite disposes the thumbnail and stores it under the kind already recorded.
			' It stores only Exif and JPEG kinds and returns False for any other.
			If thumbnail IsNot Nothing Then ThumbnailWrite(thumbnail, ThumbnailExists())
			rotated = New JPEG(New Binary(target.ToArray, cBigEndian, "", BinaryCharSet.Default, -1))
			source.Close() : source.Dispose()
			target.Close() : target.Dispose()

			'Was wichtig ist:
			rotated.MergeDHTDQT() '<== Kein Bild kann ohne dieses MergeDHT etc. bearbeitet werden.

			' DATA passed to Markers means all markers, so this array holds every segment of the
			' rotated image, and the Select below picks the coding segments.
			segments = rotated.Markers(JPEG_Marker.DATA)

			' Existing DRI segments are removed up front because the rotated image may carry no
			' DRI to replace them.
			MarkerDelete(JPEG_Marker.DRI, JPEG_Marker.DATA, -1) 'Vorhandene DRI löschen
			For i As Integer = 0 To UBound(segments)
				Select Case segments(i).Marker
					Case JPEG_Marker.DATA
						' The first DATA segment of this image keeps its place in the list and
						' only receives the new scan bytes.
						segment = Me(JPEG_Marker.DATA, 0)
						segment.Data = segments(i).Data
					Case JPEG_Marker.DQT
						' Because rotated was merged first, it has at most one DQT and one DHT, so
						' this delete-then-add does not discard a table added earlier in the loop.
						MarkerDelete(JPEG_Marker.DQT, JPEG_Marker.DATA, -1) 'exchange
						MarkerAdd(segments(i))
					Case JPEG_Marker.DHT
						MarkerDelete(JPEG_Marker.DHT, JPEG_Marker.DATA, -1) 'exchange
						MarkerAdd(segments(i))
					Case JPEG_Marker.DRI
						MarkerAdd(segments(i))
					' Values between these ranges are not treated as frame headers. The first
					' frame header in each range is removed before the new one is added, and
					' mv_oSOF is rebuilt so Width and Height reflect the swapped dimensions.
					Case JPEG_Marker.SOF0 To JPEG_Marker.SOF3, JPEG_Marker.SOF5 To JPEG_Marker.SOF11, JPEG_Marker.SOF13 To JPEG_Marker.SOF15
						MarkerDelete(JPEG_Marker.SOF0, JPEG_Marker.SOF3, 0) 'exchange
						MarkerDelete(JPEG_Marker.SOF5, JPEG_Marker.SOF11, 0) 'exchange
						MarkerDelete(JPEG_Marker.SOF13, JPEG_Marker.SOF15, 0) 'exchange
						MarkerAdd(segments(i))
						mv_oSOF = New SOFx(segments(i).Marker, segments(i).Data)
					Case JPEG_Marker.SOS
						MarkerDelete(JPEG_Marker.SOS, JPEG_Marker.DATA, -1)
						MarkerAdd(segments(i))
				End Select
			Next

			mv_bDirty = True

			rotated = Nothing
			segment = Nothing
			source = Nothing
			target = Nothing
			encoderType = Nothing
			codec = Nothing
			parameter = Nothing
			parameters = Nothing
			Return True

		End Function

		''' <summary>
		''' Erstellt Exif Struktur innerhalb der JPEG Datei
		''' </summary>
		''' <returns></returns>
		''' <remarks></remarks>
		Public Function ExifCreate() As Boolean

			' HasExif is checked first, so an existing Exif structure is extended rather than
			' replaced.
			If Not HasExif() Then
				'Not avaiable Create Stucture
				mv_Tiff = New Tiff(cNewMotorolaTiff, 42, cExifEXIF)
			End If

			mv_Tiff.ExifCreate()
			Return True

		End Function

		''' <summary>
		''' Kopiert eine Exif Struktur in diese JPEG Datei
		''' </summary>
		''' <param name="source"></param>
		''' <returns></returns>
		''' <remarks></remarks>
		Public Function ExifImport(source As Tiff) As Boolean
			' Nothing returns False. Otherwise an Exif structure is created when missing, and the
			' import is left to the Tiff.
			If source Is Nothing Then Return False
			If Not HasExif() Then ExifCreate()
			Return mv_Tiff.ExifImport(source, 42, "", True)
		End Function

		''' <summary>
		''' Gibt Tiff Structure als THM aus
		''' </summary>
		''' <returns></returns>
		''' <remarks></remarks>
		Public Function THMExport() As Binary
			If mv_Tiff IsNot Nothing Then Return mv_Tiff.THMExport(Me)
			Return Nothing

		End Function

		''' <summary>
		''' Überprüft, ob in JPEG Datei Exif Informationen vorhanden sind
		''' </summary>
		''' <returns></returns>
		''' <remarks></remarks>
		Public Function HasExif() As Boolean Implements MetaPicture.HasExif
			' True when a parsed Exif Tiff exists or when any APP1's zero-terminated identifier
			' equals cExifEXIF, ignoring case.
			Dim segments As JPEGMarker()

			If mv_Tiff IsNot Nothing Then Return True
			segments = Markers(JPEG_Marker.APP1)
			Try
				For i As Integer = 0 To segments.GetUpperBound(0)
					If cExifEXIF.Equals(segments(i).Data.getASCIIZ(0, 0), StringComparison.OrdinalIgnoreCase) Then
						Return True
					End If
				Next
			Finally
				segments = Nothing
			End Try
			Return False
		End Function

		''' <summary>
		''' Überprüft, ob JPEG Datei ein oder mehrere ICC Eigenschaft/en hat
		''' </summary>
		''' <returns>True = vorhanden, False = nicht</returns>
		''' <remarks></remarks>
		Public Function HasICC() As Boolean Implements MetaPicture.HasICC
			Return _ICCExists
		End Function

		''' <summary>
		''' Überprüft ob JPEG im MPO format ist
		''' </summary>
		''' <returns>True, wenn es im Mpo format ist</returns>
		''' <remarks></remarks>
		Public Function IsMPO() As Boolean
			Return (_MPOMarker IsNot Nothing)
		End Function

		Public Function IsSSI() As Boolean
			Return (_StimMarker IsNot Nothing)
		End Function

		''' <summary>
		''' Überprüft, ob JPEG Datei IPTC Informationen enthält
		''' </summary>
		''' <returns>True = vorhanden</returns>
		''' <remarks></remarks>
		Public Function HasIPTC() As Boolean Implements MetaPicture.HasIPTC
			' Checks only the first APP13, through App13Read, for the cAdobeID tag.
			Dim segment As App13

			segment = App13Read()
			Try
				If segment IsNot Nothing Then Return segment.TagExists(cAdobeID)
			Finally
				segment = Nothing
			End Try
			Return False
		End Function

		''' <summary>
		''' Überprüft, ob JPEG Datei XMP Informationen enthält
		''' </summary>
		''' <returns></returns>
		''' <remarks></remarks>
		Public Function XMPExists() As Boolean
			' True when any APP1 identifier equals cNewXMPID, ignoring case.
			Dim segments As JPEGMarker()

			segments = Markers(JPEG_Marker.APP1)
			Try
				For i As Integer = 0 To segments.Length - 1
					If cNewXMPID.Equals(segments(i).Data.getASCIIZ(0, 0), StringComparison.OrdinalIgnoreCase) Then Return True
				Next
			Finally
				segments = Nothing
			End Try
			Return False
		End Function

		''' <summary>
		''' Löscht die exif Struktur aus der Datei
		''' </summary>
		''' <returns></returns>
		''' <remarks></remarks>
		Public Function ExifDelete() As Boolean
			' The loop index is also the occurrence number among APP1 segments, so deleting with
			' range APP1..APP1 and index i removes exactly the matched segment. Only the first
			' match is removed, and the parsed Exif Tiff is dropped with it.
			Dim segments As JPEGMarker()

			segments = Markers(JPEG_Marker.APP1)
			Try
				For i As Integer = 0 To segments.Length - 1
					If cExifEXIF.Equals(segments(i).Data.getASCIIZ(0, 0), StringComparison.OrdinalIgnoreCase) Then
						MarkerDelete(JPEG_Marker.APP1, JPEG_Marker.APP1, i)
						mv_Tiff = Nothing
						Return True
					End If
				Next
			Finally
				segments = Nothing
			End Try
			If mv_Tiff IsNot Nothing Then
				mv_Tiff = Nothing
				Return True
			End If
			Return False
		End Function

		''' <summary>
		''' Gibt die Tiff_Klasse nach außen, wo sie allerdings nur ROgelesen werden kann!
		''' </summary>
		''' <returns></returns>
		''' <remarks></remarks>
		Public Function ExifObject() As Tiff
			' Returns the instance held here, so edits made through it are serialized by the next
			' DataLength call.
			Return mv_Tiff
		End Function

		''' <summary>
		''' Gibt die Tiff_Klasse remark nach außen, in welcher die MPF-Struktur gespeichert ist.
		''' </summary>
		''' <returns></returns>
		''' <remarks></remarks>
		Public Function MPOStructure() As Tiff
			Return _MPF
		End Function

		''' <summary>
		''' Gibt die Main-IFD der MPF-Struktur zurück. Hier werden die Bildeigenschaften 
		''' abgelegt.
		''' </summary>
		''' <returns></returns>
		''' <remarks></remarks>
		Public Function MPOPropertyIFD() As IFD
			' Returns the last page of the MPF Tiff. For a Main structure this is the child IFD
			' added by CreateMPO; for a Property structure it is the only page.
			If _MPF IsNot Nothing Then Return Me._MPF.Page(CUInt(_MPF.Pages() - 1))
			Return Nothing
		End Function

		''' <summary>
		''' Gibt die MPEntries aus der Main-IFD nach außen. 
		''' </summary>
		''' <returns></returns>
		''' <remarks></remarks>
		Public Function MPOEntries() As List(Of MPEntry)
			Return _MPEntries
		End Function

		Public Enum MPOStructureType
			[Nothing] = 0
			Main = 1
			''' <summary>
			''' Kein eigenständiges Bild. Es gehört zu 
			''' dem Hauptbild und ist als MPF-Struktur abgelegt
			''' </summary>
			[Property] = 2
		End Enum

		''' <summary>
		''' Erstellt die MPF im File. Bisher wird die Ablage nicht als Extended unterstützt.
		''' </summary>
		''' <param name="structureType"></param>
		''' <param name="typeCode"></param>
		''' <returns></returns>
		''' <remarks></remarks>
		Public Function CreateMPO(ByVal structureType As MPOStructureType, Optional ByVal typeCode As Integer = 0) As Boolean
			' Does nothing and returns False when an MPF already exists. Main creates the entry
			' list with this image as page 0, writes the entry table and adds a child IFD typed 1.
			' Property only records typeCode. Both add the APP2 marker that Data fills with the
			' MPF.
			Dim ifd As IFD, added As Boolean
			Dim entry As MPEntry

			If _MPF IsNot Nothing Then Return False

			_MPF = New Tiff(cNewMotorolaTiff, 42, cExifMPFMakerNote)
			_MPF.IsMakerNotes = True
			ifd = _MPF.Page(0)
			ifd.TagAdd(ExifTag.MPFVersion, Tiff.IFDTagVersionValue(cMPFVersionNew), TIFF_IFDType.UNDEFINED)
			Select Case structureType
				Case MPOStructureType.Main
					' Starts at 0; WriteMPEntries then sets it to the entry count, which is 1
					' here.
					ifd.TagAdd(ExifTag.MPFNumberOfImages, 0, TIFF_IFDType.LONG)
					entry = New MPEntry
					entry.ImageDataFormat = MPFileFormat.JPEG
					_MPEntries.Clear()
					_MPEntries.Add(entry)
					WriteMPEntries()
					added = ifd.PageAdd("")
					If added Then
						With ifd.Child
							.TagAdd(ExifTag.MPFVersion, Tiff.IFDTagVersionValue(cMPFVersionNew), TIFF_IFDType.UNDEFINED)
							.TagAdd(ExifTag.MPFType, 1, TIFF_IFDType.LONG)
						End With
					End If

					_MPOJPEGs.Clear()
					_MPOJPEGs.Add(Me)
				Case MPOStructureType.Property
					ifd.TagAdd(ExifTag.MPFType, typeCode, TIFF_IFDType.LONG)
			End Select

			_MPOMarker = New JPEGMarker(JPEG_Marker.APP2, New Binary(cMPOID, cBigEndian, "", BinaryCharSet.Default, -1))
			MarkerAdd(_MPOMarker)

			Return True
		End Function

		''' <summary>
		''' Gibt den MPEntry von Index zurück
		''' </summary>
		''' <param name="index"></param>
		''' <returns></returns>
		''' <remarks></remarks>
		Public Function MPOProperty(ByVal index As Integer) As MPEntry
			' Returns Nothing when the list is empty or the index reaches past its end.
			With _MPEntries
				If .Count <> 0 AndAlso index < .Count Then Return _MPEntries(index)
			End With
			Return Nothing
		End Function

		''' <summary>
		''' Fügt dem bild ein weiteres Bild hinzu und fügt die notwendigen Einträge für die Dispariy Eigenschaften ein
		''' Enntry ( X-Y-Offset in PPM?)
		''' </summary>
		''' <param name="image"></param>
		''' <param name="offx"></param>
		''' <param name="offy"></param>
		''' <param name="offset"></param>
		''' <returns></returns>
		''' <remarks></remarks>
		Public Function MPOAddStereoPicture(ByVal image As JPEG, ByVal offx As RenraRia.Types.Bruch_INT, _
										 ByVal offy As RenraRia.Types.Bruch_INT, ByVal offset As RenraRia.Types.Bruch_UINT) As Boolean

			' Adds image as a stereo partner page. Both images must have the same width and
			' height. Disparity type codes and pan tags are written into both MPF structures, and
			' the partner's own 3D data is replaced by a Property MPF. The entry table is
			' rewritten at the end.
			Dim entry As MPEntry
			Dim ifd As IFD

			If image.Width <> Me.Width Then Return False
			If image.Height <> Me.Height Then Return False

			' Used only when the caller passes Nothing.
			If offx Is Nothing Then offx = New RenraRia.Types.Bruch_INT(0, 1)
			If offy Is Nothing Then offy = New RenraRia.Types.Bruch_INT(22, 10)

			If _MPF Is Nothing Then
				Me.CreateMPO(MPOStructureType.Main, 0)
			End If

			With MPOProperty(0)
				.MPTypeCode = MPTypeCode.MultiFrameImageDisparity
			End With
			With _MPF.Page(0)
				' Written as the count after the new page is added; WriteMPEntries later rewrites
				' it from the entry list.
				.TagAdd(ExifTag.MPFNumberOfImages, _MPOJPEGs.Count + 1, TIFF_IFDType.LONG)
			End With
			With MPOPropertyIFD()
				.TagAdd(ExifTag.MPIndividualNum, 1, TIFF_IFDType.LONG)
				.TagAdd(ExifTag.MPPanOrientation, offx, TIFF_IFDType.SRATIONAL)
				' The main IFD gets a clone while the partner below gets the original, so the two
				' tags do not share one object.
				.TagAdd(ExifTag.MPPanOverlap_H, offset.Clone, TIFF_IFDType.SRATIONAL)
			End With

			_MPOJPEGs.Add(image)
			entry = New MPEntry
			With entry
				.MPTypeCode = MPTypeCode.MultiFrameImageDisparity
				.ImageDataFormat = MPFileFormat.JPEG
			End With
			_MPEntries.Add(entry)

			'Nun noch den Eigenschaftsteil in das neue Bild übernehmen und nur 
			'den Parallax speichern

			image.ClearAll3DData()
			' The partner's MPO, SSI and JPS data is cleared first so that CreateMPO does not
			' return False for an existing MPF.
			image.CreateMPO(MPOStructureType.Property, 0)
			ifd = image.MPOPropertyIFD()

			' Set to the total entry count after the new entry was added, for example 2 for the
			' first stereo partner.
			ifd.TagAdd(ExifTag.MPFType, MPOEntries().Count, TIFF_IFDType.LONG)
			ifd.TagAdd(ExifTag.MPIndividualNum, 1, TIFF_IFDType.LONG)
			ifd.TagAdd(ExifTag.MPPanOrientation, offy, TIFF_IFDType.SRATIONAL)
			ifd.TagAdd(ExifTag.MPPanOverlap_H, offset, TIFF_IFDType.RATIONAL)
			ifd = Nothing

			Me.WriteMPEntries() 'Create the MPF tags

			Return True

		End Function


		''' <summary>
		''' Drops the MPF Tiff, its APP2 marker and both page lists. This image's own pixel segments
		''' stay in place.
		''' </summary>
		Private Sub ClearMPOData()

			_MPF = Nothing
			If _MPOMarker IsNot Nothing Then MarkerDelete(_MPOMarker)
			_MPOMarker = Nothing
			_MPEntries.Clear()
			_MPOJPEGs.Clear()

		End Sub

		''' <summary>
		''' This function removes JPS, SSI and MPO Data! It is to use while creating a single 2D new image from 
		''' a multipage mpo image or from a StereoNail JPEG 1 picture in parallel view.
		''' </summary>
		''' <remarks></remarks>
		Public Sub ClearAll3DData()
			'Remove all 3D related Data

			ClearMPOData()

			' SSI and JPS markers are removed by reference, so only the segments this instance
			' tracks are deleted.
			If _StimMarker IsNot Nothing Then
				MarkerDelete(_StimMarker) : _StimMarker = Nothing
			End If

			If _JPSMarker IsNot Nothing Then
				MarkerDelete(_JPSMarker) : _JPSMarker = Nothing
			End If


		End Sub

#Region "Stereo Image format StiMetadata"

		''' <summary>
		''' Each Get parses a new Tiff from the APP3 data after its 6-byte header. Set rewrites that
		''' segment from the given Tiff's serialized bytes, or removes it when given Nothing.
		''' </summary>
		Public Property SSIStructure() As Tiff
			Get
				Dim buffer As Binary
				Dim ssi As Tiff

				If _StimMarker Is Nothing Then Return Nothing
				buffer = _StimMarker.Data.getSubBinary(6, -1, "", Nothing)
				ssi = New Tiff(buffer, 42, cSsiEXIF, True, Nothing, Nothing, Nothing)
				ssi.IsMakerNotes = True
				Return ssi
			End Get

			Set(value As Tiff)
				Dim segment As JPEGMarker

				If value Is Nothing Then
					If _StimMarker IsNot Nothing Then
						MarkerDelete(_StimMarker)
						_StimMarker = Nothing
					End If
					Return
				End If

				If _StimMarker Is Nothing Then
					' A new APP3 starts with cSsiEXIF followed by two NUL characters, and the Tiff
					' bytes are written from offset 6, after this header.
					segment = New JPEGMarker(JPEG_Marker.APP3, New Binary(cSsiEXIF & Strings.StrDup(2, vbNullChar), Nothing, "", BinaryCharSet.Default, -1))
					MarkerAdd(segment)
					_StimMarker = segment
				End If

				With _StimMarker.Data
					.Resize(value.DataLength() + 6)
					.setString(0, cSsiEXIF & Strings.StrDup(2, vbNullChar), -1)
					.setByteArray(6, value.Data().toArray(), -1)
				End With

			End Set

		End Property

		''' <summary>
		''' In this function it is to add a raw data structure of exif data inside to save memory and time!
		''' </summary>
		''' <returns></returns>
		''' <remarks></remarks>
		Public Overloads Function CreateStimStructure() As Tiff

			' Any existing APP3 is replaced. The segment holds the bytes of the default Tiff as
			' serialized here, with version, application, parallel-view arrangement, rotation 1,
			' scale 1/1 and left representative image.
			If _StimMarker IsNot Nothing Then MarkerDelete(_StimMarker)

			_StimMarker = New JPEGMarker(JPEG_Marker.APP3, New Binary(cSsiEXIF & Strings.StrDup(2, vbNullChar), Nothing, "", BinaryCharSet.Default, -1))
			MarkerAdd(_StimMarker)

			CreateStimStructure = New Tiff(cNewMotorolaTiff, 42, cSsiEXIF)
			CreateStimStructure.IsMakerNotes = True

			With CreateStimStructure.Page(0)
				.TagAdd(StimFunctions.CreateTag(StimTag.StimVersion, Tiff.IFDTagVersionValue(cMPFVersionNew)))
				' The application data tag joins the product name and version with an exclamation
				' mark.
				.TagAdd(StimFunctions.CreateTag(StimTag.ApplicationData, My.Application.Info.ProductName & "!" & My.Application.Info.Version.ToString))
				.TagAdd(StimFunctions.CreateTag(StimTag.ImageArrangement, StimFunctions.ImageArrangement.ParallelView))
				.TagAdd(StimFunctions.CreateTag(StimTag.ImageRotation, 1))
				.TagAdd(StimFunctions.CreateTag(StimTag.ScalingFactor, New RenraRia.Types.Bruch_UINT(1, 1)))
				.TagAdd(StimFunctions.CreateTag(StimTag.RepresentativeImage, StimFunctions.ViewPointImage.LeftViewPointImage))
			End With

			_StimMarker.Data.Resize(CreateStimStructure.DataLength + 6)
			_StimMarker.Data.setByteArray(6, CreateStimStructure.Data.toArray, -1)
		End Function

		''' <summary>
		''' Helpers that build stereo tags as IFDTag objects. Tag ids are cast numerically to
		''' ExifTag, and the storage type comes from TagType.
		''' </summary>
		Public Class StimFunctions
			Public Enum ImageArrangement As Byte
				''' <summary>
				''' Alle Bilder liegen im selben Sinne (linkes und rechtes Bild)
				''' </summary>
				''' <remarks></remarks>
				ParallelView = 0
				''' <summary>
				''' Alle Bilder liegen gedreht (linkes Bild oben, rechtes Bild unten)
				''' </summary>
				''' <remarks></remarks>
				Crossview = 1
			End Enum

			Public Enum ViewPointImage As Byte
				LeftViewPointImage = 0
				RightViewPointImage = 1
			End Enum

			''' <summary>
			''' In this function a convert table to filter possible actions from two metadata standards and 
			''' to transfer one to the alternate metadata standard!
			''' </summary>
			''' <param name="Tag"></param>
			''' <returns></returns>
			''' <remarks></remarks>
			Public Shared Function TagTransLate(ByVal Tag As StimTag) As ExifTag
				' A plain numeric cast: the StimTag value is reused unchanged as the ExifTag id.
				Return CType(Tag, ExifTag)
			End Function

			''' <summary>
			''' Any tag not listed returns TIFF_IFDType.Unknown.
			''' </summary>
			Public Shared Function TagType(ByVal Tag As StimTag) As TIFF_IFDType
				Select Case Tag
					Case StimTag.StimVersion
						Return TIFF_IFDType.BYTE
					Case StimTag.ApplicationData
						Return TIFF_IFDType.UNDEFINED
					Case StimTag.ImageArrangement
						Return TIFF_IFDType.BYTE
					Case StimTag.ImageRotation
						Return TIFF_IFDType.BYTE
					Case StimTag.ScalingFactor
						Return TIFF_IFDType.RATIONAL
					Case StimTag.CropSizeX
						Return TIFF_IFDType.LONG
					Case StimTag.CropSizeY
						Return TIFF_IFDType.LONG
					Case StimTag.CropOffsetX
						Return TIFF_IFDType.UNDEFINED
					Case StimTag.CropOffsetY
						Return TIFF_IFDType.UNDEFINED
					Case StimTag.ViewType
						Return TIFF_IFDType.BYTE
					Case StimTag.RepresentativeImage
						Return TIFF_IFDType.BYTE
					Case StimTag.ConvergenceBaseImage
						Return TIFF_IFDType.BYTE
					Case StimTag.AssumedDisplaySize
						Return TIFF_IFDType.LONG
					Case StimTag.AssumedViewDistance
						Return TIFF_IFDType.LONG
					Case StimTag.RepresentativeDisparityNear
						Return TIFF_IFDType.SLONG
					Case StimTag.RepresentativeDisparityFar
						Return TIFF_IFDType.SLONG
					Case StimTag.InitialDisplayEffect
						Return TIFF_IFDType.BYTE
					Case StimTag.ConvergenceDistance
						Return TIFF_IFDType.LONG
					Case StimTag.CameraArrangementInterval
						Return TIFF_IFDType.LONG
					Case StimTag.ShootingCount
						Return TIFF_IFDType.BYTE
				End Select

				Return TIFF_IFDType.Unknown
			End Function

			''' <summary>
			''' Creates a new IFDTag using StimTag as tag id and calculates the tag type.
			''' </summary>
			''' <param name="Tag"></param>
			''' <returns></returns>
			''' <remarks></remarks>
			Public Overloads Shared Function CreateTag(ByVal Tag As StimTag) As IFDTag
				Return New IFDTag(CType(Tag, ExifTag), Nothing, Nothing, Nothing, TagType(Tag))
			End Function

			''' <summary>
			''' Creates a new IFDTag using StimTag as tag id and calculates the tag type.
			''' </summary>
			''' <param name="Tag"></param>
			''' <returns></returns>
			''' <remarks></remarks>
			Public Overloads Shared Function CreateTag(ByVal Tag As StimTag, ByVal Value As Object) As IFDTag
				Return New IFDTag(CType(Tag, ExifTag), Value, Nothing, Nothing, TagType(Tag))
			End Function

		End Class

#End Region

		''' <summary>
		''' Reassembles the ICC profile from every matching APP2 segment. Byte 12 holds the 1-based
		''' part number and byte 13 the part count, and the payload starts at byte 14. Parts are
		''' joined in part-number order, not segment order, so parts 2 then 1 still join as 1,2. A
		''' missing part returns Nothing with an error.
		''' </summary>
		Public Property ICCData As Binary Implements MetaPicture.ICCData
			Get
				Dim totalSize As Integer
				Dim segments() As JPEGMarker
				Dim partIndex, partCount As Integer
				Dim result As Binary = Nothing
				Dim parts() As Binary = Nothing
				Dim buffer As Binary
				Dim bytes() As Byte

				If Not _ICCExists Then Return Nothing

				segments = Markers(JPEG_Marker.APP2)
				Try
					For i As Integer = 0 To segments.GetUpperBound(0)
						buffer = segments(i).Data
						If "".Equals(buffer.getASCIIZ(0, 0), StringComparison.OrdinalIgnoreCase) Then
							If buffer.Count < 14 Then Continue For
							If parts Is Nothing Then
								' The part count and expected total size are taken from the first
								' matching segment only. A count of 0 skips that segment, and the
								' next matching one is tried.
								partCount = buffer.getByte(13)
								If partCount = 0 Then Continue For
								ReDim parts(partCount - 1)
								totalSize = buffer.getInteger(14)
							End If
							buffer.ByteOrder = cBigEndian
							partIndex = buffer.getByte(12)
							' Part numbers outside 1..count are skipped rather than raising an
							' error.
							If partIndex < 1 OrElse partIndex > parts.Length Then Continue For
							parts(partIndex - 1) = New Binary(buffer.getByteArray(14, -1), cBigEndian, partIndex.ToString(), BinaryCharSet.Default, -1)
						End If
						buffer = Nothing
					Next

					If parts Is Nothing Then Return Nothing

					For i As Integer = 0 To parts.GetUpperBound(0)
						If parts(i) Is Nothing Then
							[Error].Raise(-2147221484, "", "", i.ToString())
							Return Nothing
						End If
					Next

					result = New Binary(parts(0).getByteArray(-1, -1), cBigEndian, "", BinaryCharSet.Default, -1)
					parts(0) = Nothing
					For i As Integer = 1 To parts.GetUpperBound(0)
						bytes = parts(i).getByteArray(0, -1)
						result.Add(bytes)
						parts(i) = Nothing
					Next
					parts = Nothing
					' A size mismatch only raises an error; the joined profile is still returned.
					If result.Count <> totalSize Then
						[Error].Raise(-2147221483, String.Format("", result.Count, totalSize), "", totalSize)
					End If
				Finally
					segments = Nothing
				End Try
				Return result
			End Get
			Set(value As Binary)
				Dim segments() As JPEGMarker
				Dim size, offset, chunkCount As Integer
				Dim buffer As Binary
				Dim newMarker As JPEGMarker

				' Every APP2 segment whose identifier matches is removed first. Assigning Nothing
				' therefore just deletes the profile and leaves _ICCExists False.
				segments = Markers(JPEG_Marker.APP2)
				For i As Integer = 0 To segments.GetUpperBound(0)
					buffer = segments(i).Data
					If buffer.getASCIIZ(0, 0).ToUpper() = "" Then
						MarkerDelete(segments(i))
						mv_bDirty = True
					End If
					buffer = Nothing
				Next
				_ICCExists = False
				If value Is Nothing Then Return

				' Ceiling division into chunks of 65519 bytes. A 70000-byte profile gives (70000 +
				' 65518) \ 65519 = 2 chunks, of 65519 and 4481 bytes.
				chunkCount = (value.Count + 65518) \ 65519
				offset = 0
				size = 65519
				For part As Integer = 0 To chunkCount - 1
					If offset + size > value.Count Then size = value.Count - offset
					newMarker = New JPEGMarker With {.Marker = JPEG_Marker.APP2}
					' The part number (1-based) and the chunk count are appended as single
					' characters after the fixed identifier text. The payload follows at byte 14.
					buffer = New Binary("" & Chr(part + 1) & Chr(chunkCount), cBigEndian, part.ToString(), BinaryCharSet.Default, -1)
					buffer.Resize(size + 14)
					buffer.setByteArray(14, value.getByteArray(offset, size), size)
					offset += size
					newMarker.Data = buffer
					' Segments are added straight to the list, and MarkerSort runs once after the
					' loop instead of once per chunk.
					mv_aMarkers.Add(newMarker)
				Next
				_ICCExists = True
				mv_bDirty = True
				MarkerSort()
			End Set
		End Property

		''' <summary>
		''' Returns the cAdobeID tag's data from the first APP13, or Nothing when the segment or the
		''' tag is missing.
		''' </summary>
		Public Property IPTCData As Binary Implements MetaPicture.IPTCData
			Get
				Dim segment As App13

				segment = App13Read()
				Try
					If segment IsNot Nothing AndAlso segment.TagExists(cAdobeID) Then
						Return segment(cAdobeID).Data
					End If
				Finally
					segment = Nothing
				End Try
				Return Nothing
			End Get
			Set(value As Binary)
				' An empty or Nothing value deletes the tag. Otherwise the tag is replaced or
				' added in big-endian order. App13Write then stores the segment, or deletes every
				' APP13 when no tag remains. A new APP13 is only created for a non-empty value.
				Dim segment As App13

				segment = App13Read()
				If segment IsNot Nothing Then
					If segment.TagExists(cAdobeID) Then
						If value Is Nothing OrElse value.Count = 0 Then
							segment.TagDelete(cAdobeID)
						Else
							value.ByteOrder = cBigEndian
							segment(cAdobeID).Data = value
							segment.Dirty = True
						End If
					ElseIf value IsNot Nothing AndAlso value.Count > 0 Then
						segment.TagAdd(cAdobeID).Data = value
					End If
					App13Write(segment)
				ElseIf value IsNot Nothing AndAlso value.Count > 0 Then
					value.ByteOrder = cBigEndian
					segment = New App13()
					segment.TagAdd(cAdobeID).Data = value
					segment.Dirty = True
					App13Write(segment)
				End If
				segment = Nothing
			End Set
		End Property

		''' <summary>
		''' Reads the first APP1 whose lower-cased identifier matches a fixed literal. The payload
		''' starts after a 29-byte header.
		''' </summary>
		Public Property XMPData As Binary
			Get
				Dim segments() As JPEGMarker

				segments = Markers(JPEG_Marker.APP1)
				Try
					For i As Integer = 0 To segments.Length - 1
						If segments(i).Data.getASCIIZ(0, 0).ToLower() = "" Then
							Return segments(i).Data.getSubBinary(29, -1, "", "")
						End If
					Next
				Finally
					segments = Nothing
				End Try
				Return Nothing
			End Get
			Set(value As Binary)
				' Nothing removes the first matching APP1. The loop index is its occurrence among
				' APP1 segments. Otherwise the payload is written after the 29-byte header,
				' reusing the first matching segment or a new APP1.
				Dim segments() As JPEGMarker
				Dim remove As Boolean
				Dim segment As JPEGMarker = Nothing

				segments = Markers(JPEG_Marker.APP1)
				remove = False
				If value Is Nothing Then remove = True

				For i As Integer = 0 To segments.GetUpperBound(0)
					If segments(i).Data.getASCIIZ(0, 0).ToLower() = "" Then
						If remove Then
							MarkerDelete(JPEG_Marker.APP1, JPEG_Marker.APP1, i)
							Return
						End If
						segment = segments(i)
						Exit For
					End If
				Next
				segments = Nothing
				If remove Then Return

				If segment Is Nothing Then
					segment = New JPEGMarker(JPEG_Marker.APP1, New Binary("", Nothing, "", BinaryCharSet.ASCII, -1))
					MarkerAdd(segment)
				End If
				segment.Data.Resize(CUInt(value.Count + 29))
				segment.Data.setByteArray(29, value.getByteArray(-1, -1), -1)
			End Set
		End Property

		''' <summary>
		''' Appends and re-sorts the whole list on every call, so segment positions follow Ordnung
		''' rather than insertion order. Always returns True.
		''' </summary>
		Public Function MarkerAdd(ByVal jpegMarker As JPEGMarker) As Boolean
			mv_aMarkers.Add(jpegMarker)
			MarkerSort()
			mv_bDirty = True
			Return True
		End Function

		''' <summary>
		''' DATA as toMarker acts as a flag meaning a single type rather than a range. Index -1
		''' removes every match. A non-negative index removes only that occurrence (0-based), so
		''' MarkerDelete(DHT, DATA, 1) removes the second DHT. The range form with -1 returns True
		''' even when nothing matched.
		''' </summary>
		Public Function MarkerDelete(ByVal markerType As JPEG_Marker, Optional ByVal toMarker As JPEG_Marker = JPEG_Marker.DATA, Optional ByVal index As Integer = -1) As Boolean
			Dim finder As New MarkerFinder(markerType, toMarker)
			Dim position As Integer

			If index = -1 Then
				If toMarker = JPEG_Marker.DATA Then
					If mv_aMarkers.RemoveAll(AddressOf finder.Search) <> 0 Then
						mv_bDirty = True
						Return True
					End If
					Return False
				End If
				If mv_aMarkers.RemoveAll(AddressOf finder.SearchBetween) <> 0 Then
					mv_bDirty = True
					Return True
				End If
				Return True
			End If

			position = -1
			If toMarker = JPEG_Marker.DATA Then
				Try
					For i As Integer = 0 To index
						position = mv_aMarkers.FindIndex(position + 1, AddressOf finder.Search)
						If position = -1 Then Return False
					Next
					mv_aMarkers.RemoveAt(position)
					mv_bDirty = True
					Return True
				Catch ex As ArgumentOutOfRangeException
					Return False
				End Try
			Else
				Try
					For i As Integer = 0 To index
						position = mv_aMarkers.FindIndex(position + 1, AddressOf finder.SearchBetween)
						If position = -1 Then Return False
					Next
					mv_aMarkers.RemoveAt(position)
					mv_bDirty = True
					Return True
				Catch ex As ArgumentOutOfRangeException
					Return False
				End Try
			End If
		End Function

		''' <summary>
		''' Removes the first list entry equal to the given object and sets Dirty only when
		''' something was removed.
		''' </summary>
		Public Function MarkerDelete(ByVal jpegMarker As JPEGMarker) As Boolean
			If mv_aMarkers.Remove(jpegMarker) Then
				mv_bDirty = True
				Return True
			End If
			Return False
		End Function

		Public Function MarkerExists(ByVal markerType As JPEG_Marker) As Boolean
			Dim result As Boolean
			Dim finder As New MarkerFinder(markerType)

			Try
				result = mv_aMarkers.FindIndex(AddressOf finder.Search) > -1
			Finally
				finder = Nothing
			End Try
			Return result
		End Function

		''' <summary>
		''' Joins the enum names of all markers in list order.
		''' </summary>
		Public Function MarkerIDs() As String
			Dim names(mv_aMarkers.Count - 1) As String
			Dim result As String

			For i As Integer = 0 To mv_aMarkers.Count - 1
				names(i) = mv_aMarkers(i).Marker.ToString()
			Next
			Try
				result = Join(names, "")
			Finally
				names = Nothing
			End Try
			Return result
		End Function

		Public Function MarkerNames() As String
			Dim names(mv_aMarkers.Count - 1) As String
			Dim result As String

			For i As Integer = 0 To mv_aMarkers.Count - 1
				names(i) = mv_aMarkers(i).Name
			Next
			Try
				result = Join(names, "")
			Finally
				names = Nothing
			End Try
			Return result
		End Function

		''' <summary>
		''' Collects the list positions of every marker of one type; APP1 segments at positions 2
		''' and 5 give {2, 5}. The array starts at the full list size and is trimmed to the number
		''' found.
		''' </summary>
		Public Function MarkerPositions(ByVal markerType As JPEG_Marker) As Integer()
			Dim count As Integer = 0
			Dim positions(mv_aMarkers.Count - 1) As Integer
			Dim position As Integer
			Dim finder As New MarkerFinder(markerType)

			position = -1
			Do
				position = mv_aMarkers.FindIndex(position + 1, AddressOf finder.Search)
				If position > -1 Then
					positions(count) = position
					count += 1
				End If
			Loop While position <> -1
			Array.Resize(positions, count)
			Return positions
		End Function

		''' <summary>
		''' DATA acts as "all markers" here, so this method cannot return only the raw data
		''' segments.
		''' </summary>
		Public Function Markers(Optional ByVal markerType As JPEG_Marker = JPEG_Marker.DATA) As JPEGMarker()
			Dim finder As MarkerFinder

			If markerType = JPEG_Marker.DATA Then Return mv_aMarkers.ToArray()
			finder = New MarkerFinder(markerType)
			Return mv_aMarkers.FindAll(AddressOf finder.Search).ToArray()
		End Function

		''' <summary>
		''' Leaves only the image-coding segments: tables are merged, and every COM and every APP0
		''' to APP15 segment is deleted.
		''' </summary>
		Public Sub ConvertToThumbnail()
			MergeDHTDQT()
			MarkerDelete(JPEG_Marker.COM, JPEG_Marker.DATA, -1)
			MarkerDelete(JPEG_Marker.APP0, JPEG_Marker.APP15, -1)
			MarkerSort()
		End Sub

		''' <summary>
		''' Bubble sort by Ordnung that repeats passes until one pass makes no swap. Adjacent
		''' segments with Ordnung 1 or with Ordnung 2 are also swapped when their identifier texts
		''' compare equal to fixed literals. Dirty is set at the end even when nothing moved.
		''' </summary>
		Public Sub MarkerSort()
			Dim sorted As Boolean = False
			Dim count As Integer = mv_aMarkers.Count
			Dim temp As JPEGMarker

			If count <= 0 Then Return

			Do
				sorted = True
				For i As Integer = 0 To count - 2
					If mv_aMarkers(i).Ordnung > mv_aMarkers(i + 1).Ordnung Then
						temp = mv_aMarkers(i)
						mv_aMarkers(i) = mv_aMarkers(i + 1)
						mv_aMarkers(i + 1) = temp
						sorted = False
					ElseIf mv_aMarkers(i).Ordnung = 1 AndAlso mv_aMarkers(i + 1).Ordnung = 1 Then
						If (mv_aMarkers(i).Data.getASCIIZ(0, 0).ToUpper() = "") And (mv_aMarkers(i + 1).Data.getASCIIZ(0, 0).ToUpper() = "") Then
							temp = mv_aMarkers(i)
							mv_aMarkers(i) = mv_aMarkers(i + 1)
							mv_aMarkers(i + 1) = temp
							sorted = False
						End If
					ElseIf mv_aMarkers(i).Ordnung = 2 AndAlso mv_aMarkers(i + 1).Ordnung = 2 Then
						If (LCase(mv_aMarkers(i).Data.getString(0, 28)) = "") And (UCase(mv_aMarkers(i + 1).Data.getString(0, 4)) = "") Then
							temp = mv_aMarkers(i)
							mv_aMarkers(i) = mv_aMarkers(i + 1)
							mv_aMarkers(i + 1) = temp
							sorted = False
						End If
					End If
				Next
			Loop Until sorted
			mv_bDirty = True
		End Sub

		''' <summary>
		''' Folds every DHT into the first DHT, and likewise for DQT. Each later segment's data is
		''' appended to the first and then occurrence 1 is deleted, because after each deletion the
		''' next segment moves up to occurrence 1. Three DHT segments thus end as one that holds all
		''' three tables.
		''' </summary>
		Public Sub MergeDHTDQT()
			Dim segments() As JPEGMarker

			segments = Markers(JPEG_Marker.DHT)
			If segments.Length > 1 Then
				For i As Integer = 1 To segments.Length - 1
					segments(0).Data.Add(segments(i).Data)
					MarkerDelete(JPEG_Marker.DHT, JPEG_Marker.DATA, 1)
				Next
			End If

			segments = Markers(JPEG_Marker.DQT)
			If segments.Length > 1 Then
				For i As Integer = 1 To segments.Length - 1
					segments(0).Data.Add(segments(i).Data)
					MarkerDelete(JPEG_Marker.DQT, JPEG_Marker.DATA, 1)
				Next
			End If

			segments = Nothing
			If mv_bDirty Then MarkerSort()
		End Sub

		''' <summary>
		''' Decodes the current pixels. When no ICC profile is present but the Exif interoperability
		''' index equals a fixed literal, the Adobe RGB profile is first stored through ICCData,
		''' which changes the file. On success the stream stays open, because GDI+ needs the source
		''' stream for the life of the bitmap.
		''' </summary>
		Public Property Picture As Bitmap
			Get
				Dim opened As Boolean = False
				Dim stream As MemoryStream = Nothing
				Dim useIcc As Boolean
				Dim ifd As IFD
				Dim tag As IFDTag

				Try
					useIcc = HasICC()
					If Not useIcc AndAlso mv_Tiff IsNot Nothing Then
						ifd = mv_Tiff.GetIFDByDef(IFDPos.IOPIFD)
						If ifd IsNot Nothing Then
							tag = ifd.Tag(ExifTag.InterOperabilityIndex)
							If tag IsNot Nothing AndAlso CStr(tag.Value) = "" Then
								ICCData = New Binary(ICCProfile.AdobeRGB.Clone(), cBigEndian, "", BinaryCharSet.Default, -1)
								useIcc = True
							End If
						End If
					End If

					stream = GetStream(True)
					opened = True
					Return DirectCast(Image.FromStream(stream, useIcc), Bitmap)
				Catch ex As Exception
					If opened Then
						stream.Close()
						stream.Dispose()
					End If
					[Error].Raise(-2147221495, "", "", "")
					Return Nothing
				Finally
					stream = Nothing
				End Try
			End Get
			Set(value As Bitmap)
				Dim oldMarkers() As JPEGMarker
				Dim encoded As JPEG
				Dim current, incoming As App0
				Dim ifd As IFD
				Dim iccMarkers() As JPEGMarker
				Dim buffer As Binary

				' 4:2:0 and 4:2:2 are both re-encoded as 4:2:0. The marker list is replaced by the
				' new encoding, and the old APP0 resolution and units, APP1 to APP3, APP13 and COM
				' segments are carried over. 4:4:4 is encoded directly into this instance.
				Select Case _SubSampling
					Case RenraRia.Picture.SubSampling.Sampling_4_2_0, RenraRia.Picture.SubSampling.Sampling_4_2_2
						_SubSampling = RenraRia.Picture.SubSampling.Sampling_4_2_0
						encoded = New JPEG(value, _Quality, RenraRia.Picture.SubSampling.Sampling_4_2_0, False)
						oldMarkers = mv_aMarkers.ToArray()
						mv_aMarkers.Clear()
						mv_aMarkers.AddRange(encoded.Markers(JPEG_Marker.DATA))
						For i As Integer = 0 To oldMarkers.GetUpperBound(0)
							Select Case oldMarkers(i).Marker
								Case JPEG_Marker.APP0
									If oldMarkers(i).Data.getASCIIZ(0, 0) = "" Then
										incoming = New App0(oldMarkers(i).Data)
										current = App0Read()
										If current Is Nothing Then current = New App0(Nothing)
										' Only resolutions above 1 are carried over, so the
										' placeholder value 1 does not overwrite the new APP0's
										' values.
										If incoming.XResolution > 1 Then current.XResolution = incoming.XResolution
										If incoming.YResolution > 1 Then current.YResolution = incoming.YResolution
										current.Units = incoming.Units
										App0Write(current)
										incoming = Nothing
										current = Nothing
									End If
								Case JPEG_Marker.APP1, JPEG_Marker.APP2, JPEG_Marker.APP3
									MarkerAdd(oldMarkers(i))
								Case JPEG_Marker.APP13
									MarkerAdd(oldMarkers(i))
								Case JPEG_Marker.COM
									MarkerAdd(oldMarkers(i))
							End Select
							oldMarkers(i) = Nothing
						Next
						' Expects the new encoding to contain an SOF0 segment, from which Width
						' and Height are refreshed.
						mv_oSOF = New SOFx(JPEG_Marker.SOF0, Me(JPEG_Marker.SOF0, 0).Data)
						oldMarkers = Nothing
						mv_bDirty = True
					Case RenraRia.Picture.SubSampling.Sampling_4_4_4
						JPEGEncoder.EncodeImage(value, CInt(_Quality), Me, False)
						mv_oSOF = New SOFx(JPEG_Marker.SOF0, Me(JPEG_Marker.SOF0, 0).Data)
						mv_bDirty = True
					Case Else
						Throw New NotSupportedException(cNoSubSampling & _SubSampling.ToString.Substring(9, 5).Replace("_"c, ":"c) & ")")
				End Select

				' The new pixels come from a plain bitmap, so the Exif color space is set to 1,
				' the interoperability index is overwritten, and stored ICC segments are removed.
				If mv_Tiff IsNot Nothing AndAlso mv_Tiff.ExifExists() Then
					ifd = mv_Tiff.GetIFDByDef(IFDPos.ExifIFD)
					ifd.TagAdd(ExifTag.ColorSpace, 1, TIFF_IFDType.Unknown)
					ifd = mv_Tiff.GetIFDByDef(IFDPos.IOPIFD)
					If ifd IsNot Nothing Then ifd.TagAdd(ExifTag.InterOperabilityIndex, "", TIFF_IFDType.Unknown)
					If _ICCExists Then
						iccMarkers = Markers(JPEG_Marker.APP2)
						_ICCExists = False
						For i As Integer = 0 To iccMarkers.GetUpperBound(0)
							buffer = iccMarkers(i).Data
							If buffer.getASCIIZ(0, 0).ToUpper() = "" Then
								MarkerDelete(iccMarkers(i))
								mv_bDirty = True
							End If
							buffer = Nothing
						Next
					End If
				End If
			End Set
		End Property

		''' <summary>
		''' 4:2:0 is delegated to the plain Picture setter, which performs the Exif and ICC cleanup
		''' itself before returning. 4:4:4 is encoded here and then gets the same cleanup below.
		''' </summary>
		Public WriteOnly Property Picture(ByVal sampling As SubSampling) As Bitmap
			Set(value As Bitmap)
				Dim ifd As IFD
				Dim iccMarkers() As JPEGMarker
				Dim buffer As Binary

				Select Case sampling
					Case RenraRia.Picture.SubSampling.Sampling_4_2_0
						_SubSampling = RenraRia.Picture.SubSampling.Sampling_4_2_0
						Me.Picture = value
						Return
					Case RenraRia.Picture.SubSampling.Sampling_4_4_4
						_SubSampling = RenraRia.Picture.SubSampling.Sampling_4_4_4
						JPEGEncoder.EncodeImage(value, CInt(_Quality), Me, False)
						MarkerSort()
						mv_oSOF = New SOFx(JPEG_Marker.SOF0, Me(JPEG_Marker.SOF0, 0).Data)
						mv_bDirty = True
					Case Else
						Throw New NotSupportedException(cNoSubSampling & _SubSampling.ToString.Substring(9, 5).Replace("_"c, ":"c) & ")")
				End Select

				If mv_Tiff IsNot Nothing AndAlso mv_Tiff.ExifExists() Then
					ifd = mv_Tiff.GetIFDByDef(IFDPos.ExifIFD)
					ifd.TagAdd(ExifTag.ColorSpace, 1, TIFF_IFDType.Unknown)
					ifd = mv_Tiff.GetIFDByDef(IFDPos.IOPIFD)
					If ifd IsNot Nothing Then ifd.TagAdd(ExifTag.InterOperabilityIndex, "", TIFF_IFDType.Unknown)
					If _ICCExists Then
						iccMarkers = Markers(JPEG_Marker.APP2)
						_ICCExists = False
						For i As Integer = 0 To iccMarkers.GetUpperBound(0)
							buffer = iccMarkers(i).Data
							If buffer.getASCIIZ(0, 0).ToUpper() = "" Then
								MarkerDelete(iccMarkers(i))
								mv_bDirty = True
							End If
							buffer = Nothing
						Next
					End If
				End If
			End Set
		End Property

		''' <summary>
		''' Decodes the picture and scales it so that the long side is 160: 4000×3000 (ratio 1.333)
		''' gives 160×120, and 3000×4000 (ratio 0.75) gives 120×160. The decoded bitmap is disposed,
		''' and Nothing is returned when decoding fails.
		''' </summary>
		Public Function GetThumbFromPicture() As Bitmap
			Dim abort As Image.GetThumbnailImageAbort
			Dim callbackData As IntPtr
			Dim ratio As Double
			Dim source As Bitmap = Me.Picture
			Dim thumb As Bitmap

			If source Is Nothing Then Return Nothing

			ratio = source.Width / source.Height
			abort = New Image.GetThumbnailImageAbort(AddressOf ThumbnailAbort)
			callbackData = IntPtr.Zero
			If ratio > 1 Then
				thumb = DirectCast(source.GetThumbnailImage(160, CInt(160 / ratio), abort, callbackData), Bitmap)
			Else
				thumb = DirectCast(source.GetThumbnailImage(CInt(160 * ratio), 160, abort, callbackData), Bitmap)
			End If
			source.Dispose()
			Return thumb
		End Function

		Public Function Orientation() As Integer Implements MetaPicture.Orientation
			' Without Exif, orientation 1 is reported.
			If Not HasExif() Then Return 1
			Return mv_Tiff.Orientation()
		End Function

		Public Function Height() As Integer Implements MetaPicture.Height
			If Not mv_bInit Then Return 0
			Return mv_oSOF.Height
		End Function

		Public Function Width() As Integer Implements MetaPicture.Width
			If Not mv_bInit Then Return 0
			Return mv_oSOF.Width
		End Function

		''' <summary>
		''' Prefers APP0 and maps its density units. Without APP0, the Exif DPI is returned, or
		''' Nothing when neither exists.
		''' </summary>
		Public Property DPI As DPI Implements MetaPicture.DPI
			Get
				Dim result As New DPI()
				Dim segment As App0

				segment = App0Read()
				If segment IsNot Nothing Then
					Select Case segment.Units
						Case App0_DensityUnits.Neu1
							result.Unit = DPIUnit.Unit
						Case App0_DensityUnits.DPI
							result.Unit = DPIUnit.DPI
						Case App0_DensityUnits.DPCM
							result.Unit = DPIUnit.DPCM
						Case Else
							result.Unit = DPIUnit.Unknown
					End Select
					result.XResolution = New RenraRia.Types.Bruch_INT(CInt(segment.XResolution))
					result.YResolution = New RenraRia.Types.Bruch_INT(CInt(segment.YResolution))
					Return result
				End If
				If mv_Tiff IsNot Nothing Then Return mv_Tiff.DPI
				Return Nothing
			End Get
			Set(value As DPI)
				Dim segment As App0

				' The value is ignored unless it has both resolutions. Units other than DPI and
				' DPCM are stored as Neu1.
				If value Is Nothing Then Return
				If value.XResolution Is Nothing Then Return
				If value.YResolution Is Nothing Then Return

				segment = App0Read()
				If segment Is Nothing Then segment = New App0(Nothing)
				Select Case value.Unit
					Case DPIUnit.DPI
						segment.Units = App0_DensityUnits.DPI
					Case DPIUnit.DPCM
						segment.Units = App0_DensityUnits.DPCM
					Case Else
						segment.Units = App0_DensityUnits.Neu1
				End Select
				' CUShort rounds to the nearest value and half to even, so 72.5 becomes 72. The
				' value is written to APP0 and, when present, to the Exif structure as well.
				segment.XResolution = CUShort(value.XResolution.ToDouble())
				segment.YResolution = CUShort(value.YResolution.ToDouble())
				App0Write(segment)
				If mv_Tiff IsNot Nothing Then mv_Tiff.DPI = value
			End Set
		End Property

		''' <summary>
		''' Gibt ein Miniaturbild als JPEG Objekt aus der MPO Datei zurück.
		''' Fals für den Typ kein Thumbnail vorhanden ist, wird Nothing zurückgegeben!
		''' </summary>
		''' <param name="thumbnailType"></param>
		''' <returns></returns>
		''' <remarks></remarks>
		Public Function GetMPOThumbnail(ByVal thumbnailType As MPOThumbnailType) As JPEG

			' Looks for the first entry with a matching thumbnail type code and returns the page
			' at the same index, relying on _MPEntries and _MPOJPEGs being parallel. Any accepts a
			' VGA or a FullHD entry, whichever comes first.
			If _MPEntries.Count = 0 Then Return Nothing

			Select Case thumbnailType
				Case MPOThumbnailType.Any
					For i As Integer = 0 To _MPEntries.Count - 1
						Select Case _MPEntries(i).MPTypeCode
							Case MPTypeCode.LargeThumbnailVGA, MPTypeCode.LargeThumbnailFullHD
								Return _MPOJPEGs(i)
						End Select
					Next
				Case MPOThumbnailType.VGA
					For i As Integer = 0 To _MPEntries.Count - 1
						If _MPEntries(i).MPTypeCode = MPTypeCode.LargeThumbnailVGA Then Return _MPOJPEGs(i)
					Next
				Case MPOThumbnailType.FullHD
					For i As Integer = 0 To _MPEntries.Count - 1
						If _MPEntries(i).MPTypeCode = MPTypeCode.LargeThumbnailFullHD Then Return _MPOJPEGs(i)
					Next
			End Select

			Return Nothing
		End Function

		''' <summary>
		''' Any matches both large-thumbnail type codes; VGA and FullHD each match only their own
		''' code.
		''' </summary>
		Public Enum MPOThumbnailType
			Any = 0
			VGA = 1
			FullHD = 2
		End Enum

#End Region

	End Class
End Namespace
