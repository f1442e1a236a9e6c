''' <summary>
''' Starts frmMain through FormHost under different conditions and checks what start-up leaves
''' behind: the port and Bonjour registration, the error panel without Bonjour, the port shown in
''' the about box, and the port freed on exit. Shared state such as port 7000 and the Bonjour flag
''' is taken and then given back in Finally blocks, so a failing test does not spoil the next one.
''' </summary>
Public Class StartTests

    ''' <summary>Takes port 7000, unless something else holds it already.</summary>
    Private Shared Function Take7000() As TcpListener
        ' IPAddress.Any blocks any later bind to 7000; if Start fails because the port is already
        ' held, the port is still busy, which is all the tests need.
        Dim holder As New TcpListener(IPAddress.Any, 7000)
        Try
            holder.Start()
        Catch ex As SocketException
        End Try
        Return holder
    End Function

    <Fact>
    Public Sub Start_MovesPastATakenPortRegistersItWithBonjourAndIsReady()
        Dim holder As TcpListener = Take7000()
        Try
            Using h As New FormHost(Of frmMain)
                Assert.Equal("Ready.", h.UI(Function() h.Form.tslStatus.Text))
                Assert.True(h.UI(Function() h.Form.AxQTControl1 IsNot Nothing))
                Dim reg As Bonjour.DNSSDServiceClass = Bonjour.DNSSDServiceClass.Registered.Last
                ' The service is named after the machine, in lower case.
                Assert.Equal(Environment.MachineName.ToLower, reg.Name)
                Assert.Equal("_airplay._tcp", reg.RegType)
                ' Port 7000 is held, so the server must have moved to a higher port and still be
                ' reachable there.
                Assert.True(reg.Port > 7000)
                Using client As New TcpClient("127.0.0.1", reg.Port)
                    Assert.True(client.Connected)
                End Using
            End Using
        Finally
            holder.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub Start_WithoutBonjour_ShowsTheStagesMessage()
        ' The shared flag makes the event manager's constructor throw. It is set back in Finally,
        ' and the tests run one at a time, so no other test starts without Bonjour.
        Bonjour.DNSSDEventManagerClass.Installed = False
        Try
            Using h As New FormHost(Of frmMain)
                Assert.Equal("Error", h.UI(Function() h.Form.tslStatus.Text))
                Assert.True(h.UI(Function() h.Form.Panel1.Visible))
                Assert.Contains("Cannot find Bonjour", h.UI(Function() h.Form.lblMessage.Text))
            End Using
        Finally
            Bonjour.DNSSDEventManagerClass.Installed = True
        End Try
    End Sub

    <Fact>
    Public Sub About_ShowsThePortOfItsOwnServer()
        ' With 7000 taken the server moves on, and the about box must say where. One form only:
        ' two forms painting on two threads at once crash Mono's drawing.
        Dim holder As TcpListener = Take7000()
        Try
            Using h As New FormHost(Of frmMain)
                Assert.NotEqual(7000, h.Port)
                Dim closed As New ManualResetEvent(False)
                ' PerformClick does not return until the about box closes, so it is posted with
                ' BeginInvoke and closed is set only after it returns; WaitUntil can still run on
                ' the form's thread while the box is open.
                h.Form.BeginInvoke(New Action(Sub()
                                                  h.Form.AboutToolStripMenuItem.PerformClick()
                                                  closed.Set()
                                              End Sub))
                Dim about As AboutBox1 = Nothing
                Assert.True(h.WaitUntil(Function()
                                            about = Application.OpenForms.OfType(Of AboutBox1).FirstOrDefault
                                            Return about IsNot Nothing AndAlso about.Visible
                                        End Function))
                Assert.Contains("port " & h.Port, h.UI(Function() about.LabelPort.Text))
                h.UI(AddressOf about.OKButton.PerformClick)
                Assert.True(closed.WaitOne(5000), "OK did not close the about box")
            End Using
        Finally
            holder.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub Exit_ClosesTheWindowAndFreesThePort()
        Dim port As Integer
        Using h As New FormHost(Of frmMain)
            port = h.Port
            h.UI(AddressOf h.Form.ExitToolStripMenuItem.PerformClick)
            ' Exit closes and disposes the form before PerformClick returns.
            Assert.True(h.Form.IsDisposed)
        End Using
        ' Start throws a SocketException if the server still holds the port.
        Dim again As New TcpListener(IPAddress.Any, port)
        again.Start()
        again.Stop()
    End Sub

End Class
