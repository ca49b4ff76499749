Namespace Picture
''' <summary>
''' A tag as IFD.Tag hands it out through UNI_IFD: its number, type and value.
''' </summary>
Public Class UNI_Tag
    Public Tag As ExifTag
    Public ValueType As TIFF_IFDType
    Public Value As Object
End Class
End Namespace
