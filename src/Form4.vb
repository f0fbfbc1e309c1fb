' Runs a diff refresh every five minutes. For each file listed in ListView8 under path2 it records
' IntegrityCheck's value, starts a WinSCP sync into path2 and waits for it to finish. It then
' copies each file whose value changed into a date and time folder under path, or under path3 when
' cell A1 of Logs.csv reads "Started". emailhandler holds the current stage so the error handler
' can name it in an alert email; it then sets emailhandler to 4 and exits, and FormClosing starts
' a fresh executable. Timer2 ends the program whenever no Notepad process is running.
Imports System.IO
Imports Microsoft.Office.Interop
Public Class Form4
    Private min = 0
    Private sec = 0
    ''' <summary>
    ''' Output root for changed files when Logs.csv A1 is not "Started". Paths are built by
    ''' appending folder names to it directly, so it must end in a backslash.
    ''' </summary>
    Dim path As String = "C:\Users\feedadmin\Desktop\MYSQL_Data_Feed\diffs\"
    Private xlsApp As Excel.Application
    Private xlsWorkBook As Excel.Workbook
    Private xlsWorkSheet As Excel.Worksheet
    Private xlsCell As Excel.Range
    ''' <summary>
    ''' Local folder that WinSCP synchronizes into and that changed files are copied from; it is
    ''' also passed on the WinSCP command line.
    ''' </summary>
    Dim path2 As Object = "C:\Users\feedadmin\Desktop\MYSQL_Data_Feed\full_dump_diffs\"
    ''' <summary>
    ''' Output root used instead of path when Logs.csv A1 reads "Started".
    ''' </summary>
    Dim path3 As String = "C:\Users\feedadmin\Desktop\MYSQL_Data_Feed\diffs_exemption_backtrack\"
    ''' <summary>
    ''' Stage code read by SendErrorEmail2: 1 is the WinSCP start or wait, 2 is stamp recording and
    ''' 3 is the Logs.csv read. A value of 4 marks an error exit, so FormClosing restarts the
    ''' program.
    ''' </summary>
    Private emailhandler As String
    Dim errorcodedefinition As String
    Private sFilesource As String
    Private sName As String
    Private rs As New Resizer
    ''' <summary>
    ''' Seconds waited on WinSCP in a cycle. Each Timer1 tick that reaches CountTick also adds one,
    ''' including ticks that run inside wait2.
    ''' </summary>
    Private totaltime As Long = 0
    Private Sub Form4_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' The log reset runs before the kill loop, so its own Excel instance has already quit. The
        ' loop then ends every process named EXCEL on the machine, not only ones this program
        ' started.
        rs.FindAllControls(Me)
        Timer1.Enabled = True
        Timer2.Enabled = True
        DiffsBacktrackLog()
        Dim MyProcess As Process
        For Each MyProcess In MyProcess.GetProcessesByName("EXCEL")
            MyProcess.Kill()
            MyProcess.Close()
        Next

        RestartEmailSend()
    End Sub

    Private Sub Timer1_Tick(sender As Object, e As EventArgs) Handles Timer1.Tick
        On Error GoTo SendErrorAndRestart
        ' And binds tighter than Or, so this matches second 5 of any minute divisible by five:
        ' 14:35:05 matches, while 14:35:06 and 14:36:05 do not.
        If Minute(Now()) = 5 And Second(Now()) = 5 Or Minute(Now()) = 10 And Second(Now()) = 5 Or Minute(Now()) = 15 And Second(Now()) = 5 Or Minute(Now()) = 20 And Second(Now()) = 5 Or Minute(Now()) = 25 And Second(Now()) = 5 Or Minute(Now()) = 30 And Second(Now()) = 5 Or Minute(Now()) = 35 And Second(Now()) = 5 Or Minute(Now()) = 40 And Second(Now()) = 5 Or Minute(Now()) = 45 And Second(Now()) = 5 Or Minute(Now()) = 50 And Second(Now()) = 5 Or Minute(Now()) = 55 And Second(Now()) = 5 Or Minute(Now()) = 0 And Second(Now()) = 5 Then
            emailhandler = 1
            totaltime = 0
            ListView6.Items.Clear()
            ' Values are taken before the sync, so comparing them afterwards shows which files
            ' WinSCP changed.
            CheckTimeStamp2()
            wait2(5)
            Runwinscpdiffs()
            wait2(5)
            ' Leaves when no winscp process remains. While one is still running, it waits in 5 s
            ' steps and leaves once totaltime, counted from this cycle's start, passes 60.
            Do While (True)
                Dim MyProcess() As Process = Process.GetProcessesByName("winscp")
                If MyProcess.Count > 0 Then
                    If totaltime > 60 And totaltime < 360 Then
                        Exit Do
                    Else
                        ' Ignoring ticks, 13 passes raise totaltime from 0 to 65, and the
                        ' fourteenth check leaves the loop. Because wait2 runs DoEvents, Timer1
                        ' ticks inside it also add to totaltime and reach 60 sooner.
                        wait2(5)
                        totaltime += 5
                    End If
                Else
                    Exit Do
                End If
            Loop
            emailhandler = 3
            xlsApp = CreateObject("Excel.Application")
            xlsApp.DisplayAlerts = False
            ' Cell A1 picks the output root: "Started" sends copies to path3, and any other value
            ' sends them to path.
            xlsWorkBook = xlsApp.Workbooks.Open("C:\Users\feedadmin\Desktop\Stuffs\Logs.csv", ReadOnly:=True)
            xlsWorkSheet = xlsWorkBook.Sheets("Logs")
            Dim xlsCell As Excel.Range = xlsWorkSheet.Cells(1, 1)
            Dim flag = xlsCell.Value

            xlsApp.Workbooks.Close()
            xlsApp.Quit()
            If flag = "Started" Then
                ' From here on, errors no longer jump to SendErrorAndRestart, so copy and workbook
                ' failures send no email and cause no restart.
                On Error Resume Next
                Dim ctr As Integer = 0
                Do
                    ' ListView6 holds the value taken before the sync at the same index. An
                    ' unequal value means the file changed and is copied; an equal one is skipped.
                    Dim lastUpdate As String = IntegrityCheck("C:\Users\feedadmin\Desktop\MYSQL_Data_Feed\full_dump_diffs\" & ListView8.Items.Item(ctr).Text & ".csv")
                    If ListView6.Items.Item(ctr).Text = lastUpdate Then
                        ctr += 1
                    Else
                        If Directory.Exists(path3 & Format(Now, "MMddyy")) = False Then
                            On Error Resume Next
                            Dim filestructure As String = path3 & Format(Now, "MMddyy")
                            System.IO.Directory.CreateDirectory(filestructure)
                            ' The folder is the date as MMddyy, with a subfolder named from
                            ' AddZero(Minus12(hour)) followed by the minutes and AM/PM.
                            filestructure = path3 & Format(Now, "MMddyy") & "\" & AddZero(Minus12(TimeOfDay.Hour)) & Format(Now, "mm tt")
                            System.IO.Directory.CreateDirectory(filestructure)
                            My.Computer.FileSystem.CopyFile(path2 & ListView8.Items.Item(ctr).Text & ".csv", path3 & Format(Now, "MMddyy") & "\" & AddZero(Minus12(TimeOfDay.Hour)) & Format(Now, "mm tt") & "\" & ListView8.Items.Item(ctr).Text & ".csv", True)
                        Else
                            On Error Resume Next
                            ' CreateDirectory also makes missing parents and does nothing if the
                            ' folder exists, so this branch ends in the same folder as the other.
                            Dim filestructure As String = path3 & Format(Now, "MMddyy") & "\" & AddZero(Minus12(TimeOfDay.Hour)) & Format(Now, "mm tt")
                            System.IO.Directory.CreateDirectory(filestructure)
                            My.Computer.FileSystem.CopyFile(path2 & ListView8.Items.Item(ctr).Text & ".csv", path3 & Format(Now, "MMddyy") & "\" & AddZero(Minus12(TimeOfDay.Hour)) & Format(Now, "mm tt") & "\" & ListView8.Items.Item(ctr).Text & ".csv", True)
                        End If
                        ctr += 1
                    End If
                    ' Runs once the last file is handled, when the index reaches the item count
                    ' (15). The header workbook is copied into the timed folder, opened there in a new
                    ' Excel, closed, and then the copy is deleted and that Excel quit.
                    If ctr = ListView8.Items.Count Then
                        My.Computer.FileSystem.CopyFile("C:\Users\feedadmin\Desktop\Stuffs\Column_Header_diff.xlsm", path3 & Format(Now, "MMddyy") & "\" & AddZero(Minus12(TimeOfDay.Hour)) & Format(Now, "mm tt") & "\Column_Header_diff.xlsm", True)
                        xlsApp = CreateObject("Excel.Application")
                        xlsWorkBook = xlsApp.Workbooks.Open(path3 & Format(Now, "MMddyy") & "\" & AddZero(Minus12(TimeOfDay.Hour)) & Format(Now, "mm tt") & "\Column_Header_diff.xlsm")
                        ' Close(False) discards any change Excel made to the copy before it is
                        ' deleted.
                        xlsWorkBook.Close(False)
                        My.Computer.FileSystem.DeleteFile(path3 & Format(Now, "MMddyy") & "\" & AddZero(Minus12(TimeOfDay.Hour)) & Format(Now, "mm tt") & "\Column_Header_diff.xlsm")
                        xlsApp.DisplayAlerts = True
                        xlsApp.Quit()
                    End If
                Loop Until ListView8.Items.Item(ctr).Text = ""
            Else
                ' Same steps as the branch above, with path in place of path3.
                On Error Resume Next
                Dim ctr As Integer = 0
                Do
                    Dim lastUpdate As String = IntegrityCheck("C:\Users\feedadmin\Desktop\MYSQL_Data_Feed\full_dump_diffs\" & ListView8.Items.Item(ctr).Text & ".csv")
                    If ListView6.Items.Item(ctr).Text = lastUpdate Then
                        ctr += 1
                    Else
                        If Directory.Exists(path & Format(Now, "MMddyy")) = False Then
                            On Error Resume Next
                            Dim filestructure As String = path & Format(Now, "MMddyy")
                            System.IO.Directory.CreateDirectory(filestructure)
                            filestructure = path & Format(Now, "MMddyy") & "\" & AddZero(Minus12(TimeOfDay.Hour)) & Format(Now, "mm tt")
                            System.IO.Directory.CreateDirectory(filestructure)
                            My.Computer.FileSystem.CopyFile(path2 & ListView8.Items.Item(ctr).Text & ".csv", path & Format(Now, "MMddyy") & "\" & AddZero(Minus12(TimeOfDay.Hour)) & Format(Now, "mm tt") & "\" & ListView8.Items.Item(ctr).Text & ".csv", True)
                        Else
                            On Error Resume Next
                            Dim filestructure As String = path & Format(Now, "MMddyy") & "\" & AddZero(Minus12(TimeOfDay.Hour)) & Format(Now, "mm tt")
                            System.IO.Directory.CreateDirectory(filestructure)

                            My.Computer.FileSystem.CopyFile(path2 & ListView8.Items.Item(ctr).Text & ".csv", path & Format(Now, "MMddyy") & "\" & AddZero(Minus12(TimeOfDay.Hour)) & Format(Now, "mm tt") & "\" & ListView8.Items.Item(ctr).Text & ".csv", True)
                        End If
                        ctr += 1
                    End If
                    If ctr = ListView8.Items.Count Then
                        My.Computer.FileSystem.CopyFile("C:\Users\feedadmin\Desktop\Stuffs\Column_Header_diff.xlsm", path & Format(Now, "MMddyy") & "\" & AddZero(Minus12(TimeOfDay.Hour)) & Format(Now, "mm tt") & "\Column_Header_diff.xlsm", True)
                        xlsApp = CreateObject("Excel.Application")
                        xlsWorkBook = xlsApp.Workbooks.Open(path & Format(Now, "MMddyy") & "\" & AddZero(Minus12(TimeOfDay.Hour)) & Format(Now, "mm tt") & "\Column_Header_diff.xlsm")
                        xlsWorkBook.Close(False)
                        My.Computer.FileSystem.DeleteFile(path & Format(Now, "MMddyy") & "\" & AddZero(Minus12(TimeOfDay.Hour)) & Format(Now, "mm tt") & "\Column_Header_diff.xlsm")
                        xlsApp.DisplayAlerts = True
                        xlsApp.Quit()
                    End If
                Loop Until ListView8.Items.Item(ctr).Text = ""


            End If
        End If
        ' Shown on every tick, whether or not a cycle ran.
        Label1.Text = Format(Now, "h:mm:ss tt")
        GoTo CountTick
SendErrorAndRestart:
        ' Errors raised before On Error Resume Next land here, and the stage in emailhandler names
        ' them in the email.
        SendErrorEmail2()
        ' Set to 4 so that FormClosing, raised by Application.Exit, launches the replacement
        ' executable.
        emailhandler = 4
        Application.Exit()
CountTick:
        ' Counts Timer1 ticks that reach this line. Each cycle sets it back to 0.
        totaltime += 1
    End Sub

    Private Sub Timer2_Tick(sender As Object, e As EventArgs) Handles Timer2.Tick
        ' The program keeps running only while some Notepad process exists. This tick can also run
        ' inside wait2, so the program can end part-way through a cycle.
        Dim MyProcess() As Process = Process.GetProcessesByName("Notepad")
        If MyProcess.Count > 0 Then

        Else
            Application.Exit()
        End If
    End Sub

    Sub SendErrorEmail2()
        ' Any other value leaves errorcodedefinition as the previous error set it, which is empty
        ' on the first error.
        Select Case emailhandler
            Case 1
                errorcodedefinition = "Run diffs"
            Case 2
                errorcodedefinition = "Check Time Stamp"
            Case 3
                errorcodedefinition = "Integrity Check"
        End Select

        Call setEmailSend("Error Notification(Full Dump Diffs Refresh)!", "An error has occurred at " & Now() & " upon Diff Refresh - " & errorcodedefinition & "! Restarting application.", "diff.alerts@mail.example;feed.ops@mail.example", "", sFilesource, sName)
    End Sub
    Sub RestartEmailSend()
        Call setEmailSend("Scheduled Full Refresh", "Initializing Full Refresh at " & Now() & ".", "diff.alerts@mail.example;feed.ops@mail.example", "", sFilesource, sName)
    End Sub

    Private Sub Form4_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        ' Only the error path sets 4 just before exiting, so an exit from Timer2 does not restart
        ' the program.
        If emailhandler = 4 Then
            Process.Start("C:\Users\feedadmin\Desktop\Stuffs\old\Full_dump_diffs.exe", "")
        End If
    End Sub
    Private Sub Form4_Resize(sender As Object, e As EventArgs) Handles Me.Resize


        rs.ResizeAllControls(Me)
    End Sub
    Sub DiffsBacktrackLog()
        xlsApp = CreateObject("Excel.Application")
        xlsApp.DisplayAlerts = False
        ' Opened writable here, unlike the read-only open in Timer1_Tick, because A1 may be
        ' rewritten.
        xlsWorkBook = xlsApp.Workbooks.Open("C:\Users\feedadmin\Desktop\Stuffs\Logs.csv")
        xlsWorkSheet = xlsWorkBook.Sheets("Logs")
        Dim xlsCell As Excel.Range = xlsWorkSheet.Cells(1, 1)
        Dim flag = xlsCell.Value

        ' Resetting "Started" to "No" at start means later cycles write to path until A1 reads
        ' "Started" again.
        If flag = "Started" Then
            xlsWorkSheet.Cells(1, 1) = "No"
        End If
        xlsWorkBook.Save()
        xlsApp.Workbooks.Close()
        xlsApp.Quit()

    End Sub
    Sub wait2(ByVal seconds As Integer)
        ' Runs seconds*100+1 sleeps of 10 ms, so wait2(5) is 501 sleeps, about 5 s plus DoEvents
        ' time. DoEvents keeps the form responsive and lets timer ticks run inside the wait.
        For i As Integer = 0 To seconds * 100
            Threading.Thread.Sleep(10)
            Application.DoEvents()
        Next
    End Sub
    ''' <summary>
    ''' Notes each diff file's last write time in ListView6, paired by index with ListView8.
    ''' </summary>
    Sub CheckTimeStamp2()
        emailhandler = 2
        ' Values are added in ListView8 order, so each ListView6 index lines up with the same
        ' ListView8 index.
        For Each item As ListViewItem In ListView8.Items
            ListView6.Items.Add(IntegrityCheck(path2 & item.Text & ".csv"))
        Next
    End Sub
    ''' <summary>
    ''' Starts WinSCP on the stored site "diffs" to refresh path2, without waiting for it.
    ''' </summary>
    Sub Runwinscpdiffs()
        emailhandler = 1
        ' Returns at once; Timer1_Tick polls for a winscp process to learn when the sync ends.
        Process.Start("winscp", "/command ""open diffs"" ""synchronize local " & path2 & " /full_dump_diffs"" ""exit""")
    End Sub
End Class
