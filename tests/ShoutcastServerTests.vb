<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' What the program does, through MainForm, Server and Module1 as the program joins them. The
''' window is shown so that its Load runs. data/ holds a stereo .ogg (440 Hz, 8 s) and a mono .mp3,
''' and its subfolder sub/ a stereo .mp3 (880 Hz, 1.5 s).
''' </summary>
Public Class ShoutcastServerTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit builds a new instance of the class for each test, so every test gets its own window,
    ''' and Dispose closes it again.
    ''' </summary>
    Private ReadOnly Form As New MainForm
    Private ReadOnly Music As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data")
    ''' <summary>
    ''' StartOnLoopback sets this, and Listen and the tests connect to it.
    ''' </summary>
    Private Port As Integer

    Public Sub New()
        Directory.CreateDirectory(Path.Combine(Application.StartupPath, "tmp_streams"))
        ' The leftover stream file is written before Show, so the first test can check that the
        ' form's Load, which runs inside Show, deletes it.
        File.WriteAllText(StreamFile(9), "left over")
        Form.Show()
        ' Pumps the messages queued by Show so that Load has finished before a test touches the
        ' controls.
        Application.DoEvents()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The cleanup test closes the form itself, so a closed form is left alone here.
        If Form.IsDisposed Then Return
        ' A running server is stopped first; the tests run one at a time, and the next one starts
        ' a server of its own.
        If Form.CmdStart.Text = "Stop Server" Then Form.CmdStart.PerformClick()
        Form.Close()
    End Sub

    ''' <summary>
    ''' For example, n = 2 gives tmp_streams/2_Stream.mp3 under the startup path.
    ''' </summary>
    Private Shared Function StreamFile(ByVal n As Integer) As String
        Return Path.Combine(Application.StartupPath, "tmp_streams", n & "_Stream.mp3")
    End Function

    Private Sub StartOnLoopback()
        ' Binding port 0 lets the system pick a free port; it is read and released so the server
        ' can bind it.
        Dim free As New TcpListener(IPAddress.Loopback, 0)
        free.Start()
        Port = CType(free.LocalEndpoint, IPEndPoint).Port
        free.Stop()
        Form.txtDir.Text = Music
        Form.Comboip.SelectedItem = "127.0.0.1"
        Form.TxtPort.Text = Port.ToString()
        Form.CmdStart.PerformClick()
    End Sub

    Private Function Listen(Optional ByVal request As String = "GET /stream1 HTTP/1.1") As TcpClient
        Dim client As New TcpClient("127.0.0.1", Port)
        ' The blank line after the request line ends the header block; the default sends "GET
        ' /stream1 HTTP/1.1" followed by two CRLFs.
        Dim bytes() As Byte = Text.Encoding.ASCII.GetBytes(request & vbCrLf & vbCrLf)
        client.GetStream().Write(bytes, 0, bytes.Length)
        Return client
    End Function

    ' ReceiveTimeout did not end a blocked read in Mono's test host, so a read has a bound of its own.
    Private Shared Function Receive(ByVal client As TcpClient, ByVal buffer() As Byte) As Integer
        Dim read As Task(Of Integer) = client.GetStream().ReadAsync(buffer, 0, buffer.Length)
        ' A timeout fails the test; otherwise the count is returned, and it is 0 once the server
        ' has closed the connection.
        Assert.True(read.Wait(30000), "Nothing came for 30 s")
        Return read.Result
    End Function

    Private Shared Function ReadHeaders(ByVal client As TcpClient) As String
        Dim headers As String = ""
        ' Headers are read one byte at a time so that no byte of the body after the blank line is
        ' consumed.
        Dim one(0) As Byte
        Do Until headers.EndsWith(vbCrLf & vbCrLf)
            Assert.Equal(1, Receive(client, one))
            headers &= ChrW(one(0))
        Loop
        Return headers
    End Function

    Private Shared Sub WaitFor(ByVal condition As Func(Of Boolean), ByVal seconds As Integer)
        Dim deadline As Date = Now.AddSeconds(seconds)
        ' Polls every 50 ms and pumps messages so the form can update; on timeout it simply
        ' returns and the caller's asserts decide.
        Do Until condition() OrElse Now > deadline
            Application.DoEvents()
            Threading.Thread.Sleep(50)
        Loop
    End Sub

    ''' <summary>
    ''' The pitch of an MP3's sound, from the zero crossings of its first channel in the second
    ''' that follows the encoder's leading silence.
    ''' </summary>
    Private Shared Function Frequency(ByVal mp3() As Byte) As Double
        Using decoder As New NLayer.MpegFile(New MemoryStream(mp3))
            Dim chans As Integer = decoder.Channels
            ' Skips a quarter second of interleaved samples; at 44100 Hz stereo, start is 11025 *
            ' 2 = 22050 and the array holds 22050 + 88200 samples.
            Dim start As Integer = decoder.SampleRate \ 4 * chans
            Dim samples(start + decoder.SampleRate * chans - 1) As Single
            Dim n As Integer = decoder.ReadSamples(samples, 0, samples.Length)
            Dim crossings As Integer = 0
            ' Stepping by chans visits only the first channel, and each sample is compared with
            ' the same channel one frame earlier.
            For i As Integer = start + chans To n - 1 Step chans
                If (samples(i - chans) < 0) <> (samples(i) < 0) Then crossings += 1
            Next
            ' Two crossings make one cycle: 880 crossings over (n - start) / chans / rate = 1 s of
            ' sound give 440 Hz.
            Return crossings / 2 / ((n - start) / chans / decoder.SampleRate)
        End Using
    End Function

    <Fact>
    Public Sub Start_PreparesStreamsFolderAudioAndAddresses()
        ' Load has already removed the leftover file, listed the loopback address last, selected
        ' the first address and filled in the default port.
        Assert.False(File.Exists(StreamFile(9)))
        Assert.Equal("127.0.0.1", Form.Comboip.Items(Form.Comboip.Items.Count - 1))
        Assert.Equal(0, Form.Comboip.SelectedIndex)
        Assert.Equal("8282", Form.TxtPort.Text)
        Assert.Equal("Start Server", Form.CmdStart.Text)
    End Sub

    <Fact>
    Public Sub StartServer_ListensAndEnablesOpenStream()
        StartOnLoopback()
        Assert.Equal("Stop Server", Form.CmdStart.Text)
        Assert.True(Form.cmdopen.Enabled)
        ' A successful connect proves the server is listening; the client is closed again at once.
        Using New TcpClient("127.0.0.1", Port)
        End Using
        ' Without a folder pattern every subfolder is searched, but a system volume folder is not.
        Dim root As String = Path.Combine(Path.GetTempPath(), "ShoutcastServer.Tests")
        For Each folder As String In {"sub", "System Volume Information"}
            Directory.CreateDirectory(Path.Combine(root, folder))
            File.WriteAllText(Path.Combine(root, folder, "b.mp3"), "")
        Next
        ' Files and folders already left in the temp folder by an earlier run are simply
        ' overwritten, so the result still holds only the one path.
        Assert.Equal({Path.Combine(root, "sub", "b.mp3")}, GetAllFiles(root, Nothing, "*.mp3"))
    End Sub

    <Fact>
    Public Sub Listener_GetsIcyReplyThenEachStereoFileReencodedInOrder()
        ' The name is set before starting, and the reply must carry it as the icy-name header.
        Form.TxtName.Text = "Test Radio"
        StartOnLoopback()
        Using client As TcpClient = Listen()
            Assert.Contains(vbCrLf & "icy-name:Test Radio" & vbCrLf, ReadHeaders(client))
            Dim body As New MemoryStream
            Dim buffer(65535) As Byte
            Dim first() As Byte = Nothing
            Dim second() As Byte = Nothing
            ' first and second are set together, so first.Length is read only once second exists.
            Do Until second IsNot Nothing AndAlso body.Length >= first.Length + second.Length
                Dim count As Integer = Receive(client, buffer)
                Assert.NotEqual(0, count)
                body.Write(buffer, 0, count)
                ' The third file is begun only after the listener has had all of the second.
                If second Is Nothing AndAlso File.Exists(StreamFile(2)) Then
                    ' Stream files are numbered from 0, so files 0 and 1 are the first two that
                    ' the listener received.
                    first = File.ReadAllBytes(StreamFile(0))
                    second = File.ReadAllBytes(StreamFile(1))
                End If
            Loop
            Dim got() As Byte = body.ToArray()
            ' LAME rewrites the first frame of a file, its Info tag, once the file is done, and the
            ' long first file was sent while it was encoded.
            Const TagFrame As Integer = 417
            ' Only the first TagFrame bytes of the pair are left out; every later byte must match
            ' what the server wrote to disk.
            Assert.Equal(first.Concat(second).Skip(TagFrame), got.Take(first.Length + second.Length).Skip(TagFrame))
            ' The mono file between them is skipped, and the subfolder's file comes second.
            Assert.InRange(Frequency(got.Take(first.Length).ToArray()), 420, 460)
            Assert.InRange(Frequency(got.Skip(first.Length).Take(second.Length).ToArray()), 840, 920)
        End Using
    End Sub

    <Fact>
    Public Sub Listener_RequestOtherThanGetIsClosedUnanswered()
        StartOnLoopback()
        Using client As TcpClient = Listen("POST /stream1 HTTP/1.1")
            Dim buffer(99) As Byte
            ' Receive returns 0 because the server closes the connection without writing any
            ' reply.
            Assert.Equal(0, Receive(client, buffer))
        End Using
    End Sub

    <Fact>
    Public Sub Connections_ShowsCountAndOneLinePerListener()
        StartOnLoopback()
        ' The listeners connect first and then ask at the same moment, so that their handlers
        ' claim slots and start the encoder together.
        Dim clients() As TcpClient = Enumerable.Range(0, 8).Select(Function(n) New TcpClient("127.0.0.1", Port)).ToArray()
        Dim request() As Byte = Text.Encoding.ASCII.GetBytes("GET /stream1 HTTP/1.1" & vbCrLf & vbCrLf)
        For Each client As TcpClient In clients
            client.GetStream().Write(request, 0, request.Length)
        Next
        For Each client As TcpClient In clients
            ' Reading every reply proves that all eight handlers got as far as answering.
            ReadHeaders(client)
        Next
        WaitFor(Function() Form.lblConnections.Text = "Connections: 8", 5)
        Assert.True(Form.lblConnections.Visible)
        Assert.Equal("Connections: 8", Form.lblConnections.Text)
        ' The text must be exactly eight CRLF-separated lines, each showing the loopback address
        ' and a connect time below ten seconds.
        Assert.Matches("^(127\.0\.0\.1   -   00:00:0\d(\r\n|$)){8}$", Form.TxtConnects.Text)
        For Each client As TcpClient In clients
            client.Close()
        Next
    End Sub

    <Fact>
    Public Sub CheckIsMaster_FirstConnectedLeadsUntilItLeaves()
        For i As Integer = 0 To UBound(ArrConnections)
            ' Every slot starts marked as not connected, so only slots 0 and 1 count.
            ArrConnections(i) = New Connections With {.NotConnected = 1}
        Next
        ArrConnections(0) = New Connections With {.ConnectionNumber = 0}
        ArrConnections(1) = New Connections With {.ConnectionNumber = 1}
        Dim server As New Server(Nothing, Music, "")
        Assert.True(server.CheckIsMaster(0, 0))
        ' Slot 0 is connected too, so slot 1 does not lead.
        Assert.False(server.CheckIsMaster(0, 1))
        ArrConnections(0).NotConnected = 1
        ' Once slot 0 is marked as gone, slot 1 leads.
        Assert.True(server.CheckIsMaster(0, 1))
    End Sub

    <Fact>
    Public Sub OpenStream_HandsStreamUrlToTheDesktopsOpener()
        StartOnLoopback()
        Dim recorded As String = Path.Combine(Environment.CurrentDirectory, "xdg-open-stream.mp3")
        ' A file left by an earlier run must not satisfy the wait.
        File.Delete(recorded)
        Form.cmdopen.PerformClick()
        WaitFor(Function() File.Exists(recorded) AndAlso New FileInfo(recorded).Length > 4000, 20)
        Dim reply As String = Text.Encoding.ASCII.GetString(File.ReadAllBytes(recorded))
        Assert.StartsWith("HTTP/1.1 200" & vbCrLf, reply)
        ' More than 4000 bytes must follow the blank line that ends the headers, so audio really
        ' flowed.
        Assert.True(reply.Length > reply.IndexOf(vbCrLf & vbCrLf) + 4000)
    End Sub

    <Fact>
    Public Sub StopServer_EndsThreadsAndStartWorksAgain()
        StartOnLoopback()
        Using client As TcpClient = Listen()
            ReadHeaders(client)
            Form.CmdStart.PerformClick()
            Assert.Equal("Start Server", Form.CmdStart.Text)
            Assert.False(Form.cmdopen.Enabled)
            Assert.Null(EncoderThread)
            Assert.Equal(0, NumConnections)
            ' The listener is closed, so a new connection is refused.
            Assert.Throws(Of SocketException)(Function() New TcpClient("127.0.0.1", Port))
        End Using
        ' Starting again on the same port works only if stopping released the socket.
        Form.CmdStart.PerformClick()
        Assert.Equal("Stop Server", Form.CmdStart.Text)
    End Sub

    <Fact>
    Public Sub Cleanup_DeletesStreamsWrittenOverAnHourAgoThenAllOnClose()
        File.WriteAllText(StreamFile(5), "")
        ' Dated two hours back, so the cleanup tick's age check applies to this file but not to
        ' file 6.
        File.SetLastWriteTime(StreamFile(5), Now.AddHours(-2))
        File.WriteAllText(StreamFile(6), "")
        ' The private timer handler is called through reflection instead of waiting for the timer
        ' to fire.
        GetType(MainForm).GetMethod("TimerCleanup_Tick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(Form, {Nothing, EventArgs.Empty})
        Assert.False(File.Exists(StreamFile(5)))
        Assert.True(File.Exists(StreamFile(6)))
        Form.Close()
        ' Closing the form deletes the remaining stream files; Dispose then finds the form
        ' disposed and returns.
        Assert.False(File.Exists(StreamFile(6)))
    End Sub
End Class
