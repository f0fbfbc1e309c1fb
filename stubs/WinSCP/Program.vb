' Stand-in for WinSCP's console and the server behind its stored sites, which can't be had here.
' A site is the folder $WINSCP_SITES/SITE. It carries out the /command list it is given, in order:
' open SITE, synchronize local LOCAL REMOTE, exit.
Module Program
    Function Main(args As String()) As Integer
        Dim site As String = Nothing
        For Each command As String In args.Skip(1)
            Dim words = command.Split(" "c)
            Select Case words(0)
                Case "open"
                    site = Path.Combine(Environment.GetEnvironmentVariable("WINSCP_SITES"), words(1))
                    If Not Directory.Exists(site) Then
                        Console.Error.WriteLine("Unknown site: " & words(1))
                        Return 1
                    End If
                Case "synchronize"
                    ' LOCAL followed by the file's name is the local copy's name, as the program's
                    ' paths are literal names here; the copy keeps the server's time.
                    For Each remote In Directory.GetFiles(site & words(3))
                        Dim local = words(2) & Path.GetFileName(remote)
                        If Not File.Exists(local) OrElse File.GetLastWriteTimeUtc(remote) > File.GetLastWriteTimeUtc(local) Then
                            File.Copy(remote, local, True)
                            File.SetLastWriteTimeUtc(local, File.GetLastWriteTimeUtc(remote))
                        End If
                    Next
                Case "exit"
                    Return 0
                Case Else
                    Console.Error.WriteLine("Unknown command: " & command)
                    Return 1
            End Select
        Next
        Return 0
    End Function
End Module
