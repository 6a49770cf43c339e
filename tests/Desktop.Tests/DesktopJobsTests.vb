<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>Jobs D1-D9 of the desktop client, through frmMain and clsSettings against the fileservice stand-in.</summary>
Public Class DesktopJobsTests
    ''' <summary>
    ''' Binding flags for reaching non-public instance members by reflection: frmMain's ToolTip1
    ''' property in D1 and LinkLabel.OnLinkClicked in D8.
    ''' </summary>
    Private Shared ReadOnly Hidden As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Instance

    <Fact>
    Public Sub D1_WindowOpensWithSavedValuesAndTooltips()
        Using server As New ServerFixture()
            Dim settings = server.Settings()
            ' These values are set on the instance that ForcedInstance returned, before the form
            ' is created, so the assertions below check what the form shows when it loads.
            settings.Filepath = Path.Combine(server.Client, "up.txt")
            settings.Dir = "inbox"
            settings.SingleFile = False
            ' The form runs on the STA thread of RunClosingMessageBoxes, so any message box it
            ' raises while loading is closed rather than blocking the test.
            RunClosingMessageBoxes(Sub()
                                       Using frm As New frmMain()
                                           frm.Show()
                                           Assert.Equal("Secure File Transfer", frm.Text)
                                           Assert.Equal(server.Url, Find(Of TextBox)(frm, "tbhost").Text)
                                           Assert.Equal("bob", Find(Of TextBox)(frm, "tbusername").Text)
                                           ' ServerFixture.Settings stores the password as base64
                                           ' of "secret", and the field is expected to show the
                                           ' plain text.
                                           Assert.Equal("secret", Find(Of TextBox)(frm, "tbpassword").Text)
                                           Assert.Equal(server.Client, Find(Of TextBox)(frm, "tbdestination").Text)
                                           Assert.Equal(settings.Filepath, Find(Of TextBox)(frm, "tbfilepath").Text)
                                           Assert.Equal("inbox", Find(Of TextBox)(frm, "tbserverdir").Text)
                                           Assert.True(Find(Of CheckBox)(frm, "cbBasic").Checked)
                                           ' SingleFile is False here, yet cbSingle is expected to
                                           ' be checked; D3 unchecks it for a one-file download
                                           ' and D4 checks it for the zip.
                                           Assert.True(Find(Of CheckBox)(frm, "cbSingle").Checked)
                                           Assert.True(Find(Of CheckBox)(frm, "cbUnzip").Enabled)
                                           ' ToolTip1 is not public, so it is read through
                                           ' reflection with the Hidden flags.
                                           Dim tips = DirectCast(GetType(frmMain).GetProperty("ToolTip1", Hidden).GetValue(frm), ToolTip)
                                           Assert.Equal("The address to the fileservice", tips.GetToolTip(Find(Of TextBox)(frm, "tbhost")))
                                       End Using
                                   End Sub)
        End Using
    End Sub

    <Fact>
    Public Sub D2_SaveStoresLoginWithThePasswordEncrypted()
        Using server As New ServerFixture()
            ' Called only to reset and point the settings; the form's fields and btnSave then
            ' overwrite them.
            server.Settings()
            RunClosingMessageBoxes(Sub()
                                       Using frm As New frmMain()
                                           frm.Show()
                                           Find(Of TextBox)(frm, "tbhost").Text = "http://127.0.0.1:1"
                                           Find(Of TextBox)(frm, "tbusername").Text = "alice"
                                           ' A password that contains a colon, the character that
                                           ' also separates user and password in a Basic
                                           ' authentication pair, must survive the save and the
                                           ' reload unchanged.
                                           Find(Of TextBox)(frm, "tbpassword").Text = "pa:ss"
                                           Find(Of CheckBox)(frm, "cbBasic").Checked = False
                                           Find(Of Button)(frm, "btnSave").PerformClick()
                                       End Using
                                   End Sub)
            ' The saved values are checked on the instance that ForcedInstance returns after the
            ' form has closed.
            Dim stored = clsSettings.ForcedInstance()
            Assert.Equal("http://127.0.0.1:1", stored.Host)
            Assert.Equal("alice", stored.Username)
            ' The stored password must not be the plain base64 form that ServerFixture.Settings
            ' writes, yet the reopened form below must still show "pa:ss".
            Assert.NotEqual(Convert.ToBase64String(Text.Encoding.UTF8.GetBytes("pa:ss")), stored.Password)
            Assert.False(stored.BasicAuth)
            RunClosingMessageBoxes(Sub()
                                       Using frm As New frmMain()
                                           frm.Show()
                                           Assert.Equal("pa:ss", Find(Of TextBox)(frm, "tbpassword").Text)
                                       End Using
                                   End Sub)
        End Using
    End Sub

    <Fact>
    Public Sub D3_DownloadSavesOneFileUnderItsServerName()
        Using server As New ServerFixture()
            server.Settings()
            File.WriteAllText(Path.Combine(server.Waiting, "report.csv"), "a;b")
            Dim messages = RunClosingMessageBoxes(Sub()
                                                      Using frm As New frmMain()
                                                          frm.Show()
                                                          ' With cbSingle unchecked, the client asks for a
                                                          ' single file (/download) and not the zip.
                                                          Find(Of CheckBox)(frm, "cbSingle").Checked = False
                                                          Find(Of Button)(frm, "btnDownload").PerformClick()
                                                      End Using
                                                  End Sub)
            ' Each captured message reads "caption: text", and exactly one box is expected.
            Assert.Equal({"Complete!: File downloaded: report.csv"}, messages)
            ' The file is saved under the name from the server's Content-Disposition header, in
            ' the Destination folder (server.Client).
            Assert.Equal("a;b", File.ReadAllText(Path.Combine(server.Client, "report.csv")))
        End Using
    End Sub

    <Fact>
    Public Sub D4_DownloadAllSavesTheZipAndUnzipsIt()
        Using server As New ServerFixture()
            server.Settings()
            File.WriteAllText(Path.Combine(server.Waiting, "one.txt"), "1")
            File.WriteAllText(Path.Combine(server.Waiting, "two.txt"), "2")
            Dim downloadAll As Action = Sub()
                                            Using frm As New frmMain()
                                                frm.Show()
                                                ' With cbSingle and cbUnzip both checked, the client
                                                ' asks /downloadall for files.zip and extracts it
                                                ' into the destination.
                                                Find(Of CheckBox)(frm, "cbSingle").Checked = True
                                                Find(Of CheckBox)(frm, "cbUnzip").Checked = True
                                                Find(Of Button)(frm, "btnDownload").PerformClick()
                                            End Using
                                        End Sub
            Assert.Equal({"Complete!: Zip downloaded: files.zip"}, RunClosingMessageBoxes(downloadAll))
            ' The zip itself stays beside the extracted files.
            Assert.True(File.Exists(Path.Combine(server.Client, "files.zip")))
            Assert.Equal("1", File.ReadAllText(Path.Combine(server.Client, "one.txt")))
            ' A second download and unzip replaces the files of the first.
            File.WriteAllText(Path.Combine(server.Waiting, "one.txt"), "1 again")
            Assert.Equal({"Complete!: Zip downloaded: files.zip"}, RunClosingMessageBoxes(downloadAll))
            ' The first download moved one.txt and two.txt to Downloaded, so the second zip holds
            ' only the new one.txt ("1 again"); two.txt keeps "2" from the first extraction, so
            ' the second unzip must not clear it.
            Assert.Equal("1 again", File.ReadAllText(Path.Combine(server.Client, "one.txt")))
            Assert.Equal("2", File.ReadAllText(Path.Combine(server.Client, "two.txt")))
        End Using
    End Sub

    <Fact>
    Public Sub D5_UploadSendsTheWildcardSetAndMovesItToSent()
        Using server As New ServerFixture()
            Dim settings = server.Settings()
            File.WriteAllText(Path.Combine(server.Client, "a.txt"), "A")
            File.WriteAllText(Path.Combine(server.Client, "b.txt"), "B")
            File.WriteAllText(Path.Combine(server.Client, "keep.log"), "L")
            settings.Filepath = Path.Combine(server.Client, "*.txt")
            settings.Dir = "inbox"
            Dim messages = RunClosingMessageBoxes(Sub()
                                                      Using frm As New frmMain()
                                                          frm.Show()
                                                          Find(Of Button)(frm, "btnUpload").PerformClick()
                                                      End Using
                                                  End Sub)
            Assert.Equal({"Complete!: 2 Files uploaded"}, messages)
            Assert.Equal("A", File.ReadAllText(Path.Combine(server.Received, "inbox", "a.txt")))
            Assert.Equal("B", File.ReadAllText(Path.Combine(server.Received, "inbox", "b.txt")))
            ' Each uploaded file is expected to move into a Sent subfolder of its own folder;
            ' keep.log, which the pattern does not match, stays in place.
            Assert.True(File.Exists(Path.Combine(server.Client, "Sent", "a.txt")))
            Assert.False(File.Exists(Path.Combine(server.Client, "a.txt")))
            Assert.True(File.Exists(Path.Combine(server.Client, "keep.log")))
        End Using
    End Sub

    <Fact>
    Public Sub D5_UploadSummaryGivesTheReasonForEachStatus()
        ' This test uses a bare listener instead of ServerFixture so that it can choose each
        ' response status; the listener checks no Authorization header.
        Dim port As Integer = FreePort()
        Dim listener As New HttpListener()
        listener.Prefixes.Add("http://127.0.0.1:" & port & "/")
        listener.Start()
        ' Each upload is answered with the status code its file name gives.
        Dim answering As New Threading.Thread(Sub()
                                                  ' The empty Catch ends the loop when listener.Close
                                                  ' below makes GetContext throw, so the background
                                                  ' thread finishes quietly.
                                                  Try
                                                      While True
                                                          Dim context = listener.GetContext()
                                                          ' The file name without its extension is taken as
                                                          ' the status code, e.g. "204.dat" → 204, giving 200,
                                                          ' 204 and 503 for the three files.
                                                          context.Response.StatusCode = CInt(Path.GetFileNameWithoutExtension(context.Request.QueryString("filename")))
                                                          context.Response.Close()
                                                      End While
                                                  Catch
                                                  End Try
                                              End Sub) With {.IsBackground = True}
        answering.Start()
        Dim folder As String = NewFolder()
        For Each code In {"200", "204", "503"}
            File.WriteAllText(Path.Combine(folder, code & ".dat"), code)
        Next
        ' No username is set because this listener ignores authentication; only the host, the
        ' empty Dir and the *.dat pattern matter here.
        Dim settings = clsSettings.ForcedInstance()
        settings.Host = "http://127.0.0.1:" & port
        settings.BasicAuth = True
        settings.Dir = ""
        settings.Filepath = Path.Combine(folder, "*.dat")
        Dim messages = RunClosingMessageBoxes(Sub()
                                                  Using frm As New frmMain()
                                                      ' The request is started directly, without showing
                                                      ' the form.
                                                      frm.preformRequest("Upload", True)
                                                  End Using
                                              End Sub)
        listener.Close()
        ' Only the last captured box is checked, which is the summary.
        Dim summary As String = messages.Last()
        ' The 200 upload counts as sent and the 204 and 503 uploads as failed, giving "1 Files
        ' uploaded and 2 failed", followed by one "name - reason" line per failure, each ending in
        ' CRLF.
        Assert.StartsWith("Complete: 1 Files uploaded and 2 failed." & vbCrLf & "Reasons listed below:" & vbCrLf, summary)
        Assert.Contains("204.dat - No file to download" & vbCrLf, summary)
        Assert.Contains("503.dat - Error at server" & vbCrLf, summary)
        ' Only the file that was accepted moves to Sent; 204.dat stays in the folder.
        Assert.True(File.Exists(Path.Combine(folder, "Sent", "200.dat")))
        Assert.True(File.Exists(Path.Combine(folder, "204.dat")))
    End Sub

    <Fact>
    Public Sub D5_UploadWithNoMatchingFileSaysSo()
        Using server As New ServerFixture()
            ' *.none matches nothing in the client folder, so no request is expected and the box
            ' reports that no files were found.
            server.Settings().Filepath = Path.Combine(server.Client, "*.none")
            Dim messages = RunClosingMessageBoxes(Sub()
                                                      Using frm As New frmMain()
                                                          frm.preformRequest("Upload", True)
                                                      End Using
                                                  End Sub)
            Assert.Equal({"Complete!: No files found"}, messages)
        End Using
    End Sub

    ''' <summary>
    ''' Lazy builds the copy once and shares it across every RunProgram call, so D6's later runs see
    ''' the FileTransfer.Config that the first run saved beside the exe.
    ''' </summary>
    Private Shared ReadOnly ProgramCopy As New Lazy(Of String)(
        Function()
            ' A copy of the built program, so that the settings it saves stay out of the build folder.
            Dim built As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "..", "002_FileTransferApp", "src", "bin", "Debug", "net48"))
            Dim copy As String = NewFolder()
            For Each builtFile In Directory.GetFiles(built)
                ' FileTransfer.Config is skipped, so the copy starts without any settings saved in
                ' the build folder.
                If Path.GetFileName(builtFile) <> "FileTransfer.Config" Then File.Copy(builtFile, Path.Combine(copy, Path.GetFileName(builtFile)))
            Next
            Return Path.Combine(copy, "FileTransferApp.exe")
        End Function)

    Private Shared Function RunProgram(ParamArray args As String()) As String
        Dim exe As String = ProgramCopy.Value
        ' The exe is run under mono, and each argument is wrapped in double quotes so a path with
        ' spaces stays one argument.
        Dim info As New ProcessStartInfo("mono", """" & exe & """ " & String.Join(" ", args.Select(Function(a) """" & a & """"))) With {
            .UseShellExecute = False, .RedirectStandardOutput = True}
        Using program As Process = Process.Start(info)
            ' Standard output is read to its end before WaitForExit, so a full output pipe cannot
            ' stall the child process while the test waits for it.
            Dim output As String = program.StandardOutput.ReadToEnd()
            program.WaitForExit()
            Return output
        End Using
    End Function

    <Fact>
    Public Sub D6_CommandLineDownloadsPrintsAndSavesTheValues()
        Using server As New ServerFixture()
            File.WriteAllText(Path.Combine(server.Waiting, "cli.txt"), "cli")
            Dim target As String = Path.Combine(server.Client, "any")
            ' The downloaded file lands in the folder of the -f path under its server name, so
            ' "any" yields server.Client/cli.txt.
            Dim output = RunProgram("-b", "-u", "bob", "-p", "secret", "-h", server.Url, "-m", "Download", "-f", target)
            Assert.Contains("File downloaded: cli.txt", output)
            Assert.Equal("cli", File.ReadAllText(Path.Combine(server.Client, "cli.txt")))
            ' The first run is expected to save the values it was given into FileTransfer.Config
            ' beside the exe copy.
            Assert.Contains(server.Url, File.ReadAllText(Path.Combine(Path.GetDirectoryName(ProgramCopy.Value), "FileTransfer.Config")))
            ' This run passes only the password and mode, relying on the host and user saved by
            ' the first run; the wrong password must produce a 401.
            output = RunProgram("-p", "wrong", "-m", "Download", "-f", target)
            Assert.Contains("Error -The remote server returned an error: (401) Unauthorized.", output)
            output = RunProgram("-p", "secret", "-m", "Download", "-f", target)
            Assert.Contains("No file to download", output)
        End Using
    End Sub

    <Fact>
    Public Sub D7_BrowseButtonsPutTheChosenPathsInFieldAndSettings()
        ' No server is needed; the test checks only the browse buttons against fresh settings.
        Dim folder As String = NewFolder()
        Dim chosen As String = Path.Combine(folder, "pick.txt")
        File.WriteAllText(chosen, "p")
        clsSettings.ForcedInstance()
        RunClosingMessageBoxes(Sub()
                                   Using frm As New frmMain()
                                       frm.Show()
                                       Find(Of Button)(frm, "btnBrowse2").PerformClick()
                                       Assert.Equal(chosen, Find(Of TextBox)(frm, "tbfilepath").Text)
                                       Assert.Equal(chosen, clsSettings.Instance().Filepath)
                                       Find(Of Button)(frm, "btnBrowse1").PerformClick()
                                       ' The folder dialog picks its first tree node, whatever
                                       ' path that is, so the test asserts only that a path was
                                       ' chosen and that it matches the settings.
                                       Assert.NotEqual("", Find(Of TextBox)(frm, "tbdestination").Text)
                                       Assert.Equal(Find(Of TextBox)(frm, "tbdestination").Text, clsSettings.Instance().Destination)
                                   End Using
                               End Sub,
                               Sub(dialog)
                                   ' The file dialog takes the typed name; the folder dialog takes its first selection.
                                   Dim buttons = FindAll(Of Button)(dialog)
                                   ' The file dialog is recognised by a button whose text, with
                                   ' the & access-key markers removed, is "Open"; any other modal
                                   ' form is treated as the folder dialog.
                                   If buttons.Any(Function(b) b.Text.Replace("&", "") = "Open") Then
                                       ' The editable (DropDown style) combo box is taken as the
                                       ' file name field.
                                       FindAll(Of ComboBox)(dialog).First(Function(c) c.DropDownStyle = ComboBoxStyle.DropDown).Text = chosen
                                       buttons.First(Function(b) b.Text.Replace("&", "") = "Open").PerformClick()
                                   Else
                                       ' Single throws unless the folder dialog holds exactly one
                                       ' TreeView.
                                       Dim tree = FindAll(Of TreeView)(dialog).Single()
                                       tree.SelectedNode = tree.Nodes(0)
                                       buttons.First(Function(b) b.Text = "OK").PerformClick()
                                   End If
                               End Sub)
    End Sub

    ''' <summary>
    ''' Searches depth-first through every nested level; the parent control itself is never
    ''' included.
    ''' </summary>
    Private Shared Function FindAll(Of T As Control)(parent As Control) As List(Of T)
        Dim found As New List(Of T)
        For Each child As Control In parent.Controls
            If TypeOf child Is T Then found.Add(DirectCast(child, T))
            found.AddRange(FindAll(Of T)(child))
        Next
        Return found
    End Function

    <Fact>
    Public Sub D8_ManualLinkOpensTheManualAddress()
        ' Mono's shell execute on Linux runs an address as a program path relative to the working
        ' folder before it looks for an opener; a recorder placed there shows what was started.
        Const manual As String = "http://docs.example/ManualData/en/help.asp?produkt=FileTransfer&folder=filetransfer"
        ' The recorder's path is the address with "//" collapsed to "/", joined onto the working
        ' folder, e.g.
        ' CurrentDirectory/http:/docs.example/ManualData/en/help.asp?produkt=FileTransfer&folder=filetransfer.
        Dim recorder As String = Path.Combine(Environment.CurrentDirectory, manual.Replace("//", "/"))
        Dim record As String = Path.Combine(NewFolder(), "opened.txt")
        Directory.CreateDirectory(Path.GetDirectoryName(recorder))
        ' The script writes $0, the path it was started as, into the record file.
        File.WriteAllText(recorder, "#!/bin/sh" & vbLf & "echo ""$0"" > """ & record & """" & vbLf)
        ' Without the execute bit the recorder could not be started as a program.
        Process.Start("chmod", "+x """ & recorder & """").WaitForExit()
        clsSettings.ForcedInstance()
        RunClosingMessageBoxes(Sub()
                                   Using frm As New frmMain()
                                       frm.Show()
                                       Dim link = Find(Of LinkLabel)(frm, "LinkLabel1")
                                       ' OnLinkClicked is invoked with the first link, which
                                       ' raises LinkClicked the way a user click would.
                                       GetType(LinkLabel).GetMethod("OnLinkClicked", Hidden).Invoke(link, {New LinkLabelLinkClickedEventArgs(link.Links(0))})
                                   End Using
                               End Sub)
        ' The opened process runs on its own, so the test polls up to 50 times at 100 ms, about 5
        ' seconds, for the record to appear.
        For wait = 1 To 50
            If File.Exists(record) AndAlso File.ReadAllText(record) <> "" Then Exit For
            Threading.Thread.Sleep(100)
        Next
        ' Only the end is compared, because $0 carries the working folder in front of the address.
        Assert.EndsWith("help.asp?produkt=FileTransfer&folder=filetransfer", File.ReadAllText(record).Trim())
    End Sub

    <Fact>
    Public Sub D9_SettingsFileIsRecoveredAndMovedFromTheOldLocation()
        Dim broken As String = Path.Combine(clsTraceLog.AppDataPath(), "Broken.Config")
        ' Truncated XML. IsoStoreSettings is expected to give the default "none" instead of
        ' failing, then accept a write that a new instance can read back after Flush.
        File.WriteAllText(broken, "<settings><Host value=")
        Dim recovered As New IsoStoreSettings("Broken.Config")
        Assert.Equal("none", recovered.ReadSetting("Host", "none"))
        recovered.WriteSetting("Host", "h")
        recovered.Flush()
        Assert.Equal("h", New IsoStoreSettings("Broken.Config").ReadSetting("Host"))

        Dim oldFolder As String = clsTraceLog.OldAppDataPath()
        Directory.CreateDirectory(oldFolder)
        Dim oldFile As String = Path.Combine(oldFolder, "Moved.Config")
        Dim newFile As String = Path.Combine(clsTraceLog.AppDataPath(), "Moved.Config")
        ' File.Delete does nothing when the file is missing; clearing the new location makes the
        ' move from the old folder start fresh.
        File.Delete(newFile)
        File.WriteAllText(oldFile, "<settings><Host value=""old"" /></settings>")
        ' The first read is expected to move Moved.Config from the old folder to the new one.
        Assert.Equal("old", New IsoStoreSettings("Moved.Config").ReadSetting("Host"))
        Assert.False(File.Exists(oldFile))
        ' With the new file already in place, a file reappearing in the old folder is expected to
        ' be removed without replacing it, so "old" is read rather than "older".
        File.WriteAllText(oldFile, "<settings><Host value=""older"" /></settings>")
        Assert.Equal("old", New IsoStoreSettings("Moved.Config").ReadSetting("Host"))
        Assert.False(File.Exists(oldFile))
    End Sub

    <Fact>
    Public Sub D9_ALogInASubfolderRollsOverBesideItself()
        ' The folder is joined straight onto the program folder, which the test runner gives without a closing separator.
        Dim folder As String = clsTraceLog.AppDataPath() & "/sub"
        Directory.CreateDirectory(folder)
        ' Removes any DebugLogOld.txt left by an earlier run; Delete is a no-op when it is absent.
        File.Delete(Path.Combine(folder, "DebugLogOld.txt"))
        ' DebugLog.txt is filled with 10,000,001 characters; the assertions below expect LogError
        ' to roll it over into DebugLogOld.txt.
        File.WriteAllText(Path.Combine(folder, "DebugLog.txt"), New String("x"c, 10000001))
        ' "/sub/" is the subfolder argument, appended to the program folder to give the folder
        ' created above.
        clsTraceLog.LogError("last entry", "stack", "/sub/")
        Assert.Contains("last entry", File.ReadAllText(Path.Combine(folder, "DebugLogOld.txt")))
        Assert.False(File.Exists(Path.Combine(folder, "DebugLog.txt")))
    End Sub
End Class
