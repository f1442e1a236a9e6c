''' <summary>
''' A form that runs an AirPlayServer of its own and notes the thread each event arrives on.
''' </summary>
Public Class ServerForm
    Inherits Form

    ''' <summary>
    ''' Port 0 lets the system pick a free port, which is read from Server.Port once Start has run.
    ''' </summary>
    Public WithEvents Server As New AirPlayServer(IPAddress.Loopback, 0)
    ''' <summary>
    ''' Read through h.UI, so the list is used only on the form's thread, where every handler is
    ''' expected to run.
    ''' </summary>
    Public ReadOnly EventThreads As New List(Of Integer)

    Private Sub ServerForm_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        Server.Start()
    End Sub

    Private Sub Server_GotLine(ByVal line As String) Handles Server.GotLine
        EventThreads.Add(Thread.CurrentThread.ManagedThreadId)
    End Sub

    Private Sub Server_SentLine(ByVal line As String) Handles Server.SentLine
        EventThreads.Add(Thread.CurrentThread.ManagedThreadId)
    End Sub

    Private Sub Server_Command(ByVal cmdType As AirPlayProcessor.CommandTypes, ByVal args() As Object, ByRef ret() As Object) Handles Server.Command
        EventThreads.Add(Thread.CurrentThread.ManagedThreadId)
    End Sub

    Private Sub ServerForm_FormClosed(ByVal sender As Object, ByVal e As FormClosedEventArgs) Handles MyBase.FormClosed
        Server.Shutdown()
    End Sub

End Class

Public Class ServerTests

    <Fact>
    Public Sub Server_RaisesEventsOnTheFormsThreadAndTellsWhatItIsDoing()
        Using h As New FormHost(Of ServerForm)
            ' FormHost learns a port only from a Bonjour registration, and this form makes none,
            ' so the port comes from the server.
            h.Port = h.Form.Server.Port
            Assert.True(h.Form.Server.Running)
            Using client As New TcpClient("127.0.0.1", h.Port)
                FormHost(Of ServerForm).Exchange(client, "POST /rate?value=1.000000")
                ' The connection is still open, so its processor still counts and the remote
                ' address is the client's.
                Assert.Equal(1, h.Form.Server.ActiveProcessors)
                Assert.Equal(IPAddress.Loopback, h.Form.Server.RemoteIPAddress)
            End Using
            Dim formThread As Integer = h.UI(Function() Thread.CurrentThread.ManagedThreadId)
            Dim threads As List(Of Integer) = h.UI(Function() h.Form.EventThreads.ToList)
            ' One request and its reply must give at least five events, and every one must have
            ' run on the form's thread.
            Assert.True(threads.Count >= 5, "got " & threads.Count & " events")
            Assert.All(threads, Sub(t) Assert.Equal(formThread, t))

            ' Finished processors are still dropped after clients connect while the list is walked.
            Dim sw As Diagnostics.Stopwatch = Diagnostics.Stopwatch.StartNew
            ' Four loops open and close connections for 1.5 seconds, so that new clients arrive
            ' while the server walks its processor list; afterwards every processor must be gone.
            Tasks.Parallel.For(0, 4, Sub(k)
                                         Do While sw.ElapsedMilliseconds < 1500
                                             Using c As New TcpClient("127.0.0.1", h.Port)
                                             End Using
                                         Loop
                                     End Sub)
            Assert.True(h.WaitUntil(Function() h.Form.Server.ActiveProcessors = 0), h.Form.Server.ActiveProcessors & " processors left")
        End Using
    End Sub

    <Fact>
    Public Sub SettingPort_RestartsTheRunningServerOnTheNewPort()
        Dim server As New AirPlayServer(IPAddress.Loopback, 0)
        Assert.True(server.Start())
        Dim oldPort As Integer = server.Port
        ' Binding port 0 gets a free port from the system, which is released at once for the
        ' server to take.
        Dim free As New TcpListener(IPAddress.Loopback, 0)
        free.Start()
        Dim newPort As Integer = CType(free.LocalEndpoint, IPEndPoint).Port
        free.Stop()
        Try
            ' Setting Port on a running server restarts it on the new port.
            server.Port = newPort
            Assert.Equal(newPort, server.Port)
            Assert.True(server.Running)
            Using client As New TcpClient("127.0.0.1", newPort)
                Assert.Equal("HTTP/1.1 200 OK", FormHost(Of ServerForm).Exchange(client, "GET /server-info")(0))
            End Using
            ' Nothing listens on the old port any more, so the TcpClient constructor fails to
            ' connect.
            Assert.Throws(Of SocketException)(Sub()
                                                  Dim refused As New TcpClient("127.0.0.1", oldPort)
                                              End Sub)
        Finally
            ' Shut down in Finally so a failed assertion does not leave the listener open.
            server.Shutdown()
        End Try
    End Sub

End Class
