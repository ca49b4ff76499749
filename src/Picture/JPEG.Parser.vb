Namespace Picture

	Partial Public Class JPEG

		''' <summary>APP1 Exif identifier; also the IDName of the Exif Tiff.</summary>
		Private Const cExifEXIF As String = "Exif"
		''' <summary>APP1 XMP identifier.</summary>
		Private Const cNewXMPID As String = "http://ns.adobe.com/xap/1.0/"
		''' <summary>The 8BIM resource id of IPTC (&amp;H0404) as hex text.</summary>
		Private Const cAdobeID As String = "0404"
		''' <summary>Byte order of JPEG segment data: big-endian, as the file format writes its numbers.</summary>
		Private Const cBigEndian As String = "BigEndian"
		''' <summary>Byte order of new Exif and MPF Tiffs.</summary>
		Private Const cNewMotorolaTiff As String = "MM"
		''' <summary>Marker names of the SOFn segments begin so.</summary>
		Private Const cSearchFrameMarker As String = "SOF"
		''' <summary>Start of the message for a subsampling that cannot be written.</summary>
		Private Const cNoSubSampling As String = "Subsampling not supported ("
		''' <summary>APP2 MPF identifier.</summary>
		Private Const cMPOID As String = "MPF" & ChrW(0)
		''' <summary>IDName of the MPF Tiff.</summary>
		Private Const cExifMPFMakerNote As String = "MPF"
		''' <summary>MPF version.</summary>
		Private Const cMPFVersionNew As String = "0100"
		''' <summary>IDName of the stereo (SSI) Tiff.</summary>
		Private Const cSsiEXIF As String = "StiM"

		''' <summary>APP2 identifier of an ICC profile chunk.</summary>
		Private Const cICCID As String = "ICC_PROFILE"
		''' <summary>APP3 identifier of a JPS stereo image.</summary>
		Private Const cJPSID As String = "_JPSJPS_"

		''' <summary>
		''' Zerlegt die JPEG-Daten in Marker: SOI, jedes Segment ohne Längenfeld, nach jedem SOS die
		''' Bilddaten als DATA (RSTn und FF 00 bleiben darin), EOI. Die Bilder, die die MPF-Einträge
		''' nennen, werden als _MPOJPEGs gelesen.
		''' </summary>
		Private Sub Parse(ByVal source As Binary)
			Dim p, length, start, mpfStart As Integer
			Dim count As Integer = source.Count
			Dim marker As JPEG_Marker
			Dim segment As JPEGMarker
			Dim entries As Binary

			If count < 4 OrElse source.getByte(0) <> 255 OrElse source.getByte(1) <> JPEG_Marker.SOI Then Return
			mv_aMarkers.Add(New JPEGMarker(JPEG_Marker.SOI, New Binary(Nothing, cBigEndian, "", BinaryCharSet.Default, -1)))
			p = 2
			Do While p + 1 < count AndAlso source.getByte(p) = 255
				marker = CType(source.getByte(p + 1), JPEG_Marker)
				p += 2
				Select Case marker
					Case CType(255, JPEG_Marker) 'Füllbyte
						p -= 1
						Continue Do
					Case JPEG_Marker.EOI
						mv_aMarkers.Add(New JPEGMarker(JPEG_Marker.EOI, New Binary(Nothing, cBigEndian, "", BinaryCharSet.Default, -1)))
						Exit Do
					Case JPEG_Marker.TEM, JPEG_Marker.RST0 To JPEG_Marker.RST7
						Continue Do
				End Select
				If p + 1 >= count Then Exit Do
				length = source.getByte(p) * 256 + source.getByte(p + 1)
				If length < 2 OrElse p + length > count Then Exit Do
				segment = New JPEGMarker(marker, source.getSubBinary(p + 2, length - 2, cBigEndian, Nothing))
				mv_aMarkers.Add(segment)
				p += length
				Select Case marker
					Case JPEG_Marker.SOF0 To JPEG_Marker.SOF3, JPEG_Marker.SOF5 To JPEG_Marker.SOF7, JPEG_Marker.SOF9 To JPEG_Marker.SOF11, JPEG_Marker.SOF13 To JPEG_Marker.SOF15
						If mv_oSOF Is Nothing Then
							mv_oSOF = New SOFx(marker, segment.Data)
							_SubSampling = mv_oSOF.YSampling
						End If
					Case JPEG_Marker.APP0
						If segment.Data.getString(0, 5) = JPEG_Name_APP0_Extension & ChrW(0) Then
							Select Case segment.Data.getByte(5)
								Case 16 : mv_tThumbnail = ThumbType.JPEG
								Case 17 : mv_tThumbnail = ThumbType.Palette
								Case 19 : mv_tThumbnail = ThumbType.RGB
							End Select
						End If
					Case JPEG_Marker.APP1
						If mv_Tiff Is Nothing AndAlso cExifEXIF.Equals(segment.Data.getASCIIZ(0, 0), StringComparison.OrdinalIgnoreCase) Then ReadExifMarker(segment)
					Case JPEG_Marker.APP2
						If segment.Data.getASCIIZ(0, 0) = cICCID Then _ICCExists = True
						If _MPOMarker Is Nothing AndAlso segment.Data.getString(0, 4) = cMPOID Then
							_MPOMarker = segment
							mpfStart = p - length + 6
							_MPF = New Tiff(segment.Data.getSubBinary(4, -1, "", Nothing), 42, cExifMPFMakerNote, True, Nothing, Nothing, Nothing)
							_MPF.IsMakerNotes = True
							If _MPF.Init() AndAlso _MPF.Pages() > 0 Then
								'Data schreibt die MPF-Struktur hinter die Kennung
								segment.Data = New Binary(cMPOID, cBigEndian, "", BinaryCharSet.Default, -1)
								If _MPF.Page(0).TagExists(ExifTag.MPFEntry) Then
									entries = New Binary(_MPF.Page(0).Tag(ExifTag.MPFEntry).Value, _MPF.ByteOrder, "", BinaryCharSet.Default, -1)
									start = 0
									Do While start + 16 <= entries.Count
										_MPEntries.Add(New MPEntry(entries, start))
									Loop
								End If
							Else
								_MPF = Nothing
							End If
						End If
					Case JPEG_Marker.APP3
						If segment.Data.getString(0, 4) = cSsiEXIF Then _StimMarker = segment
						If segment.Data.getString(0, 8) = cJPSID Then _JPSMarker = segment
					Case JPEG_Marker.SOS
						'Bilddaten bis zum nächsten Marker außer FF 00 und RSTn
						start = p
						Do While p + 1 < count
							If source.getByte(p) = 255 Then
								Select Case source.getByte(p + 1)
									Case 0, JPEG_Marker.RST0 To JPEG_Marker.RST7
									Case Else : Exit Do
								End Select
							End If
							p += 1
						Loop
						If p + 1 >= count Then p = count
						mv_aMarkers.Add(New JPEGMarker(JPEG_Marker.DATA, source.getSubBinary(start, p - start, cBigEndian, Nothing)))
				End Select
			Loop

			If _MPEntries.Count > 0 Then
				_MPOJPEGs.Add(Me)
				For i As Integer = 1 To _MPEntries.Count - 1
					With _MPEntries(i)
						_MPOJPEGs.Add(New JPEG(source.getSubBinary(mpfStart + .ImageOffset, .ImageSize, cBigEndian, Nothing)))
					End With
				Next
			End If
			mv_bInit = mv_oSOF IsNot Nothing
		End Sub

	End Class

End Namespace
