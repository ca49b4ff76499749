Imports System.Text

''' <summary>
''' Represents the IPTC metadata tag
''' </summary>
<DebuggerDisplay("IPTCTag: {Name}")> _
Partial Public Class IPTCTag
    ''' <summary>
    ''' Binary or ASCII value of tag encapsulated with Binary
    ''' </summary>
    ''' <remarks>Binary(ByOrder) always BigEndian</remarks>
    Private mv_Value As Binary
    ''' <summary>
    ''' Default Section code
    ''' </summary>
    ''' <remarks>Only standard datasets are supported IPTCRecord.ApplicationRecord</remarks>
    Public Section As IPTCRecord = IPTCRecord.Undefined
    ''' <summary>
    ''' Tag number 
    ''' </summary>
    Public Tag As Byte = Nothing
    ''' <summary>
    ''' Extended length, usually Nothing
    ''' </summary>
    Public ExtendedLength As UInt16 = 0
    Public Dirty As Boolean = False

    ''' <summary>
    ''' Returns a new instance of the IPTC block
    ''' </summary>
    ''' <remarks>Values stored in BigEndian because of the constructor New IPTCTag(ByteOrder)</remarks>
    Public Sub New()
        mv_Value = New Binary(Nothing, "BigEndian", "", BinaryCharSet.Default, -1) 'This class is always MM
    End Sub

    ''' <summary>
    ''' Returns a new instance of the IPTCTag
    ''' </summary>
    ''' <param name="tagName">Tag name</param>
    ''' <param name="tagValue">Tag value</param>
    Public Sub New(ByVal tagName As String, ByVal tagValue As Binary, Optional ByVal charSet As BinaryCharSet = BinaryCharSet.UnKnown)
        Dim tagBytes As Byte() = TagNr(tagName)
        For i As Integer = 1 To tagBytes.GetUpperBound(0)
            Section = tagBytes(0)
            Tag = tagBytes(1)
            tagValue.ByteOrder = "BigEndian"
            Select Case charSet
                Case Is <> BinaryCharSet.UnKnown
                    tagValue.CharSet = charSet
            End Select
            mv_Value = tagValue
            Exit For
        Next i
        tagBytes = Nothing
    End Sub


    ''' <summary>
    ''' Creates a new instance of the IPTCTag class
    ''' </summary>
    ''' <param name="tagValue">Value corresponding with the tag</param>
    ''' <param name="tagBytes">Name of the tag</param>
    Public Sub New(ByVal tagBytes() As Byte, ByVal tagValue As Object, Optional ByVal charSet As BinaryCharSet = BinaryCharSet.Default, Optional ByVal length As Integer = -1)
        For i As Integer = 1 To tagBytes.Length - 1
            Section = tagBytes(0)
            Tag = tagBytes(1)
            mv_Value = New Binary(Nothing, "BigEndian", "", charSet, length)
            Value = tagValue
            Exit For
        Next
    End Sub

    Public Sub Create(ByVal tagName As String, ByVal tagValue As Object)
        Dim tagBytes As Byte() = TagNr(tagName)
        For i As Integer = 1 To tagBytes.GetUpperBound(0)
            Section = tagBytes(0)
            Tag = tagBytes(1)
            Value = tagValue
            Exit For
        Next i
        tagBytes = Nothing
    End Sub
End Class
