' Stand-in for the desktop client's host, the HTTP "fileservice": a small server on 127.0.0.1
' that answers what frmMain sends, with Basic authentication against one user.
' Usage: FileService.exe PORT USER PASSWORD DOWNLOAD_DIR UPLOAD_DIR

Public Class FileServiceHost
    Private ReadOnly m_listener As New HttpListener()
    Private ReadOnly m_user As String
    Private ReadOnly m_password As String
    Private ReadOnly m_downloadDir As String
    Private ReadOnly m_uploadDir As String

    ''' <summary>Files waiting in downloadDir are handed out once, then moved to its Downloaded subfolder.</summary>
    Public Sub New(port As Integer, user As String, password As String, downloadDir As String, uploadDir As String)
        m_user = user
        m_password = password
        m_downloadDir = downloadDir
        m_uploadDir = uploadDir
        m_listener.Prefixes.Add("http://127.0.0.1:" & port & "/")
    End Sub

    Public Shared Sub Main(args As String())
        Dim host As New FileServiceHost(CInt(args(0)), args(1), args(2), args(3), args(4))
        host.Start()
        Console.WriteLine("fileservice listening on http://127.0.0.1:" & args(0))
        Thread.Sleep(Timeout.Infinite)
    End Sub

    Public Sub Start()
        m_listener.Start()
        Dim loopThread As New Thread(AddressOf Serve) With {.IsBackground = True}
        loopThread.Start()
    End Sub

    Public Sub [Stop]()
        m_listener.Close()
    End Sub

    Private Sub Serve()
        While m_listener.IsListening
            Dim context As HttpListenerContext
            Try
                context = m_listener.GetContext()
            Catch ex As Exception
                Return
            End Try
            Try
                Handle(context)
            Catch ex As Exception
                context.Response.StatusCode = 503
            End Try
            context.Response.Close()
        End While
    End Sub

    Private Function Authorized(request As HttpListenerRequest) As Boolean
        Dim header As String = request.Headers("Authorization")
        If header Is Nothing OrElse Not header.StartsWith("Basic ") Then Return False
        Dim pair As String = Encoding.Default.GetString(Convert.FromBase64String(header.Substring(6)))
        Return pair = m_user & ":" & m_password
    End Function

    Private Sub Handle(context As HttpListenerContext)
        Dim request As HttpListenerRequest = context.Request
        Dim response As HttpListenerResponse = context.Response
        If Not Authorized(request) Then
            response.StatusCode = 401
            response.AddHeader("WWW-Authenticate", "Basic realm=""fileservice""")
            Return
        End If
        Dim route As String = request.Url.AbsolutePath.ToLowerInvariant()
        If request.HttpMethod = "GET" AndAlso route = "/download" Then
            Dim waiting As String() = WaitingFiles()
            If waiting.Length = 0 Then response.StatusCode = 204 : Return
            Send(response, Path.GetFileName(waiting(0)), File.ReadAllBytes(waiting(0)))
            MarkDownloaded(waiting(0))
        ElseIf request.HttpMethod = "GET" AndAlso route = "/downloadall" Then
            Dim waiting As String() = WaitingFiles()
            If waiting.Length = 0 Then response.StatusCode = 204 : Return
            Using zipStream As New MemoryStream()
                Using archive As New ZipArchive(zipStream, ZipArchiveMode.Create, True)
                    For Each waitingFile In waiting
                        Using entry As Stream = archive.CreateEntry(Path.GetFileName(waitingFile)).Open()
                            Dim data As Byte() = File.ReadAllBytes(waitingFile)
                            entry.Write(data, 0, data.Length)
                        End Using
                    Next
                End Using
                Send(response, "files.zip", zipStream.ToArray())
            End Using
            For Each waitingFile In waiting
                MarkDownloaded(waitingFile)
            Next
        ElseIf request.HttpMethod = "POST" AndAlso route = "/upload" Then
            Dim name As String = request.QueryString("filename")
            If String.IsNullOrEmpty(name) Then response.StatusCode = 400 : Return
            Dim target As String = m_uploadDir
            If Not String.IsNullOrEmpty(request.QueryString("dir")) Then target = Path.Combine(m_uploadDir, Path.GetFileName(request.QueryString("dir")))
            Directory.CreateDirectory(target)
            Using output As FileStream = File.Create(Path.Combine(target, Path.GetFileName(name)))
                request.InputStream.CopyTo(output)
            End Using
            response.StatusCode = 200
        Else
            response.StatusCode = 404
        End If
    End Sub

    Private Function WaitingFiles() As String()
        Dim files As String() = Directory.GetFiles(m_downloadDir)
        Array.Sort(files, StringComparer.Ordinal)
        Return files
    End Function

    Private Sub MarkDownloaded(waitingFile As String)
        Dim doneDir As String = Path.Combine(m_downloadDir, "Downloaded")
        Directory.CreateDirectory(doneDir)
        Dim target As String = Path.Combine(doneDir, Path.GetFileName(waitingFile))
        If File.Exists(target) Then File.Delete(target)
        File.Move(waitingFile, target)
    End Sub

    Private Shared Sub Send(response As HttpListenerResponse, fileName As String, data As Byte())
        response.StatusCode = 200
        response.AddHeader("Content-Disposition", "attachment; filename=" & fileName)
        response.ContentType = "application/octet-stream"
        response.ContentLength64 = data.Length
        response.OutputStream.Write(data, 0, data.Length)
    End Sub
End Class
