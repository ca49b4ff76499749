Imports RenraRia.Types

Namespace Picture
Partial Public Class CIFF

    ''' <summary>
    ''' Value that IsSearchValue compares against; it starts at 0, so until it is assigned only a
    ''' value of 0 matches.
    ''' </summary>
    Dim mv_uiSearch As UInteger = 0

    Private Function IsSearchValue(value As UInteger) As Boolean
        Return mv_uiSearch = value
    End Function

    ''' <summary>
    ''' Looks up ciffTag anywhere in the CIFF directory tree and adds its value to ifd0 as tag
    ''' TagNr, taking the TIFF field type from the value's runtime type. With arrayIndex 0 or more,
    ''' only one element of a UShort, UInteger or Byte array is added: for {10, 20}, index 1 adds
    ''' 20, while index 2 returns without adding anything. A missing tag also adds nothing.
    ''' </summary>
    Private Sub pAddTag(ByRef ifd0 As IFD, TagNr As UShort, ciffTag As UShort, Optional ByRef arrayIndex As Integer = -1)
        Dim iType As TIFF_IFDType
        Dim tmpValue = FindTagValue(ciffTag)

        If tmpValue Is Nothing Then Return
        Select Case True
            Case TypeOf tmpValue Is UShort
                iType = TIFF_IFDType.SHORT
            Case TypeOf tmpValue Is UShort()
                iType = TIFF_IFDType.SHORT
                If arrayIndex > -1 Then
                    With CType(tmpValue, UShort())
                        If arrayIndex >= .Length Then Return
                        tmpValue = .GetValue(arrayIndex)
                    End With
                End If
            Case TypeOf tmpValue Is UInteger
                iType = TIFF_IFDType.LONG
            Case TypeOf tmpValue Is UInteger()
                iType = TIFF_IFDType.LONG
                If arrayIndex > -1 Then
                    With CType(tmpValue, UInteger())
                        If arrayIndex >= .Length Then Return
                        tmpValue = .GetValue(arrayIndex)
                    End With
                End If
            Case TypeOf tmpValue Is Byte
                iType = TIFF_IFDType.BYTE
            Case TypeOf tmpValue Is Byte()
                iType = TIFF_IFDType.BYTE
                If arrayIndex > -1 Then
                    With CType(tmpValue, Byte())
                        If arrayIndex >= .Length Then Return
                        tmpValue = .GetValue(arrayIndex)
                    End With
                End If
            Case TypeOf tmpValue Is String
                iType = TIFF_IFDType.ASCIIZ
            ' Any other type, including arrays of other element types, is added whole as UNDEFINED
            ' and arrayIndex is ignored.
            Case Else
                iType = TIFF_IFDType.UNDEFINED
        End Select
        ifd0.TagAdd(TagNr, tmpValue, iType)

    End Sub

    Private Function FindTagValue(TagNr As UShort) As Object
        Return getTagVal(mv_ImageProps, TagNr)
    End Function

    ''' <summary>
    ''' Searches depth first in record order, entering a subdirectory as soon as its record is
    ''' reached; the first matching tag number wins and Nothing means no match in the whole tree.
    ''' </summary>
    Private Function getTagVal(ByVal dir As CiffDir, TagNr As UShort) As Object
        For index As Integer = 0 To dir.RecordCount() - 1
            With dir.Record(index)
                If .IsDirectory() Then
                    Dim found = getTagVal(.Directory, TagNr)
                    If Not found Is Nothing Then Return found
                    Continue For
                End If
                If .TypeCode.TagNr() = TagNr Then Return dir.RecordValue(index)
            End With
        Next
        Return Nothing
    End Function

    Public Property DPI As DPI Implements MetaPicture.DPI
        Get
            ' Every read returns a new fixed 180 by 180 value and assignments are ignored.
            Dim ret As New DPI
            ret.Unit = DPIUnit.DPI
            ret.XResolution = New Bruch_UINT(180.0)
            ret.YResolution = New Bruch_UINT(180.0)
            Return ret
        End Get
        Set(value As DPI)
            'Not Used here
        End Set
    End Property

    ''' <summary>
    ''' Always reports no embedded profile, and ICCData correspondingly returns Nothing.
    ''' </summary>
    Function HasICC() As Boolean Implements MetaPicture.HasICC
        Return False
    End Function

    Property ICCData As Binary Implements MetaPicture.ICCData
        Get
            Return Nothing
        End Get
        Set(value As Binary)

        End Set
    End Property

End Class
End Namespace
