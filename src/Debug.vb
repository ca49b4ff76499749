''' <summary>
''' Holds a process-wide debug switch and the ErrorContainer in Root that ErrorSingle.Raise records
''' into.
''' </summary>
Public Module Debug
    Public Enum SwitchPosition
        [Off] = 0
        [On] = 1
    End Enum

#Region "Variabeln"
    Private mv_Debug As SwitchPosition = SwitchPosition.Off
    Public Root As ErrorContainer = Nothing
#End Region

#Region "Property"
    Public Property [Switch]() As SwitchPosition
        Get
            Return mv_Debug
        End Get
        Set(ByVal Value As SwitchPosition)
            mv_Debug = Value
            ' Off drops Root and every error in it; On creates a container only when Root is
            ' Nothing, so switching On twice keeps what was collected.
            Select Case Value
                Case SwitchPosition.Off
                    Root = Nothing
                Case SwitchPosition.On
                    If Root Is Nothing Then
                        Root = New ErrorContainer
                    End If
            End Select
        End Set
    End Property
#End Region

End Module
