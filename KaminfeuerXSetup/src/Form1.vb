' Runs as an invisible form that does all its work in the Load handler and then exits, choosing
' between install and uninstall by which marker files sit beside the executable. Uninstall clears
' file attributes and deletes shortcuts and program files, then waits on Timer1. After the wait it
' deletes the stored settings and the copy in C:\Windows, writes a batch file to the temp folder
' and launches it. Install writes the _uninstall marker unless _isWS is present, copies the
' screensaver and checks that the copy landed. Timer1 is shared with Timer1_Tick, which ends the
' wait by disabling it.
Public Class Form1
    ''' <summary>
    ''' Set to 1 when an _isWS file exists next to the executable, which makes the install branch
    ''' skip writing the _uninstall marker.
    ''' </summary>
    Dim isWS = 0

    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load
' Every failing statement below is skipped silently, so a missing shortcut or a refused delete
' never stops the rest of the sequence; the only failure the user sees is the screensaver copy
' check.
On Error Resume Next

        If System.IO.File.Exists(My.Application.Info.DirectoryPath & "\_isWS") Then
            isWS = 1
        End If

        ' The _uninstall marker is written by the install branch, so a second run from the same
        ' folder takes this path.
        If System.IO.File.Exists(My.Application.Info.DirectoryPath & "\_uninstall") Then

            Dim profileFolder As String

            profileFolder = Environment.GetFolderPath(Environment.SpecialFolder.UserProfile) & "\"

            ' Resetting attributes to normal first clears read-only, hidden or system flags that
            ' would otherwise make the matching delete below fail.
            SetAttr(profileFolder & "AppData\Roaming\Microsoft\Windows\Start Menu\Programs\Lonesome Fireplace\Lonesome Fireplace.lnk", vbNormal)
            SetAttr(profileFolder & "AppData\Roaming\Microsoft\Windows\Start Menu\Programs\Lonesome Fireplace\Deinstallieren - Lonesome Fireplace.lnk", vbNormal)
            SetAttr(profileFolder & "AppData\Roaming\Microsoft\Windows\Start Menu\Programs\Lonesome Fireplace\Uninstall Lonesome Fireplace.lnk", vbNormal)
            SetAttr(My.Computer.FileSystem.SpecialDirectories.Desktop & "\Lonesome Fireplace.lnk", vbNormal)

            SetAttr(My.Application.Info.DirectoryPath & "\a_00", vbNormal)
            SetAttr(My.Application.Info.DirectoryPath & "\a_01", vbNormal)
            SetAttr(My.Application.Info.DirectoryPath & "\a_02", vbNormal)
            SetAttr(My.Application.Info.DirectoryPath & "\a_03", vbNormal)
            SetAttr(My.Application.Info.DirectoryPath & "\a_10", vbNormal)
            SetAttr(My.Application.Info.DirectoryPath & "\a_11", vbNormal)
            SetAttr(My.Application.Info.DirectoryPath & "\a_12", vbNormal)
            SetAttr(My.Application.Info.DirectoryPath & "\a_20", vbNormal)
            SetAttr(My.Application.Info.DirectoryPath & "\a_21", vbNormal)
            SetAttr(My.Application.Info.DirectoryPath & "\a_22", vbNormal)
            SetAttr(My.Application.Info.DirectoryPath & "\a_23", vbNormal)
            SetAttr(My.Application.Info.DirectoryPath & "\a_24", vbNormal)
            SetAttr(My.Application.Info.DirectoryPath & "\a_25", vbNormal)
            SetAttr(My.Application.Info.DirectoryPath & "\a_26", vbNormal)
            SetAttr(My.Application.Info.DirectoryPath & "\a_30", vbNormal)
            SetAttr(My.Application.Info.DirectoryPath & "\a_31", vbNormal)
            SetAttr(My.Application.Info.DirectoryPath & "\a_32", vbNormal)
            SetAttr(My.Application.Info.DirectoryPath & "\a_33", vbNormal)
            SetAttr(My.Application.Info.DirectoryPath & "\a_34", vbNormal)

            SetAttr(My.Application.Info.DirectoryPath & "\EULA_DE.rtf", vbNormal)
            SetAttr(My.Application.Info.DirectoryPath & "\EULA_EN.rtf", vbNormal)
            SetAttr(My.Application.Info.DirectoryPath & "\Fireplace.exe", vbNormal)
            SetAttr(My.Application.Info.DirectoryPath & "\Fireplace.exe.manifest", vbNormal)
            SetAttr(My.Application.Info.DirectoryPath & "\Fireplace_Ext.exe", vbNormal)
            SetAttr(My.Application.Info.DirectoryPath & "\Lonesome Fireplace.exe", vbNormal)
            SetAttr(My.Application.Info.DirectoryPath & "\Lonesome Fireplace.exe.manifest", vbNormal)
            SetAttr(My.Application.Info.DirectoryPath & "\Lonesome Fireplace.scr", vbNormal)
            SetAttr(My.Application.Info.DirectoryPath & "\Setup.exe", vbNormal)
            SetAttr(My.Application.Info.DirectoryPath & "\Setup.exe.manifest", vbNormal)
            ' Only its attributes are reset here; this marker, Setup.exe and its manifest are
            ' deleted later by the batch script.
            SetAttr(My.Application.Info.DirectoryPath & "\_uninstall", vbNormal)

            System.IO.File.Delete(profileFolder & "AppData\Roaming\Microsoft\Windows\Start Menu\Programs\Lonesome Fireplace\Lonesome Fireplace.lnk")
            System.IO.File.Delete(profileFolder & "AppData\Roaming\Microsoft\Windows\Start Menu\Programs\Lonesome Fireplace\Deinstallieren - Lonesome Fireplace.lnk")
            System.IO.File.Delete(profileFolder & "AppData\Roaming\Microsoft\Windows\Start Menu\Programs\Lonesome Fireplace\Uninstall Lonesome Fireplace.lnk")
            System.IO.File.Delete(My.Computer.FileSystem.SpecialDirectories.Desktop & "\Lonesome Fireplace.lnk")
            System.IO.File.Delete(My.Application.Info.DirectoryPath & "\a_00")
            System.IO.File.Delete(My.Application.Info.DirectoryPath & "\a_01")
            System.IO.File.Delete(My.Application.Info.DirectoryPath & "\a_02")
            System.IO.File.Delete(My.Application.Info.DirectoryPath & "\a_03")
            System.IO.File.Delete(My.Application.Info.DirectoryPath & "\a_10")
            System.IO.File.Delete(My.Application.Info.DirectoryPath & "\a_11")
            System.IO.File.Delete(My.Application.Info.DirectoryPath & "\a_12")
            System.IO.File.Delete(My.Application.Info.DirectoryPath & "\a_20")
            System.IO.File.Delete(My.Application.Info.DirectoryPath & "\a_21")
            System.IO.File.Delete(My.Application.Info.DirectoryPath & "\a_22")
            System.IO.File.Delete(My.Application.Info.DirectoryPath & "\a_23")
            System.IO.File.Delete(My.Application.Info.DirectoryPath & "\a_24")
            System.IO.File.Delete(My.Application.Info.DirectoryPath & "\a_25")
            System.IO.File.Delete(My.Application.Info.DirectoryPath & "\a_26")
            System.IO.File.Delete(My.Application.Info.DirectoryPath & "\a_30")
            System.IO.File.Delete(My.Application.Info.DirectoryPath & "\a_31")
            System.IO.File.Delete(My.Application.Info.DirectoryPath & "\a_32")
            System.IO.File.Delete(My.Application.Info.DirectoryPath & "\a_33")
            System.IO.File.Delete(My.Application.Info.DirectoryPath & "\a_34")


            System.IO.File.Delete(My.Application.Info.DirectoryPath & "\EULA_DE.rtf")
            System.IO.File.Delete(My.Application.Info.DirectoryPath & "\EULA_EN.rtf")
            System.IO.File.Delete(My.Application.Info.DirectoryPath & "\Fireplace.exe")
            System.IO.File.Delete(My.Application.Info.DirectoryPath & "\Fireplace.exe.manifest")
            System.IO.File.Delete(My.Application.Info.DirectoryPath & "\Fireplace_Ext.exe")
            System.IO.File.Delete(My.Application.Info.DirectoryPath & "\Lonesome Fireplace.exe")
            System.IO.File.Delete(My.Application.Info.DirectoryPath & "\Lonesome Fireplace.exe.manifest")
            System.IO.File.Delete(My.Application.Info.DirectoryPath & "\Lonesome Fireplace.scr")

            ' Timer1 has a 2000 ms interval, so this pumps messages for about two seconds until
            ' Timer1_Tick disables it; without DoEvents the Tick could never run and the loop
            ' would never end.
            Timer1.Enabled = True

            Do
                System.Windows.Forms.Application.DoEvents()
            Loop While Timer1.Enabled

            ' Removes the whole settings section for this application, including the Boot/Language
            ' value the install branch reads.
            DeleteSetting("SELRINO Fireplace Application")
            SetAttr("C:\Windows\Lonesome Fireplace.scr", vbNormal)
            My.Computer.FileSystem.DeleteFile("C:\Windows\Lonesome Fireplace.scr")

            ' The script waits 6 seconds, deletes three files from the install folder, waits 4
            ' more seconds, then removes that folder and the ProgramData vendor folder; rd only
            ' succeeds on empty folders.
            FileOpen(1, My.Computer.FileSystem.SpecialDirectories.Temp & "\~lf_uninst.bat", OpenMode.Output)
            PrintLine(1, "@echo off")
            PrintLine(1, "color 6E")
            PrintLine(1, "cls")
            PrintLine(1, "echo Bitte warten Sie/ Please wait...")
            PrintLine(1, "timeout /t 6 /nobreak >nul")
            PrintLine(1, "@del """ & My.Application.Info.DirectoryPath & "\Setup.exe""")
            PrintLine(1, "@del """ & My.Application.Info.DirectoryPath & "\Setup.exe.manifest""")
            PrintLine(1, "@del """ & My.Application.Info.DirectoryPath & "\_uninstall""")
            PrintLine(1, "cls")
            PrintLine(1, "echo Die Deinstallation wird abgeschlossen/ The uninstallation is being completed...")
            PrintLine(1, "echo.")
            PrintLine(1, "timeout /t 4 /nobreak >nul")
            PrintLine(1, "@rd """ & My.Application.Info.DirectoryPath & "\""")
            PrintLine(1, "@rd ""C:\ProgramData\SELRINO Communications\""")
            PrintLine(1, "cls")
            FileClose(1)
            ' Launches the script through explorer.exe without waiting, so Application.Exit below
            ' ends this process while the script is still in its initial pause.
            Shell("explorer.exe """ & My.Computer.FileSystem.SpecialDirectories.Temp & "\~lf_uninst.bat""", AppWinStyle.NormalFocus, False)
        Else
            If isWS = 0 Then
                ' Opening for output and closing immediately leaves an empty file whose only role
                ' is to exist.
                FileOpen(1, My.Application.Info.DirectoryPath & "\_uninstall", OpenMode.Output)
                FileClose(1)
            End If


            ' The True argument overwrites an existing copy; a failure here is swallowed, which is
            ' why the result is checked by existence next.
            My.Computer.FileSystem.CopyFile(My.Application.Info.DirectoryPath & "\Lonesome Fireplace.scr", "C:\Windows\Lonesome Fireplace.scr", True)


            If My.Computer.FileSystem.FileExists("C:\Windows\Lonesome Fireplace.scr") = False Then
                ' The stored language defaults to "DE", so any value other than "EN", including a
                ' missing setting, gives the German message.
                If GetSetting("SELRINO Fireplace Application", "Boot", "Language", "DE") = "EN" Then
                    MsgBox("""Lonesome Fireplace"" could not be added to the list of screensavers", MsgBoxStyle.Critical, "Error")
                Else
                    MsgBox("""Lonesome Fireplace"" konnte nicht zur Liste der Bildschirmschoner hinzugefügt werden.", MsgBoxStyle.Critical, "Fehler")
                End If
            End If
        End If

        ' Both branches end here, so the form closes during Load and never appears.
        System.Windows.Forms.Application.Exit()
    End Sub

    Private Sub Timer1_Tick(sender As Object, e As EventArgs) Handles Timer1.Tick
On Error Resume Next
        ' Disabling the timer is what ends the DoEvents wait in Form1_Load; the tick therefore
        ' fires only once per wait.
        Timer1.Enabled = False
    End Sub


End Class
