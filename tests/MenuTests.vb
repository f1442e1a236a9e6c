''' <summary>
''' Drives frmMain through FormHost, clicking its menu items on the form's thread and sending
''' AirPlay requests over loopback, then checks the window state, which player holds the movie and
''' how the movie or photo is laid out. Each test opens its own form. Most effects are checked as
''' soon as Send returns, while changes the window manager applies later are polled with WaitUntil.
''' </summary>
Public Class MenuTests

    <Fact>
    Public Sub AutoOptionsUnchecked_PlayOnlyRestoresAndStopLeavesTheWindow()
        Using h As New FormHost(Of frmMain)
            ' Clicking turns auto full screen off, so the later play must restore the window
            ' rather than maximize it.
            h.UI(AddressOf h.Form.AutoFullScreenToolStripMenuItem.PerformClick)
            h.Send("POST /play", ProtocolTests.PlayBody)
            h.Send("POST /stop")
            ' With only auto full screen off, stop still minimizes; this minimized window is what
            ' the second play has to restore.
            Assert.True(h.WaitUntil(Function() h.Form.WindowState = FormWindowState.Minimized))
            h.UI(AddressOf h.Form.AutoMinimizeToolStripMenuItem.PerformClick)

            h.Send("POST /play", ProtocolTests.PlayBody)
            Assert.True(h.WaitUntil(Function() h.Form.WindowState = FormWindowState.Normal))
            h.Send("POST /stop")
            ' Gives a minimize that stop might still cause time to happen before the state is
            ' read.
            Thread.Sleep(500)
            Assert.Equal(FormWindowState.Normal, h.UI(Function() h.Form.WindowState))
            ' The width is checked because a maximized window can read back as Normal.
            Assert.True(h.UI(Function() h.Form.Width < Screen.PrimaryScreen.WorkingArea.Width), "maximized")
        End Using
    End Sub

    <Fact>
    Public Sub PreferWindowsMediaPlayer_GoesOnWithThePlayingMovieAndTakesLaterCommands()
        Using h As New FormHost(Of frmMain)
            h.Send("POST /play", ProtocolTests.PlayBody)
            ' The position is in seconds and must carry over to the other player.
            h.Send("POST /scrub?position=30")
            h.UI(AddressOf h.Form.PreferToolStripMenuItem.PerformClick)

            ' The QuickTime control field is cleared and the menu item hidden, so the switch can
            ' only be made once.
            Assert.Null(h.UI(Function() h.Form.AxQTControl1))
            Assert.False(h.UI(Function() h.Form.PreferToolStripMenuItem.Available))
            Dim wmp As AxWMPLib.AxWindowsMediaPlayer = h.UI(Function() h.Form.AxWindowsMediaPlayer1)
            Assert.Equal("http://127.0.0.1/movie.mp4", wmp.URL)
            Assert.Equal(30.0, wmp.Ctlcontrols.currentPosition)
            Assert.Equal(WMPLib.WMPPlayState.wmppsPlaying, wmp.playState)

            h.Send("POST /rate?value=0.000000")
            Assert.Equal(WMPLib.WMPPlayState.wmppsPaused, wmp.playState)
            h.Send("POST /scrub?position=40")
            Assert.Equal(40.0, wmp.Ctlcontrols.currentPosition)
            Assert.Contains("position: 40.000000", h.Send("GET /scrub"))
            h.Send("POST /stop")
            Assert.Equal(WMPLib.WMPPlayState.wmppsStopped, wmp.playState)
            Assert.Contains("rate: 0.000000", h.Send("GET /scrub"))

            h.Send("POST /play", ProtocolTests.PlayBody)
            ' Start-Position is a fraction of the length: 0.25 of the 60-second media puts the
            ' player at 15 seconds.
            Assert.Equal(0.25 * 60, wmp.Ctlcontrols.currentPosition)
        End Using
    End Sub

    <Fact>
    Public Sub PreferWindowsMediaPlayer_WithNothingPlaying_PlaysNothing()
        Using h As New FormHost(Of frmMain)
            h.UI(AddressOf h.Form.PreferToolStripMenuItem.PerformClick)
            Assert.Null(h.UI(Function() h.Form.AxQTControl1))
            Assert.Equal(String.Empty, h.UI(Function() h.Form.AxWindowsMediaPlayer1.URL))
            ' With no movie to carry over, the player gets no URL and does not start.
            Assert.NotEqual(WMPLib.WMPPlayState.wmppsPlaying, h.UI(Function() h.Form.AxWindowsMediaPlayer1.playState))
        End Using
    End Sub

    ''' <summary>
    ''' Gives the window a wide and then a tall client area; each time the control must fill the
    ''' panel's width or height, keep its ratio and be centred.
    ''' </summary>
    Private Shared Sub AssertStaysFittedAndCentred(ByVal h As FormHost(Of frmMain), ByVal control As Func(Of Control), ByVal ratio As Double, ByVal ioff As Integer)
        ' The first size is wide and the second tall, so the control must fill the width once and
        ' the height once.
        For Each size As Size In {New Size(900, 300), New Size(400, 600)}
            h.UI(Sub() h.Form.ClientSize = size)
            ' The window manager's resize can come in after the size is set: wait for the layout.
            Assert.True(h.WaitUntil(Function() h.Form.ClientSize = size AndAlso
                                        (control().Width = h.Form.Panel2.Width OrElse control().Height = h.Form.Panel2.Height)), "fills neither the width nor the height")
            h.UI(Sub()
                     Dim c As Control = control()
                     Dim panel As Control = h.Form.Panel2
                     ' The ratio leaves out ioff pixels of height; the 2% margin allows for whole
                     ' pixels, so 1280/720 ≈ 1.778 may lie between about 1.742 and 1.813.
                     Assert.InRange((c.Width) / (c.Height - ioff), ratio * 0.98, ratio * 1.02)
                     ' Centred means half the spare width on the left, give or take one pixel for
                     ' integer halving: a 600-wide control in a 900-wide panel needs Left from 149
                     ' to 151.
                     Assert.InRange(c.Left, (panel.Width - c.Width) \ 2 - 1, (panel.Width - c.Width) \ 2 + 1)
                     Assert.InRange(c.Top, (panel.Height - c.Height) \ 2 - 1, (panel.Height - c.Height) \ 2 + 1)
                 End Sub)
        Next
    End Sub

    <Fact>
    Public Sub Resizing_KeepsTheMovieAndThePictureFittedAndCentred()
        Using h As New FormHost(Of frmMain)
            ' Auto full screen is turned off so that play does not maximize the window and undo
            ' the sizes set below.
            h.UI(AddressOf h.Form.AutoFullScreenToolStripMenuItem.PerformClick)
            h.Send("POST /play", ProtocolTests.PlayBody)
            AssertStaysFittedAndCentred(h, Function() h.Form.AxQTControl1, 1280 / 720, 16)

            ' A 300-by-100 photo, so the picture box must keep a 3:1 ratio with no offset.
            h.Send("PUT /photo", ProtocolTests.Jpeg(300, 100))
            AssertStaysFittedAndCentred(h, Function() h.Form.PictureBox1, 3.0, 0)
        End Using
    End Sub

End Class
