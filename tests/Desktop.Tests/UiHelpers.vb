''' <summary>Runs desktop client code on a UI thread and closes the message boxes it opens.</summary>
Public Module UiHelpers
    ''' <summary>Runs action on a new STA thread; each message box it shows is closed and its caption and text returned.</summary>
    Public Function RunClosingMessageBoxes(action As Action, Optional onDialog As Action(Of Form) = Nothing) As List(Of String)
        ' The list is filled on the UI thread and read only after Join, so the two threads never
        ' touch it at the same time.
        Dim messages As New List(Of String)
        ' An exception on the UI thread is kept here and rethrown after Join, so it fails the test
        ' on the calling thread.
        Dim failure As Exception = Nothing
        Dim uiThread As New Thread(Sub()
                                       ' A Forms timer ticks through this thread's message loop; a
                                       ' modal box runs its own loop, so ticks still arrive while
                                       ' action is blocked showing it.
                                       Dim closer As New System.Windows.Forms.Timer() With {.Interval = 100}
                                       AddHandler closer.Tick, Sub()
                                                                   ' The open forms are copied first, because closing
                                                                   ' one changes Application.OpenForms during the loop.
                                                                   For Each openForm As Form In New List(Of Form)(Application.OpenForms.OfType(Of Form)())
                                                                       ' The message box is recognised by its form type
                                                                       ' name, and its text is read from the private
                                                                       ' msgbox_text field by reflection.
                                                                       If openForm.Modal AndAlso openForm.GetType().Name = "MessageBoxForm" Then
                                                                           Dim text = openForm.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(openForm)
                                                                           messages.Add(openForm.Text & ": " & CStr(text))
                                                                           openForm.Close()
                                                                       ElseIf openForm.Modal AndAlso onDialog IsNot Nothing Then
                                                                           onDialog(openForm)
                                                                       End If
                                                                   Next
                                                               End Sub
                                       closer.Start()
                                       Try
                                           action()
                                       Catch ex As Exception
                                           failure = ex
                                       End Try
                                       ' Boxes opened after action returns are no longer closed.
                                       closer.Stop()
                                   End Sub)
        ' Windows Forms dialogs need a single-threaded apartment.
        uiThread.SetApartmentState(ApartmentState.STA)
        uiThread.Start()
        uiThread.Join()
        If failure IsNot Nothing Then Throw New Exception("UI action failed", failure)
        Return messages
    End Function

    Public Function Find(Of T As Control)(form As Form, name As String) As T
        ' Searches all nested controls; Single throws unless exactly one control has that name.
        Return DirectCast(form.Controls.Find(name, True).Single(), T)
    End Function

    Public Function FreePort() As Integer
        ' Port 0 lets the system choose a free loopback port; the probe is stopped so the caller
        ' can bind that port.
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Dim port As Integer = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
        Return port
    End Function

    Public Function NewFolder() As String
        ' The "N" format gives 32 hex digits with no dashes, a new folder name for each call.
        Dim folder As String = Path.Combine(Path.GetTempPath(), "ftdesk-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        Return folder
    End Function
End Module

''' <summary>The fileservice stand-in on a free port, with its own folders and a client folder.</summary>
Public Class ServerFixture
    Implements IDisposable
    ''' <summary>
    ''' Field initializers run before the constructor body, so Root already exists when Waiting,
    ''' Received and Client are built from it; New creates those three folders.
    ''' </summary>
    Public ReadOnly Root As String = NewFolder()
    Public ReadOnly Waiting As String = Path.Combine(Root, "waiting")
    Public ReadOnly Received As String = Path.Combine(Root, "received")
    Public ReadOnly Client As String = Path.Combine(Root, "client")
    Public ReadOnly Url As String
    Private ReadOnly m_host As FileService.FileServiceHost

    Public Sub New()
        Directory.CreateDirectory(Waiting)
        Directory.CreateDirectory(Received)
        Directory.CreateDirectory(Client)
        Dim port As Integer = FreePort()
        Url = "http://127.0.0.1:" & port
        ' The login bob/secret must match what Settings writes into the client below.
        m_host = New FileService.FileServiceHost(port, "bob", "secret", Waiting, Received)
        m_host.Start()
    End Sub

    ''' <summary>Points the client's settings at this server with the right login.</summary>
    Public Function Settings() As clsSettings
        Dim current As clsSettings = clsSettings.ForcedInstance()
        current.Host = Url
        current.Username = "bob"
        ' The password is stored as base64 of the UTF-8 text "secret", which D1 expects the form
        ' to show decoded.
        current.Password = Convert.ToBase64String(Text.Encoding.UTF8.GetBytes("secret"))
        current.BasicAuth = True
        current.Destination = Client
        current.Dir = ""
        Return current
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        m_host.Stop()
    End Sub
End Class
