' Holds one JPEG marker with its payload and derives the byte counts and sort rank a writer needs.
' Length is the value of the segment's length field, which counts its own two bytes, and Size adds
' the two marker bytes on top. SOI and EOI carry no payload, while DATA, ranked between SOS and
' EOI, is counted as bare bytes with neither field. Ordnung ranks markers so segments can be
' ordered from SOI first to EOI last.
Namespace Picture
<System.Diagnostics.DebuggerDisplay("JPEGMarker({Marker}): Size={Length}")> _
Public Class JPEGMarker
  <System.Diagnostics.DebuggerDisplay("Marker: {Marker.ToString}")> _
  Public Marker As JPEG_Marker
  Private mv_oData As Binary
  Friend TemporaryOffset As Integer

  Public Sub New()
    mv_oData = New Binary
    Marker = JPEG_Marker.DATA
  End Sub

  Public Sub New(ByVal Marker As JPEG_Marker, ByRef Data As Binary)
    mv_oData = Data
    Me.Marker = Marker
  End Sub

  Public Property Data() As Binary
    Get
      Return mv_oData
    End Get
    Set(value As Binary)
      mv_oData = value
    End Set
  End Property

  Public ReadOnly Property Length() As Integer
    Get
      Select Case Marker
        Case JPEG_Marker.DATA : Return mv_oData.Count
        Case JPEG_Marker.SOI
          Return 0
        Case JPEG_Marker.EOI
          Return 0
      End Select
      ' Adds the two bytes of the length field itself, so a 14-byte APP0 payload gives 16.
      Length = mv_oData.Count + 2
    End Get
  End Property

  Public ReadOnly Property Size() As Integer
    Get
      Select Case Marker
        Case JPEG_Marker.DATA : Return mv_oData.Count
        Case JPEG_Marker.SOI
          Return 2
        Case JPEG_Marker.EOI
          Return 2
      End Select
      ' Adds the two marker bytes to Length, so the same 14-byte payload occupies 18 bytes.
      Return mv_oData.Count + 4
    End Get
  End Property

  Public ReadOnly Property Name() As String
    Get
      Return Marker.ToString
    End Get
  End Property

  ''' <summary>
  ''' SOI is 0, APP0 to APP15 are 1 to 16, COM is 17, DQT is 18 and unlisted markers are 19. The SOF
  ''' markers and DHT span 20 to 34, SOS is 36, DATA 37 and EOI 38. DRI shares 20 with SOF0, so
  ''' their relative order is left to the sort.
  ''' </summary>
  Public ReadOnly Property Ordnung() As Integer
    Get
      Select Case Marker
        Case JPEG_Marker.DATA : Return 37
        Case JPEG_Marker.SOF0 : Return 20
        Case JPEG_Marker.SOF1 : Return 21
        Case JPEG_Marker.SOF2 : Return 22
        Case JPEG_Marker.SOF3 : Return 23
        Case JPEG_Marker.DHT : Return 24
        Case JPEG_Marker.SOF5 : Return 25
        Case JPEG_Marker.SOF6 : Return 26
        Case JPEG_Marker.SOF7 : Return 27
        Case JPEG_Marker.SOF8 : Return 28
        Case JPEG_Marker.SOF9 : Return 29
        Case JPEG_Marker.SOF10 : Return 30
        Case JPEG_Marker.SOF11 : Return 31
        Case JPEG_Marker.SOF13 : Return 32
        Case JPEG_Marker.SOF14 : Return 33
        Case JPEG_Marker.SOF15 : Return 34
        Case JPEG_Marker.SOS : Return 36
        Case JPEG_Marker.DQT : Return 18
        Case JPEG_Marker.SOI : Return 0
        Case JPEG_Marker.DRI : Return 20
        Case JPEG_Marker.EOI : Return 38
        Case JPEG_Marker.APP0 : Return 1
        Case JPEG_Marker.APP1 : Return 2
        Case JPEG_Marker.APP2 : Return 3
        Case JPEG_Marker.APP3 : Return 4
        Case JPEG_Marker.APP4 : Return 5
        Case JPEG_Marker.APP5 : Return 6
        Case JPEG_Marker.APP6 : Return 7
        Case JPEG_Marker.APP7 : Return 8
        Case JPEG_Marker.APP8 : Return 9
        Case JPEG_Marker.APP9 : Return 10
        Case JPEG_Marker.APP10 : Return 11
        Case JPEG_Marker.APP11 : Return 12
        Case JPEG_Marker.APP12 : Return 13
        Case JPEG_Marker.APP13 : Return 14
        Case JPEG_Marker.APP14 : Return 15
        Case JPEG_Marker.APP15 : Return 16
        Case JPEG_Marker.COM : Return 17
      End Select
      Return 19
    End Get

  End Property

End Class
End Namespace
