' Handles startup by reading command-line switches into properties of a new frmMain. With no mode,
' the form becomes the main form and the app runs in a window. With a mode, the app attaches to
' the parent console, sets the path or destination from -f, cancels normal startup and runs the
' request at once. The console functions are imported from kernel32.
Namespace My

    Partial Friend Class MyApplication

        Private m_updateIfFound As Boolean = False

        ''' <summary>
        ''' With -1, AttachConsole attaches to the parent process's console, so Console output
        ''' reaches the command window that started the app.
        ''' </summary>
        Public Declare Function AttachConsole Lib "kernel32.dll" (ByVal dwProcessId As Integer) As Boolean
        Public Declare Function FreeConsole Lib "kernel32.dll" () As Boolean
        Public Declare Function AllocConsole Lib "kernel32.dll" () As Boolean

        Private Sub MyApplication_Startup(sender As Object, e As ApplicationServices.StartupEventArgs) Handles Me.Startup
            Try
                Dim mode As String = ""
                Dim filePath As String = ""
                Dim frm As New frmMain()
                Dim args As String() = Environment.GetCommandLineArgs()
                ' Each switch but -b and -z consumes the next argument by advancing i. A switch with
                ' nothing after it throws on args(i), and the inner Try swallows that. Switch names
                ' match case-insensitively, and index 0 is the executable path.
                For i As Integer = 0 To args.Length - 1
                    Try
                        If args(i).ToUpper() = "-u".ToUpper() Then
                            i = i + 1
                            frm.Username = args(i).Trim()
                        ElseIf args(i).ToUpper() = "-p".ToUpper() Then
                            i = i + 1
                            frm.Password = args(i).Trim()
                        ElseIf args(i).ToUpper() = "-h".ToUpper() Then
                            i = i + 1
                            frm.Host = args(i).Trim()
                        ElseIf args(i).ToUpper() = "-f".ToUpper() Then
                            i = i + 1
                            filePath = args(i).Trim()
                        ElseIf args(i).ToUpper() = "-m".ToUpper() Then
                            i = i + 1
                            mode = args(i)
                            ' Downloadall clears DwnSingleFile and Download sets it; any other
                            ' mode leaves it unchanged.
                            If mode.ToUpper() = "Downloadall".ToUpper() Then
                                frm.DwnSingleFile = False
                            ElseIf mode.ToUpper() = "Download".ToUpper() Then
                                frm.DwnSingleFile = True
                            End If
                        ElseIf args(i).ToUpper() = "-d".ToUpper() Then
                            i = i + 1
                            frm.Dir = args(i)
                        ElseIf args(i).ToUpper() = "-b".ToUpper() Then
                            ' -b and -z take no value, so the next argument is read as a switch.
                            frm.BasicAuth = True
                        ElseIf args(i).ToUpper() = "-z".ToUpper() Then
                            frm.Unzip = True
                        End If
                    Catch ex As Exception
                    End Try
                Next
                ' Mode stays empty when -m is absent or is the last argument with no value after
                ' it.
                If mode = "" Then
                    My.Application.MainForm = frm
                Else
                    AttachConsole(-1)
                    ' Upload uses the -f path as its source, and download modes use that path's
                    ' folder as destination, e.g. "C:\in\a.txt" gives "C:\in"; any other mode sets
                    ' both.
                    If mode.ToUpper() = "Upload".ToUpper() Then
                        frm.Path = filePath
                    ElseIf mode.ToUpper() = "Download".ToUpper() OrElse mode.ToUpper() = "Downloadall".ToUpper() Then
                        frm.destination = System.IO.Path.GetDirectoryName(filePath)
                    Else
                        frm.Path = filePath
                        frm.destination = System.IO.Path.GetDirectoryName(filePath)
                    End If
                    ' Cancelling startup ends the app once this handler returns, so the form is
                    ' never shown and preformRequest does the work here.
                    e.Cancel = True
                    frm.preformRequest(mode, False)
                End If
            Catch ex As Exception
                Console.WriteLine(ex.Message)
            Finally
                ' Runs on both paths, so the console is released whether or not a request ran.
                FreeConsole()
            End Try
        End Sub

    End Class

End Namespace
