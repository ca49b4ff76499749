' Decodes the fixed part of a JPEG start-of-frame payload: sample precision, image height and
' width, component count, and the sampling-factor byte of up to three components. Offsets follow
' the frame header layout, where three bytes per component start at offset 6 and the sampling byte
' is the second of them. Sampling turns the first component's byte into a chroma-subsampling
' label.
Namespace Picture
Public Class SOFx
  Public Compression As JPEG_Marker
  Public DataPrecision As Byte
  Public Width As UInt16
  Public Height As UInt16
  Public Components As Byte
  Public YSampling As SubSampling
  Public CbSampling As SubSampling
  Public CrSampling As SubSampling

#Region "Constructoren"
  ''' <summary>
  ''' An empty payload leaves every field at its default, including Compression. Height comes before
  ''' width in the header.
  ''' </summary>
  Public Sub New(ByVal Compression As JPEG_Marker, ByVal Data As Binary)
    If Data.Count > 0 Then
      Me.Compression = Compression
      DataPrecision = Data.getByte(0)
      Height = Data.getUShort(1)
      Width = Data.getUShort(3)
      Components = Data.getByte(5)
      YSampling = CType(Data.getByte(7), SubSampling)
      ' Components that are not present keep the default sampling value.
      If Components > 1 Then CbSampling = CType(Data.getByte(10), SubSampling)
      If Components > 2 Then CrSampling = CType(Data.getByte(13), SubSampling)
    End If
  End Sub
#End Region

#Region "Methoden"
  Public Function Sampling() As String
    Select Case YSampling
      Case SubSampling.Sampling_4_4_4 : Return "4:4:4"
      Case SubSampling.Sampling_4_4_0 : Return "4:4:0"
      Case SubSampling.Sampling_4_4_1 : Return "4:4:1"
      Case SubSampling.Sampling_4_2_2 : Return "4:2:2"
      Case SubSampling.Sampling_4_2_0 : Return "4:2:0"
      Case SubSampling.Sampling_4_2_1 : Return "4:2:1"
      Case SubSampling.Sampling_4_1_1 : Return "4:1:1"
      Case SubSampling.Sampling_4_1_0 : Return "4:1:0"
    End Select
    ' Unlisted values become an underscore followed by the value as three decimal digits, so 33
    ' gives "_033".
    Return "_" + CByte(YSampling).ToString("000")
  End Function

  Public Function CompressionName() As String
    Select Case Compression
      Case JPEG_Marker.SOF0 : Return ""
      Case JPEG_Marker.SOF1 : Return ""
      Case JPEG_Marker.SOF2 : Return ""
      Case JPEG_Marker.SOF3 : Return ""
      Case JPEG_Marker.SOF5 : Return ""
      Case JPEG_Marker.SOF6 : Return ""
      Case JPEG_Marker.SOF7 : Return ""
      Case JPEG_Marker.SOF8 : Return ""
      Case JPEG_Marker.SOF9 : Return ""
      Case JPEG_Marker.SOF10 : Return ""
      Case JPEG_Marker.SOF11 : Return ""
      Case JPEG_Marker.SOF13 : Return ""
      Case JPEG_Marker.SOF14 : Return ""
      Case JPEG_Marker.SOF15 : Return ""
    End Select
    Return ""
  End Function
#End Region
End Class
End Namespace
