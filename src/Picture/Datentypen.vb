' Describes JPEG marker segments and frame header details as value types. JPEG_MarkerReferenz
' records a marker with its length, position and name, and derives a numeric rank, Ordnung,
' whenever its Marker property is assigned, giving every marker a fixed relative position. SOF
' holds frame parameters and turns its compression marker and sampling value into display text
' through StringDecoder.Decode. Neither structure reads or writes files itself; callers fill the
' public fields.
Option Strict Off
Namespace Picture
''' <summary>
''' Being a Structure, each copy carries its own Marker and Ordnung, so assigning Marker through a
''' copy leaves the original's rank unchanged.
''' </summary>
Public Structure JPEG_MarkerReferenz
    Private mv_Marker As JPEG_Marker

    Public Length As UShort
    Public EntryPoint As Long
    Public APPName As String
    ''' <summary>
    ''' Ordnung is public and can be set directly, but any later assignment to Marker overwrites it;
    ''' before Marker is first assigned it holds 0, the same rank SOI gets.
    ''' </summary>
    Public Ordnung As Integer

    Public Property Marker() As JPEG_Marker
        Get
            Return mv_Marker
        End Get
        Set(ByVal Value As JPEG_Marker)
            ' The backing field is stored first and the Select below works from it, so right after
            ' this setter runs, Marker and Ordnung match.
            mv_Marker = Value
            ' The ranks run as follows. SOI is 0 and APP0 to APP15 are 1 to 16. COM is 17, DQT is
            ' 18 and any unlisted marker is 19. SOF0 and DRI are both 20, SOF1 to SOF3 are 21 to
            ' 23 and DHT is 24. SOF5 to SOF15 are 25 to 34, SOS is 36, DATA is 37 and EOI is 38.
            ' For example, assigning APP13 yields 14, and DRI ties with SOF0 at 20.
            Select Case mv_Marker
                Case JPEG_Marker.DATA
                    Ordnung = 37
                Case JPEG_Marker.SOF0
                    Ordnung = 20
                Case JPEG_Marker.SOF1
                    Ordnung = 21
                Case JPEG_Marker.SOF2
                    Ordnung = 22
                Case JPEG_Marker.SOF3
                    Ordnung = 23
                Case JPEG_Marker.DHT
                    Ordnung = 24
                Case JPEG_Marker.SOF5
                    Ordnung = 25
                Case JPEG_Marker.SOF6
                    Ordnung = 26
                Case JPEG_Marker.SOF7
                    Ordnung = 27
                Case JPEG_Marker.SOF8
                    Ordnung = 28
                Case JPEG_Marker.SOF9
                    Ordnung = 29
                Case JPEG_Marker.SOF10
                    Ordnung = 30
                Case JPEG_Marker.SOF11
                    Ordnung = 31
                Case JPEG_Marker.SOF13
                    Ordnung = 32
                Case JPEG_Marker.SOF14
                    Ordnung = 33
                Case JPEG_Marker.SOF15
                    Ordnung = 34
                Case JPEG_Marker.SOS
                    Ordnung = 36
                Case JPEG_Marker.DQT
                    Ordnung = 18
                Case JPEG_Marker.SOI
                    Ordnung = 0
                Case JPEG_Marker.DRI
                    Ordnung = 20
                Case JPEG_Marker.EOI
                    Ordnung = 38
                Case JPEG_Marker.APP0
                    Ordnung = 1
                Case JPEG_Marker.APP1
                    Ordnung = 2
                Case JPEG_Marker.APP2
                    Ordnung = 3
                Case JPEG_Marker.APP3
                    Ordnung = 4
                Case JPEG_Marker.APP4
                    Ordnung = 5
                Case JPEG_Marker.APP5
                    Ordnung = 6
                Case JPEG_Marker.APP6
                    Ordnung = 7
                Case JPEG_Marker.APP7
                    Ordnung = 8
                Case JPEG_Marker.APP8
                    Ordnung = 9
                Case JPEG_Marker.APP9
                    Ordnung = 10
                Case JPEG_Marker.APP10
                    Ordnung = 11
                Case JPEG_Marker.APP11
                    Ordnung = 12
                Case JPEG_Marker.APP12
                    Ordnung = 13
                Case JPEG_Marker.APP13
                    Ordnung = 14
                Case JPEG_Marker.APP14
                    Ordnung = 15
                Case JPEG_Marker.APP15
                    Ordnung = 16
                Case JPEG_Marker.COM
                    Ordnung = 17
                ' Markers without their own case, such as DAC, land at 19, after DQT and before
                ' the frame markers.
                Case Else
                    Ordnung = 19
            End Select
        End Set
    End Property
