Partial Public Class IPTCTag

    'Used for expanded data

    'Company or agency record
    'the Tag

    '0x80+ indicates a tag of extra length

    Public ReadOnly Property Description() As String
        Get
            ' Dispatch has two levels: Section picks the record branch, then Tag is matched
            ' against that record's enum. Every inner Select ends in a Case Else that calls
            ' xHexTag, so any tag gets some text back.
            Select Case Section
                Case IPTCRecord.Envelope
                    ' Tag is compared directly with the enum members, and Select Case takes the
                    ' first equal Case. If two members shared a value, the later Case could never
                    ' be reached.
                    Select Case Tag
                        ' Each mapped tag returns its own literal passed through ak.gw. Adding a
                        ' tag here does not add it to Name, which matches raw numbers, or to
                        ' Value, which needs its own Cases in getter and setter.
                        Case IPTCEnvelopeTag.Version
                            Return ak.gw("")
                        Case IPTCEnvelopeTag.Destination
                            Return ak.gw("")
                        Case IPTCEnvelopeTag.FileFormat
                            Return ak.gw("")
                        Case IPTCEnvelopeTag.FileVersion
                            Return ak.gw("")
                        Case IPTCEnvelopeTag.ServiceIdentifier
                            Return ak.gw("")
                        Case IPTCEnvelopeTag.EnvelopeNumber
                            Return ak.gw("")
                        Case IPTCEnvelopeTag.ProductID
                            Return ak.gw("")
                        Case IPTCEnvelopeTag.EnvelopePriority
                            Return ak.gw("")
                        Case IPTCEnvelopeTag.DateSent
                            Return ak.gw("")
                        Case IPTCEnvelopeTag.TimeSent
                            Return ak.gw("")

                        Case IPTCEnvelopeTag.CodedCharacterSet
                            Return ak.gw("")

                        Case IPTCEnvelopeTag.UniqueObjectName
                            Return ak.gw("")

                        Case IPTCEnvelopeTag.ARMIdentifier
                            Return ak.gw("")

                        Case IPTCEnvelopeTag.ARMVersion
                            Return ak.gw("")


                        ' Any envelope dataset number without a Case above gets the raw form from
                        ' the instance xHexTag.
                        Case Else
                            Return xHexTag() 'Not mapped
                    End Select

                ' The application record has the longest list. Its Case Else at the end behaves
                ' exactly like the envelope branch.
                Case IPTCRecord.Application
                    Select Case Tag
                        Case IPTCApplicationTag.Version
                            Return ak.gw("")
                        Case IPTCApplicationTag.ObjectTypeReference
                            Return ak.gw("")
                        Case IPTCApplicationTag.ObjectAttributeReference
                            Return ak.gw("")
                        Case IPTCApplicationTag.ObjectName
                            Return ak.gw("")
                        Case IPTCApplicationTag.EditStatus
                            Return ak.gw("")
                        Case IPTCApplicationTag.EditorialUpdate
                            Return ak.gw("")
                        Case IPTCApplicationTag.Urgency
                            Return ak.gw("")
                        Case IPTCApplicationTag.SubjectReference
                            Return ak.gw("")
                        Case IPTCApplicationTag.Category
                            Return ak.gw("")
                        Case IPTCApplicationTag.SupplementalCategories
                            Return ak.gw("")
                        Case IPTCApplicationTag.FixtureIdentifier
                            Return ak.gw("")
                        Case IPTCApplicationTag.Keywords
                            Return ak.gw("")
                        Case IPTCApplicationTag.ContentLocationCode
                            Return ak.gw("")
                        Case IPTCApplicationTag.ContentLocationName
                            Return ak.gw("")
                        Case IPTCApplicationTag.ReleaseDate
                            Return ak.gw("")
                        Case IPTCApplicationTag.ReleaseTime
                            Return ak.gw("")
                        Case IPTCApplicationTag.ExpirationDate
                            Return ak.gw("")
                        Case IPTCApplicationTag.ExpirationTime
                            Return ak.gw("")
                        Case IPTCApplicationTag.SpecialInstructions
                            Return ak.gw("")
                        Case IPTCApplicationTag.ActionAdvised
                            Return ak.gw("")
                        Case IPTCApplicationTag.ReferenceService
                            Return ak.gw("")
                        Case IPTCApplicationTag.ReferenceDate
                            Return ak.gw("")
                        Case IPTCApplicationTag.ReferenceNumber
                            Return ak.gw("")
                        Case IPTCApplicationTag.DateCreated
                            Return ak.gw("")
                        Case IPTCApplicationTag.TimeCreated
                            Return ak.gw("")
                        Case IPTCApplicationTag.DigitalCreationDate
                            Return ak.gw("")
                        Case IPTCApplicationTag.DigitalCreationTime
                            Return ak.gw("")
                        Case IPTCApplicationTag.OriginatingProgram
                            Return ak.gw("")
                        Case IPTCApplicationTag.ProgramVersion
                            Return ak.gw("")
                        Case IPTCApplicationTag.ObjectCycle
                            Return ak.gw("")
                        Case IPTCApplicationTag.ByLine
                            Return ak.gw("")
                        Case IPTCApplicationTag.ByLineTitle
                            Return ak.gw("")
                        Case IPTCApplicationTag.City
                            Return ak.gw("")
                        Case IPTCApplicationTag.SubLocation
                            Return ak.gw("")
                        Case IPTCApplicationTag.ProvinceState
                            Return ak.gw("")
                        Case IPTCApplicationTag.CountryPrimaryLocationCode
                            Return ak.gw("")
                        Case IPTCApplicationTag.CountryPrimaryLocationName
                            Return ak.gw("")
                        Case IPTCApplicationTag.OriginalTransmissionReference
                            Return ak.gw("")
                        Case IPTCApplicationTag.Headline
                            Return ak.gw("")
                        Case IPTCApplicationTag.Credit
                            Return ak.gw("")
                        Case IPTCApplicationTag.Source
                            Return ak.gw("")
                        Case IPTCApplicationTag.CopyrightNotice
                            Return ak.gw("")
                        Case IPTCApplicationTag.Contact
                            Return ak.gw("")
                        Case IPTCApplicationTag.CaptionAbstract
                            Return ak.gw("")
                        Case IPTCApplicationTag.WriterEditor
                            Return ak.gw("")
                        Case IPTCApplicationTag.RasterizedCaption
                            Return ak.gw("")
                        Case IPTCApplicationTag.ImageType
                            Return ak.gw("")
                        Case IPTCApplicationTag.ImageOrientation
                            Return ak.gw("")
                        Case IPTCApplicationTag.LanguageIdentifier
                            Return ak.gw("")
                        Case IPTCApplicationTag.AudioType
                            Return ak.gw("")
                        Case IPTCApplicationTag.AudioSamplingRate
                            Return ak.gw("")
                        Case IPTCApplicationTag.AudioSamplingResolution
                            Return ak.gw("")
                        Case IPTCApplicationTag.AudioDuration
                            Return ak.gw("")
                        Case IPTCApplicationTag.AudioOutcue
                            Return ak.gw("")
                        Case IPTCApplicationTag.ObjectPreviewFileFormat
                            Return ak.gw("")
                        Case IPTCApplicationTag.ObjectPreviewFileVersion
                            Return ak.gw("")
                        Case IPTCApplicationTag.ObjectPreviewData
                            Return ak.gw("")


                        Case Else
                            Return xHexTag() 'Not mapped
                    End Select

                ' Only the IPTCNewsPhotoTag members listed below are mapped here. Name selects on
                ' raw numbers for this record, so the two properties have to be updated
                ' separately.
                Case IPTCRecord.NewsPhoto
                    Select Case Tag
                        Case IPTCNewsPhotoTag.Version
                            Return ak.gw("")
                        Case IPTCNewsPhotoTag.PictureNumber
                            Return ak.gw("")

                        Case IPTCNewsPhotoTag.ImageWidth
                            Return ak.gw("")
                        Case IPTCNewsPhotoTag.ImageHeight
                            Return ak.gw("")
                        Case IPTCNewsPhotoTag.PixelWidth
                            Return ak.gw("")
                        Case IPTCNewsPhotoTag.PixelHeight
                            Return ak.gw("")
                        Case IPTCNewsPhotoTag.SupplementalType
                            Return ak.gw("")


                        Case IPTCNewsPhotoTag.ColorRepresentation
                            Return ak.gw("")
                        Case IPTCNewsPhotoTag.InterchangeColorSpace
                            Return ak.gw("")
                        Case IPTCNewsPhotoTag.ColorSequence
                            Return ak.gw("")
                        Case IPTCNewsPhotoTag.ICCProfile
                            Return ak.gw("")
                        Case IPTCNewsPhotoTag.ColorCalibrationMatrix
                            Return ak.gw("")
                        Case IPTCNewsPhotoTag.LookUpTable
                            Return ak.gw("")
                        Case IPTCNewsPhotoTag.NumIndexEntries
                            Return ak.gw("")
                        Case IPTCNewsPhotoTag.ColorPalette
                            Return ak.gw("")
                        Case IPTCNewsPhotoTag.BitsPerSample
                            Return ak.gw("")


                        Case IPTCNewsPhotoTag.SampleStructure
                            Return ak.gw("")
                        Case IPTCNewsPhotoTag.ScanningDirection
                            Return ak.gw("")
                        Case IPTCNewsPhotoTag.ImageRotation
                            Return ak.gw("")

                        Case IPTCNewsPhotoTag.DataCompressionMethod
                            Return ak.gw("")
                        Case IPTCNewsPhotoTag.QuantizationMethod
                            Return ak.gw("")

                        Case IPTCNewsPhotoTag.EndPoints
                            Return ak.gw("")
                        Case IPTCNewsPhotoTag.ExcursionTolerance
                            Return ak.gw("")

                        Case IPTCNewsPhotoTag.BitsPerComponent
                            Return ak.gw("")


                        Case IPTCNewsPhotoTag.MaximumDensityRange
                            Return ak.gw("")

                        Case IPTCNewsPhotoTag.GammaCompensatedValue
                            Return ak.gw("")

                        Case Else
                            Return xHexTag() 'Not mapped

                    End Select

                ' PreObject, Object and PostObject each map only one to four tags. Their Case Else
                ' calls xHexTag the same way as the larger records.
                Case IPTCRecord.PreObject

                    Select Case Tag
                        Case IPTCPreObjectTag.SizeMode
                            Return ak.gw("")
                        Case IPTCPreObjectTag.MaxSubFileSize
                            Return ak.gw("")
                        Case IPTCPreObjectTag.ObjectSizeAnnounced
                            Return ak.gw("")
                        Case IPTCPreObjectTag.MaximumObjectSize
                            Return ak.gw("")
                        Case Else
                            Return xHexTag()
                    End Select

                ' Only SubFile is mapped in this record; any other dataset number falls to
                ' xHexTag.
                Case IPTCRecord.Object


                    Select Case Tag
                        Case IPTCObjectTag.SubFile
                            Return ak.gw("")
                        Case Else
                            Return xHexTag()
                    End Select

                ' Only ConfirmedObjectSize is mapped in this record.
                Case IPTCRecord.PostObject


                    Select Case Tag
                        Case IPTCPostObjectTag.ConfirmedObjectSize
                            Return ak.gw("")
                        Case Else
                            Return xHexTag()
                    End Select

            End Select
            ' This is reached only when Section matches none of the six record Cases, because
            ' every inner branch returns on all paths. Such records get the same raw form.
            Return xHexTag()
        End Get
    End Property

    'This is the tag in the most raw form...
    Public Function xHexTag() As String
        ' The section becomes decimal text (CByte, then string concatenation), while the tag uses
        ' Hex. Right(…, 2) keeps only the last two characters of each part, so the result has at
        ' most four characters. A section of 240 contributes "40" and a tag of 255 contributes
        ' "FF".
        Return Right(ak.gw("") & CByte(Me.Section), 2) & Right(ak.gw("") & Hex(Me.Tag), 2)
    End Function

    ''' <summary>
    ''' This shared overload serves callers that hold only a record and a dataset number. It formats
    ''' each with a format string from ak.gw and joins them with no Right trimming. Description and
    ''' Name call the parameterless instance form, not this one.
    ''' </summary>
    Public Shared Function xHexTag(ByVal Section As IPTCRecord, ByVal Tag As Byte) As String
        Return Section.ToString(ak.gw("")) & Tag.ToString(ak.gw(""))
    End Function



    ''' <summary>
    ''' Gives the size of the tag as a serialized block: a fixed 5-byte overhead, plus
    ''' ExtendedLength extra bytes when that is positive, plus the value bytes. ExtendedLength 0
    ''' with a 12-byte value gives 17; ExtendedLength 4 with 70,000 bytes gives 70,009.
    ''' </summary>
    Public Function Length() As Integer
        ' A zero or negative ExtendedLength takes the short branch, so it never lowers the total
        ' below 5 plus the value bytes.
        If Me.ExtendedLength > 0 Then
            Return 5 + Me.ExtendedLength + mv_Value.Count
        Else
            Return 5 + mv_Value.Count
        End If
    End Function

End Class
