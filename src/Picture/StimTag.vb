' Tag numbers 0 to 19 for Stim data, consecutive with no gaps and stored as UShort; StimVersion at
' 0 is the default.
Namespace Picture
Public Enum StimTag As UShort
  StimVersion = 0
  ApplicationData = 1
  ImageArrangement = 2
  ImageRotation = 3
  ScalingFactor = 4
  CropSizeX = 5
  CropSizeY = 6
  CropOffsetX = 7
  CropOffsetY = 8
  ViewType = 9
  RepresentativeImage = 10
  ConvergenceBaseImage = 11
  AssumedDisplaySize = 12
  AssumedViewDistance = 13
  RepresentativeDisparityNear = 14
  RepresentativeDisparityFar = 15
  InitialDisplayEffect = 16
  ConvergenceDistance = 17
  CameraArrangementInterval = 18
  ShootingCount = 19
End Enum
End Namespace
