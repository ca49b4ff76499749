''' <summary>
''' Defines the numbers that address IPTC IIM data. IPTCRecord gives the record byte, and each
''' per-record tag enum gives the dataset byte within that record, so a dataset is identified by the
''' pair, such as Application (2) with Keywords (25). A tag number means different things in
''' different records; Version is 0 in every one. Record numbers skip 4 to 6, and gaps between tag
''' values have no names, so casting an unlisted byte gives a value with no name. IPTCValueType
''' separately lists value kinds, from [Nothing] at zero to UTCDateTime.
''' </summary>
Public Enum IPTCValueType
  [Nothing]
  Binary
  [String]
  [Integer]
  [UShort]
  [Byte]
  [Date]
  UTCDateTime
End Enum
Public Enum IPTCRecord As Byte
  Undefined = 0
  Envelope = 1
  Application = 2
  NewsPhoto = 3
  PreObject = 7
  [Object] = 8
  PostObject = 9
End Enum
Public Enum IPTCEnvelopeTag As Byte
  Version = 0
  Destination = 5
  FileFormat = &H14
  FileVersion = &H16
  ServiceIdentifier = &H1E
  EnvelopeNumber = &H28
  ProductID = &H32
  EnvelopePriority = &H3C
  DateSent = &H46
  TimeSent = &H50
  CodedCharacterSet = &H5A
  UniqueObjectName = &H64
  ARMIdentifier = &H78
  ARMVersion = &H7A
End Enum
Public Enum IPTCApplicationTag As Byte
  Version = 0
  ObjectTypeReference = 3
  ObjectAttributeReference = 4
  ObjectName = 5
  EditStatus = 7
  EditorialUpdate = 8
  Urgency = 10
  SubjectReference = 12
  Category = 15
  SupplementalCategories = 20
  FixtureIdentifier = 22
  Keywords = 25
  ContentLocationCode = 26
  ContentLocationName = 27
  ReleaseDate = 30
  ReleaseTime = 35
  ExpirationDate = 37
  ExpirationTime = 38
  SpecialInstructions = 40
  ActionAdvised = 42
  ReferenceService = 45
  ReferenceDate = 47
  ReferenceNumber = 50
  DateCreated = 55
  TimeCreated = 60
  DigitalCreationDate = 62
  DigitalCreationTime = 63
  OriginatingProgram = 65
  ProgramVersion = 70
  ObjectCycle = 75
  ByLine = 80
  ByLineTitle = 85
  City = 90
  SubLocation = 92
  ProvinceState = 95
  CountryPrimaryLocationCode = 100
  CountryPrimaryLocationName = 101
  OriginalTransmissionReference = 103
  Headline = 105
  Credit = 110
  Source = 115
  CopyrightNotice = 116
  Contact = 118
  CaptionAbstract = 120
  WriterEditor = 122
  RasterizedCaption = 125
  ImageType = 130
  ImageOrientation = 131
  LanguageIdentifier = 135
  AudioType = 150
  AudioSamplingRate = 151
  AudioSamplingResolution = 152
  AudioDuration = 153
  AudioOutcue = 154
  ObjectPreviewFileFormat = 200
  ObjectPreviewFileVersion = 201
  ObjectPreviewData = 202
End Enum
Public Enum IPTCNewsPhotoTag As Byte
  Version = 0
  PictureNumber = 10
  ImageWidth = 20
  ImageHeight = 30
  PixelWidth = 40
  PixelHeight = 50
  SupplementalType = 55
  ColorRepresentation = 60
  InterchangeColorSpace = 64
  ColorSequence = 65
  ICCProfile = 66
  ColorCalibrationMatrix = 70
  LookUpTable = 80
  NumIndexEntries = 84
  ColorPalette = 85
  BitsPerSample = 86
  SampleStructure = 90
  ScanningDirection = 100
  ImageRotation = 102
  DataCompressionMethod = 110
  QuantizationMethod = 120
  EndPoints = 125
  ExcursionTolerance = 130
  BitsPerComponent = 135
  MaximumDensityRange = 140
  GammaCompensatedValue = 145
End Enum
Public Enum IPTCPreObjectTag As Byte
  Version = 0
  SizeMode = 10
  MaxSubFileSize = 20
  ObjectSizeAnnounced = 90
  MaximumObjectSize = 95
End Enum
Public Enum IPTCObjectTag As Byte
  Version = 0
  SubFile = 10
End Enum
Public Enum IPTCPostObjectTag As Byte
  Version = 0
  ConfirmedObjectSize = 10
End Enum
