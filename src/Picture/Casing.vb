' Letter-case choice; None is 0 and so is the default.
Namespace Picture
Public Enum Casing
  None = 0
  Upper = 1
  Lower = 2
End Enum
End Namespace
