''' <summary>
''' Collects error records in an array that mv_ThreadSync guards together with the count mv_lError.
''' The integer Raise builds a record, fires OnError and OnResize, and then asks the current handler
''' whether to keep it. Only a True answer stores the record and calls its Raise. Handlers form a
''' stack: InstallErrhandler pushes the current handler and makes the new one current, and
''' ClearErrhandler pops it back. Add, Resize and Clear change the list without consulting any
''' handler.
''' </summary>
<DebuggerDisplay("ErrorContainer({mv_Name}): Count={mv_lError}, Handler={mv_HandlerStack.Length}")> Public Class ErrorContainer



    ''' <summary>
    ''' This is the backing store, and every add resizes it to the new count, so its length matches
    ''' mv_lError.
    ''' </summary>
    Private mv_aError() As ErrorSingle = New ErrorSingle(-1) {}
    Private mv_lError As Integer = 0
    Private mv_Name As String = ""
    Public Event OnError(ByVal Err As ErrorSingle)
    Public Event OnResize()
    Public Event OnClear()

#Region "ThreadSynch"
    Private mv_ThreadSync As New Object
#End Region

#Region "Error-Handling"

    Private mv_ErrExtern As Integer = 0
    Private mv_HandlerStack() As ErrHandler = {}
    Public Delegate Function ErrHandler(ByRef Err As ErrorSingle) As Boolean
    ''' <summary>
    ''' The integer Raise consults this handler. It starts as EmptyH, which returns True, so every
    ''' error is recorded until another handler is installed.
    ''' </summary>
    Private RunErrHandler As ErrHandler = AddressOf EmptyH

    Private Function EmptyH(ByRef Err As ErrorSingle) As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Löscht den zuletzt installierten Errorhandler
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub ClearErrhandler()
        ' With no installed handler this does nothing. Otherwise the saved previous handler
        ' becomes current again and the stack shrinks by one slot.
        If mv_ErrExtern > 0 Then
            mv_ErrExtern -= 1
            RunErrHandler = mv_HandlerStack(mv_ErrExtern)
            ReDim Preserve mv_HandlerStack(mv_HandlerStack.GetUpperBound(0) - 1)
        End If
    End Sub

    ''' <summary>
    ''' Übergeben Sie in Ihre Funktion die Instanz von 
    ''' einem ByRef-übergebenen Errobhandler im ByRef
    ''' Return(True) - Fehler wird geworfen
    ''' Return(False) - Fehler wird unterdrückt
    ''' </summary>
    ''' <param name="ErrHfunc"></param>
    ''' <remarks></remarks>
    Public Sub InstallErrhandler(ByRef ErrHfunc As ErrHandler)
        ' Grows the stack to mv_ErrExtern+1 slots so the handler being replaced can be saved at
        ' the top, where ClearErrhandler finds it.
        ReDim Preserve mv_HandlerStack(mv_ErrExtern)
        mv_HandlerStack(mv_ErrExtern) = RunErrHandler
        RunErrHandler = ErrHfunc
        mv_ErrExtern += 1
    End Sub


