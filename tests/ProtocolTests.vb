''' <summary>
''' Sends each AirPlay request to a fresh frmMain over loopback and checks the reply lines, the
''' status bar text and the QuickTime movie. The movie has a 600-units-per-second time scale and a
''' 36000-unit length, which the expected times and positions are worked from.
''' </summary>
Public Class ProtocolTests

    ''' <summary>
    ''' The headers end in bare LF, not CRLF. Start-Position is a fraction of the length, so 0.25 of
    ''' 36000 units gives Time 9000.
    ''' </summary>
    Friend Shared ReadOnly PlayBody As Byte() = Text.Encoding.ASCII.GetBytes( _
        "Content-Location: http://127.0.0.1/movie.mp4" & vbLf & "Start-Position: 0.25" & vbLf)

    ''' <summary>A JPEG whose red grows to the right and green downwards.</summary>
    Friend Shared Function Jpeg(ByVal width As Integer, ByVal height As Integer) As Byte()
        Dim ms As New IO.MemoryStream
        Using bm As New Bitmap(width, height)
            For x As Integer = 0 To width - 1
                For y As Integer = 0 To height - 1
                    ' Red rises from left to right and green from top to bottom, while blue stays
                    ' 200; in a 64-by-48 image, pixel (60, 40) is drawn as red 60*255\64 = 239 and
                    ' green 40*255\48 = 212.
                    bm.SetPixel(x, y, Color.FromArgb(x * 255 \ width, y * 255 \ height, 200))
                Next
            Next
            bm.Save(ms, Imaging.ImageFormat.Jpeg)
        End Using
        Return ms.ToArray
    End Function

    Private Shared Function Movie(ByVal h As FormHost(Of frmMain)) As QTOControlLib.QTMovie
        ' Read on the form's thread; Nothing while no movie is open.
        Return h.UI(Function() h.Form.AxQTControl1.Movie)
    End Function

    <Fact>
    Public Sub Reverse_SwitchesProtocols()
        Using h As New FormHost(Of frmMain)
            Dim reply As List(Of String) = h.Send("POST /reverse")
            Assert.Equal("HTTP/1.1 101 Switching Protocols", reply(0))
            Assert.StartsWith("Date: ", reply(1))
            Assert.Contains("Upgrade: PTTH/1.0", reply)
            Assert.Contains("Connection: Upgrade", reply)
            ' A zero length means no body follows, so Content-Length is the reply's last header
            ' and its last line.
            Assert.Equal("Content-Length: 0", reply.Last)
        End Using
    End Sub

    <Fact>
    Public Sub Play_LoadsTheUrlPlaysFromTheStartPositionAndMaximizes_OrGivesUpOnAUrlItCannotLoad()
        Using h As New FormHost(Of frmMain)
            ' A relative Content-Location is not an absolute URL, so no movie opens and play gives
            ' up with a status message.
            h.Send("POST /play", Text.Encoding.ASCII.GetBytes("Content-Location: movie.mp4" & vbLf & "Start-Position: 0" & vbLf))
            Assert.Equal("cannot load movie", h.UI(Function() h.Form.tslStatus.Text))

            Assert.Equal("HTTP/1.1 200 OK", h.Send("POST /play", PlayBody)(0))
            Assert.Equal("http://127.0.0.1/movie.mp4", h.UI(Function() h.Form.AxQTControl1.URL))
            Assert.Equal(1, Movie(h).Rate)
            ' 0.25 of the 36000-unit duration is Time 9000.
            Assert.Equal(CInt(0.25 * 36000), Movie(h).Time)
            Assert.Equal("started playing", h.UI(Function() h.Form.tslStatus.Text))
            ' Mono reads a maximized window's state back as Normal, so the size tells.
            Assert.True(h.WaitUntil(Function() h.Form.Width >= Screen.PrimaryScreen.WorkingArea.Width))
        End Using
    End Sub

    <Fact>
    Public Sub Scrub_SeeksAndGetScrubReportsThePlayer_OrTheCacheWhilePaused()
        Using h As New FormHost(Of frmMain)
            ' Before any play, the reported rate is 0.
            Assert.Contains("rate: 0.000000", h.Send("GET /scrub"))
            h.Send("POST /play", PlayBody)
            h.Send("POST /scrub?position=75.5")
            ' 75.5 seconds is shown as minutes and seconds, with the fraction dropped.
            Assert.Equal("scrubbing to location 01:15", h.UI(Function() h.Form.tslStatus.Text))
            ' 75.5 seconds at 600 units a second is Time 45300.
            Assert.Equal(75.5 * 600, Movie(h).Time)

            Dim reply As List(Of String) = h.Send("GET /scrub")
            ' The last three lines of the body; the duration of 60 seconds is 36000 units divided
            ' by 600.
            Assert.Equal({"duration: 60.000000", "position: 75.500000", "rate: 1.000000"}, reply.Skip(reply.Count - 3))

            h.Send("POST /rate?value=0.000000")
            ' While paused, the reply comes from the cached position: moving the movie to one
            ' second still reports the scrubbed 75.5.
            h.UI(Sub() Movie(h).Time = 600)
            Assert.Contains("position: 75.500000", h.Send("GET /scrub"))
        End Using
    End Sub

    <Fact>
    Public Sub Rate_PausesBelowOneTenthResumesAboveNineTenthsAndIgnoresTheRest()
        Using h As New FormHost(Of frmMain)
            h.Send("POST /play", PlayBody)
            h.Send("POST /scrub?position=12")
            h.Send("POST /rate?value=0.000000")
            Assert.Equal("paused playing", h.UI(Function() h.Form.tslStatus.Text))
            Assert.Equal(0, Movie(h).Rate)

            ' 0.5 is neither below 0.1 nor above 0.9, so the movie stays paused.
            h.Send("POST /rate?value=0.500000")
            Assert.Equal(0, Movie(h).Rate)

            ' Resuming seeks back to the last scrubbed position, 12 seconds or 7200 units, even
            ' though Time was moved to 0 while paused.
            h.UI(Sub() Movie(h).Time = 0)
            h.Send("POST /rate?value=1.000000")
            Assert.Equal("resumed playing", h.UI(Function() h.Form.tslStatus.Text))
            Assert.Equal(1, Movie(h).Rate)
            Assert.Equal(12 * 600, Movie(h).Time)
        End Using
    End Sub

    <Fact>
    Public Sub Stop_StopsAndMinimizes()
        Using h As New FormHost(Of frmMain)
            h.Send("POST /play", PlayBody)
            h.Send("POST /stop")
            Assert.Equal("stopped playing", h.UI(Function() h.Form.tslStatus.Text))
            Assert.Equal(0, Movie(h).Rate)
            ' Polled, since the window manager applies the minimize later.
            Assert.True(h.WaitUntil(Function() h.Form.WindowState = FormWindowState.Minimized))
        End Using
    End Sub

    <Fact>
    Public Sub Photo_IsShownUntilTheNextOtherCommand()
        Using h As New FormHost(Of frmMain)
            h.Send("PUT /photo", Jpeg(64, 48))
            Assert.Equal("showing slideshow", h.UI(Function() h.Form.tslStatus.Text))
            Assert.True(h.UI(Function() h.Form.PictureBox1.Visible))
            ' The photo takes the movie control's place.
            Assert.False(h.UI(Function() h.Form.AxQTControl1.Visible))
            Assert.Equal(New Size(64, 48), h.UI(Function() h.Form.PictureBox1.Image.Size))
            Dim pixel As Color = h.UI(Function() CType(h.Form.PictureBox1.Image, Bitmap).GetPixel(60, 40))
            ' The pixel was drawn as red 239 and green 212; the ranges allow for JPEG loss and
            ' still show the photo is not flipped or scaled.
            Assert.InRange(pixel.R, 220, 255)
            Assert.InRange(pixel.G, 190, 235)

            ' Any command other than a photo ends the slideshow: the image is dropped and the
            ' movie control shown again, even with no movie open.
            h.Send("POST /volume?volume=0.5")
            Assert.False(h.UI(Function() h.Form.PictureBox1.Visible))
            Assert.Null(h.UI(Function() h.Form.PictureBox1.Image))
            Assert.True(h.UI(Function() h.Form.AxQTControl1.Visible))
        End Using
    End Sub

    <Fact>
    Public Sub Volume_SetsTheMoviesVolume()
        Using h As New FormHost(Of frmMain)
            h.Send("POST /play", PlayBody)
            h.Send("POST /volume?volume=0.25")
            Assert.Equal(0.25F, Movie(h).AudioVolume)
        End Using
    End Sub

    <Fact>
    Public Sub OtherRequests_AreAnsweredOkAndChangeNothing()
        Using h As New FormHost(Of frmMain)
            Assert.Equal("HTTP/1.1 200 OK", h.Send("GET /server-info")(0))
            ' The status text is unchanged and no movie opens.
            Assert.Equal("Ready.", h.UI(Function() h.Form.tslStatus.Text))
            Assert.Null(Movie(h))
        End Using
    End Sub

    <Fact>
    Public Sub ClientLabel_ShowsTheConnectedClient()
        Using h As New FormHost(Of frmMain)
            ' Connecting alone, without any request, is enough for the label to show the client's
            ' address; closing the connection sets it back.
            Using client As New TcpClient("127.0.0.1", h.Port)
                Assert.True(h.WaitUntil(Function() h.Form.lblProcStatus.Text = "127.0.0.1"))
            End Using
            Assert.True(h.WaitUntil(Function() h.Form.lblProcStatus.Text = "not connected"))
        End Using
    End Sub

End Class
