' Sort direction as a sign, so a comparison result multiplied by it keeps or reverses its order,
' for example 1 * Dsc = -1.
Namespace Enums
Public Enum SortDirection
  Asc = 1
  Dsc = -1
End Enum
End Namespace
