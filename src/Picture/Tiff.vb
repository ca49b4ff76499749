Imports RenraRia.util
Imports RenraRia.Types
Imports System.IO
Imports System.Text
Imports System.Drawing
Imports System.Drawing.Imaging
Imports RenraRia.GUI
Imports RenraRia.Picture.JPEG

Namespace Picture
	<System.Diagnostics.DebuggerDisplay("Tiff({mv_IDName}): ID={mv_IDNumber}, ByteOrder={mv_ByteOrder}, Pages={Pages}")> _
	Public Class Tiff
		Implements MetaPicture, UNI_Tiff

		''' <summary>
		''' Raised when the contet of the TIFF image has been changed.
		''' </summary>
		Public Event IsChanged()

		Public [Error] As RenraRia.ErrorContainer = New ErrorContainer("Tiff")

		Public Enum Type As Integer
			Unknown = 0
			Baseline = 1
			Exif_Tiff = 2
			EP_Tiff = 3
			Raw = 4
		End Enum

#Region "DECLARATIONS"

		Private mv_ByteOrder As String = "II"

		Private mv_IFD As IFD

		Private mv_bAbsoluteAddress As Boolean = True

		Private mv_IDNumber As UInt16 = 42
		Private mv_IDName As String = "Tiff"

		''' <summary>
		''' True if the TIFF object has been Initiated
		''' </summary>
		Private mv_Init As Boolean = False

		' Flag on Tiff object to say if is it dirty?
		Private mv_Dirty As Boolean = False

		' If True then get EXIF data from Makernotes
		Private mv_ExifFillFromMakerNotes As Boolean = True
		' True if we have already tried to get exif data from MakerNotes
		Private mv_ExifFillFromMakerNotesDone As Boolean = False

		Private mv_TiffStart As UInt32 = 8
		Public IsMakerNotes As Boolean = False

#End Region

		''' <summary>
		''' TIFF Constructor
		''' </summary>
		''' <remarks>
		''' Defaults:
		'''	ByteOrder = "II" (Intel)
		''' Absolute = True
		''' </remarks>
		Public Sub New()
			mv_IFD = New IFD(Me, Me, "")
			mv_Init = True
		End Sub

		''' <summary>
		''' TIFF Constructor
		''' </summary>
		''' <remarks>
		''' Defaults:
		'''	Absolute = True
		''' </remarks>
		Public Sub New(ByVal ByteOrder As String)
			ByteOrder = ByteOrder.ToUpper

			Select Case ByteOrder
				Case "MM"
					mv_ByteOrder = "MM"
			End Select

			mv_IFD = New IFD(Me, Me, "")
			mv_Init = True
		End Sub

		Public Sub New(ByVal ByteOrder As String, ByVal IDNumber As UInt16, ByVal IDName As String)
			ByteOrder = ByteOrder.ToUpper

			mv_IDNumber = IDNumber
			mv_IDName = IDName

			Select Case ByteOrder
				Case "MM"
					mv_ByteOrder = "MM"
			End Select

			mv_IFD = New IFD(Me, Me, "")
			mv_Init = True
		End Sub

		''' <summary>
		''' Tiff object constructor.
		''' </summary>
		''' <param name="f">The binary data to construct Tiff object from</param>
		''' <param name="bAbsoluteAddress">Absolute Address determines whether when reading/writing the Tiff, the pointers to image data use absolute addresses from start of file,
		''' or relative to the start of the Tiff structure.</param>
		''' <remarks>Defaults to True if not used when called</remarks>
		Public Sub New(ByRef f As Binary, Optional ByVal IDNumber As UInt16 = 42, Optional ByRef IDName As String = "Tiff", Optional ByVal bAbsoluteAddress As Boolean = True, Optional ByRef Errhandler As ErrorContainer.ErrHandler = Nothing, Optional ByVal Tags As ExifTag() = Nothing, Optional ByVal Offsets As UInt32() = Nothing)
			If TypeOf Errhandler Is ErrorContainer.ErrHandler Then
				[Error].InstallErrhandler(Errhandler)
			End If

			mv_bAbsoluteAddress = bAbsoluteAddress
			mv_IDName = IDName
			mv_IDNumber = IDNumber

			Dim t As New TiffStruct(f, IDNumber, IDName)
			If t.Init() = False Then
				[Error].Add(t.Error)
				Exit Sub
			Else
				ByteOrder = t.ByteOrder
				mv_TiffStart = t.IFDStart
			End If

			If t.IFDStart > 0 Then
				If Tags Is Nothing Then
					mv_IFD = New IFD(Me, Me, t, mv_TiffStart, bAbsoluteAddress, "")
				Else
					mv_IFD = New IFD(Me, Me, t, mv_TiffStart, bAbsoluteAddress, "", Tags, Offsets)
				End If
			End If

			mv_Init = True
		End Sub

		''' <summary>
		''' Construct TIFF object from data structure.
		''' </summary>
		''' <param name="input">The TiffStruct object to construct Tiff from</param>
		''' <param name="At">The address into the TiffStruct that the TIFF structure begins</param>
		''' <param name="IDName"></param>
		''' <param name="bAbsoluteAddress">Absolute Address determines whether when reading/writing the Tiff, the pointers to image data use absolute addresses from start of file,
		''' or relative to the start of the Tiff structure.</param>
		''' <param name="Errhandler"></param>
		''' <remarks>Used by MakerNotes class to initialise the Tiff object</remarks>
		Friend Sub New(ByVal input As TiffStruct, ByVal At As UInt32, Optional ByRef IDName As String = "Tiff", Optional ByVal bAbsoluteAddress As Boolean = True, Optional ByRef Errhandler As ErrorContainer.ErrHandler = Nothing)
			If TypeOf Errhandler Is ErrorContainer.ErrHandler Then
				[Error].InstallErrhandler(Errhandler)
			End If

			mv_bAbsoluteAddress = bAbsoluteAddress
			mv_IDName = IDName
			IsMakerNotes = True

			mv_ByteOrder = input.ReadSTRING(At, 2)

			Select Case mv_ByteOrder
				Case "II", "MM"
				Case Else
					Exit Sub
			End Select

			Dim Save As String = input.ByteOrder
			input.ByteOrder = (mv_ByteOrder)
			Try
				mv_IDNumber = input.ReadSHORT(At + 2UI)
				mv_TiffStart = input.ReadLONG(At + 4UI)
				mv_IFD = New IFD(Me, Me, input, At + mv_TiffStart, bAbsoluteAddress, "", Nothing, Nothing, Nothing, If(bAbsoluteAddress, 0, CInt(At)))
			Finally
				input.ByteOrder = (Save)
			End Try

			mv_Init = True
		End Sub

		''' <summary>
		''' Returns the Init status Boolean
		''' </summary>
		''' <returns>True if we initiated the Tiff object correctly, False if we got an Error</returns>
		''' <remarks>The Tiff object is initialised when we parse the data stream. If the stream is unreadable or corrupt, then Init will return False.
		''' Numbered_Error_011-1 To Numbered_Error_011-999</remarks>
		Public Function Init() As Boolean Implements MetaPicture.Init
			Return mv_Init
		End Function

#Region "WALK"

		''' <summary>
		''' Returns the number of Pages (i.e. number of IFDs) in the TIFF Image
		''' </summary>
		''' <returns>The number of Pages in the TIFF Image</returns>
		Public Function Pages() As Integer
			Dim count As Integer = 0
			Dim candidate As IFD = mv_IFD

			Do
				If candidate Is Nothing Then
					Return count
				Else
					count += 1
					candidate = candidate.Child
				End If
			Loop
		End Function

		''' <summary>
		''' Returns an IFD page from the Tiff object
		''' </summary>
		''' <param name="index"></param>
		''' <returns></returns>
		''' <remarks></remarks>
		Public Function Page(ByVal index As UInt32) As IFD
			Dim count As UInt32 = 0
			Dim candidate As IFD = mv_IFD

			Do While candidate IsNot Nothing And count <> index
				candidate = candidate.Child
				count += 1UI
			Loop
			Return candidate
		End Function

		''' <summary>
		''' Returns a particular IFDPos in a Tiff Image
		''' </summary>
		''' <param name="position">The IFDPos type of IFD we are looking for</param>
		''' <returns>The IFD we are looking for, or Nothing if the IFD type does not exist</returns>
		''' <remarks>Positive values are page numbers, negative values select the Exif, Interoperability or GPS IFD</remarks>
		Public Function GetIFDByDef(ByVal position As IFDPos) As IFD
			Dim candidate As IFD = mv_IFD

			If candidate Is Nothing Then
				Return Nothing
			End If

			If CInt(position) > -1 Then
				Dim count As UInt32 = 0
				candidate = mv_IFD

				Do While candidate IsNot Nothing
					If count <> CInt(position) Then
						candidate = candidate.Child
						count += 1UI
					Else
						Return candidate
					End If
				Loop

				Return Nothing
			End If

			Select Case position
				Case IFDPos.Unknown
					Return Nothing
				Case IFDPos.ExifIFD
					Dim tmptag As IFDTag = mv_IFD.Tag(ExifTag.ExifIFDPointer)
					If tmptag Is Nothing Then
						Return Nothing
					Else
						Return TryCast(tmptag.Value, IFD)
					End If
				Case IFDPos.IOPIFD
					Dim tmptag As IFDTag = mv_IFD.Tag(ExifTag.ExifIFDPointer)
					If tmptag Is Nothing Then
						Return Nothing
					Else
						Dim exifIfd As IFD = TryCast(tmptag.Value, IFD)
						If exifIfd IsNot Nothing Then
							tmptag = exifIfd.Tag(ExifTag.InteroperabilityIFDPointer)
							If tmptag Is Nothing Then
								Return Nothing
							Else
								Return TryCast(tmptag.Value, IFD)
							End If
						Else
							Return Nothing
						End If
					End If
				Case IFDPos.GPSIFD
					Dim tmptag As IFDTag = mv_IFD.Tag(ExifTag.GPSInfoIFDPointer)
					If tmptag Is Nothing Then
						Return Nothing
					Else
						Return TryCast(tmptag.Value, IFD)
					End If
			End Select

			Return Nothing
		End Function

