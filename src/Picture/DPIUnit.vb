' Resolution unit choice; Unit is 0 and therefore the default.
Namespace Picture
Public Enum DPIUnit
  Unit = 0
  DPI = 1
  DPCM = 2
  Unknown = 3
End Enum
End Namespace
