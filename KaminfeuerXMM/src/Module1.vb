' Plays sound effects chosen by the command-line switch, then exits. Each one-shot switch plays
' one wave file from the application directory without blocking and keeps the process alive by
' polling the clock. It counts changes of the second until a limit set for that switch, or stops
' early when a quit flag appears in the application's registry settings. The /weathergen switch
' instead loops the fire sound picked by the stored Weather setting and restarts it when a
' Weather_changed flag is set. It exits when the ExecTimeStamp heartbeat stops matching the clock,
' or when the kaminfeuerx process is missing at two checks in a row. Every path ends at
' Application.Exit, and /heli is handled just before it.
#Region "Module1"
Imports System.Runtime.InteropServices
''' <summary>
''' Module containing main procedure.
''' </summary>
Module Module1
    ''' <summary>
    ''' Win32 call, used with the SWP flags below to show the taskbar window again before
    ''' /weathergen exits.
    ''' </summary>
    Private Declare Function SetWindowPos Lib "user32" (ByVal hwnd As Integer,
                                                        ByVal hWndInsertAfter As Integer,
                                                        ByVal x As Integer,
                                                        ByVal y As Integer,
                                                        ByVal cx As Integer,
                                                        ByVal cy As Integer,
                                                        ByVal wFlags As Integer) _
                                                        As Integer
    ''' <summary>
    ''' Looks up a top-level window by class name. Here it returns the taskbar handle passed to
    ''' SetWindowPos.
    ''' </summary>
    Private Declare Function FindWindow Lib "user32" _
        Alias "FindWindowA" (ByVal lpClassName As String, _
        ByVal lpWindowName As String) As Integer
    ''' <summary>
    ''' Set to 1 after one /weathergen check finds no kaminfeuerx process. A second such check in a
    ''' row ends the program.
    ''' </summary>
    Private haltCnt = 0
    ''' <summary>
    ''' Seconds since this module's fixed UTC epoch when the process check last ran. /weathergen
    ''' overwrites the initial value before it is read.
    ''' </summary>
    Private haltTmr = -99

    Public Sub Main()
        Dim i As Integer
        ' A failing statement, such as loading a missing sound file, is skipped and execution goes
        ' on. The wait loops still run for their full time.
        On Error Resume Next
        If LCase(Command) = "/thunder" Or LCase(Command) = "/thunderst" Then
            Randomize(Now.Millisecond)
            Dim soundIndex As Double, soundFile As String
            soundFile = ""
            ' Rnd is in [0,1), so Rnd*3.99 is below 3.99 and Fix gives 0 to 3. Index 3 is slightly
            ' less likely, since it covers only 0.99 of the range.
            soundIndex = Fix(Rnd() * 3.99)
            If LCase(Command) = "/thunderst" Then soundIndex = 0
            If soundIndex = 0 Then soundFile = "a_20"
            If soundIndex = 1 Then soundFile = "a_21"
            If soundIndex = 2 Then soundFile = "a_22"
            If soundIndex = 3 Then soundFile = "a_23"
            Dim soundPlay1 As System.Media.SoundPlayer
            soundPlay1 = New System.Media.SoundPlayer(My.Application.Info.DirectoryPath & "\" & soundFile)
            ' Load reads the whole file first. Play then returns at once and the sound plays in
            ' the background while the loop below keeps the process alive.
            soundPlay1.Load()
            soundPlay1.Play()
            Dim tmr1 As Integer
            ' The loop compares against the last seen second. While the second is unchanged, the
            ' empty Case matches and GoTo 20 polls again, so one pass of the Case Else branch runs
            ' per clock second.
            tmr1 = Now.Second
20:         Select Case tmr1
                Case Now.Second
                Case Else
                    tmr1 = Now.Second
                    Application.DoEvents()
                    ' GetSetting reads the per-user VB settings in the registry and defaults to 0.
                    ' A stored 1 ends the sound early and jumps straight to the exit.
                    If GetSetting("SELRINO Fireplace Application", "Temporary", "Quit_ext", 0) = 1 Then
                        GoTo 35
                    End If
                    i = i + 1
                    ' Exits after 24 second changes, about 23 to 24 seconds, because the first
                    ' change may come after only part of a second. Control then falls through the
                    ' remaining switch checks to the exit.
                    If i > 23 Then
                        GoTo 40
                    End If
            End Select
            GoTo 20
40:
        End If
        If LCase(Command) = "/windshear" Then
            Randomize(Now.Millisecond)
            Dim soundIndex As Double, soundFile As String
            soundFile = ""
            ' Rnd*2.5 is below 2.5, so Fix gives 0 or 1 with 40% each and 2 only when Rnd is at
            ' least 0.8, which is 20%.
            soundIndex = Fix(Rnd() * 2.5)
            If soundIndex = 0 Then soundFile = "a_24"
            If soundIndex = 1 Then soundFile = "a_25"
            If soundIndex = 2 Then soundFile = "a_26"
            Dim soundPlay1 As System.Media.SoundPlayer
            soundPlay1 = New System.Media.SoundPlayer(My.Application.Info.DirectoryPath & "\" & soundFile)
            soundPlay1.Load()
            soundPlay1.Play()
            Dim tmr1, i2 As Integer
            tmr1 = Now.Second
25:         Select Case tmr1
                Case Now.Second
                Case Else
                    tmr1 = Now.Second
                    Application.DoEvents()
                    If GetSetting("SELRINO Fireplace Application", "Temporary", "Quit_ext", 0) = 1 Then
                        GoTo 35
                    End If
                    i2 = i2 + 1
                    ' 21 second changes, about 20 seconds.
                    If i2 > 20 Then
                        GoTo 41
                    End If
            End Select
            GoTo 25
41:
        End If
        If LCase(Command) = "/panel" Then
            Dim soundPlay1 As System.Media.SoundPlayer
            soundPlay1 = New System.Media.SoundPlayer(My.Application.Info.DirectoryPath & "\a_11")
            soundPlay1.Load()
            soundPlay1.Play()
            Dim tmr1, i2 As Integer
            tmr1 = Now.Second
26:         Select Case tmr1
                Case Now.Second
                Case Else
                    tmr1 = Now.Second
                    Application.DoEvents()
                    If GetSetting("SELRINO Fireplace Application", "Temporary", "Quit_ext", 0) = 1 Then
                        GoTo 35
                    End If
                    i2 = i2 + 1
                    ' 5 second changes, about 4 seconds.
                    If i2 > 4 Then
                        GoTo 42
                    End If
            End Select
            GoTo 26
42:
        End If
        If LCase(Command) = "/drink" Or LCase(Command) = "/drink0" Then
            ' A drink sound is skipped entirely while Quit_drink is 1. During playback either
            ' Quit_ext or Quit_drink ends the wait.
            If GetSetting("SELRINO Fireplace Application", "Temporary", "Quit_drink", 0) = 1 Then
                GoTo 35
            End If
            Randomize(Now.Millisecond)
            Dim soundPlay1 As System.Media.SoundPlayer
            If LCase(Command) = "/drink0" Then
                soundPlay1 = New System.Media.SoundPlayer(My.Application.Info.DirectoryPath & "\a_31")
            ElseIf Rnd() * 10 < 4.5 Then
                soundPlay1 = New System.Media.SoundPlayer(My.Application.Info.DirectoryPath & "\a_34")
            Else
                soundPlay1 = New System.Media.SoundPlayer(My.Application.Info.DirectoryPath & "\a_31")
            End If
            soundPlay1.Load()
            soundPlay1.Play()
            Dim tmr1, i2 As Integer
            tmr1 = Now.Second
27:         Select Case tmr1
                Case Now.Second
                Case Else
                    tmr1 = Now.Second
                    Application.DoEvents()
                    If GetSetting("SELRINO Fireplace Application", "Temporary", "Quit_ext", 0) = 1 Then
                        GoTo 35
                    End If
                    If GetSetting("SELRINO Fireplace Application", "Temporary", "Quit_drink", 0) = 1 Then
                        GoTo 35
                    End If
                    i2 = i2 + 1
                    If i2 > 12 Then
                        GoTo 43
                    End If
            End Select
            GoTo 27
43:
        End If
        If LCase(Command) = "/intro" Then
            Dim soundPlay1 As System.Media.SoundPlayer
            soundPlay1 = New System.Media.SoundPlayer(My.Application.Info.DirectoryPath & "\a_32")
            soundPlay1.Load()
            soundPlay1.Play()
            Dim tmr1, i2 As Integer
            tmr1 = Now.Second
28:         Select Case tmr1
                Case Now.Second
                Case Else
                    tmr1 = Now.Second
                    Application.DoEvents()
                    ' The intro listens for its own Quit_intro flag rather than Quit_ext. It waits
                    ' 17 second changes.
                    If GetSetting("SELRINO Fireplace Application", "Temporary", "Quit_intro", 0) = 1 Then
                        GoTo 35
                    End If
                    i2 = i2 + 1
                    If i2 > 16 Then
                        GoTo 44
                    End If
            End Select
            GoTo 28
44:
        End If
        If LCase(Command) = "/menu" Then
            Dim soundPlay1 As System.Media.SoundPlayer
            soundPlay1 = New System.Media.SoundPlayer(My.Application.Info.DirectoryPath & "\a_12")
            soundPlay1.Load()
            soundPlay1.Play()
            Dim tmr1, i2 As Integer
            tmr1 = Now.Second
29:         Select Case tmr1
                Case Now.Second
                Case Else
                    tmr1 = Now.Second
                    Application.DoEvents()
                    If GetSetting("SELRINO Fireplace Application", "Temporary", "Quit_ext", 0) = 1 Then
                        GoTo 35
                    End If
                    i2 = i2 + 1
                    If i2 > 4 Then
                        GoTo 45
                    End If
            End Select
            GoTo 29
45:
        End If
        ' Only /weathergen continues past this point. Every other switch jumps to the /heli check
        ' and then exits.
        Dim soundPlay2, fire1, fire2 As System.Media.SoundPlayer
        Dim minutes1, seconds1, tmr2 As Integer
        If LCase(Command) = "/weathergen" Then
            haltTmr = (DateTime.UtcNow - New DateTime(2018, 1, 1, 0, 0, 0)).TotalSeconds
            ' -99 never equals Now.Minute, so the heartbeat check runs on the first pass.
            minutes1 = -99
            seconds1 = 0
            tmr2 = 0
        Else
            GoTo 36
        End If
30:
        ' Clearing the flag first lets a later change be seen again at label 32.
        DeleteSetting("SELRINO Fireplace Application", "Temporary", "Weather_changed")
31:
        ' Weather defaults to 1. For values below 2, or equal to 5 or 6, playing a_02 and stopping
        ' it at once leaves no looping fire sound from an earlier pass audible.
        If GetSetting("SELRINO Fireplace Application", "Settings", "Weather", 1) < 2 Or
               GetSetting("SELRINO Fireplace Application", "Settings", "Weather", 1) = 5 Or
               GetSetting("SELRINO Fireplace Application", "Settings", "Weather", 1) = 6 Then
            soundPlay2 = New System.Media.SoundPlayer(My.Application.Info.DirectoryPath & "\a_02")
            soundPlay2.Load()
            soundPlay2.Play()
            soundPlay2.Stop()
        End If
        ' Weather 2 loops a_02 and Weather 3 or 4 loops a_03. These three value groups do not
        ' overlap, so at most one player starts per pass.
        If GetSetting("SELRINO Fireplace Application", "Settings", "Weather", 1) = 2 Then
            fire1 = New System.Media.SoundPlayer(My.Application.Info.DirectoryPath & "\a_02")
            fire1.Load()
            fire1.PlayLooping()
        End If
        If GetSetting("SELRINO Fireplace Application", "Settings", "Weather", 1) = 3 Or
               GetSetting("SELRINO Fireplace Application", "Settings", "Weather", 1) = 4 Then
            fire2 = New System.Media.SoundPlayer(My.Application.Info.DirectoryPath & "\a_03")
            fire2.Load()
            fire2.PlayLooping()
        End If
32:
        ' Set to 1 while the loop runs, this flag sends control back to label 30, which clears it
        ' and applies the new Weather value.
        If GetSetting("SELRINO Fireplace Application", "Temporary", "Weather_changed", 0) = 1 Then
            GoTo 30
        End If
        If GetSetting("SELRINO Fireplace Application", "Temporary", "Quit_ext", 0) = 1 Then
            GoTo 35
        End If
21:
        ' Once the heartbeat matches, minutes1 holds the current minute and the checks pause until
        ' the minute changes.
        Select Case minutes1
            Case Now.Minute
            Case Else
33:
                Select Case seconds1
                    Case Now.Second
                    Case Else
                        Dim heartbeat = GetSetting("SELRINO Fireplace Application", "Temporary", "ExecTimeStamp", "")
                        ' The stored value must equal hour and minute joined without padding. For
                        ' example, 9:05 gives "95" and 14:30 gives "1430".
                        If heartbeat = Now.Hour.ToString & Now.Minute.ToString Then
                            tmr2 = 0
                            minutes1 = Now.Minute
                        Else
                            tmr2 = tmr2 + 1
                            ' tmr2 counts second changes with no matching heartbeat. The 31st one
                            ' in a row shows the taskbar and exits, about half a minute after the
                            ' heartbeat last matched.
                            If tmr2 > 30 Then
                                ' &H43 is SWP_SHOWWINDOW with SWP_NOSIZE and SWP_NOMOVE, so the
                                ' taskbar window is shown again, unmoved and unresized, before
                                ' exiting.
                                SetWindowPos(FindWindow("SHELL_TRAYWND", ""), 0, 0, 0, 0, 0, &H43)
                                GoTo 35
                            End If
                        End If
                        seconds1 = Now.Second
                End Select
        End Select
        ' The process check runs only after more than 766 seconds have passed since haltTmr.
        If haltTmr + 766 < (DateTime.UtcNow - New DateTime(2018, 1, 1, 0, 0, 0)).TotalSeconds Then
23:
            ' GetProcessesByName returns an empty array when no process has that name, and an
            ' empty array has upper bound -1.
            If Process.GetProcessesByName("kaminfeuerx").GetUpperBound(0) < 0 Then
22:             If haltCnt = 1 Then
                    ' Same taskbar-restoring call as in the heartbeat branch. This is the second
                    ' missed check in a row, so the program quits.
                    SetWindowPos(FindWindow("SHELL_TRAYWND", ""), 0, 0, 0, 0, 0, &H43)
                    GoTo 35
                End If
                haltCnt = 1
                ' Setting haltTmr 3 seconds in the past brings the confirming check about 763
                ' seconds later, instead of after the full 766 seconds.
                haltTmr = (DateTime.UtcNow - New DateTime(2018, 1, 1, 0, 0, 0)).TotalSeconds - 3
            Else
                ' Finding the process clears the pending miss, so only two missed checks in a row
                ' end the loop.
                haltCnt = 0
            End If
            If haltCnt = 0 Then
                haltTmr = (DateTime.UtcNow - New DateTime(2018, 1, 1, 0, 0, 0)).TotalSeconds
            End If
        End If
        ' The loop has no sleep or DoEvents. It re-checks the flags, heartbeat and process timer
        ' continuously.
        GoTo 32
35:
36:
        If LCase(Command) = "/heli" Then
            ' With the default Weather of 1, the helicopter plays unless Weather is stored as 0 or
            ' below.
            If GetSetting("SELRINO Fireplace Application", "Settings", "Weather", 1) > 0 Then
                Dim startTime As Double = (DateTime.UtcNow - New DateTime(2018, 1, 1, 0, 0, 0)).TotalMilliseconds
                Dim heli As System.Media.SoundPlayer = New System.Media.SoundPlayer(My.Application.Info.DirectoryPath & "\a_30")
                heli.Load()
                heli.Play()
                Dim tmr3, i2 As Integer
                tmr3 = Now.Second
50:             Select Case tmr3
                    Case Now.Second
                    Case Else
                        tmr3 = Now.Second
                        Application.DoEvents()
                        i2 = i2 + 1
                        ' Plays for up to 31 second changes. It stops sooner on Quit_ext or when
                        ' Weather rises above 2.
                        If i2 > 30 Then
                            GoTo 51
                        End If
                        If GetSetting("SELRINO Fireplace Application", "Temporary", "Quit_ext", 0) = 1 Then
                            GoTo 51
                        End If
                        If GetSetting("SELRINO Fireplace Application", "Settings", "Weather", 1) > 2 Then
                            GoTo 51
                        End If
                End Select
                GoTo 50
            End If
        End If
51:
        ' Every branch ends here, including quits from the sound waits and the /weathergen loop.
        ' The /heli block above does not match those switches.
        Application.Exit()
    End Sub
End Module
#End Region