#Region "INTERFACE"

		''' <summary>
		''' Rerturns a pages from a TIFF Image
		''' </summary>
		''' <param name="index">The page number in the Tiff Image file (starting at page=0)</param>
		''' <returns>The IFD that is the page of the file, or nothing if the page does not exist</returns>
		Private Function InterfacePage(ByVal index As Integer) As UNI_IFD Implements UNI_Tiff.Page
			Dim count As Integer = 0
			Dim candidate As IFD = mv_IFD

			Do While candidate IsNot Nothing And count <> index
				candidate = candidate.Child
				count += 1
			Loop
			Return candidate
		End Function

#End Region
#End Region

#Region "GET/SET"

		''' <summary>
		''' Gets/Sets the ByteOrder of the TIFF Image. This describes whether the format is Big-Endian (Motorola/Sun/PowerPC) or Little-Endian (Intel)
		''' </summary>
		''' <value>Either "II" = Intel Little-Endian (default), or "MM" = Motorola Big-Endian. "?" swaps the current order. The names of the converters (IConvert, MConvert), as TiffStruct reports them, set "II" or "MM".</value>
		Public Property ByteOrder() As String Implements UNI_Tiff.ByteOrder

			Get
				Return mv_ByteOrder
			End Get

			Set(ByVal Value As String)
				Value = Value.ToUpper
				Select Case Value
					Case "II", New IConvert().ByteOrder.ToUpper
						mv_ByteOrder = "II"
					Case "MM", New MConvert().ByteOrder.ToUpper
						mv_ByteOrder = "MM"
					Case "?"
						If mv_ByteOrder = "II" Then
							mv_ByteOrder = "MM"
						Else
							mv_ByteOrder = "II"
						End If
					Case Else
					' Do nothing
				End Select

			End Set

		End Property

		''' <summary>
		''' Returns the type of TIFF image. Can be Baseline, Exif, RAW (NEF like), EP (Exif-PS)
		''' </summary>
		''' <returns>The type of Tiff image. Can be one of: Baseline (Normal), Exif, Exif-PS, RAW</returns>
		Function TiffType() As Type

			If mv_Type <> Type.Unknown Then Return mv_Type

			If mv_IDName = "Tiff" Then

				If mv_IFD.TagExists(ExifTag.ExifIFDPointer) Then
					mv_Type = Type.Exif_Tiff
					Return mv_Type
				End If

				If mv_IFD.TagExists(ExifTag.TIFF_EPStandardID) Then
					mv_Type = Type.EP_Tiff
					Return mv_Type
				End If

			Else

				mv_Type = Type.Raw
				Return mv_Type

			End If

			mv_Type = Type.Baseline
			Return mv_Type

		End Function

		Public mv_Type As Tiff.Type = Type.Unknown

		''' <summary>
		''' Returns the Data for the TIFF Object. This will include both the TIFF header structure and the image data pointed to in the StripOffsets or TileOffsets
		''' </summary>
		''' <returns>The Binary data object with the new image data</returns>
		Public Function Data() As Binary
			Dim data_at As UInt32 ' Where to place the data

			Dim result As New TiffStruct()

			' Start of first IFD
			data_at = mv_TiffStart
			If data_at > &H40 Then
				data_at = 8
			End If

			' If we are dealing with a Tiff that is a part of a JPEG MakerNotes, the data is unknown, so the Tiff page data is left and not automatically updated
			If IsMakerNotes = False Then

				' Adjust various TAGS for ALL Tiff Pages, NOT if this is part of the MakerNotes TAG in a JPEG file
				If Pages() > 0 Then
					' Setup any changes that need to be made to the whole of the TIFF image
					mv_IFD.TagAdd(ExifTag.DateTime, mv_IFD.fromDate(Now))
				End If

			End If

			result.Resize(CUInt(DataLength())) ' You are supposed get length before writing data
			' Write TIFX header
			result.WriteSTRING(0, mv_ByteOrder) ' "II" Intel or "MM" Motorola
			result.ByteOrder = (mv_ByteOrder)
			result.WriteSHORT(2, mv_IDNumber) ' 42 for Tiff, 85 for your format
			result.WriteLONG(4, data_at)

			' Write Real/Private IFD data
			mv_IFD.Write(result, data_at)

			If result.Error.Count() > 0 Then
				[Error].Add(result.Error)
				result.Error.Clear()
			End If

			Return result.Data()

		End Function

		Public Function DataLength() As Integer

			Dim locn As UInt32

			' Fill the Exif data from the MakerNotes, once
			If mv_ExifFillFromMakerNotes Then
				If mv_ExifFillFromMakerNotesDone Then
				Else
					mv_ExifFillFromMakerNotesDone = True
					Dim exif_ifd As IFD = GetIFDByDef(IFDPos.ExifIFD)
					If exif_ifd IsNot Nothing Then
						Dim tmptag As IFDTag = exif_ifd.Tag(ExifTag.MakerNotes)
						If TypeOf tmptag Is IFDTag Then
							Dim mk As MakerNotes = CType(tmptag.Value, MakerNotes)
							mk.FillExifData()
						End If

						' Store an ASCII user comment with its character code prefix
						tmptag = exif_ifd.Tag(ExifTag.UserComment)
						If tmptag IsNot Nothing Then
							If tmptag.ValueType = TIFF_IFDType.ASCIIZ Then
								Dim comment As String = CStr(tmptag.Value)
								If Left(comment, 8).TrimEnd(New Char() {Chr(0), " "c}).ToUpper = "Dŗɀ͋ш" Then
									comment = Mid(comment, 9)
								End If

								exif_ifd.TagDelete(ExifTag.UserComment)
								If String.IsNullOrEmpty(comment) = False Then
									exif_ifd.TagAdd(ExifTag.UserComment, System.Text.Encoding.Default.GetBytes("Dŗɀ͋ш" & StrDup(3, Chr(0)) & comment), TIFF_IFDType.UNDEFINED)
								End If
							End If
						End If
					End If
					exif_ifd = Nothing
				End If
			End If

			' Start of first IFD.
			locn = mv_TiffStart

			If locn > &H40 Then
				locn = 8
			End If

			Return CInt(mv_IFD.DataLength() + locn) ' Will Leave space for header first
		End Function

		''' <summary>
		''' Gets or sets the flag for whether this object has been modified with new data, or if it is unchanged.
		''' </summary>
		''' <value>Boolean. True when the data has been changed, False if it has not</value>
		Public Property Dirty() As Boolean
			Get
				Return mv_Dirty
			End Get

			Set(ByVal Value As Boolean)
				mv_Dirty = Value

				If Value Then
					'Raise event
					RaiseEvent IsChanged()
				End If
			End Set
		End Property

#End Region

		''' <summary>
		''' Tests whether the page holds a full resolution image
		''' </summary>
		''' <returns></returns>
		''' <remarks></remarks>
		Private Function IsFullResolutionPage(ByRef level As IFD) As Boolean

			If level IsNot Nothing Then
				Dim tmpTag As IFDTag

				tmpTag = level.Tag(ExifTag.NewSubfileType)
				If tmpTag IsNot Nothing Then
					' Type: UDINT 0 = Normal
					If CUInt(tmpTag.Value) = 0 Then
						Return True
					Else
						Return False
					End If
				End If
			End If

			Return False
		End Function

		''' <summary>
		''' Tests whether the page holds a Reduced Resolution Image
		''' </summary>
		''' <returns></returns>
		''' <remarks></remarks>
		Private Function IsReducedResolutionPage(ByRef level As IFD) As Boolean

			If level IsNot Nothing Then
				Dim tmpTag As IFDTag

				tmpTag = level.Tag(ExifTag.NewSubfileType)
				If tmpTag IsNot Nothing Then
					' Type: UDINT 1 = Reduced resolution image. Used to create thumbnail Images
					If CUInt(tmpTag.Value) = 1 Then
						Return True
					Else
						Return False
					End If
				End If
			End If

			Return False
		End Function

		''' <summary>
		''' Retrieves the page containing the full resolution image, starting from the primary IFD.
		''' </summary>
		''' <returns></returns>
		''' <remarks></remarks>
		Private Function FindFullResolutionPage(Optional ByVal level As IFD = Nothing) As IFD

			If level Is Nothing Then
				level = mv_IFD
			End If

			If level IsNot Nothing Then
				Dim t As IFDTag

				If IsFullResolutionPage(level) Then
					Return level
				End If

				' Traverse SubIFD if necessary
				t = level.Tag(ExifTag.SubIFDS)
				If t IsNot Nothing Then
					Select Case t.Length()
						Case 1
							If IsFullResolutionPage(CType(t.Value, IFD)) = True Then
								Return CType(t.Value, IFD)
							End If

						Case Is > 1
							For c As Integer = 0 To CInt(t.Length() - 1)
								If IsFullResolutionPage(CType(t.Value, IFD())(c)) = True Then
									Return CType(t.Value, IFD())(c)
								End If
							Next
					End Select
				End If

				If level.Child Is Nothing Then
					Return Nothing
				End If
				Return FindFullResolutionPage(level.Child)
			End If
			Return Nothing

		End Function

		''' <summary>
		''' Retrieves the page containing Reduced Resolution Thumbnail Image, starting from the primary IFD.
		''' </summary>
		''' <returns></returns>
		''' <remarks></remarks>
		Private Function FindReducedResolutionPage(Optional ByVal level As IFD = Nothing) As IFD

			If level Is Nothing Then
				level = mv_IFD
			End If

			If level IsNot Nothing Then
				Dim t As IFDTag

				If IsReducedResolutionPage(level) Then
					Return level
				End If

				' Traverse SubIFD if necessary
				t = level.Tag(ExifTag.SubIFDS)
				If t IsNot Nothing Then
					Select Case t.Length()
						Case 1
							If IsReducedResolutionPage(CType(t.Value, IFD)) = True Then
								Return CType(t.Value, IFD)
							End If

						Case Is > 1
							For c As Integer = 0 To CInt(t.Length() - 1)
								If IsReducedResolutionPage(CType(t.Value, IFD())(c)) = True Then
									Return CType(t.Value, IFD())(c)
								End If
							Next
					End Select
				End If

				If level.Child Is Nothing Then
					Return Nothing
				End If
				Return FindReducedResolutionPage(level.Child)
			End If
			Return Nothing

		End Function


		''' <summary>
		''' Returns the size (width and height in Pixels) of a JPEG object from the Binary data representing that JPEG.
		''' </summary>
		''' <param name="data">The Binary representation of the JPEG file, including header and image data.</param>
		''' <returns>Returns a Size object containing the Width and Height of the JPEG image in Pixels</returns>
		''' <remarks>This sub procedure looks for the first occurance of the Start Of Frame (SOF) header in the JPEG file and returns the width/height from that header segment.
		''' A SOF header is searched for, instead of just reading pixel values from the data at a known offset. This JPEG maybe a baseline JPEG or an EXIF-JPEG, and each has a different length
		''' prefix infront of the image data, and a SOF header is more fool-proof. The only scenario that would cause this sub to return wrong value is if further in the JPEG file more SOF segments
		''' exist (which would be incorrect and not normally present in JPEG files), and the resolution of those SOF segments was of a different and larger size.</remarks>
		Shared Function GetThumbSize(ByVal data As Binary) As Size
			If data Is Nothing OrElse data.Count < &H10 _
					OrElse data.getByte(0) <> &HFF Then
				Return Nothing
			End If

			Dim s As Integer

			Try
				With data
					.ByteOrder = "MM"

					Do
						' Look for JPEG Start of Frame header SOF, which defines the resolution of the Image
						If data.getByte(s) <> &HFF Then Exit Do

						s += 1
						Select Case .getByte(s)
							Case &HD8 ' STD marker (D8-D9,01, D0-D7)
								s += 1
								Continue Do
							Case &HD9
								Exit Do
							Case &HC0, &HC1, &HC2, &HC3, &HC5, &HC6, &HC7, &HC8, &HC9, &HCA, &HCB, &HCD, &HCE, &HCF
								Dim result As New Size
								s += 4
								result.Height = CInt(data.getUShort(s))
								s += 2
								result.Width = CInt(data.getUShort(s))

								GetThumbSize = result
								Exit Function
						End Select

						s += 1
						s += .getUShort(s)
					Loop
				End With
			Catch
			End Try

			Return Nothing
		End Function

		''' <summary>
		''' Create a Thumbnail for this Tiff image
		''' </summary>
		''' <param name="kind"></param>
		''' <param name="mode"></param>
		''' <returns></returns>
		''' <remarks>This will always create at least 1 IFD page for the thumbnail, if it is a baseline thumbnail, then it will have either 1, 2 or 3 pages.</remarks>
		Function ThumbnailCreate(ByVal kind As ThumbType, ByVal mode As JPEG.ThumbCreate) As Boolean

			' Does this Tiff/Exif correct support thumbnails
			' - only uncompressed or JPEG compressed images can support thumbnails
			Dim compressionTag As IFDTag = mv_IFD.Tag(ExifTag.Compression)
			If CUShort(compressionTag.Value) <> TIFF_Compression.None AndAlso _
				CUShort(compressionTag.Value) <> TIFF_Compression.OldJpeg Then
				Return False
			End If

			' -- Test whether we can create a thumbnail

			' 1. If the IFD passed in already contains a thumbnail, then do nothing
			Select Case mode
				Case JPEG.ThumbCreate.IfNotExist
					Dim currently As IFD = mv_IFD
					Do While currently IsNot Nothing
						If currently.ThumbNailExists = False Then

						Else
							Return False
						End If
						currently = currently.Child
					Loop
			End Select

			' 2. Decide which kind of thumbnail will be created
			Select Case kind
				Case ThumbType.Exif, ThumbType.JPEG
					GoTo make_thumb

				Case ThumbType.RGB, ThumbType.Palette
					GoTo make_tiff

				Case ThumbType.Auto
					If mv_IFD Is Nothing Then
						Return False

					ElseIf Pages() = 1 Then
						If ExifExists() = False Then
							GoTo make_tiff
						Else
							GoTo make_thumb
						End If

					ElseIf mv_IFD.Child.ThumbNailExists Then
						GoTo make_thumb
					Else
						GoTo make_tiff
					End If

				Case Else
					Return False
			End Select

			' We will create a thumb, an EXIF one
make_thumb:
			If mv_IFD.Child Is Nothing Then
				mv_IFD.PageAdd("Tiff")
			End If

			Dim thumbPage As IFD = mv_IFD.Child
			If thumbPage.ThumbNailExists Or thumbPage.Count = 0 Then

				' Create new Thumbnail
				Dim big As Drawing.Bitmap = mv_IFD.Picture(New Size(160, 160))
				Dim j As JPEG
				If big.Width > &HA0 OrElse big.Height > &HA0 Then
					' Resize image
					j = New JPEG(GetFastResizedImage(big, &HA0), 75, SubSampling.Sampling_4_4_4)
				Else
					j = New JPEG(big, 75, SubSampling.Sampling_4_4_4)
				End If

				big.Dispose()
				j.ConvertToThumbnail()

				thumbPage.ThumbNail = j.Data
				Dirty = True
				Return True
			End If

			thumbPage = Nothing
			Return False

			' We will create a thumb, an RBG/PAL one
make_tiff:
			If mv_IFD.Child Is Nothing Then
				mv_IFD.PageAdd("Tiff")
			End If

			Dim tiffpage As IFD = mv_IFD.Child
			If tiffpage.IsThumbnail() Or tiffpage.Count = 0 Then

				Dim b As Drawing.Bitmap = GetFastResizedImage(mv_IFD.Picture(New Size(160, 160)), 160)
				If b Is Nothing Then Return False
				Dim sm As New System.IO.MemoryStream()

				Dim tjEncoder As System.Drawing.Imaging.ImageCodecInfo
				tjEncoder = JPEG.GetEncoderInfo("")

				Dim myQualityParam As New System.Drawing.Imaging.EncoderParameter(Drawing.Imaging.Encoder.Compression, Fix(6))
				Dim myBitDepthParam As New System.Drawing.Imaging.EncoderParameter(Drawing.Imaging.Encoder.ColorDepth, 24L)
				Dim myEncoderParameters As New Drawing.Imaging.EncoderParameters(2)

				myEncoderParameters.Param(0) = myQualityParam
				myEncoderParameters.Param(1) = myBitDepthParam

				b.Save(sm, tjEncoder, myEncoderParameters)

				myQualityParam.Dispose()
				myBitDepthParam.Dispose()
				myEncoderParameters.Dispose()

				Dim tb As New Binary(sm.ToArray, Nothing, "")
				Dim thumbTiff As New Tiff(tb)
				sm.Close()
				sm.Dispose()
				sm = Nothing

				' Remove whichever thumbnail data that is from the current stream (old thumbnail)
				tiffpage.TagDelete(ExifTag.RowsPerStrip) ' Must be FIRST, as the Thumbnail writing SUB will replace many of these values

				Dim tiff_page As IFD = thumbTiff.Page(0)

				Dim h As Integer
				Try
					h = thumbTiff.Height()
				Catch
					h = 0
				End Try

				' Remove any old images
				tiffpage.SetStrips(tiff_page.GetStripData(), h)

				'* Tag 0x00FE NewSubFileType 1
				tiffpage.TagAdd(ExifTag.NewSubfileType, 1)

				' Add strip/Tile information
				tiffpage.TagAdd(ExifTag.Compression, tiff_page.Tag(ExifTag.Compression).Value) '259
				tiffpage.TagAdd(ExifTag.BitsPerSample, tiff_page.Tag(ExifTag.BitsPerSample).Value) '258
				tiffpage.TagAdd(ExifTag.ImageLength, tiff_page.Tag(ExifTag.ImageLength).Value) '257
				tiffpage.TagAdd(ExifTag.ImageWidth, tiff_page.Tag(ExifTag.ImageWidth).Value) '256
				tiffpage.TagAdd(ExifTag.SamplesPerPixel, tiff_page.Tag(ExifTag.SamplesPerPixel).Value) '277
				tiffpage.TagAdd(ExifTag.PhotometricInterpretation, tiff_page.Tag(ExifTag.PhotometricInterpretation).Value) '262
				tiffpage.TagAdd(ExifTag.PlanarConfiguration, tiff_page.Tag(ExifTag.PlanarConfiguration).Value) '284

				Dirty = True
				Return True
			End If

			tiffpage = Nothing
			Return False

		End Function

		Function GetFastResizedImage(ByVal source As Bitmap, ByVal SpecifiedWidth As Int32) As Bitmap

			If source Is Nothing Then Return Nothing

			If (source.Width > 160 _
					OrElse source.Height > 160) Then

				Dim aspect As Double = (CDbl(source.Width) / CDbl(source.Height))
				Dim callb As New Image.GetThumbnailImageAbort(AddressOf ThumbnailCallback)
				Dim emptyptr As IntPtr = New IntPtr()

				Dim thumb As Drawing.Bitmap
				If aspect > 1 Then ' Landscape
					thumb = CType(source.GetThumbnailImage(160, CInt(160 / aspect), callb, emptyptr), Bitmap)

				Else ' Portait and Square
					thumb = CType(source.GetThumbnailImage(CInt(160 * aspect), 160, callb, emptyptr), Bitmap)

				End If
				Return thumb
			Else

				Return CType(source.Clone(), Bitmap)

			End If
		End Function

		''' <summary>
		''' Returns the width of the image in Pixels
		''' </summary>
		''' <returns>The width of the main image, or 0 if it could not be read</returns>
		Public Function Width() As Integer Implements MetaPicture.Width
			Select Case mv_IDName
				Case "@Őȳ"
					If Not TypeOf mv_IFD Is IFD Then Return 0
					Try
						Return CInt(CType(CType(mv_IFD.Tag(ExifTag.ExifIFDPointer).Value, IFD).Tag(ExifTag.InteroperabilityIFDPointer).Value, IFD).Tag(ExifTag.RelatedImageWidth).Value)
					Catch ex As Exception
						Try
							Return CType(CType(CType(mv_IFD.Tag(ExifTag.ExifIFDPointer).Value, IFD).Tag(ExifTag.MakerNotes).Value, MakerNotes).IFD().Tag(18).Value, UShort())(2)
						Catch ex2 As Exception
							Try
								Return CInt(mv_IFD.Tag(ExifTag.ImageWidth).Value)
							Catch ex3 As Exception
								Return 0
							End Try
						End Try
					End Try

				Case "GŌɆ", "NŇɇ"
					If Not TypeOf mv_IFD Is IFD Then Return 0
					Try
						Dim subIfds As IFDTag = mv_IFD.Tag(ExifTag.SubIFDS)
						If subIfds.Length() = 1 Then
							Return CInt(CType(subIfds.Value, IFD).Tag(ExifTag.ImageWidth).Value)
						End If
						Return CInt(CType(subIfds.Value, IFD())(0).Tag(ExifTag.ImageWidth).Value)
					Catch ex As Exception
						Return 0
					End Try

				Case "MŇɇ", "MŐɖ"
					If Not TypeOf mv_IFD Is IFD Then Return 0
					Try
						Return CInt(CType(mv_IFD.Tag(ExifTag.SubIFDS).Value, IFD())(1).Tag(ExifTag.ImageWidth).Value)
					Catch
						Return 0
					End Try

				Case "FŐɇ"
					If Not TypeOf mv_IFD Is IFD Then Return 0
					Try
						Return CInt(CType(mv_IFD.Tag(ExifTag.SubIFDS).Value, IFD).Tag(ExifTag.ImageWidth).Value)
					Catch
						Return 0
					End Try

				Case "PŐȳ", "BŐɖ"
					If Not TypeOf mv_IFD Is IFD Then Return 0
					Dim subIfds As IFDTag = mv_IFD.Tag(ExifTag.SubIFDS)
					If subIfds Is Nothing Then Return 0
					Dim count As UInt32 = subIfds.Length()
					Dim primary As IFD
					If count = 1 Then
						primary = CType(subIfds.Value, IFD)
					ElseIf count > 1 Then
						primary = CType(subIfds.Value, IFD())(0)
					Else
						Return 0
					End If
					Try
						If primary.Count <> 0 Then
							Return CInt(primary.Tag(ExifTag.ImageWidth).Value)
						End If
					Catch
						Return 0
					End Try

				Case "Hņɂ"
					If Not TypeOf mv_IFD Is IFD Then Return 0
					Dim subIfds As IFDTag = mv_IFD.Tag(ExifTag.SubIFDS)
					If subIfds Is Nothing Then Return 0
					Dim count As UInt32 = subIfds.Length()
					Dim primary As IFD
					If count = 1 Then
						primary = CType(subIfds.Value, IFD)
					ElseIf count > 1 Then
						primary = CType(subIfds.Value, IFD())(0)
					Else
						Return 0
					End If
					Try
						Return CInt(primary.Tag(ExifTag.ImageWidth).Value)
					Catch
						If mv_IFD.ThumbNailExists() Then
							Return GetThumbSize(mv_IFD.ThumbNail).Width
						End If
						Return 0
					End Try

				Case "QŃɖ"
					If mv_IDNumber = 85 Then
						Try
							Return DirectCast(mv_IFD.Tag(ExifTag.SensorRightBorder).Value, UShort) - DirectCast(mv_IFD.Tag(ExifTag.SensorLeftBorder).Value, UShort)
						Catch ex As Exception
							Return 0
						End Try
					End If

				Case "PŐɖ"
					If Not TypeOf mv_IFD Is IFD Then Return 0
					Try
						Dim subIfds As IFDTag = mv_IFD.Tag(ExifTag.SubIFDS)
						Return CInt(CType(subIfds.Value, IFD())(1).Tag(ExifTag.ImageWidth).Value)
					Catch ex As Exception
						Return 0
					End Try

				Case "Eńɇ"
					Try
						Dim sensorTag As IFDTag = mv_IFD.Tag(46279)
						If sensorTag IsNot Nothing Then
							Dim bytes As Byte() = CType(sensorTag.Value, Byte())
							Try
								Return (CInt(bytes(80)) << 8 Or bytes(81)) - (CInt(bytes(88)) << 8 Or bytes(89)) - (CInt(bytes(92)) << 8 Or bytes(93))
							Finally
								bytes = Nothing
							End Try
						End If
					Catch ex As Exception
					End Try

				Case "GŁɓ"
					Try
						Dim rawPage As IFD = CType(mv_IFD.Tag(ExifTag.SubIFDS).Value, IFD())(1)
						Return CInt(rawPage.Tag(ExifTag.ImageWidth).Value)
					Catch ex As Exception
					End Try
			End Select

			If TypeOf mv_IFD Is IFD Then
				Try
					Select Case TiffType()
						Case Type.Baseline, Type.Exif_Tiff, Type.Raw
							Return CInt(mv_IFD.Tag(ExifTag.ImageWidth).Value)
						Case Type.EP_Tiff
							Return CInt(FindFullResolutionPage(Nothing).Tag(ExifTag.ImageWidth).Value)
					End Select
				Catch ex As Exception
					Return 0
				End Try
			End If

			Return 0
		End Function

		''' <summary>
		''' Returns the width of the raw sensor data in Pixels
		''' </summary>
		Public Function RawWidth() As Integer
			Select Case mv_IDName
				Case "QŃɖ"
					Try
						Return DirectCast(mv_IFD.Tag(ExifTag.InterOperabilityVersion).Value, UShort)
					Catch ex As Exception
						Return 0
					End Try
				Case "Nōɒ"
					Return CInt(mv_IFD.Tag(ExifTag.ImageWidth).Value)
			End Select

			Return 0
		End Function

		''' <summary>
		''' Returns the height of the image in Pixels
		''' </summary>
		''' <returns>The height of the main image, or 0 if it could not be read</returns>
		Public Function Height() As Integer Implements MetaPicture.Height
			Select Case mv_IDName
				Case "@Őȳ"
					If Not TypeOf mv_IFD Is IFD Then Return 0
					Try
						Return CInt(CType(CType(mv_IFD.Tag(ExifTag.ExifIFDPointer).Value, IFD).Tag(ExifTag.InteroperabilityIFDPointer).Value, IFD).Tag(ExifTag.RelatedImageHeight).Value)
					Catch ex As Exception
						Try
							Return CType(CType(CType(mv_IFD.Tag(ExifTag.ExifIFDPointer).Value, IFD).Tag(ExifTag.MakerNotes).Value, MakerNotes).IFD().Tag(18).Value, UShort())(3)
						Catch ex2 As Exception
							Try
								Return CInt(mv_IFD.Tag(ExifTag.ImageLength).Value)
							Catch ex3 As Exception
								Return 0
							End Try
						End Try
					End Try

				Case "GŌɆ", "NŇɇ"
					If Not TypeOf mv_IFD Is IFD Then Return 0
					Try
						Dim subIfds As IFDTag = mv_IFD.Tag(ExifTag.SubIFDS)
						If subIfds.Length() = 1 Then
							Return CInt(CType(subIfds.Value, IFD).Tag(ExifTag.ImageLength).Value)
						End If
						Return CInt(CType(subIfds.Value, IFD())(0).Tag(ExifTag.ImageLength).Value)
					Catch ex As Exception
						Return 0
					End Try

				Case "MŇɇ", "MŐɖ"
					If Not TypeOf mv_IFD Is IFD Then Return 0
					Try
						Return CInt(CType(mv_IFD.Tag(ExifTag.SubIFDS).Value, IFD())(1).Tag(ExifTag.ImageLength).Value)
					Catch
						Return 0
					End Try

				Case "FŐɇ"
					If Not TypeOf mv_IFD Is IFD Then Return 0
					Try
						Return CInt(CType(mv_IFD.Tag(ExifTag.SubIFDS).Value, IFD).Tag(ExifTag.ImageLength).Value)
					Catch
						Return 0
					End Try

				Case "PŐȳ", "BŐɖ"
					If Not TypeOf mv_IFD Is IFD Then Return 0
					Dim subIfds As IFDTag = mv_IFD.Tag(ExifTag.SubIFDS)
					If subIfds Is Nothing Then Return 0
					Dim count As UInt32 = subIfds.Length()
					Dim primary As IFD
					If count = 1 Then
						primary = CType(subIfds.Value, IFD)
					ElseIf count > 1 Then
						primary = CType(subIfds.Value, IFD())(0)
					Else
						Return 0
					End If
					Try
						If primary.Count <> 0 Then
							Return CInt(primary.Tag(ExifTag.ImageLength).Value)
						End If
					Catch
						Return 0
					End Try

				Case "Hņɂ"
					If Not TypeOf mv_IFD Is IFD Then Return 0
					Dim subIfds As IFDTag = mv_IFD.Tag(ExifTag.SubIFDS)
					If subIfds Is Nothing Then Return 0
					Dim count As UInt32 = subIfds.Length()
					Dim primary As IFD
					If count = 1 Then
						primary = CType(subIfds.Value, IFD)
					ElseIf count > 1 Then
						primary = CType(subIfds.Value, IFD())(0)
					Else
						Return 0
					End If
					Try
						Return CInt(primary.Tag(ExifTag.ImageLength).Value)
					Catch
						If mv_IFD.ThumbNailExists() Then
							Return GetThumbSize(mv_IFD.ThumbNail).Height
						End If
						Return 0
					End Try

				Case "QŃɖ"
					If mv_IDNumber = 85 Then
						Try
							Return DirectCast(mv_IFD.Tag(ExifTag.SensorBottomBorder).Value, UShort) - DirectCast(mv_IFD.Tag(ExifTag.SensorTopBorder).Value, UShort)
						Catch ex As Exception
							Return 0
						End Try
					End If

				Case "PŐɖ"
					If Not TypeOf mv_IFD Is IFD Then Return 0
					Try
						Dim subIfds As IFDTag = mv_IFD.Tag(ExifTag.SubIFDS)
						Return CInt(CType(subIfds.Value, IFD())(1).Tag(ExifTag.ImageLength).Value)
					Catch ex As Exception
						Return 0
					End Try

				Case "Eńɇ"
					Try
						Dim sensorTag As IFDTag = mv_IFD.Tag(46279)
						If sensorTag IsNot Nothing Then
							Dim bytes As Byte() = CType(sensorTag.Value, Byte())
							Try
								Return (CInt(bytes(84)) << 8 Or bytes(85)) - (CInt(bytes(96)) << 8 Or bytes(97)) - (CInt(bytes(100)) << 8 Or bytes(101))
							Finally
								bytes = Nothing
							End Try
						End If
					Catch ex As Exception
					End Try

				Case "GŁɓ"
					Try
						Dim rawPage As IFD = CType(mv_IFD.Tag(ExifTag.SubIFDS).Value, IFD())(1)
						Return CInt(rawPage.Tag(ExifTag.ImageLength).Value)
					Catch ex As Exception
					End Try
			End Select

			If TypeOf mv_IFD Is IFD Then
				Try
					Select Case TiffType()
						Case Type.Baseline, Type.Exif_Tiff, Type.Raw
							Return CInt(mv_IFD.Tag(ExifTag.ImageLength).Value)
						Case Type.EP_Tiff
							Return CInt(FindFullResolutionPage(Nothing).Tag(ExifTag.ImageLength).Value)
					End Select
				Catch ex As Exception
					Return 0
				End Try
			End If

			Return 0
		End Function

		''' <summary>
		''' Returns the height of the raw sensor data in Pixels
		''' </summary>
		Public Function RawHeight() As Integer
			Select Case mv_IDName
				Case "QŃɖ"
					Try
						Return DirectCast(mv_IFD.Tag(3).Value, UShort)
					Catch ex As Exception
						Return 0
					End Try
				Case "Nōɒ"
					Return CInt(mv_IFD.Tag(ExifTag.ImageLength).Value)
			End Select

			Return 0
		End Function

		Public Function ExifObject() As Tiff
			Return Me
		End Function

		Private Function UNI_ExifObject() As UNI_Tiff Implements UNI_Tiff.ExifObject
			Return Me
		End Function

		''' <summary>
		''' Creates the Exif IFD and its Interoperability IFD, if they do not exist yet
		''' </summary>
		''' <returns>True</returns>
		Public Function ExifCreate() As Boolean
			If mv_IFD Is Nothing Then
				mv_IFD = New IFD(Me, Me, "")
			End If

			If mv_IFD.TagExists(ExifTag.ExifIFDPointer) = False Then
				mv_IFD.TagAdd(ExifTag.ExifIFDPointer, New IFD(""))
			End If

			Dim exif As IFD = CType(mv_IFD.Tag(ExifTag.ExifIFDPointer).Value, IFD)
			If exif.TagExists(ExifTag.ExifVersion) = False Then
				Dim version As Byte() = New Byte(3) {}
				version(0) = 48
				version(1) = 50
				version(2) = 50
				version(3) = 48
				exif.TagAdd(ExifTag.ExifVersion, version)
			End If

			Dim interopTag As IFDTag
			If exif.TagExists(ExifTag.InteroperabilityIFDPointer) = False Then
				interopTag = exif.TagAdd(ExifTag.InteroperabilityIFDPointer, New IFD(""))
			Else
				interopTag = exif.Tag(ExifTag.InteroperabilityIFDPointer)
			End If

			Dim interop As IFD = CType(interopTag.Value, IFD)
			If interop.TagExists(ExifTag.InterOperabilityIndex) = False Then
				interop.TagAdd(ExifTag.InterOperabilityIndex, "QĻȹ")
			End If

			If interop.TagExists(ExifTag.InterOperabilityVersion) = False Then
				Dim version As Byte() = New Byte(3) {}
				version(0) = 48
				version(1) = 49
				version(2) = 48
				version(3) = 48
				interop.TagAdd(ExifTag.InterOperabilityVersion, version)
			End If

			interop = Nothing
			Dirty = True
			exif = Nothing
			interopTag = Nothing
			Return True
		End Function

		''' <summary>
		''' Creates the GPS IFD, if it does not exist yet
		''' </summary>
		''' <returns>True</returns>
		Public Function GPSCreate() As Boolean
			If mv_IFD Is Nothing Then
				mv_IFD = New IFD(Me, Me, "")
			End If

			If GPSExists() = False Then
				Dim gps As IFD = CType(mv_IFD.TagAdd(ExifTag.GPSInfoIFDPointer, New IFD("")).Value, IFD)
				Dim version As Byte() = New Byte(3) {}
				version(0) = 2
				version(1) = 2
				version(2) = 0
				version(3) = 0
				gps.TagAdd(ExifTag.VersionID, version)
				gps = Nothing
			End If

			Dirty = True
			Return True
		End Function

		''' <summary>
		''' Copies the metadata of another Tiff image (or of its Binary data) into this Tiff image
		''' </summary>
		''' <param name="source">A Tiff object, or the Binary data of a Tiff image</param>
		''' <returns>True if the metadata was imported</returns>
		Public Function ExifImport(ByVal source As Object, Optional ByVal IDNumber As UInt16 = 42, Optional ByVal IDName As String = "Tiff", Optional ByVal bAbsoluteAddress As Boolean = True) As Boolean
			Dim byteOrderFromHost As Boolean = False
			Dim sourceTiff As Tiff

			If TypeOf source Is Binary Then
				Dim sourceData As Binary = CType(source, Binary)
				sourceTiff = New Tiff(sourceData, IDNumber, IDName, bAbsoluteAddress, Nothing)
				If sourceTiff.Init() = False Then Return False
			ElseIf TypeOf source Is Tiff Then
				sourceTiff = CType(source, Tiff)
			Else
				Return False
			End If

			Dim sourcePage As IFD = sourceTiff.Page(0)

			' The byte order of the original image may be stored in the HostComputer tag
			If Pages() = 0 Then
				If sourcePage.TagExists(ExifTag.HostComputer) Then
					Dim order As String = CStr(sourcePage.Tag(ExifTag.HostComputer).Value)
					If order = "II" Or order = "MM" Then
						ByteOrder = order
						byteOrderFromHost = True
					End If
				Else
					ByteOrder = sourceTiff.ByteOrder
				End If
			ElseIf mv_IFD.TagExists(ExifTag.StripOffsets) Or mv_IFD.TagExists(ExifTag.TileOffsets) Then
				If mv_IFD.TagExists(ExifTag.HostComputer) = False Then
					mv_IFD.TagAdd(ExifTag.HostComputer, sourceTiff.ByteOrder)
				End If
			ElseIf sourcePage.TagExists(ExifTag.HostComputer) Then
				Dim order As String = CStr(sourcePage.Tag(ExifTag.HostComputer).Value)
				If order = "II" Or order = "MM" Then
					ByteOrder = order
					byteOrderFromHost = True
				End If
			Else
				ByteOrder = sourceTiff.ByteOrder
			End If

			If sourceTiff.TiffType() = Type.EP_Tiff Then
				Dim target As IFD = mv_IFD
				ExifCreate()
				Dim exif As IFD = CType(target.Tag(ExifTag.ExifIFDPointer).Value, IFD)
				Dim tags As IFDTag() = CType(sourcePage.Tags(VariantType.Object), IFDTag())

				For i As Integer = 0 To tags.GetUpperBound(0)
					Select Case tags(i).Tag
						Case 256, 257, 255, 513, 514, 259, 530, 531, 347, 33421, 33423
							' Image structure tags are not copied
						Case 33432
							target.TagAdd(tags(i).Tag, tags(i).Value, tags(i).ValueType)
						Case 33723, 34675, 34857, 34858, 34859, 37389, 37393, 37394, 37395, 37398
							' Not copied
						Case 37387
							exif.TagAdd(ExifTag.FlashEnergy2, tags(i).Value, tags(i).ValueType)
						Case 37388
							exif.TagAdd(ExifTag.SpatialFrequencyResponse, tags(i).Value, tags(i).ValueType)
						Case 37390
							exif.TagAdd(ExifTag.FocalPlaneXResolution, tags(i).Value, tags(i).ValueType)
						Case 37391
							exif.TagAdd(ExifTag.FocalPlaneYResolution, tags(i).Value, tags(i).ValueType)
						Case 37392
							exif.TagAdd(ExifTag.FocalPlaneResolutionUnit, tags(i).Value, tags(i).ValueType)
						Case 37396
							exif.TagAdd(ExifTag.SubjectLocation, tags(i).Value, tags(i).ValueType)
						Case 37397
							exif.TagAdd(ExifTag.ExposureIndex, tags(i).Value, tags(i).ValueType)
						Case 37399
							exif.TagAdd(ExifTag.SensingMethod, tags(i).Value, tags(i).ValueType)
						Case 33422
							exif.TagAdd(ExifTag.CFAPattern, tags(i).Value, tags(i).ValueType)
						Case 34853
							target.TagAdd(tags(i).Tag, tags(i).Value, tags(i).ValueType)
						Case 50341
							target.TagAdd(tags(i).Tag, tags(i).Value, tags(i).ValueType)
						Case 40093, 40092, 40094, 40095, 40091
							target.TagAdd(tags(i).Tag, tags(i).Value, tags(i).ValueType)
						Case 269 To 272, 282, 283, 285, 296 To 321, 532, 4096 To 4098, 18246 To 18249, 32781, 351, 33432 To 33437
							target.TagAdd(tags(i).Tag, tags(i).Value, tags(i).ValueType)
						Case Is > 30000
							exif.TagAdd(tags(i).Tag, tags(i).Value, tags(i).ValueType)
					End Select
				Next

				If byteOrderFromHost Then
					mv_IFD.TagDelete(ExifTag.HostComputer)
				End If

				sourceTiff = Nothing
				Dirty = True
				Return True
			End If

			Dim lastPage As Integer = Pages() - 1
			Dim targetPage As IFD = mv_IFD

			For p As Integer = 0 To sourceTiff.Pages() - 1
				If p > 1 Then Exit For

				If p > 0 Then
					sourcePage = sourcePage.Child
					If p > lastPage Then targetPage.PageAdd(sourcePage.Name)
					targetPage = targetPage.Child
				End If

				Dim pageTags As IFDTag() = CType(sourcePage.Tags(VariantType.Object), IFDTag())
				For j As Integer = 0 To pageTags.GetUpperBound(0)
					Select Case pageTags(j).Tag
						Case 256, 257
							' Image size is not copied
						Case ExifTag.JPEGInterchangeFormat
							If p > 0 Then
								targetPage.ThumbNail = sourcePage.ThumbNail
							End If
						Case 514, 259, 530, 531
							' Image structure tags are not copied
						Case ExifTag.GPSInfoIFDPointer
							If GPSCreate() Then
								Dim gps As IFD = CType(mv_IFD.Tag(ExifTag.GPSInfoIFDPointer).Value, IFD)
								Dim gpsTags As IFDTag() = CType(CType(pageTags(j).Value, IFD).Tags(VariantType.Object), IFDTag())
								For k As Integer = 0 To gpsTags.GetUpperBound(0)
									gps.TagAdd(gpsTags(k).Tag, gpsTags(k).Value, gpsTags(k).ValueType)
								Next
							End If
						Case ExifTag.ExifIFDPointer
							If ExifCreate() Then
								Dim exif As IFD = CType(mv_IFD.Tag(ExifTag.ExifIFDPointer).Value, IFD)
								Dim exifTags As IFDTag() = CType(CType(pageTags(j).Value, IFD).Tags(VariantType.Object), IFDTag())
								For k As Integer = 0 To exifTags.GetUpperBound(0)
									Select Case exifTags(k).Tag
										Case ExifTag.InteroperabilityIFDPointer
											Dim interop As IFD = CType(exif.Tag(ExifTag.InteroperabilityIFDPointer).Value, IFD)
											Dim interopTags As IFDTag() = CType(CType(exifTags(k).Value, IFD).Tags(VariantType.Object), IFDTag())
											For m As Integer = 0 To interopTags.GetUpperBound(0)
												interop.TagAdd(interopTags(m).Tag, interopTags(m).Value, interopTags(m).ValueType)
											Next
										Case ExifTag.MakerNotes
											exif.TagDelete(ExifTag.MakerNotes)
											exif.TagAdd(ExifTag.MakerNotes, exifTags(k).Value, exifTags(k).ValueType)
										Case 40962, 40963
											' Image size is not copied
										Case Else
											exif.TagAdd(exifTags(k).Tag, exifTags(k).Value, exifTags(k).ValueType)
									End Select
								Next
								exif.TagDelete(ExifTag.YCbCrSubSampling)
							End If
						Case ExifTag.Orientation
							If targetPage.TagExists(ExifTag.Orientation) = False Then
								targetPage.TagAdd(ExifTag.Orientation, pageTags(j).Value, pageTags(j).ValueType)
							End If
						Case 37398
							' Not copied
						Case Else
							Dim tagNumber As UShort = CUShort(pageTags(j).Tag)
							If (tagNumber > 268 And tagNumber < 273) OrElse tagNumber = 282 OrElse tagNumber = 283 OrElse tagNumber = 285 _
								OrElse (tagNumber > 295 And tagNumber < 322) OrElse tagNumber = 532 _
								OrElse (tagNumber > 4095 And tagNumber < 4099) OrElse (tagNumber >= 18246 And tagNumber <= 18249) _
								OrElse tagNumber = 32781 OrElse tagNumber = 351 OrElse (tagNumber > 33431 And tagNumber < 33438) _
								OrElse (tagNumber > 34850 And tagNumber < 50000) Then
								targetPage.TagAdd(pageTags(j).Tag, pageTags(j).Value, pageTags(j).ValueType)
							End If
					End Select
				Next
			Next

			If byteOrderFromHost Then
				mv_IFD.TagDelete(ExifTag.HostComputer)
			End If

			sourceTiff = Nothing
			Dirty = True
			Return True
		End Function

		''' <summary>
		''' Creates a small JPEG thumbnail (THM) containing the Exif metadata of this image
		''' </summary>
		''' <param name="source">Optional JPEG to take the picture from when the Tiff has none</param>
		''' <returns>The Binary data of the thumbnail JPEG, or Nothing</returns>
		Public Function THMExport(Optional ByVal source As Object = Nothing) As Binary
			Select Case TiffType()
				Case Type.Baseline, Type.Exif_Tiff, Type.Raw
					Dim pageCount As Integer = Pages()
					If pageCount <= 0 Then Return Nothing

					Dim thumbData As Binary = Nothing
					If pageCount > 1 Then
						thumbData = Page(1).ThumbNail
					End If
					If thumbData Is Nothing Then
						thumbData = Page(0).ThumbNail
					End If

					If TypeOf thumbData Is Binary Then
						Dim thumb As New JPEG(thumbData)
						If thumb.Width() > 160 OrElse thumb.Height() > 160 Then
							thumb = New JPEG(thumb.GetThumbFromPicture(), 75, SubSampling.Sampling_4_4_4)
						End If

						thumbData = Nothing
						thumb.ConvertToThumbnail()
						thumb.ExifImport(Me)
						thumb.ExifObject().Page(0).PageDelete()
						Dim exifPointer As IFDTag = thumb.ExifObject().Page(0).Tag(ExifTag.ExifIFDPointer)
						If TypeOf exifPointer Is IFDTag Then
							Dim interopPointer As IFDTag = CType(exifPointer.Value, IFD).Tag(ExifTag.InteroperabilityIFDPointer)
							If TypeOf interopPointer Is IFDTag Then
								Dim interop As IFD = CType(interopPointer.Value, IFD)
								interop.TagAdd(ExifTag.InterOperabilityIndex, "WŊɌ")
							End If
						End If
						Return thumb.Data()
					End If

					Dim bmp As Bitmap = Nothing
					If ExifExists() Then
						Dim exif As IFD = CType(mv_IFD.Tag(ExifTag.ExifIFDPointer).Value, IFD)
						If exif.TagExists(ExifTag.MakerNotes) Then
							Dim mk As MakerNotes = CType(exif.Tag(ExifTag.MakerNotes).Value, MakerNotes)
							If mk.ThumbNailExists() Then
								Dim makerThumb As New JPEG(mk.ThumbNail(0))
								bmp = makerThumb.Picture
							End If
						End If
					End If

					Select Case mv_IDName
						Case "QŃɖ"
							Dim rawPage As IFD = mv_IFD
							If rawPage.TagExists(46) Then
								bmp = New Bitmap(New MemoryStream(CType(rawPage.Tag(46).Value, Byte()), False))
							Else
								Dim ratio As Double = CDbl(Width()) / CDbl(Height())
								bmp = rawPage.RawThumbnail(New Size(160, CInt(160 / ratio)))
							End If
							rawPage = Nothing
						Case "Nōɒ"
							Dim ratio As Double = CDbl(Width()) / CDbl(Height())
							bmp = mv_IFD.RawThumbnail(New Size(160, CInt(160 / ratio)))
							bmp.RotateFlip(RotateFlipType.Rotate90FlipNone)
							bmp = GetEnhancedImage(bmp, 0.4F, 0.9F, 1.8F)
					End Select

					If bmp Is Nothing Then
						bmp = Page(0).Picture()
					End If

					If bmp Is Nothing Then
						If TypeOf source Is JPEG Then
							bmp = CType(source, JPEG).Picture
						End If
					End If

					If bmp Is Nothing Then Return Nothing

					Dim aspect As Double = CDbl(bmp.Width) / CDbl(bmp.Height)
					Dim callb As New Image.GetThumbnailImageAbort(AddressOf ThumbnailCallback)
					Dim emptyptr As IntPtr = New IntPtr()
					Dim small As Bitmap
					If aspect > 1 Then ' Landscape
						small = CType(bmp.GetThumbnailImage(160, CInt(160 / aspect), callb, emptyptr), Bitmap)
					Else ' Portait and Square
						small = CType(bmp.GetThumbnailImage(CInt(160 * aspect), 160, callb, emptyptr), Bitmap)
					End If

					Dim thm As New JPEG(small, 75, SubSampling.Sampling_4_4_4)
					thm.ConvertToThumbnail()
					thm.ExifImport(Me)

					Dim thmPage As IFD = thm.ExifObject().Page(0)
					Select Case mv_IDName
						Case "QŃɖ"
							Dim thmExif As IFD = CType(thmPage.Tag(ExifTag.ExifIFDPointer).Value, IFD)
							thmExif.TagAdd(ExifTag.ISOSpeedRatings, mv_IFD.Tag(23).Value)
							thmExif = Nothing
							thmPage.TagDelete(ExifTag.XResolution)
							thmPage.TagDelete(ExifTag.YResolution)
							thmPage.TagAdd(ExifTag.XResolution, New Bruch_UINT(72, 1))
							thmPage.TagAdd(ExifTag.YResolution, New Bruch_UINT(72, 1))
							thmPage.TagAdd(ExifTag.ResolutionUnit, 2)
						Case "Nōɒ"
							If mv_IFD.TagExists(ExifTag.XMP) Then
								SmallFillExifFromXMP(thmPage.Root, System.Text.Encoding.UTF8.GetString(CType(mv_IFD.Tag(ExifTag.XMP).Value, Byte())))
							End If
						Case "Eńɇ"
							thmPage.TagDelete(46275)
							thmPage.TagDelete(46277)
							thmPage.TagDelete(46279)
					End Select

					thmPage.PageDelete()
					Dim thmExifPointer As IFDTag = thmPage.Tag(ExifTag.ExifIFDPointer)
					thmPage = Nothing
					If TypeOf thmExifPointer Is IFDTag Then
						Dim interopPointer As IFDTag = CType(thmExifPointer.Value, IFD).Tag(ExifTag.InteroperabilityIFDPointer)
						If TypeOf interopPointer Is IFDTag Then
							Dim interop As IFD = CType(interopPointer.Value, IFD)
							interop.TagAdd(ExifTag.InterOperabilityIndex, "WŊɌ")
						End If
					End If
					Return thm.Data()

				Case Type.EP_Tiff
					Dim reduced As IFD = FindReducedResolutionPage(Nothing)
					If reduced Is Nothing Then Return Nothing

					Dim epThumb As JPEG
					If reduced.ThumbNailExists() Then
						epThumb = New JPEG(reduced.ThumbNail)
					Else
						Dim reducedImage As Bitmap = reduced.Picture()
						Try
							Dim w As Integer = CInt(reduced.Tag(ExifTag.ImageWidth).Value)
							Dim h As Integer = CInt(reduced.Tag(ExifTag.ImageLength).Value)
							Dim callback As New Image.GetThumbnailImageAbort(AddressOf ThumbnailCallback)
							Dim ptr As IntPtr = New IntPtr()
							If w > h Then
								If w <> 160 Then
									h = CInt(160 / w * h)
									w = 160
									Dim resized As Bitmap = CType(reducedImage.GetThumbnailImage(w, h, callback, ptr), Bitmap)
									reducedImage.Dispose()
									reducedImage = resized
								End If
							Else
								If h <> 160 Then
									w = CInt(160 / h * w)
									h = 160
									Dim resized As Bitmap = CType(reducedImage.GetThumbnailImage(w, h, callback, ptr), Bitmap)
									reducedImage.Dispose()
									reducedImage = resized
								End If
							End If
						Catch
						End Try

						epThumb = New JPEG(reducedImage, 75, SubSampling.Sampling_4_4_4)
					End If

					epThumb.ConvertToThumbnail()
					epThumb.ExifCreate()
					epThumb.ExifImport(Me)
					epThumb.ExifObject().Page(0).PageDelete()
					Dim epExifPointer As IFDTag = epThumb.ExifObject().Page(0).Tag(ExifTag.ExifIFDPointer)
					If TypeOf epExifPointer Is IFDTag Then
						Dim interopPointer As IFDTag = CType(epExifPointer.Value, IFD).Tag(ExifTag.InteroperabilityIFDPointer)
						If TypeOf interopPointer Is IFDTag Then
							Dim interop As IFD = CType(interopPointer.Value, IFD)
							interop.TagAdd(ExifTag.InterOperabilityIndex, "WŊɌ")
						End If
					End If
					Return epThumb.Data()
			End Select

			Return Nothing
		End Function

		Private Function ThumbnailCallback() As Boolean
			Return True
		End Function

		Shared Function FastResize(ByVal image As Bitmap, ByVal Size As Drawing.Size, Optional ByVal maintainLock As Boolean = True) As Drawing.Bitmap

			Dim callb As New Drawing.Image.GetThumbnailImageAbort(Function() True)

			Dim aspect As Double = (CDbl(image.Width) / CDbl(image.Height))
			Dim emptyptr As IntPtr = New IntPtr()

			If maintainLock = True Then

				Dim widthRatio As Double
				Dim heightRatio As Double

				widthRatio = CDbl(image.Width) / CDbl(Size.Width)
				heightRatio = CDbl(image.Height) / CDbl(Size.Height)

				' Maximise the approximation
				If heightRatio > widthRatio Then
					widthRatio = heightRatio
				End If

				If aspect > 1 Then ' Landscape
					Return CType(image.GetThumbnailImage(Size.Width, CInt(Size.Width / aspect), callb, emptyptr), Bitmap)
				Else ' Portait and Sqaure
					Return CType(image.GetThumbnailImage(CInt(Size.Height * aspect), Size.Height, callb, emptyptr), Bitmap)
				End If
			Else
				Return CType(image.GetThumbnailImage(Size.Width, Size.Height, callb, emptyptr), Bitmap)
			End If

		End Function

		''' <summary>
		''' Returns the Raw ICC Data (ICC Tag 0x8773) from the Tiff file
		''' </summary>
		''' <value>Binary block</value>
		''' <returns>A Binary object containing the ICC ProfileData</returns>
		''' <remarks>Returns Nothing if the TIFF ICC Data tag not found</remarks>
		''' <version>1.2-12.08.11</version>
		Public Property ICCData() As Binary Implements MetaPicture.ICCData

			Get
				If mv_Init Then
					If mv_IFD.TagExists(ExifTag.ICCProfile) Then
						Dim iccTag As IFDTag = mv_IFD.Tag(ExifTag.ICCProfile)
						Select Case iccTag.Length()
							Case 0
								Return Nothing
							Case 1
								Dim by(0) As Byte
								by(0) = DirectCast(iccTag.Value, Byte)
								Return New Binary(by, "MM", "")
							Case Else
								Return New Binary(CType(iccTag.Value, Byte()), "MM", "")
						End Select
					End If
				End If

				Return Nothing
			End Get

			Set(ByVal Value As Binary)
				If mv_IFD.TagExists(ExifTag.ICCProfile) Then
					mv_IFD.Tag(ExifTag.ICCProfile).Value = Value
				Else
					mv_IFD.TagAdd(ExifTag.ICCProfile, Value)
				End If

				Dirty = True

			End Set

		End Property

		''' <summary>
		''' Gets or Sets the IPTC data (IPTC Tag 0x83bb) of the TIFF file in a ImageResources object
		''' </summary>
		''' <remarks></remarks>
		Public Property IPTCData() As Binary Implements MetaPicture.IPTCData

			Get

				If mv_Init Then
					If mv_IFD.TagExists(ExifTag.IPTCNAA) Then
						Return CType(mv_IFD.Tag(ExifTag.IPTCNAA).Value, Binary)
					End If
				End If

				Return Nothing
			End Get

			Set(ByVal Value As Binary)
				If Value Is Nothing OrElse Value.Count = 0 Then
					If mv_IFD.TagExists(ExifTag.IPTCNAA) Then
						mv_IFD.TagDelete(ExifTag.IPTCNAA)

						Dirty = True
					End If
					Exit Property
				End If

				If mv_IFD.TagExists(ExifTag.IPTCNAA) Then
					mv_IFD.Tag(ExifTag.IPTCNAA).Value = Value
				Else
					mv_IFD.TagAdd(ExifTag.IPTCNAA, Value)
				End If
				Dirty = True
			End Set

		End Property


		''' <summary>
		''' Gets or sets the XMP data (Tag=700) from the Tiff file
		''' </summary>
		''' <value>Binary block</value>
		''' <returns>Binary object containing the XMP metadata (as a string)</returns>
		Property XMPData() As Binary

			Get

				If mv_Init Then
					If mv_IFD.TagExists(ExifTag.XMP) Then
						Return New Binary(mv_IFD.Tag(ExifTag.XMP).Value, Nothing, "[ŏɑ")
					End If
				End If
				Return Nothing
			End Get

			Set(ByVal data As Binary)
				If data Is Nothing Then
					mv_IFD.TagDelete(ExifTag.XMP)
					Return
				End If

				If mv_Init = False Then Exit Property
				Dim I As IFDTag

				If mv_IFD.TagExists(ExifTag.XMP) Then
					' Tag Exists, Replace the data
					I = mv_IFD.Tag(ExifTag.XMP)
				Else
					I = mv_IFD.TagAdd(ExifTag.XMP, Nothing, TIFF_IFDType.BYTE)
				End If

				I.Value = data.getByteArray
			End Set
		End Property

		Property IDName() As String
			Get
				Return mv_IDName
			End Get
			Set(ByVal value As String)
				mv_IDName = value
			End Set
		End Property

		Property IDNumber() As UInt16
			Get
				Return mv_IDNumber
			End Get
			Set(ByVal value As UInt16)
				mv_IDNumber = value
			End Set
		End Property

		''' <summary>
		''' The start of the Tiff IFD Structure from the Tiff start
		''' </summary>
		Property IFDStart() As UInt32
			Get
				Return mv_TiffStart
			End Get
			Set(ByVal value As UInt32)
				If value < 8 Then
					value = 8
				End If
				mv_TiffStart = value
			End Set
		End Property

