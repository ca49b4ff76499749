' Reads the fixed 128-byte header at the start of ICC profile data into typed fields, each taken
' from a fixed byte offset and mostly wrapped in a small signature or flag type. Parsing happens
' only in the constructor. If the data is missing or shorter than 128 bytes, the constructor
' returns at once, leaving every field at its default and Init False. DebugString turns the parsed
' fields into one text line each. The properties hand out the fields, and all but Init and Size
' can be overwritten after parsing.
Namespace Picture.ColorProfile
    Public Class Header


#Region "Members"

        ''' <summary>
        ''' Protected so derived classes can read and set them; _Init turns True only in the
        ''' constructor's last step, and _Size stays 0 on an early exit.
        ''' </summary>
        Protected _Init As Boolean = False
        Protected _Size As Integer = 0

        Private _ColorManagementEngine As ColorManagementEngine

        Private _Version As Version

        Private _ProfileClass As ProfileClass

        Private _SourceColorSpace As ColorSpace
        Private _DestColorSpace As ColorSpace

        Private _CreationTime As Date

        Private _Signatur As FileSignature

        Private _PrimaryPlattformSignature As PlatformSignature

        Private _Flags As ProfileFlags

        Private _DeviceManufacturer As Manufacturer

        Private _DeviceModel As Device

        Private _DeviceAttributes As DeviceAttributes

        ''' <summary>
        ''' Holds the unsigned 32-bit value read at offset 60, widened to ULong.
        ''' </summary>
        Private _VenderAttributes As ULong

        Private _RenderIntent As RenderIntent

        ''' <summary>
        ''' Starts as an empty array rather than Nothing, so an early constructor exit leaves a
        ''' zero-length white point.
        ''' </summary>
        Private _DestWhitePoint() As Double = {}

        Private _ProfileCreator As Manufacturer

        Private _ProfileID As ProfileID

#End Region


#Region "Constructor"

        ''' <summary>
        ''' Header temp = new Header(FileData)
        ''' </summary>
        ''' <param name="asFileData">ICC-Profildaten</param>
        Public Sub New(ByVal asFileData As Binary)
            ' Both guards return before any field is set; 128 bytes is the header length, and the
            ' last field read, the profile ID, ends at byte 99.
            If asFileData Is Nothing Then Exit Sub
            If asFileData.Count < 128 Then Exit Sub

            ' Forces the reader's ByteOrder to the empty setting before any multi-byte read, so
            ' every getInteger and getUInteger below decodes the same way; asFileData is a
            ' reference, so the caller's object keeps this setting afterward.
            If asFileData.ByteOrder <> "" Then asFileData.ByteOrder = ""


            'The profile header is therefore defined as in Table 19:

            _Size = asFileData.getInteger(0)              '4 bytes 	Profile size in bytes

            ' Each getASCIIZ(offset, 4) call reads a four-byte signature field as text, which the
            ' wrapping type then describes.
            _ColorManagementEngine = New ColorManagementEngine(asFileData.getASCIIZ(4, 4))

            ' Each of bytes 8 to 11 becomes one Version component as a whole number, so bytes 2,
            ' 16, 0, 0 give Version 2.16.0.0.
            _Version = New Version(asFileData.getByte(8),
                                   asFileData.getByte(9),
                                   asFileData.getByte(10),
                                   asFileData.getByte(11))

            _ProfileClass = New ProfileClass(asFileData.getASCIIZ(12, 4))

            _SourceColorSpace = New ColorSpace(asFileData.getASCIIZ(16, 4))

            _DestColorSpace = New ColorSpace(asFileData.getASCIIZ(20, 4))

            ' The date-time field fills bytes 24 to 35, since the next field starts at 36.
            _CreationTime = ICC.GetDateTimeFromICCDate(asFileData, 24)

            _Signatur = New FileSignature(asFileData.getASCIIZ(36, 4))    'must be "acsp"

            _PrimaryPlattformSignature = New PlatformSignature(asFileData.getASCIIZ(40, 4))

            ' Flags, device attributes and rendering intent are read as 4-byte unsigned values at
            ' offsets 44, 56 and 64.
            _Flags = New ProfileFlags(asFileData.getUInteger(44))

            _DeviceManufacturer = New Manufacturer(asFileData.getASCIIZ(48, 4))

            _DeviceModel = New Device(asFileData.getASCIIZ(52, 4))

            _DeviceAttributes = New DeviceAttributes(asFileData.getUInteger(56))

            _VenderAttributes = asFileData.getUInteger(60)

            _RenderIntent = New RenderIntent(asFileData.getUInteger(64))

            ' The XYZ value spans bytes 68 to 79, ahead of the creator signature at 80.
            _DestWhitePoint = ICC.GetXYZNumber(asFileData, 68)

            _ProfileCreator = New Manufacturer(asFileData.getASCIIZ(80, 4))

            ' BitConverter.ToString yields text such as 0A-FF-..., and removing the dashes gives
            ' 0AFF..., 32 characters for the 16 bytes; an ID whose bytes are all zero is stored as
            ' an empty string instead.
            Dim ID As Byte() = asFileData.getByteArray(84, 16)    '16 bytes, all zero where not calculated
            _ProfileID = New ProfileID(If(Array.TrueForAll(ID, Function(b) b = 0), "", BitConverter.ToString(ID).Replace("-", "")))


            'new Header(FileData) ist gültig
            _Init = True
        End Sub

#End Region

#Region "Methoden"
        ''' <summary>
        ''' Builds a multi-line text with one Label: value line per header field, in file order. The
        ''' object fields are read without a null check, so this expects Init to be True.
        ''' </summary>
        Public Function DebugString() As String
            Dim temp As New Text.StringBuilder

            temp.AppendLine(String.Format("Size: {0}", _Size))
            temp.AppendLine(String.Format("Color Management Engine: {0}", _ColorManagementEngine.Description))
            temp.AppendLine(String.Format("Version: {0}", _Version.ToString))
            temp.AppendLine(String.Format("Profile Class: {0}", _ProfileClass.Description))
            temp.AppendLine(String.Format("Color Space Source: {0}", _SourceColorSpace.Description))
            temp.AppendLine(String.Format("Color Space Destination: {0}", _DestColorSpace.Description))
            temp.AppendLine(String.Format("Timestamp: {0}", _CreationTime))
            temp.AppendLine(String.Format("Signatur: {0}", _Signatur.Description))
            temp.AppendLine(String.Format("Primary Plattform Signature: {0}", _PrimaryPlattformSignature.Description))
            temp.AppendLine(String.Format("Profile Flags: {0}", _Flags.Description))
            temp.AppendLine(String.Format("Device Manufacturer: {0}", _DeviceManufacturer.Description))
            temp.AppendLine(String.Format("Device Model: {0}", _DeviceModel.Description))
            temp.AppendLine(String.Format("Device Attributes: {0}", _DeviceAttributes.Description))
            temp.AppendLine(String.Format("Vender Attributes: {0}", _VenderAttributes))
            temp.AppendLine(String.Format("Rendering Intent: {0}", _RenderIntent.Description))
            ' The white point line is written only when the array has at least three entries; with
            ' an empty array the index error is swallowed and the line is left out.
            Try
                temp.AppendLine(String.Format("Dest White Point: x:{0}  y:{1}  z:{2}", _DestWhitePoint(0), _DestWhitePoint(1), _DestWhitePoint(2)))
            Catch
            End Try
            temp.AppendLine(String.Format("Profile Creator: {0}", _ProfileCreator.Description))
            ' Reads through the ProfileID property rather than the field, though both give the
            ' same stored object.
            temp.AppendLine(String.Format("Profile ID: {0}", Me.ProfileID.Description))

            Return temp.ToString
        End Function
#End Region

#Region "Properties"
        ''' <summary>
        ''' True only when the constructor got past both length checks to its last statement; check
        ''' it before reading the other properties.
        ''' </summary>
        Public ReadOnly Property Init() As Boolean
            Get
                Return _Init
            End Get
        End Property

        ''' <summary>
        ''' Profile size from bytes 0 to 3; read-only, unlike the parsed fields below, which all
        ''' have setters.
        ''' </summary>
        Public ReadOnly Property Size() As Integer
            Get
                Return _Size
            End Get
        End Property

        Public Property ColorManagementEngine() As ColorManagementEngine
            Get
                Return _ColorManagementEngine
            End Get
            Set(ByVal value As ColorManagementEngine)
                _ColorManagementEngine = value
            End Set
        End Property

        Public Property Version() As Version
            Get
                Return _Version
            End Get
            Set(ByVal value As Version)
                _Version = value
            End Set
        End Property

        Public Property ProfileClass() As ProfileClass
            Get
                Return _ProfileClass
            End Get
            Set(ByVal value As ProfileClass)
                _ProfileClass = value
            End Set
        End Property

        Public Property SourceColorSpace() As ColorSpace
            Get
                Return _SourceColorSpace
            End Get
            Set(ByVal value As ColorSpace)
                _SourceColorSpace = value
            End Set
        End Property


        Public Property DestColorSpace() As ColorSpace
            Get
                Return _DestColorSpace
            End Get
            Set(ByVal value As ColorSpace)
                _DestColorSpace = value
            End Set
        End Property

        Public Property CreationTime() As Date
            Get
                Return _CreationTime
            End Get
            Set(ByVal value As Date)
                _CreationTime = value
            End Set
        End Property

        Public Property Signatur() As FileSignature
            Get
                Return _Signatur
            End Get
            Set(ByVal value As FileSignature)
                _Signatur = value
            End Set
        End Property

        Public Property PrimaryPlattformSignature() As PlatformSignature
            Get
                Return _PrimaryPlattformSignature
            End Get
            Set(ByVal value As PlatformSignature)
                _PrimaryPlattformSignature = value
            End Set
        End Property

        Public Property Flags() As ProfileFlags
            Get
                Return _Flags
            End Get
            Set(ByVal value As ProfileFlags)
                _Flags = value
            End Set
        End Property

        Public Property DeviceManufacturer() As Manufacturer
            Get
                Return _DeviceManufacturer
            End Get
            Set(ByVal value As Manufacturer)
                _DeviceManufacturer = value
            End Set
        End Property

        Public Property DeviceModel() As Device
            Get
                Return _DeviceModel
            End Get
            Set(ByVal value As Device)
                _DeviceModel = value
            End Set
        End Property

        Public Property DeviceAttributes() As DeviceAttributes
            Get
                Return _DeviceAttributes
            End Get
            Set(ByVal value As DeviceAttributes)
                _DeviceAttributes = value
            End Set
        End Property

        Public Property VenderAttributes() As ULong
            Get
                Return _VenderAttributes
            End Get
            Set(ByVal value As ULong)
                _VenderAttributes = value
            End Set
        End Property

        Public Property RenderIntent() As RenderIntent
            Get
                Return _RenderIntent
            End Get
            Set(ByVal value As RenderIntent)
                _RenderIntent = value
            End Set
        End Property

        ''' <summary>
        ''' Returns the stored array itself, so changing its elements changes this header's white
        ''' point.
        ''' </summary>
        Public Property DestWhitePoint() As Double()
            Get
                Return _DestWhitePoint
            End Get
            Set(ByVal value As Double())
                _DestWhitePoint = value
            End Set
        End Property

        Public Property ProfileCreator() As Manufacturer
            Get
                Return _ProfileCreator
            End Get
            Set(ByVal value As Manufacturer)
                _ProfileCreator = value
            End Set
        End Property

        Public Property ProfileID() As ProfileID
            Get
                Return _ProfileID
            End Get
            Set(ByVal value As ProfileID)
                _ProfileID = value
            End Set
        End Property

#End Region

    End Class
End Namespace
