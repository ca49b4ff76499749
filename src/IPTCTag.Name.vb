Partial Public Class IPTCTag

  ''' <summary>
  ''' Unlike Description and Value, this matches dataset numbers as literal integers, not enum
  ''' members. It returns an English label passed through Localizer.Translate. Every branch,
  ''' including each Case Else, returns, so the property always yields text.
  ''' </summary>
  Public ReadOnly Property Name() As String
    Get
      Select Case Section
        ' The literal numbers must equal the dataset numbers stored in Tag. For example, a Tag of
        ' 90 in this record yields the Coded Character Set label.
        Case IPTCRecord.Envelope
          Select Case Tag
            Case 0 : Return Localizer.Translate("Model Version")
            Case 5 : Return Localizer.Translate("Destination")
            Case 20 : Return Localizer.Translate("File Format")
            Case 22 : Return Localizer.Translate("File Version")
            Case 30 : Return Localizer.Translate("Service Identifier")
            Case 40 : Return Localizer.Translate("Envelope Number")
            Case 50 : Return Localizer.Translate("Product I.D.")
            Case 60 : Return Localizer.Translate("Priority")
            Case 70 : Return Localizer.Translate("Date Sent")
            Case 80 : Return Localizer.Translate("Time Sent")
            Case 90 : Return Localizer.Translate("Coded Character Set")
            Case 100 : Return Localizer.Translate("Unique Object Name")
            Case 120 : Return Localizer.Translate("ARM Identifier")
            Case 122 : Return Localizer.Translate("ARM Version")
            Case Else : Return xHexTag()
          End Select

        ' Numbers missing from this list fall to xHexTag. For example, 121 lies between the listed
        ' 120 and 122 and gets the raw form.
        Case IPTCRecord.Application
          Select Case Tag
            Case 0 : Return Localizer.Translate("Record Version")
            Case 3 : Return Localizer.Translate("Object Type Reference")
            Case 4 : Return Localizer.Translate("Object Attribute Reference")
            Case 5 : Return Localizer.Translate("Object Name")
            Case 7 : Return Localizer.Translate("Edit Status")
            Case 8 : Return Localizer.Translate("Editorial Update")
            Case 10 : Return Localizer.Translate("Urgency")
            Case 12 : Return Localizer.Translate("Subject Reference")
            Case 15 : Return Localizer.Translate("Category")
            Case 20 : Return Localizer.Translate("Supplemental Category")
            Case 22 : Return Localizer.Translate("Fixture Identifier")
            Case 25 : Return Localizer.Translate("Keywords")
            Case 26 : Return Localizer.Translate("Content Location Code")
            Case 27 : Return Localizer.Translate("Content Location Name")
            Case 30 : Return Localizer.Translate("Release Date")
            Case 35 : Return Localizer.Translate("Release Time")
            Case 37 : Return Localizer.Translate("Expiration Date")
            Case 38 : Return Localizer.Translate("Expiration Time")
            Case 40 : Return Localizer.Translate("Special Instructions")
            Case 42 : Return Localizer.Translate("Action Advised")
            Case 45 : Return Localizer.Translate("Reference Service")
            Case 47 : Return Localizer.Translate("Reference Date")
            Case 50 : Return Localizer.Translate("Reference Number")
            Case 55 : Return Localizer.Translate("Date Created")
            Case 60 : Return Localizer.Translate("Time Created")
            Case 62 : Return Localizer.Translate("Digital Creation Date")
            Case 63 : Return Localizer.Translate("Digital Creation Time")
            Case 65 : Return Localizer.Translate("Originating Program")
            Case 70 : Return Localizer.Translate("Program Version")
            Case 75 : Return Localizer.Translate("Object Cycle")
            Case 80 : Return Localizer.Translate("Byline")
            Case 85 : Return Localizer.Translate("Byline Title")
            Case 90 : Return Localizer.Translate("City")
            Case 92 : Return Localizer.Translate("Sub-location")
            Case 95 : Return Localizer.Translate("Province-State")
            Case 100 : Return Localizer.Translate("Country-Primary Location Code")
            Case 101 : Return Localizer.Translate("Country-Primary Location Name")
            Case 103 : Return Localizer.Translate("Original Transmission Reference")
            Case 105 : Return Localizer.Translate("Headline")
            Case 110 : Return Localizer.Translate("Credit")
            Case 115 : Return Localizer.Translate("Source")
            Case 116 : Return Localizer.Translate("Copyright Notice")
            Case 118 : Return Localizer.Translate("Contact")
            Case 120 : Return Localizer.Translate("Caption-Abstract")
            Case 122 : Return Localizer.Translate("Writer-Editor")

            Case 125 : Return Localizer.Translate("Rasterized Caption")
            Case 130 : Return Localizer.Translate("Image Type")
            Case 131 : Return Localizer.Translate("Image Orientation")
            Case 135 : Return Localizer.Translate("Language Identifier")
            Case 150 : Return Localizer.Translate("Audio Type")
            Case 151 : Return Localizer.Translate("Audio Sampling Rate")
            Case 152 : Return Localizer.Translate("Audio Sampling Resolution")
            Case 153 : Return Localizer.Translate("Audio Duration")
            Case 154 : Return Localizer.Translate("Audio Outcue")
            Case 200 : Return Localizer.Translate("Preview Format")
            Case 201 : Return Localizer.Translate("Preview Version")
            Case 202 : Return Localizer.Translate("Preview")
            Case Else : Return xHexTag()
          End Select


        ' These labels are keyed by number only, independent of the IPTCNewsPhotoTag enum that
        ' Description and Value use. Changing one list does not change the other.
        Case IPTCRecord.NewsPhoto
          Select Case Tag
            Case 0 : Return Localizer.Translate("NewsPhoto Version")
            Case 10 : Return Localizer.Translate("Prediction")
            Case 30 : Return Localizer.Translate("Pixel Size of Original Image")
            Case 50 : Return Localizer.Translate("ConfInterpretations")
            Case 55 : Return Localizer.Translate("ChannelsInES")
            Case 60 : Return Localizer.Translate("ColorRepresentation")
            Case 64 : Return Localizer.Translate("ParametersMetadata")
            Case 65 : Return Localizer.Translate("Original Editing Program")
            Case 66 : Return Localizer.Translate("Original Editing Program Version")
            Case 70 : Return Localizer.Translate("Scanner Type")
            Case 80 : Return Localizer.Translate("Pixel Resolution of Original Scanned Image")
            Case 84 : Return Localizer.Translate("Pixel Resolution Units")
            Case 85 : Return Localizer.Translate("Source of Color Transformation")
            Case 86 : Return Localizer.Translate("Equipment Manufacturer")
            Case 90 : Return Localizer.Translate("Equipment Model")
            Case 100 : Return Localizer.Translate("Source of Calibration")
            Case 102 : Return Localizer.Translate("Calibration Date")
            Case 110 : Return Localizer.Translate("Black Density Calibration Info")
            Case 120 : Return Localizer.Translate("Target Data 1")
            Case 125 : Return Localizer.Translate("Target Data 2")
            Case 130 : Return Localizer.Translate("Target Data 3")
            Case 135 : Return Localizer.Translate("Target Data 4")
            Case 140 : Return Localizer.Translate("Target Data 5 (Telegraphic)")
            Case 145 : Return Localizer.Translate("Target Data 6 (Telegraphic)")
            Case Else : Return xHexTag()
          End Select


        ' Four labels exist for this record; any other dataset number falls back to xHexTag.
        Case IPTCRecord.PreObject
          Select Case Tag
            Case 10 : Return Localizer.Translate("Size Mode")
            Case 20 : Return Localizer.Translate("Max Subfile Size")
            Case 90 : Return Localizer.Translate("ObjectSizeAnnounced")
            Case 95 : Return Localizer.Translate("Maximum ObjectSize")
            Case Else : Return xHexTag()
          End Select


        ' Only dataset 10 has a label in this record.
        Case IPTCRecord.Object
          Select Case Tag
            Case 10 : Return Localizer.Translate("SubFile")
            Case Else : Return xHexTag()
          End Select


        ' Only dataset 10 has a label here as well.
        Case IPTCRecord.PostObject
          Select Case Tag
            Case 10 : Return Localizer.Translate("ConfirmedDataSize")
            Case Else : Return xHexTag()
          End Select


        ' Select Case takes the first matching Case. If any IPTCRecord member listed above had the
        ' value 4, 5 or 6, that earlier branch would win. Otherwise these lines give the same
        ' result as Case Else.
        Case 4 : Return xHexTag()
        Case 5 : Return xHexTag()
        Case 6 : Return xHexTag()
        ' Any record without a branch above gets the same raw form as an unmapped tag.
        Case Else : Return xHexTag()

      End Select
    End Get
  End Property

End Class
