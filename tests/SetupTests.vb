' Setup.exe run under Xvfb from a temp install folder: install, install failure and uninstall.
Public Class SetupTests
    Private root As String

    ''' <summary>
    ''' Each test starts from cleared settings and a fresh root holding Setup.exe and the assemblies
    ''' it loads; the install test calls this again to begin a second, separate run.
    ''' </summary>
    <SetUp> Public Sub NewLayout()
        ResetSettings()
        root = NewRoot()
        CopyBuilt(root, "Setup.exe", "Setup.exe.config", "System.Resources.Extensions.dll", "System.Memory.dll",
                  "System.Buffers.dll", "System.Numerics.Vectors.dll", "System.Runtime.CompilerServices.Unsafe.dll")
    End Sub

    <TearDown> Public Sub RemoveLayout()
        Directory.Delete(root, True)
    End Sub

    Private Sub RunSetup()
        ' Setup.exe runs with no arguments and root as its working folder; EndedWithin kills it
        ' after 60 seconds if it is still running.
        Assert.That(EndedWithin(Start(root, "Setup.exe", "", root), 60), "Setup.exe did not exit")
    End Sub

    Private ReadOnly Property WindowsCopy As String
        Get
            ' Under Mono "C:\Windows\..." is not a rooted path, so this is one file in root whose
            ' name holds the backslashes.
            Return Path.Combine(root, "C:\Windows\Lonesome Fireplace.scr")
        End Get
    End Property

    <Test> Public Sub InstallWritesMarkerAndCopiesScreensaver()
        File.WriteAllText(InInst(root, "Lonesome Fireplace.scr"), "screensaver")
        RunSetup()
        Assert.That(File.Exists(InInst(root, "_uninstall")))
        Assert.That(File.ReadAllText(WindowsCopy), [Is].EqualTo("screensaver"))

        ' With _isWS beside the exe the marker is left out, and the copy is still made.
        RemoveLayout()
        NewLayout()
        File.WriteAllText(InInst(root, "Lonesome Fireplace.scr"), "screensaver")
        File.WriteAllText(InInst(root, "_isWS"), "")
        RunSetup()
        Assert.That(File.Exists(InInst(root, "_uninstall")), [Is].False)
        Assert.That(File.Exists(WindowsCopy))
    End Sub

    ''' <summary>
    ''' With Nothing, no Language value is stored, so the German caption is expected; unlike the
    ''' install test, no .scr is written to inst first.
    ''' </summary>
    <TestCase("EN", "Error")>
    <TestCase(Nothing, "Fehler")>
    Public Sub InstallFailureShowsMessageInStoredLanguage(language As String, caption As String)
        If language IsNot Nothing Then SaveSetting(Section, "Boot", "Language", language)
        Dim p = Start(root, "Setup.exe", "", root)
        Try
            ' xwininfo prints each window name in double quotes, so the quotes make this match the
            ' whole title only.
            Dim shown = WaitFor(Function() WindowTitles().Contains("""" & caption & """"), 60)
            Assert.That(shown, "no message box titled " & caption)
            ' The message box is still open, so Setup.exe must still be running.
            Assert.That(p.HasExited, [Is].False)
        Finally
            Kill(p)
        End Try
    End Sub

    Private Shared Function WindowTitles() As String
        Dim info As New ProcessStartInfo("xwininfo", "-root -tree")
        info.UseShellExecute = False
        info.RedirectStandardOutput = True
        Using p = Process.Start(info)
            ' The output is read to its end before waiting, so a full pipe cannot keep xwininfo
            ' from exiting.
            Dim text = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            Return text
        End Using
    End Function

    <Test> Public Sub UninstallDeletesFilesAndSettingsAndLaunchesBatch()
        Dim programFiles = {"a_00", "a_34", "EULA_DE.rtf", "Fireplace_Ext.exe", "Lonesome Fireplace.exe.manifest", "Lonesome Fireplace.scr"}
        For Each name In programFiles
            File.WriteAllText(InInst(root, name), name)
        Next
        File.WriteAllText(InInst(root, "_uninstall"), "")
        Dim shortcut = Environment.GetFolderPath(Environment.SpecialFolder.UserProfile) & "\AppData\Roaming\Microsoft\Windows\Start Menu\Programs\Lonesome Fireplace\Lonesome Fireplace.lnk"
        File.WriteAllText(shortcut, "")
        File.WriteAllText(WindowsCopy, "")
        SaveSetting(Section, "Boot", "Language", "EN")

        RunSetup()

        For Each name In programFiles
            Assert.That(File.Exists(InInst(root, name)), [Is].False, name)
        Next
        Assert.That(File.Exists(shortcut), [Is].False)
        Assert.That(File.Exists(WindowsCopy), [Is].False)
        ' The batch deletes the marker after its timeout, so it must still exist here.
        Assert.That(File.Exists(InInst(root, "_uninstall")), "the marker is left to the batch")
        Assert.That(GetSetting(Section, "Boot", "Language", "gone"), [Is].EqualTo("gone"))

        ' An empty name gives "root/inst\", so dir ends in the backslash that the batch lines
        ' expect before each file name.
        Dim dir = InInst(root, "")
        ' TMPDIR points at root/tmp, so the batch lands there under a name with a literal
        ' backslash.
        Dim batch = Path.Combine(root, "tmp") & "\~lf_uninst.bat"
        Assert.That(File.ReadAllLines(batch), [Is].EqualTo({
            "@echo off", "color 6E", "cls", "echo Bitte warten Sie/ Please wait...", "timeout /t 6 /nobreak >nul",
            "@del """ & dir & "Setup.exe""", "@del """ & dir & "Setup.exe.manifest""", "@del """ & dir & "_uninstall""",
            "cls", "echo Die Deinstallation wird abgeschlossen/ The uninstallation is being completed...", "echo.",
            "timeout /t 4 /nobreak >nul", "@rd """ & dir & """", "@rd ""C:\ProgramData\SELRINO Communications\""", "cls"}))
        Dim log = Path.Combine(root, "explorer.log")
        ' The explorer stub on PATH writes its log to EXPLORER_LOG, and the log must hold exactly
        ' the batch path.
        Assert.That(WaitFor(Function() File.Exists(log), 10), "explorer.exe was not started")
        Assert.That(File.ReadAllText(log).Trim(), [Is].EqualTo(batch))
    End Sub
End Class
