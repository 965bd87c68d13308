' Runs at startup as an updater and database backup tool driven by UpdateInfo.txt in the
' application path, where the number of lines decides whether it installs an update, backs up a
' database folder, or does both. Form1_Load reads that file and shows frmProgress with a status
' message for each update step. It then calls UploadDatabases for the backup and finally launches
' the target program or shows a message before ending the process. UploadDatabases stops the SQL
' services, zips the database folder, hands the zip to UploadZipFile, and restarts the services,
' with an On Error handler that can retry or skip statements. Timer1_Tick scales download progress
' onto the shared progress form.
Imports System.ServiceProcess
Imports Google.Apis.Drive.v3.Data

Public Class Form1
    ''' <summary>
    ''' Progress window shared between Form1_Load, which shows it, and Timer1_Tick, which sets its
    ''' bar.
    ''' </summary>
    Public frmProgress1 As frmProgress
    ''' <summary>
    ''' Folder read from UpdateInfo.txt. It is used for the pre-update zip, the extraction target,
    ''' the backups folder and the program to launch.
    ''' </summary>
    Public ApplicationFolder As String
    Private Sub btnStart_Click(sender As Object, e As EventArgs) Handles btnStart.Click
        Me.Cursor = Cursors.WaitCursor

        Me.Cursor = Cursors.Default
    End Sub

    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        Dim DataList As New ArrayList
        Dim Reader As IO.StreamReader = New IO.StreamReader(GetAppPath() & "\UpdateInfo.txt")
        Dim BackupDatabase As Boolean
        Dim Current As String
        Dim LineIn As String
        ' Reading stops at the first line that NullCheckStr returns as empty, so blank lines end
        ' the list and later lines are ignored.
        Using Reader
            LineIn = NullCheckStr(Reader.ReadLine)
            Do Until LineIn = ""
                DataList.Add(LineIn)
                LineIn = NullCheckStr(Reader.ReadLine)
            Loop
        End Using
        BackupDatabase = False
        If DataList.Count = 4 Or DataList.Count = 6 Then
            If DataList.Count = 6 Then
                Current = DataList(2)
                tempDLLocation = DataList(3)
                ApplicationFolder = DataList(4)
                ApplicationName = DataList(5)
                BackupDatabase = True
            ElseIf DataList.Count = 4 Then
                Current = DataList(0)
                tempDLLocation = DataList(1)
                ApplicationFolder = DataList(2)
                ApplicationName = DataList(3)
                BackupDatabase = False
            End If

            frmProgress1 = New frmProgress
            ' With UseTimer False, frmProgress_Load disables the form's own timer. The bar then
            ' neither advances by itself nor closes the form, and it moves only when set from
            ' here.
            frmProgress1.UseTimer = False
            frmProgress1.ProgressBar1.Style = ProgressBarStyle.Continuous
            frmProgress1.ProgressBar1.Maximum = 100
            frmProgress1.lblMessageLabel.Text = "Downloading Update...."
            frmProgress1.StartPosition = FormStartPosition.CenterScreen
            frmProgress1.ShowInTaskbar = False
            frmProgress1.Show()
            frmProgress1.BringToFront()
            frmProgress1.Refresh()
            ' Lets the progress window paint before the following steps block the UI thread.
            My.Application.DoEvents()
            Me.Cursor = Cursors.WaitCursor
            DownloadFile(Current)
            frmProgress1.lblMessageLabel.Text = "Creating Backup..."
            My.Application.DoEvents()
            ' The application folder is zipped before the update is extracted over it.
            ZipFiles(ApplicationFolder)
            frmProgress1.lblMessageLabel.Text = "Extracting Update..."
            My.Application.DoEvents()
            KillDLLs()
            ExtractZip(ApplicationFolder)

        ElseIf DataList.Count = 2 Or DataList.Count = 3 Then
            If DataList.Count = 3 Then ApplicationName = DataList(2)
            BackupDatabase = True
        End If
        If BackupDatabase Then
            UploadDatabases(DataList(0), DataList(1))
        End If

        Me.Cursor = Cursors.Default
        ' If there is no program name and no folder, a message is shown. If there is a folder but
        ' no name, the default executable in it is started. Otherwise the named program is
        ' started. In every case the End statement below then terminates this process.
        If ApplicationName = "" Then
            If ApplicationFolder = "" Then
                MsgBox("Update/Backup Complete. You may now start the software.")
            Else
                Process.Start(ApplicationFolder & "\RhinoFab.exe")
            End If
        Else
            Process.Start(ApplicationFolder & "\" & ApplicationName)
        End If
        End
    End Sub
    Private Sub UploadDatabases(DBLocation As String, UMID As String)
        ' A file still in use is retried after a pause; other errors that match the cases at
        ' ErrorHandler resume at the statement after the one that failed, so that one is skipped.
        On Error GoTo ErrorHandler
        ' Without the batch file the method exits before any service is stopped.
        If My.Computer.FileSystem.FileExists(GetAppPath() & "\TakeOwnershipOfRhinoDB.bat") = False Then
            MsgBox("COULD NOT LOCATE PERMISSIONS BATCH FILE, DATABASE BACKUP WILL BE CANCELLED")
            Exit Sub
        End If
        Dim ChangeDBOwnership As New ProcessStartInfo
        ChangeDBOwnership.FileName = GetAppPath() & "\TakeOwnershipOfRhinoDB.bat"
        ChangeDBOwnership.UseShellExecute = True
        ChangeDBOwnership.WindowStyle = ProcessWindowStyle.Normal

        Process.Start(ChangeDBOwnership)
        ' Process.Start does not wait for the batch file, so this pause only gives it a second's
        ' head start.
        System.Threading.Thread.Sleep(1000)
        InitializeGoogleApi()
        Dim sc As New ServiceProcess.ServiceController("MSSQL$SQLEXPRESS")
        Dim vss As New ServiceProcess.ServiceController("SQLWriter")
        ' Stop is called only on a service that is not already stopped or stopping.
        If sc.Status.Equals(ServiceProcess.ServiceControllerStatus.Stopped) = False And sc.Status.Equals(ServiceProcess.ServiceControllerStatus.StopPending) = False Then
            sc.Stop()
        End If
        If vss.Status.Equals(ServiceProcess.ServiceControllerStatus.Stopped) = False And vss.Status.Equals(ServiceProcess.ServiceControllerStatus.StopPending) = False Then
            vss.Stop()
        End If
        ' Errors raised before this line leave the flag False, so ErrorHandler exits without
        ' trying to restart services.
        Dim ServicesStopped As Boolean = True

        Dim FileName As String

        ' A non-empty ApplicationFolder gets a Backups subfolder. Otherwise the Backups folder
        ' under the Program Files install folder is used if that folder exists, and a fixed folder
        ' on drive C is used if it does not.
        Dim BackupFolder As String
        If ApplicationFolder IsNot Nothing Then
            If ApplicationFolder <> "" Then
                If My.Computer.FileSystem.DirectoryExists(ApplicationFolder & "\Backups\") = False Then
                    My.Computer.FileSystem.CreateDirectory(ApplicationFolder & "\Backups\")

                End If
                BackupFolder = ApplicationFolder & "\Backups\"
            Else
                If My.Computer.FileSystem.DirectoryExists("C:\Program Files\SoltaLin Group\RhinoFab") = True Then
                    If My.Computer.FileSystem.DirectoryExists("C:\Program Files\SoltaLin Group\RhinoFab\Backups\") = False Then
                        My.Computer.FileSystem.CreateDirectory("C:\Program Files\SoltaLin Group\RhinoFab\Backups\")

                    End If
                    BackupFolder = "C:\Program Files\SoltaLin Group\RhinoFab\Backups\"
                Else
                    If My.Computer.FileSystem.DirectoryExists("C:\RhinoDB Backups\") = False Then
                        My.Computer.FileSystem.CreateDirectory("C:\RhinoDB Backups\")

                    End If
                    BackupFolder = "C:\RhinoDB Backups\"
                End If
            End If
        Else
            If My.Computer.FileSystem.DirectoryExists("C:\Program Files\SoltaLin Group\RhinoFab") = True Then
                If My.Computer.FileSystem.DirectoryExists("C:\Program Files\SoltaLin Group\RhinoFab\Backups\") = False Then
                    My.Computer.FileSystem.CreateDirectory("C:\Program Files\SoltaLin Group\RhinoFab\Backups\")

                End If
                BackupFolder = "C:\Program Files\SoltaLin Group\RhinoFab\Backups\"
            Else
                If My.Computer.FileSystem.DirectoryExists("C:\RhinoDB Backups\") = False Then
                    My.Computer.FileSystem.CreateDirectory("C:\RhinoDB Backups\")

                End If
                BackupFolder = "C:\RhinoDB Backups\"
            End If
        End If
        ' Slashes and colons from the current time are replaced, because Windows rejects them in
        ' file names. A time of 10:15 gets a colon-like character instead of the colon.
        FileName = BackupFolder & "RhinoDB " & Now.ToString.Replace("/", "-").Replace(":", "꞉") & ".zip"
        IO.Compression.ZipFile.CreateFromDirectory(DBLocation, FileName)
        UploadZipFile(FileName, UMID)
        ' Services restart after the zip is written and uploaded, or after ErrorHandler reports an
        ' error once they were stopped. The loops below block until both report Running.
RestartServices:
        ' Cleared before restarting so that an error during the restart reports once and exits
        ' instead of jumping back here.
        ServicesStopped = False
        sc.Start()
        vss.Start()
        While Not sc.Status.Equals(ServiceProcess.ServiceControllerStatus.Running)
            System.Threading.Thread.Sleep(100)
            sc.Refresh()
        End While
        While Not vss.Status.Equals(ServiceProcess.ServiceControllerStatus.Running)
            System.Threading.Thread.Sleep(100)
            vss.Refresh()
        End While
        Exit Sub
ErrorHandler:
        If Err.Description.Contains("being used by another process") Then
            System.Threading.Thread.Sleep(500)
            ' The partial zip is deleted before Resume reruns CreateFromDirectory, because that
            ' call fails when the target file already exists.
            If IO.File.Exists(FileName) Then IO.File.Delete(FileName)
            Resume
        End If
        If Err.Description.ToUpper.Contains("RHINOFAB") Then
            Resume Next
        End If
        If Err.Description.ToUpper.Contains("GASKETMACHINE") Then
            Resume Next
        End If
        If ApplicationName IsNot Nothing Then
            If Err.Description.ToUpper.Contains(ApplicationName.ToUpper) Then
                Resume Next
            End If
        End If
        MsgBox(Err.Description)
        If ServicesStopped Then Resume RestartServices
        Exit Sub
        Resume
    End Sub
    ''' <summary>
    ''' Shows the method name given by the caller in a message box.
    ''' </summary>
    Public Sub ErrorMessage(ByVal Method As String)
        MsgBox("Error in Method: " & Method & vbCrLf)
        Exit Sub
    End Sub

    Private Sub Timer1_Tick(sender As Object, e As EventArgs) Handles Timer1.Tick
        ' Val reads the leading number of dlProgress, and the result is halved. For example, "60"
        ' gives 30, so a finished download fills half the bar.
        OverallProgress = Val(dlProgress) / 2
        frmProgress1.CurIteration = OverallProgress
        frmProgress1.ProgressBar1.Value = OverallProgress
        frmProgress1.ProgressBar1.Refresh()
        If dlProgress = "100" Then
            Exit Sub
        End If
    End Sub
End Class
