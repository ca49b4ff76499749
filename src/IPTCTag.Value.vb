Partial Public Class IPTCTag

#Region " Public Properties "

#Region " Value "

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Gets or sets the Value of the Tag
    ''' </summary>
    ''' <remarks>
    ''' Ideally, this should be strongly typed in some manner
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Public Property Value() As Object
        Get
            'return is variant data
            Select Case Me.Section

                ' The getter decodes mv_Value by record and tag: two-byte numbers via getUShort,
                ' single bytes via getByte, dates and times via getDate/getTime, and Urgency as a
                ' parsed digit. Every tag without a Case returns the raw mv_Value, so callers
                ' receive different types depending on the tag.
                Case IPTCRecord.Envelope

                    ' CType converts the stored tag number to the record's enum only for matching.
                    ' A number with no named member still runs and lands in Case Else.
                    Select Case CType(Me.Tag, IPTCEnvelopeTag)
                        Case IPTCEnvelopeTag.Version
                            ' A two-byte tag needs at least two value bytes. With fewer, Nothing
                            ' is returned instead of a partial number. Bytes past the first two
                            ' are ignored, so a 3-byte buffer still yields only the UShort at
                            ' offset 0.
                            If Me.mv_Value.Count >= 2 Then
                                Return Me.mv_Value.getUShort(0)
                            Else : Return Nothing
                            End If
                        Case IPTCEnvelopeTag.FileFormat
                            If Me.mv_Value.Count >= 2 Then
                                Return Me.mv_Value.getUShort(0)
                            Else : Return Nothing
                            End If
                        Case IPTCEnvelopeTag.FileVersion
                            If Me.mv_Value.Count >= 2 Then
                                Return Me.mv_Value.getUShort(0)
                            Else : Return Nothing
                            End If
                        ' Date and time tags go through getDate/getTime. The setter uses
                        ' setDate/setTime for the same tags, so the two lists must stay aligned
                        ' when one changes.
                        Case IPTCEnvelopeTag.DateSent
                            Return Me.getDate()
                        Case IPTCEnvelopeTag.TimeSent
                            Return Me.getTime()
                        Case IPTCEnvelopeTag.ARMIdentifier
                            If Me.mv_Value.Count >= 2 Then
                                Return Me.mv_Value.getUShort(0)
                            Else : Return Nothing
                            End If
                        Case IPTCEnvelopeTag.ARMVersion
                            If Me.mv_Value.Count >= 2 Then
                                Return Me.mv_Value.getUShort(0)
                            Else : Return Nothing
                            End If
                        ' Text envelope tags such as Destination have no Case here. They come back
                        ' as the raw mv_Value, not as a String.
                        Case Else
                            Return Me.mv_Value
                    End Select

                Case IPTCRecord.Application

                    ' Typed reads in this record are limited to Version, Urgency, the date/time
                    ' tags and the two preview numbers. Every other tag returns the raw buffer.
                    Select Case CType(Me.Tag, IPTCApplicationTag)
                        Case IPTCApplicationTag.Version
                            If Me.mv_Value.Count >= 2 Then
                                Return Me.mv_Value.getUShort(0)
                            Else
                                Return Nothing
                            End If
                        Case IPTCApplicationTag.Urgency
                            If Me.mv_Value.Count > 0 Then
                                ' Urgency is one character. Chr maps the byte to a character and
                                ' Val parses it, so byte 0x35 gives 5 (a Double). A non-digit such
                                ' as 0x41 gives 0, the same as a stored zero.
                                Return Val(Chr(Me.mv_Value.getByte(0)))
                            Else
                                Return Nothing
                            End If
                        ' Release, expiration, reference, creation and digital creation dates all
                        ' use the same getDate path. Their times use getTime.
                        Case IPTCApplicationTag.ReleaseDate
                            Return Me.getDate()
                        Case IPTCApplicationTag.ReleaseTime
                            Return Me.getTime()
                        Case IPTCApplicationTag.ExpirationDate
                            Return Me.getDate()
                        Case IPTCApplicationTag.ExpirationTime
                            Return Me.getTime()
                        Case IPTCApplicationTag.ReferenceDate
                            Return Me.getDate()
                        Case IPTCApplicationTag.DateCreated
                            Return Me.getDate()
                        Case IPTCApplicationTag.TimeCreated
                            Return Me.getTime()
                        Case IPTCApplicationTag.DigitalCreationDate
                            Return Me.getDate()
                        Case IPTCApplicationTag.DigitalCreationTime
                            Return Me.getTime()
                        ' The preview format and version use the same two-byte rule as Version
                        ' above.
                        Case IPTCApplicationTag.ObjectPreviewFileFormat
                            If Me.mv_Value.Count >= 2 Then
                                Return Me.mv_Value.getUShort(0)
                            Else : Return Nothing
                            End If
                        Case IPTCApplicationTag.ObjectPreviewFileVersion
                            If Me.mv_Value.Count >= 2 Then
                                Return Me.mv_Value.getUShort(0)
                            Else : Return Nothing
                            End If
                        Case Else
                            Return Me.mv_Value
                    End Select

                Case IPTCRecord.NewsPhoto

                    ' NewsPhoto has the most typed reads. Each one is either a UShort that needs
                    ' two bytes or a single byte that needs one.
                    Select Case CType(Me.Tag, IPTCNewsPhotoTag)
                        Case IPTCNewsPhotoTag.Version
                            If Me.mv_Value.Count >= 2 Then
                                Return Me.mv_Value.getUShort(0)
                            Else : Return Nothing
                            End If
                        Case IPTCNewsPhotoTag.ImageWidth
                            If Me.mv_Value.Count >= 2 Then
                                Return Me.mv_Value.getUShort(0)
                            Else : Return Nothing
                            End If
                        Case IPTCNewsPhotoTag.ImageHeight
                            If Me.mv_Value.Count >= 2 Then
                                Return Me.mv_Value.getUShort(0)
                            Else : Return Nothing
                            End If
                        Case IPTCNewsPhotoTag.PixelWidth
                            If Me.mv_Value.Count >= 2 Then
                                Return Me.mv_Value.getUShort(0)
                            Else : Return Nothing
                            End If
                        Case IPTCNewsPhotoTag.PixelHeight
                            If Me.mv_Value.Count >= 2 Then
                                Return Me.mv_Value.getUShort(0)
                            Else : Return Nothing
                            End If
                        Case IPTCNewsPhotoTag.SupplementalType
                            ' Single-byte tags return getByte(0) when any byte is present, but a
                            ' boxed Integer 0 when the buffer is empty. Two-byte tags return
                            ' Nothing in that case. A caller therefore cannot tell an empty
                            ' single-byte tag from one holding 0.
                            If Me.mv_Value.Count > 0 Then
                                Return Me.mv_Value.getByte(0)
                            Else : Return 0
                            End If
                        Case IPTCNewsPhotoTag.ColorRepresentation
                            If Me.mv_Value.Count >= 2 Then
                                Return Me.mv_Value.getUShort(0)
                            Else : Return Nothing
                            End If
                        Case IPTCNewsPhotoTag.InterchangeColorSpace
                            If Me.mv_Value.Count > 0 Then
                                Return Me.mv_Value.getByte(0)
                            Else : Return 0
                            End If
                        Case IPTCNewsPhotoTag.ColorSequence
                            If Me.mv_Value.Count > 0 Then
                                Return Me.mv_Value.getByte(0)
                            Else : Return 0
                            End If
                        ' NumIndexEntries is the only table-related NewsPhoto tag read as a
                        ' number. ICCProfile, ColorPalette and the other table tags fall to Case
                        ' Else.
                        Case IPTCNewsPhotoTag.NumIndexEntries
                            If Me.mv_Value.Count >= 2 Then
                                Return Me.mv_Value.getUShort(0)
                            Else : Return Nothing
                            End If
                        Case IPTCNewsPhotoTag.BitsPerSample
                            If Me.mv_Value.Count > 0 Then
                                Return Me.mv_Value.getByte(0)
                            Else : Return 0
                            End If
                        Case IPTCNewsPhotoTag.SampleStructure
                            If Me.mv_Value.Count > 0 Then
                                Return Me.mv_Value.getByte(0)
                            Else : Return 0
                            End If
                        Case IPTCNewsPhotoTag.ScanningDirection
                            If Me.mv_Value.Count > 0 Then
                                Return Me.mv_Value.getByte(0)
                            Else : Return 0
                            End If
                        Case IPTCNewsPhotoTag.ImageRotation
                            If Me.mv_Value.Count > 0 Then
                                Return Me.mv_Value.getByte(0)
                            Else : Return 0
                            End If
                        Case IPTCNewsPhotoTag.QuantizationMethod
                            If Me.mv_Value.Count > 0 Then
                                Return Me.mv_Value.getByte(0)
                            Else : Return 0
                            End If
                        Case IPTCNewsPhotoTag.ExcursionTolerance
                            If Me.mv_Value.Count > 0 Then
                                Return Me.mv_Value.getByte(0)
                            Else : Return 0
                            End If
                        Case IPTCNewsPhotoTag.BitsPerComponent
                            If Me.mv_Value.Count > 0 Then
                                Return Me.mv_Value.getByte(0)
                            Else : Return 0
                            End If
                        Case IPTCNewsPhotoTag.MaximumDensityRange
                            If Me.mv_Value.Count >= 2 Then
                                Return Me.mv_Value.getUShort(0)
                            Else : Return Nothing
                            End If
                        Case IPTCNewsPhotoTag.GammaCompensatedValue
                            If Me.mv_Value.Count >= 2 Then
                                Return Me.mv_Value.getUShort(0)
                            Else : Return Nothing
                            End If
                        ' Unlisted NewsPhoto tags, such as PictureNumber, come back as the raw
                        ' buffer.
                        Case Else
                            Return Me.mv_Value
                    End Select

                ' Records other than Envelope, Application and NewsPhoto have no typed decoding
                ' and always return the raw buffer. The setter likewise stores them through
                ' setString.
                Case Else

                    Return Me.mv_Value

            End Select

        End Get
        Set(ByVal Value As Object)
            ' In an instance member, a Static local keeps one value per instance and is
            ' initialised only on the first Set. strNumeric is built from strDigits. Both are
            ' passed as setString's third argument for the numeric text tags below, while free
            ' text passes Nothing.
            Static strDigits As String = ""
            Static strNumeric As String = strDigits & ""

            'set is Variant data, cast into specific type
            Select Case Me.Section

                ' The setter passes Value on as Object to a writer chosen by record and tag, and
                ' does no conversion itself. The typed writers match the getter: setUShort where
                ' the getter uses getUShort, setByte for getByte, and setDate/setTime for
                ' getDate/getTime.
                Case IPTCRecord.Envelope

                    ' This Select has no Case Else. An envelope tag without a Case writes nothing,
                    ' yet Dirty is still set after the Select.
                    Select Case CType(Me.Tag, IPTCEnvelopeTag)
                        Case IPTCEnvelopeTag.Version
                            ' The record Version tags pass 4 as setUShort's second argument, while
                            ' the other two-byte tags pass 0. The getter reads all of them the
                            ' same way.
                            Me.setUShort(Value, 4)
                        Case IPTCEnvelopeTag.Destination
                            ' Text tags receive a per-tag number as setString's second argument:
                            ' 1024 here, 10 for ServiceIdentifier and 32 for most identifiers. The
                            ' getter has no Case for these, so reading one back returns the raw
                            ' buffer.
                            Me.setString(Value, 1024, Nothing, Nothing)
                        Case IPTCEnvelopeTag.FileFormat
                            Me.setUShort(Value, 0)
                        Case IPTCEnvelopeTag.FileVersion
                            Me.setUShort(Value, 0)
                        Case IPTCEnvelopeTag.ServiceIdentifier
                            Me.setString(Value, 10, Nothing, Nothing)
                        Case IPTCEnvelopeTag.EnvelopeNumber
                            ' EnvelopeNumber passes strNumeric and EnvelopePriority passes
                            ' strDigits, which sets them apart from the free-text tags that pass
                            ' Nothing.
                            Me.setString(Value, 8, strNumeric, Nothing)
                        Case IPTCEnvelopeTag.ProductID
                            Me.setString(Value, 32, Nothing, Nothing)
                        Case IPTCEnvelopeTag.EnvelopePriority
                            Me.setString(Value, 1, strDigits, Nothing)
                        Case IPTCEnvelopeTag.DateSent
                            Me.setDate(Value)
                        Case IPTCEnvelopeTag.TimeSent
                            Me.setTime(Value)
                        Case IPTCEnvelopeTag.CodedCharacterSet
                            Me.setString(Value, 32, Nothing, Nothing)
                        Case IPTCEnvelopeTag.UniqueObjectName
                            Me.setString(Value, 32, Nothing, Nothing)
                        Case IPTCEnvelopeTag.ARMIdentifier
                            Me.setUShort(Value, 0)
                        Case IPTCEnvelopeTag.ARMVersion
                            Me.setUShort(Value, 0)
                    End Select

                Case IPTCRecord.Application

                    ' As in the envelope record, this Select has no Case Else. An application tag
                    ' without a Case writes nothing, but Dirty is still set.
                    Select Case CType(Me.Tag, IPTCApplicationTag)
                        Case IPTCApplicationTag.Version
                            ' This is one of only three application tags written with setUShort;
                            ' ObjectPreviewFileFormat and ObjectPreviewFileVersion are the other
                            ' two.
                            Me.setUShort(Value, 4)
                        Case IPTCApplicationTag.ObjectTypeReference
                        Case IPTCApplicationTag.ObjectAttributeReference
                            Me.setString(Value, -1, Nothing, Nothing)
                        Case IPTCApplicationTag.ObjectName
                            Me.setString(Value, 64, Nothing, Nothing)
                        Case IPTCApplicationTag.EditStatus
                            Me.setString(Value, 64, Nothing, Nothing)
                        Case IPTCApplicationTag.EditorialUpdate
                            Me.setString(Value, 2, strDigits, Nothing)
                        Case IPTCApplicationTag.Urgency
                            ' Urgency is written as one character with strDigits. That is the form
                            ' the getter reads back with Chr and Val.
                            Me.setString(Value, 1, strDigits, Nothing)
                        Case IPTCApplicationTag.SubjectReference
                            Me.setString(Value, 236, Nothing, Nothing)
                        Case IPTCApplicationTag.Category
                            Me.setString(Value, 3, Nothing, Nothing)
                        Case IPTCApplicationTag.SupplementalCategories
                            Me.setString(Value, 64, Nothing, Nothing)
                        Case IPTCApplicationTag.FixtureIdentifier
                            Me.setString(Value, 32, Nothing, Nothing)
                        Case IPTCApplicationTag.Keywords
                            Me.setString(Value, 64, Nothing, Nothing)
                        Case IPTCApplicationTag.ContentLocationCode
                            Me.setString(Value, 3, Nothing, Nothing)
                        Case IPTCApplicationTag.ContentLocationName
                            Me.setString(Value, 64, Nothing, Nothing)
                        ' Each date/time tag written here matches a getDate/getTime case in the
                        ' getter, so a new date tag needs both sides.
                        Case IPTCApplicationTag.ReleaseDate
                            Me.setDate(Value)
                        Case IPTCApplicationTag.ReleaseTime
                            Me.setTime(Value)
                        Case IPTCApplicationTag.ExpirationDate
                            Me.setDate(Value)
                        Case IPTCApplicationTag.ExpirationTime
                            Me.setTime(Value)
                        Case IPTCApplicationTag.SpecialInstructions
                            Me.setString(Value, 256, Nothing, Nothing)
                        Case IPTCApplicationTag.ActionAdvised
                            Me.setString(Value, 2, strDigits, Nothing)
                        Case IPTCApplicationTag.ReferenceService
                            Me.setString(Value, 10, Nothing, Nothing)
                        Case IPTCApplicationTag.ReferenceDate
                            Me.setDate(Value)
                        Case IPTCApplicationTag.ReferenceNumber
                            Me.setString(Value, 8, strNumeric, Nothing)
                        Case IPTCApplicationTag.DateCreated
                            Me.setDate(Value)
                        Case IPTCApplicationTag.TimeCreated
                            Me.setTime(Value)
                        Case IPTCApplicationTag.DigitalCreationDate
                            Me.setDate(Value)
                        Case IPTCApplicationTag.DigitalCreationTime
                            Me.setTime(Value)
                        Case IPTCApplicationTag.OriginatingProgram
                            Me.setString(Value, 32, Nothing, Nothing)
                        Case IPTCApplicationTag.ProgramVersion
                            Me.setString(Value, 10, Nothing, Nothing)
                        Case IPTCApplicationTag.ObjectCycle
                            Me.setString(Value, 1, "", Nothing)
                        Case IPTCApplicationTag.ByLine
                            Me.setString(Value, 32, Nothing, Nothing)
                        Case IPTCApplicationTag.ByLineTitle
                            Me.setString(Value, 32, Nothing, Nothing)
                        Case IPTCApplicationTag.City
                            Me.setString(Value, 32, Nothing, Nothing)
                        Case IPTCApplicationTag.SubLocation
                            Me.setString(Value, 32, Nothing, Nothing)
                        Case IPTCApplicationTag.ProvinceState
                            Me.setString(Value, 32, Nothing, Nothing)
                        Case IPTCApplicationTag.CountryPrimaryLocationCode
                            Me.setString(Value, 3, Nothing, Nothing)
                        Case IPTCApplicationTag.CountryPrimaryLocationName
                            Me.setString(Value, 64, Nothing, Nothing)
                        Case IPTCApplicationTag.OriginalTransmissionReference
                            Me.setString(Value, 32, Nothing, Nothing)
                        Case IPTCApplicationTag.Headline
                            Me.setString(Value, 256, Nothing, Nothing)
                        Case IPTCApplicationTag.Credit
                            Me.setString(Value, 32, Nothing, Nothing)
                        Case IPTCApplicationTag.Source
                            Me.setString(Value, 32, Nothing, Nothing)
                        Case IPTCApplicationTag.CopyrightNotice
                            Me.setString(Value, 128, Nothing, Nothing)
                        Case IPTCApplicationTag.Contact
                            Me.setString(Value, 128, Nothing, Nothing)
                        Case IPTCApplicationTag.CaptionAbstract
                            Me.setString(Value, 2000, Nothing, Nothing)
                        Case IPTCApplicationTag.WriterEditor
                            Me.setString(Value, 32, Nothing, Nothing)
                        Case IPTCApplicationTag.RasterizedCaption
                            Me.setString(Value, 7360, Nothing, Nothing)
                        Case IPTCApplicationTag.ImageType
                            Me.setString(Value, 2, Nothing, Nothing)
                        Case IPTCApplicationTag.ImageOrientation
                            Me.setString(Value, 1, "", Nothing)
                        Case IPTCApplicationTag.LanguageIdentifier
                            Me.setString(Value, 3, Nothing, Nothing)
                        Case IPTCApplicationTag.AudioType
                            Me.setString(Value, 2, Nothing, Nothing)
                        Case IPTCApplicationTag.AudioSamplingRate
                            Me.setString(Value, 6, strNumeric, Nothing)
                        Case IPTCApplicationTag.AudioSamplingResolution
                            Me.setString(Value, 2, strDigits, Nothing)
                        Case IPTCApplicationTag.AudioDuration
                            Me.setString(Value, 6, strNumeric, Nothing)
                        Case IPTCApplicationTag.AudioOutcue
                            Me.setString(Value, 64, Nothing, Nothing)
                        Case IPTCApplicationTag.ObjectPreviewFileFormat
                            Me.setUShort(Value, 0)
                        Case IPTCApplicationTag.ObjectPreviewFileVersion
                            Me.setUShort(Value, 0)
                        Case IPTCApplicationTag.ObjectPreviewData
                            ' ObjectPreviewData goes through setString with 256000 as its second
                            ' argument. The getter has no Case for it and returns the raw buffer.
                            Me.setString(Value, 256000, Nothing, Nothing)
                    End Select

                Case IPTCRecord.NewsPhoto

                    ' NewsPhoto writes mirror the getter tag for tag: the nine UShort tags use
                    ' setUShort and the ten byte tags use setByte. The remaining listed tags use
                    ' setString and read back raw.
                    Select Case CType(Me.Tag, IPTCNewsPhotoTag)
                        Case IPTCNewsPhotoTag.Version
                            Me.setUShort(Value, 0)
                        Case IPTCNewsPhotoTag.PictureNumber
                            Me.setString(Value, 16, Nothing, Nothing)
                        Case IPTCNewsPhotoTag.ImageWidth
                            Me.setUShort(Value, 0)
                        Case IPTCNewsPhotoTag.ImageHeight
                            Me.setUShort(Value, 0)
                        Case IPTCNewsPhotoTag.PixelWidth
                            Me.setUShort(Value, 0)
                        Case IPTCNewsPhotoTag.PixelHeight
                            Me.setUShort(Value, 0)
                        Case IPTCNewsPhotoTag.SupplementalType
                            Me.setByte(Value, 0)
                        Case IPTCNewsPhotoTag.ColorRepresentation
                            Me.setUShort(Value, 0)
                        Case IPTCNewsPhotoTag.InterchangeColorSpace
                            Me.setByte(Value, 0)
                        Case IPTCNewsPhotoTag.ColorSequence
                            Me.setByte(Value, 0)
                        Case IPTCNewsPhotoTag.ICCProfile
                            Me.setString(Value, -1, Nothing, Nothing)
                        Case IPTCNewsPhotoTag.ColorCalibrationMatrix
                            Me.setString(Value, -1, Nothing, Nothing)
                        ' LookupTable is the same member as LookUpTable in Description, because
                        ' Visual Basic names are case-insensitive.
                        Case IPTCNewsPhotoTag.LookupTable
                            Me.setString(Value, -1, Nothing, Nothing)
                        Case IPTCNewsPhotoTag.NumIndexEntries
                            Me.setUShort(Value, 0)
                        Case IPTCNewsPhotoTag.ColorPalette
                            Me.setString(Value, -1, Nothing, Nothing)
                        Case IPTCNewsPhotoTag.BitsPerSample
                            Me.setByte(Value, 0)
                        Case IPTCNewsPhotoTag.SampleStructure
                            Me.setByte(Value, 0)
                        Case IPTCNewsPhotoTag.ScanningDirection
                            Me.setByte(Value, 0)
                        Case IPTCNewsPhotoTag.ImageRotation
                            Me.setByte(Value, 0)
                        Case IPTCNewsPhotoTag.DataCompressionMethod
                        Case IPTCNewsPhotoTag.QuantizationMethod
                            Me.setByte(Value, 0)
                        Case IPTCNewsPhotoTag.EndPoints
                        Case IPTCNewsPhotoTag.ExcursionTolerance
                            Me.setByte(Value, 0)
                        Case IPTCNewsPhotoTag.BitsPerComponent
                            Me.setByte(Value, 0)
                        Case IPTCNewsPhotoTag.MaximumDensityRange
                            Me.setUShort(Value, 0)
                        Case IPTCNewsPhotoTag.GammaCompensatedValue
                            Me.setUShort(Value, 0)
                    End Select

                ' The three object records are stored with the same setString call as Case Else
                ' below. Any record outside the three typed ones is therefore written as a string.
                Case IPTCRecord.PreObject, IPTCRecord.Object, IPTCRecord.PostObject
                    Me.setString(Value, -1, Nothing, Nothing)

                Case Else
                    ' Once the Select ends, Dirty is set on every path, including a tag that
                    ' matched no Case and wrote nothing.
                    Me.setString(Value, -1, Nothing, Nothing)

            End Select

            'set dirty flag
            Me.Dirty = True
        End Set
    End Property

#End Region

#End Region

End Class
