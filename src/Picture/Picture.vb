Imports System.IO

Namespace Picture
''' <summary>
''' Öffnet eine Bilddatei im Format, das ihre ersten Bytes zeigen (JPEG; TIFF und die TIFF-basierten
''' RAW-Formate; CRW über CIFF; PNG), mit den Formatklassen zum Bearbeiten, oder schreibgeschützt mit
''' den schnellen Lesern FastJPEG/FastTIFF. Die Datei bleibt nicht geöffnet.
''' </summary>
Public Class Picture
    Implements IDisposable

    Private mv_File As String
    Private mv_Type As Type = Type.Nothing
    Private mv_ReadOnly As Boolean
    Private mv_Object As MetaPicture

    ''' <param name="File">Bilddatei</param>
    ''' <param name="ReadOnlyFast">True: schreibgeschützt mit FastJPEG/FastTIFF öffnen (Typ = Fotocode + 100)</param>
    Public Sub New(ByVal File As String, ByVal ReadOnlyFast As Boolean)
        mv_File = File
        Try
            mv_ReadOnly = ReadOnlyFast OrElse (IO.File.GetAttributes(File) And FileAttributes.ReadOnly) = FileAttributes.ReadOnly
            Dim bin As New Binary(Nothing, "II", "", BinaryCharSet.Default, -1)
            If Not bin.ReadFile(File, -1) Then mv_Type = Type.IOError : Return
            Dim found As Type = FileType(bin)
            If found = Type.Nothing Then Return
            If ReadOnlyFast Then
                Select Case found
                    Case Type.JPEG : mv_Object = New FastJPEG(File)
                    Case Type.CRW, Type.PNG : Return
                    Case Else : mv_Object = New FastTIFF(File)
                End Select
                found += 100
            Else
                Select Case found
                    Case Type.JPEG : mv_Object = New JPEG(bin)
                    Case Type.CRW : mv_Object = New CIFF(bin)
                    Case Type.PNG : mv_Object = New PNG(bin)
                    Case Else : mv_Object = New Tiff(bin, bin.getUShort(2))
                End Select
            End If
            If mv_Object.Init() Then mv_Type = found
        Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is UnauthorizedAccessException OrElse TypeOf ex Is ArgumentException OrElse TypeOf ex Is NotSupportedException
            mv_Type = Type.IOError
        End Try
    End Sub

    ''' <summary>
    ''' Format nach den ersten Bytes: JPEG, TIFF (Kennung 42, mit "CR" dahinter CR2), ORF, Panasonic/Leica-RAW, CRW, PNG.
    ''' </summary>
    Private Shared Function FileType(ByVal bin As Binary) As Type
        If bin.Count < 12 Then Return Type.Nothing
        If bin.getByte(0) = &HFF AndAlso bin.getByte(1) = &HD8 Then Return Type.JPEG
        If bin.getByte(0) = &H89 AndAlso bin.getString(1, 3) = "PNG" Then Return Type.PNG
        Dim order As String = bin.getString(0, 2)
        If order <> "II" AndAlso order <> "MM" Then Return Type.Nothing
        bin.ByteOrder = order
        Select Case bin.getUShort(2)
            Case 42 : Return If(bin.getString(8, 2) = "CR", Type.CR2, Type.TIFF)
            Case &H4F52, &H5352 : Return Type.ORF
            Case &H55 : Return Type.PANALEICA
            Case &H1A : If bin.Count > 14 AndAlso bin.getString(6, 8) = "HEAPCCDR" Then Return Type.CRW
        End Select
        Return Type.Nothing
    End Function

    ''' <summary>True für eine Datei in einem Format, das New öffnet.</summary>
    Public Shared Function TestFileType(ByVal File As String) As Boolean
        Try
            Dim head(15) As Byte
            Using f As New FileStream(File, FileMode.Open, FileAccess.Read)
                ReDim Preserve head(f.Read(head, 0, head.Length) - 1)
            End Using
            Return FileType(New Binary(head, "II", "", BinaryCharSet.Default, -1)) <> Type.Nothing
        Catch
            Return False
        End Try
    End Function

    ''' <summary>Format; Type.IOError wenn die Datei nicht gelesen werden konnte, Type.Nothing wenn unbekannt.</summary>
    Public ReadOnly Property ImageType() As Type
        Get
            Return mv_Type
        End Get
    End Property

    ''' <summary>True für eine schreibgeschützte oder mit den schnellen Lesern geöffnete Datei.</summary>
    Public ReadOnly Property IsReadOnly() As Boolean
        Get
            Return mv_ReadOnly
        End Get
    End Property

    ''' <param name="Create">True: fehlende Exif-Daten leer anlegen</param>
    Public Function HasExif(ByVal Create As Boolean) As Boolean
        If mv_Object Is Nothing OrElse mv_Type = Type.Nothing Then Return False
        If mv_Object.HasExif() Then Return True
        If Not Create OrElse mv_ReadOnly Then Return False
        If TypeOf mv_Object Is JPEG Then Return CType(mv_Object, JPEG).ExifCreate()
        If TypeOf mv_Object Is Tiff Then Return CType(mv_Object, Tiff).ExifCreate()
        Return False
    End Function

    ''' <summary>Die bearbeitbaren Exif-Daten, oder Nothing.</summary>
    Public Function ExifObject() As Tiff
        If mv_Type = Type.Nothing OrElse mv_Type = Type.IOError Then Return Nothing
        If TypeOf mv_Object Is JPEG Then Return CType(mv_Object, JPEG).ExifObject()
        If TypeOf mv_Object Is Tiff Then Return CType(mv_Object, Tiff).ExifObject()
        If TypeOf mv_Object Is CIFF Then Return CType(mv_Object, CIFF).ExifObject()
        Return Nothing
    End Function

    ''' <summary>Schreibt das Bild; "" ist die Datei, aus der es gelesen wurde.</summary>
    Public Function Save(ByVal File As String) As Boolean
        If mv_ReadOnly OrElse mv_Type = Type.Nothing OrElse mv_Type = Type.IOError Then Return False
        Dim bin As Binary = Nothing
        If TypeOf mv_Object Is JPEG Then bin = CType(mv_Object, JPEG).Data()
        If TypeOf mv_Object Is Tiff Then bin = CType(mv_Object, Tiff).Data()
        If bin Is Nothing Then Return False
        Return bin.WriteFile(If(File = "", mv_File, File))
    End Function

    ''' <summary>Schreibt &lt;Name&gt;.exif: die 6 Byte der Exif-Kennung und das TIFF.</summary>
    Public Function ExportExifToFile() As Boolean
        Dim exif As Tiff = If(HasExif(False), ExifObject(), Nothing)
        If exif Is Nothing Then Return False
        Dim tiffData As Binary = exif.Data()
        If tiffData Is Nothing Then Return False
        Dim bin As New Binary(New Byte(5 + tiffData.Count) {}, "II", "", BinaryCharSet.Default, -1)
        bin.setString(0, "Exif", -1)
        bin.setByteArray(6, tiffData.getByteArray(0, -1))
        Return bin.WriteFile(BaseName() & ".exif")
    End Function

    ''' <summary>Schreibt &lt;Name&gt;.exif, .iptc und .xmp, jede wo das Bild sie hat.</summary>
    Public Function ExportMetaToFile() As Boolean
        If mv_Type = Type.Nothing OrElse mv_Type = Type.IOError Then Return False
        Dim written As Boolean = ExportExifToFile()
        If mv_Object.HasIPTC() Then written = mv_Object.IPTCData.WriteFile(BaseName() & ".iptc") Or written
        Dim xmp As Binary = Nothing
        If TypeOf mv_Object Is JPEG AndAlso CType(mv_Object, JPEG).XMPExists() Then xmp = CType(mv_Object, JPEG).XMPData
        If TypeOf mv_Object Is Tiff AndAlso CType(mv_Object, Tiff).XMPExists() Then xmp = CType(mv_Object, Tiff).XMPData
        If xmp IsNot Nothing Then written = xmp.WriteFile(BaseName() & ".xmp") Or written
        Return written
    End Function

    ''' <summary>Schreibt &lt;Name&gt;.THM, das Vorschaubild der Formatklasse; False wenn keines entsteht.</summary>
    Public Function ExportTHM() As Boolean
        If mv_Type = Type.Nothing OrElse mv_Type = Type.IOError Then Return False
        Dim thm As Binary = Nothing
        If TypeOf mv_Object Is JPEG Then
            If Not mv_Object.HasExif() Then CType(mv_Object, JPEG).ExifCreate()
            thm = CType(mv_Object, JPEG).THMExport()
        ElseIf TypeOf mv_Object Is Tiff Then
            thm = CType(mv_Object, Tiff).THMExport()
        ElseIf TypeOf mv_Object Is CIFF Then
            thm = CType(mv_Object, CIFF).THMExport()
        End If
        If thm Is Nothing Then Return False
        Return thm.WriteFile(BaseName() & ".THM")
    End Function

    ''' <summary>Pfad der Datei ohne Erweiterung.</summary>
    Private Function BaseName() As String
        Return Left(mv_File, mv_File.Length - IO.Path.GetExtension(mv_File).Length)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If TypeOf mv_Object Is IDisposable Then CType(mv_Object, IDisposable).Dispose()
        mv_Object = Nothing
    End Sub
End Class
End Namespace
