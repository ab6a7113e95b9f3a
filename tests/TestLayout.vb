' Lays out an install folder in a temp folder under the literal names that the programs compute
' under Mono, and starts the built programs there as processes. The tests and the programs they
' start share HOME, and so Mono's registry, which holds the settings section.
Public Module TestLayout
    Public Const Section = "SELRINO Fireplace Application"

    Public Function NewRoot() As String
        Dim root = Path.Combine(Path.GetTempPath(), "kfx-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Path.Combine(root, "inst"))
        Directory.CreateDirectory(Path.Combine(root, "tmp"))
        Return root
    End Function

    ' The install folder is root/inst, so DirectoryPath & "\x" is the file "root/inst\x".
    Public Function InInst(root As String, name As String) As String
        Return Path.Combine(root, "inst\" & name)
    End Function

    Public Sub CopyBuilt(root As String, ParamArray names As String())
        For Each name In names
            File.Copy(Path.Combine(TestContext.CurrentContext.TestDirectory, name), Path.Combine(root, "inst", name))
        Next
    End Sub

    Public Sub ResetSettings()
        Try
            DeleteSetting(Section)
        Catch
        End Try
    End Sub

    Public Function Start(root As String, exe As String, args As String, workDir As String) As Process
        Dim info As New ProcessStartInfo("mono", """" & Path.Combine(root, "inst", exe) & """ " & args)
        info.UseShellExecute = False
        info.WorkingDirectory = workDir
        info.EnvironmentVariables("TMPDIR") = Path.Combine(root, "tmp")
        info.EnvironmentVariables("ALSA_CONFIG_PATH") = Path.Combine(root, "asound.conf")
        info.EnvironmentVariables("EXPLORER_LOG") = Path.Combine(root, "explorer.log")
        info.EnvironmentVariables("PATH") = Path.Combine(RepoRoot(), "stubs") & ":" & Environment.GetEnvironmentVariable("PATH")
        Return Process.Start(info)
    End Function

    Public Sub Kill(p As Process)
        If Not p.HasExited Then p.Kill()
    End Sub

    ' Whether p ended within the given seconds; it is killed either way.
    Public Function EndedWithin(p As Process, seconds As Integer) As Boolean
        Dim ended = p.WaitForExit(seconds * 1000)
        Kill(p)
        Return ended
    End Function

    Public Function WaitFor(condition As Func(Of Boolean), seconds As Integer) As Boolean
        Dim watch = Stopwatch.StartNew()
        Do
            If condition() Then Return True
            Threading.Thread.Sleep(200)
        Loop While watch.Elapsed.TotalSeconds < seconds
        Return condition()
    End Function

    Private Function RepoRoot() As String
        Dim dir = New DirectoryInfo(TestContext.CurrentContext.TestDirectory)
        Do Until Directory.Exists(Path.Combine(dir.FullName, "stubs"))
            dir = dir.Parent
        Loop
        Return dir.FullName
    End Function
End Module
