''' <summary>
''' Each test exercises an mSeedTCP against loopback listeners. The constructor gives each test a
''' fresh instance with two connections and 4-byte commands, and Record stores every CommandResponse
''' in Got under a lock, as strings such as "0 AAAA False". Listen opens a listener on a port the OS
''' chooses and registers it, so Dispose can stop it after both connections are disconnected.
''' StartDevice puts DeviceStub.Serve on such a listener, so answers are the commands upper-cased.
''' Some tests script a peer thread to reset, split or withhold an answer before handing the
''' listener to Serve. Answers to non-blocking sends are awaited by polling Got's count.
''' </summary>
Public Class MSeedTCPTests
    Implements IDisposable

    Private Const Len = 4
    Private ReadOnly Seed As New mSeedTCP
    Private ReadOnly Listeners As New List(Of TcpListener)
    ' Each CommandResponse as "index answer TimeoutExpired"
    Private ReadOnly Got As New List(Of String)

    Public Sub New()
        Assert.Equal(0, Seed.Init(2, Len, 3))
        AddHandler Seed.CommandResponse, AddressOf Record
    End Sub

    Private Sub Record(ByVal ConnectionIndex As Integer, ByRef Response() As Byte, ByVal TimeoutExpired As Boolean)
        ' The lock keeps Record's additions from overlapping with the tests' reads of Got.
        SyncLock Got
            Got.Add(ConnectionIndex & " " & Encoding.ASCII.GetString(Response) & " " & TimeoutExpired)
        End SyncLock
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Seed.Disconnect(0)
        Seed.Disconnect(1)
        For Each L In Listeners
            L.Stop()
        Next
    End Sub

    Private Function Listen() As TcpListener
        ' Port 0 lets the OS pick a free port, and PortOf reads that port back from LocalEndpoint.
        Dim L As New TcpListener(IPAddress.Loopback, 0)
        L.Start()
        Listeners.Add(L)
        Return L
    End Function

    Private Function StartDevice() As TcpListener
        Dim L = Listen()
        ' Serve keeps accepting until Dispose stops the listener; as a background thread it cannot
        ' keep the test process alive.
        Dim Server As New Thread(Sub() DeviceStub.Serve(L)) With {.IsBackground = True}
        Server.Start()
        Return L
    End Function

    Private Shared Function PortOf(ByVal L As TcpListener) As Integer
        Return CType(L.LocalEndpoint, IPEndPoint).Port
    End Function

    Private Sub Connect(ByVal Index As Integer, ByVal L As TcpListener)
        Assert.Equal(0, Seed.Connect(Index, "127.0.0.1", PortOf(L), 1000))
    End Sub

    Private Sub WaitForResponses(ByVal Count As Integer, ByVal msTimeout As Integer)
        Dim Waited = Stopwatch.StartNew()
        ' Stops when enough responses have arrived or time runs out, without failing; the asserts
        ' that follow decide the result.
        While Got.Count < Count AndAlso Waited.ElapsedMilliseconds < msTimeout
            Thread.Sleep(10)
        End While
    End Sub

    ''' <summary>
    ''' Bytes are not padded, so callers pass exactly Len characters.
    ''' </summary>
    Private Shared Function Cmd(ByVal Command As String) As Byte()
        Return Encoding.ASCII.GetBytes(Command)
    End Function

    ''' <summary>
    ''' Sends Command blocking on connection 0 and checks that it returns 0 with Answer in the buffer.
    ''' </summary>
    Private Sub AssertBlockingAnswer(ByVal Command As String, ByVal Answer As String, Optional ByVal IgnoreResponse As Boolean = False)
        Dim Buf = Cmd(Command)
        ' Buf is checked after the send because a blocking send replaces the command bytes with
        ' the answer unless IgnoreResponse is set.
        Assert.Equal(0, Seed.SendCommand(0, Buf, 1000, True, IgnoreResponse))
        Assert.Equal(Answer, Encoding.ASCII.GetString(Buf))
    End Sub

    <Fact>
    Public Sub InitMakesSlotsAndRefusesBadSizes()
        ' A count of -1, a command length of 0 and a third argument of 0 are each refused with 1;
        ' the valid Init that follows leaves slots 0 and 1 unconnected, so index 2 throws.
        Assert.Equal(1, Seed.Init(-1, 4, 3))
        Assert.Equal(1, Seed.Init(2, 0, 3))
        Assert.Equal(1, Seed.Init(2, 4, 0))
        Assert.Equal(0, Seed.Init(2, 4, 3))
        Assert.False(Seed.IsConnected(1))
        Assert.Throws(Of IndexOutOfRangeException)(Function() Seed.IsConnected(2))
    End Sub

    <Fact>
    Public Sub ConnectOpensLinkOrTimesOutWhereNothingListens()
        Dim Closed = Listen()
        Dim ClosedPort = PortOf(Closed)
        ' Starting and then stopping a listener yields a port where nothing listens.
        Closed.Stop()

        Connect(0, StartDevice())
        Assert.True(Seed.IsConnected(0))
        Assert.Equal(1, Seed.Connect(1, "127.0.0.1", ClosedPort, 300))
        Assert.False(Seed.IsConnected(1))
    End Sub

    <Fact>
    Public Sub BlockingSendPutsAnswerInBufferUnlessIgnored()
        Connect(0, StartDevice())
        AssertBlockingAnswer("ab1c", "AB1C")

        ' With IgnoreResponse set, the buffer keeps the command unchanged.
        AssertBlockingAnswer("de2f", "de2f", True)
    End Sub

    <Fact>
    Public Sub NonBlockingSendsRaiseAnswersInOrderWithTheirIndex()
        Dim Device = StartDevice()
        Connect(0, Device)
        Connect(1, Device)
        ' More commands than the queue holds, so the caller waits for room.
        For Each Sent In {"aaaa", "bbbb", "cccc", "dddd"}
            Assert.Equal(0, Seed.SendCommand(0, Cmd(Sent), 1000, False, False))
        Next
        Assert.Equal(0, Seed.SendCommand(1, Cmd("zzzz"), 1000, False, False))
        ' "iiii" asks for no response, so six events are awaited: five on connection 0 and one on
        ' connection 1.
        Assert.Equal(0, Seed.SendCommand(0, Cmd("iiii"), 1000, False, True))
        Assert.Equal(0, Seed.SendCommand(0, Cmd("eeee"), 1000, False, False))

        WaitForResponses(6, 5000)
        SyncLock Got
            ' Results are filtered by index because the two connections may interleave; only the
            ' order within a connection is asserted.
            Assert.Equal({"0 AAAA False", "0 BBBB False", "0 CCCC False", "0 DDDD False", "0 EEEE False"},
                         Got.Where(Function(g) g.StartsWith("0 ")))
            Assert.Equal({"1 ZZZZ False"}, Got.Where(Function(g) g.StartsWith("1 ")))
        End SyncLock
    End Sub

    <Fact>
    Public Sub ResetLinkReconnectsAndSendsTheSameCommandAgain()
        Dim L = Listen()
        Dim Peer As New Thread(Sub()
                                   Dim First = L.AcceptTcpClient()
                                   First.GetStream().Read(New Byte(Len - 1) {}, 0, Len)
                                   ' Closing with a zero linger timeout aborts the link with a
                                   ' reset, and the test expects "abcd" to be sent again to Serve
                                   ' after a reconnect.
                                   First.Client.Close(0)
                                   DeviceStub.Serve(L)
                               End Sub) With {.IsBackground = True}
        Peer.Start()
        Connect(0, L)

        AssertBlockingAnswer("abcd", "ABCD")
        Assert.True(Seed.IsConnected(0))
    End Sub

    <Fact>
    Public Sub AnswerInSegmentsIsReadWholeAndACutOneIsSentAgain()
        Dim L = Listen()
        Dim Peer As New Thread(Sub()
                                   Dim First = L.AcceptTcpClient()
                                   Dim Link = First.GetStream()
                                   Link.Read(New Byte(Len - 1) {}, 0, Len)
                                   ' The answer arrives in two 2-byte pieces 100 ms apart, yet
                                   ' "ABCD" is expected as a whole.
                                   Link.Write(Cmd("AB"), 0, 2)
                                   Thread.Sleep(100)
                                   Link.Write(Cmd("CD"), 0, 2)
                                   Link.Read(New Byte(Len - 1) {}, 0, Len)
                                   ' Only half of the second answer is written before the link
                                   ' closes, so "EFGH" must come from a resend to Serve.
                                   Link.Write(Cmd("EF"), 0, 2)
                                   First.Close()
                                   DeviceStub.Serve(L)
                               End Sub) With {.IsBackground = True}
        Peer.Start()
        Connect(0, L)

        AssertBlockingAnswer("abcd", "ABCD")
        AssertBlockingAnswer("efgh", "EFGH")
    End Sub

    <Fact>
    Public Sub SilentPeerThatStopsListeningEndsInTimeout()
        Dim L = Listen()
        Connect(0, L)
        Using Silent = L.AcceptTcpClient()
            ' The peer is accepted but never answers, and stopping the listener means any
            ' reconnect finds nothing.
            L.Stop()
            Assert.Equal(0, Seed.SendCommand(0, Cmd("abcd"), 200, False, False))

            WaitForResponses(1, 8000)
            ' A timed-out command is expected to report a single null byte with TimeoutExpired
            ' True and to leave the connection down, so a later blocking send is refused.
            Assert.Equal({"0 " & vbNullChar & " True"}, Got)
            Assert.False(Seed.IsConnected(0))
            Assert.NotEqual(0, Seed.SendCommand(0, Cmd("efgh"), 200, True, False))
        End Using
    End Sub

    <Fact>
    Public Sub DisconnectWaitsForPendingCommands()
        Connect(0, StartDevice())
        For Each Sent In {"aaaa", "bbbb", "cccc"}
            Seed.SendCommand(0, Cmd(Sent), 1000, False, False)
        Next

        Assert.Equal(0, Seed.Disconnect(0))
        ' No WaitForResponses is needed here because Disconnect is expected to return only after
        ' all three answers are recorded.
        Assert.Equal(3, Got.Count)
        Assert.False(Seed.IsConnected(0))
    End Sub

End Class
