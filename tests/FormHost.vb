' Forms and the AirPlay server share one message loop, so the tests run one after another.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Runs a form on a thread of its own with a message loop, as the program runs frmMain, and
''' sends AirPlay requests to it over 127.0.0.1.
''' </summary>
Public Class FormHost(Of T As {Form, New})
    Implements IDisposable

    Public ReadOnly Form As T
    ''' <summary>The port of the Bonjour registration made while the form loaded, if any.</summary>
    Public Port As Integer
    Private ReadOnly mThread As Thread

    Public Sub New()
        Dim shown As New ManualResetEvent(False)
        Dim registrations As Integer = Bonjour.DNSSDServiceClass.Registered.Count
        Dim f As T = Nothing
        mThread = New Thread(Sub()
                                 f = New T
                                 AddHandler f.Shown, Sub() shown.Set()
                                 Application.Run(f)
                             End Sub)
        mThread.SetApartmentState(ApartmentState.STA)
        mThread.Start()
        Assert.True(shown.WaitOne(30000), "the form did not open")
        Form = f
        If Bonjour.DNSSDServiceClass.Registered.Count > registrations Then
            Port = Bonjour.DNSSDServiceClass.Registered.Last.Port
        End If
    End Sub

    ''' <summary>Runs f on the form's thread.</summary>
    Public Function UI(Of R)(ByVal f As Func(Of R)) As R
        Return CType(Form.Invoke(f), R)
    End Function

    Public Sub UI(ByVal a As Action)
        Form.Invoke(a)
    End Sub

    ''' <summary>Asks the form's thread until cond holds, for five seconds at most.</summary>
    Public Function WaitUntil(ByVal cond As Func(Of Boolean)) As Boolean
        Dim sw As Diagnostics.Stopwatch = Diagnostics.Stopwatch.StartNew
        Do Until UI(cond)
            If sw.ElapsedMilliseconds > 5000 Then Return False
            Thread.Sleep(50)
        Loop
        Return True
    End Function

    ''' <summary>
    ''' Sends one request as an AirPlay client does, with its body, and gives back the reply's
    ''' lines: status line and headers, then the body.
    ''' </summary>
    Public Function Send(ByVal requestLine As String, Optional ByVal body As Byte() = Nothing) As List(Of String)
        Using client As New TcpClient("127.0.0.1", Port)
            Return Exchange(client, requestLine, body)
        End Using
    End Function

    Public Shared Function Exchange(ByVal client As TcpClient, ByVal requestLine As String, Optional ByVal body As Byte() = Nothing) As List(Of String)
        Dim latin1 As Text.Encoding = Text.Encoding.GetEncoding("ISO-8859-1")
        client.ReceiveTimeout = 20000
        Dim ns As NetworkStream = client.GetStream
        Dim head As String = requestLine & " HTTP/1.1" & vbCrLf & "User-Agent: MediaControl/1.0" & vbCrLf
        If body IsNot Nothing Then head &= "Content-Length: " & body.Length & vbCrLf
        Dim bytes() As Byte = latin1.GetBytes(head & vbCrLf)
        ns.Write(bytes, 0, bytes.Length)
        If body IsNot Nothing Then ns.Write(body, 0, body.Length)

        Dim rdr As New IO.StreamReader(ns, latin1, False)
        Dim reply As New List(Of String)
        Dim contentLength As Integer = 0
        Dim line As String = rdr.ReadLine
        Do Until String.IsNullOrEmpty(line)
            reply.Add(line)
            If line.StartsWith("Content-Length: ") Then contentLength = CInt(line.Substring(16))
            line = rdr.ReadLine
        Loop
        If contentLength > 0 Then
            Dim content(contentLength - 1) As Char
            Dim read As Integer = 0
            Do While read < contentLength
                read += rdr.Read(content, read, contentLength - read)
            Loop
            reply.AddRange(New String(content).Split(New String() {vbCrLf}, StringSplitOptions.None))
        End If
        Return reply
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If mThread.IsAlive Then
            Try
                Form.Invoke(New Action(AddressOf Form.Close))
            Catch ex As InvalidOperationException
            End Try
        End If
        Assert.True(mThread.Join(10000), "the form's thread did not end")
    End Sub

End Class