#Region "VERSION"

		''' <summary>
		''' Gets or sets the DPI Information from the IFD page
		''' </summary>
		''' <remarks>
		''' If this object is new and has no defined unit size, Then this will set it automatically to the most appropriate value.
		''' The Property is only missing the ability to set whether the DPI value should automatically be recalculated for your image when the image size changes.
		''' </remarks>
		Public Property DPI As DPI Implements MetaPicture.DPI

			Get
				Dim res As New DPI
				Dim t As IFDTag
				Dim unitValue As Integer
				With mv_IFD
					t = .Tag(ExifTag.XResolution)
					Do While t IsNot Nothing

						Select Case t.ValueType
							Case TIFF_IFDType.RATIONAL, TIFF_IFDType.SRATIONAL
								res.XResolution = CType(CType(t.Value, Bruch).Clone, Bruch)

							Case TIFF_IFDType.SHORT, TIFF_IFDType.SSHORT
								Try
									res.XResolution = New Bruch_UINT(CUInt(t.Value))
								Catch
									res.XResolution = New Bruch_UINT(CType(Math.Abs(CInt(t.Value)), UInt32))
								End Try

							Case TIFF_IFDType.LONG, TIFF_IFDType.SBYTE, TIFF_IFDType.UNDEFINED, TIFF_IFDType.SLONG

						End Select

						Exit Do
					Loop

					t = .Tag(ExifTag.YResolution)
					If t IsNot Nothing Then

						Select Case t.ValueType
							Case TIFF_IFDType.RATIONAL, TIFF_IFDType.SRATIONAL
								res.YResolution = CType(CType(t.Value, Bruch).Clone, Bruch)

							Case TIFF_IFDType.SHORT, TIFF_IFDType.SSHORT
								Try
									res.YResolution = New Bruch_UINT(CUInt(t.Value))
								Catch
									res.YResolution = New Bruch_UINT(CType(Math.Abs(CInt(t.Value)), UInt32))
								End Try

							Case TIFF_IFDType.LONG, TIFF_IFDType.SBYTE, TIFF_IFDType.UNDEFINED, TIFF_IFDType.SLONG

						End Select

						If res.XResolution Is Nothing Then
							res.XResolution = CType(res.YResolution.Clone, Bruch)
						End If
					Else
						If res.XResolution Is Nothing Then
							Return Nothing
						End If

						res.YResolution = CType(res.XResolution.Clone, Bruch)
					End If

					t = .Tag(ExifTag.ResolutionUnit)
					If t IsNot Nothing Then
						Try
							Select Case t.ValueType
								Case TIFF_IFDType.RATIONAL, TIFF_IFDType.SRATIONAL
									unitValue = CInt(CType(t.Value, Bruch).ToDouble)

								Case TIFF_IFDType.SHORT, TIFF_IFDType.LONG, TIFF_IFDType.SSHORT, TIFF_IFDType.SLONG
									unitValue = CInt(t.Value)
								Case Else
									unitValue = 1
							End Select

							Select Case unitValue
								Case 0, 1
									res.Unit = DPIUnit.Unit
								Case 2
									res.Unit = DPIUnit.DPI
								Case 3
									res.Unit = DPIUnit.DPCM
								Case Else
									res.Unit = DPIUnit.Unknown
							End Select
						Catch
							res.Unit = DPIUnit.Unknown
						End Try
					Else
						res.Unit = DPIUnit.Unknown
					End If

				End With

				Return res
			End Get
			Set(ByVal value As DPI)
				If value Is Nothing Then Exit Property
				If value.XResolution Is Nothing Then Exit Property
				If value.YResolution Is Nothing Then Exit Property

				' Add TAGS into Tiff data
				With mv_IFD
					.TagAdd(ExifTag.XResolution, value.XResolution.Clone, TIFF_IFDType.RATIONAL)
					.TagAdd(ExifTag.YResolution, value.YResolution.Clone, TIFF_IFDType.RATIONAL)
					Select Case value.Unit
						Case DPIUnit.DPI
							.TagAdd(ExifTag.ResolutionUnit, 2, IFDTag.TiffValueType(ExifTag.ResolutionUnit))

						Case DPIUnit.DPCM
							.TagAdd(ExifTag.ResolutionUnit, 3, IFDTag.TiffValueType(ExifTag.ResolutionUnit))

						Case Else
							.TagAdd(ExifTag.ResolutionUnit, 2, IFDTag.TiffValueType(ExifTag.ResolutionUnit))

					End Select
				End With
			End Set
		End Property

		''' <summary>
		''' Tests whether Exif metadata is present in the image
		''' </summary>
		''' <returns>Boolean</returns>
		''' <remarks>
		''' </remarks>
		''' <version>1.1-23.07.11</version>
		Public Function ExifExists() As Boolean Implements UNI_Tiff.ExifExists, MetaPicture.HasExif
			If mv_Init = False Then Return False
			Return mv_IFD.TagExists(ExifTag.ExifIFDPointer)
		End Function

		''' <summary>
		''' Tests whether ICC metadata is present in the image
		''' </summary>
		''' <returns>Boolean</returns>
		''' <remarks></remarks>
		Public Function HasICC() As Boolean Implements MetaPicture.HasICC
			If mv_Init = False Then Return False

			Return mv_IFD.TagExists(ExifTag.ICCProfile)
		End Function

		''' <summary>
		''' Tests whether IPTC metadata is present in the image
		''' </summary>
		''' <returns>Boolean</returns>
		''' <remarks></remarks>
		''' <version>1.1-23.07.11</version>
		Public Function IPTCExists() As Boolean Implements UNI_Tiff.IPTCExists, MetaPicture.HasIPTC
			If mv_Init = False Then Return False
			Return mv_IFD.TagExists(ExifTag.IPTCNAA)
		End Function

		''' <summary>
		''' Tests whether GPS metadata is present in the image
		''' </summary>
		''' <returns>Boolean</returns>
		''' <remarks></remarks>
		Public Function GPSExists() As Boolean Implements UNI_Tiff.GPSExists
			If mv_Init = False Then Return False

			Return mv_IFD.TagExists(ExifTag.GPSInfoIFDPointer)
		End Function

		''' <summary>
		''' Tests whether XMP metadata is present in the image
		''' </summary>
		''' <returns>Boolean</returns>
		''' <remarks></remarks>
		Function XMPExists() As Boolean
			If mv_Init = False Then Return False
			Return mv_IFD.TagExists(ExifTag.XMP)
		End Function

		''' <summary>
		''' Deletes all IPTC data from the TIFF file.
		''' </summary>
		''' <returns>Boolean. True if IPTC data was deleted, or false if the data was not present</returns>
		''' <remarks></remarks>
		Public Function IPTCDelete() As Boolean
			If mv_Init = False Then Return False
			If mv_IFD.TagExists(ExifTag.IPTCNAA) Then
				Return mv_IFD.TagDelete(ExifTag.IPTCNAA)
			Else
				Return False
			End If
		End Function

		''' <summary>
		''' Deletes all EXIF data from the TIFF file.
		''' </summary>
		''' <returns>Boolean. True if EXIF data was deleted, or false if the data was not present</returns>
		''' <remarks>Method Deletes ONLY the EXIF IFD Pointer from IFD page 0, which releases all child IFDs and their tags from the TIFF image.</remarks>
		Public Function ExifDelete() As Boolean
			If mv_Init = False Then Return False
			If mv_IFD.TagExists(ExifTag.ExifIFDPointer) Then
				Return mv_IFD.TagDelete(ExifTag.ExifIFDPointer)
			Else
				Return False
			End If
		End Function

		''' <summary>
		''' Deletes the MakerNotes EXIF tag from the TIFF file, if it is present.
		''' </summary>
		''' <returns>Boolean. True if MakerNotes data was deleted, or false if the data was not present</returns>
		''' <remarks></remarks>
		Public Function MakerNotesDelete() As Boolean
			If mv_Init = False Then Return False
			If mv_IFD.TagExists(ExifTag.ExifIFDPointer) Then
				Dim exif As IFD = CType(Page(0).Tag(ExifTag.ExifIFDPointer).Value, IFD)

				If exif.TagExists(ExifTag.MakerNotes) Then
					'  Delete outdated sub-tags
					exif.TagDelete(ExifTag.MSOffsetMakerNotes)
					Return exif.TagDelete(ExifTag.MakerNotes)
				End If
			End If

			Return False
		End Function


		''' <summary>
		''' Executes a EXIF-orientation flip on the TIFF Image Pages, orientating the EXIF thumbnails, and everything on each page of the TIFF image. So essentially, if the image
		''' is rotated so that it can easily be scanned in a horizontal configuration, the resulting image will be a vertical orientation with the orientation EXIF tag set
		''' correctly to show which way its was rotated.
		''' </summary>
		''' <returns>Boolean. True if Exif Rotation was possible, or False if it was not.</returns>
		''' <remarks>
		''' This method calls the .Rotate() method (which is used to rotate the IFD 90 Degrees) when an EXIF flip is carried out. This method is not the same as the IFD1,2..x.Rotate()
		''' method which rotate a particular TIFF page only. So to rotate an entire TIFF page, you would have to call this method MyTiff.ExifRotate() to carry out the TIFF page flip 
		''' table accurately, attending to MakerNotes if neccessary, and at the same time, call each rotation method on each page IFD object.
		'''</remarks>
		Public Function ExifRotate() As Boolean
			Dim orientationTag As IFDTag = mv_IFD.Tag(ExifTag.Orientation)

			If TypeOf orientationTag Is IFDTag Then
				Dim result As Boolean
				Select Case CInt(orientationTag.Value) - 1
					Case 0
						Return True
					Case 5
						result = Rotate(JPEG.RotateDegrees.Rotate_90)

						If result Then
							orientationTag.Value = 1
							Return True
						End If
					Case 7
						result = Rotate(JPEG.RotateDegrees.Rotate_270)

						If result Then
							orientationTag.Value = 1

							Return True
						End If
				End Select
			End If

			Return False
		End Function

		''' <summary>
		''' Returns whether image orientation needs to be flipped to be correctly orientated, and what orientation the image is in.
		''' </summary>
		''' <returns>Integer. Returns the EXIF Rotation number 1-8</returns>
		Public Function Orientation() As Integer Implements MetaPicture.Orientation
			Dim orientationTag As IFDTag = mv_IFD.Tag(ExifTag.Orientation)
			If orientationTag IsNot Nothing Then
				Return CInt(orientationTag.Value)
			Else
				Return 1 ' Then there is no confirmation of orientation given.
			End If
		End Function

		''' <summary>
		''' Rotates the Tiff Pages
		''' </summary>
		''' <param name="degrees"></param>
		''' <returns></returns>
		''' <remarks>This method rotates up to the first 2 pages of a Tiff image (usually ther are only 1 page in most Tiff/Exif files). This also calls the IFD.Rotate() which
		''' rotates the EXIF thumbnail, and the EXIF data related to the image.</remarks>
		Function Rotate(ByVal degrees As JPEG.RotateDegrees) As Boolean
			Do While degrees = 0
				Return False
			Loop

			Dim n As Integer = Pages()
			Dim result As Boolean = True
			Select Case n
				Case 0
				Case 1
				Case 2
				Case Else
					n = 2
			End Select

			For i As Integer = 0 To n - 1
				result = result And Page(CUInt(i)).Rotate(degrees)
				If result = False Then Exit For
			Next

			Return result
		End Function

