Partial Public Class IPTCTag

    'Used for expanded data

    'Company or agency record
    'the Tag

    '0x80+ indicates a tag of extra length

    Public ReadOnly Property Description() As String
        Get
            Select Case Section
                Case IPTCRecord.Envelope
                    Select Case Tag
                        Case 0
                            Return ak.gw("")
                        Case 5
                            Return ak.gw("")
                        Case 20
                            Return ak.gw("")
                        Case 22
                            Return ak.gw("")
                        Case 30
                            Return ak.gw("")
                        Case 40
                            Return ak.gw("")
                        Case 50
                            Return ak.gw("")
                        Case 60
                            Return ak.gw("")
                        Case 70
                            Return ak.gw("")
                        Case 80
                            Return ak.gw("")

                        Case 90
                            Return ak.gw("")

                        Case 100
                            Return ak.gw("")

                        Case 120
                            Return ak.gw("")

                        Case 122
                            Return ak.gw("")


                        Case Else
                            Return xHexTag() 'Not mapped
                    End Select

                Case IPTCRecord.Application
                    Select Case Tag
                        Case 0
                            Return ak.gw("")
                        Case 3
                            Return ak.gw("")
                        Case 4
                            Return ak.gw("")
                        Case 5
                            Return ak.gw("")
                        Case 7
                            Return ak.gw("")
                        Case 8
                            Return ak.gw("")
                        Case 10
                            Return ak.gw("")
                        Case 12
                            Return ak.gw("")
                        Case 15
                            Return ak.gw("")
                        Case 20
                            Return ak.gw("")
                        Case 22
                            Return ak.gw("")
                        Case 25
                            Return ak.gw("")
                        Case 26
                            Return ak.gw("")
                        Case 27
                            Return ak.gw("")
                        Case 30
                            Return ak.gw("")
                        Case 35
                            Return ak.gw("")
                        Case 37
                            Return ak.gw("")
                        Case 38
                            Return ak.gw("")
                        Case 40
                            Return ak.gw("")
                        Case 42
                            Return ak.gw("")
                        Case 45
                            Return ak.gw("")
                        Case 47
                            Return ak.gw("")
                        Case 50
                            Return ak.gw("")
                        Case 55
                            Return ak.gw("")
                        Case 60
                            Return ak.gw("")
                        Case 62
                            Return ak.gw("")
                        Case 63
                            Return ak.gw("")
                        Case 65
                            Return ak.gw("")
                        Case 70
                            Return ak.gw("")
                        Case 75
                            Return ak.gw("")
                        Case 80
                            Return ak.gw("")
                        Case 85
                            Return ak.gw("")
                        Case 90
                            Return ak.gw("")
                        Case 92
                            Return ak.gw("")
                        Case 95
                            Return ak.gw("")
                        Case 100
                            Return ak.gw("")
                        Case 101
                            Return ak.gw("")
                        Case 103
                            Return ak.gw("")
                        Case 105
                            Return ak.gw("")
                        Case 110
                            Return ak.gw("")
                        Case 115
                            Return ak.gw("")
                        Case 116
                            Return ak.gw("")
                        Case 118
                            Return ak.gw("")
                        Case 120
                            Return ak.gw("")
                        Case 122
                            Return ak.gw("")
                        Case 125
                            Return ak.gw("")
                        Case 130
                            Return ak.gw("")
                        Case 131
                            Return ak.gw("")
                        Case 135
                            Return ak.gw("")
                        Case 150
                            Return ak.gw("")
                        Case 151
                            Return ak.gw("")
                        Case 152
                            Return ak.gw("")
                        Case 153
                            Return ak.gw("")
                        Case 154
                            Return ak.gw("")
                        Case 200
                            Return ak.gw("")
                        Case 201
                            Return ak.gw("")
                        Case 202
                            Return ak.gw("")


                        Case Else
                            Return xHexTag() 'Not mapped
                    End Select

                Case IPTCRecord.NewsPhoto
                    Select Case Tag
                        Case 0
                            Return ak.gw("")
                        Case 10
                            Return ak.gw("")

                        Case 20
                            Return ak.gw("")
                        Case 30
                            Return ak.gw("")
                        Case 40
                            Return ak.gw("")
                        Case 50
                            Return ak.gw("")
                        Case 55
                            Return ak.gw("")


                        Case 60
                            Return ak.gw("")
                        Case 64
                            Return ak.gw("")
                        Case 65
                            Return ak.gw("")
                        Case 66
                            Return ak.gw("")
                        Case 70
                            Return ak.gw("")
                        Case 80
                            Return ak.gw("")
                        Case 84
                            Return ak.gw("")
                        Case 85
                            Return ak.gw("")
                        Case 86
                            Return ak.gw("")


                        Case 90
                            Return ak.gw("")
                        Case 100
                            Return ak.gw("")
                        Case 102
                            Return ak.gw("")

                        Case 110
                            Return ak.gw("")
                        Case 120
                            Return ak.gw("")

                        Case 125
                            Return ak.gw("")
                        Case 130
                            Return ak.gw("")

                        Case 135
                            Return ak.gw("")


                        Case 140
                            Return ak.gw("")

                        Case 145
                            Return ak.gw("")

                        Case Else
                            Return xHexTag() 'Not mapped

                    End Select

                Case IPTCRecord.PreObject

                    Select Case Tag
                        Case 10
                            Return ak.gw("")
                        Case 20
                            Return ak.gw("")
                        Case 90
                            Return ak.gw("")
                        Case 95
                            Return ak.gw("")
                        Case Else
                            Return xHexTag()
                    End Select

                Case IPTCRecord.Object


                    Select Case Tag
                        Case 10
                            Return ak.gw("")
                        Case Else
                            Return xHexTag()
                    End Select

                Case IPTCRecord.PostObject


                    Select Case Tag
                        Case 10
                            Return ak.gw("")
                        Case Else
                            Return xHexTag()
                    End Select

            End Select
            Return xHexTag()
        End Get
    End Property

    'This is the tag in the most raw form...
    Public Function xHexTag() As String
        Return Right(ak.gw("") & CByte(Me.Section), 2) & Right(ak.gw("") & Hex(Me.Tag), 2)
    End Function

    Public Shared Function xHexTag(ByVal Section As IPTCRecord, ByVal Tag As Byte) As String
        Return Section.ToString(ak.gw("")) & Tag.ToString(ak.gw(""))
    End Function



    Public Function Length() As Integer
        If Me.ExtendedLength > 0 Then
            Return 5 + Me.ExtendedLength + mv_Value.Count
        Else
            Return 5 + mv_Value.Count
        End If
    End Function

End Class
