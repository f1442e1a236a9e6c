Imports System
Imports System.IO
Imports System.Text
Imports System.Windows.Forms
Imports System.Threading
Imports System.Net.Sockets
Imports System.Net

''' <summary>
''' Serves one accepted client connection on its own thread. Process reads HTTP-style request blocks
''' and EvaluateCommand maps each one to a CommandTypes value raised through the Command event. The
''' response header lines and any body go back on the same socket until the peer closes it or Kill
''' is called.
''' </summary>
Public Class AirPlayProcessor

    ''' <summary>
    ''' Each member matches one request path recognised in EvaluateCommand; only cmGetScrub is
    ''' raised with a ret array for the handler to fill.
    ''' </summary>
    Public Enum CommandTypes
        cmPlay
        cmStop
        cmGetScrub
        cmSetScrub
        cmRate
        cmVolume
        cmPicture
    End Enum

    Private mSocket As Socket
    ''' <summary>
    ''' Set true at the top of Process and never reset, so it stays true after the processor
    ''' finishes.
    ''' </summary>
    Private mHasStarted As Boolean = False
    ''' <summary>
    ''' Set only after the streams and socket are closed in Process; AirPlayServer polls it to
    ''' decide when to drop this processor from its cache.
    ''' </summary>
    Private mHasFinished As Boolean = False

    Public Event GotLine(ByVal line As String)
    Public Event SentLine(ByVal line As String)
    ''' <summary>
    ''' Raised on the processor thread; args come from toArr, and ret is Nothing except for
    ''' cmGetScrub, where a three-element array is passed.
    ''' </summary>
    Public Event Command(ByVal cmdType As CommandTypes, ByVal args() As Object, ByRef ret() As Object)

    Public Sub New(ByVal pSocket As Socket)

        Me.mSocket = pSocket

    End Sub

    ''' <summary>
    ''' Thread body started by Start; each loop pass handles one request: header lines, then an
    ''' optional body of Content-Length characters, then the response.
    ''' </summary>
    Public Sub Process()

        mHasStarted = True

        Dim l As New List(Of String)
        Dim s As String

        Dim ns As NetworkStream = Nothing
        Dim rdr As StreamReader = Nothing
        Dim wtr As StreamWriter = Nothing

        Dim retContent As String = String.Empty
        Dim srvDelay As Integer = 0
        Dim retLines As List(Of String)

        Dim contentLen As Integer = 0
        Dim content As String = Nothing

        ns = New NetworkStream(Me.mSocket)
        ' ISO-8859-1 maps every byte 0-255 to exactly one char, so char counts equal byte counts
        ' and a binary body survives the round trip back to bytes.
        rdr = New StreamReader(ns, System.Text.Encoding.GetEncoding("ISO-8859-1"))
        wtr = New StreamWriter(ns, System.Text.Encoding.GetEncoding("ISO-8859-1"))
        Try
            wtr.AutoFlush = True
            ' The loop ends when ReadLine hits end of stream or Kill sets the flag; Kill also
            ' closes the socket, so a blocked read throws and control drops into Finally.
            While mQuitRequested = False
                l.Clear()
                contentLen = 0
                content = Nothing
                Do
                    s = rdr.ReadLine 'blocking!!!
                    ' Nothing means the peer closed the connection, so both this request and the
                    ' whole session end.
                    If s Is Nothing Then
                        mQuitRequested = True
                        Exit Do
                    End If
                    RaiseEvent GotLine(s)
                    If Not s Is Nothing Then
                        s = s.Trim
                        If s.Length > 0 Then
                            l.Add(s)
                            ' The prefix is 15 chars, so Substring(16) also skips the following
                            ' space: "Content-Length: 141916" gives 141916. A value that cannot be
                            ' parsed leaves contentLen at 0, so no body is read.
                            If s.ToLower.StartsWith("content-length:") Then
                                Try
                                    contentLen = Int32.Parse(s.Substring(16))
                                Catch ex As Exception
                                    contentLen = 0
                                End Try
                            End If
                        Else
                        End If
                    End If
                Loop While String.IsNullOrEmpty(s) = False
                ' A blank line with no headers before it produces no response.
                If l.Count > 0 Then
                    If contentLen > 0 Then
                        Dim sbContent As New StringBuilder()
                        Dim cbuf(4095) As Char
                        ' Read may return fewer chars than requested, so the body is gathered in
                        ' chunks of up to 4096 chars until contentLen chars arrive or the stream
                        ' ends.
                        Dim remaining As Integer = contentLen
                        While remaining > 0
                            Dim n As Integer = rdr.Read(cbuf, 0, Math.Min(cbuf.Length, remaining))
                            If n <= 0 Then
                                Exit While
                            End If
                            sbContent.Append(cbuf, 0, n)
                            remaining -= n
                        End While
                        content = sbContent.ToString()
                    End If
                    LogIt(l, "CLIENT")
                    ' EvaluateCommand fills retContent and srvDelay through ByRef; they decide
                    ' whether a body follows the headers.
                    retLines = Me.EvaluateCommand(l, content, retContent, srvDelay)
                    If retLines.Count > 0 Then
                        For Each s1 As String In retLines
                            wtr.WriteLine(s1)
                            RaiseEvent SentLine(s1)
                        Next
                        ' This empty line ends the header block, so it must be sent before any
                        ' body.
                        wtr.WriteLine(String.Empty)
                        RaiseEvent SentLine(String.Empty)
                        LogIt(retLines, "SERVER")
                        If String.IsNullOrEmpty(retContent) = False Then
                            ' Only the get /scrub reply sets a delay, 75 ms, between the headers
                            ' and the body.
                            If srvDelay > 0 Then
                                Thread.Sleep(srvDelay)
                            End If
                            wtr.WriteLine(retContent)
                            RaiseEvent SentLine(retContent)
                        End If
                    End If
                End If
            End While
        Catch ex As Exception
        Finally
            ' These closes run whether the loop ended normally or through an exception, such as
            ' the one caused when Kill closes the socket.
            wtr.Close()
            rdr.Close()
            ns.Close()
            Me.mSocket.Close()
        End Try
        mHasFinished = True

    End Sub

    Private Sub LogIt(ByVal l As List(Of String), ByVal prefix As String)

        For Each x As String In l
        Next x

    End Sub

    ''' <summary>
    ''' Builds the response lines for one request. The first client line, lowercased, selects the
    ''' branch. The status line and Date are inserted at the front, and Content-Length is appended
    ''' after any branch headers.
    ''' </summary>
    Private Function EvaluateCommand(ByVal clientMessage As List(Of String), _
                                     ByVal content As String, _
                                     ByRef retContent As String, _
                                     ByRef srvDelay As Integer) As List(Of String)
        Dim l As New List(Of String)
        Dim statusCode As Integer = 200
        Dim statusText As String = "OK"

        ' Reset first, so a branch that sets no body yields Content-Length: 0 and no body write in
        ' Process.
        retContent = String.Empty
        srvDelay = 0

        If clientMessage.Count > 0 Then
            Dim hdr As String = clientMessage(0).ToLower

            ' Paths that match no branch, and put /photo, keep the default 200 OK.
            If hdr.StartsWith("post /reverse") Then
                ' The 101 reply with Upgrade headers leaves the connection open, and Process keeps
                ' reading further requests on it.
                statusCode = 101
                statusText = "Switching Protocols"
                l.Add("Upgrade: PTTH/1.0")
                l.Add("Connection: Upgrade")

            ElseIf hdr.StartsWith("post /play") Then
                '*** START VIDEO ***
                Dim strs() As String = content.Split(Chr(10))
                ' Skips the 18-char "Content-Location: " prefix of the first body line to get the
                ' media location.
                Dim strLoc As String = strs(0).Substring(18)
                ' Skips the 16-char "Start-Position: " prefix, and Val reads the leading number,
                ' so "Start-Position: 0.25" gives 0.25.
                Dim dblStart As Double = Val(strs(1).Substring(16)) '' 1.0

                RaiseEvent Command(CommandTypes.cmPlay, _
                                    Me.toArr(strLoc, dblStart), _
                                    Nothing)

                statusCode = 200
                statusText = "OK"

            ElseIf hdr.StartsWith("post /scrub") Then
                statusCode = 200
                statusText = "OK"
                ' "post /scrub?position=" is 21 chars, so the next 8 chars hold the number:
                ' "...position=12.50000" gives 12.5 via Val.
                Dim newPos As Double = Val(hdr.Substring(21, 8))
                RaiseEvent Command(CommandTypes.cmSetScrub, _
                                    Me.toArr(newPos), _
                                    Nothing)
            ElseIf hdr.StartsWith("get /scrub") Then
                statusCode = 200
                statusText = "OK"
                ' Three slots, indices 0 to 2, that the handler fills with duration, position and
                ' rate; they are read back below by index.
                Dim dblRet(2) As Object
                RaiseEvent Command(CommandTypes.cmGetScrub, Me.toArr(), dblRet)
                Dim dur As Double = CDbl(dblRet(0))
                Dim pos As Double = CDbl(dblRet(1))
                Dim rate As Double = CDbl(dblRet(2))
                ' Replacing commas keeps the decimal separator a dot under cultures that format
                ' numbers with a comma; 12.5 becomes "12.500000".
                retContent = "duration: " & dur.ToString("0.000000").Replace(",", ".") & vbCrLf & _
                            "position: " & pos.ToString("0.000000").Replace(",", ".") & vbCrLf & _
                            "rate: " & rate.ToString("0.000000").Replace(",", ".")
                ' Process waits this many milliseconds after the headers before writing
                ' retContent.
                srvDelay = 75
            ElseIf hdr.StartsWith("post /rate") Then
                statusCode = 200
                statusText = "OK"
                ' "post /rate?value=" is 17 chars, so the following 8 chars hold the rate, e.g.
                ' "1.000000" gives 1.
                Dim newRate As Double = Val(hdr.Substring(17, 8))
                RaiseEvent Command(CommandTypes.cmRate, Me.toArr(newRate), Nothing)
            ElseIf hdr.StartsWith("post /stop") Then
                statusCode = 200
                statusText = "OK"
                RaiseEvent Command(CommandTypes.cmStop, Me.toArr(), Nothing)
            ElseIf hdr.StartsWith("put /photo") Then
                'EXAMPLE 10v
                'F PUT /photo HTTP/1.1
                'F Host: 10.0.1.11:7000
                'F User-Agent: MediaControl/1.0
                'F Content-Length: 141916
                'F Content-Type: image/jpeg
                'F X-Apple-AssetKey: B7CBA63A-14C2-4C53-8722-4FE26911EFA8
                'F 
                Dim buf() As Byte = System.Text.Encoding.GetEncoding("ISO-8859-1").GetBytes(content)
                ' The buffer holds the raw image bytes recovered through the ISO-8859-1 round
                ' trip, and the image is decoded from them into a new Bitmap before the stream is
                ' closed.
                Dim ms As MemoryStream = New MemoryStream(buf)
                Dim bm As System.Drawing.Bitmap = New System.Drawing.Bitmap(System.Drawing.Image.FromStream(ms))
                ms.Close()
                buf = Nothing
                RaiseEvent Command(CommandTypes.cmPicture, Me.toArr(bm), Nothing)
            ElseIf hdr.StartsWith("post /volume") Then
                statusCode = 200
                statusText = "OK"
                ' "post /volume?volume=" is 20 chars, so the following 8 chars hold the volume
                ' level that Val parses.
                Dim newVolume As Double = Val(hdr.Substring(20, 8))
                RaiseEvent Command(CommandTypes.cmVolume, Me.toArr(newVolume), Nothing)
            End If

        Else
        End If

        ' A fixed en-US culture keeps day and month abbreviations in English whatever the
        ' machine's culture is.
        Dim ci As New System.Globalization.CultureInfo("en-US")

        ' The status line and Date are inserted at indexes 0 and 1 after the branches run, so they
        ' always come before branch headers such as Upgrade.
        l.Insert(0, "HTTP/1.1 " & statusCode.ToString & " " & statusText)
        l.Insert(1, "Date: " & Date.UtcNow.ToString("ddd, dd MMM yyyy HH:mm:ss G\MT", ci))
        l.Add("Content-Length: " & retContent.Length.ToString)
        Return l

    End Function

    ''' <summary>
    ''' ParamArray returns the passed values as an Object array: toArr(strLoc, dblStart) gives two
    ''' elements and toArr() an empty array.
    ''' </summary>
    Private Function toArr(ByVal ParamArray args() As Object) As Object()
        Return args
    End Function

    Private mThread As Thread = Nothing
    ''' <summary>
    ''' Written by Kill on the caller's thread and read by the Process loop on the processor thread.
    ''' </summary>
    Private mQuitRequested As Boolean = False

    ''' <summary>
    ''' Process runs on a background thread, so it does not keep the application alive at exit.
    ''' </summary>
    Public Sub Start()
        mThread = New Thread(AddressOf Process)
        mThread.IsBackground = True
        mThread.Start()
    End Sub

    ''' <summary>
    ''' Does nothing if Start was never called; otherwise it flags the loop to stop and closes the
    ''' socket to break a read blocked waiting for data.
    ''' </summary>
    Public Sub Kill()
        If mThread Is Nothing Then
        Else
            mQuitRequested = True
            If mSocket Is Nothing Then
            Else
                mSocket.Close()
            End If
        End If
    End Sub

    Public ReadOnly Property HasStarted() As Boolean
        Get
            Return mHasStarted
        End Get
    End Property

    Public ReadOnly Property HasFinished() As Boolean
        Get
            Return mHasFinished
        End Get
    End Property

    Public ReadOnly Property RemoteIPAddress() As IPAddress
        Get
            Dim ret As IPAddress = Nothing
            ' After Process finishes, the socket is closed, so the address is read only while the
            ' processor is still active; otherwise Nothing is returned.
            If Not mHasFinished Then
                If mSocket Is Nothing Then
                Else
                    Dim remIP As IPEndPoint = TryCast(mSocket.RemoteEndPoint, IPEndPoint)
                    If remIP Is Nothing Then
                    Else
                        ret = remIP.Address
                    End If
                End If
            End If
            Return ret
        End Get
    End Property

End Class

''' <summary>
''' Listens for TCP connections on one address and port and creates an AirPlayProcessor for each
''' accepted socket. It forwards the processors' events to its own subscribers, calling a handler on
''' its control's UI thread when the handler belongs to a control that requires it.
''' </summary>
Public Class AirPlayServer

    Private mPort As Integer
    Private mServerAddress As IPAddress
    Private mTcpListener As TcpListener

    Private mThread As Thread = Nothing

    Public Delegate Sub LineEventHandler(ByVal line As String)

    Public Event GotLine As LineEventHandler
    Public Event SentLine As LineEventHandler
    ''' <summary>
    ''' Same signature as the processor's Command event; VB declares a matching CommandEventHandler
    ''' delegate and a CommandEvent field, which InvokeCommand reads.
    ''' </summary>
    Public Event Command(ByVal cmdType As AirPlayProcessor.CommandTypes, ByVal args() As Object, ByRef ret() As Object)

    ''' <summary>
    ''' Changing the port while the accept thread is alive restarts the listener on the new port;
    ''' otherwise the value is only stored for the next Start.
    ''' </summary>
    Public Property Port() As Integer
        Get
            Return Me.mPort
        End Get
        Set(ByVal value As Integer)
            If Me.mPort = value Then

            Else
                Me.mPort = value
                If Me.mThread Is Nothing Then
                Else
                    If Me.mThread.IsAlive Then
                        'must shutdown and restart
                        Me.Shutdown()
                        Me.Start()
                    End If
                End If
            End If
        End Set
    End Property

    Public ReadOnly Property Running() As Boolean
        Get
            If Me.mThread Is Nothing Then
                Return False
            Else
                Return Me.mThread.IsAlive
            End If
        End Get
    End Property

    Public Sub New(ByVal pServerAddress As IPAddress, ByVal pPort As Integer)

        mServerAddress = pServerAddress
        mPort = pPort

    End Sub

    Private mProcCache As New List(Of AirPlayProcessor)

    ''' <summary>
    ''' Any exception, for example from a port already in use, is swallowed and reported only as
    ''' False; if the listener fails to start, no thread is started.
    ''' </summary>
    Public Function Start() As Boolean
        Dim bRet As Boolean = False

        Try
            'start tcp listener on designated IP and port
            'then begin an asynchronous connection accepter
            mTcpListener = New TcpListener(mServerAddress, mPort)
            mTcpListener.Start()
            ' Reads the bound port back, so passing port 0 lets the system pick a free port, which
            ' Port then reports.
            mPort = CType(mTcpListener.LocalEndpoint, System.Net.IPEndPoint).Port
            ' This background thread loops without end, pruning finished processors every 250 ms.
            Dim thrdTmr As Thread = New Thread(AddressOf PruneFinishedProcessors)
            With thrdTmr
                .Name = "AirPlayServer_Timer"
                .IsBackground = True
                .Start()
            End With
            mThread = New Thread(AddressOf StartListen)
            mThread.Name = "AirPlayServer@" & mThread.ManagedThreadId.ToString
            mThread.IsBackground = True
            mThread.Start()
            bRet = True
        Catch ex As Exception
        Finally

        End Try

        Return bRet
    End Function

    ''' <summary>
    ''' Kills every cached processor, then stops the listener, which makes the blocked AcceptSocket
    ''' throw so that StartListen exits.
    ''' </summary>
    Public Sub Shutdown()
        If Not mTcpListener Is Nothing Then
            ' A snapshot array is iterated, so the pruning thread can remove list entries
            ' meanwhile without breaking this loop.
            Dim carr() As AirPlayProcessor = mProcCache.ToArray
            For Each ap As AirPlayProcessor In carr
                ap.Kill()
            Next ap
            mTcpListener.Stop()
        End If
    End Sub

    ''' <summary>
    ''' A handler whose target is a Control needing Invoke is called synchronously on that control's
    ''' thread; every other handler runs directly on the processor thread.
    ''' </summary>
    Private Sub InvokeGotLine(ByVal line As String)
        Dim evnt As LineEventHandler = GotLineEvent
        If evnt Is Nothing Then Exit Sub

        Dim args(0) As Object

        For Each d As LineEventHandler In evnt.GetInvocationList()
            Dim ctl As Control = Nothing
            Dim mustInvoke As Boolean = False
            Try
                ' A target that is not a Control makes the cast throw; the exception is caught and
                ' the handler is called directly.
                ctl = CType(d.Target, Control)
                If ctl Is Nothing Then
                    mustInvoke = False
                    Exit Try
                End If
                mustInvoke = ctl.InvokeRequired
            Catch ex As Exception
                mustInvoke = False
            End Try
            If mustInvoke = True And Not ctl Is Nothing Then
                'part of a form
                args(0) = line
                ctl.Invoke(d, args)
            Else
                'part of a service
                d(line)
            End If
        Next

    End Sub

    Private Sub InvokeSentLine(ByVal line As String)
        Dim evnt As LineEventHandler = SentLineEvent
        If evnt Is Nothing Then Exit Sub

        Dim args(0) As Object

        For Each d As LineEventHandler In evnt.GetInvocationList()
            Dim ctl As Control = Nothing
            Dim mustInvoke As Boolean = False
            Try
                ctl = CType(d.Target, Control)
                If ctl Is Nothing Then
                    mustInvoke = False
                    Exit Try
                End If
                mustInvoke = ctl.InvokeRequired
            Catch ex As Exception
                mustInvoke = False
            End Try
            If mustInvoke = True And Not ctl Is Nothing Then
                'part of a form
                args(0) = line
                ctl.Invoke(d, args)
            Else
                'part of a service
                d(line)
            End If
        Next

    End Sub

    ''' <summary>
    ''' Same dispatch rule as InvokeGotLine, except the ByRef ret array must be carried through
    ''' Control.Invoke and copied back to the caller.
    ''' </summary>
    Private Sub InvokeCommand(ByVal cmdType As AirPlayProcessor.CommandTypes, _
                              ByVal inArgs As Object(), _
                              ByRef retArgs As Object())
        Dim evnt As CommandEventHandler = CommandEvent
        If evnt Is Nothing Then Exit Sub

        ' Invoke takes the arguments as an Object array and leaves the ByRef parameter's final
        ' value in slot 2, which is why retArgs is read from it afterwards.
        Dim args(2) As Object

        For Each d As CommandEventHandler In evnt.GetInvocationList()
            Dim ctl As Control = Nothing
            Dim mustInvoke As Boolean = False
            Try
                ctl = CType(d.Target, Control)
                If ctl Is Nothing Then
                    mustInvoke = False
                    Exit Try
                End If
                mustInvoke = ctl.InvokeRequired
            Catch ex As Exception
                mustInvoke = False
            End Try
            If mustInvoke = True And Not ctl Is Nothing Then
                'part of a form
                args(0) = cmdType
                args(1) = inArgs
                args(2) = retArgs
                ctl.Invoke(d, args)
                retArgs = args(2)
            Else
                'part of a service
                d(cmdType, inArgs, retArgs)
            End If
        Next

    End Sub

    Private Sub airproc_GotLine(ByVal line As String)
        Me.InvokeGotLine(line)
    End Sub
    Private Sub airproc_SentLine(ByVal line As String)
        Me.InvokeSentLine(line)
    End Sub

    ''' <summary>
    ''' Attached in StartListen to each processor's Command event; ret flows back to the processor
    ''' through this ByRef chain.
    ''' </summary>
    Public Sub airproc_Command(ByVal cmdType As AirPlayProcessor.CommandTypes, _
                               ByVal args() As Object, _
                               ByRef ret() As Object)
        Me.InvokeCommand(cmdType, args, ret)
    End Sub

    ''' <summary>
    ''' Counts processors still in the cache, including finished ones the pruning thread has not yet
    ''' removed.
    ''' </summary>
    Public ReadOnly Property ActiveProcessors() As Integer
        Get
            Return mProcCache.Count
        End Get
    End Property

    Public ReadOnly Property RemoteIPAddress() As IPAddress
        Get
            Dim ret As IPAddress = Nothing
            SyncLock mProcCache
                If mProcCache.Count = 0 Then
                Else
                    ' The last entry is the most recently accepted connection still cached; the
                    ' result is Nothing if that processor has already finished.
                    ret = mProcCache(mProcCache.Count - 1).RemoteIPAddress
                End If
            End SyncLock
            Return ret
        End Get
    End Property

    ''' <summary>
    ''' Collects finished processors first and removes them afterwards, because a List cannot be
    ''' changed while For Each is enumerating it.
    ''' </summary>
    Private Sub PruneFinishedProcessors()
        Try
            Dim finished As New List(Of AirPlayProcessor)
            While (True)
                finished.Clear()
                SyncLock mProcCache
                    For Each x As AirPlayProcessor In mProcCache
                        If x.HasFinished Then
                            finished.Add(x)
                        End If
                    Next
                    For Each x As AirPlayProcessor In finished
                        mProcCache.Remove(x)
                    Next
                End SyncLock
                Thread.Sleep(250)
            End While
        Catch ex As Exception

        Finally

        End Try
    End Sub

    ''' <summary>
    ''' Blocks in AcceptSocket on its own thread; each accepted socket gets a processor that is
    ''' cached, wired to this server's handlers and then started.
    ''' </summary>
    Private Sub StartListen()

        Try
            'this thread is created and can block without affecting UI thread
            While True
                Dim soc As Socket = mTcpListener.AcceptSocket
                soc.Blocking = True
                If soc.Connected Then
                    ' a new connection is fed by the socket listener
                    ' create a new processor to handle it
                    Dim p As AirPlayProcessor = New AirPlayProcessor(soc)
                    ' Locked because the pruning thread and RemoteIPAddress use this list at the
                    ' same time.
                    SyncLock mProcCache
                        Me.mProcCache.Add(p)
                    End SyncLock
                    ' Handlers are attached before p.Start, so no line or command raised by the
                    ' new thread is missed.
                    AddHandler p.GotLine, AddressOf airproc_GotLine
                    AddHandler p.SentLine, AddressOf airproc_SentLine
                    AddHandler p.Command, AddressOf airproc_Command
                    p.Start()
                Else
                End If
            End While
        Catch sockex As System.Net.Sockets.SocketException
            ' Stopping the listener in Shutdown ends the accept with SocketError.Interrupted; that
            ' and every other error simply end the accept loop.
            Select Case sockex.ErrorCode
                Case SocketError.Interrupted 'WSACancelBlockingCall
                    ' designed to blow through pending block socket.Accept.  Do nothing.
                Case Else
                    'crash and burn
            End Select
        Catch ex As Exception

        Finally

        End Try
    End Sub

End Class
