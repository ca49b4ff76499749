' Defines numeric identifiers for TIFF and Exif metadata. ExifTag and GPSTag hold 16-bit tag
' numbers, ThumbType and ExifType name choices, and IFDPos names the directory a tag belongs to. A
' tag number alone is ambiguous: GPSTag reuses 0 to &H1E, and ExifTag gives several names to
' single values. Lookups therefore need the directory from IFDPos as well as the tag. Regions
' group tags by topic, not by value, and declaration order has no effect on the numbers. Where
' several names share a value, Enum.ToString and Enum.GetName may return any one of them.
Namespace Picture
#Region "Exif"
''' <summary>
''' Stored as UShort because a TIFF directory entry holds its tag as a 16-bit number; a raw tag read
''' from a file converts with CType even when no member names it.
''' </summary>
Public Enum ExifTag As UShort
#Region "Exif-Werte"
#Region "Image Description"
#Region "Tag - Support"
  ''' <summary>
  ''' &amp;H1 and &amp;H2 equal GPSTag.LatitudeRef and GPSTag.Latitude, so which field is meant
  ''' depends on the directory the entry was read from.
  ''' </summary>
  InterOperabilityIndex = &H1
  InterOperabilityVersion = &H2
#End Region
#Region "Metadata Choice in TIFF Version 6.0"
  NewSubfileType = &HFE
  SubfileType = &HFF
#End Region
#Region "Image data structure"
  ImageWidth = &H100
  ImageLength = &H101
  BitsPerSample = &H102
  Compression = &H103
#End Region
#Region "TIFF Version 6.0"
  PhotometricInterpretation = &H106
  Thresholding = &H107
  CellWidth = &H108
  CellLength = &H109
  FillOrder = &H10A
