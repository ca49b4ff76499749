' JPEG kinds and chroma subsampling codes. Each SubSampling byte holds the horizontal factor in
' its high nibble and the vertical factor in its low nibble, for example &H22 is 2 by 2.
Namespace Picture
Public Enum JPEGType
  JPEG
  Thumbnail
End Enum
Public Enum SubSampling As Byte
  Sampling_4_4_4 = &H11
  Sampling_4_4_0 = &H12
  Sampling_4_4_1 = &H14
  Sampling_4_2_2 = &H21
  Sampling_4_2_0 = &H22
  Sampling_4_2_1 = &H24
  Sampling_4_1_1 = &H41
  Sampling_4_1_0 = &H42
End Enum
End Namespace
