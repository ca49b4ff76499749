Namespace Picture
''' <summary>
''' Values are the type field in the low 24 bits of an MP entry attribute, so mask off the upper
''' flag and format bits before comparing.
''' </summary>
Public Enum MPTypeCode As UInteger
  ' Baseline 
  Baseline_MP_PrimaryImage = &H30000
  ' Large Thumbnail(Class 1)
  LargeThumbnailClass1 = &H10001
  ' Large Thumbnail(Class 2)
  LargeThumbnailClass2 = &H10002
  ''' <summary>
  ''' These aliases share the values of the Class 1 and Class 2 codes.
  ''' </summary>
  LargeThumbnailVGA = &H10001
  LargeThumbnailFullHD = &H10002
  ' Multi-Frame Images-Panorama
  MultiFrameImagePanorama = &H20001
  ' Multi-Frame Images-Disparity
  MultiFrameImageDisparity = &H20002
  ' Multi-Frame Images-Multi Angle
  MultiFrameImageMultiAngle = &H20003
  ' Undefined
  Undefined = &H0
End Enum
Public Enum MPFileFormat As UInteger
  JPEG = &H0
End Enum
End Namespace