#End Region

#Region "EXIF PUBLIC FACING METHODS AND SUB SYSTEMS"

		''' <summary>
		''' Return the EXIF related Exif IFD from an Exif Structure
		''' </summary>
		''' <value></value>
		''' <returns></returns>
		''' <remarks>This method provides quick access to the ExifTags in the image.</remarks>
		Private Function ExifIFD() As UNI_IFD Implements UNI_Tiff.ExifIFD
			Try
				Return CType(mv_IFD.Tag(ExifTag.ExifIFDPointer).Value, IFD)
			Catch ex As NullReferenceException
				Return Nothing
			End Try
		End Function

		''' <summary>
		''' When an Exif object exists (or in the case of GetInfo the exif objet does not exists) this will return a quick access GPS IFD if it exists.
		''' </summary>
		''' <value></value>
		''' <returns></returns>
		''' <remarks>This method provides quick access to the GPS tags in the image.</remarks>
		Private Function GPSIFD() As UNI_IFD Implements UNI_Tiff.GPSIFD
			Try
				Return CType(mv_IFD.Tag(ExifTag.GPSInfoIFDPointer).Value, IFD)
			Catch ex As NullReferenceException
				Return Nothing
			End Try
		End Function

		''' <summary>
		''' Gets the binary data object for the IPTC data in the image
		''' </summary>
		''' <value>Binary block</value>
		''' <returns>The Binary object containing the IPTC metadata</returns>
		''' <remarks></remarks>
		Private Function IPTCObject() As Binary Implements UNI_Tiff.IPTCObject
			Try
				Return CType(mv_IFD.Tag(ExifTag.IPTCNAA).Value, Binary)
			Catch ex As NullReferenceException
				Return Nothing
			End Try
		End Function

