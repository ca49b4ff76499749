' Names date and time formats: Standard, plus IPTC, Exif and XMP variants.
Namespace Dialog.Routinen.TimeBasics
Public Enum DateTimeType
  Standard
  IPTCDate
  IPTCTime
  ExifDateTime
  XMPDate
  XMPDateTime
  XMPDateTimeZ
  XMPFull
  XMPStandard
End Enum
End Namespace
