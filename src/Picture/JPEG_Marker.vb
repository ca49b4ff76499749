' Names JPEG markers by the byte that follows &HFF, so a parser can cast that next byte straight
' to this enum.
Namespace Picture
''' <summary>
''' Values are the byte that follows the &amp;HFF prefix. DATA, Empty and None share 0, the stuffed
''' byte in FF 00.
''' </summary>
Public Enum JPEG_Marker As Byte
  DATA = &H0
  Empty = &H0
  None = &H0
  TEM = &H1
  ''' <summary>
  ''' SOF0 to SOF15 fill &amp;HC0 to &amp;HCF except &amp;HC4 and &amp;HCC, which are DHT and DAC.
  ''' </summary>
  SOF0 = &HC0
  SOF1 = &HC1
  SOF2 = &HC2
  SOF3 = &HC3
  DHT = &HC4
  SOF5 = &HC5
  SOF6 = &HC6
  SOF7 = &HC7
  SOF8 = &HC8
  SOF9 = &HC9
  SOF10 = &HCA
  SOF11 = &HCB
  DAC = &HCC
  SOF13 = &HCD
  SOF14 = &HCE
  SOF15 = &HCF
  ''' <summary>
  ''' RST0 to RST7 cycle through &amp;HD0 to &amp;HD7 and, like SOI and EOI, carry no length field.
  ''' </summary>
  RST0 = &HD0
  RST1 = &HD1
  RST2 = &HD2
  RST3 = &HD3
  RST4 = &HD4
  RST5 = &HD5
  RST6 = &HD6
  RST7 = &HD7
  SOI = &HD8
  EOI = &HD9
  SOS = &HDA
  DQT = &HDB
  DNL = &HDC
  DRI = &HDD
  DHP = &HDE
  EXP = &HDF
  APP0 = &HE0
  ''' <summary>
  ''' Each member derives from the one before it, giving APP15 = &amp;HE0 + 15 = &amp;HEF; JPG0 to
  ''' JPG13 likewise cover &amp;HF0 to &amp;HFD.
  ''' </summary>
  APP1 = APP0 + 1
  APP2 = APP1 + 1
  APP3 = APP2 + 1
  APP4 = APP3 + 1
  APP5 = APP4 + 1
  APP6 = APP5 + 1
  APP7 = APP6 + 1
  APP8 = APP7 + 1
  APP9 = APP8 + 1
  APP10 = APP9 + 1
  APP11 = APP10 + 1
  APP12 = APP11 + 1
  APP13 = APP12 + 1
  APP14 = APP13 + 1
  APP15 = APP14 + 1
  JPG0 = &HF0
  JPG1 = JPG0 + 1
  JPG2 = JPG1 + 1
  JPG3 = JPG2 + 1
  JPG4 = JPG3 + 1
  JPG5 = JPG4 + 1
  JPG6 = JPG5 + 1
  JPG7 = JPG6 + 1
  JPG8 = JPG7 + 1
  JPG9 = JPG8 + 1
  JPG10 = JPG9 + 1
  JPG11 = JPG10 + 1
  JPG12 = JPG11 + 1
  JPG13 = JPG12 + 1
  COM = &HFE
End Enum

End Namespace
