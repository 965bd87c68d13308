Imports Google.Apis.Auth.OAuth2
Imports Google.Apis.Drive.v3
Imports Google.Apis.Services

''' <summary>
''' The steps Form1 runs: Google Drive download and upload, the backup zip, ending the running
''' application and extracting the release. A step that fails reports through Form1.ErrorMessage.
''' </summary>
Public Module UpdateModule
    Public tempDLLocation As String
    Public ApplicationName As String
    ' The download's percent done, "0" to "100", read by Form1.Timer1_Tick.
    Public dlProgress As String = "0"
    Public OverallProgress As Double
    Private Service As DriveService
    Private DownloadSize As Long

    Public Function GetAppPath() As String
        Return My.Application.Info.DirectoryPath
    End Function

    Public Function NullCheckStr(ByVal Value As String) As String
        If Value Is Nothing Then Return ""
        Return Value
    End Function

    ''' <summary>
    ''' Signs in with the service-account key credentials.json beside the exe. The appSettings key
    ''' DriveBaseUri, when not empty, replaces Google's address.
    ''' </summary>
    Public Sub InitializeGoogleApi()
        On Error GoTo ErrorHandler
        Dim Initializer As New BaseClientService.Initializer
        Initializer.HttpClientInitializer = CredentialFactory.FromFile(Of ServiceAccountCredential)(GetAppPath() & "\credentials.json").ToGoogleCredential().CreateScoped(DriveService.Scope.Drive)
        Initializer.ApplicationName = "AutoUpdate"
        Dim BaseUri As String = Configuration.ConfigurationManager.AppSettings("DriveBaseUri")
        If BaseUri <> "" Then Initializer.BaseUri = BaseUri
        Service = New DriveService(Initializer)
        Exit Sub
ErrorHandler:
        Form1.ErrorMessage("InitializeGoogleApi")
    End Sub

    ''' <summary>
    ''' Downloads the Drive file FileId to tempDLLocation while Form1.Timer1 shows its progress.
    ''' </summary>
    Public Sub DownloadFile(ByVal FileId As String)
        On Error GoTo ErrorHandler
        If Service Is Nothing Then InitializeGoogleApi()
        Dim Request As FilesResource.GetRequest = Service.Files.Get(FileId)
        Request.Fields = "id, name, size"
        DownloadSize = Request.Execute().Size
        dlProgress = "0"
        Form1.frmProgress1.ProgressBar1.Visible = True
        Form1.Timer1.Start()
        AddHandler Request.MediaDownloader.ProgressChanged, AddressOf DownloadProgressChanged
        Using Stream As New IO.FileStream(tempDLLocation, IO.FileMode.Create)
            Dim Download = Request.DownloadAsync(Stream)
            Do Until Download.IsCompleted
                My.Application.DoEvents()
                System.Threading.Thread.Sleep(10)
            Loop
            If Download.Result.Exception IsNot Nothing Then Throw Download.Result.Exception
        End Using
        dlProgress = "100"
        My.Application.DoEvents()
        Form1.Timer1.Stop()
        Exit Sub
ErrorHandler:
        Form1.Timer1.Stop()
        Form1.ErrorMessage("DownloadFile")
    End Sub

    Private Sub DownloadProgressChanged(ByVal Progress As Google.Apis.Download.IDownloadProgress)
        If DownloadSize > 0 Then dlProgress = CStr(Progress.BytesDownloaded * 100 \ DownloadSize)
    End Sub

    ''' <summary>
    ''' Zips the application folder to "&lt;folder&gt; Backup.zip" beside it, replacing the last one.
    ''' </summary>
    Public Sub ZipFiles(ByVal Folder As String)
        On Error GoTo ErrorHandler
        Dim FileName As String = Folder.TrimEnd("\"c, "/"c) & " Backup.zip"
        If IO.File.Exists(FileName) Then IO.File.Delete(FileName)
        IO.Compression.ZipFile.CreateFromDirectory(Folder, FileName)
        Exit Sub
ErrorHandler:
        Form1.ErrorMessage("ZipFiles")
    End Sub

    ''' <summary>
    ''' Ends the running application (ApplicationName, or RhinoFab when none is given).
    ''' </summary>
    Public Sub KillDLLs()
        On Error GoTo ErrorHandler
        Dim Name As String = "RhinoFab"
        If ApplicationName <> "" Then Name = IO.Path.GetFileNameWithoutExtension(ApplicationName)
        For Each Running As Process In Process.GetProcessesByName(Name)
            Running.Kill()
            Running.WaitForExit()
        Next
        Exit Sub
ErrorHandler:
        Form1.ErrorMessage("KillDLLs")
    End Sub

    ''' <summary>
    ''' Extracts the zip at tempDLLocation into Folder, replacing files and making sub-folders.
    ''' </summary>
    Public Sub ExtractZip(ByVal Folder As String)
        On Error GoTo ErrorHandler
        Using Archive = IO.Compression.ZipFile.OpenRead(tempDLLocation)
            For Each Entry As IO.Compression.ZipArchiveEntry In Archive.Entries
                Dim Target As String = IO.Path.Combine(Folder, Entry.FullName)
                If Entry.Name = "" Then
                    IO.Directory.CreateDirectory(Target)
                Else
                    IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(Target))
                    IO.Compression.ZipFileExtensions.ExtractToFile(Entry, Target, True)
                End If
            Next
        End Using
        Exit Sub
ErrorHandler:
        Form1.ErrorMessage("ExtractZip")
    End Sub

    ''' <summary>
    ''' Uploads the zip FileName as application/zip into the Drive folder whose id is UMID.
    ''' </summary>
    Public Sub UploadZipFile(ByVal FileName As String, ByVal UMID As String)
        On Error GoTo ErrorHandler
        Dim Metadata As New Google.Apis.Drive.v3.Data.File
        Metadata.Name = IO.Path.GetFileName(FileName)
        Metadata.Parents = New List(Of String) From {UMID}
        Using Stream As New IO.FileStream(FileName, IO.FileMode.Open, IO.FileAccess.Read)
            Dim Upload = Service.Files.Create(Metadata, Stream, "application/zip").Upload()
            If Upload.Exception IsNot Nothing Then Throw Upload.Exception
        End Using
        Exit Sub
ErrorHandler:
        Form1.ErrorMessage("UploadZipFile")
    End Sub
End Module
