' Runs an AirPlay receiver window. On load it starts an AirPlayServer on the first port from 7000
' upward whose Start succeeds, advertises that port through Bonjour as "_airplay._tcp", and
' creates a QuickTime ActiveX player, falling back to Windows Media Player if that fails. The
' server's Command event drives all playback: mPlayerMode routes each command to whichever player
' exists, and pictures go to PictureBox1 instead. The mLast fields keep playback state between
' commands, so status queries, resumes and a player switch still have a position when the player
' cannot supply one. RedoLayout scales and centres the QuickTime control and the picture box to
' the panel while keeping their aspect ratio.
Imports System.Threading

Public Class frmMain

    Enum PlayerMode
        None
        QuickTime
        WindowsMediaPlayer
    End Enum
    ''' <summary>
    ''' Selects which ActiveX control every playback command goes to. It is None while loading,
    ''' until either QuickTime or the Windows Media Player fallback has been created, and while
    ''' Prefer Windows Media Player replaces one with the other.
    ''' </summary>
    Dim mPlayerMode As PlayerMode = PlayerMode.None

    ''' <summary>
    ''' Receives the Bonjour callbacks; it is passed to Register, so a failed registration arrives
    ''' at MyEventManager_OperationFailed.
    ''' </summary>
    Public WithEvents MyEventManager As Bonjour.DNSSDEventManager

    ''' <summary>
    ''' Creates the registration in frmMain_Load; m_registrar holds the service handle that Register
    ''' returns.
    ''' </summary>
    Dim m_service As Bonjour.DNSSDService
    Dim m_registrar As Bonjour.DNSSDService
    Dim m_browser As Bonjour.DNSSDService
    Dim m_resolver As Bonjour.DNSSDService
    ''' <summary>
    ''' The port that Start actually succeeded on, which is advertised through Bonjour and shown in
    ''' the About box.
    ''' </summary>
    Dim m_port As Integer

    ''' <summary>
    ''' Declared WithEvents so the Command, GotLine and SentLine handlers below are wired to it; it
    ''' is shut down when the form closes.
    ''' </summary>
    WithEvents m_APServer As AirPlayServer


    ''' <summary>
    ''' Last playback state in seconds, returned for cmGetScrub. mLastPosition is also set by
    ''' cmPlay and cmSetScrub, and resuming or switching players seeks back to it.
    ''' </summary>
    Dim mLastDuration As Double
    Dim mLastPosition As Double
    Dim mLastRate As Double

    Public Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

        Threading.Thread.CurrentThread.Name = "UIThread"
    End Sub

    ''' <summary>
    ''' Create a Windows Media Player if the Quicktime player is not available. 
    ''' </summary>
    Private Sub AddWMP()
        AxWindowsMediaPlayer1 = New AxWMPLib.AxWindowsMediaPlayer
        ' BeginInit and EndInit bracket the property setup, as designer code does for ActiveX
        ' controls.
        CType(Me.AxWindowsMediaPlayer1, System.ComponentModel.ISupportInitialize).BeginInit()
        '
        'AxWindowsMediaPlayer1
        '
        Me.AxWindowsMediaPlayer1.Enabled = True
        Me.AxWindowsMediaPlayer1.Name = "AxWindowsMediaPlayer1"
        Me.AxWindowsMediaPlayer1.TabIndex = 4
        Me.AxWindowsMediaPlayer1.Dock = DockStyle.Fill

        Panel2.Controls.Add(Me.AxWindowsMediaPlayer1)

        CType(Me.AxWindowsMediaPlayer1, System.ComponentModel.ISupportInitialize).EndInit()

        ' The mode is set only after the control is in Panel2, so no command reaches a player that
        ' is not yet on the form.
        mPlayerMode = PlayerMode.WindowsMediaPlayer
        ' With Windows Media Player in use there is nothing left to switch to, so the switch menu
        ' item is hidden.
        Me.PreferToolStripMenuItem.Visible = False
    End Sub
    ''' <summary>
    ''' Initialization:
    ''' 1) Register Bonjour service
    ''' 2) Create the QT control
    ''' 3) Start the AirPlayServer
    ''' </summary>
    Private Sub frmMain_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Me.Text = "AirMediaPlayer"

        ' errMessage is reassigned before each step, so the outer Catch reports the step that was
        ' running when the exception was thrown.
        Dim errMessage As String = "(unknown)"
        Try

            errMessage = "Cannot find Bonjour. Please install Bonjour." & _
                ControlChars.NewLine & "If you have already installed Bonjour, try uninstalling it and the reinstalling it again."
            ' The message set just above names Bonjour as the cause if these Bonjour objects
            ' cannot be created.
            Me.MyEventManager = New Bonjour.DNSSDEventManagerClass()
            m_service = New Bonjour.DNSSDServiceClass

            errMessage = "Cannot start AirPlay server."


            m_port = 7000
            ' IPAddress.Any lets the server accept connections on every local interface.
            m_APServer = New AirPlayServer(Net.IPAddress.Any, m_port)


            Dim success As Boolean = False
            ' Tries successive ports until Start returns True. For example, if 7000 fails and 7001
            ' succeeds, m_port ends at 7001.
            Do
                m_APServer.Port = m_port
                success = m_APServer.Start()
                If Not success Then
                    m_port += 1
                End If
            Loop Until success


            ' Reads the port back from the server, so the value advertised below is the one the
            ' server holds.
            m_port = m_APServer.Port

            errMessage = "Cannot advertise AirPlay service with Bonjour."

            Dim record As Bonjour.TXTRecord = Nothing
            ' Registers under the lowercased machine name with flags 0, interface 0 and Nothing
            ' for domain and host. The TXT record is Nothing.
            Me.m_registrar = Me.m_service.Register(Nothing, 0, Environment.MachineName.ToLower, "_airplay._tcp", Nothing, Nothing, m_port, record, MyEventManager)

            errMessage = "Cannot create QuickTime player." & _
                ControlChars.NewLine & "Please install the latest version of QuickTime."
            mPlayerMode = PlayerMode.None
            ' This inner Try catches a QuickTime creation failure, so it never reaches the outer
            ' Catch. The mode stays None and Windows Media Player is tried next.
            Try
                Me.AxQTControl1 = New AxQTOControlLib.AxQTControl
                Me.AxQTControl1.SuspendLayout()
                '
                'AxQTControl1
                '
                Me.AxQTControl1.Enabled = True
                ' This fixed starting position and size is replaced by RedoLayout once a movie has
                ' been loaded.
                Me.AxQTControl1.Location = New System.Drawing.Point(193, 73)
                Me.AxQTControl1.Name = "AxQTControl1"
                Me.AxQTControl1.Size = New System.Drawing.Size(800, 800)
                Me.AxQTControl1.TabIndex = 4
                Panel2.Controls.Add(Me.AxQTControl1)
                Me.AxQTControl1.ResumeLayout()

                mPlayerMode = PlayerMode.QuickTime

            Catch ex As Exception
                mPlayerMode = PlayerMode.None
            End Try

            If mPlayerMode = PlayerMode.None Then
                ' From here on, this message is shown only if AddWMP itself throws.
                errMessage = "Could not create neither a QuickTime object, nor a Windows Media Player object."
                AddWMP()
            End If

            ' Panel2 holds the players and the picture box, while Panel1 holds the error message
            ' shown by the Catch below.
            Panel2.Visible = True
            Panel1.Visible = False
            tslStatus.Text = "Ready."
        Catch ex As Exception
            Panel2.Visible = False
            Panel1.Visible = True
            tslStatus.Text = "Error"
            lblMessage.Text = "An error occurred during intialization." & ControlChars.NewLine & errMessage & ControlChars.NewLine & ControlChars.NewLine & ex.Message
        End Try

    End Sub


    Private Sub frmMain_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles MyBase.FormClosed
        If (Not m_APServer Is Nothing) Then
            ' Stops the server when the window closes, if loading got as far as creating it.
            m_APServer.Shutdown()
        End If
    End Sub

    Public Sub MyEventManager_ServiceRegistered(ByVal registrar As Bonjour.DNSSDService, ByVal flags As Bonjour.DNSSDFlags, ByVal name As String, ByVal regType As String, ByVal domain As String) Handles MyEventManager.ServiceRegistered
    End Sub

    Public Sub MyEventManager_ServiceFound(ByVal browser As Bonjour.DNSSDService, ByVal flags As Bonjour.DNSSDFlags, ByVal ifIndex As UInteger, ByVal serviceName As String, ByVal regtype As String, ByVal domain As String) Handles MyEventManager.ServiceFound
    End Sub

    Public Sub MyEventManager_ServiceLost(ByVal browser As Bonjour.DNSSDService, ByVal flags As Bonjour.DNSSDFlags, ByVal ifIndex As UInteger, ByVal serviceName As String, ByVal regtype As String, ByVal domain As String) Handles MyEventManager.ServiceLost
    End Sub

    Public Sub MyEventManager_ServiceResolved(ByVal resolver As Bonjour.DNSSDService, ByVal flags As Bonjour.DNSSDFlags, ByVal ifIndex As UInteger, ByVal fullname As String, ByVal hostname As String, ByVal port As UShort, ByVal record As Bonjour.TXTRecord) Handles MyEventManager.ServiceResolved
    End Sub

    Public Sub MyEventManager_QueryAnswered(ByVal resolver As Bonjour.DNSSDService, ByVal flags As Bonjour.DNSSDFlags, ByVal ifIndex As UInteger, ByVal fullName As String, ByVal rrtype As Bonjour.DNSSDRRType, ByVal rrclass As Bonjour.DNSSDRRClass, ByVal rdata As Object, ByVal ttl As UInteger) Handles MyEventManager.QueryAnswered
    End Sub

    Public Sub MyEventManager_OperationFailed(ByVal registrar As Bonjour.DNSSDService, ByVal errorCode As Bonjour.DNSSDError) Handles MyEventManager.OperationFailed
        ' Shows the numeric Bonjour error code, for example when registering the AirPlay service
        ' fails.
        MessageBox.Show("Operation failed error code: " & errorCode)
    End Sub

    ''' <summary>
    ''' Seeks to a position in seconds. QuickTime counts time in TimeScale units per second, so 12.5
    ''' s with a TimeScale of 600 becomes Time 7500. Windows Media Player takes seconds directly.
    ''' With mode None, nothing happens.
    ''' </summary>
    Private Sub ScrubTo(ByVal newPosition As Double)
        Select Case mPlayerMode
            Case PlayerMode.QuickTime
                If AxQTControl1.Movie Is Nothing Then
                    Return
                End If
                Try
                    AxQTControl1.Movie.Time = CInt(newPosition * AxQTControl1.Movie.TimeScale)
                Catch ex As Exception
                End Try

            Case PlayerMode.WindowsMediaPlayer
                AxWindowsMediaPlayer1.Ctlcontrols.currentPosition = newPosition

        End Select

    End Sub

    ''' <summary>
    ''' This function is used to connect the incoming events with the appropriate action
    ''' Basically, this takes care of all playback. 
    ''' </summary>
    ''' <param name="cmdType"></param>
    ''' <param name="args"></param>
    ''' <param name="ret"></param>
    ''' <remarks></remarks>
    Private Sub m_APServer_Command(ByVal cmdType As AirPlayProcessor.CommandTypes, ByVal args() As Object, ByRef ret() As Object) Handles m_APServer.Command
        ' Every command except cmPicture hides and clears a shown picture and makes the active
        ' player visible again. This undoes what cmPicture does.
        If cmdType <> AirPlayProcessor.CommandTypes.cmPicture Then
            If PictureBox1.Visible Then
                PictureBox1.Visible = False
                PictureBox1.Image = Nothing
            End If

            Select Case mPlayerMode
                Case PlayerMode.QuickTime
                    If Not AxQTControl1.Visible Then
                        AxQTControl1.Visible = True
                    End If

                Case PlayerMode.WindowsMediaPlayer
                    If Not AxWindowsMediaPlayer1.Visible Then
                        AxWindowsMediaPlayer1.Visible = True
                    End If
            End Select
        End If

        Select Case cmdType
            Case AirPlayProcessor.CommandTypes.cmPlay
                tslStatus.Text = "loading movie ..."
                ' For cmPlay, args(0) is the media URL and args(1) the start position as a
                ' fraction of the length.
                Dim url As String = args(0)
                Dim position As Double = args(1)
                Select Case mPlayerMode
                    Case PlayerMode.QuickTime
                        ' The movie is reloaded only when the URL differs. The URL is cleared
                        ' first, so the old movie is dropped before the new one loads.
                        If url <> AxQTControl1.URL Then
                            AxQTControl1.URL = String.Empty
                            AxQTControl1.URL = url
                            ' Waits until QuickTime has created the movie, for ten seconds at
                            ' most. DoEvents keeps the message queue running meanwhile, so timer
                            ' ticks and other UI events can run inside this handler.
                            Dim loading As Diagnostics.Stopwatch = Diagnostics.Stopwatch.StartNew
                            Do While AxQTControl1.Movie Is Nothing AndAlso loading.ElapsedMilliseconds < 10000
                                Thread.Sleep(50)
                                Application.DoEvents()
                            Loop
                        End If
                        ' Covers both a load that timed out and a URL that QuickTime could not
                        ' open. The method returns early, leaving the window state unchanged.
                        If AxQTControl1.Movie Is Nothing Then
                            tslStatus.Text = "cannot load movie"
                            Return
                        End If
                        ' Runs now that a movie exists, because RedoLayout needs the movie's
                        ' NaturalRect.
                        RedoLayout()

                        ' Start-Position is a fraction of the movie's length.
                        mLastPosition = position * AxQTControl1.Movie.Duration / AxQTControl1.Movie.TimeScale
                        ' Example: a fraction of 0.25 of a movie with Duration 72000 and TimeScale
                        ' 600 gives 0.25 × 72000 / 600 = 30 seconds. ScrubTo turns that back into
                        ' Time 18000.
                        ScrubTo(mLastPosition)
                        AxQTControl1.Movie.Play()
                    Case PlayerMode.WindowsMediaPlayer
                        AxWindowsMediaPlayer1.URL = url
                        AxWindowsMediaPlayer1.stretchToFit = True

                        ' Start-Position is a fraction of the medium's length.
                        mLastPosition = position * AxWindowsMediaPlayer1.currentMedia.duration
                        AxWindowsMediaPlayer1.Ctlcontrols.currentPosition = mLastPosition
                End Select
                ' Shows the window again, or maximizes it, depending on Auto Full Screen.
                restoreWindow()
                tslStatus.Text = "started playing"

            Case AirPlayProcessor.CommandTypes.cmStop
                tslStatus.Text = "stopped playing"
                Select Case mPlayerMode
                    Case PlayerMode.QuickTime
                        If Not AxQTControl1.Movie Is Nothing Then
                            AxQTControl1.Movie.Stop()
                        End If
                    Case PlayerMode.WindowsMediaPlayer
                        AxWindowsMediaPlayer1.Ctlcontrols.stop()
                End Select
                ' Minimizes the window only if Auto Minimize is checked.
                minimizeWindow()

            ' Fills ret(0..2) with duration, position and rate. While QuickTime is paused or
            ' Windows Media Player is stopped, or before either has a movie, the previously cached
            ' duration and position are returned.
            Case AirPlayProcessor.CommandTypes.cmGetScrub

                Select Case mPlayerMode
                    Case PlayerMode.QuickTime
                        If AxQTControl1.Movie Is Nothing OrElse AxQTControl1.Movie.Rate() = 0 Then
                            Exit Select
                        End If
                        mLastDuration = AxQTControl1.Movie.Duration / AxQTControl1.Movie.TimeScale
                        mLastPosition = AxQTControl1.Movie.Time / AxQTControl1.Movie.TimeScale
                        mLastRate = AxQTControl1.Movie.Rate

                    Case PlayerMode.WindowsMediaPlayer
                        If AxWindowsMediaPlayer1.playState = WMPLib.WMPPlayState.wmppsStopped OrElse AxWindowsMediaPlayer1.currentMedia Is Nothing Then
                            ' A stopped player, or one with no media, reports rate 0 but keeps the
                            ' cached duration and position.
                            mLastRate = 0

                        Else
                            mLastDuration = AxWindowsMediaPlayer1.currentMedia.duration
                            mLastPosition = AxWindowsMediaPlayer1.Ctlcontrols.currentPosition
                            mLastRate = 1
                        End If
                End Select

                ' The caller must supply a ret array with at least three slots.
                ret(0) = mLastDuration
                ret(1) = mLastPosition
                ret(2) = mLastRate

            Case AirPlayProcessor.CommandTypes.cmSetScrub
                Dim p As Double = args(0)

                ' Formats seconds as minutes and seconds by adding them to a fixed date. For
                ' example, 95 becomes "01:35". Hours are dropped, so 3700 shows as "01:40".
                tslStatus.Text = "scrubbing to location " & (#1/1/1900#.AddSeconds(p).ToString("mm:ss"))

                ' Stored so that a later rate command resumes from here.
                mLastPosition = p

                ScrubTo(p)

            Case AirPlayProcessor.CommandTypes.cmRate
                Dim rate As Double = args(0)

                ' A rate above 0.9 resumes and a rate below 0.1 pauses. Rates in between are
                ' ignored.
                If rate > 0.9 Then
                    tslStatus.Text = "resumed playing"
                    ' Seeks back to the cached position before playing. That position comes from
                    ' the last cmPlay, cmSetScrub or a running cmGetScrub.
                    ScrubTo(mLastPosition)

                    Select Case mPlayerMode
                        Case PlayerMode.QuickTime
                            If Not AxQTControl1.Movie Is Nothing Then
                                AxQTControl1.Movie.Play()
                            End If
                        Case PlayerMode.WindowsMediaPlayer
                            AxWindowsMediaPlayer1.Ctlcontrols.play()
                    End Select
                    restoreWindow()

                ElseIf rate < 0.1 Then

                    tslStatus.Text = "paused playing"
                    Select Case mPlayerMode
                        Case PlayerMode.QuickTime
                            If Not AxQTControl1.Movie Is Nothing Then
                                AxQTControl1.Movie.Pause()
                            End If
                        Case PlayerMode.WindowsMediaPlayer
                            AxWindowsMediaPlayer1.Ctlcontrols.pause()
                    End Select
                End If

            Case AirPlayProcessor.CommandTypes.cmVolume
                ' args(0) is passed to the QuickTime movie's AudioVolume as a Single. In Windows
                ' Media Player mode nothing is changed.
                Dim volume As Double = args(0)
                Select Case mPlayerMode
                    Case PlayerMode.QuickTime
                        If Not AxQTControl1.Movie Is Nothing Then
                            AxQTControl1.Movie.AudioVolume = CSng(volume)
                        End If
                    Case PlayerMode.WindowsMediaPlayer
                End Select

            Case AirPlayProcessor.CommandTypes.cmPicture
                ' Hides the player and puts the picture box in front of it. The next non-picture
                ' command reverses this at the top of the handler.
                restoreWindow()
                Select Case mPlayerMode
                    Case PlayerMode.QuickTime
                        AxQTControl1.Visible = False
                    Case PlayerMode.WindowsMediaPlayer
                        AxWindowsMediaPlayer1.Visible = False
                End Select

                PictureBox1.Visible = True
                PictureBox1.BringToFront()
                ' TryCast gives Nothing when args(0) is not a Bitmap, so the box stays empty and
                ' RedoLayout skips it.
                PictureBox1.Image = TryCast(args(0), Bitmap)
                ' RedoLayout runs after the Image is set, because it sizes the box only when the
                ' box is visible and has an image.
                RedoLayout()
                tslStatus.Text = "showing slideshow"

        End Select

    End Sub


    Private Sub m_APServer_GotLine(ByVal line As String) Handles m_APServer.GotLine
    End Sub

    Private Sub m_APServer_SentLine(ByVal line As String) Handles m_APServer.SentLine
    End Sub

    Private Sub ToolStripDropDownButton1_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ToolStripDropDownButton1.Click

    End Sub

    Private Sub AboutToolStripMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles AboutToolStripMenuItem.Click
        Dim a As New AboutBox1
        ' The About box shows the port the server actually bound.
        a.PortNumber = m_port
        a.ShowDialog()
    End Sub

    Private Sub ExitToolStripMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ExitToolStripMenuItem.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' This function is responsible for correctly resizing the media window to fit at the same time into the available client area, preserving the aspect ratio. 
    ''' Bassically, the picturebox that holds the photos is resed according to the same rule as the QT window, which will grab the full client area in portrait mode. 
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub RedoLayout()
        ' Reserves 16 pixels of the QuickTime control's height, which the aspect-ratio maths
        ' leaves out.
        Dim ioff = 16 ' height of the title bar 
        ' Skips QuickTime when the control has been removed by the player switch, is not yet
        ' created, or has no movie.
        If Not AxQTControl1 Is Nothing AndAlso AxQTControl1.Created AndAlso Not AxQTControl1.Movie Is Nothing Then

            ' Makes the movie scale to whatever size is given to the control below.
            AxQTControl1.Sizing = QTOControlLib.QTSizingModeEnum.qtMovieFitsControl


            With AxQTControl1.Movie.NaturalRect
                ' NaturalRect's right and bottom are used as the movie's natural width and height.
                Dim ratio As Double = .right / .bottom
                Dim parentRatio As Double = Panel2.Width / (Panel2.Height - ioff)

                Dim h As Integer
                Dim w As Integer
                ' Example: a 640×360 movie (ratio 1.778) in an 800×616 panel (ratio 800/600 =
                ' 1.333) is width-bound. That gives w = 800 and h = 16 + 450 = 466, placed at Left
                ' 0 and Top 75.
                If ratio > parentRatio Then
                    '' set width to parent width
                    w = Panel2.Width
                    h = CInt(ioff + w / ratio)
                Else
                    '' set height to parent height
                    h = Panel2.Height
                    w = CInt((h - ioff) * ratio)
                End If
                AxQTControl1.Left = CInt((Panel2.Width - w) / 2)
                AxQTControl1.Top = CInt((Panel2.Height - h) / 2)
                AxQTControl1.Size = New Size(w, h)

            End With
        End If

        If PictureBox1.Visible AndAlso Not PictureBox1.Image Is Nothing Then
            Dim ratio As Double = PictureBox1.Image.Width / PictureBox1.Image.Height
            Dim parentRatio As Double = Panel2.Width / Panel2.Height

            Dim h As Integer
            Dim w As Integer
            ' Same rule without the offset. Example: a 1000×2000 image (ratio 0.5) in an 800×600
            ' panel is height-bound, so h = 600 and w = 300, centred at Left 250.
            If ratio > parentRatio Then
                '' set width to parent width
                w = Panel2.Width
                h = CInt(w / ratio)
            Else
                '' set height to parent height
                h = Panel2.Height
                w = CInt(h * ratio)
            End If
            PictureBox1.Left = CInt((Panel2.Width - w) / 2)
            PictureBox1.Top = CInt((Panel2.Height - h) / 2)
            PictureBox1.Size = New Size(w, h)


        End If

    End Sub

    Private Sub Panel2_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles Panel2.Resize
        ' Keeps the player and picture fitted whenever the panel changes size.
        RedoLayout()
    End Sub

    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        ' Shows the server's RemoteIPAddress in the status label, or "not connected" while it is
        ' Nothing.
        Dim ip As Net.IPAddress = Nothing

        Dim ipStr As String = "not connected"

        If Not m_APServer Is Nothing Then
            ip = m_APServer.RemoteIPAddress

            If ip Is Nothing Then
                ' Nothing to do because ipStr is already set to "not connected"
            Else
                ipStr = ip.ToString

            End If
        End If

        lblProcStatus.Text = ipStr

    End Sub

    Private Sub PreferToolStripMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles PreferToolStripMenuItem.Click
        Try
            ' Does anything only while the QuickTime control exists. After the switch, AddWMP
            ' hides this menu item.
            If Not Me.AxQTControl1 Is Nothing Then

                '' start with wmp
                Dim startWithWmp As Boolean = False
                Dim mediaUrl As String = String.Empty
                If Not AxQTControl1.Movie Is Nothing Then
                    ' A movie with rate above 0.5 counts as playing. Its URL and position in
                    ' seconds are kept so Windows Media Player can continue from there.
                    If AxQTControl1.Movie.Rate > 0.5 Then
                        startWithWmp = True
                        mediaUrl = AxQTControl1.URL
                        mLastPosition = AxQTControl1.Movie.Time / AxQTControl1.Movie.TimeScale
                    End If

                    AxQTControl1.Movie.Stop()
                End If

                ' Clearing the URL and removing the control comes before disposal, and the field
                ' is set to Nothing. That lets RedoLayout and this menu item skip QuickTime
                ' afterwards, and commands skip both players until AddWMP sets the mode.
                AxQTControl1.URL = String.Empty
                Panel2.Controls.Remove(AxQTControl1)
                AxQTControl1.Dispose()
                AxQTControl1 = Nothing
                mPlayerMode = PlayerMode.None

                AddWMP()

                If startWithWmp Then

                    AxWindowsMediaPlayer1.URL = mediaUrl
                    AxWindowsMediaPlayer1.stretchToFit = True
                    AxWindowsMediaPlayer1.Ctlcontrols.play()
                    ' The position is applied after play is called, so Windows Media Player starts
                    ' at the point where QuickTime stopped.
                    AxWindowsMediaPlayer1.Ctlcontrols.currentPosition = mLastPosition

                End If
            End If
        Catch ex As Exception
            '' IGNORE
        End Try


    End Sub


    ''' <summary>
    ''' Depending on the autoFullScreen option, bring the media window to front or into full screen mode. 
    ''' </summary>
    ''' <remarks></remarks>
    Sub restoreWindow()
        If AutoFullScreenToolStripMenuItem.Checked Then
            Me.WindowState = FormWindowState.Maximized
        ElseIf Me.WindowState = FormWindowState.Minimized Then
            Me.WindowState = FormWindowState.Normal
        End If
        ' Setting TopMost on and then off brings the window to the front without keeping it above
        ' other windows.
        Me.TopMost = True
        Me.TopMost = False
    End Sub

    ''' <summary>
    ''' Called after cmStop. It minimizes only when Auto Minimize is checked, and otherwise leaves
    ''' the window as it is.
    ''' </summary>
    Sub minimizeWindow()
        If AutoMinimizeToolStripMenuItem.Checked Then
            Me.WindowState = FormWindowState.Minimized
        End If
    End Sub

End Class
