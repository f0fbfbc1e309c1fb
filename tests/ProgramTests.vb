''' <summary>
''' Runs the program as its users do, through stubs/start in a fresh folder, and reads what it
''' leaves there. Faked, its clock starts at 14:34:50 on 12/15/26, so a cycle runs at 14:35:05.
''' </summary>
Public Class ProgramTests
    Implements IDisposable

    ''' <summary>
    ''' Both paths are Windows paths the program writes under; with backslashes as ordinary
    ''' characters here, each joined to the test folder names one literal file or folder, which Read
    ''' and Path.Combine reach as is.
    ''' </summary>
    Private Const Stuffs = "C:\Users\feedadmin\Desktop\Stuffs\"
    Private Const Feed = "C:\Users\feedadmin\Desktop\MYSQL_Data_Feed\"
    ''' <summary>
    ''' Climbs four levels from the test binary's folder to the repository, whose stubs/start
    ''' launches the program.
    ''' </summary>
    Private Shared ReadOnly Root As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../.."))
    ''' <summary>
    ''' A fresh folder per test instance, so no two tests share files, mail.log or out.log.
    ''' </summary>
    Private ReadOnly folder As String = Path.Combine(Path.GetTempPath(), "fdd-" & Guid.NewGuid().ToString("N"))
    Private start As Process

    Public Sub New()
        Directory.CreateDirectory(folder)
    End Sub

    ''' <summary>
    ''' Closing standard input lets bash run the whole script; the process is returned unawaited, so
    ''' Sh reads its output and Launch keeps it as the running program.
    ''' </summary>
    Private Function Bash(command As String) As Process
        Dim info As New ProcessStartInfo("bash") With {.UseShellExecute = False, .RedirectStandardInput = True, .RedirectStandardOutput = True, .WorkingDirectory = folder}
        Dim shell = Process.Start(info)
        shell.StandardInput.Write(command)
        shell.StandardInput.Close()
        Return shell
    End Function

    Private Function Sh(command As String) As String
        Using shell = Bash(command)
            Return shell.StandardOutput.ReadToEnd()
        End Using
    End Function

    Private Sub Launch(Optional faked As Boolean = False, Optional speed As String = "")
        ' Faked, the clock starts just before a cycle and a speed such as " x10" makes it run ten
        ' times faster; file times and the monotonic clock stay real, and exec makes the started
        ' process the launcher itself, which Dispose waits for.
        Dim clock = If(faked, "NO_FAKE_STAT=1 FAKETIME_DONT_FAKE_MONOTONIC=1 exec faketime -f '@2026-12-15 14:34:50" & speed & "' ", "exec ")
        ' The Excel stub prints each opened path, so out.log shows which workbook a cycle reached.
        start = Bash(clock & "'" & Root & "/stubs/start' . > out.log 2>&1")
    End Sub

    ''' <summary>
    ''' A missing file reads as empty text, so a WaitFor condition stays false until the file
    ''' appears.
    ''' </summary>
    Private Function Read(name As String) As String
        Dim file = Path.Combine(folder, name)
        Return If(IO.File.Exists(file), IO.File.ReadAllText(file), "")
    End Function

    Private Function Running() As String
        Return Sh("pgrep -f Full_dump_diffs.exe")
    End Function

    ''' <summary>
    ''' Polls every 250 ms and fails the test once the limit passes.
    ''' </summary>
    Private Shared Sub WaitFor(condition As Func(Of Boolean), Optional seconds As Integer = 90)
        Dim limit = DateTime.UtcNow.AddSeconds(seconds)
        Do Until condition()
            Assert.True(DateTime.UtcNow < limit, "timed out")
            Threading.Thread.Sleep(250)
        Loop
    End Sub

    ''' <summary>
    ''' Ending Notepad ends the program, and killing winscp frees a hung step; the folder is deleted
    ''' only once no Full_dump_diffs.exe process could still write to it.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Sh("pkill -x Notepad; pkill -x winscp")
        start?.WaitForExit(30000)
        WaitFor(Function() Running() = "", 30)
        Directory.Delete(folder, True)
    End Sub

    <Fact>
    Public Sub StartResetsTheFlagEndsExcelAndMails()
        ' A Started flag and a process named EXCEL (a copy of sleep) are the state start must
        ' reset: the flag should read No and EXCEL be gone once the start mail is sent.
        IO.File.WriteAllText(Path.Combine(folder, Stuffs & "Logs.csv"), "Started" & vbLf)
        Sh("cp /bin/sleep EXCEL")
        Process.Start(Path.Combine(folder, "EXCEL"), "600")
        Assert.NotEmpty(Process.GetProcessesByName("EXCEL"))
        Launch()
        WaitFor(Function() Read("mail.log").Contains("Subject: Scheduled Full Refresh"))
        Assert.Equal("No", Read(Stuffs & "Logs.csv").Trim())
        Assert.Empty(Process.GetProcessesByName("EXCEL"))
        Assert.Contains("To: diff.alerts@mail.example, feed.ops@mail.example", Read("mail.log"))
    End Sub

    <Theory>
    <InlineData("diffs\", "diffs_exemption_backtrack\", False)>
    <InlineData("diffs_exemption_backtrack\", "diffs\", True)>
    Public Sub CycleKeepsTheChangedDiffs(kept As String, other As String, backtrack As Boolean)
        Dim site = Path.Combine(folder, "sites/diffs/full_dump_diffs/")
        Directory.CreateDirectory(site)
        ' The carrier diff has no local copy, while the product diff's copy has the server's time,
        ' so synchronize copies only the carrier diff.
        IO.File.WriteAllText(site & "sgp1_carrierdata_diff.csv", "new")
        IO.File.WriteAllText(site & "pk_product_diff.csv", "same")
        Dim local = Path.Combine(folder, Feed & "full_dump_diffs\pk_product_diff.csv")
        IO.File.Copy(site & "pk_product_diff.csv", local)
        IO.File.SetLastWriteTimeUtc(local, IO.File.GetLastWriteTimeUtc(site & "pk_product_diff.csv"))
        Launch(faked:=True)
        ' Setting the flag to Started after the start mail sends the cycle to
        ' diffs_exemption_backtrack instead of diffs.
        If backtrack Then
            WaitFor(Function() Read("mail.log").Contains("Scheduled Full Refresh"))
            IO.File.WriteAllText(Path.Combine(folder, Stuffs & "Logs.csv"), "Started" & vbLf)
        End If
        ' The cycle's 14:35 on a two-digit 12-hour clock gives the folder 0235 PM.
        Dim timed = Feed & kept & "121526\0235 PM\"
        WaitFor(Function() Read("out.log").Contains("Excel opened " & timed & "Column_Header_diff.xlsm"))
        Assert.Equal("new", Read(timed & "sgp1_carrierdata_diff.csv"))
        Assert.False(IO.File.Exists(Path.Combine(folder, timed & "pk_product_diff.csv")))
        Assert.False(IO.File.Exists(Path.Combine(folder, timed & "Column_Header_diff.xlsm")))
        ' Nothing may begin with the other folder's name.
        Assert.Empty(Directory.GetFileSystemEntries(folder, Feed & other & "*"))
    End Sub

    <Fact>
    Public Sub CycleGoesOnAMinuteAfterWinscpHangs()
        ' Ten times faster, a minute of hang passes in about six real seconds, and the 150-second
        ' wait covers 25 faked minutes.
        Launch(faked:=True, speed:=" x10")
        WaitFor(Function() Read("mail.log").Contains("Scheduled Full Refresh"))
        Directory.CreateDirectory(Path.Combine(folder, "hang"))
        IO.File.Copy("/bin/sleep", Path.Combine(folder, "hang/winscp"))
        ' The replacement runs a copy of sleep named winscp for an hour, which Dispose's pkill
        ' ends; the pattern below accepts any cycle from 0245 PM to 0259 PM.
        IO.File.WriteAllText(Path.Combine(folder, "bin/winscp"), "#!/bin/sh" & vbLf & "exec '" & folder & "/hang/winscp' 3600" & vbLf)
        ' A cycle that starts more than six minutes after the program, at 14:45:05.
        WaitFor(Function() Regex.IsMatch(Read("out.log"), "Excel opened .*\\0(24[5-9]|25\d) PM\\Column_Header_diff\.xlsm"), 150)
    End Sub

    <Fact>
    Public Sub FailedStepMailsAndRelaunches()
        Launch(faked:=True)
        WaitFor(Function() Read("mail.log").Contains("Scheduled Full Refresh"))
        ' Without winscp the next synchronize fails, which must mail an error, relaunch with a
        ' second start mail and leave the program running.
        IO.File.Delete(Path.Combine(folder, "bin/winscp"))
        WaitFor(Function() Regex.Matches(Read("mail.log"), "Subject: Scheduled Full Refresh").Count = 2)
        Dim mail = Read("mail.log")
        Assert.Matches("Subject: Error Notification\(Full Dump Diffs Refresh\)!(.|\n)*upon Diff Refresh - Run diffs! Restarting application\.(.|\n)*Subject: Scheduled Full Refresh", mail)
        Assert.NotEqual("", Running())
    End Sub

    <Fact>
    Public Sub EndingNotepadEndsTheProgram()
        Launch()
        WaitFor(Function() Read("mail.log").Contains("Scheduled Full Refresh"))
        ' The program must exit within 10 seconds and stay gone, having sent only its start mail.
        Sh("pkill -x Notepad")
        WaitFor(Function() Running() = "", 10)
        Threading.Thread.Sleep(3000)
        Assert.Equal("", Running())
        Assert.Single(Regex.Matches(Read("mail.log"), "Subject:"))
    End Sub

    <Fact>
    Public Sub ControlsGrowWithTheWindow()
        Launch()
        WaitFor(Function() Sh("xdotool search --name 'Save Diff files'") <> "")
        Dim window = Sh("xdotool search --name 'Save Diff files'").Split(CChar(vbLf))(0)
        Dim size = Regex.Match(Sh("xdotool getwindowgeometry " & window), "(\d+)x(\d+)")
        Dim clock = """\d+:\d\d:\d\d [AP]M"": \(\)\s+(\d+)x(\d+)"
        Dim before = Regex.Match(Sh("xwininfo -tree -id " & window), clock)
        ' Doubling the window should scale the clock label through the program's resizing; 1.8
        ' rather than 2 allows for rounding.
        Sh("xdotool windowsize " & window & " " & size.Groups(1).Value * 2 & " " & size.Groups(2).Value * 2)
        WaitFor(Function() Regex.Match(Sh("xwininfo -tree -id " & window), clock).Groups(1).Value > before.Groups(1).Value * 1.8, 10)
        Assert.True(Regex.Match(Sh("xwininfo -tree -id " & window), clock).Groups(2).Value > before.Groups(2).Value * 1.8)
    End Sub
End Class
