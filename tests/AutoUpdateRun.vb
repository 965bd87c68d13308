''' <summary>
''' A temp folder holding the built AutoUpdate.exe (exe), the Drive stand-in's folder (drive), an
''' application folder (App) and a database folder (db). Run starts AutoUpdate.exe as the README
''' does and answers its message boxes.
''' </summary>
Public Class AutoUpdateRun
    Implements IDisposable

    ''' <summary>
    ''' A fresh name for each instance, so runs never share files; Dispose deletes the whole tree.
    ''' </summary>
    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "autoupdate-" & Guid.NewGuid().ToString("N"))
    Public ReadOnly Drive As String = Path.Combine(Folder, "drive")
    Public ReadOnly Exe As String = Path.Combine(Folder, "exe")
    Public ReadOnly App As String = Path.Combine(Folder, "App")
    Public ReadOnly Db As String = Path.Combine(Folder, "db")
    Public Output As String()
    Public Messages As Integer
    Public StoppedServices As String = ""
    Private ReadOnly Started As New List(Of Process)

    Public Sub New()
        ' Four levels up from the test's output folder is taken as the root that holds src and
        ' stubs.
        Dim Root As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", ".."))
        For Each Made As String In {Drive, Exe, App, Db, Path.Combine(Drive, "FOLDER")}
            Directory.CreateDirectory(Made)
        Next
        For Each Built As String In Directory.GetFiles(Path.Combine(Root, "src", "bin", "Debug", "net48"))
            File.Copy(Built, Path.Combine(Exe, Path.GetFileName(Built)))
        Next
        File.Copy(Path.Combine(Root, "stubs", "TakeOwnershipOfRhinoDB.bat"), Path.Combine(Exe, "TakeOwnershipOfRhinoDB.bat"))
        ' Binding port 0 lets the system pick a free port, which is released at once so that
        ' DriveStub can bind it.
        Dim Listener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        Listener.Start()
        Dim Port As Integer = CType(Listener.LocalEndpoint, Net.IPEndPoint).Port
        Listener.Stop()
        Start("mono", Path.Combine(Root, "stubs", "DriveStub", "bin", "Debug", "net48", "DriveStub.exe") & " " & Port & " " & Drive)
        ' The key appears only through a rename of its .part file, so a non-empty file is
        ' complete; if it never appears, the copy below throws.
        Dim Key As String = WaitFor(Path.Combine(Drive, "credentials.json"))
        File.Copy(Key, Path.Combine(Exe, "credentials.json"))
        Dim Config As String = Path.Combine(Exe, "AutoUpdate.exe.config")
        File.WriteAllText(Config, File.ReadAllText(Config).Replace("value=""""", "value=""http://127.0.0.1:" & Port & "/drive/v3/"""))
        ' "old" here against "new" in the release shows whether the release was extracted.
        File.WriteAllText(Path.Combine(App, "version.txt"), "old")
        File.WriteAllText(Path.Combine(Db, "Rhino.mdf"), "data")
        File.WriteAllText(Path.Combine(Db, "Rhino_log.ldf"), "log")
    End Sub

    ''' <summary>Puts a release zip under the Drive id "release": version.txt "new", sub\notes.txt and
    ''' an App.exe script that writes the version it finds into started.txt.</summary>
    Public Sub AddRelease()
        ' The entry file has no extension because its name is the Drive id "release".
        Using Release = ZipFile.Open(Path.Combine(Drive, "release"), ZipArchiveMode.Create)
            ' sub/notes.txt makes extraction create a sub-folder; App.exe, when run, copies
            ' whichever version.txt it finds into started.txt.
            For Each Entry In New Dictionary(Of String, String) From {{"version.txt", "new"}, {"sub/notes.txt", "notes"},
                    {"App.exe", "#!/bin/sh" & vbLf & "cd ""$(dirname ""$0"")"" && cat version.txt > started.txt" & vbLf}}
                Using Writer As New StreamWriter(Release.CreateEntry(Entry.Key).Open())
                    Writer.Write(Entry.Value)
                End Using
            Next
        End Using
    End Sub

    ''' <summary>Starts App\App.exe as a native program (a copy of sleep), so that it is found by name.</summary>
    Public Function StartOldApp() As Process
        File.Copy("/bin/sleep", Path.Combine(App, "App.exe"))
        Return Start(Path.Combine(App, "App.exe"), "600")
    End Function

    Public Sub Run(ParamArray Lines As String())
        ' Each argument becomes one line of UpdateInfo.txt, and the number of lines picks the job.
        File.WriteAllLines(Path.Combine(Exe, "UpdateInfo.txt"), Lines)
        ' exec makes the shell become mono, so Kill below ends AutoUpdate itself; its standard
        ' output goes to Folder/output.txt.
        Dim Info As New ProcessStartInfo("sh", "-c 'exec mono exe/AutoUpdate.exe > output.txt'")
        Info.UseShellExecute = False
        Info.WorkingDirectory = Folder
        ' MONO_IOMAP=all lets Mono resolve Windows-style paths with backslashes and differing
        ' case.
        Info.EnvironmentVariables("MONO_IOMAP") = "all"
        ' Read by the ServiceController stub to decide which services start out stopped.
        Info.EnvironmentVariables("STOPPED_SERVICES") = StoppedServices
        Dim Update As Process = Process.Start(Info)
        Dim Answered As New HashSet(Of String)
        Dim Clock As Stopwatch = Stopwatch.StartNew()
        ' Polls every 300 ms, kills the run after 120 seconds, and presses Return in each visible
        ' window titled exactly AutoUpdate.
        Do Until Update.WaitForExit(300)
            If Clock.Elapsed.TotalSeconds > 120 Then Update.Kill()
            For Each Window As String In Xdotool("search --onlyvisible --name ^AutoUpdate$").Split({vbLf}, StringSplitOptions.RemoveEmptyEntries)
                Answered.Add(Window)
                Xdotool("key --window " & Window & " Return")
            Next
        Loop
        ' Counts distinct window ids, so a box seen over several polls counts once.
        Messages = Answered.Count
        Output = File.ReadAllLines(Path.Combine(Folder, "output.txt"))
    End Sub

    ''' <summary>Waits up to 20 seconds for a file that another process writes.</summary>
    Public Function WaitFor(ByVal File As String) As String
        ' 200 tries of 100 ms make the 20 seconds; the path is returned even when the file never
        ' appears, so the caller's read fails then.
        For Tries As Integer = 1 To 200
            ' The length check skips a file that has been created but not yet written.
            If IO.File.Exists(File) AndAlso New FileInfo(File).Length > 0 Then Exit For
            Threading.Thread.Sleep(100)
        Next
        Return File
    End Function

    Public Shared Function Entries(ByVal Zip As String) As String()
        Using Archive = ZipFile.OpenRead(Zip)
            ' Backslashes become slashes and names are sorted, so comparisons ignore the zip's
            ' separator and entry order.
            Return Archive.Entries.Select(Function(Entry) Entry.FullName.Replace("\", "/")).OrderBy(Function(Name) Name).ToArray()
        End Using
    End Function

    Private Function Xdotool(ByVal Args As String) As String
        Dim Info As New ProcessStartInfo("xdotool", Args)
        Info.UseShellExecute = False
        Info.RedirectStandardOutput = True
        Info.RedirectStandardError = True
        Using Tool As Process = Process.Start(Info)
            ' Output is read before WaitForExit so a full pipe cannot stall the tool.
            Dim Text As String = Tool.StandardOutput.ReadToEnd()
            Tool.WaitForExit()
            Return Text
        End Using
    End Function

    Private Function Start(ByVal FileName As String, ByVal Args As String) As Process
        Dim Info As New ProcessStartInfo(FileName, Args)
        Info.UseShellExecute = False
        Started.Add(Process.Start(Info))
        Return Started.Last()
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each Running As Process In Started
            ' Processes still running are ended before the folder is removed.
            If Not Running.HasExited Then Running.Kill()
        Next
        Directory.Delete(Folder, True)
    End Sub
End Class
