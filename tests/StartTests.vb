Public Class StartTests

    <Fact>
    Public Sub Start_MovesPastATakenPortRegistersItWithBonjourAndIsReady()
        ' Port 7000 is taken, by this listener or by whatever already holds it.
        Dim holder As New TcpListener(IPAddress.Any, 7000)
        Try
            holder.Start()
        Catch ex As SocketException
        End Try
        Try
            Using h As New FormHost(Of frmMain)
                Assert.Equal("Ready.", h.UI(Function() h.Form.tslStatus.Text))
                Assert.True(h.UI(Function() h.Form.AxQTControl1 IsNot Nothing))
                Dim reg As Bonjour.DNSSDServiceClass = Bonjour.DNSSDServiceClass.Registered.Last
                Assert.Equal(Environment.MachineName.ToLower, reg.Name)
                Assert.Equal("_airplay._tcp", reg.RegType)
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
        Using first As New FormHost(Of frmMain), second As New FormHost(Of frmMain)
            Assert.NotEqual(first.Port, second.Port)
            Dim closed As New ManualResetEvent(False)
            second.Form.BeginInvoke(New Action(Sub()
                                                   second.Form.AboutToolStripMenuItem.PerformClick()
                                                   closed.Set()
                                               End Sub))
            Dim about As AboutBox1 = Nothing
            Assert.True(second.WaitUntil(Function()
                                             about = Application.OpenForms.OfType(Of AboutBox1).FirstOrDefault
                                             Return about IsNot Nothing AndAlso about.Visible
                                         End Function))
            Assert.Contains("port " & second.Port, second.UI(Function() about.LabelPort.Text))
            second.UI(AddressOf about.OKButton.PerformClick)
            Assert.True(closed.WaitOne(5000), "OK did not close the about box")
        End Using
    End Sub

    <Fact>
    Public Sub Exit_ClosesTheWindowAndFreesThePort()
        Dim port As Integer
        Using h As New FormHost(Of frmMain)
            port = h.Port
            h.UI(AddressOf h.Form.ExitToolStripMenuItem.PerformClick)
            Assert.True(h.Form.IsDisposed)
        End Using
        Dim again As New TcpListener(IPAddress.Any, port)
        again.Start()
        again.Stop()
    End Sub

End Class
