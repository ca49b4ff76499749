' Indexes a JPEG file's marker segments once, at construction, and answers metadata queries from
' that index by seeking back into the open stream. ReadMarkers walks the segments from the first
' marker up to the first start-of-scan. For each segment it records the position and length in
' mv_Markers, and it remembers the list indices of the JFIF, JFXX, Exif, XMP, ICC and IPTC
' segments, the frame header fields and any embedded thumbnail. Later queries such as HasIPTC,
' ICCData, IPTCData and DPI reuse that shared stream and index, so they move its position and need
' the stream still open. Most queries return a neutral value until mv_Init is set at the end of a
' completed scan.
Imports System.Drawing
Imports RenraRia.Types

Namespace Picture
	
	Public Class FastJPEG
		Implements IDisposable, MetaPicture
		
		#Region "Member-Variablen"
		
		''' <summary>
		''' Set by Dispose; after that Init returns False and the stream and marker list are gone.
		''' </summary>
		Protected Disposed As Boolean = False
		Private mv_sFile As String = ""
		Private mv_IOFile As System.IO.FileStream = Nothing
		''' <summary>
		''' Each entry's EntryPoint is the stream position just after the two marker bytes, which is
		''' where the length field starts; Length is the value of that field, which counts its own
		''' two bytes.
		''' </summary>
		Private mv_Markers As New List(Of JPEG_MarkerReferenz)
		''' <summary>
		''' Indices point into mv_Markers and -1 means absent. They are taken from Count just before
		''' the segment is added, so each names the segment appended right after.
		''' </summary>
		Private mv_JFIFIndex As Integer = -1
		Private mv_JFXXIndex As Integer = -1
		Private mv_ExifIndex As Integer = -1
		''' <summary>
		''' An ICC profile may be split over several APP2 segments, so every matching segment index
		''' is kept.
		''' </summary>
		Private mv_ICCIndex As New List(Of Integer)
		Private mv_IPTCIndex As Integer = -1
		''' <summary>
		''' Cache for HasIPTC: -1 means not yet checked, 0 means no and 1 means yes.
		''' </summary>
		Private mv_bIPTCExists As Integer = -1
		Private mv_XMPIndex As Integer = -1
		Private mv_tThumbnail As ThumbType
		Private mv_ThumbData As Binary = Nothing
		Private mv_Tiff As FastTIFF = Nothing
		''' <summary>
		''' Becomes True only when ReadMarkers leaves its loop normally; an early error exit leaves
		''' it False.
		''' </summary>
		Private mv_Init As Boolean = False
		Private SOF As New SOF
		
		#End Region
		
		#Region "Init / Exists / Data"
		
		''' <summary>
		''' Opens the file read-only with shared read access. If opening fails, the error is raised
		''' through [Error] and the constructor returns without scanning, so Init stays False.
		''' </summary>
		Public Sub New(ByVal sFile As String)
			mv_sFile = sFile
			Try
				mv_IOFile = New System.IO.FileStream(mv_sFile, System.IO.FileMode.Open, System.IO.FileAccess.Read, System.IO.FileShare.Read, 8192, System.IO.FileOptions.RandomAccess)
			Catch e As System.IO.IOException
				[Error].Raise(CInt(&H80010001), e.Message, Me.GetType.Name & "?ľɍͧѶ", sFile)
				Exit Sub
			Catch e As Exception
				[Error].Raise(CInt(&H80010001), e.Message, Me.GetType.Name & "?ľɍͧѶ", sFile)
				Exit Sub
			End Try
			Me.ReadMarkers()
		End Sub
		
		''' <summary>
		''' Scans the caller's stream from its current position, and Dispose later closes this
		''' stream too.
		''' </summary>
		Public Sub New(ByRef IOFile As System.IO.FileStream, Optional sFile As String = "")
			mv_sFile = sFile
			mv_IOFile = IOFile
			Me.ReadMarkers()
		End Sub
		
		''' <summary>
		''' Each pass expects a 0xFF byte, then a marker byte. Segments with a length field are
		''' skipped by seeking past them, and parsing stops at EOI or after the first SOS header.
		''' </summary>
		Private Sub ReadMarkers()
			Dim l As Long = 0
			Dim bSOS As Boolean = False
			Dim bytJPEG() As Byte = New Byte(1) {}
			Dim conv As Convert = New MConvert
			
			Do While l <= mv_IOFile.Length()
				' A byte other than 0xFF, or any byte after SOS, ends the scan. Only when this
				' happens at the very first byte (position 1) is the stream rejected as not a
				' JPEG.
				If mv_IOFile.ReadByte() <> 255 OrElse bSOS = True Then
					If mv_IOFile.Position <> 1 Then
						Exit Do
					Else
						' Rewinds so the offending first byte can be read again for the error
						' text.
						mv_IOFile.Position = 0
						[Error].Raise(CInt(&H80010002), (""), (""), ("" & mv_IOFile.ReadByte().ToString))
						Exit Sub
					End If
				End If
				
				Dim marker As Global.RenraRia.Picture.JPEG_Marker = CType(mv_IOFile.ReadByte(), Global.RenraRia.Picture.JPEG_Marker)
				Select Case marker
					Case Global.RenraRia.Picture.JPEG_Marker.SOI
						' SOI and EOI carry no length field, so only their position is recorded.
						mv_Markers.Add(New JPEG_MarkerReferenz With {.Marker = marker, .EntryPoint = mv_IOFile.Position()})
					Case Global.RenraRia.Picture.JPEG_Marker.EOI
						mv_Markers.Add(New JPEG_MarkerReferenz With {.Marker = marker, .EntryPoint = mv_IOFile.Position()})
						Exit Do
					Case Global.RenraRia.Picture.JPEG_Marker.APP0, _
							Global.RenraRia.Picture.JPEG_Marker.APP1, _
							Global.RenraRia.Picture.JPEG_Marker.APP2, _
							Global.RenraRia.Picture.JPEG_Marker.APP3, _
							Global.RenraRia.Picture.JPEG_Marker.APP4, _
							Global.RenraRia.Picture.JPEG_Marker.APP5, _
							Global.RenraRia.Picture.JPEG_Marker.APP6, _
							Global.RenraRia.Picture.JPEG_Marker.APP7, _
							Global.RenraRia.Picture.JPEG_Marker.APP8, _
							Global.RenraRia.Picture.JPEG_Marker.APP9, _
							Global.RenraRia.Picture.JPEG_Marker.APP10, _
							Global.RenraRia.Picture.JPEG_Marker.APP11, _
							Global.RenraRia.Picture.JPEG_Marker.APP12, _
							Global.RenraRia.Picture.JPEG_Marker.APP13, _
							Global.RenraRia.Picture.JPEG_Marker.APP14, _
							Global.RenraRia.Picture.JPEG_Marker.APP15
						
						Dim segment As New JPEG_MarkerReferenz With {.Marker = marker, .EntryPoint = mv_IOFile.Position()}
						mv_IOFile.Read(bytJPEG, 0, 2)
						segment.Length = conv.getUShort(bytJPEG, 0)
						' The end of the segment is fixed here, so the later seeks inside the
						' segment do not affect where the next marker is read.
						Dim next_entry As Long = (mv_IOFile.Position() + segment.Length - 2)
						Dim i_size As Integer = segment.Length
						
						If i_size > 0 Then
							' The name is read from up to Length-1 bytes, capped at 63, and cut at
							' the first NUL; for example, Length 16 reads 15 bytes. A read failure
							' is ignored.
							i_size -= 1
							Try
								If i_size > 63 Then i_size = 63
								Dim AppName(i_size) As Byte
								mv_IOFile.Read(AppName, 0, i_size)
								segment.APPName = System.Text.Encoding.Default.GetString(AppName).Split(Chr(0))(0)
								AppName = Nothing
							Catch
							End Try
						End If
						
						Select Case segment.Marker
							Case Global.RenraRia.Picture.JPEG_Marker.APP0
								Select Case segment.APPName
									Case "NŅɋ͇"
										mv_JFIFIndex = mv_Markers.Count()
									Case "NŅɚ͙"
										mv_JFXXIndex = mv_Markers.Count()
										' The byte at EntryPoint+7 selects the thumbnail kind;
										' only value 16 is read as a thumbnail.
										mv_IOFile.Seek(segment.EntryPoint + 7, System.IO.SeekOrigin.Begin)
										Select Case mv_IOFile.ReadByte()
											Case 16
												' Holds the rest of the segment after that byte,
												' Length-8 bytes, because reading starts at
												' EntryPoint+8 and the segment ends at
												' EntryPoint+Length; Length 1000 gives 992 bytes.
												Dim Buffer(segment.Length - 9) As Byte
												mv_IOFile.Read(Buffer, 0, Buffer.Length)
												mv_ThumbData = New Binary(Buffer, "OŌ", "", BinaryCharSet.Default, -1)
												mv_tThumbnail = ThumbType.JPEG
												Buffer = Nothing
										End Select
								End Select
							Case Global.RenraRia.Picture.JPEG_Marker.APP1
								Select Case segment.APPName.ToLower()
									Case "aŻɫͧ"
										mv_ExifIndex = mv_Markers.Count
										' FastTIFF parses from EntryPoint+8 on the same stream;
										' next_entry brings the position back afterwards.
										mv_IOFile.Seek(segment.EntryPoint + 8, System.IO.SeekOrigin.Begin)
										mv_Tiff = New FastTIFF(mv_IOFile, mv_sFile)
										' The thumbnail comes from the page at index 1, which is
										' taken only when more than one page exists.
										If mv_Tiff.Pages() > 1 Then
											Dim IFD As FastIFD = mv_Tiff.Page(1)
											If IFD.ThumbNailExists() Then
												mv_ThumbData = IFD.ThumbNail
												' An empty thumbnail is discarded, so
												' ThumbnailExists reports NoThumb instead of Exif.
												If mv_ThumbData IsNot Nothing AndAlso mv_ThumbData.Count > 0 Then
													mv_tThumbnail = ThumbType.Exif
												Else
													mv_ThumbData = Nothing
													mv_tThumbnail = ThumbType.NoThumb
												End If
											End If
											IFD = Nothing
										End If
									Case ""
										mv_XMPIndex = mv_Markers.Count
								End Select
							Case Global.RenraRia.Picture.JPEG_Marker.APP2
								Select Case segment.APPName.ToLower
									Case ""
										mv_ICCIndex.Add(mv_Markers.Count())
								End Select
							Case Global.RenraRia.Picture.JPEG_Marker.APP13
								Select Case segment.APPName.ToLower
									Case ""
										mv_IPTCIndex = mv_Markers.Count()
								End Select
						End Select
						mv_IOFile.Seek(next_entry, System.IO.SeekOrigin.Begin)
						mv_Markers.Add(segment)
					Case Global.RenraRia.Picture.JPEG_Marker.SOF0, _
							Global.RenraRia.Picture.JPEG_Marker.SOF1, _
							Global.RenraRia.Picture.JPEG_Marker.SOF2, _
							Global.RenraRia.Picture.JPEG_Marker.SOF3, _
							Global.RenraRia.Picture.JPEG_Marker.SOF5, _
							Global.RenraRia.Picture.JPEG_Marker.SOF6, _
							Global.RenraRia.Picture.JPEG_Marker.SOF7, _
							Global.RenraRia.Picture.JPEG_Marker.SOF8, _
							Global.RenraRia.Picture.JPEG_Marker.SOF9, _
							Global.RenraRia.Picture.JPEG_Marker.SOF10, _
							Global.RenraRia.Picture.JPEG_Marker.SOF11, _
							Global.RenraRia.Picture.JPEG_Marker.SOF13, _
							Global.RenraRia.Picture.JPEG_Marker.SOF14, _
							Global.RenraRia.Picture.JPEG_Marker.SOF15
						
						' Reads the frame header fields in stream order after the length field. A
						' later SOF segment overwrites the values from an earlier one.
						Dim segment As New JPEG_MarkerReferenz With {.Marker = marker, .EntryPoint = mv_IOFile.Position()}
						mv_IOFile.Read(bytJPEG, 0, 2)
						segment.Length = conv.getUShort(bytJPEG, 0)
						Dim next_entry As Long = (mv_IOFile.Position() + segment.Length - 2)
						
						SOF.Compression = marker
						SOF.DataPrecision = CByte(mv_IOFile.ReadByte())
						mv_IOFile.Read(bytJPEG, 0, 2)
						SOF.Height = conv.getUShort(bytJPEG, 0)
						mv_IOFile.Read(bytJPEG, 0, 2)
						SOF.Width = conv.getUShort(bytJPEG, 0)
						SOF.Components = mv_IOFile.ReadByte()
						SOF.XSampling = mv_IOFile.ReadByte()
						SOF.YSampling = mv_IOFile.ReadByte()
						
						mv_IOFile.Seek(next_entry, System.IO.SeekOrigin.Begin)
						mv_Markers.Add(segment)
					Case Global.RenraRia.Picture.JPEG_Marker.SOS
						' After this header is skipped, bSOS makes the next pass stop, so the
						' entropy-coded image data is never walked.
						Dim segment As New JPEG_MarkerReferenz With {.Marker = marker, .EntryPoint = mv_IOFile.Position()}
						mv_IOFile.Read(bytJPEG, 0, 2)
						segment.Length = conv.getUShort(bytJPEG, 0)
						mv_IOFile.Seek((mv_IOFile.Position() + segment.Length - 2), System.IO.SeekOrigin.Begin)
						mv_Markers.Add(segment)
						bSOS = True
					Case Else
						' Any other marker is assumed to carry a length field and is skipped by
						' it.
						Dim segment As New JPEG_MarkerReferenz With {.Marker = marker, .EntryPoint = mv_IOFile.Position()}
						mv_IOFile.Read(bytJPEG, 0, 2)
						segment.Length = conv.getUShort(bytJPEG, 0)
						mv_IOFile.Seek((mv_IOFile.Position() + segment.Length - 2), System.IO.SeekOrigin.Begin)
						mv_Markers.Add(segment)
				End Select
			Loop
			mv_Init = True
		End Sub
		
		Public Function Init() As Boolean Implements MetaPicture.Init
			If Me.Disposed Then Return False
			Return mv_Init
		End Function
		
		Public Function HasExif() As Boolean Implements MetaPicture.HasExif
			If Not mv_Init Then Return False
			Return mv_ExifIndex > -1
		End Function
		
		Public Function XMPExists() As Boolean
			If Not mv_Init Then Return False
			Return mv_XMPIndex > -1
		End Function
		
		Public Function HasICC() As Boolean Implements MetaPicture.HasICC
			If Not mv_Init Then Return False
			If mv_ICCIndex.Count > 0 Then Return True
			Return False
		End Function
		
		''' <summary>
		''' Walks the APP13 body as a chain of blocks, starting at body offset 14. Each block is a
		''' 4-byte signature and a 2-byte id, then a length-prefixed name padded to even size, then
		''' a 4-byte size and data padded to even size. The result is True when a block with id 1028
		''' is found, and it is cached.
		''' </summary>
		Public Function HasIPTC() As Boolean Implements MetaPicture.HasIPTC
			If Not mv_Init Then Return False
			If mv_bIPTCExists > -1 Then Return CBool(mv_bIPTCExists)
			' Marked as checked before parsing, so every failure path below caches False.
			mv_bIPTCExists = 0
			Dim conv As New MConvert, dbRes As Integer = 0
			If mv_IPTCIndex = -1 Then Return False
			Dim mr As JPEG_MarkerReferenz = mv_Markers(mv_IPTCIndex)
			' Holds the segment body after the length field, Length-2 bytes.
			Dim buffer(mr.Length - 3) As Byte
			mv_IOFile.Seek((mr.EntryPoint + 2), System.IO.SeekOrigin.Begin)
			mv_IOFile.Read(buffer, 0, (mr.Length - 2))
			Dim j As Integer = 14
			Dim lLength As Integer = buffer.GetUpperBound(0)
			Do While j + 6 <= lLength
				If System.Text.Encoding.Default.GetString(buffer, j, 4) = "<Łɋ͌" Then
					If conv.getUShort(buffer, (j + 4)) = 1028 Then
						mv_bIPTCExists = 1
						Return True
					Else
						j = (j + 6)
						dbRes = buffer(j)
						j += (1 + dbRes)
						' Keeps the name field even in size: a name length of 0 takes 2 bytes in
						' all, and a name length of 3 takes 4 bytes.
						If (dbRes And 1) = 0 Then j += 1
						If j + 4 > buffer.Length Then Exit Do
						Dim lRes As Long = CLng(conv.getUInteger(buffer, j))
						j += 4
						' A size that would run past the buffer ends the walk instead of reading
						' out of range.
						If lRes > buffer.Length - j Then Exit Do
						dbRes = CInt(lRes)
						j += dbRes
						' Data is padded to an even offset; for example, j=21 becomes 22.
						If (j And 1) = 1 Then j += 1
					End If
				Else
					' A block without the signature ends the walk, so anything after it is not
					' searched.
					Exit Do
				End If
			Loop
			buffer = Nothing
			Return False
		End Function
		
		Public Function ThumbnailExists() As ThumbType
			If mv_Init Then
				Return mv_tThumbnail
			End If
			Return ThumbType.NoThumb
		End Function
		
		''' <summary>
		''' Decodes a new Bitmap from the stored thumbnail bytes on each call, over a read-only
		''' MemoryStream.
		''' </summary>
		Public Function Thumbnail() As Bitmap
			If mv_Init AndAlso mv_ThumbData IsNot Nothing Then
				Return New Bitmap(New System.IO.MemoryStream(mv_ThumbData.getByteArray(-1, -1), False))
			End If
			Return Nothing
		End Function
		
		''' <summary>
		''' The returned FastTIFF reads from this object's stream, so it is only usable until
		''' Dispose.
		''' </summary>
		Public Function ExifObject() As FastTIFF
			If mv_Init Then
				Return mv_Tiff
			End If
			Return Nothing
		End Function
		
		''' <summary>
		''' Each APP2 body has 12 bytes skipped, then a sequence byte and a total-count byte, then
		''' Length-16 bytes of profile data. Chunks are placed by sequence number, not by file
		''' order, so chunks found in the order 2,1 are still joined as 1 then 2. The result is
		''' Nothing when a sequence number is outside 1 to the number found, when the stated total
		''' exceeds that number, or when a slot stays empty because of a repeated sequence number.
		''' </summary>
		Public Property ICCData As Binary Implements MetaPicture.ICCData
			Get
				If Not Me.HasICC() Then Return Nothing
				Dim Blocks(mv_ICCIndex.Count - 1) As Binary
				For j As Integer = 0 To mv_ICCIndex.Count - 1
					Dim segment As JPEG_MarkerReferenz = mv_Markers(mv_ICCIndex(j))
					Dim SeqPos As Long = segment.EntryPoint + 2
					SeqPos += 12
					mv_IOFile.Seek(SeqPos, System.IO.SeekOrigin.Begin)
					Dim CurrentMarker As Integer = mv_IOFile.ReadByte()
					Dim TotalMarkers As Integer = mv_IOFile.ReadByte()
					If TotalMarkers > Blocks.Length OrElse CurrentMarker < 1 OrElse CurrentMarker > Blocks.Length Then Return Nothing
					Dim Length As Integer = (segment.Length - 16)
					Dim Buffer(Length - 1) As Byte
					mv_IOFile.Read(Buffer, 0, Length)
					Blocks(CurrentMarker - 1) = New Binary(Buffer, "OŌ", "", BinaryCharSet.Default, -1)
				Next
				For k As Integer = 0 To Blocks.GetUpperBound(0)
					If Blocks(k) Is Nothing Then Return Nothing
				Next
				' Blocks(0) is a fresh Binary built in this call, so appending to it alters no
				' stored state.
				Dim Result As Binary = Blocks(0)
				For i As Integer = 1 To Blocks.GetUpperBound(0)
					Result.Add(Blocks(i))
				Next
				Return Result
			End Get
			Set(value As Binary)
			End Set
		End Property
		
		''' <summary>
		''' Uses the same block walk as HasIPTC and returns a copy of the data of the first block
		''' with id 1028. An out-of-range size or a copy failure gives Nothing.
		''' </summary>
		Public Property IPTCData As Binary Implements MetaPicture.IPTCData
		Get
			' Iterating through all data blocks containing IPTC tags
			If Not Me.HasIPTC() Then Return Nothing
			Dim mValue As Binary
			Dim conv As New MConvert, dbRes As Integer = 0
			Dim mr As JPEG_MarkerReferenz = mv_Markers(mv_IPTCIndex)
			Dim buffer(mr.Length - 3) As Byte
			mv_IOFile.Seek((mr.EntryPoint + 2), System.IO.SeekOrigin.Begin)
			mv_IOFile.Read(buffer, 0, (mr.Length - 2))
			Dim j As Integer = 14
			Dim lLength As Integer = buffer.GetUpperBound(0)
			Do While j + 6 <= lLength
				If System.Text.Encoding.Default.GetString(buffer, j, 4) = "<Łɋ͌" Then
					If conv.getUShort(buffer, (j + 4)) = 1028 Then
						j = (j + 6)
						dbRes = buffer(j)
						j += (1 + dbRes)
						If (dbRes And 1) = 0 Then j += 1
						If j + 4 > buffer.Length Then Return Nothing
						Dim lSize As Long = CLng(conv.getUInteger(buffer, j))
						j += 4
						If lSize > buffer.Length - j Then Return Nothing
						dbRes = CInt(lSize)
						Dim bytRes(dbRes - 1) As Byte
						Try
							Array.Copy(buffer, j, bytRes, 0, dbRes)
							mValue = New Binary(bytRes, "OŌ", "Mœɖ͂", BinaryCharSet.Default, -1)
						Catch
							mValue = Nothing
						End Try
						Return mValue
					Else
						j = (j + 6)
						dbRes = buffer(j)
						j += (1 + dbRes)
						If (dbRes And 1) = 0 Then j += 1
						If j + 4 > buffer.Length Then Exit Do
						Dim lRes As Long = CLng(conv.getUInteger(buffer, j))
						j += 4
						If lRes > buffer.Length - j Then Exit Do
						dbRes = CInt(lRes)
						j += dbRes
						If (j And 1) = 1 Then j += 1
					End If
				Else
					Exit Do
				End If
			Loop
			buffer = Nothing
			Return Nothing
		End Get
		Set(value As Binary)
		End Set
		End Property
		#End Region
		
		#Region "Image-Propertie"
		
		''' <summary>
		''' Returns 1 when there is no Exif segment, otherwise the value from the Exif TIFF data.
		''' </summary>
		Public Function Orientation() As Integer Implements MetaPicture.Orientation
			If Not Me.HasExif() Then Return 1
			Return mv_Tiff.Orientation()
		End Function
		
		''' <summary>
		''' Width and Height come from the last SOF header parsed and are 0 before a completed scan.
		''' </summary>
		Public Function Width() As Integer Implements MetaPicture.Width
			If mv_Init Then
				Return SOF.Width
			End If
			Return 0
		End Function
		
		Public Function Height() As Integer Implements MetaPicture.Height
			If mv_Init Then
				Return SOF.Height
			End If
			Return 0
		End Function
		
		Public Function Sampling() As String
			If mv_Init Then
				Return SOF.Sampling()
			End If
			Return ""
		End Function
		
		Public Function JPEGType() As String
			If mv_Init Then
				Return SOF.CompressionName()
			End If
			Return ""
		End Function
		
		#End Region
		
		#Region "Dispose"
		
		''' <summary>
		''' Closes the stream even when a caller supplied it, and swallows any close error. Disposed
		''' is set and mv_Init cleared even when disposing is False.
		''' </summary>
		Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
			If Not Me.Disposed Then
				If disposing Then
					If (Not (mv_IOFile) Is Nothing) Then
						Try
							mv_IOFile.Close()
							mv_IOFile.Dispose()
						Catch ex As System.NullReferenceException
						Catch ex As Exception
						End Try
					End If
					mv_Markers.Clear()
					mv_Markers = Nothing
					mv_Tiff = Nothing
					mv_ThumbData = Nothing
					Me.[Error] = Nothing
				End If
			End If
			Me.Disposed = True
			mv_Init = False
		End Sub
		
		''' <summary>
		''' Throws ObjectDisposedException once Dispose has run.
		''' </summary>
		Private Sub CheckDisposed()
			If Me.Disposed Then Throw New System.ObjectDisposedException(Me.GetType().Name, "")
		End Sub
		
		Public Overloads Sub Dispose() Implements IDisposable.Dispose
			Me.Dispose(True)
			GC.SuppressFinalize(Me)
		End Sub
		#End Region
		
		''' <summary>
		''' Prefers the JFIF APP0 segment and reads the first 14 body bytes after its length field
		''' into App0. Its unit is mapped to a DPIUnit and its resolutions are taken as whole
		''' numbers. Without JFIF it falls back to the Exif DPI, and otherwise it returns Nothing.
		''' </summary>
		Public Property DPI() As RenraRia.Picture.DPI Implements MetaPicture.DPI
			Get
				Dim result As New Global.RenraRia.Picture.DPI()
				If mv_JFIFIndex > -1 Then
					Dim header(13) As Byte
					mv_IOFile.Position = mv_Markers(mv_JFIFIndex).EntryPoint + 2
					mv_IOFile.Read(header, 0, 14)
					Dim bin As New Binary(header, "OŌ", "", BinaryCharSet.Default, -1)
					Dim oApp0 As New App0(bin)
					Select Case oApp0.Units
						Case Global.RenraRia.Picture.App0_DensityUnits.Neu1
							result.Unit = Global.RenraRia.Picture.DPIUnit.Unit
						Case Global.RenraRia.Picture.App0_DensityUnits.DPI
							result.Unit = Global.RenraRia.Picture.DPIUnit.DPI
						Case Global.RenraRia.Picture.App0_DensityUnits.DPCM
							result.Unit = Global.RenraRia.Picture.DPIUnit.DPCM
						Case Else
							result.Unit = Global.RenraRia.Picture.DPIUnit.Unknown
					End Select
					result.XResolution = New Bruch_INT(CInt(oApp0.XResolution))
					result.YResolution = New Bruch_INT(CInt(oApp0.YResolution))
					Return result
				End If
				If mv_Tiff IsNot Nothing Then
					Return mv_Tiff.DPI
				End If
				Return Nothing
			End Get
			Set(value As Global.RenraRia.Picture.DPI)
			End Set
		End Property
		
		''' <summary>
		''' Receives the errors raised by the constructor and ReadMarkers; Dispose sets it to
		''' Nothing.
		''' </summary>
		Public [Error] As ErrorContainer = New ErrorContainer("")
	End Class
	
End Namespace