End Structure

Public Structure SOF
    Private mv_Compression As JPEG_Marker
    Public DataPrecision As Byte
    Public Height As Integer
    Public Width As Integer
    Public Components As Integer
    Public XSampling As Integer
    Public YSampling As Integer

    ''' <summary>
    ''' Plain pass-through; CompressionName reads the backing field directly, so it sees the same
    ''' value.
    ''' </summary>
    Public Property Compression() As JPEG_Marker
        Get
            Return mv_Compression
        End Get
        Set(ByVal Value As JPEG_Marker)
            mv_Compression = Value
        End Set
    End Property

    Public Function CompressionName() As String
        Select Case mv_Compression
            ' SOF0 and SOF1 share one result, as do DHT and DAC below; every other marker,
            ' including non-frame markers, gets the Else text.
            Case JPEG_Marker.SOF0, JPEG_Marker.SOF1
                Return StringDecoder.Decode("")
            Case JPEG_Marker.SOF2
                Return StringDecoder.Decode("")
            Case JPEG_Marker.SOF3
                Return StringDecoder.Decode("")
            Case JPEG_Marker.SOF5
                Return StringDecoder.Decode("")
            Case JPEG_Marker.SOF6
                Return StringDecoder.Decode("")
            Case JPEG_Marker.SOF7
                Return StringDecoder.Decode("")
            Case JPEG_Marker.SOF8
                Return StringDecoder.Decode("")
            Case JPEG_Marker.SOF9
                Return StringDecoder.Decode("")
            Case JPEG_Marker.SOF10
                Return StringDecoder.Decode("")
            Case JPEG_Marker.SOF11
                Return StringDecoder.Decode("")
            Case JPEG_Marker.SOF13
                Return StringDecoder.Decode("")
            Case JPEG_Marker.SOF14
                Return StringDecoder.Decode("")
            Case JPEG_Marker.SOF15
                Return StringDecoder.Decode("")
            Case JPEG_Marker.DHT, JPEG_Marker.DAC
                Return StringDecoder.Decode("")
            Case Else
                Return StringDecoder.Decode("")
        End Select
    End Function

    Public Function Sampling() As String
        ' Only YSampling is consulted, and XSampling plays no part. The listed values are hex 11,
        ' 12, 14, 21, 22, 24, 41 and 42, and each has its own decoded label.
        Select Case YSampling
            Case 17
                Return StringDecoder.Decode("1ľȷ̸е")
            Case 18
                Return StringDecoder.Decode("1ľȷ̸б")
            Case 20
                Return StringDecoder.Decode("1ľȷ̸а")
            Case 33
                Return StringDecoder.Decode("1ľȱ̸г")
            Case 34
                Return StringDecoder.Decode("1ľȱ̸б")
            Case 36
                Return StringDecoder.Decode("1ľȱ̸а")
            Case 65
                Return StringDecoder.Decode("1ľȲ̸а")
            Case 66
                Return StringDecoder.Decode("1ľȲ̸б")
            Case Else
                ' An unlisted value is shown as the hex form of the number between two decoded
                ' pieces; for example, 50 puts "32" between them and 255 puts "FF".
                Return StringDecoder.Decode(")") & Hex(YSampling) & StringDecoder.Decode("jĨ")
        End Select
    End Function
End Structure
End Namespace
