''' <summary>
''' Resolves placeholder-prefixed and relative paths into absolute Windows paths, finds Firefox
''' folders in the registry, and builds unused temporary file names. Normalize is the entry point:
''' it takes the first path segment, strips a %name% or [name] wrapper, and asks
''' GetSpecialFolderPath first, then its own list of names. GetSpecialFolderPath maps names from
''' SpecialFolderNames, matched case-insensitively, to Environment folders or Shell Folders registry
''' values, and falls back to an environment variable. NormPath runs Normalize and then anchors a
''' relative result on a drive root or a base folder. Failures are reported either through
''' PathException codes or through empty or Nothing returns, depending on the method.
''' </summary>
Public Module Path
    ''' <summary>
    ''' Error-Possibilities
    ''' </summary>
    Public Enum PathRelativResult
        ''' <summary>
        ''' Only False is zero, so converting any other member, including Empty and Error, to
        ''' Boolean yields True.
        ''' </summary>
        TrueWithOutDrive = -2
        ''' <summary>
        ''' Same integer value that VB gives to Boolean True, as False below matches Boolean False.
        ''' </summary>
        [True] = -1
        [False] = 0
        Empty = 1
        [Error] = 2
    End Enum

    ''' <summary>
    ''' Opening and closing delimiters in pairs: even index opens, the next odd index closes.
    ''' Normalize steps through it by two, so entries must stay paired.
    ''' </summary>
    Private _aPlaceHolder() As String = New String(3) {"%", "%", "[", "]"}

    Public Class PathException
        Inherits System.Exception
        ''' <summary>
        ''' Negative codes are set only by the constructors themselves; zero means no code was
        ''' supplied; positive codes are passed by callers.
        ''' </summary>
        Public Enum ErrCode
            SerializationInfo = -3
            InnerException = -2
            UnKnown = -1
            [Nothing] = 0
            FileNotFound = 1
            PlaceHolderNotFound = 2
            FolderNotFound = 3
        End Enum

        ''' <summary>
        ''' Stays Nothing (zero) for the parameterless and message-only constructors.
        ''' </summary>
        Private _Error As ErrCode = ErrCode.[Nothing]

        Private _Creator As String = ""

        ''' <summary>
        ''' Normalize passes the unresolved placeholder name here, and GetTemporaryFileName passes
        ''' the missing folder.
        ''' </summary>
        Private _Cause As Object = Nothing

        Public Sub New()
            MyBase.New()
        End Sub

        Public Sub New(ByVal Message As String)
            MyBase.New(Message)
        End Sub

        Public Sub New(ByVal Message As String, ByVal Err As PathException.ErrCode, Optional ByVal Creator As String = "", Optional ByVal Cause As Object = Nothing)
            MyBase.New(Message)
            _Error = Err
            _Creator = Creator
            _Cause = Cause
        End Sub

        Public Sub New(ByVal Message As String, ByVal InnerException As System.Exception)
            MyBase.New(Message, InnerException)
            ' Marks that the real cause is in InnerException instead of a caller-chosen code.
            _Error = ErrCode.InnerException
        End Sub

        Public Sub New(ByVal Message As String, ByVal InnerException As System.Exception, ByVal Err As PathException.ErrCode, Optional ByVal Creator As String = "", Optional ByVal Cause As Object = Nothing)
            MyBase.New(Message, InnerException)
            _Error = Err
            _Creator = Creator
            _Cause = Cause
        End Sub

        ''' <summary>
        ''' Only the base exception data is restored here; _Creator and _Cause keep their initial
        ''' values.
        ''' </summary>
        Public Sub New(ByVal Info As System.Runtime.Serialization.SerializationInfo, ByVal Context As System.Runtime.Serialization.StreamingContext)
            MyBase.New(Info, Context)
            _Error = ErrCode.SerializationInfo
        End Sub

        Public ReadOnly Property ErrorCode As ErrCode
            Get
                Return _Error
            End Get
        End Property

        Public ReadOnly Property Creator As String
            Get
                Return _Creator
            End Get
        End Property

        Public ReadOnly Property Cause As Object
            Get
                Return _Cause
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Used to normalize a Path
    ''' <t_example>
    ''' Normalize("%ff%\test")
    ''' Result: C:\Program Files(x86)\Firefox\test
    ''' <br>
    ''' Normalize("%windows%")
    ''' Result: C:\Windows
    ''' </br>
    ''' </t_example>
    ''' </summary>
    ''' <param name="Path">The Path</param>
    ''' <returns>Returns the normalized Path</returns>
    Public Function Normalize(ByVal Path As String) As String
        ' Parts(0) holds the first segment, and Parts(1), if present, holds the whole rest of the
        ' path unsplit.
        Dim Parts() As String
        Dim I As Int32
        Dim RegFolder As String
        Dim FolderPath As String
        ' Both Nothing and "" map to Nothing, not to the input.
        If String.IsNullOrEmpty(Path) Then
            Return Nothing
        Else
            ' The limit of 2 means only the first segment is examined, so a placeholder later in
            ' the path is left as is. Example: "%temp%\a\b" gives {"%temp%", "a\b"}.
            Parts = Split(Path, System.IO.Path.DirectorySeparatorChar, 2)
            ' Runs for I = 0 and I = 2, trying the "%...%" pair and then the "[...]" pair.
            For I = 0 To _aPlaceHolder.GetUpperBound(0) Step 2
                If Parts(0).StartsWith(_aPlaceHolder(I)) Then
                    ' A segment that opens with one delimiter but does not close with its partner
                    ' falls through to the next pair, and then to the unchanged return.
                    If Parts(0).EndsWith(_aPlaceHolder(I + 1)) Then
                        ' TrimStart and TrimEnd remove every repeated delimiter, so "%%temp%%"
                        ' also becomes "temp".
                        Parts(0) = Parts(0).TrimStart(CChar(_aPlaceHolder(I))).TrimEnd(CChar(_aPlaceHolder(I + 1)))
                        Select Case Parts(0).Length
                            ' A bare wrapper such as "%%" or "[]" trims to nothing and is returned
                            ' unresolved.
                            Case 0
                                Return Path
                            Case Else
                                ' Goes first, so its names win over the list below. Its fallback
                                ' is an environment variable, so "%temp%\a" becomes the TEMP value
                                ' joined with "a".
                                FolderPath = GetSpecialFolderPath(Parts(0))
                                If Not String.IsNullOrEmpty(FolderPath) Then
                                    Parts(0) = FolderPath
                                    ' Rejoins with the rest of the path. A path with no separator
                                    ' returns just the folder.
                                    Return Join(Parts, System.IO.Path.DirectorySeparatorChar)
                                End If
                                Select Case Parts(0).ToLower
                                    Case "systemdir", "syswowdir"
                                        FolderPath = Environment.SystemDirectory
                                    Case "tempdir", "temp", "tmp"
                                        FolderPath = System.Environment.ExpandEnvironmentVariables("%temp%")
                                    Case "userprofile"
                                        FolderPath = System.Environment.ExpandEnvironmentVariables("%userprofile%")
                                    Case "homedir"
                                        FolderPath = Environment.ExpandEnvironmentVariables("%homedrive%%homepath%")
                                    Case "windows"
                                        FolderPath = Environment.ExpandEnvironmentVariables("%windir%")
                                    Case "pfdir"
                                        FolderPath = System.Environment.GetFolderPath(System.Environment.SpecialFolder.ProgramFiles)
                                    Case "ffdir"
                                        ' Reads the CurrentVersion value first and builds the
                                        ' versioned Main key from it. If either read gives
                                        ' nothing, the lookup yields an empty value and the
                                        ' exception below follows.
                                        RegFolder = RegValue("SOFTWARE\Mozilla\Mozilla Firefox\" & RegValue("SOFTWARE\Mozilla\Mozilla Firefox", "CurrentVersion", "") & "\Main", "Install Directory", "")
                                        If String.IsNullOrEmpty(RegFolder) Then Throw New PathException("FF-Dir not found", PathException.ErrCode.PlaceHolderNotFound, , Parts(0))
                                        FolderPath = RegFolder
                                    Case "ffdatadir"
                                        FolderPath = Environment.ExpandEnvironmentVariables("%appdata%") & "\Mozilla\Firefox"
                                    Case "windowssearchdir"
                                        RegFolder = RegValue("SOFTWARE\Microsoft\Windows Search", "DataDirectory", "")
                                        If String.IsNullOrEmpty(RegFolder) Then Throw New PathException("WinSearch-Path not found", PathException.ErrCode.PlaceHolderNotFound, , Parts(0))
                                        FolderPath = RegFolder
                                    Case Else
                                        ' Unknown names return the input unchanged instead of
                                        ' throwing, so a caller cannot tell an unknown placeholder
                                        ' from a plain path.
                                        Return Path
                                End Select
                                ' Reached only for the fixed names above whose source came back
                                ' empty, such as an unset environment variable.
                                If String.IsNullOrEmpty(FolderPath) Then Throw New PathException("PlaceHolder not found", PathException.ErrCode.PlaceHolderNotFound, , Parts(0))
                                Parts(0) = FolderPath
                                Return Join(Parts, System.IO.Path.DirectorySeparatorChar)
                        End Select
                    End If
                End If
            Next
            ' Input with no recognized wrapper, or a wrapper only on a later segment, comes back
            ' as given.
            Return Path
        End If
    End Function

    ''' <summary>
    ''' Tries the registry sources in a fixed order and returns the first that is not empty. Returns
    ''' an empty value when none is set.
    ''' </summary>
    Public Function FFPath() As String
        ' The App Paths default value holds the full executable path, so the next line cuts it
        ' back to its folder.
        FFPath = RegValue("SOFTWARE\Microsoft\Windows\CurrentVersion\App Paths\firefox.exe", "", "")
        ' Keeps everything before the last backslash. Example: "C:\FF\firefox.exe" has its last
        ' "\" at position 6, and Left(…, 5) gives "C:\FF". A value without a backslash becomes
        ' empty, which moves on to the next source.
        FFPath = Left(FFPath, Math.Max(0, InStrRev(FFPath, "\", , CompareMethod.Text) - 1))
        If String.IsNullOrEmpty(FFPath) Then
            FFPath = RegValue("SOFTWARE\Wow6432Node\Microsoft\Windows\CurrentVersion\App Paths\firefox.exe", "", "")
            FFPath = Left(FFPath, Math.Max(0, InStrRev(FFPath, "\", , CompareMethod.Text) - 1))
            If String.IsNullOrEmpty(FFPath) Then
                ' Install Directory already names a folder, so it is used without trimming.
                FFPath = RegValue("SOFTWARE\Mozilla\Mozilla Firefox", "Install Directory", "")
                If String.IsNullOrEmpty(FFPath) Then
                    FFPath = RegValue("SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall\Mozilla Firefox", "UninstallString", "")
                    If Not String.IsNullOrEmpty(FFPath) Then
                        ' The uninstall command is cut back to its containing folder the same way
                        ' as the App Paths value.
                        FFPath = Left(FFPath, Math.Max(0, InStrRev(FFPath, "\", , CompareMethod.Text) - 1))
                    Else
                        FFPath = RegValue("SOFTWARE\Wow6432Node\Mozilla\Mozilla Firefox", "Install Directory", "")
                        If String.IsNullOrEmpty(FFPath) Then
                            FFPath = RegValue("WOW6432Node\Microsoft\Windows\CurrentVersion\App Paths\firefox.exe", "", "")
                            If Not String.IsNullOrEmpty(FFPath) Then
                                FFPath = Left(FFPath, Math.Max(0, InStrRev(FFPath, "\", , CompareMethod.Text) - 1))
                            End If
                        End If
                    End If
                End If
            End If
        End If
        Return FFPath
    End Function

    Public Function FFDataPath() As String
        ' Falls back to the program folder when no data path is registered.
        FFDataPath = RegValue("SOFTWARE\Mozilla\Mozilla Firefox\AppData", "Data Path", "")
        If String.IsNullOrEmpty(FFDataPath) Then
            FFDataPath = FFPath()
        End If
        Return FFDataPath
    End Function

    ''' <summary>
    ''' Every read is under HKEY_LOCAL_MACHINE. A missing value yields DefaultValue. A missing key
    ''' makes GetValue return Nothing, ToString then throws, and the catch turns that into Nothing,
    ''' so callers test with IsNullOrEmpty.
    ''' </summary>
    Private Function RegValue(ByVal KeyPath As String, ByVal KeyName As String, ByVal DefaultValue As String) As String
        Try
            Return My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\" & KeyPath, KeyName, DefaultValue).ToString()
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Case-insensitive lookup. The first matching Case wins, so aliases such as MyDocuments and
    ''' Personal resolve to the same folder. A Nothing argument throws at ToLower.
    ''' </summary>
    Public Function GetSpecialFolderPath(ByVal Folder As String) As String
        Select Case Folder.ToLower
            Case RenraRia.Path.SpecialFolderNames.MyDocuments.ToLower
                Return System.Environment.GetFolderPath(System.Environment.SpecialFolder.Personal)
            Case RenraRia.Path.SpecialFolderNames.Desktop.ToLower, RenraRia.Path.SpecialFolderNames.DesktopDirectory.ToLower
                Return System.Environment.GetFolderPath(System.Environment.SpecialFolder.DesktopDirectory)
            Case RenraRia.Path.SpecialFolderNames.MyPictures.ToLower
                Return System.Environment.GetFolderPath(System.Environment.SpecialFolder.MyPictures)
            Case RenraRia.Path.SpecialFolderNames.Personal.ToLower
                Return System.Environment.GetFolderPath(System.Environment.SpecialFolder.Personal)
            Case RenraRia.Path.SpecialFolderNames.MyMusic.ToLower
                Return System.Environment.GetFolderPath(System.Environment.SpecialFolder.MyMusic)
            Case RenraRia.Path.SpecialFolderNames.System.ToLower
                Return System.Environment.GetFolderPath(System.Environment.SpecialFolder.System)
            Case RenraRia.Path.SpecialFolderNames.ProgramFiles.ToLower
                Return System.Environment.GetFolderPath(System.Environment.SpecialFolder.ProgramFiles)
            Case "userprofile"
                Return System.Environment.ExpandEnvironmentVariables("%userprofile%")
            ' Short names handled here shadow Normalize's own list, so "%ff%" reaches FFPath while
            ' "%ffdir%" reaches the versioned registry lookup in Normalize.
            Case "ff"
                Return Path.FFPath()
            Case "ffdata"
                Return Path.FFDataPath()
            Case RenraRia.Path.SpecialFolderNames.Favorites.ToLower
                Return System.Environment.GetFolderPath(System.Environment.SpecialFolder.Favorites)
            Case RenraRia.Path.SpecialFolderNames.NetHood.ToLower
                ' Any exception from the registry read, including ToString on a missing key,
                ' becomes an empty string. The Try blocks below follow the same rule.
                Try
                    Return My.Computer.Registry.GetValue("SOFTWARE\Microsoft\Windows\CurrentVersion\Explorer", "NetHood", "").ToString
                Catch ex As Exception
                    Return ""
                End Try
            Case RenraRia.Path.SpecialFolderNames.PrintHood.ToLower
                Try
                    Return My.Computer.Registry.GetValue("SOFTWARE\Microsoft\Windows\CurrentVersion\Explorer", "PrintHood", "").ToString
                Catch ex As Exception
                    Return ""
                End Try
            Case RenraRia.Path.SpecialFolderNames.ApplicationData.ToLower
                Return System.Environment.GetFolderPath(System.Environment.SpecialFolder.ApplicationData)
            Case RenraRia.Path.SpecialFolderNames.Cookies.ToLower
                Return System.Environment.GetFolderPath(System.Environment.SpecialFolder.Cookies)
            Case RenraRia.Path.SpecialFolderNames.History.ToLower
                Return System.Environment.GetFolderPath(System.Environment.SpecialFolder.History)
            Case RenraRia.Path.SpecialFolderNames.InternetCache.ToLower
                Return System.Environment.GetFolderPath(System.Environment.SpecialFolder.InternetCache)
            Case RenraRia.Path.SpecialFolderNames.LocalApplicationData.ToLower
                Return System.Environment.GetFolderPath(System.Environment.SpecialFolder.LocalApplicationData)
            Case RenraRia.Path.SpecialFolderNames.Programs.ToLower
                Return System.Environment.GetFolderPath(System.Environment.SpecialFolder.Programs)
            Case RenraRia.Path.SpecialFolderNames.Recent.ToLower
                Return System.Environment.GetFolderPath(System.Environment.SpecialFolder.Recent)
            Case RenraRia.Path.SpecialFolderNames.SendTo.ToLower
                Return System.Environment.GetFolderPath(System.Environment.SpecialFolder.SendTo)
            Case RenraRia.Path.SpecialFolderNames.StartMenu.ToLower
                Return System.Environment.GetFolderPath(System.Environment.SpecialFolder.StartMenu)
            Case RenraRia.Path.SpecialFolderNames.StartUp.ToLower
                Return System.Environment.GetFolderPath(System.Environment.SpecialFolder.Startup)
            Case RenraRia.Path.SpecialFolderNames.Templates.ToLower
                Return System.Environment.GetFolderPath(System.Environment.SpecialFolder.Templates)
            Case RenraRia.Path.SpecialFolderNames.MyVideo.ToLower
                Try
                    Return My.Computer.Registry.GetValue("SOFTWARE\Microsoft\Windows\CurrentVersion\Explorer\Shell Folders", "My Video", "").ToString
                Catch ex As Exception
                    Return ""
                End Try
            Case RenraRia.Path.SpecialFolderNames.MyContacts.ToLower
                Try
                    Return My.Computer.Registry.GetValue("SOFTWARE\Microsoft\Windows\CurrentVersion\Explorer\Shell Folders", "My Contacts", "").ToString
                Catch ex As Exception
                    Return ""
                End Try
            Case RenraRia.Path.SpecialFolderNames.MyDownloads.ToLower
                Try
                    Return My.Computer.Registry.GetValue("SOFTWARE\Microsoft\Windows\CurrentVersion\Explorer\Shell Folders", "Download", "").ToString
                Catch ex As Exception
                    Return ""
                End Try
            Case RenraRia.Path.SpecialFolderNames.AllUsersDesktop.ToLower, RenraRia.Path.SpecialFolderNames.CommonDesktop.ToLower
                Try
                    Return My.Computer.Registry.GetValue("SOFTWARE\Microsoft\Windows\CurrentVersion\Explorer\Shell Folders", "Common Desktop", "").ToString
                Catch ex As Exception
                    Return ""
                End Try
            Case RenraRia.Path.SpecialFolderNames.AllUsersStartMenu.ToLower, RenraRia.Path.SpecialFolderNames.CommonStartMenu.ToLower
                Try
                    Return My.Computer.Registry.GetValue("SOFTWARE\Microsoft\Windows\CurrentVersion\Explorer\Shell Folders", "Common Start Menu", "").ToString
                Catch ex As Exception
                    Return ""
                End Try
            Case RenraRia.Path.SpecialFolderNames.AllUsersPrograms.ToLower, RenraRia.Path.SpecialFolderNames.CommonPrograms.ToLower
                Try
                    Return My.Computer.Registry.GetValue("SOFTWARE\Microsoft\Windows\CurrentVersion\Explorer\Shell Folders", "Common Programs", "").ToString
                Catch ex As Exception
                    Return ""
                End Try
            Case RenraRia.Path.SpecialFolderNames.AllUsersStartUp.ToLower, RenraRia.Path.SpecialFolderNames.CommonStartUp.ToLower
                Try
                    Return My.Computer.Registry.GetValue("SOFTWARE\Microsoft\Windows\CurrentVersion\Explorer\Shell Folders", "Common Startup", "").ToString
                Catch ex As Exception
                    Return ""
                End Try
            Case RenraRia.Path.SpecialFolderNames.CommonDocuments.ToLower
                Try
                    Return My.Computer.Registry.GetValue("SOFTWARE\Microsoft\Windows\CurrentVersion\Explorer\Shell Folders", "Common Documents", "").ToString
                Catch ex As Exception
                    Return ""
                End Try
            Case RenraRia.Path.SpecialFolderNames.CommonTemplates.ToLower
                Try
                    Return My.Computer.Registry.GetValue("SOFTWARE\Microsoft\Windows\CurrentVersion\Explorer\Shell Folders", "Common Templates", "").ToString
                Catch ex As Exception
                    Return ""
                End Try
            Case RenraRia.Path.SpecialFolderNames.CommonMusic.ToLower
                Try
                    Return My.Computer.Registry.GetValue("SOFTWARE\Microsoft\Windows\CurrentVersion\Explorer\Shell Folders", "CommonMusic", "").ToString
                Catch ex As Exception
                    Return ""
                End Try
            Case RenraRia.Path.SpecialFolderNames.CommonPictures.ToLower
                Try
                    Return My.Computer.Registry.GetValue("SOFTWARE\Microsoft\Windows\CurrentVersion\Explorer\Shell Folders", "Common Pictures", "").ToString
                Catch ex As Exception
                    Return ""
                End Try
            Case RenraRia.Path.SpecialFolderNames.CommonVideo.ToLower
                Try
                    Return My.Computer.Registry.GetValue("SOFTWARE\Microsoft\Windows\CurrentVersion\Explorer\Shell Folders", "Common Video", "").ToString
                Catch ex As Exception
                    Return ""
                End Try
            Case RenraRia.Path.SpecialFolderNames.CommonDownloads.ToLower
                Try
                    Return My.Computer.Registry.GetValue("SOFTWARE\Microsoft\Windows\CurrentVersion\Explorer\Shell Folders", "Common Download", "").ToString
                Catch ex As Exception
                    Return ""
                End Try
            Case RenraRia.Path.SpecialFolderNames.CommonApplicationData.ToLower
                Return System.Environment.GetFolderPath(System.Environment.SpecialFolder.CommonApplicationData)
            Case RenraRia.Path.SpecialFolderNames.CommonProgramFiles.ToLower
                Return System.Environment.GetFolderPath(System.Environment.SpecialFolder.CommonProgramFiles)
            Case RenraRia.Path.SpecialFolderNames.MyLinks.ToLower
                Try
                    ' CStr turns a Nothing result into an empty string instead of throwing as
                    ' ToString would.
                    Return CStr(My.Computer.Registry.GetValue("SOFTWARE\Microsoft\Windows\CurrentVersion\Explorer\Shell Folders", "Links", ""))
                Catch ex As Exception
                    Return ""
                End Try
            Case Else
                ' Any other name, including SpecialFolderNames.Temp, which has no Case of its own,
                ' is read as an environment variable. The result is an empty string when it is
                ' unset.
                Return Environ(Folder)
        End Select
    End Function

    ''' <summary>
    ''' Looks only at the first colon. Examples: "" gives Empty, ":x" gives Error, "\dir" gives
    ''' TrueWithOutDrive, "dir\f" gives True, "C:\x" and "C:x" give False, and "ab:c" gives Error.
    ''' </summary>
    Public Function IsPathRelativ(ByVal Path As String) As PathRelativResult
        If String.IsNullOrEmpty(Path) Then
            Return PathRelativResult.Empty
        Else
            ' A leading colon is rejected before the Select, which has no Case 0.
            If Path.IndexOf(":") = 0 Then Return PathRelativResult.[Error]
            Select Case Path.IndexOf(":")
                Case -1
                    ' Called only after the empty check, so Substring(0, 1) always has a
                    ' character.
                    If Path.Substring(0, 1) = System.IO.Path.DirectorySeparatorChar Then
                        Return PathRelativResult.TrueWithOutDrive
                    Else
                        Return PathRelativResult.[True]
                    End If
                Case 1 : Return PathRelativResult.[False]
                Case Else : Return PathRelativResult.[Error]
            End Select
        End If
    End Function

    Public Function NormPath(ByVal Path As String, Optional ByVal Base As String = Nothing, Optional ByVal Drive As String = Nothing) As String
        ' Placeholders are resolved first, so any PathException from Normalize reaches the caller.
        Path = Normalize(Path)
        If String.IsNullOrEmpty(Path) Then Return Nothing
        Select Case Path.IndexOf(":")
            ' A path starting with a colon yields "", which is distinct from the Nothing returned
            ' for empty input.
            Case 0
                Drive = String.Format("%userprofile%\Desktop", Path)
                Return ""
            Case Else
        End Select
        ' Only a drive plus backslash counts as absolute here. Anything else is anchored first.
        If Not Path.Contains(":\") Then
            If Path.Substring(0, 1) = "\" Then
                ' The drive name already ends with "\", so the leading one is dropped. Example:
                ' "\dir\f" with current directory "C:\x" gives "C:\dir\f".
                Path = My.Computer.FileSystem.GetDriveInfo(Environment.CurrentDirectory).Name & Path.Substring(1)
            Else
                If String.IsNullOrEmpty(Base) Then Base = Environment.GetFolderPath(System.Environment.SpecialFolder.MyDocuments)
                ' Trailing backslashes and spaces are trimmed from Base. Example: Base "D:\work\ "
                ' and "a\..\b" give "D:\work\a\..\b", which GetFullPath below reduces to
                ' "D:\work\b".
                Path = System.IO.Path.Combine(Base.TrimEnd("\"c, " "c), Path)
            End If
        End If
        ' Collapses "." and ".." segments and returns the absolute form.
        Return System.IO.Path.GetFullPath(Path)
    End Function

    ''' <summary>
    ''' Names follow the pattern temp folder, then "_", then the hex of the current time's binary
    ''' form, then ".tmp". The file is not created; the name is only checked against existing files.
    ''' </summary>
    Public Function GetTemporaryFileName() As String
        Dim TmpFile As String = System.IO.Path.GetTempPath() & "_"
        Do
            ' Now is re-read on every pass, so a new candidate comes up once the clock value
            ' changes.
            GetTemporaryFileName = TmpFile & Hex(Now.ToBinary) & ".tmp"
        Loop While System.IO.File.Exists(GetTemporaryFileName)
    End Function

    ''' <summary>
    ''' Trailing separators are trimmed from Path before use. The result is Path, then "\_", then
    ''' Prefix, then the hex time and ".tmp". The default Prefix "" gives "\_&lt;hex&gt;.tmp", while
    ''' Nothing is swapped for "_" and gives "\__&lt;hex&gt;.tmp".
    ''' </summary>
    Public Function GetTemporaryFileName(ByVal Path As String, Optional ByVal CheckDir As Boolean = True, Optional ByVal Prefix As String = "") As String
        Dim TmpFile As String = Path.TrimEnd(System.IO.Path.DirectorySeparatorChar)
        ' With CheckDir False the folder is not checked, so the name may point into a folder that
        ' does not exist.
        If CheckDir AndAlso Not IO.Directory.Exists(TmpFile) Then
            Throw New PathException(String.Format("The path '{0}' was not found", TmpFile), PathException.ErrCode.FolderNotFound, , TmpFile)
        Else
            If Prefix Is Nothing Then Prefix = "_"
            TmpFile &= System.IO.Path.DirectorySeparatorChar & "_" & Prefix
        End If
        Do
            GetTemporaryFileName = TmpFile & Hex(Now.ToBinary) & ".tmp"
            ' Retries with a new time value while the name is taken. Otherwise the candidate
            ' already held in the return variable is returned.
            If IO.File.Exists(GetTemporaryFileName) Then Continue Do
            Exit Function
        Loop
    End Function

    ''' <summary>
    ''' Names that GetSpecialFolderPath matches case-insensitively. Several are aliases for the same
    ''' folder, such as AllUsersDesktop and CommonDesktop.
    ''' </summary>
    Public Class SpecialFolderNames
        Public Shared ReadOnly MyDocuments As String = "MyDocuments"
        Public Shared ReadOnly Desktop As String = "Desktop"
        Public Shared ReadOnly DesktopDirectory As String = "DesktopDirectory"
        Public Shared ReadOnly MyPictures As String = "MyPictures"
        Public Shared ReadOnly Personal As String = "Personal"
        Public Shared ReadOnly MyMusic As String = "MyMusic"
        Public Shared ReadOnly System As String = "System"
        Public Shared ReadOnly ProgramFiles As String = "ProgramFiles"
        ''' <summary>
        ''' GetSpecialFolderPath has no Case for this name, so it resolves through the environment
        ''' variable lookup.
        ''' </summary>
        Public Shared ReadOnly Temp As String = "Temp"
        Public Shared ReadOnly Favorites As String = "Favorites"
        Public Shared ReadOnly NetHood As String = "NetHood"
        Public Shared ReadOnly PrintHood As String = "PrintHood"
        Public Shared ReadOnly ApplicationData As String = "ApplicationData"
        Public Shared ReadOnly Cookies As String = "Cookies"
        Public Shared ReadOnly History As String = "History"
        Public Shared ReadOnly InternetCache As String = "InternetCache"
        Public Shared ReadOnly LocalApplicationData As String = "LocalApplicationData"
        Public Shared ReadOnly Programs As String = "Programs"
        Public Shared ReadOnly Recent As String = "Recent"
        Public Shared ReadOnly SendTo As String = "SendTo"
        Public Shared ReadOnly StartMenu As String = "StartMenu"
        Public Shared ReadOnly StartUp As String = "StartUp"
        Public Shared ReadOnly Templates As String = "Templates"
        Public Shared ReadOnly MyVideo As String = "MyVideo"
        Public Shared ReadOnly MyContacts As String = "MyContacts"
        Public Shared ReadOnly MyDownloads As String = "MyDownloads"
        Public Shared ReadOnly AllUsersDesktop As String = "AllUsersDesktop"
        Public Shared ReadOnly CommonDesktop As String = "CommonDesktop"
        Public Shared ReadOnly AllUsersStartMenu As String = "AllUsersStartMenu"
        Public Shared ReadOnly CommonStartMenu As String = "CommonStartMenu"
        Public Shared ReadOnly AllUsersPrograms As String = "AllUsersPrograms"
        Public Shared ReadOnly CommonPrograms As String = "CommonPrograms"
        Public Shared ReadOnly AllUsersStartUp As String = "AllUsersStartUp"
        Public Shared ReadOnly CommonStartUp As String = "CommonStartUp"
        Public Shared ReadOnly CommonDocuments As String = "CommonDocuments"
        Public Shared ReadOnly CommonTemplates As String = "CommonTemplates"
        Public Shared ReadOnly CommonMusic As String = "CommonMusic"
        Public Shared ReadOnly CommonPictures As String = "CommonPictures"
        Public Shared ReadOnly CommonVideo As String = "CommonVideo"
        Public Shared ReadOnly CommonDownloads As String = "CommonDownloads"
        Public Shared ReadOnly CommonApplicationData As String = "CommonApplicationData"
        Public Shared ReadOnly CommonProgramFiles As String = "CommonProgramFiles"
        Public Shared ReadOnly MyLinks As String = "MyLinks"
    End Class
End Module