#End Region
  DocumentName = &H10D
  ImageDescription = &H10E
  Make = &H10F
  Model = &H110
  ''' <summary>
  ''' StripOffsets and StripByteCounts form parallel arrays: entry i of each gives the start and
  ''' byte length of strip i, so both hold the same number of entries.
  ''' </summary>
  StripOffsets = &H111
  Orientation = &H112
  SamplesPerPixel = &H115
  RowsPerStrip = &H116
  StripByteCounts = &H117
  MinSampleValue = &H118
  MaxSampleValue = &H119
  ''' <summary>
  ''' XResolution and YResolution are rationals read together with ResolutionUnit (&amp;H128), where
  ''' TIFF uses 2 for inch and 3 for centimetre. For example, 72/1 with unit 2 means 72 dpi. These
  ''' codes are not DPIUnit values, where DPI is 1 and DPCM 2.
  ''' </summary>
  XResolution = &H11A
  YResolution = &H11B
  PlanarConfiguration = &H11C
  PageName = &H11D
  XPosition = &H11E
  YPosition = &H11F
  FreeOffsets = &H120
  FreeByteCounts = &H121
  GrayResponseUnit = &H122
  GrayResponseCurve = &H123
  T4Options = &H124
  T6Options = &H125
  ResolutionUnit = &H128
  PageNumber = &H129
  TransferFunction = &H12D
  Software = &H131
  DateTime = &H132
  Artist = &H13B
  HostComputer = &H13C
  Predictor = &H13D
  WhitePoint = &H13E
  PrimaryChromaticities = &H13F
  ColorMap = &H140
  HalfToneHints = &H141
  TileWidth = &H142
  TileLength = &H143
  ''' <summary>
  ''' TileOffsets and TileByteCounts pair up the same way as the strip tags, with one entry per
  ''' tile.
  ''' </summary>
  TileOffsets = &H144
  TileByteCounts = &H145
  SubIFDS = &H14A
  InkSet = &H14C
  InkNames = &H14D
  NumberOfInks = &H14E
  DotRange = &H150
  TargetPrinter = &H151
  ExtraSamples = &H152
  SampleFormat = &H153
  SMinSampleValue = &H154
  SMaxSampleValue = &H155
  TransferRange = &H156
  ClipPath = &H157
  Indexed = &H15A
  JPEGTables = &H15B
  OPIProxy = &H15F
#End Region
#Region "Other Tags"
  JPEGProc = &H200
  ''' <summary>
  ''' JPEGInterchangeFormat holds the offset and JPEGInterchangeFormatLength the byte length of an
  ''' embedded JPEG stream, the usual place of the Exif thumbnail in IFD1.
  ''' </summary>
  JPEGInterchangeFormat = &H201
  JPEGInterchangeFormatLength = &H202
  JPEGRestartInterval = &H203
  JPEGLosslessPredictors = &H205
  JPEGPointTransforms = &H206
  JPEGQTables = &H207
  JPEGDCTables = &H208
  JPEGACTables = &H209
  YcbCrCoefficients = &H211
  YCbCrSubSampling = &H212
  YCbCrPositioning = &H213
  ReferenceBlackWhite = &H214
  XMP = &H2BC
#End Region
#Region "Image data characteristics"
#Region "Extensions to DCF standard"
  RelatedImageFileFormat = &H1000
  RelatedImageWidth = &H1001
  RelatedImageHeight = &H1002
#End Region
  Rating = &H4746
  RatingPercent = &H4749
#Region "Windows Reserved"
  MSThumbnail = &H501B
  MSThumbnailCompression = &H5023
  MSThumbnailXResolution = &H502D
  MSThumbnailYResolution = &H502E
  MSResolutionUnit = &H5030
  MSInterOperabilityIndex = &H5041
  MSInterOperabilityVersion = &H5042
#End Region
#End Region
#Region "Recording offset"
  ImageID = &H800D
  TIFF_EPCFARepeatPatternDim = &H828D
  TIFF_EPCFAPattern = &H828E
  BatteryLevel = &H828F
#End Region
  ''' <summary>
  ''' All three names carry &amp;H8298, so they compare equal, a Select Case can match only one of
  ''' them, and converting the value back to text may give any of the three.
  ''' </summary>
  Copyright = &H8298
  Copyright1 = &H8298
  Copyright2 = &H8298
#End Region
#Region "Photographic condition"
  ExposureTime = &H829A
  FNumber = &H829D
#End Region
#Region "Tag Support in Exif"
  ''' <summary>
  ''' Two different tag numbers carry the IPTC name; a lookup by one value never matches an entry
  ''' stored under the other.
  ''' </summary>
  IPTCNAA = &H83BB
  IPTCNAA2 = &H8568
  PhotoshopSettings = &H8649
#End Region
#Region "Photographic condition"
#Region "Tag Support in Exif"
  ''' <summary>
  ''' ExifIFDPointer, like GPSInfoIFDPointer and InteroperabilityIFDPointer, holds an offset to a
  ''' further directory rather than data, and the tags found there are read against that directory.
  ''' </summary>
  ExifIFDPointer = &H8769
#End Region
#Region "Color"
  ''' <summary>
  ''' &amp;H8773 is decimal 34675, the tag that the ICCLab note in TIFF_PhotoMetricInterpretation
  ''' refers to.
  ''' </summary>
  ICCProfile = &H8773
#End Region
#Region "Photographic condition"
  ExposureProgram = &H8822
#End Region
#Region "Tag Support in Exif"
  SpectralSensitivity = &H8824
  GPSInfoIFDPointer = &H8825
#End Region
#Region "Photographic condition"
  ISOSpeedRatings = &H8827
  ''' <summary>
  ''' An alias: PhotographicSensitivity has the same value as ISOSpeedRatings, &amp;H8827, so both
  ''' names stand for one tag.
  ''' </summary>
  PhotographicSensitivity = ISOSpeedRatings
  OECF = &H8828
  Interlace = &H8829
  TimeZoneOffset = &H882A
  SelfTimerMode = &H882B
  SensitivityType = &H8830
  StandardOutputSensitivity = &H8831
  RecommendedExposureIndex = &H8832
  ISOSpeed = &H8833
  ISOSpeedLatitudeyyy = &H8834
  ISOSpeedLatitudezzz = &H8835
#End Region
#Region "Image data - characteristics"
  ExifVersion = &H9000
#End Region
#Region "Photographic condition"
  DateTimeOriginal = &H9003
  DateTimeDigitized = &H9004
#End Region
#Region "Image data - characteristics"
  ComponentsConfiguration = &H9101
  CompressedBitsPerPixel = &H9102
#End Region
#Region "Photographic condition"
  ShutterSpeedValue = &H9201
  ApertureValue = &H9202
  BrightnessValue = &H9203
  ExposureBiasValue = &H9204
  MaxApertureValue = &H9205
  SubjectDistance = &H9206
  MeteringMode = &H9207
  LightSource = &H9208
  Flash = &H9209
  FocalLength = &H920A
  FlashEnergy = &H920B
#End Region
#Region "Recording offset"
  Noise = &H920D
#End Region
#Region "Characteristic information"
#Region "Camera sensor - related"
  ImageNumber = &H9211
#End Region
  SecurityClassification = &H9212
  ImageHistory = &H9213
#End Region
  SubjectArea = &H9214
#Region "TIFF/EP"
  TIFF_EPStandardID = &H9216
#End Region
  MakerNotes = &H927C
  UserComment = &H9286
#Region "Tag Support in Exif"
#Region "Image data - characteristics"
  SubsecTime = &H9290
#End Region
#Region "Photographic condition"
  SubSecTimeOriginal = &H9291
  SubSecTimeDigitized = &H9292
#End Region
  ''' <summary>
  ''' This TIFF/EP block reuses numbers from &amp;H920B to &amp;H9217. TIFF_EPFlashEnergy equals
  ''' FlashEnergy and TIFF_EPSubjectLocation equals SubjectArea, so the values &amp;H920B and
  ''' &amp;H9214 each match two names. Each tag here has an Exif counterpart &amp;H1000 higher, for
  ''' example &amp;H920E + &amp;H1000 = &amp;HA20E, which is FocalPlaneXResolution.
  ''' </summary>
  TIFF_EPFlashEnergy = &H920B
  TIFF_EPSpatialFrequencyResponse = &H920C
  TIFF_EPFocalPlaneXResolution = &H920E
  TIFF_EPFocalPlaneYResolution = &H920F
  TIFF_EPFocalPlaneResolutionUnit = &H9210
  TIFF_EPSubjectLocation = &H9214
  TIFF_EPExposureIndex = &H9215
  TIFF_EPSensingMethod = &H9217
#End Region
#Region "Tag Support in Microsoft Windows XP"
  XPTitle = &H9C9B
  XPComment = &H9C9C
  XPAuthor = &H9C9D
  XPKeyWord = &H9C9E
  XPTheme = &H9C9F
#End Region
#Region "Tag Support in Exif Interoperability"
  FlashPixVersion = &HA000
#Region "Image data - characteristics"
  ColorSpace = &HA001
#End Region
#Region "Image data structure"
  PixelXDimension = &HA002
  PixelYDimension = &HA003
#End Region
#Region "Characteristic information"
  RelatedSoundFile = &HA004
#End Region
#Region "Tag Support in Exif"
  InteroperabilityIFDPointer = &HA005
#End Region
#Region "Photographic condition"
  FlashEnergy2 = &HA20B
  SpatialFrequencyResponse = &HA20C
  FocalPlaneXResolution = &HA20E
  FocalPlaneYResolution = &HA20F
  FocalPlaneResolutionUnit = &HA210
  SubjectLocation = &HA214
  ExposureIndex = &HA215
  SensingMethod = &HA217
#End Region
#Region "Image data - characteristics"
  FileSource = &HA300
  SceneType = &HA301
  CFAPattern = &HA302
#End Region
#Region "Photographic condition"
  CustomRendered = &HA401
  ExposureMode = &HA402
  WhiteBalance = &HA403
  DigitalZoomRatio = &HA404
  FocalLengthIn35mmFilm = &HA405
  SceneCaptureType = &HA406
  GainControl = &HA407
  Contrast = &HA408
  Saturation = &HA409
  Sharpness = &HA40A
  DeviceSettingDescription = &HA40B
  SubjectDistanceRange = &HA40C
#End Region
#Region "Characteristic information"
  ImageUniqueID = &HA420
#Region "Owner information"
  CameraOwnerName = &HA430
  BodySerialNumber = &HA431
#End Region
  LensSpecification = &HA432
  LensMake = &HA433
  LensModel = &HA434
  LensSerialNumber = &HA435
#End Region
#End Region
#Region "Meta Info Text"
  Gamma = &HA500
  ''' <summary>
  ''' Multi-picture tags occupy &amp;HB000 to &amp;HB20D, with the second byte grouping them as
  ''' &amp;HB0xx, &amp;HB1xx and &amp;HB2xx.
  ''' </summary>
  MPFVersion = &HB000
  MPFNumberOfImages = &HB001
  MPFEntry = &HB002
  MPFImageUIDList = &HB003
  MPFTotalFrames = &HB004
  MPIndividualNum = &HB101
  MPPanOrientation = &HB201
  MPPanOverlap_H = &HB202
  MPPanOverlap_V = &HB203
  MPBaseViewpointNum = &HB204
  MPConvergenceAngle = &HB205
  MPBaselineLength = &HB206
  MPVerticalDivergence = &HB207
  MPAxisDistance_X = &HB208
  MPAxisDistance_Y = &HB209
  MPAxisDistance_Z = &HB20A
  MPYawAngle = &HB20B
  MPPitchAngle = &HB20C
  MPRollAngle = &HB20D
  ''' <summary>
  ''' LONG in the MP attribute IFD, written beside MPIndividualNum; it takes the tag number of
  ''' MPBaseViewpointNum.
  ''' </summary>
  MPFType = &HB204
#End Region
#Region "DNG"
  PrintIM = &HC4A5
  ''' <summary>
  ''' DNG tags run from &amp;HC612 to &amp;HC761 with gaps between them, for example nothing from
  ''' &amp;HC636 to &amp;HC659.
  ''' </summary>
  DNGVersion = &HC612
  DNGBackwardVersion = &HC613
  DNGUniqueCameraModel = &HC614
  DNGLocalizedCameraModel = &HC615
  DNGCFAPlaneColor = &HC616
  DNGCFALayout = &HC617
  DNGLinearizationTable = &HC618
  DNGBlackLevelRepeatDim = &HC619
  DNGBlackLevel = &HC61A
  DNGBlackLevelDeltaH = &HC61B
  DNGBlackLevelDeltaV = &HC61C
  DNGWhiteLevel = &HC61D
  DNGDefaultScale = &HC61E
  DNGDefaultCropOrigin = &HC61F
  DNGDefaultCropSize = &HC620
  DNGColorMatrix1 = &HC621
  DNGColorMatrix2 = &HC622
  DNGCameraCalibration1 = &HC623
  DNGCameraCalibration2 = &HC624
  DNGReductionMatrix1 = &HC625
  DNGReductionMatrix2 = &HC626
  DNGAnalogBalance = &HC627
  DNGAsShotNeutral = &HC628
  DNGAsShotWhiteXY = &HC629
  DNGBaselineExposure = &HC62A
  DNGBaselineNoise = &HC62B
  DNGBaselineSharpness = &HC62C
  DNGBayerGreenSplit = &HC62D
  DNGLinearResponseLimit = &HC62E
  DNGCameraSerialNumber = &HC62F
  DNGLensInfo = &HC630
  DNGChromaBlurRadius = &HC631
  DNGAntiAliasStrength = &HC632
  DNGShadowScale = &HC633
  DNGPrivateData = &HC634
  DNGMakerNoteSafety = &HC635
  DNGCalibrationIlluminant1 = &HC65A
  DNGCalibrationIlluminant2 = &HC65B
  DNGBestQualityScale = &HC65C
  DNGRawDataUniqueID = &HC65D
  DNGOriginalRawFileName = &HC68B
  DNGOriginalRawFileData = &HC68C
  DNGActiveArea = &HC68D
  DNGMaskedAreas = &HC68E
  DNGAsShotICCProfile = &HC68F
  DNGAsShotPreProfileMatrix = &HC690
  DNGCurrentICCProfile = &HC691
  DNGCurrentPreProfileMatrix = &HC692
  DNGColorimetricReference = &HC6BF
  DNGCameraCalibrationSignature = &HC6F3
  DNGProfileCalibrationSignature = &HC6F4
  DNGExtraCameraProfiles = &HC6F5
  DNGAsShotProfileName = &HC6F6
  DNGNoiseReductionApplied = &HC6F7
  DNGProfileName = &HC6F8
  DNGProfileHueSatMapDims = &HC6F9
  DNGProfileHueSatMapData1 = &HC6FA
  DNGProfileHueSatMapData2 = &HC6FB
  DNGProfileToneCurve = &HC6FC
  DNGProfileEmbedPolicy = &HC6FD
  DNGProfileCopyright = &HC6FE
  DNGForwardMatrix1 = &HC714
  DNGForwardMatrix2 = &HC715
  DNGPreviewApplicationName = &HC716
  DNGPreviewApplicationVersion = &HC717
  DNGPreviewSettingsName = &HC718
  DNGPreviewSettingsDigest = &HC719
  DNGPreviewColorSpace = &HC71A
  DNGPreviewDateTime = &HC71B
  DNGRawImageDigest = &HC71C
  DNGOriginalRawFileDigest = &HC71D
  DNGSubTileBlockSize = &HC71E
  DNGRowInterleaveFactor = &HC71F
  DNGProfileLookTableDims = &HC725
  DNGProfileLookTableData = &HC726
  DNGOpcodeList1 = &HC740
  DNGOpcodeList2 = &HC741
  DNGOpcodeList3 = &HC742
  DNGNoiseProfile = &HC761
#End Region
#Region "Windows Padding"
  MSPadding = &HEA1C
  MSOffsetMakerNotes = &HEA1D
#End Region
#Region "Panasonic RAW IFD0"
  ''' <summary>
  ''' Sensor borders in IFD0 of Panasonic RW2 files; their numbers mean other fields in other IFDs.
  ''' </summary>
  SensorTopBorder = &H4
  SensorLeftBorder = &H5
  SensorBottomBorder = &H6
  SensorRightBorder = &H7
