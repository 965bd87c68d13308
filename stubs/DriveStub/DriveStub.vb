' Stand-in for Google Drive and Google's sign-in, so that AutoUpdate's own code can run where
' Google's servers can't be reached. Run: mono DriveStub.exe <port> <folder>.
' At start it writes <folder>/credentials.json, a service-account key whose token_uri is this
' program's /token. A file to download lies in <folder> under its Drive id; an upload is stored
' under its name in <folder>/<parent id>, which must exist, as a Drive folder must.
Imports Newtonsoft.Json.Linq

''' <summary>
''' Serves one request at a time on a loopback listener: Main writes the key first, Answer routes
''' each request by method and path, and Send sets status, type and length and closes each reply,
''' with any exception sent as a 500 in Drive's error shape. No request's Authorization header is
''' checked, unlike Drive, which refuses unauthorized calls with 401.
''' </summary>
Module DriveStub
    Private Folder As String
    Private Root As String
    ' Resumable uploads under way, by upload_id: the target path and the bytes received.
    Private ReadOnly Uploads As New Dictionary(Of String, KeyValuePair(Of String, IO.MemoryStream))

    Sub Main(ByVal Args As String())
        Folder = IO.Path.GetFullPath(Args(1))
        Root = "http://127.0.0.1:" & Args(0) & "/"
        Dim Listener As New Net.HttpListener
        Listener.Prefixes.Add(Root)
        Listener.Start()
        WriteKey()
        Do
            Dim Context As Net.HttpListenerContext = Listener.GetContext()
            Try
                Answer(Context.Request, Context.Response)
            Catch Ex As Exception
                Console.WriteLine(Ex.ToString())
                Send(Context.Response, 500, ErrorJson(500, Ex.Message))
            End Try
        Loop
    End Sub

    Private Sub WriteKey()
        Dim Start As New ProcessStartInfo("openssl", "genpkey -algorithm RSA -quiet")
        Start.UseShellExecute = False
        Start.RedirectStandardOutput = True
        Dim OpenSsl As Process = Process.Start(Start)
        Dim Key As New JObject From {
            {"type", "service_account"}, {"project_id", "drive-stub"}, {"client_id", "1"},
            {"private_key_id", Guid.NewGuid().ToString("N")}, {"private_key", OpenSsl.StandardOutput.ReadToEnd()},
            {"client_email", "autoupdate@drive-stub.iam.gserviceaccount.com"}, {"token_uri", Root & "token"}}
        OpenSsl.WaitForExit()
        Dim KeyFile As String = IO.Path.Combine(Folder, "credentials.json")
        IO.File.WriteAllText(KeyFile & ".part", Key.ToString())
        IO.File.Move(KeyFile & ".part", KeyFile)
        Console.WriteLine("Drive stand-in on " & Root & ", key in " & KeyFile)
    End Sub

    Private Sub Answer(ByVal Request As Net.HttpListenerRequest, ByVal Response As Net.HttpListenerResponse)
        Dim Path As String = Request.Url.AbsolutePath
        ' Any request to this path gets a fresh token; the signed assertion is never read or
        ' verified, unlike Google's token endpoint.
        If Path = "/token" Then
            Send(Response, 200, New JObject From {
                {"access_token", Guid.NewGuid().ToString("N")}, {"token_type", "Bearer"}, {"expires_in", 3600}})
        ElseIf Request.HttpMethod = "GET" AndAlso Path.StartsWith("/drive/v3/files/") Then
            Dim Id As String = Uri.UnescapeDataString(Path.Substring("/drive/v3/files/".Length))
            Dim File As String = IO.Path.Combine(Folder, Id)
            If Not IO.File.Exists(File) Then
                Send(Response, 404, ErrorJson(404, "File not found: " & Id))
            ElseIf Request.QueryString("alt") = "media" Then
                Send(Response, 200, IO.File.ReadAllBytes(File), "application/octet-stream")
            Else
                Dim Info As New JObject
                For Each Field As String In If(Request.QueryString("fields"), "id,name").Split(","c)
                    Select Case Field.Trim()
                        ' Both name and id are the file's id here, whereas Drive keeps a file's
                        ' name apart from its id.
                        Case "id", "name" : Info(Field.Trim()) = Id
                        Case "size" : Info("size") = New IO.FileInfo(File).Length.ToString()
                    End Select
                Next
                Send(Response, 200, Info)
            End If
        ElseIf Request.HttpMethod = "POST" AndAlso Path = "/upload/drive/v3/files" Then
            Dim Body As IO.Stream = Request.InputStream
            If Request.Headers("Content-Encoding") = "gzip" Then
                Body = New IO.Compression.GZipStream(Body, IO.Compression.CompressionMode.Decompress)
            End If
            Dim Metadata As JObject = JObject.Parse(New IO.StreamReader(Body).ReadToEnd())
            Dim ParentId As String = CStr(Metadata("parents")(0))
            Dim Parent As String = IO.Path.Combine(Folder, ParentId)
            If Not IO.Directory.Exists(Parent) Then
                Send(Response, 404, ErrorJson(404, "File not found: " & ParentId))
                Return
            End If
            Dim UploadId As String = Guid.NewGuid().ToString("N")
            Uploads(UploadId) = New KeyValuePair(Of String, IO.MemoryStream)(
                IO.Path.Combine(Parent, CStr(Metadata("name"))), New IO.MemoryStream)
            Response.AddHeader("Location", Root & "upload/drive/v3/files?uploadType=resumable&upload_id=" & UploadId)
            Send(Response, 200, New Byte() {}, "text/plain")
        ElseIf Request.HttpMethod = "PUT" AndAlso Uploads.ContainsKey(If(Request.QueryString("upload_id"), "")) Then
            Dim Upload = Uploads(Request.QueryString("upload_id"))
            ' "bytes 0-N/Total" with a chunk, "bytes */Total" without one.
            Dim Range = Text.RegularExpressions.Regex.Match(Request.Headers("Content-Range"), "bytes (?:(\d+)-\d+|\*)/(\d+|\*)")
            If Range.Groups(1).Success Then
                Upload.Value.Position = CLng(Range.Groups(1).Value)
                Request.InputStream.CopyTo(Upload.Value)
            End If
            If Range.Groups(2).Value = Upload.Value.Length.ToString() Then
                IO.File.WriteAllBytes(Upload.Key, Upload.Value.ToArray())
                Uploads.Remove(Request.QueryString("upload_id"))
                Send(Response, 200, New JObject From {
                    {"id", Guid.NewGuid().ToString("N")}, {"name", IO.Path.GetFileName(Upload.Key)}, {"mimeType", Request.ContentType}})
            Else
                If Upload.Value.Length > 0 Then Response.AddHeader("Range", "bytes=0-" & (Upload.Value.Length - 1))
                Send(Response, 308, New Byte() {}, "text/plain")
            End If
        Else
            Send(Response, 404, ErrorJson(404, "Not found: " & Request.HttpMethod & " " & Path))
        End If
    End Sub

    Private Function ErrorJson(ByVal Code As Integer, ByVal Message As String) As JObject
        Return New JObject From {{"error", New JObject From {{"code", Code}, {"message", Message}}}}
    End Function

    Private Sub Send(ByVal Response As Net.HttpListenerResponse, ByVal Status As Integer, ByVal Json As JObject)
        Send(Response, Status, Text.Encoding.UTF8.GetBytes(Json.ToString()), "application/json; charset=UTF-8")
    End Sub

    Private Sub Send(ByVal Response As Net.HttpListenerResponse, ByVal Status As Integer, ByVal Body As Byte(), ByVal ContentType As String)
        Response.StatusCode = Status
        Response.ContentType = ContentType
        Response.ContentLength64 = Body.Length
        Response.OutputStream.Write(Body, 0, Body.Length)
        Response.Close()
    End Sub
End Module
