''' <summary>
''' The jobs of UpdateInfo.txt, each run through the built AutoUpdate.exe under mono.
''' </summary>
Public Class JobTests
    <Fact>
    Public Sub FourLinesUpdateTheApplicationAndRestartIt()
        Using R As New AutoUpdateRun
            R.AddRelease()
            Dim OldApp As Process = R.StartOldApp()
            R.Run("release", Path.Combine(R.Folder, "release.zip"), R.App, "App.exe")

            ' started.txt holding "new" shows the release was extracted before the application was
            ' started again.
            Assert.Equal("new", File.ReadAllText(R.WaitFor(Path.Combine(R.App, "started.txt"))))
            Assert.True(OldApp.HasExited)
            Assert.Equal("notes", File.ReadAllText(Path.Combine(R.App, "sub", "notes.txt")))
            ' The backup lacks sub and started.txt, so it was made before extraction, from the old
            ' folder.
            Assert.Equal({"App.exe", "version.txt"}, AutoUpdateRun.Entries(R.App & " Backup.zip"))
            Using Backup = ZipFile.OpenRead(R.App & " Backup.zip")
                Assert.Equal("old", New StreamReader(Backup.GetEntry("version.txt").Open()).ReadToEnd())
            End Using
            Assert.Equal(0, R.Messages)
        End Using
    End Sub

    <Fact>
    Public Sub SixLinesUpdateThenBackUpIntoTheApplicationFolder()
        Using R As New AutoUpdateRun
            R.AddRelease()
            R.StartOldApp()
            ' Six lines: database folder and Drive folder id, then the four update lines.
            R.Run(R.Db, "FOLDER", "release", Path.Combine(R.Folder, "release.zip"), R.App, "App.exe")

            Assert.Equal("new", File.ReadAllText(R.WaitFor(Path.Combine(R.App, "started.txt"))))
            ' Single fails unless exactly one backup was written into App\Backups.
            Dim Backup As String = Directory.GetFiles(Path.Combine(R.App, "Backups")).Single()
            Assert.Equal({"Rhino.mdf", "Rhino_log.ldf"}, AutoUpdateRun.Entries(Backup))
            ' The uploaded copy in drive/FOLDER must match the local backup byte for byte.
            Assert.Equal(File.ReadAllBytes(Backup), File.ReadAllBytes(Path.Combine(R.Drive, "FOLDER", Path.GetFileName(Backup))))
            Assert.Equal(0, R.Messages)
        End Using
    End Sub

    <Fact>
    Public Sub TwoLinesBackUpWhileTheServicesAreStopped()
        Using R As New AutoUpdateRun
            R.Run(R.Db, "FOLDER")

            ' With Folder as working directory, the backup's C: path lands in a folder named C:
            ' under it.
            Dim Backup As String = Directory.GetFiles(Path.Combine(R.Folder, "C:", "RhinoDB Backups")).Single()
            Assert.StartsWith("RhinoDB ", Path.GetFileName(Backup))
            Assert.Equal({"Rhino.mdf", "Rhino_log.ldf"}, AutoUpdateRun.Entries(Backup))
            Assert.Equal(File.ReadAllBytes(Backup), File.ReadAllBytes(Path.Combine(R.Drive, "FOLDER", Path.GetFileName(Backup))))
            ' The batch file runs first, then both services stop and start again in the same
            ' order.
            Assert.Equal({"TakeOwnershipOfRhinoDB.bat ran", "Stopped MSSQL$SQLEXPRESS", "Stopped SQLWriter", "Started MSSQL$SQLEXPRESS", "Started SQLWriter"}, R.Output)
            Assert.Equal(1, R.Messages)
        End Using
    End Sub

    <Fact>
    Public Sub AFailedBackupReportsAndStartsTheServicesAgain()
        Using R As New AutoUpdateRun
            ' SQLWriter starts out stopped, so it is never stopped here, yet it is still started
            ' after the failed backup.
            R.StoppedServices = "SQLWriter"
            ' The database folder does not exist, so the backup fails.
            R.Run(Path.Combine(R.Folder, "no-db"), "FOLDER")

            Assert.Equal({"TakeOwnershipOfRhinoDB.bat ran", "Stopped MSSQL$SQLEXPRESS", "Started MSSQL$SQLEXPRESS", "Started SQLWriter"}, R.Output)
            Assert.Equal(2, R.Messages)
        End Using
    End Sub

    <Fact>
    Public Sub ThreeLinesBackUpAndStartTheNamedExe()
        Using R As New AutoUpdateRun
            File.WriteAllText(Path.Combine(R.App, "App.exe"), "#!/bin/sh" & vbLf & "echo ran > " & Path.Combine(R.App, "started.txt") & vbLf)
            Process.Start("chmod", "+x " & Path.Combine(R.App, "App.exe")).WaitForExit()
            ' The third line is the exe path without its leading slash.
            R.Run(R.Db, "FOLDER", Path.Combine(R.App, "App.exe").Substring(1))

            Assert.Equal("ran" & vbLf, File.ReadAllText(R.WaitFor(Path.Combine(R.App, "started.txt"))))
            ' Exactly one file uploaded to the Drive folder.
            Assert.Single(Directory.GetFiles(Path.Combine(R.Drive, "FOLDER")))
            Assert.Equal(0, R.Messages)
        End Using
    End Sub

    <Fact>
    Public Sub WithoutTheBatchFileThereIsNoBackup()
        Using R As New AutoUpdateRun
            ' Without the batch file, no service is stopped and nothing is backed up or uploaded.
            File.Delete(Path.Combine(R.Exe, "TakeOwnershipOfRhinoDB.bat"))
            R.Run(R.Db, "FOLDER")

            Assert.False(Directory.Exists(Path.Combine(R.Folder, "C:")))
            Assert.Empty(Directory.GetFiles(Path.Combine(R.Drive, "FOLDER")))
            Assert.DoesNotContain(R.Output, Function(Line) Line.Contains("Stopped"))
            Assert.Equal(2, R.Messages)
        End Using
    End Sub

    <Fact>
    Public Sub OtherLineCountsOnlyShowTheMessage()
        Using R As New AutoUpdateRun
            R.AddRelease()
            ' Five lines match no job, so nothing is downloaded and the application keeps version
            ' "old".
            R.Run("release", Path.Combine(R.Folder, "release.zip"), R.App, "App.exe", "extra")

            Assert.False(File.Exists(Path.Combine(R.Folder, "release.zip")))
            Assert.Equal("old", File.ReadAllText(Path.Combine(R.App, "version.txt")))
            Assert.Equal(1, R.Messages)
        End Using
    End Sub

    <Fact>
    Public Sub AFailedDownloadReportsAndLeavesTheApplication()
        Using R As New AutoUpdateRun
            R.StartOldApp()
            R.Run("no-such-id", Path.Combine(R.Folder, "release.zip"), R.App, "App.exe")

            Assert.Equal("old", File.ReadAllText(Path.Combine(R.App, "version.txt")))
            ' "Error in Method: DownloadFile", then ExtractZip's, as there is nothing to extract.
            Assert.Equal(2, R.Messages)
        End Using
    End Sub
End Class
