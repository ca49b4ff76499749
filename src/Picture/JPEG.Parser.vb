Namespace Picture

	Partial Public Class JPEG

		''' <summary>APP1 Exif identifier; also the IDName of the Exif Tiff.</summary>
		Private Const cExifEXIF As String = "Exif"
		''' <summary>APP1 XMP identifier.</summary>
		Private Const cNewXMPID As String = "http://ns.adobe.com/xap/1.0/"
		''' <summary>The 8BIM resource id of IPTC (&amp;H0404) as hex text.</summary>
		Private Const cAdobeID As String = "0404"
		''' <summary>Byte order of JPEG segment data: big-endian, as the file format writes its numbers.</summary>
		Private Const cTypeUNSIGNED_INTEL As String = "BigEndian"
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

		''' <summary>
		''' Splits the JPEG bytes into markers. Shell: filled by the issue "Read and write JPEG and TIFF".
		''' </summary>
		Private Sub cs(ByVal source As Binary)
			Throw New NotImplementedException()
		End Sub

	End Class

End Namespace
