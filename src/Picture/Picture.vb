' Shell: filled by the issue "The Picture class: the -bin, -thm, -meta and -mn actions, and -rotate".
Namespace Picture
Public Class Picture
    Implements IDisposable

    Public Sub New(ByVal File As String, ByVal ReadOnlyFast As Boolean)
        Throw New NotImplementedException()
    End Sub

    Public Shared Function TestFileType(ByVal File As String) As Boolean
        Throw New NotImplementedException()
    End Function

    Public ReadOnly Property ImageType() As Type
        Get
            Throw New NotImplementedException()
        End Get
    End Property

    Public ReadOnly Property IsReadOnly() As Boolean
        Get
            Throw New NotImplementedException()
        End Get
    End Property

    Public Function HasExif(ByVal Create As Boolean) As Boolean
        Throw New NotImplementedException()
    End Function

    Public Function ExifObject() As Tiff
        Throw New NotImplementedException()
    End Function

    Public Function Save(ByVal File As String) As Boolean
        Throw New NotImplementedException()
    End Function

    Public Function ExportExifToFile() As Boolean
        Throw New NotImplementedException()
    End Function

    Public Function ExportMetaToFile() As Boolean
        Throw New NotImplementedException()
    End Function

    Public Function ExportTHM() As Boolean
        Throw New NotImplementedException()
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Throw New NotImplementedException()
    End Sub
End Class
End Namespace
