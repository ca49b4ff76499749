Option Explicit On
Option Strict On

''' <summary>IPTC Tag List</summary>
<System.Diagnostics.DebuggerDisplay("IPTC: Count = {Count}")> _
Public Class IPTC

  Public [Error] As New ErrorContainer("IPTC")

#Region " Construction "

  ' Construct an empty tag list
  Public Sub New()
  End Sub

  ' Construct with escape sequences given
  Public Sub New(ByVal newSequences As EscapeSequence())
    Sequences(newSequences)
  End Sub

  ' Construct with stream given
  Public Sub New(ByVal stream As Binary, Optional ByVal newSequences As EscapeSequence() = Nothing)

    If stream IsNot Nothing Then

      ' Extract all tags from file
      Dim codedTags As IPTCTag()
      Dim index As Integer = 0
      Dim length As UInt16
      Dim dataLength As Integer
      Dim remaining As Integer
      Dim newTag As IPTCTag
      Dim escapeText As String = ""
      Dim parts() As String
      stream.ByteOrder = "MM"
      Do While index < stream.Count

        ' IIM Directory tag
        Select Case stream.getByte(index)

          ' Tag marker
          Case &H1CS
            newTag = New IPTCTag
            index += 1

            ' Assign section and tag from stream
            newTag.Section = CType(stream.getByte(index), IPTCRecord)
            index += 1
            newTag.Tag = stream.getByte(index)

            ' Length of custom data
            index += 1
            length = stream.getUShort(index)
            index += 2
            dataLength = length

            ' Extended dataset: the low bits give the size of the length field that follows
            If length > &H7FFF Then
              newTag.ExtendedLength = CUShort(length And &H7FFF)
              dataLength = 0
              For octet As Integer = 1 To newTag.ExtendedLength
                dataLength = CInt(Math.Min((CLng(dataLength) << 8) Or stream.getByte(index), Integer.MaxValue))
                index += 1
              Next
            End If

            ' Custom data can not reach beyond the end of the stream
            remaining = stream.Count - index
            If remaining < 0 Then remaining = 0
            If dataLength > remaining Then dataLength = remaining

            ' Assign custom data
            If dataLength > 0 Then
              newTag.BinaryValue = stream.getSubBinary(index, dataLength, "", Nothing)
            Else

              ' Empty data
              newTag.BinaryValue = New Binary(Nothing, "MM", "", BinaryCharSet.Default, -1)
            End If

            ' go to next record
            index += dataLength

            ' Set IPTC record in list and free record access
            ReDim Preserve mv_IPTCTags(mv_lTags)
            mv_IPTCTags(mv_lTags) = newTag
            mv_lTags += 1
            newTag = Nothing

          Case Else

            ' Take over errors of the stream
            If stream.Error.Count() > 0 Then
              [Error].Add(stream.Error)
              stream.Error.Clear()
            End If

            ' Report data left behind the tag list
            If (index + 3 >> 2) << 2 < stream.Count Then
              [Error].Raise(-2147221503, "", escapeText, CStr(index) & "/" & stream.Count.ToString)
            End If
            Exit Do
        End Select
      Loop

      ' Get coded character set tag, overwrite sequences if set outside
      codedTags = Tag(IPTCRecord.Envelope, IPTCEnvelopeTag.CodedCharacterSet)
      If newSequences IsNot Nothing Then mv_Sequences = newSequences

      ' Get correct codeset from escape sequence
      If codedTags.Length > 0 Then
        Select Case codedTags(0).ValueType
          Case IPTCValueType.Binary

            ' Data contains escape sequence and hex value as nullterminated string
            parts = CType(codedTags(0).Value, Binary).getString(0, -1).Split(CChar(ChrW(&H1BS)))
            If parts.Length > 1 Then
              Select Case parts(1)
                Case "'ņ"
                  mv_CodeSet = BinaryCharSet.CodePage
                  mv_CodePage = 65001
                Case "*Ń"
                  mv_CodeSet = BinaryCharSet.CodePage
                  mv_CodePage = 20127
                Case Else
                  ' Use value as escape sequence to analyze
                  parts(1) = ChrW(&H1BS) & parts(1)
                  For index = 0 To mv_Sequences.GetUpperBound(0)
                    If mv_Sequences(index).Escape = parts(1) Then
                      mv_CodePage = mv_Sequences(index).CodePage
                      mv_CodeSet = BinaryCharSet.CodePage
                      mv_SequenceIndex = index
                      Exit For
                    End If
                  Next
              End Select

              ' Assign codeset to all entries
              Select Case mv_CodeSet
                Case BinaryCharSet.CodePage
                  For index = 0 To mv_IPTCTags.GetUpperBound(0)
                    mv_IPTCTags(index).BinaryValue.CodePageNumber = mv_CodePage
                  Next
                Case Else
                  For index = 0 To mv_IPTCTags.GetUpperBound(0)
                    mv_IPTCTags(index).BinaryValue.CharSet = mv_CodeSet
                  Next
              End Select
            End If
            parts = Nothing
        End Select
        ReDim codedTags(-1)
      End If
      codedTags = Nothing
    ElseIf newSequences IsNot Nothing Then
      Sequences(newSequences)
    End If
  End Sub

#End Region

#Region " Public methods and properties "

#Region " Tag list handling "
  ''' <summary>Serialized Data of all tags</summary>
  Public ReadOnly Property Data() As Binary
    Get
      TagDelete(IPTCRecord.Envelope, IPTCEnvelopeTag.CodedCharacterSet)
      TagDelete(IPTCRecord.Envelope, IPTCEnvelopeTag.Version)
      TagDelete(IPTCRecord.Application, IPTCApplicationTag.Version)
      Dim index, size As Integer

      ' Create output stream, set codepage if needed
      Dim result As New Binary(Nothing, "MM", "IPTC", mv_CodeSet, -1)
      Select Case mv_CodeSet
        Case BinaryCharSet.CodePage
          result.CodePageNumber = mv_CodePage
      End Select

      size = 0
      If mv_lTags > 0 Then

        ' Add coded character set and record version tags
        Select Case mv_CodeSet

          Case BinaryCharSet.UTF8
            TagAdd(IPTCRecord.Envelope, IPTCEnvelopeTag.CodedCharacterSet, "")
            TagAdd(IPTCRecord.Envelope, IPTCEnvelopeTag.Version, 4)

          Case BinaryCharSet.Ascii
            TagAdd(IPTCRecord.Envelope, IPTCEnvelopeTag.CodedCharacterSet, "")
            TagAdd(IPTCRecord.Envelope, IPTCEnvelopeTag.Version, 4)

          Case BinaryCharSet.CodePage
            Dim escape As String = ""

            ' Take given escape sequence or look for the one
            ' of the current codepage in list of supported sequences
            If mv_SequenceIndex >= 0 Then
              escape = mv_Sequences(mv_SequenceIndex).Escape
            Else
              For index = 0 To mv_Sequences.GetUpperBound(0)
                If mv_Sequences(index).CodePage = mv_CodePage Then
                  mv_SequenceIndex = index
                  escape = mv_Sequences(mv_SequenceIndex).Escape
                  Exit For
                End If
              Next
            End If

            ' Write escape sequence and record version
            If escape.Length > 0 Then
              TagAdd(IPTCRecord.Envelope, IPTCEnvelopeTag.CodedCharacterSet, escape)
              TagAdd(IPTCRecord.Envelope, IPTCEnvelopeTag.Version, 4)
            End If
        End Select
        TagAdd(IPTCRecord.Application, IPTCApplicationTag.Version, 4)

        ' Write size of IIM data; data longer than 32767 bytes takes an extended dataset with a four-byte length
        For index = 0 To mv_lTags - 1
          If mv_IPTCTags(index).BinaryValue.Count > &H7FFF AndAlso mv_IPTCTags(index).ExtendedLength = 0 Then mv_IPTCTags(index).ExtendedLength = 4
          size += mv_IPTCTags(index).Length
        Next
        size = (size + 3 >> 2) << 2
        result.Resize(CUInt(size))

        ' Write IPTC data
        For index = 0 To mv_lTags - 1

          ' Write record type, section and tag
          result.setByte(&H1CS)
          result.setByte(CByte(mv_IPTCTags(index).Section))
          result.setByte(mv_IPTCTags(index).Tag)

          ' Write byte length
          If mv_IPTCTags(index).ExtendedLength > 0 Then

            ' Extended length, write 0x8000 with the size of the length field, then the byte length in it
            result.setUShort(CUShort(mv_IPTCTags(index).ExtendedLength Or &H8000))
            For size = mv_IPTCTags(index).ExtendedLength - 1 To 0 Step -1
              result.setByte(CByte(If(size < 4, (mv_IPTCTags(index).BinaryValue.Count >> (8 * size)) And &HFF, 0)))
            Next
            result.setByteArrayByCursor(mv_IPTCTags(index).BinaryValue.getByteArray(0, -1), -1)
          Else
            result.setUShort(CUShort(mv_IPTCTags(index).BinaryValue.Count))
            result.setByteArrayByCursor(mv_IPTCTags(index).BinaryValue.getByteArray(0, -1), -1)
          End If

        Next
      End If

      ' Result
      Data = result
    End Get
  End Property

  ''' <summary>delete all IPTC tags</summary>
  Public Function Clear() As Boolean
    mv_IPTCTags = Nothing
    ReDim mv_IPTCTags(-1)
    mv_lTags = 0
    mv_Dirty = True
  End Function

  ''' <summary>Gets and sets the type of characterencoding</summary>
  ''' <value>BinaryCharSet</value>
  Public Property CodeSet() As BinaryCharSet
    Get
      Return mv_CodeSet
    End Get
    Set(ByVal value As BinaryCharSet)
      Dim newCodeSet As BinaryCharSet = mv_CodeSet
      Select Case value
        Case BinaryCharSet.Default, BinaryCharSet.Ascii, BinaryCharSet.UTF8
          newCodeSet = value
      End Select
      mv_CodeSet = newCodeSet
      Dim index As Integer
      For index = 0 To mv_IPTCTags.GetUpperBound(0)
        mv_IPTCTags(index).BinaryValue.CharSet = mv_CodeSet
      Next
    End Set
  End Property

  ''' <summary>Gets and sets the Codepagevalue as integer</summary>
  ''' <value>CodePage Value as Integer</value>
  Public Property CodePageNumber() As Integer
    Get
      Return mv_CodePage
    End Get
    Set(ByVal value As Integer)

      ' Exception if value is not valid
      Dim encoding As Text.Encoding
      Try
        encoding = Text.Encoding.GetEncoding(value)
        encoding = Nothing
      Catch ex As Exception
        [Error].Raise(-2147221502, ex.Message, "", value)
        Exit Property
      End Try

      ' Define Codepage for all orphaned coded character sets
      Dim tagIndex, sequenceIndex As Integer
      For tagIndex = 0 To mv_IPTCTags.GetUpperBound(0)
        mv_IPTCTags(tagIndex).BinaryValue.CodePageNumber = value
      Next

      ' Set default codepage for new coded character sets
      mv_CodePage = value
      mv_CodeSet = BinaryCharSet.CodePage

      ' Set singleshift status
      mv_SequenceIndex = -1
      If mv_CodePage >= 0 Then
        For sequenceIndex = 0 To mv_Sequences.GetUpperBound(0)
          If mv_CodePage = mv_Sequences(sequenceIndex).CodePage Then
            mv_SequenceIndex = sequenceIndex
            Exit For
          End If
        Next
      End If

    End Set

  End Property

  ''' <summary>Convert all current text values to a new given codepage</summary>
  ''' <param name="targetCodePage">Codepage number as integer</param>
  Public Function ConvertToCharSet(ByVal targetCodePage As Integer) As Boolean

    ' Do not convert if target codepage is current codepage
    If mv_CodeSet = BinaryCharSet.CodePage AndAlso targetCodePage = mv_CodePage Then Return False

    ' Get encoding for target
    Dim encoding As Text.Encoding
    Dim textValue As String
    Try
      encoding = Text.Encoding.GetEncoding(targetCodePage)
    Catch ex As Exception
      Return False
    End Try

    ' Search for singleshift for target codepage
    Dim sequenceIndex, tagIndex As Integer
    mv_SequenceIndex = -1
    If mv_CodePage >= 0 Then
      For sequenceIndex = 0 To mv_Sequences.GetUpperBound(0)
        If targetCodePage = mv_Sequences(sequenceIndex).CodePage Then
          mv_SequenceIndex = sequenceIndex
          Exit For
        End If
      Next
    End If

    ' Stop if there is no defined sequence for given coding
    If mv_SequenceIndex = -1 Then Return False

    ' Convert all values to given codepage
    For tagIndex = 0 To mv_IPTCTags.GetUpperBound(0)
      Dim currentTag As IPTCTag = mv_IPTCTags(tagIndex)
      Select Case currentTag.ValueType

        Case IPTCValueType.Binary

          ' Change of value
          Select Case currentTag.Section
            Case IPTCRecord.Application

              ' Recode text value
              With currentTag.BinaryValue
                textValue = .getString(0, -1)
                .CodePageNumber = targetCodePage
                .Resize(.GetCodedStringLen(textValue))
                .setString(0, textValue, -1)
              End With

              ' Dirty flag
              currentTag.Dirty = True

            Case Else
              currentTag.BinaryValue.CodePageNumber = targetCodePage

          End Select

        Case Else
          currentTag.BinaryValue.CodePageNumber = targetCodePage

      End Select
      currentTag = Nothing
    Next

    mv_CodePage = targetCodePage
    mv_CodeSet = BinaryCharSet.CodePage
    mv_Dirty = True
    Return True

  End Function

  ''' <summary>Convert all current text values to a new given Character set</summary>
  ''' <param name="targetCodeSet">Character set</param>
  Public Function ConvertToCodeSet(ByVal targetCodeSet As BinaryCharSet) As Boolean

    ' Do not convert if target character set is current character set
    If mv_CodeSet = targetCodeSet Then Return False

    Dim newCodeSet As BinaryCharSet = mv_CodeSet
    Dim textValue As String

    ' Set new encoding
    Select Case targetCodeSet
      Case BinaryCharSet.Default, BinaryCharSet.Ascii, BinaryCharSet.UTF8
        newCodeSet = targetCodeSet
    End Select
    mv_CodeSet = targetCodeSet

    ' Convert all values to given character set
    Dim tagIndex As Integer
    For tagIndex = 0 To mv_IPTCTags.GetUpperBound(0)
      Dim currentTag As IPTCTag = mv_IPTCTags(tagIndex)
      Select Case currentTag.ValueType

        Case IPTCValueType.Binary

          ' Change of value
          Select Case currentTag.Section
            Case IPTCRecord.Application

              ' Recode text value
              With currentTag.BinaryValue
                textValue = .getString(0, -1)
                .CharSet = targetCodeSet
                .Resize(.GetCodedStringLen(textValue))
                .setString(0, textValue, -1)
              End With

              ' Dirty flag
              currentTag.Dirty = True

            Case Else
              currentTag.BinaryValue.CharSet = targetCodeSet

          End Select

        Case Else
          currentTag.BinaryValue.CharSet = targetCodeSet

      End Select
      currentTag = Nothing
    Next
    mv_Dirty = True
    Return True
  End Function

  ''' <summary>Get escape sequence structure</summary>
  Public ReadOnly Property CodeSequence() As EscapeSequence
    Get
      Select Case mv_CodeSet
        Case BinaryCharSet.CodePage

          ' Return escape sequence based on current singleshift or codepage.
          ' When no sequence is set, return nothing
          Dim index As Integer
          If mv_SequenceIndex = -1 AndAlso mv_CodePage > -1 Then

            ' Search sequences by codepage number
            For index = 0 To mv_Sequences.GetUpperBound(0)
              If mv_CodePage = mv_Sequences(index).CodePage Then
                mv_SequenceIndex = index
                Exit For
              End If
            Next
          End If
          If mv_SequenceIndex > -1 Then Return mv_Sequences(mv_SequenceIndex)
      End Select
      Return Nothing
    End Get
  End Property

  ''' <summary>Overwrite existing sequence table</summary>
  ''' <param name="newSequences">EscapeSequence table</param>
  ''' <remarks>When no sequence is set, no escape sequence is represented in output stream</remarks>
  Public Sub Sequences(ByVal newSequences As EscapeSequence())
    mv_Sequences = newSequences
    mv_SequenceIndex = -1
    If mv_CodePage >= 0 Then
      Dim index As Integer
      For index = 0 To mv_Sequences.GetUpperBound(0)
        If mv_CodePage = mv_Sequences(index).CodePage Then
          mv_SequenceIndex = index
          Exit For
        End If
      Next
    End If
  End Sub

#End Region

  ''' <summary>Dirty Flag; reset individual flags</summary>
  Public Property Dirty() As Boolean
    Get
      If mv_lTags = 0 Then Return mv_Dirty
      If mv_Dirty Then Return mv_Dirty
      Dim tagDirty As Boolean = False
      Dim index As Integer
      For index = 0 To mv_lTags - 1
        If mv_IPTCTags(index).Dirty Then
          tagDirty = True
          Exit For
        End If
      Next
      Return tagDirty
    End Get
    Set(ByVal value As Boolean)
      mv_Dirty = value
      Dim index As Integer
      For index = 0 To mv_lTags - 1
        mv_IPTCTags(index).Dirty = value
      Next
    End Set
  End Property

  ''' <summary>get all IPTC Tags as array</summary>
  Public Function Tags() As IPTCTag()
    Return mv_IPTCTags
  End Function

  ''' <summary>Gets a list of all tag names</summary>
  Public Function TagNames() As String()
    Dim names(mv_lTags - 1) As String
    Dim index As Integer
    For index = 0 To mv_lTags - 1
      names(index) = mv_IPTCTags(index).Name
    Next
    Return names
  End Function

  ''' <summary>returns the number of tags</summary>
  Public Function Count() As Integer
    Return mv_lTags
  End Function

  ''' <summary>get an array of existing IPTCTags by Tagname</summary>
  ''' <param name="tagName">tagname as string or hex number as string.</param>
  ''' <returns>entries as array</returns>
  Public Function Tag(ByVal tagName As String) As IPTCTag()
    Dim found() As IPTCTag = New IPTCTag(-1) {}
    Dim index As Integer
    Dim foundCount As Integer = 0
    If IsNumeric("&H" & tagName) Then
      For index = 0 To mv_lTags - 1
        ' Compare hex tag
        If String.Compare(tagName, mv_IPTCTags(index).xHexTag) = 0 Then
          ReDim Preserve found(foundCount)
          found(foundCount) = mv_IPTCTags(index)
          foundCount += 1
        End If
      Next
    Else
      For index = 0 To mv_lTags - 1
        ' Compare string tagname
        If String.Compare(tagName, mv_IPTCTags(index).Name, StringComparison.OrdinalIgnoreCase) = 0 Then
          ReDim Preserve found(foundCount)
          found(foundCount) = mv_IPTCTags(index)
          foundCount += 1
        End If
      Next
    End If
    Return found
  End Function

  ''' <summary>get an array of existing IPTCTags by Section and Tagnumber</summary>
  ''' <param name="record">section number</param>
  ''' <param name="tagNumber">tagnumber</param>
  ''' <returns>entries as array</returns>
  Public Function Tag(ByVal record As IPTCRecord, ByVal tagNumber As Byte) As IPTCTag()
    Dim found() As IPTCTag
    Dim index As Integer = 0
    ReDim found(-1)
    Dim foundCount As Integer = 0
    For index = 0 To mv_IPTCTags.Length - 1
      If mv_IPTCTags(index).Section = record Then
        If mv_IPTCTags(index).Tag = tagNumber Then
          ReDim Preserve found(foundCount)
          found(foundCount) = mv_IPTCTags(index)
          foundCount += 1
        End If
      End If
    Next
    Return found

  End Function

  ''' <summary>purge an IPTCTag by Tagname</summary>
  ''' <param name="tagName">Tag as string or number</param>
  ''' <returns>true if any tag was deleted, or false</returns>
  Public Function TagDelete(ByVal tagName As String) As Boolean
    Dim index As Integer
    Dim deleted As Boolean = False
    Dim shiftIndex As Integer

    If IsNumeric("&H" & tagName) Then

      ' Search tag by hex number
      Do While index <= mv_lTags - 1
        If String.Compare(tagName, mv_IPTCTags(index).xHexTag) = 0 Then
          mv_IPTCTags(index) = Nothing
          For shiftIndex = index To mv_lTags - 2
            mv_IPTCTags(shiftIndex) = mv_IPTCTags(shiftIndex + 1)
          Next
          mv_IPTCTags(mv_lTags - 1) = Nothing
          mv_lTags -= 1
          deleted = True
        Else
          index += 1
        End If
      Loop

      ' remove entries from Iptc
      ReDim Preserve mv_IPTCTags(mv_lTags - 1)
    Else

      ' Search tag by name
      Do While index <= mv_lTags - 1
        ' Compare string tagname
        If String.Compare(tagName, mv_IPTCTags(index).Name, StringComparison.OrdinalIgnoreCase) = 0 Then
          mv_IPTCTags(index) = Nothing
          For shiftIndex = index To mv_lTags - 2
            mv_IPTCTags(shiftIndex) = mv_IPTCTags(shiftIndex + 1)
          Next
          mv_IPTCTags(mv_lTags - 1) = Nothing
          mv_lTags -= 1
          deleted = True
        Else
          index += 1
        End If
      Loop

      ' remove entries from Iptc
      ReDim Preserve mv_IPTCTags(mv_lTags - 1)
    End If

    Return deleted
  End Function

  ''' <summary>purge an IPTCTag by Section and Tagnumber</summary>
  ''' <param name="record">section</param>
  ''' <param name="tagNumber">Tagnumber as Byte</param>
  ''' <returns>true if any tag was deleted, or false</returns>
  Public Function TagDelete(ByVal record As IPTCRecord, ByVal tagNumber As Byte) As Boolean
    Dim index As Integer
    Dim deleted As Boolean = False

    ' Search tag by number and record
    index = 0
    Do While index <= mv_lTags - 1

      ' Compare section and tag number
      If mv_IPTCTags(index).Section = record AndAlso mv_IPTCTags(index).Tag = tagNumber Then
        Dim shiftIndex As Integer
        mv_IPTCTags(index) = Nothing
        For shiftIndex = index To mv_lTags - 2
          mv_IPTCTags(shiftIndex) = mv_IPTCTags(shiftIndex + 1)
        Next
        mv_IPTCTags(mv_lTags - 1) = Nothing
        mv_lTags -= 1
        deleted = True
      Else
        index += 1
      End If
    Loop

    ReDim Preserve mv_IPTCTags(mv_lTags - 1)
    Return deleted
  End Function

  ''' <summary>add a new IPTCTag and return it</summary>
  ''' <param name="tagOrName">Tagname or IPTCTag</param>
  ''' <returns>new IPTCTag entry</returns>
  Public Function TagAdd(ByVal tagOrName As Object, Optional ByVal tagValue As Object = Nothing) As IPTCTag

    Dim newTag As IPTCTag

    If TypeOf tagOrName Is IPTCTag Then
      newTag = CType(tagOrName, IPTCTag)
    Else

      ' Add new tag from string or, if no string is given, empty one
      If TypeOf tagOrName Is String Then

        ' Create standard tag for Tagname
        newTag = New IPTCTag
        newTag.Create(CStr(tagOrName), tagValue)
      Else
        newTag = New IPTCTag
      End If
    End If

    ' Set coding of the binary value
    Select Case mv_CodeSet
      Case BinaryCharSet.CodePage
        newTag.BinaryValue.CodePageNumber = mv_CodePage
    End Select
    newTag.BinaryValue.CharSet = mv_CodeSet

    ' For new unique tags, delete double entries with lower priority
    If newTag.UnoEntry Then TagDelete(newTag.Section, newTag.Tag)

    ' Deblocking
    ReDim Preserve mv_IPTCTags(mv_lTags)
    mv_IPTCTags(mv_lTags) = newTag
    mv_lTags += 1
    TagSort()

    ' Assign Entry
    Return newTag
  End Function

  ''' <summary>Add a new tag by record and tagnumber</summary>
  ''' <param name="record">IPTCRecord</param>
  ''' <param name="tagNumber">Tagnumber as Byte</param>
  ''' <param name="tagValue">Value entry as object</param>
  ''' <returns>IPTCTag</returns>
  Public Function TagAdd(ByVal record As IPTCRecord, ByVal tagNumber As Byte, Optional ByVal tagValue As Object = Nothing) As IPTCTag

    ' Create a new IPTCTag from parameters and add to list
    Dim newTag As New IPTCTag(New Byte() {CByte(record), tagNumber}, tagValue, mv_CodeSet, mv_CodePage)

    ' For new unique tags, delete double entries with lower priority
    If newTag.UnoEntry Then TagDelete(newTag.Section, newTag.Tag)

    ' Deblocking
    ReDim Preserve mv_IPTCTags(mv_lTags)
    mv_IPTCTags(mv_lTags) = newTag
    mv_lTags += 1
    TagSort()

    ' Assign Entry
    Return newTag
  End Function

  ''' <summary>sort ascending by section and tagnumber</summary>
  Public Sub TagSort()
    Dim sorted As Boolean = False
    Do
      sorted = True
      Dim index As Integer
      For index = 0 To mv_lTags - 2
        If mv_IPTCTags(index).Section > mv_IPTCTags(index + 1).Section Then
          Swap(mv_IPTCTags(index), mv_IPTCTags(index + 1))
          sorted = False
        ElseIf mv_IPTCTags(index).Section = mv_IPTCTags(index + 1).Section Then
          If mv_IPTCTags(index).Tag > mv_IPTCTags(index + 1).Tag Then
            Swap(mv_IPTCTags(index), mv_IPTCTags(index + 1))
            sorted = False
          End If
        End If
      Next
    Loop Until sorted
    mv_Dirty = True
  End Sub

#End Region

#Region " Private Methods and Properties "
  ''' <summary>Property list to work with</summary>
  Private mv_IPTCTags(-1) As IPTCTag
  Private mv_lTags As Integer
  Private mv_Dirty As Boolean = False

  Private mv_CodeSet As BinaryCharSet = BinaryCharSet.Default
  Private mv_CodePage As Integer = 0
  Private mv_Sequences(-1) As EscapeSequence
  Private mv_SequenceIndex As Integer = -1

  ''' <summary>Swap two entry values</summary>
  ''' <param name="first">First tag</param>
  ''' <param name="second">Second tag to exchange</param>
  Private Sub Swap(ByRef first As IPTCTag, ByRef second As IPTCTag)
    Dim temp As IPTCTag = first
    first = second
    second = temp
  End Sub

#End Region

End Class
