''' <summary>
''' Starts the built program (RenraRia.exe, copied beside the tests) under Mono, as a user would.
''' </summary>
Public Module ProgramRunner
    Public Function RunProgram(ParamArray args() As String) As Integer
        Dim exe As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "RenraRia.exe")
        Dim info As New Diagnostics.ProcessStartInfo("mono", """" & exe & """ " & String.Join(" ", args.Select(Function(a) """" & a & """")))
        info.UseShellExecute = False
        Using p As Diagnostics.Process = Diagnostics.Process.Start(info)
            If Not p.WaitForExit(120000) Then p.Kill() : Throw New TimeoutException("RenraRia.exe did not end")
            Return p.ExitCode
        End Using
    End Function

    ''' <summary>A new empty folder under the temp folder.</summary>
    Public Function NewFolder() As String
        Dim dir As String = IO.Path.Combine(IO.Path.GetTempPath(), "renraria-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        Return dir
    End Function
End Module
