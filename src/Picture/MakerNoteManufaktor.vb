' Maker note vendors. None is 0 and Camera is 1, and the vendors follow consecutively from 2, so
' inserting a member shifts every later value.
Namespace Picture
Public Enum MakerNoteManufaktor
  None = 0
  Camera
#Region "MakerNotes"
  Canon
  Casio
  Casio2
  Epson
  FujiFilm
  GeneralImaging
  Hasselblad
  JVC
  Kodak
  KonikaMinolta
  Leica
  Mamiya
  Nikon
  Olympus
  Panasonic
  Pentax
  Ricoh
  Rollei
  Samsung
  Sanyo
  Sigma
  Supra
  Sony
  Sylkypix
  Yakumo
#End Region
End Enum
End Namespace
