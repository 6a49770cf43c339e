Imports System.Net
Imports System.IO
Imports System.Runtime.CompilerServices
Imports System.Text
Namespace FileTransferApp
''' <summary>
''' Windows form that stores connection and path settings for a file service and runs HTTP downloads
''' and uploads against it. Each property reads from, and writes through to, the clsSettings object
''' obtained in the constructor. Text box, checkbox and dialog handlers push edits into those
''' properties as they change, so the values are current before any transfer. The Download and
''' Upload buttons call preformRequest, which builds a WebRequest with either a Basic Authorization
''' header or a NetworkCredential and passes it to HandleResponse. HandleResponse saves downloads,
''' optionally unzips them, and turns status codes into the integer that preformRequest uses to move
''' sent files or list failures.
''' </summary>
Public Class frmMain
    ''' <summary>
    ''' Each m_ field caches its property's last value; the getters refresh it from m_Settings on
    ''' every read, so m_Settings is the source of truth, except for m_unzip, which exists only
    ''' here.
    ''' </summary>
    Private m_username As String = ""
    Private m_password As String = ""
    Private m_host As String = ""
    Private m_path As String = ""
    Private m_destination As String = ""
    Private m_dir As String = ""
    Private m_singlefile As Boolean = False
    Private m_unzip As Boolean = False
    Private m_BasicAuth As Boolean = True
    ''' <summary>
    ''' Assigned in the constructor after InitializeComponent; every property except Unzip goes
    ''' through it.
    ''' </summary>
    Private m_Settings As clsSettings
    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Initialize any clsSettings here AFTER InitializeComponent().
        m_Settings = clsSettings.Instance("")
    End Sub
    ''' <summary>
    ''' Loads the user data from settings to the form. Also sets tooltips.
    ''' </summary>
    Public Sub LoadForm() Handles MyBase.Load
        ' Where a text value changes, assigning Text raises the TextChanged handlers for
        ' destination, file path and server dir, which write the same value straight back into
        ' settings.
        tbusername.Text = Username
        tbpassword.Text = Password
        tbdestination.Text = destination
        tbhost.Text = Host
        tbfilepath.Text = Path
        cbBasic.Checked = BasicAuth
        ' The checkbox is the inverse of the setting: checked means download all files as one zip,
        ' so DwnSingleFile False shows as checked.
        cbSingle.Checked = Not DwnSingleFile
        ' Unzip is offered only for the zip download, the same rule cbSingle_CheckedChanged keeps.
        cbUnzip.Enabled = cbSingle.Checked
        ' m_unzip starts False and is not loaded from settings, so on a fresh form this box starts
        ' unchecked.
        cbUnzip.Checked = Unzip
        tbserverdir.Text = Dir
        ToolTip1.SetToolTip(tbusername, "The username used to login to the fileservice")
        ToolTip1.SetToolTip(tbpassword, "Your password used to login to the service")
        ToolTip1.SetToolTip(tbhost, "The address to the fileservice")
        ToolTip1.SetToolTip(tbfilepath, "The file that will be uploaded")
        ToolTip1.SetToolTip(tbdestination, "Path to the download destination")
        ToolTip1.SetToolTip(cbBasic, "Check if basic authentication is used. To be used if windows authentication is not available.")
        ToolTip1.SetToolTip(cbSingle, "Unchecked = Only download a single file. Checked = Download zip containing all files")
        ToolTip1.SetToolTip(tbserverdir, "Specify the upload directory. Single name only!")
        ToolTip1.SetToolTip(btnBrowse1, "Specify the download directory")
        ToolTip1.SetToolTip(btnBrowse2, "Specify the upload file")
        ToolTip1.SetToolTip(btnSave, "Save current login credentials")
        ToolTip1.SetToolTip(btnDownload, "Download files")
        ToolTip1.SetToolTip(btnUpload, "Upload file")
        ToolTip1.SetToolTip(LinkLabel1, "View the manual")
    End Sub
    Public Property Username As String
        Get
            ' Reading settings on each get means a value changed in m_Settings elsewhere shows up
            ' here without reloading.
            m_username = m_Settings.Username
            Return m_username
        End Get
        Set(ByVal value As String)
            m_username = value
            m_Settings.Username = value
        End Set
    End Property
    Public Property Password As String
        Get
            m_password = m_Settings.Password
            ' Settings hold Base64 of DPAPI-protected UTF-8 bytes, and each read decrypts them, so
            ' callers such as preformRequest get plain text.
            Return decrypt(m_password)
        End Get
        Set(ByVal value As String)
            ' The value is encrypted before storing, so both m_password and the settings entry
            ' hold the protected Base64 text rather than the plain password.
            m_password = encrypt(value)
            m_Settings.Password = m_password
        End Set
    End Property


    Public Property Host As String
        Get
            m_host = m_Settings.Host
            Return m_host
        End Get
        Set(ByVal value As String)
            m_host = value
            m_Settings.Host = value
        End Set
    End Property
    Public Property Path As String
        Get
            m_path = m_Settings.Filepath
            Return m_path
        End Get
        Set(ByVal value As String)
            m_path = value
            m_Settings.Filepath = value
        End Set
    End Property
    Public Property destination As String
        Get
            m_destination = m_Settings.Destination
            Return m_destination
        End Get
        Set(ByVal value As String)
            m_destination = value
            m_Settings.Destination = value
        End Set
    End Property
    Public Property Dir As String
        Get
            m_dir = m_Settings.Dir
            Return m_dir
        End Get
        Set(ByVal value As String)
            m_dir = value
            m_Settings.Dir = value
        End Set
    End Property
    ''' <summary>
    ''' True fetches one file from /Download; False fetches the all-files zip from /Downloadall, as
    ''' chosen in preformRequest.
    ''' </summary>
    Public Property DwnSingleFile As Boolean
        Get
            m_singlefile = m_Settings.SingleFile
            Return m_singlefile
        End Get
        Set(ByVal value As Boolean)
            m_singlefile = value
            m_Settings.SingleFile = value
        End Set
    End Property
    Public Property BasicAuth As Boolean
        Get
            m_BasicAuth = m_Settings.BasicAuth
            Return m_BasicAuth
        End Get
        Set(ByVal value As Boolean)
            m_BasicAuth = value
            m_Settings.BasicAuth = value
        End Set
    End Property
    ''' <summary>
    ''' Unlike the other properties, Unzip is not written to settings, so it resets whenever the
    ''' form is created.
    ''' </summary>
    Public Property Unzip As Boolean
        Get
            Return m_unzip
        End Get
        Set(ByVal value As Boolean)
            m_unzip = value
        End Set
    End Property
    ''' <summary>
    ''' Sets the user data from form to variables and saves it to settings.
    ''' </summary>
    Private Sub btnSave_Click(sender As Object, e As EventArgs) Handles btnSave.Click
        ' Only credentials, host and auth mode are written here; destination, file path, server
        ' dir and the single-file choice already reach settings through their change handlers and
        ' browse dialogs.
        Username = tbusername.Text
        ' Goes through the Password setter, so the encrypted form is what gets stored.
        Password = tbpassword.Text
        Host = tbhost.Text
        BasicAuth = cbBasic.Checked
    End Sub
    ''' <summary>
    ''' Encrypts the string for the current user (DPAPI) and encodes the result as Base64
    ''' </summary>
    ''' <param name="s"></param>
    ''' <returns></returns>
    Private Function encrypt(s As String) As String
        ' With CurrentUser scope, only the same Windows user can unprotect the value; no extra
        ' entropy is passed, so decrypt must also pass Nothing.
        Return Convert.ToBase64String(System.Security.Cryptography.ProtectedData.Protect(System.Text.Encoding.UTF8.GetBytes(s), Nothing, System.Security.Cryptography.DataProtectionScope.CurrentUser))
    End Function
    ''' <summary>
    ''' Decrypts a string that encrypt made; a value saved before as plain Base64 is decoded as it was
    ''' </summary>
    ''' <param name="s"></param>
    ''' <returns></returns>
    Private Function decrypt(s As String) As String
        Try
            ' Reverses encrypt step by step: Base64 decode, DPAPI unprotect, then UTF-8 decode.
            Return Encoding.UTF8.GetString(System.Security.Cryptography.ProtectedData.Unprotect(Convert.FromBase64String(s), Nothing, System.Security.Cryptography.DataProtectionScope.CurrentUser))
        Catch ex As System.Security.Cryptography.CryptographicException
            ' Reached when the bytes are not DPAPI data this user can open; they are then read as
            ' plain UTF-8. Text that is not valid Base64 raises a FormatException, which this
            ' Catch does not handle, so it propagates out of the Password getter.
            Return Encoding.UTF8.GetString(Convert.FromBase64String(s))
        End Try
    End Function
    ''' <summary>
    ''' Opens the browse folder dialog and sets variables plus saves setting
    ''' </summary>
    Private Sub btnBrowse1_Click(sender As Object, e As EventArgs) Handles btnBrowse1.Click
        Using fbd As New FolderBrowserDialog()
            Dim result As DialogResult = fbd.ShowDialog(Me)
            If (result = DialogResult.OK) Then
                destination = fbd.SelectedPath
                ' Setting the text box also fires tbdestination_TextChanged, which stores the same
                ' path a second time.
                tbdestination.Text = fbd.SelectedPath
            End If
        End Using
    End Sub
    ''' <summary>
    ''' Opens the browse file dialog and sets variables plus saves setting
    ''' </summary>
    Private Sub btnBrowse2_Click(sender As Object, e As EventArgs) Handles btnBrowse2.Click
        Dim ofd As New OpenFileDialog()
        ofd.Title = "Choose File Dialog"
        ofd.FilterIndex = 1
        ofd.RestoreDirectory = True
        If (ofd.ShowDialog() = DialogResult.OK) Then
            tbfilepath.Text = ofd.FileName
            ' tbfilepath_TextChanged, raised by the previous line, has already stored this value;
            ' this assignment stores it again.
            Path = ofd.FileName
        End If
    End Sub
    Private Sub cbSingle_CheckedChanged(sender As Object, e As EventArgs) Handles cbSingle.CheckedChanged
        ' Writes through to settings at once, so the next download uses the new endpoint without
        ' pressing Save.
        DwnSingleFile = Not cbSingle.Checked
        'Unzip only available when downloading all files as a zip
        cbUnzip.Enabled = cbSingle.Checked
    End Sub
    ''' <summary>
    ''' Set unzip
    ''' </summary>
    Private Sub cbUnzip_CheckedChanged(sender As Object, e As EventArgs) Handles cbUnzip.CheckedChanged
        ' Kept only in m_unzip, which HandleResponse checks after it has saved a zip.
        Unzip = cbUnzip.Checked
    End Sub
    ''' <summary>
    ''' Download files
    ''' </summary>
    Private Sub btnDownload_Click(sender As Object, e As EventArgs) Handles btnDownload.Click
        ' fromForm True makes results appear in message boxes instead of console lines.
        preformRequest("Download", True)
    End Sub
    ''' <summary>
    ''' Upload file
    ''' </summary>
    Private Sub btnUpload_Click(sender As Object, e As EventArgs) Handles btnUpload.Click
        preformRequest("Upload", True)
    End Sub
    ''' <summary>
    ''' Sets up the request according to user need. Iterates files if "*" is specified
    ''' </summary>
    ''' <param name="method"></param>
    ''' <param name="fromForm"></param>
    Public Sub preformRequest(method As String, fromForm As Boolean)
        ' Any exception that HandleResponse does not catch, such as a missing upload folder or an
        ' unreadable file, ends the whole request here; files already moved to Sent stay moved.
        Try
            Dim url As String = ""
            Dim request As WebRequest = Nothing
            ' Method names are compared without regard to case, and any other value takes the
            ' upload branch. For downloads, the endpoint comes from DwnSingleFile, not from which
            ' of the two names was passed.
            If method.ToUpper() = "Download".ToUpper() OrElse method.ToUpper() = "Downloadall".ToUpper() Then 'Download path
                If DwnSingleFile = False Then
                    'Download zip with all files
                    url = Host & "/Downloadall"
                    request = WebRequest.Create(url)
                    request.Method = "Get"
                    request.ContentType = "Multipart/form-data"
                    If BasicAuth Then
                        Dim s As String = Username & ":" & Password
                        ' The Basic credential is Base64 of user:password; for example, user a and
                        ' password b give the header value Basic YTpi.
                        s = Convert.ToBase64String(System.Text.Encoding.Default.GetBytes(s))

                        request.Headers("Authorization") = "Basic " & s
                    Else
                        ' Without Basic auth, the credentials answer the server's own
                        ' authentication challenge instead of being sent in a fixed header.
                        request.Credentials = New NetworkCredential(Username, Password)
                    End If
                    ' The returned code is ignored for downloads because HandleResponse reports
                    ' the outcome itself.
                    HandleResponse(request, method, fromForm)
                Else
                    'Download single file
                    url = Host & "/Download"
                    request = WebRequest.Create(url)
                    request.Method = "Get"
                    request.ContentType = "Multipart/form-data"
                    If BasicAuth Then
                        Dim s As String = Username & ":" & Password
                        s = Convert.ToBase64String(System.Text.Encoding.Default.GetBytes(s))
                        request.Headers("Authorization") = "Basic " & s
                    Else
                        request.Credentials = New NetworkCredential(Username, Password)
                    End If
                    HandleResponse(request, method, fromForm)
                End If
            Else 'Upload path

                ' The file part of Path may hold a wildcard: C:\out\*.xml gives folder C:\out and
                ' pattern *.xml, while a plain file path gives a pattern that matches just that
                ' file.
                Dim dirname As String = System.IO.Path.GetDirectoryName(Path)
                Dim filePattern As String = System.IO.Path.GetFileName(Path)

                ' Collects one text line per failed file for the summary message.
                Dim lstFilesNotTransfered As New List(Of String)
                ' Only the top folder is searched, so files already moved into the Sent subfolder
                ' are not picked up again.
                Dim filelist() As String = Directory.GetFiles(dirname, filePattern,
                                                              SearchOption.TopDirectoryOnly)

                'Check if there are more than 1 file : Iterate through the folder and send 1 file at
                'a time
                For Each s In filelist
                    Dim shortfile As String = IO.Path.GetFileName(s)
                    ' The file name is URL-encoded so spaces or & do not break the query string;
                    ' for example, a b.txt becomes a+b.txt.
                    Dim urlFile As String = WebUtility.UrlEncode(shortfile)
                    url = Host + "/upload?filename=" & urlFile
                    'Add dir to url if dir other than standard dir
                    If Dir <> String.Empty Then
                        url = url + "&dir=" & Dir
                    End If
                    request = WebRequest.Create(url)
                    request.Method = "Post"
                    request.ContentType = "Multipart/form-data"
                    If BasicAuth Then
                        Dim str As String = Username & ":" & Password
                        str = Convert.ToBase64String(System.Text.Encoding.Default.GetBytes(str))
                        request.Headers("Authorization") = "Basic " & str
                    Else
                        request.Credentials = New NetworkCredential(Username, Password)
                    End If
                    ' The whole file is read into memory so that ContentLength can be set before
                    ' GetRequestStream, as the request requires before the body is written.
                    Dim data() As Byte = File.ReadAllBytes(System.IO.Path.Combine(dirname, shortfile))
                    request.ContentLength = data.Length
                    Using requestStream As Stream = request.GetRequestStream()
                        requestStream.Write(data, 0, data.Length)
                    End Using
                    ' The body is complete once the Using block closes the stream; HandleResponse
                    ' then reads the status and maps it to an integer.
                    Dim ret As Integer = HandleResponse(request, method, fromForm)

                    'Move from standard folder to "Sent"-folder
                    If ret = 200 Then 'Indicates successful
                        ' Sent files move into a Sent subfolder of the source folder, so a later
                        ' run with the same pattern does not send them again.
                        Dim sentFolderpath As String = IO.Path.Combine(dirname, "Sent")
                        If Not Directory.Exists(sentFolderpath) Then
                            Directory.CreateDirectory(sentFolderpath)
                        End If
                        ' An older copy in Sent is deleted first because File.Move fails when the
                        ' target file exists.
                        If IO.File.Exists(System.IO.Path.Combine(sentFolderpath, shortfile)) Then
                            IO.File.Delete(System.IO.Path.Combine(sentFolderpath, shortfile))
                        End If
                        IO.File.Move(s, System.IO.Path.Combine(sentFolderpath, shortfile))
                    ElseIf ret = 204 Then
                        lstFilesNotTransfered.Add(shortfile & " - No file to download" & vbCrLf)
                    ElseIf ret = 404 Then
                        lstFilesNotTransfered.Add(shortfile & " - Did not find host" & vbCrLf)
                    ElseIf ret = 503 Then
                        lstFilesNotTransfered.Add(shortfile & " - Error at server" & vbCrLf)
                    ElseIf ret = 400 Then
                        lstFilesNotTransfered.Add(shortfile & " - Bad request - Check your input" & vbCrLf)
                    Else 'DefaultMSG for everything else
                        lstFilesNotTransfered.Add(shortfile & " - Error Responsecode " & ret & vbCrLf)
                    End If
                Next
                ' The summary is built only after every matched file has been tried.
                If (lstFilesNotTransfered.Count = 0) Then
                    If filelist.Length = 1 Then
                        MessageBox.Show("File uploaded", "Complete!")
                    ElseIf (filelist.Length = 0) Then
                        ' A pattern that matches nothing is still reported as complete.
                        MessageBox.Show("No files found", "Complete!")
                    ElseIf filelist.Length > 1 Then
                        MessageBox.Show(filelist.Length & " Files uploaded", "Complete!")
                    End If
                Else
                    ' Example: 5 matched files with 2 failures give the message 3 Files uploaded
                    ' and 2 failed.
                    Dim NrOfFilesUploaded As Integer = filelist.Length - lstFilesNotTransfered.Count
                    Dim lst As String = ""
                    For Each i In lstFilesNotTransfered
                        lst = lst & i
                    Next
                    If NrOfFilesUploaded = 0 Then
                        MessageBox.Show("No files uploaded. Reasons listed below:" & vbCrLf & lst, "Complete")
                    ElseIf (NrOfFilesUploaded > 0) Then
                        MessageBox.Show(NrOfFilesUploaded & " Files uploaded and " & lstFilesNotTransfered.Count & " failed." & vbCrLf & "Reasons listed below:" & vbCrLf & lst, "Complete")
                    End If
                End If
            End If
        Catch ex As Exception
            If fromForm Then
                MessageBox.Show(ex.Message, "Error!")
            Else
                Console.WriteLine("Error -" & ex.Message)
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Handles the webresponse from request
    ''' </summary>
    ''' <param name="request"></param>
    ''' <param name="method"></param>
    ''' <param name="fromform"></param>
    ''' <returns>
    ''' Integer - 200 = successful. Other numbers are defined error codes
    ''' </returns>
    Private Function HandleResponse(request As WebRequest, method As String, Optional fromform As Boolean = False) As Integer
        Try
            ' returnCode starts at 200, and the status branches change it only when fromform is
            ' True; with fromform False, the outcome goes to the console and 200 is returned.
            Dim returnCode As Integer = 200
            Dim response As HttpWebResponse = request.GetResponse()
            If (response.StatusCode = HttpStatusCode.OK) Then
                If method.ToUpper() = "Download".ToUpper() OrElse method.ToUpper() = "Downloadall".ToUpper() Then

                    If DwnSingleFile Then
                        ' The name comes from Content-Disposition: attachment; filename=report.txt
                        ' splits at = into report.txt, Replace drops any ;, and GetFileName strips
                        ' any folder part so the file lands in destination. A missing header
                        ' throws, and the Catch reports it.
                        Dim fullfilename As String = IO.Path.GetFileName(response.Headers("Content-Disposition").Split("=")(1).Replace(";", ""))
                        Dim fullpath As String = IO.Path.Combine(destination, fullfilename)
                        ' An existing file with the same name in destination is replaced.
                        If IO.File.Exists(fullpath) Then IO.File.Delete(fullpath)
                        Using receiveStream As Stream = response.GetResponseStream(), fs As New FileStream(fullpath, FileMode.Create)
                            receiveStream.CopyTo(fs)
                        End Using
                        If fromform Then
                            MessageBox.Show("File downloaded: " & fullfilename, "Complete!")
                        Else
                            Console.WriteLine("File downloaded: " & fullfilename)
                        End If
                    Else
                        ' Uses the same name parsing as the single-file case.
                        Dim zipfilename As String = IO.Path.GetFileName(response.Headers("Content-Disposition").Split("=")(1).Replace(";", ""))
                        Dim fullpath As String = IO.Path.Combine(destination, zipfilename)
                        If IO.File.Exists(fullpath) Then IO.File.Delete(fullpath)
                        Using receiveStream As Stream = response.GetResponseStream(), fs As New FileStream(fullpath, FileMode.Create)
                            receiveStream.CopyTo(fs)
                        End Using

                        ' Extraction reopens the saved zip from disk, so it must run after the
                        ' Using above has closed the file stream.
                        If m_unzip Then
                            ' Files already in the destination, from an earlier unzip, are replaced.
                            Using archive As IO.Compression.ZipArchive = IO.Compression.ZipFile.OpenRead(fullpath)
                                For Each entry As IO.Compression.ZipArchiveEntry In archive.Entries
                                    ' Example: destination C:\dl with entry sub/a.txt gives
                                    ' C:\dl\sub\a.txt, while an entry ..\x.txt resolves to
                                    ' C:\x.txt and fails the check below.
                                    Dim target As String = IO.Path.GetFullPath(IO.Path.Combine(destination, entry.FullName))
                                    ' The IOException is caught below, reported, and 503 is
                                    ' returned; entries extracted before it stay on disk.
                                    If Not target.StartsWith(IO.Path.GetFullPath(destination)) Then Throw New IOException("Extracting " & entry.FullName & " would put it outside the destination")
                                    ' Creates the parent folders for nested entries; it does
                                    ' nothing when they already exist.
                                    Directory.CreateDirectory(IO.Path.GetDirectoryName(target))
                                    ' Entries with an empty Name are folder entries, so only their
                                    ' directory is created.
                                    If entry.Name <> "" Then IO.Compression.ZipFileExtensions.ExtractToFile(entry, target, True)
                                Next
                            End Using
                        End If
                        If fromform Then
                            MessageBox.Show("Zip downloaded: " & zipfilename, "Complete!")
                        Else
                            Console.WriteLine("Zip downloaded: " & zipfilename)
                        End If
                    End If
                Else
                    If fromform Then
                        returnCode = 200
                    Else
                        Console.WriteLine("File uploaded")
                    End If


                End If
            ElseIf response.StatusCode = HttpStatusCode.NoContent Then
                If fromform Then
                    returnCode = 204
                Else
                    Console.WriteLine("No file to download")
                End If
            ElseIf response.StatusCode = HttpStatusCode.NotFound Then
                If fromform Then
                    returnCode = 404
                Else
                    Console.WriteLine("Did not find host")
                End If
            ElseIf response.StatusCode = HttpStatusCode.ServiceUnavailable Then
                If fromform Then
                    returnCode = 503
                Else
                    Console.WriteLine("Error at server")
                End If
            ElseIf response.StatusCode = HttpStatusCode.BadRequest Then
                If fromform Then
                    returnCode = 400
                Else
                    Console.WriteLine("Bad request - Check your input")
                End If
            Else
                If fromform Then
                    ' Unlisted statuses pass through as their numeric value, e.g. 401 for
                    ' Unauthorized, which preformRequest reports as Error Responsecode 401.
                    returnCode = response.StatusCode
                Else
                    Console.WriteLine("Error - Responsecode " & response.StatusCode)
                End If
            End If
            ' Closing the response frees the connection for the next upload in the loop.
            response.Close()
            Return returnCode
        Catch ex As Exception
            If fromform Then
                MessageBox.Show(ex.Message, "Error!")
            Else
                Console.WriteLine("Error -" & ex.Message)
            End If
        End Try
        ' Reached only after an exception; 503 makes preformRequest list the file as Error at
        ' server.
        Return 503
    End Function

    Private Sub LinkLabel1_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles LinkLabel1.LinkClicked
        ' Opens the manual in the default browser.
        Process.Start("http://docs.example/ManualData/en/help.asp?produkt=FileTransfer&folder=filetransfer")
    End Sub
    Private Sub tbserverdir_TextChanged(sender As Object, e As EventArgs) Handles tbserverdir.TextChanged
        ' Every keystroke writes through to settings, so the next upload uses this dir without
        ' pressing Save.
        Dir = tbserverdir.Text
    End Sub
    Private Sub tbdestination_TextChanged(sender As Object, e As EventArgs) Handles tbdestination.TextChanged
        ' Keeps the download destination in settings current, whether it was typed or set by the
        ' browse dialog.
        destination = tbdestination.Text
    End Sub
    Private Sub tbfilepath_TextChanged(sender As Object, e As EventArgs) Handles tbfilepath.TextChanged
        ' Typed paths, including wildcard patterns, reach settings at once and drive the next
        ' upload.
        Path = tbfilepath.Text
    End Sub
End Class
End Namespace
