Imports RenraRia.ColorUtilities
Imports RenraRia.Types

Public Class CoreTests

    <Fact>
    Public Sub ProgramStartsWithAnEmptyFolderAndEnds()
        ' The -raus action on a folder with no files must still end with exit code 0.
        Assert.Equal(0, RunProgram("-raus", NewFolder()))
    End Sub

    <Theory>
    <InlineData("II", False)>
    <InlineData("Intel", False)>
    <InlineData("LittleEndian", False)>
    <InlineData("Kň", False)>
    <InlineData("MM", True)>
    <InlineData("Motorola", True)>
    <InlineData("BigEndian", True)>
    <InlineData("OŌ", True)>
    Public Sub BinaryReadsAndWritesInEveryByteOrderName(name As String, bigEndian As Boolean)
        ' Six bytes hold a UShort at offset 0 and a UInteger at offset 2.
        Dim bin As New Binary(New Byte(5) {}, name)
        bin.setUShort(0, &H1234US)
        bin.setUInteger(2, &H12345678UI)
        ' The names in the first group give little-endian order and those in the second
        ' big-endian, so 0x12345678 is stored as 78 56 34 12 or as 12 34 56 78.
        Dim expected As Byte() = If(bigEndian, New Byte() {&H12, &H34, &H12, &H34, &H56, &H78}, New Byte() {&H34, &H12, &H78, &H56, &H34, &H12})
        Assert.Equal(expected, bin.getByteArray(0, -1))
        Assert.Equal(&H1234US, bin.getUShort(0))
        Assert.Equal(&H12345678UI, bin.getUInteger(2))
        ' a sub-binary keeps the order
        Assert.Equal(&H12345678UI, bin.getSubBinary(2).getUInteger(0))
    End Sub

    <Fact>
    Public Sub FractionsParseReducePrintAndConvert()
        Dim u As Bruch_UINT = Nothing
        Assert.True(Bruch.TryParse("6/8", u))
        Assert.Equal(0.75, u.ToDouble())
        Assert.Equal("3.4", u.ReducedFraction().ToString())
        Assert.True(Bruch.TryParse("2.5", u))
        Assert.Equal(2.5, u.ToDouble())
        ' The unsigned fraction refuses a sign, and non-numeric text also makes TryParse return
        ' False.
        Assert.False(Bruch.TryParse("-1/2", u))
        Assert.False(Bruch.TryParse("x", u))

        Dim i As Bruch_INT = Nothing
        ' The signed fraction keeps its sign apart: Sign is -1 for "-6/4".
        Assert.True(Bruch.TryParse("-6/4", i))
        Assert.Equal(-1, i.Sign)
        Assert.Equal(-1.5, i.ToDouble())
        ' FractionReduce works in place: -6/4 becomes -3/2.
        i.FractionReduce()
        Assert.Equal("-3.2", i.ToString())
        Assert.True(Bruch.TryParse("7", i))
        Assert.True(i.IsInteger())
        Assert.Equal(7L, i.toInteger())

        ' from a Double: a repeating decimal becomes its fraction
        Assert.Equal("1.3", New Bruch_UINT(1 / 3).ToString())
        Assert.Equal("-2.3", New Bruch_INT(-2 / 3).ToString())
        Assert.Equal("1.8", New Bruch_UINT(0.125).ToString())
    End Sub

    <Fact>
    Public Sub BrightnessExtensionsWorkInHslAndKeepAlpha()
        Dim c As Color = Color.FromArgb(128, 200, 100, 50)
        Dim darker As Color = c.ModifyBrightness(0.5)
        Assert.Equal(128, darker.A)
        ' ModifyBrightness multiplies the HSL brightness, so halving it keeps the hue and the
        ' alpha of 128.
        Assert.Equal(c.GetBrightness() * 0.5, darker.GetBrightness(), 2)
        Assert.Equal(c.GetHue(), darker.GetHue(), 0)
        Assert.Equal(Color.FromArgb(255, 255, 255).ToArgb(), Color.Red.SetBrightness(1.0).ToArgb())
        Assert.Equal(Color.FromArgb(0, 0, 0).ToArgb(), Color.Red.ModifyBrightness(0).ToArgb())
        ' Gray's brightness is about 0.5, and times 3 it goes past 1, which yields white, as
        ' SetBrightness(1.0) does for red; a factor of 0 yields black.
        Assert.Equal(Color.FromArgb(255, 255, 255).ToArgb(), Color.Gray.ModifyBrightness(3).ToArgb())
    End Sub

    <Fact>
    Public Sub IptcDateAndTimeRoundTrip()
        ' Dataset 55 of record 2 is a date, stored as eight digits: year, month, day.
        Dim d As New IPTCTag(New Byte() {2, 55}, New Date(2021, 3, 4))
        Assert.Equal("20210304", d.BinaryValue.getString(0, 8))
        Assert.Equal(New Date(2021, 3, 4), d.Value)

        ' Dataset 60 is a time, parsed from "HHMMSS+HHMM" into a UTCDateTime whose offset is 1
        ' hour.
        Dim t As New IPTCTag(New Byte() {2, 60}, "143015+0100")
        Dim v As UTCDateTime = t.Value
        Assert.Equal(14, v.Hour) : Assert.Equal(30, v.Minute) : Assert.Equal(15, v.Second) : Assert.Equal(1, v.OffsetHours)
        ' Writing the parsed value back must give the same 11 characters.
        t.Value = v
        Assert.Equal("143015+0100", t.BinaryValue.getString(0, 11))
        ' an hour past 23 gives an empty time
        t.Value = "253015+0100"
        Assert.Equal(0, CType(t.Value, UTCDateTime).Hour)
    End Sub

    <Fact>
    Public Sub ErrorHandlersSuppressUntilCleared()
        Dim c As New ErrorContainer("test")
        c.Raise(1, "first")
        Assert.Equal(1, c.Count())
        ' A handler that returns False keeps a raised error out of the container; after
        ' ClearErrhandler, errors are stored again.
        c.InstallErrhandler(Function(ByRef e As ErrorSingle) False)
        c.Raise(2, "suppressed")
        Assert.Equal(1, c.Count())
        c.ClearErrhandler()
        c.Raise(3, "stored")
        Assert.Equal(2, c.Count())
        c.Clear()
        Assert.Equal(0, c.Count())
    End Sub

    <Fact>
    Public Sub PathExpandsPlaceholdersAndMakesTemporaryNames()
        Dim sep As Char = IO.Path.DirectorySeparatorChar
        Dim tmp As String = Environment.ExpandEnvironmentVariables("%temp%")
        ' Where %temp% is not set, the test sets it, so %tempdir% has a folder to expand to.
        If tmp = "%temp%" Then Environment.SetEnvironmentVariable("temp", IO.Path.GetTempPath()) : tmp = IO.Path.GetTempPath()
        Assert.Equal(tmp & sep & "x.jpg", RenraRia.Path.Normalize("%tempdir%" & sep & "x.jpg"))
        ' Text without placeholders comes back unchanged.
        Assert.Equal("plain" & sep & "x", RenraRia.Path.Normalize("plain" & sep & "x"))

        Dim dir As String = NewFolder()
        ' The temporary name lies in the given folder and names no existing file.
        Dim name As String = RenraRia.Path.GetTemporaryFileName(dir)
        Assert.Equal(dir, IO.Path.GetDirectoryName(name))
        Assert.False(File.Exists(name))
        ' A folder that does not exist raises PathException with the FolderNotFound code.
        Dim ex = Assert.Throws(Of RenraRia.Path.PathException)(Function() RenraRia.Path.GetTemporaryFileName(IO.Path.Combine(dir, "missing")))
        Assert.Equal(RenraRia.Path.PathException.ErrCode.FolderNotFound, ex.ErrorCode)
    End Sub

    <Fact>
    Public Sub BinaryWritesStayInsideTheFieldAndTheArray()
        Dim bin As New Binary(New Byte(3) {})
        ' The length argument limits the write: only "AB" is stored and the other bytes stay zero.
        Assert.True(bin.setString(0, "ABCD", 2))
        Assert.Equal(New Byte() {65, 66, 0, 0}, bin.getByteArray(0, -1))
        ' a 16-bit value at the last byte does not fit and is refused
        Assert.False(bin.setUShort(3, 1US))
        ' setShort refuses the last byte too, and so does setUShort in "MM" order on a two-byte
        ' array.
        Assert.False(bin.setShort(3, 1S))
        Assert.False(New Binary(New Byte(1) {}, "MM").setUShort(1, 1US))
        ' a code page charset without its number takes the default table (Latin-1)
        Assert.Equal(New Byte() {&H41, &HE9}, New Binary("Aé", , , BinaryCharSet.CodePage).getByteArray(0, -1))
    End Sub

    <Fact>
    Public Sub SignedFractionsPrintAsMixedNumbersAndConvertOnlyWhenWhole()
        ' ToStringEx prints -7/2 as a whole part and a remainder, -3 and 1/2, with "!" between
        ' them.
        Assert.Equal("-3!1.2", New Bruch_INT(-7, 2).ToStringEx())
        ' With True, ToStringEx prints a whole-valued fraction such as 4/2 as the plain integer
        ' "2".
        Assert.Equal("2", New Bruch_INT(4, 2).ToStringEx(True))
        ' toInteger throws InvalidCastException for a fraction that is not whole, such as -3/2.
        Assert.Throws(Of InvalidCastException)(Function() New Bruch_INT(-3, 2).toInteger())
    End Sub

    <Fact>
    Public Sub ErrorTextsWithoutCause()
        ' With no further text, the output ends in a trailing " - "; ToStringHex writes the number
        ' in hex, so 10 becomes "A".
        Assert.Equal("10 - d - c - ", New ErrorSingle(10, "d", "c").ToString(True))
        Assert.Equal("A - d - c - ", New ErrorSingle(10, "d", "c").ToStringHex())
    End Sub

    <Fact>
    Public Sub NormPathPutsARootedPathOnTheCurrentDrive()
        ' A path starting with a separator is put on the root of the current directory, for
        ' example C:\ and foo.
        Assert.Equal(IO.Path.GetFullPath(IO.Path.GetPathRoot(Environment.CurrentDirectory) & "foo"), RenraRia.Path.NormPath("\foo"))
    End Sub

    <Fact>
    Public Sub PathFindsTheBrowserFolderInTheMachineRegistry()
        ' Mono keeps the registry in files; elsewhere the test would change the real one
        If Type.GetType("Mono.Runtime") Is Nothing Then Return
        Dim sep As Char = IO.Path.DirectorySeparatorChar
        Dim hklm As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine
        ' These four keys are all created below and deleted again in Finally.
        Dim keys As String() = {"WOW6432Node\Microsoft\Windows\CurrentVersion\App Paths\firefox.exe", "SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall\Mozilla Firefox",
                                "SOFTWARE\Microsoft\Windows\CurrentVersion\App Paths\firefox.exe", "SOFTWARE\Mozilla\Mozilla Firefox"}
        Try
            hklm.CreateSubKey(keys(0)).SetValue("", "D:\Apps\ff\firefox.exe")
            ' With only the App Paths key under WOW6432Node, FFPath is the folder of the exe it
            ' names.
            Assert.Equal("D:\Apps\ff", RenraRia.Path.FFPath())
            hklm.CreateSubKey(keys(1)).SetValue("UninstallString", "C:\ff\uninstall\helper.exe")
            ' Once the uninstall key exists, its UninstallString's folder is returned instead.
            Assert.Equal("C:\ff\uninstall", RenraRia.Path.FFPath())
            hklm.CreateSubKey(keys(2)).SetValue("", "C:\ff\firefox.exe")
            ' %ff% expands to the folder of the exe in the App Paths key under SOFTWARE.
            Assert.Equal("C:\ff" & sep & "x", RenraRia.Path.Normalize("%ff%" & sep & "x"))
            hklm.CreateSubKey(keys(3)).SetValue("CurrentVersion", "9.0 (x64 en-US)")
            hklm.CreateSubKey(keys(3) & "\9.0 (x64 en-US)\Main").SetValue("Install Directory", "C:\ff9")
            ' %ffdir% follows CurrentVersion to the "Main" subkey and uses its Install Directory.
            Assert.Equal("C:\ff9" & sep & "x", RenraRia.Path.Normalize("%ffdir%" & sep & "x"))
        Finally
            ' DeleteSubKeyTree with False does not throw for a missing key, so the cleanup works
            ' whichever step failed.
            For Each k As String In keys : hklm.DeleteSubKeyTree(k, False) : Next
        End Try
    End Sub
End Class