#End Region
#End Region
  ''' <summary>
  ''' VersionID sits outside the regions with value 0, the same as GPSTag.VersionID; being zero, it
  ''' is also what an ExifTag variable holds before assignment.
  ''' </summary>
  VersionID = &H0
End Enum
Public Enum ExifType
  Exif
  FastExif
End Enum
#End Region
#Region "GPS"
''' <summary>
''' Every number from &amp;H0 to &amp;H1E is named exactly once here, 31 members in consecutive
''' order, so any GPS tag in that range converts to a named member.
''' </summary>
Public Enum GPSTag As UShort
  VersionID = &H0
  LatitudeRef = &H1
  Latitude = &H2
  LongitudeRef = &H3
  Longitude = &H4
  AltitudeRef = &H5
  Altitude = &H6
  TimeStamp = &H7
  Satellites = &H8
  Status = &H9
  MeasureMode = &HA
  DOP = &HB
  SpeedRef = &HC
  Speed = &HD
  TrackRef = &HE
  Track = &HF
  ImgDirectionRef = &H10
  ImgDirection = &H11
  MapDate = &H12
  DestLatitudeRef = &H13
  DestLatitude = &H14
  DestLongitudeRef = &H15
  DestLongitude = &H16
  DestBearingRef = &H17
  DestBearing = &H18
  DestDistanceRef = &H19
  DestDistance = &H1A
  ProcessingMethod = &H1B
  AreaInformation = &H1C
  DateStamp = &H1D
  Differential = &H1E
End Enum
#End Region
#Region "Thumb"
''' <summary>
''' NoThumb has value 0, so an unset ThumbType reads as NoThumb.
''' </summary>
Public Enum ThumbType
  NoThumb
  Exif
  JPEG
  RGB
  Palette
  Auto
  MPO
End Enum
#End Region
''' <summary>
''' Negative members name sub-directories, and non-negative members are page indexes equal to their
''' value, so CType(2, IFDPos) is Page2. A page beyond 5 still casts, for example 6, but it has no
''' name and ToString gives "6".
''' </summary>
Public Enum IFDPos
  Unknown = -255
  Page = -1
  ExifIFD = -2
  IOPIFD = -3
  GPSIFD = -4
  MakerNotesIFD = -5
  Page0 = 0
  Page1 = 1
  Page2 = 2
  Page3 = 3
  Page4 = 4
  Page5 = 5
End Enum
End Namespace
