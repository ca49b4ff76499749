' Holds the name of one color-profile tag and turns that name into a description. The constructor
' stores the first name and Name can replace it later. Description works from whatever name is
' stored when it is read and keeps no cached result, so a new name shows on the next read. A name
' that matches no case comes back unchanged.
Namespace Picture.ColorProfile
    Public Class ICCTag
#Region "Constructor"
        ''' <summary>
        ''' The name is stored as given without any check, so Nothing or an empty string is accepted
        ''' here and is dealt with later by Description.
        ''' </summary>
        Public Sub New(ByVal tagName As String)
            Me._Name = tagName
        End Sub
#End Region

#Region "Properties/Attributes"
        ''' <summary>
        ''' Backing field that Name and Description share. Description only reads it and never
        ''' writes it.
        ''' </summary>
        Private _Name As String

        Public Property Name() As String
            Get
                Return Me._Name
            End Get
            Set(ByVal value As String)
                ' The new value is used from the next read of Description onward, because
                ' Description builds its answer again on every read.
                Me._Name = value
            End Set
        End Property

        ''' <summary>
        ''' Select Case tests the cases from top to bottom and calls DecodeText for each value it
        ''' compares on every read. It stops at the first match, so if two case values give the same
        ''' text, only the earlier one can ever be chosen.
        ''' </summary>
        Public ReadOnly Property Description() As String
            Get
                Select Case _Name
                    ' In Visual Basic, comparing a string with = treats Nothing as equal to
                    ' vbNullString and to an empty string, so a name left as Nothing or set to an
                    ' empty string is caught by this case.
                    Case vbNullString, DecodeText("") : Return DecodeText("")
                    Case DecodeText("$ģȢ̡") : Return DecodeText("")
                    Case DecodeText("Eıɀ̱") : Return DecodeText("")
                    Case DecodeText("Eıɀ̰") : Return DecodeText("")
                    Case DecodeText("Eıɀ̳") : Return DecodeText("")
                    Case DecodeText("fśɛ͛") : Return DecodeText("")
                    Case DecodeText("fŗɐ͂") : Return DecodeText("")
                    Case DecodeText("FıɃ̱") : Return DecodeText("")
                    Case DecodeText("FıɃ̰") : Return DecodeText("")
                    Case DecodeText("FıɃ̳") : Return DecodeText("")
                    Case DecodeText("FıɆ̱") : Return DecodeText("")
                    Case DecodeText("FıɆ̰") : Return DecodeText("")
                    Case DecodeText("FıɆ̳") : Return DecodeText("")
                    Case DecodeText("FıɆ̲") : Return DecodeText("")
                    Case DecodeText("fŨɲ͵") : Return DecodeText("")
                    Case DecodeText("gŢɮ͵") : Return DecodeText("")
                    Case DecodeText("pŢɰͦ") : Return DecodeText("")
                    Case DecodeText("gūɣͥ") : Return DecodeText("")
                    Case DecodeText("gūɰͬ") : Return DecodeText("")
                    Case DecodeText("gůɰͮ") : Return DecodeText("")
                    Case DecodeText("gůɰ͵") : Return DecodeText("")
                    Case DecodeText("gůɭ͵") : Return DecodeText("")
                    Case DecodeText("gŪɫͲ") : Return DecodeText("")
                    Case DecodeText("gųɰ͵") : Return DecodeText("")
                    Case DecodeText("`Ůɦͥ") : Return DecodeText("")
                    Case DecodeText("`Ůɬͥ") : Return DecodeText("")
                    Case DecodeText("@ıɀ̱") : Return DecodeText("")
                    Case DecodeText("@ıɀ̰") : Return DecodeText("")
                    Case DecodeText("@ıɀ̳") : Return DecodeText("")
                    Case DecodeText("@ıɀ̲") : Return DecodeText("")
                    Case DecodeText("oŗɐ͂") : Return DecodeText("")
                    Case DecodeText("cŢɯ͵") : Return DecodeText("")
                    Case DecodeText("cśɛ͛") : Return DecodeText("")
                    Case DecodeText("cŗɐ͂") : Return DecodeText("")
                    Case DecodeText("hŶɯͨ") : Return DecodeText("")
                    Case DecodeText("iŦɣͲ") : Return DecodeText("")
                    Case DecodeText("iŦɶ͠") : Return DecodeText("")
                    Case DecodeText("sŷɲ͵") : Return DecodeText("")
                    Case DecodeText("jŠɮ̳") : Return DecodeText("")
                    Case DecodeText("vŦɱͱ") : Return DecodeText("")
                    Case DecodeText("vŪɥ̱") : Return DecodeText("")
                    Case DecodeText("tűɧ̱") : Return DecodeText("")
                    Case DecodeText("tűɧ̰") : Return DecodeText("")
                    Case DecodeText("tűɧ̳") : Return DecodeText("")
                    Case DecodeText("`Ŧɱ͢") : Return DecodeText("")
                    Case DecodeText("tŰɧͰ") : Return DecodeText("")
                    Case DecodeText("tŰɫͥ") : Return DecodeText("")
                    Case DecodeText("vśɛ͛") : Return DecodeText("")
                    Case DecodeText("vŗɐ͂") : Return DecodeText("")
                    Case DecodeText("vŪɥ̳") : Return DecodeText("")
                    Case DecodeText("pŦɡͩ") : Return DecodeText("")
                    Case DecodeText("rŶɧͥ") : Return DecodeText("")
                    Case DecodeText("rŪɧͶ") : Return DecodeText("")
                End Select
                ' Fallback for a name that no case matched. Nothing and empty names are caught by
                ' the first case, so this line only returns a non-empty name exactly as it was
                ' stored.
                Return _Name
            End Get
        End Property
#End Region
    End Class
End Namespace
