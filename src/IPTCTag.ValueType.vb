' Classifies IPTC tags by record (section) and tag number: one pair of functions picks the value
' type used to read a tag's data, and another pair reports a True/False flag for each tag. Each
' question has an instance form that reads the tag's own Section and Tag, and a Shared form that
' takes them as arguments, so it can be asked without a tag object. The instance ValueType also
' checks how many entries mv_Value holds and returns Nothing when a fixed-width numeric tag has
' too few. The Shared ValueType answers from the tag's identity alone and falls back to Binary.
' The instance UnoEntry simply forwards to the Shared one.
Partial Public Class IPTCTag

    ''' <summary>
    ''' Uses the same record-and-tag table as the Shared overload, but reports a numeric type only
    ''' when the stored value has enough entries to read it. A tag whose count check fails drops out
    ''' of both Select blocks to the final Return, so the result is IPTCValueType.Nothing rather
    ''' than a type that could not be read.
    ''' </summary>
    Public Function ValueType() As IPTCValueType
        Select Case Section

            Case IPTCRecord.Envelope
                Select Case CType(Tag, IPTCEnvelopeTag)

                    Case IPTCEnvelopeTag.Version _
                       , IPTCEnvelopeTag.FileFormat _
                       , IPTCEnvelopeTag.FileVersion
                        ' Worked case: with two or more entries in mv_Value this returns UShort.
                        ' With one or zero entries the If is skipped, the Case body ends, and
                        ' control falls through to Return IPTCValueType.Nothing at the bottom of
                        ' the method.
                        If mv_Value.Count >= 2 Then Return IPTCValueType.UShort

                    ' Date and time tags are typed without any count check, so a short or empty
                    ' value still reports Date or UTCDateTime.
                    Case IPTCEnvelopeTag.DateSent
                        Return IPTCValueType.Date

                    Case IPTCEnvelopeTag.TimeSent
                        Return IPTCValueType.UTCDateTime

                    Case IPTCEnvelopeTag.ARMIdentifier _
                       , IPTCEnvelopeTag.ARMVersion
                        ' The ARM tags use the same two-entry minimum as the version tags above,
                        ' so a shorter ARM value also ends as Nothing.
                        If mv_Value.Count >= 2 Then Return IPTCValueType.UShort

                    Case Else
                        ' Envelope tags not listed above, including numbers with no enum member,
                        ' are treated as raw bytes whatever their length.
                        Return IPTCValueType.Binary
                End Select

            Case IPTCRecord.Application
                Select Case CType(Tag, IPTCApplicationTag)

                    Case IPTCApplicationTag.Version
                        If mv_Value.Count >= 2 Then Return IPTCValueType.UShort

                    Case IPTCApplicationTag.Urgency
                        ' Unlike the UShort tags, Urgency needs only one entry to count as
                        ' Integer; an empty value yields Nothing.
                        If mv_Value.Count > 0 Then Return IPTCValueType.Integer

                    Case IPTCApplicationTag.ReleaseDate
                        Return IPTCValueType.Date

                    Case IPTCApplicationTag.ReleaseTime
                        Return IPTCValueType.UTCDateTime

                    Case IPTCApplicationTag.ExpirationDate
                        Return IPTCValueType.Date

                    Case IPTCApplicationTag.ExpirationTime
                        Return IPTCValueType.UTCDateTime

                    Case IPTCApplicationTag.ReferenceDate _
                       , IPTCApplicationTag.DateCreated
                        Return IPTCValueType.Date

                    Case IPTCApplicationTag.TimeCreated
                        Return IPTCValueType.UTCDateTime

                    Case IPTCApplicationTag.DigitalCreationDate
                        Return IPTCValueType.Date

                    Case IPTCApplicationTag.DigitalCreationTime
                        Return IPTCValueType.UTCDateTime

                    Case IPTCApplicationTag.ObjectPreviewFileFormat _
                       , IPTCApplicationTag.ObjectPreviewFileVersion
                        ' The preview format and version follow the two-entry UShort rule, so a
                        ' one-entry value reaches the trailing Return Nothing.
                        If mv_Value.Count >= 2 Then Return IPTCValueType.UShort

                    Case Else
                        Return IPTCValueType.Binary
                End Select

            Case IPTCRecord.NewsPhoto
                Select Case CType(Tag, IPTCNewsPhotoTag)

                    Case IPTCNewsPhotoTag.Version _
                       , IPTCNewsPhotoTag.ImageWidth _
                       , IPTCNewsPhotoTag.ImageHeight _
                       , IPTCNewsPhotoTag.PixelWidth _
                       , IPTCNewsPhotoTag.PixelHeight
                        ' Dimension and version tags are read as unsigned 16-bit values and need
                        ' at least two entries. For example, an ImageWidth holding a single entry
                        ' is classified as Nothing, not UShort.
                        If mv_Value.Count >= 2 Then Return IPTCValueType.UShort

                    Case IPTCNewsPhotoTag.SupplementalType
                        ' Byte-typed tags have no count check, so Byte is returned even when
                        ' mv_Value is empty.
                        Return IPTCValueType.Byte

                    Case IPTCNewsPhotoTag.ColorRepresentation
                        If mv_Value.Count >= 2 Then Return IPTCValueType.UShort

                    Case IPTCNewsPhotoTag.InterchangeColorSpace _
                       , IPTCNewsPhotoTag.ColorSequence
                        Return IPTCValueType.Byte

                    Case IPTCNewsPhotoTag.NumIndexEntries
                        ' NumIndexEntries follows the same two-entry rule as the other UShort tags
                        ' in this record.
                        If mv_Value.Count >= 2 Then Return IPTCValueType.UShort

                    Case IPTCNewsPhotoTag.BitsPerSample _
                       , IPTCNewsPhotoTag.SampleStructure _
                       , IPTCNewsPhotoTag.ScanningDirection _
                       , IPTCNewsPhotoTag.ImageRotation _
                       , IPTCNewsPhotoTag.QuantizationMethod _
                       , IPTCNewsPhotoTag.ExcursionTolerance _
                       , IPTCNewsPhotoTag.BitsPerComponent
                        Return IPTCValueType.Byte

                    Case IPTCNewsPhotoTag.MaximumDensityRange _
                       , IPTCNewsPhotoTag.GammaCompensatedValue
                        If mv_Value.Count >= 2 Then Return IPTCValueType.UShort

                    Case Else
                        Return IPTCValueType.Binary
                End Select

            ' PreObject, Object, PostObject and any other record value have no per-tag table here,
            ' so every tag in them is Binary.
            Case Else
                Return IPTCValueType.Binary
        End Select

        ' Reached only when one of the count checks above fails; every other path has already
        ' returned.
        Return IPTCValueType.Nothing
    End Function

    ''' <summary>
    ''' Answers from the record and tag number alone, with no stored value to inspect. Numeric tags
    ''' therefore get their type without any count check, and the result is never Nothing. There is
    ''' no inner Case Else: tags not listed for a record fall out of the Select blocks to the Binary
    ''' return at the end, and so do records that have no table.
    ''' </summary>
    Public Shared Function ValueType(ByVal Section As IPTCRecord, ByVal Tag As Byte) As IPTCValueType
        Select Case Section

            Case IPTCRecord.Envelope
                ' The byte is cast to the record's tag enum so the Case labels can name tags; a
                ' number with no enum member matches no Case.
                Select Case CType(Tag, IPTCEnvelopeTag)

                    Case IPTCEnvelopeTag.Version _
                       , IPTCEnvelopeTag.FileFormat _
                       , IPTCEnvelopeTag.FileVersion
                        Return IPTCValueType.UShort

                    Case IPTCEnvelopeTag.DateSent
                        Return IPTCValueType.Date

                    Case IPTCEnvelopeTag.TimeSent
                        Return IPTCValueType.UTCDateTime

                    Case IPTCEnvelopeTag.ARMIdentifier _
                       , IPTCEnvelopeTag.ARMVersion
                        Return IPTCValueType.UShort
                End Select

            Case IPTCRecord.Application
                Select Case CType(Tag, IPTCApplicationTag)

                    Case IPTCApplicationTag.Version
                        Return IPTCValueType.UShort

                    Case IPTCApplicationTag.Urgency
                        Return IPTCValueType.Integer

                    Case IPTCApplicationTag.ReleaseDate
                        Return IPTCValueType.Date

                    Case IPTCApplicationTag.ReleaseTime
                        Return IPTCValueType.UTCDateTime

                    Case IPTCApplicationTag.ExpirationDate
                        Return IPTCValueType.Date

                    Case IPTCApplicationTag.ExpirationTime
                        Return IPTCValueType.UTCDateTime

                    Case IPTCApplicationTag.ReferenceDate _
                       , IPTCApplicationTag.DateCreated
                        Return IPTCValueType.Date

                    Case IPTCApplicationTag.TimeCreated
                        Return IPTCValueType.UTCDateTime

                    Case IPTCApplicationTag.DigitalCreationDate
                        Return IPTCValueType.Date

                    Case IPTCApplicationTag.DigitalCreationTime
                        Return IPTCValueType.UTCDateTime

                    Case IPTCApplicationTag.ObjectPreviewFileFormat _
                       , IPTCApplicationTag.ObjectPreviewFileVersion
                        Return IPTCValueType.UShort

                End Select

            Case IPTCRecord.NewsPhoto
                Select Case CType(Tag, IPTCNewsPhotoTag)

                    Case IPTCNewsPhotoTag.Version _
                       , IPTCNewsPhotoTag.ImageWidth _
                       , IPTCNewsPhotoTag.ImageHeight _
                       , IPTCNewsPhotoTag.PixelWidth _
                       , IPTCNewsPhotoTag.PixelHeight
                        ' No entry count is available here, so these tags are UShort even where
                        ' the instance overload would report Nothing for the same tag's stored
                        ' value.
                        Return IPTCValueType.UShort

                    Case IPTCNewsPhotoTag.SupplementalType
                        Return IPTCValueType.Byte

                    Case IPTCNewsPhotoTag.ColorRepresentation
                        Return IPTCValueType.UShort

                    Case IPTCNewsPhotoTag.InterchangeColorSpace _
                       , IPTCNewsPhotoTag.ColorSequence
                        Return IPTCValueType.Byte

                    Case IPTCNewsPhotoTag.NumIndexEntries
                        Return IPTCValueType.UShort

                    Case IPTCNewsPhotoTag.BitsPerSample _
                       , IPTCNewsPhotoTag.SampleStructure _
                       , IPTCNewsPhotoTag.ScanningDirection _
                       , IPTCNewsPhotoTag.ImageRotation _
                       , IPTCNewsPhotoTag.QuantizationMethod _
                       , IPTCNewsPhotoTag.ExcursionTolerance _
                       , IPTCNewsPhotoTag.BitsPerComponent
                        Return IPTCValueType.Byte

                    Case IPTCNewsPhotoTag.MaximumDensityRange _
                       , IPTCNewsPhotoTag.GammaCompensatedValue
                        Return IPTCValueType.UShort

                End Select
        End Select

        ' Shared fallback for tags not listed under Envelope, Application or NewsPhoto, and for
        ' every other record.
        Return IPTCValueType.Binary
    End Function

    ''' <summary>
    ''' Delegates to the Shared overload with this tag's own Section and Tag, so the two forms
    ''' cannot disagree.
    ''' </summary>
    Public Function UnoEntry() As Boolean
        Return IPTCTag.UnoEntry(Section, Tag)
    End Function

    ''' <summary>
    ''' Reads the flag from a fixed table. In Envelope and Application each tag is listed explicitly
    ''' as True or False, and a tag in neither list reaches the False at the end. Every other record
    ''' returns True for all tag numbers without checking them.
    ''' </summary>
    Public Shared Function UnoEntry(ByVal Section As IPTCRecord, ByVal Tag As Byte) As Boolean
        Select Case Section
            Case IPTCRecord.Envelope
                ' The raw byte is compared with the enum members directly, without the CType cast
                ' used in ValueType.
                Select Case Tag
                    Case IPTCEnvelopeTag.Version
                        Return True

                    ' Destination and ProductID are the only Envelope tags explicitly flagged
                    ' False.
                    Case IPTCEnvelopeTag.Destination
                        Return False

                    Case IPTCEnvelopeTag.FileFormat _
                       , IPTCEnvelopeTag.FileVersion _
                       , IPTCEnvelopeTag.ServiceIdentifier _
                       , IPTCEnvelopeTag.EnvelopeNumber
                        Return True

                    Case IPTCEnvelopeTag.ProductID
                        Return False

                    Case IPTCEnvelopeTag.EnvelopePriority _
                       , IPTCEnvelopeTag.DateSent _
                       , IPTCEnvelopeTag.TimeSent _
                       , IPTCEnvelopeTag.CodedCharacterSet _
                       , IPTCEnvelopeTag.UniqueObjectName _
                       , IPTCEnvelopeTag.ARMIdentifier _
                       , IPTCEnvelopeTag.ARMVersion
                        Return True
                End Select

            Case IPTCRecord.Application
                Select Case Tag
                    Case IPTCApplicationTag.Version _
                       , IPTCApplicationTag.ObjectTypeReference _
                       , IPTCApplicationTag.ObjectName _
                       , IPTCApplicationTag.EditStatus _
                       , IPTCApplicationTag.EditorialUpdate _
                       , IPTCApplicationTag.Urgency _
                       , IPTCApplicationTag.Category _
                       , IPTCApplicationTag.FixtureIdentifier _
                       , IPTCApplicationTag.ReleaseDate _
                       , IPTCApplicationTag.ReleaseTime _
                       , IPTCApplicationTag.ExpirationDate _
                       , IPTCApplicationTag.ExpirationTime _
                       , IPTCApplicationTag.SpecialInstructions _
                       , IPTCApplicationTag.ActionAdvised _
                       , IPTCApplicationTag.DateCreated _
                       , IPTCApplicationTag.TimeCreated _
                       , IPTCApplicationTag.DigitalCreationDate _
                       , IPTCApplicationTag.DigitalCreationTime _
                       , IPTCApplicationTag.OriginatingProgram _
                       , IPTCApplicationTag.ProgramVersion _
                       , IPTCApplicationTag.ObjectCycle _
                       , IPTCApplicationTag.City _
                       , IPTCApplicationTag.SubLocation _
                       , IPTCApplicationTag.ProvinceState _
                       , IPTCApplicationTag.CountryPrimaryLocationCode _
                       , IPTCApplicationTag.CountryPrimaryLocationName _
                       , IPTCApplicationTag.OriginalTransmissionReference _
                       , IPTCApplicationTag.Headline _
                       , IPTCApplicationTag.Credit _
                       , IPTCApplicationTag.Source _
                       , IPTCApplicationTag.CopyrightNotice _
                       , IPTCApplicationTag.CaptionAbstract _
                       , IPTCApplicationTag.RasterizedCaption _
                       , IPTCApplicationTag.ImageType _
                       , IPTCApplicationTag.ImageOrientation _
                       , IPTCApplicationTag.LanguageIdentifier _
                       , IPTCApplicationTag.AudioType _
                       , IPTCApplicationTag.AudioSamplingRate _
                       , IPTCApplicationTag.AudioSamplingResolution _
                       , IPTCApplicationTag.AudioDuration _
                       , IPTCApplicationTag.AudioOutcue _
                       , IPTCApplicationTag.ObjectPreviewFileFormat _
                       , IPTCApplicationTag.ObjectPreviewFileVersion _
                       , IPTCApplicationTag.ObjectPreviewData
                        Return True

                    ' These Application tags, among them Keywords, Byline and the reference tags,
                    ' are the ones flagged False. Moving a tag between this list and the True list
                    ' above changes only this flag, not the result of ValueType.
                    Case IPTCApplicationTag.ObjectAttributeReference _
                       , IPTCApplicationTag.SubjectReference _
                       , IPTCApplicationTag.SupplementalCategories _
                       , IPTCApplicationTag.Keywords _
                       , IPTCApplicationTag.ContentLocationCode _
                       , IPTCApplicationTag.ContentLocationName _
                       , IPTCApplicationTag.ReferenceService _
                       , IPTCApplicationTag.ReferenceDate _
                       , IPTCApplicationTag.ReferenceNumber _
                       , IPTCApplicationTag.Byline _
                       , IPTCApplicationTag.BylineTitle _
                       , IPTCApplicationTag.Contact _
                       , IPTCApplicationTag.WriterEditor
                        Return False

                End Select

            ' NewsPhoto and the object records return True for any tag number, including numbers
            ' the enums do not name.
            Case IPTCRecord.NewsPhoto
                Return True

            Case IPTCRecord.PreObject
                Return True

            Case IPTCRecord.Object
                Return True

            Case IPTCRecord.PostObject
                Return True

            ' Any record value not named above also yields True.
            Case Else
                Return True
        End Select

        ' Reached only for an Envelope or Application tag that is missing from both of its
        ' record's lists, for example an Application tag number with no enum member.
        Return False
    End Function

End Class
