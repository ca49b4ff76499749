Namespace Picture
''' <summary>
''' Field type codes. Sizes: 1 byte for BYTE, ASCIIZ, SBYTE and UNDEFINED; 2 for SHORT and SSHORT; 4
''' for LONG, SLONG, FLOAT and SUBIFD; 8 for RATIONAL, SRATIONAL and DOUBLE.
''' </summary>
Public Enum TIFF_IFDType As UShort
  ''' <summary>
  ''' Unknown and Empty share 0, which is not a valid field type.
  ''' </summary>
  Unknown = 0
  Empty = 0
  [BYTE] = 1
  ASCIIZ = 2
  ''' <summary>
  ''' A value of up to 4 bytes sits in the entry itself; otherwise the entry holds an offset. 3
  ''' SHORTs take 6 bytes, so they are stored by offset.
  ''' </summary>
  [SHORT] = 3
  [LONG] = 4
  ''' <summary>
  ''' A RATIONAL is two LONGs, numerator then denominator, so even a single one is stored by offset.
  ''' </summary>
  RATIONAL = 5
  [SBYTE] = 6
  UNDEFINED = 7
  SSHORT = 8
  SLONG = 9
  SRATIONAL = 10
  FLOAT = 11
  [DOUBLE] = 12
  SUBIFD = 13
End Enum
#Region "Compression"
''' <summary>
''' TIFF - Struktur
''' </summary>
''' <remarks>
''' Bild-Kompression
''' </remarks>
Public Enum TIFF_Compression As UShort
  ''' <summary>
  ''' Keine Kompression
  ''' </summary>
  None = 1
  ''' <summary>
  ''' CCITT 1D
  ''' </summary>
  ''' <remarks>
  ''' RLE-verlustfrei
  ''' </remarks>
  CCITTRLE = 2
  ''' <summary>
  ''' CCITT_T4/CCITT_Fax3 and CCITT_T6/CCITT_Fax4 are alias pairs; ToString returns only one name
  ''' for each value.
  ''' </summary>
  CCITT_T4 = 3
  ''' <summary>
  ''' CCITT 1D-Kodierung
  ''' </summary>
  ''' <remarks>
  ''' Modifiziertes Huffmann-nach CCITT-T4-Standard
  ''' </remarks>
  CCITT_Fax3 = 3
  CCITT_T6 = 4
  ''' <summary>
  ''' Modifizierte CCITT T6 2D-Kodierung, verlustfrei
  ''' </summary>
  CCITT_Fax4 = 4
  LZW = 5
  ''' <summary>
  ''' Thumbnail oder JPEG-Kodierung Alt (diese ist konstruktionsbedingt unsymmetisch)
  ''' </summary>
  ''' <remarks>
  ''' JPEG in JFIF-Format
  ''' </remarks>
  ThumbJpeg = 6
  ''' <summary>
  ''' JPEG in JFIF-Format
  ''' </summary>
  OldJpeg = 6
  ''' <summary>
  ''' Thumbnail oder JPEG-Kodierung (diese ist länger kodiert, daher höherer Wert)
  ''' </summary>
  Jpeg = 7
  ''' <remarks>
  ''' NeXt 2-Bit, RLE-verlustfrei
  ''' </remarks>
  [Next] = &H7FFE
  ''' <summary>
  ''' In decimal, &amp;H8003 is 32771, PackBits (&amp;H8005) is 32773, and Next (&amp;H7FFE) is
  ''' 32766.
  ''' </summary>
  CCITT_RLEW = &H8003
  ''' <remarks>
  ''' Macintosh, RLE-verlustfrei
  ''' </remarks>
  PackBits = &H8005
  ThunderScan = &H8029
  ''' <summary>
  ''' IT8 CT Padded
  ''' </summary>
  IT8CTPAD = &H807F
  ''' <summary>
  ''' IT8-Linework RLE
  ''' </summary>
  IT8LW = &H8080
  ''' <summary>
  ''' IT8-Monochrome Picture
  ''' </summary>
  IT8MP = &H8081
  ''' <summary>
  ''' IT8 Binary Lineart
  ''' </summary>
  IT8BL = &H8082
  ''' <remarks>
  ''' PixarFilm, LZW-kodiert, verlustfrei
  ''' </remarks>
  PIXARFilm = &H808C
  ''' <remarks>
  ''' PixarLog, lzw-kodiert, verlustfrei
  ''' </remarks>
  PIXARLog = &H808D
  ''' <remarks>
  ''' Deflateerweiterung
  ''' </remarks>
  Deflate = &H80B2
  ''' <remarks>
  ''' Deflateerweiterung, verlustfrei
  ''' </remarks>
  Adobe_Deflate = &H8
  ''' <remarks>
  ''' Kodak-DCS
  ''' </remarks>
  DCS = &H80B3
  ''' <remarks>
  ''' Kodierung im JBIG-Format
  ''' </remarks>
  JBIG = &H8765
  ''' <remarks>
  ''' Short 32bit, luv (u'/v') verlustbehaftet, sehr kleine Datei
  ''' </remarks>
  SGILog = &H8774
  ''' <remarks>
  ''' Long 24bit, kleine LUV-Datei, verlustbehaftet
  ''' </remarks>
  SGILog24 = &H8775
  ''' <remarks>
  ''' JPEG 2000
  ''' </remarks>
  JP2000 = &H8798
End Enum
#End Region
#Region "PhotoMetric"
''' <summary>
''' Photometrische Interpretierung der Bilddaten
''' </summary>
Public Enum TIFF_PhotoMetricInterpretation As UShort
  ''' <summary>
  ''' Die minimalste Wertigkeit wird als weiß definiert
  ''' </summary>
  WhiteIsNull = 0
  ''' <summary>
  ''' Die minimalste Wertigkeit wird als schwarz definiert
  ''' </summary>
  BlackIsNull
  ''' <summary>
  ''' RGB (Additive)
  ''' </summary>
  RGB
  ''' <summary>
  ''' Farbpalette
  ''' </summary>
  Palette
  ''' <summary>
  ''' Lochkarte, auf 1 Bit zurückgeführte Farbinformation
  ''' </summary>
  Mask
  ''' <summary>
  ''' RGB (Subtraktiv)
  ''' </summary>
  Separated
  ''' <summary>
  ''' YCbCr Farben, Luminanz und Chrominanz
  ''' </summary>
  YcBCr = 6
  ''' <summary>
  ''' CIE-Lab senkrechter Farbraum
  ''' </summary>
  CieLab = 8
  ''' <summary>
  ''' CIE-Lab mit ICC Farbprofil (ICC-Farbprofil im Tag 34675 mit gespeichert )
  ''' </summary>
  ICCLab
  ''' <summary>
  ''' ICCLab and ITULab take the implicit values 9 and 10 after CieLab = 8; 7 is unused.
  ''' </summary>
  ITULab
  ''' <summary>
  ''' &amp;H804C is 32844, so LogLUV follows implicitly as 32845.
  ''' </summary>
  LogL = &H804C
  LogLUV
End Enum
#End Region
End Namespace
