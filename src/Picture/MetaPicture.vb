' Contract for images that expose size, orientation and DPI, report whether Exif, IPTC and ICC
' data are present, and carry the IPTC and ICC payloads as Binary.
Namespace Picture
Public Interface MetaPicture
  Function Init() As Boolean
  Function Width() As Integer
  Function Height() As Integer
  Function Orientation() As Integer
  Function HasExif() As Boolean
  Function HasIPTC() As Boolean
  Function HasICC() As Boolean
  Property ICCData() As Binary
  Property IPTCData() As Binary
  Property DPI() As DPI
End Interface
End Namespace