#End Region

		Shared Sub SmallFillExifFromXMP(ByRef Tiff As Tiff, ByVal Xmp As String)
			If String.IsNullOrEmpty(Xmp) Then Exit Sub

			Dim result_ As String
			Dim firstPage As IFD = Tiff.Page(0)

			' Exif
			result_ = ReadXMPValue(":Make", Xmp)
			If String.IsNullOrEmpty(result_) = False Then
				firstPage.TagAdd(ExifTag.Make, result_)
			End If

			result_ = ReadXMPValue(":Model", Xmp)
			If String.IsNullOrEmpty(result_) = False Then
				firstPage.TagAdd(ExifTag.Model, result_)
			End If

			result_ = ReadXMPValue(":Software", Xmp)
			If String.IsNullOrEmpty(result_) = False Then
				If firstPage.TagExists(ExifTag.Software) Then
					firstPage.Tag(ExifTag.Software).Value = CStr(firstPage.Tag(ExifTag.Software).Value) & " " & result_
				Else
					firstPage.TagAdd(ExifTag.Software, result_)
				End If
			End If

			Tiff.ExifCreate()

			Dim exif As IFD = CType(firstPage.Tag(ExifTag.ExifIFDPointer).Value, IFD)

			result_ = ReadXMPValue("", ReadXMPValue(":ISOSpeedRatings", Xmp))
			If String.IsNullOrEmpty(result_) = False Then
				exif.TagAdd(ExifTag.ISOSpeedRatings, result_)
			End If

			result_ = ReadXMPValue("", Xmp)
			If String.IsNullOrEmpty(result_) = False Then
				exif.TagAdd(ExifTag.ApertureValue, result_)
			End If

			result_ = ReadXMPValue("", Xmp)
			If String.IsNullOrEmpty(result_) = False Then
				exif.TagAdd(ExifTag.ShutterSpeedValue, result_)
			End If

			result_ = ReadXMPValue(":FocalLength", Xmp)
			If String.IsNullOrEmpty(result_) = False Then
				exif.TagAdd(ExifTag.FocalLength, result_)
			End If

			result_ = ReadXMPValue("", Xmp)
			If String.IsNullOrEmpty(result_) = False Then
				exif.TagAdd(ExifTag.ExposureBiasValue, result_)
			End If

			result_ = ReadXMPValue("", Xmp)
			If String.IsNullOrEmpty(result_) = False Then
				exif.TagAdd(ExifTag.ExposureMode, result_)
			End If

			result_ = ReadXMPValue(":DateTimeDigitized", Xmp)
			Do While String.IsNullOrEmpty(result_) = False
				result_ = (result_.Replace("T", " ").Replace("Z", "").Replace(",", ";"))

				exif.TagAdd(ExifTag.DateTimeOriginal, result_)
				exif.TagAdd(ExifTag.DateTimeDigitized, result_)

				Exit Do
			Loop

			exif = Nothing
			firstPage = Nothing

		End Sub

		Shared Function ReadXMPValue(ByVal name As String, ByRef xmp As String) As String
			If String.IsNullOrEmpty(name) Then
				Return Nothing
			End If

			If String.IsNullOrEmpty(xmp) Then
				Return Nothing
			End If

			Dim loc As Integer = InStr(1, xmp, "=" & name & "?", CompareMethod.Text)
			If loc = 0 Then
				Return Nothing
			End If

			Dim ends As Integer = InStr((loc + name.Length + 3), xmp, ">" & name & "?", CompareMethod.Text)
			If ends = 0 Then
				Return Nothing
			End If

			Return (Mid(xmp, (loc + name.Length + 2), (ends - loc - name.Length - 2)))

		End Function

		''' <summary>
		''' Enhances (lightens) the thumbnail image for a raw that pops out of the camera where the thumbnail image is always dark.
		''' </summary>
		''' <param name="bmp"></param>
		''' <param name="brightness"></param>
		''' <param name="contrast"></param>
		''' <param name="gamma"></param>
		''' <returns></returns>
		''' <remarks></remarks>
		Private Function GetEnhancedImage(ByVal bmp As Bitmap, ByVal brightness As Single, ByVal contrast As Single, ByVal gamma As Single) As Bitmap
			'apply brightness, contrast, gamma parameters
			If brightness > 1.0F Then brightness = 1.0F
			If brightness < -1.0F Then brightness = -1.0F
			If contrast > 1.0F Then contrast = 1.0F
			If contrast < -1.0F Then contrast = -1.0F
			If gamma = 0.0F Then gamma = CSng(gamma + 1.0E-45)

			Dim t As Single = ((brightness / 2.0F) - (contrast / 2.0F))

			Dim matrixItems As Single()()
			matrixItems = New Single()() { _
				New Single() {1 + contrast, 0, 0, 0, 0}, _
				New Single() {0, 1 + contrast, 0, 0, 0}, _
				New Single() {0, 0, 1 + contrast, 0, 0}, _
				New Single() {0, 0, 0, 1, 0}, _
				New Single() {brightness + t, brightness + t, brightness + t, 0, 1}}
			Dim cm As New System.Drawing.Imaging.ColorMatrix(matrixItems)

			Dim bmpEdited As New Bitmap(bmp.Width, bmp.Height, PixelFormat.Format24bppRgb)
			Using imageAttributes As New ImageAttributes()
				imageAttributes.SetColorMatrix(cm)
				imageAttributes.SetGamma(gamma)

				Using gr As Graphics = Graphics.FromImage(bmpEdited)
					gr.DrawImage(bmp, New Rectangle(0, 0, bmp.Width, bmp.Height), 0, 0, bmp.Width, bmp.Height, GraphicsUnit.Pixel, imageAttributes)
				End Using
			End Using

			Return bmpEdited
		End Function

		Public Shared Function GetEncoderInfo(ByVal mimeType As String) As Imaging.ImageCodecInfo
			Static lastMimeType As String = ""
			Static result As Imaging.ImageCodecInfo = Nothing

			If mimeType = lastMimeType Then Return result

			lastMimeType = mimeType

			Dim j As Integer
			Dim encoders As Imaging.ImageCodecInfo()
			encoders = Imaging.ImageCodecInfo.GetImageEncoders()
			For j = 0 To encoders.Length - 1
				If encoders(j).MimeType = mimeType Then
					result = encoders(j)
					Return result
				End If
			Next j

			result = Nothing
			Return result
		End Function

		Public Shared Function GetEncoderInfo() As Imaging.ImageCodecInfo
			Static result As Imaging.ImageCodecInfo = Nothing

			If result IsNot Nothing Then Return result

			Dim j As Integer
			Dim encoders As Imaging.ImageCodecInfo()
			encoders = Imaging.ImageCodecInfo.GetImageEncoders()
			For j = 0 To encoders.Length - 1
				If encoders(j).MimeType.Equals("") Then
					result = encoders(j)
					Return result
				End If
			Next j

			Return result
		End Function

		Shared Function IFDTagVersionValue(ByVal p As String) As Byte()
			If String.IsNullOrEmpty(p) Then
				Dim result As Byte()
				result = New Byte(3) {}
				result(0) = &H0
				result(1) = &H0
				result(2) = &H0
				result(3) = &H0

				Return result
			End If

			' Pad short version strings to 4 characters
			If p.Length < 4 Then
				Select Case True
					Case p.StartsWith("1")
						p += StrDup(4 - p.Length, "0"c)
					Case p.Length = 3
						p = "1" & p
					Case Else
						p = "1" & p & "2ı"
				End Select
			End If

			' Limit string length to 4 characters
			If p.Length > 4 Then
				p = p.Substring(0, 4)
			End If

			Dim result_ As Byte() = New Byte(3) {}
			result_(0) = CByte(Asc(p.Substring(0, 1)))
			result_(1) = CByte(Asc(p.Substring(1, 1)))
			result_(2) = CByte(Asc(p.Substring(2, 1)))
			result_(3) = CByte(Asc(p.Substring(3, 1)))

			Return result_
		End Function

		Shared Function IFDTagVersionValue(ByVal ver1 As Integer, ByVal ver2 As Integer) As Byte()

			' Ensure numbers are positive
			Do While ver1 < 0
				ver1 = Math.Abs(ver1)
			Loop

			Do While ver2 < 0
				ver2 = Math.Abs(ver2)
			Loop

			Do While ver1 > 99
				ver1 = ver1 Mod 100
			Loop

			Do While ver2 > 99
				ver2 = ver2 Mod 100
			Loop


			Dim temp As String = ver1.ToString("2ı") & ver2.ToString("2ı")

			Dim res(3) As Byte
			res(0) = CByte(Asc(temp.Substring(0, 1)))
			res(1) = CByte(Asc(temp.Substring(1, 1)))
			res(2) = CByte(Asc(temp.Substring(2, 1)))
			res(3) = CByte(Asc(temp.Substring(3, 1)))


			Return res
		End Function

	End Class
End Namespace
