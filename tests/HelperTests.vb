' Fireplace_Ext.exe run from a temp install folder with tiny WAV files. ALSA's file PCM, set up in
' asound.conf, records what SoundPlayer plays to out.raw; each a_XX holds the sample value XX * 100.
Public Class HelperTests
    Private root As String

    <SetUp> Public Sub NewLayout()
        ResetSettings()
        root = NewRoot()
        CopyBuilt(root, "Fireplace_Ext.exe")
        For Each number In {2, 3, 20, 30, 31, 34}
            WriteWav(InInst(root, "a_" & number.ToString("00")), number * 100)
        Next
        RecordTo(Played())
    End Sub

    <TearDown> Public Sub RemoveLayout()
        Directory.Delete(root, True)
    End Sub

    ' One second of 16-bit mono samples at 8000 Hz, all of one value.
    Private Shared Sub WriteWav(file As String, sample As Short)
        Using w As New BinaryWriter(IO.File.Create(file))
            w.Write("RIFF".ToCharArray()) : w.Write(36 + 16000) : w.Write("WAVEfmt ".ToCharArray())
            w.Write(16) : w.Write(CShort(1)) : w.Write(CShort(1)) : w.Write(8000) : w.Write(16000)
            w.Write(CShort(2)) : w.Write(CShort(16)) : w.Write("data".ToCharArray()) : w.Write(16000)
            For i = 1 To 8000
                w.Write(sample)
            Next
        End Using
    End Sub

    ' ALSA's file PCM, in the install's asound.conf, writes what is played to target: the part
    ' beyond its half-second buffer while playing, the rest when the device closes.
    Private Sub RecordTo(target As String)
        File.WriteAllText(Path.Combine(root, "asound.conf"),
            "pcm.!default { type file; slave.pcm ""null""; file """ & target & """; format raw }" & vbLf &
            "pcm.null { type null }" & vbLf)
    End Sub

    Private Function Played() As String
        Return Path.Combine(root, "out.raw")
    End Function

    Private Function PlayedBytes() As Long
        Return If(File.Exists(Played()), New FileInfo(Played()).Length, 0)
    End Function

    ' The distinct sample values that were played, so each value names one file.
    Private Function PlayedFiles() As Integer()
        Dim bytes = File.ReadAllBytes(Played())
        Dim values As New SortedSet(Of Integer)
        For i = 0 To bytes.Length - 2 Step 2
            values.Add(BitConverter.ToInt16(bytes, i) \ 100)
        Next
        Return values.ToArray()
    End Function

    Private Function StartHelper(switch As String) As Process
        Return Start(root, "Fireplace_Ext.exe", switch, Path.Combine(root, "inst"))
    End Function

    ' The helper is given some seconds to play, then Quit_ext is set and it must end well before
    ' its own wait is over.
    Private Sub PlayThenQuit(p As Process, seconds As Integer)
        Assert.That(p.WaitForExit(seconds * 1000), [Is].False, "ended before Quit_ext")
        SaveSetting(Section, "Temporary", "Quit_ext", "1")
        Assert.That(EndedWithin(p, 8), "Quit_ext did not end it")
    End Sub

    Private Sub EndsAtOnceWithoutSound(switch As String)
        Assert.That(EndedWithin(StartHelper(switch), 8), "did not end at once")
        Assert.That(PlayedBytes(), [Is].EqualTo(0))
    End Sub

    <TestCase("/thunderst", 20)>
    <TestCase("/drink0", 31)>
    Public Sub EventSwitchPlaysItsFileUntilQuitExt(switch As String, file As Integer)
        SaveSetting(Section, "Temporary", "Quit_ext", "0")
        PlayThenQuit(StartHelper(switch), 3)
        Assert.That(PlayedFiles(), [Is].EqualTo({file}))
    End Sub

    <Test> Public Sub DrinkWithQuitDrinkPlaysNothingAndEnds()
        SaveSetting(Section, "Temporary", "Quit_drink", "1")
        EndsAtOnceWithoutSound("/drink")
    End Sub

    <Test> Public Sub WeathergenPlaysWeatherSoundAndClearsChangedFlag()
        SaveSetting(Section, "Settings", "Weather", "3")
        SaveSetting(Section, "Temporary", "Weather_changed", "1")
        ' PlayLooping repeats a_03 as fast as the null device takes it, so a pipe keeps its first
        ' two seconds, long before the helper ends, and drops the rest.
        RecordTo("|head -c 32000 > '" & Played() & "'; cat > /dev/null")
        PlayThenQuit(StartHelper("/weathergen"), 3)
        Assert.That(GetSetting(Section, "Temporary", "Weather_changed", "cleared"), [Is].EqualTo("cleared"))
        Assert.That(PlayedFiles(), [Is].EqualTo({3}))
    End Sub

    <Test> Public Sub HeliPlaysWhenWeatherIsAboveZeroUntilQuitExt()
        SaveSetting(Section, "Settings", "Weather", "1")
        PlayThenQuit(StartHelper("/heli"), 3)
        Assert.That(PlayedFiles(), [Is].EqualTo({30}))
    End Sub

    <Test> Public Sub HeliWithWeatherZeroPlaysNothingAndEnds()
        SaveSetting(Section, "Settings", "Weather", "0")
        EndsAtOnceWithoutSound("/heli")
    End Sub
End Class
