' Wraps Win32 icon calls from shell32 and user32 to count the icons stored in a file and return
' one of them as a managed Icon. ExtractFileIcon checks the requested index against CountFileIcons
' before extracting, so a missing file raises a PathException, and any failure inside it is
' rewrapped as an InnerException PathException carrying the path.
Imports System.Drawing
Imports System.IO
Imports System.Windows.Forms
Imports RenraRia.Path.PathException

Namespace Dialog
Public Module Symbol
    #Region "Extract-Icon"
    ''' <summary>
    ''' Called with nIconIndex -1, this returns the number of icons in the file instead of an icon
    ''' handle.
    ''' </summary>
    Private Declare Function ExtractIcon Lib "shell32.dll" Alias "ExtractIconA" (ByVal hInst As Integer, ByVal lpszExeFileName As String, ByVal nIconIndex As Integer) As Integer
    Private Declare Function DrawIcon Lib "user32" (ByVal hdc As Integer, ByVal x As Integer, ByVal y As Integer, ByVal hIcon As Integer) As Integer
    Private Declare Function ExtractIconEx Lib "shell32.dll" Alias "ExtractIconExA" (ByVal lpszFile As String, ByVal nIconIndex As Integer, ByRef phiconLarge As Integer, ByRef phiconSmall As Integer, ByVal nIcons As Long) As Integer
    Private Declare Function DestroyIcon Lib "user32" (ByVal hIcon As Integer) As Integer
    ' ExtractIcon Window style stock objects
    Private Declare Function GetStockIcon Lib "gdi32" Alias "GetStockObject" (ByVal nIndex As Integer) As Integer
    Private Declare Function DrawIconEx Lib "user32" (ByVal hdc As Integer, ByVal xLeft As Integer, ByVal yTop As Integer, ByVal hIcon As Integer, ByVal cxWidth As Integer, ByVal cyWidth As Integer, ByVal istepIfAniCur As Integer, ByVal hbrFlickerFreeDraw As Integer, ByVal diFlags As Integer) As Integer

    ' DirSpec: path to source file,
    ' ResourceId: index within source file
    Public Function CountFileIcons(ByVal DirSpec As String, ByVal form As Form) As Integer
        If File.Exists(DirSpec) Then
            Return ExtractIcon(form.Handle.ToInt32, DirSpec, -1)
        Else
            Throw New Path.PathException("", Path.PathException.ErrCode.FileNotFound, "", DirSpec)
        End If
    End Function

    Public Function ExtractFileIcon(ByVal DirSpec As String, ByVal form As Form, ByVal ResourceId As Integer) As Icon
        Try
            Dim hIcon As Integer

            ' Only an index from 0 to count-1 is extracted and any other index returns Nothing,
            ' e.g. a file with 3 icons accepts 0, 1 and 2.
            If (ResourceId >= 0) AndAlso (ResourceId < CountFileIcons(DirSpec, form)) Then
                hIcon = ExtractIcon(form.Handle.ToInt32, DirSpec, ResourceId)
                Try
                    ' The clone is a managed copy, so the native handle can be destroyed in the
                    ' Finally block without invalidating the returned Icon.
                    Return CType(Icon.FromHandle(New IntPtr(hIcon)).Clone(), Icon)
                Finally
                    DestroyIcon(hIcon)
                End Try
            Else
                Return Nothing
            End If
        Catch ex As Exception
            Throw New Path.PathException(ex.Message, ex, Path.PathException.ErrCode.InnerException, "", DirSpec)
        End Try
    End Function
#End Region

End Module
End Namespace