#End Region

    Public Sub New()

    End Sub

    Public Sub New(ByVal Name As String)
        mv_Name = Name
    End Sub


    Public Property Name() As String
        Set(ByVal Value As String)
            mv_Name = Value
        End Set
        Get
            Return mv_Name
        End Get
    End Property

    Public Sub Raise(ByVal Err As Integer, Optional ByVal Desc As String = "", _
                Optional ByVal Source As String = "", Optional ByVal ExtraInfo As Object = "")
        Dim ThrowErr As New ErrorSingle(Err, Desc, Source, ExtraInfo)
        RaiseEvent OnError(ThrowErr)
        RaiseEvent OnResize()
        ' The handler sees the record before it is stored. Returning False drops it, although
        ' OnError and OnResize have already fired.
        If RunErrHandler(ThrowErr) Then
            SyncLock mv_ThreadSync
                ReDim Preserve mv_aError(mv_lError)
                ThrowErr.Raise()
                mv_aError(mv_lError) = ThrowErr
                mv_lError += 1
            End SyncLock
        End If
    End Sub

    ''' <summary>
    ''' Unlike the integer overload, this one records the error without asking any handler. It fires
    ''' OnResize and OnError only after storing the record.
    ''' </summary>
    Public Sub Raise(ByRef Err As ErrorSingle)
        SyncLock mv_ThreadSync
            ReDim Preserve mv_aError(mv_lError)
            Err.Raise(Err)
            mv_aError(mv_lError) = Err
            mv_lError += 1
        End SyncLock
        RaiseEvent OnResize()
        RaiseEvent OnError(Err)
    End Sub

    ''' <summary>
    ''' Pushes single Error
    ''' </summary>
    ''' <param name="Err"></param>
    ''' <param name="Descr"></param>
    ''' <param name="HelpFile"></param>
    ''' <param name="Reserved"></param>
    ''' <remarks></remarks>
    Public Sub Add(ByVal Err As Integer, ByVal Descr As String, ByVal HelpFile As String, ByVal Reserved As Object)
        SyncLock mv_ThreadSync
            ReDim Preserve mv_aError(mv_lError)
            mv_aError(mv_lError) = New ErrorSingle(Err, Descr, HelpFile, Reserved)
            mv_lError += 1
        End SyncLock
        RaiseEvent OnResize()
    End Sub

    Public Sub Add(ByRef Err As ErrorSingle)
        SyncLock mv_ThreadSync
            ReDim Preserve mv_aError(mv_lError)
            mv_aError(mv_lError) = Err
            mv_lError += 1
        End SyncLock
        RaiseEvent OnResize()
    End Sub

    Public Sub Add(ByRef [ErrContainer] As ErrorContainer)
        Dim i As Integer
        If [ErrContainer].Count > 0 Then
            SyncLock mv_ThreadSync
                ' Grows the array once to the combined size, then copies each record through the
                ' other container's default Item. OnResize fires once per copied record, inside
                ' the lock.
                ReDim Preserve mv_aError(mv_lError + [ErrContainer].Count - 1)
                For i = 0 To [ErrContainer].Count - 1
                    mv_aError(mv_lError) = [ErrContainer](i)
                    mv_lError += 1
                    RaiseEvent OnResize()
                Next
            End SyncLock
        End If
    End Sub

    Public Function Count() As Integer
        Return mv_lError
    End Function

    Public Sub Clear()
        Dim Err As ErrorSingle
        If mv_lError > 0 Then
            'alle Err's freigeben
            For Each Err In mv_aError
                Err = Nothing
            Next
            ' Count and array are reset together under the lock, and OnClear fires only when there
            ' was something to clear.
            SyncLock mv_ThreadSync
                mv_lError = 0
                ReDim mv_aError(-1)
            End SyncLock
            '----------------------
            RaiseEvent OnClear()
        End If
    End Sub

    Public Sub Resize(ByVal ToCount As Integer)
        ' This only shrinks the list: ToCount must lie in 0 to Count-1, and any other value is
        ' ignored. With 5 entries, Resize(3) keeps indices 0 to 2, and Resize(0) leaves an empty
        ' array.
        If (ToCount > -1 And ToCount < mv_lError) Then
            SyncLock mv_ThreadSync
                mv_lError = ToCount
                ReDim Preserve mv_aError(mv_lError - 1)
            End SyncLock
            RaiseEvent OnResize()
        End If
    End Sub

    Public Function Errors() As ErrorSingle()
        ' Returns the backing array itself, so its length is the count and any element replaced
        ' through it changes the container.
        Return mv_aError
    End Function

    Default Public ReadOnly Property Item(ByVal Index As Integer) As ErrorSingle
        Get
            ' Out-of-range indexes yield Nothing instead of an exception.
            If Index < 0 Then
                Return Nothing
            ElseIf Index >= mv_lError Then
                Return Nothing
            Else
                Return mv_aError(Index)
            End If
        End Get
    End Property

    Public Overloads Function ToString(Optional ByVal ShowUnset As Boolean = False) As String
        Dim sRet As New System.Text.StringBuilder
        Dim oError As ErrorSingle
        ' Writes one line per record in stored order, so an empty container yields an empty
        ' string.
        For Each oError In mv_aError
            sRet.AppendLine(oError.ToString(ShowUnset))
        Next
        Return sRet.ToString
    End Function

End Class
