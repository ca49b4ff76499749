' Parses and rebuilds the payload of a JFIF APP0 segment: either the plain JFIF header with an
' optional RGB thumbnail, or the JFXX extension carrying a JPEG, palettized or RGB thumbnail. The
' constructor reads fields at fixed offsets from a big-endian Binary. Length and Data write them
' back at the same offsets, so all three must change together. ExtensionCode ties them together: 0
' selects the JFIF header layout, and 16, 17 or 19 select an extension layout. App0Names holds the
' two identifiers compared at offset 0.
Namespace Picture
Public Class App0
  Public ID As String = JPEG_Name_APP0
  Public VersionMajor As Byte = 1
  Public VersionMinor As Byte = 2
  Public Units As Byte = 1
  Public XResolution As UInt16 = 1
  Public YResolution As UInt16 = 1
  Public ThumbWidth As UInt16 = 0
  Public ThumbHeight As UInt16 = 0
  Public ThumbData As Binary
  Public ExtensionCode As Byte = 0

  ''' <summary>
  ''' Only its ByteOrder is used, to set the byte order of the buffer that Data builds.
  ''' </summary>
  Private mv_oConvertM As New MConvert

#Region "Constructoren"
  ''' <summary>
  ''' Data is passed ByRef, and its ByteOrder is switched to big-endian on the caller's object. With
  ''' fewer than 14 bytes nothing changes; with an identifier that is neither JFIF nor JFXX only ID
  ''' changes. In both cases ThumbData stays Nothing, and only a Nothing argument gives an empty
  ''' ThumbData.
  ''' </summary>
  Public Sub New(Optional ByRef Data As Binary = Nothing)
    If Data Is Nothing = False Then
      Data.ByteOrder = ByteOrderEnum.bigEndian
      If Data.Count >= 14 Then
        ID = Data.getASCIIZ(0, 0)
        If ID = JPEG_Name_APP0 Then
          VersionMajor = Data.getByte(5)
          VersionMinor = Data.getByte(6)
          Units = Data.getByte(7)
          XResolution = Data.getUShort(8)
          YResolution = Data.getUShort(10)
          ' Thumbnail sizes are read as single bytes, so each is at most 255 even though the
          ' fields are UInt16.
          ThumbWidth = Data.getByte(12)
          ThumbHeight = Data.getByte(13)
          If Data.Count > 14 Then
            ThumbData = Data.getSubBinary(14)
          Else
            ThumbData = New Binary
          End If
        ElseIf ID = JPEG_Name_APP0_Extension Then
          ExtensionCode = Data.getByte(5)
          Select Case ExtensionCode
            Case 16 '0x10 Thumbnail coded using JPEG
              ThumbData = Data.getSubBinary(6)
              ' The thumbnail is parsed as a JPEG of its own only to take its width and height.
              Dim tjpeg As New JPEG(ThumbData)
              ThumbWidth = CType(tjpeg.Width, UInt16)
              ThumbHeight = CType(tjpeg.Height, UInt16)
              tjpeg = Nothing
            Case 17 '0x11 Thumbnail coded using 1 byte/pixel (monochrome)
              ThumbWidth = Data.getByte(6)
              ThumbHeight = Data.getByte(7)
              ThumbData = Data.getSubBinary(8)
              ' A 768-byte palette of 256 RGB entries precedes one index byte per pixel, so a 10 x
              ' 10 thumbnail expects 868 bytes.
              Dim length As Integer = 256 * 3 + ThumbWidth * ThumbHeight
              ' When the remaining bytes match the expected length exactly, the resize below is
              ' skipped.
              If ThumbData.Count = length Then Exit Sub
              ThumbData.Resize(length - 1)
            Case 19 '0x13 Thumbnail coded using 3 bytes/pixel (24-bit direct colour)
              ThumbWidth = Data.getByte(6)
              ThumbHeight = Data.getByte(7)
              ThumbData = Data.getSubBinary(8)
              ' Three bytes per pixel, so a 20 x 10 thumbnail expects 600 bytes.
              Dim length As Integer = ThumbWidth * ThumbHeight * 3
              If ThumbData.Count = length Then Exit Sub
              ThumbData.Resize(length - 1)
          End Select
        End If
      End If
    Else
      ThumbData = New Binary
    End If
  End Sub
#End Region

#Region "Methoden"
  Public Function Data() As Binary
    ' The buffer is pre-sized by Length and filled at the offsets the constructor reads; for an
    ' ExtensionCode other than 0, 16, 17 or 19 it stays empty.
    Dim r As New Binary(Nothing, mv_oConvertM.ByteOrder)
    r.Resize(Length)
    Select Case ExtensionCode
      Case Is = 0
        r.setString(0, JPEG_Name_APP0)
        ' Nothing converts to byte 0, the terminator after the four-letter identifier.
        r.setByte(4, Nothing)
        r.setByte(5, VersionMajor)
        r.setByte(6, VersionMinor)
        r.setByte(7, Units)
        r.setUShort(8, XResolution)
        r.setUShort(10, YResolution)
        r.setByte(12, ThumbWidth)
        r.setByte(13, ThumbHeight)
        ' Thumbnail pixels are copied only when both dimensions are non-zero; otherwise the
        ' payload ends after byte 13.
        If ThumbWidth > 0 AndAlso ThumbHeight > 0 Then r.setByteArray(14, ThumbData.getByteArray())
      Case Is = 16
        r.setString(0, JPEG_Name_APP0_Extension)
        r.setByte(4, Nothing)
        r.setByte(5, ExtensionCode)
        r.setByteArray(6, ThumbData.getByteArray)
      Case Is = 17 ' Das ist noch unsicher, da mir kein Bild vorliegt!
        r.setString(0, JPEG_Name_APP0_Extension)
        r.setByte(4, Nothing)
        r.setByte(5, ExtensionCode)
        r.setByte(6, ThumbWidth)
        r.setByte(7, ThumbHeight)
        r.setByteArray(8, ThumbData.getByteArray)
      Case Is = 19 ' Das ist noch unsicher, da mir kein Bild vorliegt!
        r.setString(0, JPEG_Name_APP0_Extension)
        r.setByte(4, Nothing)
        r.setByte(5, ExtensionCode)
        r.setByte(6, ThumbWidth)
        r.setByte(7, ThumbHeight)
        r.setByteArray(8, ThumbData.getByteArray)
    End Select
    Return r
  End Function

  Public Function Length() As Integer
    Select Case ExtensionCode
      ' Fixed 14-byte header plus 3 bytes per pixel, so a 16 x 8 thumbnail gives 14 + 384 = 398.
      Case Is = 0 : Return 14 + ThumbWidth * ThumbHeight * 3
      Case Is = 16 : Return 6 + ThumbData.Count
      Case Is = 17 ' Das ist noch unsicher, da mir kein Bild vorliegt!
        ' Identifier, terminator, code and two size bytes make 8, then the 768-byte palette, then
        ' one byte per pixel.
        Return 8 + 256 * 3 + ThumbWidth * ThumbHeight
      Case Is = 19 ' Das ist noch unsicher, da mir kein Bild vorliegt!
        Return 8 + 3 * ThumbWidth * ThumbHeight
    End Select
    ' Any other ExtensionCode has no known layout and yields an empty payload.
    Return 0
  End Function
#End Region
End Class

''' <summary>
''' Identifiers of the JFIF APP0 segment and of its extension segment.
''' </summary>
Public Module App0Names
  Public Const JPEG_Name_APP0 As String = "JFIF"
  Public Const JPEG_Name_APP0_Extension As String = "JFXX"
End Module

''' <summary>
''' Byte-order names that Binary.ByteOrder accepts.
''' </summary>
Public Class ByteOrderEnum
  Public Const bigEndian As String = "BigEndian"
End Class

''' <summary>
''' The JFIF density-unit byte.
''' </summary>
Public Enum App0_DensityUnits As Byte
  Neu1 = 0
  DPI = 1
  DPCM = 2
End Enum
End Namespace
