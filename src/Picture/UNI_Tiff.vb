' Declares access to a container's numbered pages and to its Exif, GPS and IPTC sections, each
' section with an exists check.
Namespace Picture
Public Interface UNI_Tiff
    ''' <summary>
    ''' Returns another UNI_Tiff, unlike ExifIFD.
    ''' </summary>
    Function ExifObject() As Global.RenraRia.Picture.UNI_Tiff
    Function IPTCExists() As Boolean
    Function IPTCObject() As Binary
    Function ExifExists() As Boolean
    Function ExifIFD() As UNI_IFD
    Function GPSExists() As Boolean
    Function GPSIFD() As UNI_IFD
    Function Page(ByVal index As Integer) As UNI_IFD
    Property ByteOrder() As String
End Interface
End Namespace
