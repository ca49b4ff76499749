''' <summary>
''' Lists text encoding choices; UnKnown is declared first, so it has value 0 and is what an unset
''' variable holds.
''' </summary>
Public Enum BinaryCharSet
  UnKnown
  [Default]
  Ascii
  Macintosh
  UTF7
  UTF8
  UTF32
  Unicode
  CodePage
End Enum
