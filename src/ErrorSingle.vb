''' <summary>
''' Holds one error record of number, description, creator and an arbitrary cause, and can push it
''' into the global Debug.Root container. Only the Raise overloads touch Root, and they add nothing
''' while Root is Nothing; ToString and ToStringHex format the same fields.
''' </summary>
<DebuggerDisplay("ErrorSingle({mv_lError}): {mv_sCreator} - {mv_sDescription}")>
Public Class ErrorSingle

#Region "Variablen"
    Private mv_lError As Integer = 0
    Private mv_sDescription As String = ""
    Private mv_sCreator As String = ""
    Private mv_vCause = Nothing
#End Region

#Region "Konstrukor"
    Sub New()
    End Sub

    ''' <summary>
    ''' Constructing does not record the error; call Raise afterwards to add it to Debug.Root.
    ''' </summary>
    Sub New(ByVal lError As Integer, Optional ByVal sDescription As String = "", Optional ByVal sCreator As String = "", Optional ByVal vCause As Object = Nothing)
        mv_lError = lError
        mv_sDescription = sDescription
        mv_sCreator = sCreator
        mv_vCause = vCause
    End Sub
#End Region

#Region "Sub's"
    ''' <summary>
    ''' Overwrites this instance's fields first, so they hold the new values even when debugging is
    ''' off and nothing is added.
    ''' </summary>
    Public Sub Raise(ByVal lError As Integer, Optional ByVal sDescription As String = "", Optional ByVal sCreator As String = "", Optional ByVal vCause As Object = Nothing)
        mv_lError = lError
        mv_sDescription = sDescription
        mv_sCreator = sCreator
        mv_vCause = vCause

        ' TypeOf is False for Nothing, so with the switch Off the error is kept only in this
        ' object.
        If TypeOf (RenraRia.Debug.Root) Is ErrorContainer Then
            RenraRia.Debug.Root.Add(lError, sDescription, sCreator, vCause)
        End If
    End Sub

    ''' <summary>
    ''' Passes the given record to Root and leaves this instance's fields unchanged.
    ''' </summary>
    Public Sub Raise(ByRef oSingleError As ErrorSingle)
        If TypeOf (RenraRia.Debug.Root) Is ErrorContainer Then
            RenraRia.Debug.Root.Add(oSingleError)
        End If
    End Sub

    Public Sub Raise()
        If TypeOf (RenraRia.Debug.Root) Is ErrorContainer Then
            RenraRia.Debug.Root.Add(Me.mv_lError, Me.mv_sDescription, Me.mv_sCreator, Me.mv_vCause)
        End If
    End Sub
#End Region

#Region "Property"

    Public Property Number() As Integer
        Set(ByVal Value As Integer)
            mv_lError = Value
        End Set
        Get
            Return mv_lError
        End Get
    End Property

    Public Property Description() As String
        Set(ByVal Value As String)
            mv_sDescription = Value
        End Set
        Get
            Return mv_sDescription
        End Get
    End Property

    Public Property Creator() As String
        Set(ByVal Value As String)
            mv_sCreator = Value
        End Set
        Get
            Return mv_sCreator
        End Get
    End Property

    Public Property Cause() As Object
        Set(ByVal Value As Object)
            mv_vCause = Value
        End Set
        Get
            Return mv_vCause
        End Get
    End Property

#End Region

#Region "Function's"
    ''' <summary>
    ''' The short form is number and description, e.g. 5 and "Disk full" give "5 - Disk full"; the
    ''' full form appends creator and cause, with a Nothing cause shown as an empty string.
    ''' </summary>
    Public Overloads Function ToString(Optional ByVal bFull As Boolean = False) As String
        If Not bFull Then
            Return Number.ToString & " - " & Description.ToString
        ElseIf bFull = True Then
            Return Number.ToString & " - " & Description.ToString & " - " & Creator.ToString & " - " & If(Cause, "").ToString
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Number is formatted as uppercase hexadecimal, so 255 becomes "FF", followed by the same
    ''' fields as the full ToString form.
    ''' </summary>
    Public Function ToStringHex() As String
        Return Number.ToString("X") & " - " & Description.ToString & " - " & Creator.ToString & " - " & If(Cause, "").ToString
    End Function
#End Region

End Class
