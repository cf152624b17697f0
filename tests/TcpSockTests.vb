Imports PBDesktopStreamer.TcpSock

''' <summary>
''' TcpSock.TCPServer through its public calls, in the two modes the program does not use itself.
''' </summary>
Public Class TcpSockTests

    <Fact>
    Public Sub MultiClientServerSendsToEveryClientAndRaisesWhatEachSends()
        ' With Nothing as the sync object, NewMessage may be raised on any thread, so the
        ' BlockingCollection hands each message to the test thread, which waits on TryTake with a
        ' timeout.
        Dim server As New TCPServer(Nothing)
        Dim received As New Concurrent.BlockingCollection(Of Byte())
        AddHandler server.NewMessage, Sub(bytes) received.Add(bytes)
        ' A stop of every mode before the start does not stop it.
        server.StopConnection()
        server.StartMultiClientServerMode(6950, True)
        ' State reads as plain text: "Started" while listening, "Connected n" counting the
        ' clients, and "Stopped" afterwards.
        Assert.True(WaitFor(Function() server.State = "Started", 5))
        Using a As New TcpClient, b As New TcpClient
            a.Connect(HostAddress(), 6950)
            b.Connect(HostAddress(), 6950)
            ' Both clients must be counted before sending; otherwise a client that has not been
            ' accepted yet could miss the message sent to every client.
            Assert.True(WaitFor(Function() server.State = "Connected 2", 5))
            server.SendByteMessage(New Byte() {1, 2, 3})
            For Each client In {a, b}
                Dim got(2) As Byte
                client.GetStream().Read(got, 0, 3)
                Assert.Equal({1, 2, 3}, got)
            Next
            ' The write comes from b, the second client, which shows that messages from any client
            ' reach NewMessage, not just those from the first.
            b.GetStream().Write({9}, 0, 1)
            Dim message As Byte() = Nothing
            Assert.True(received.TryTake(message, 5000))
            Assert.Equal({9}, message)
            ' Closing a should drop the count from 2 to 1, which shows the server notices a client
            ' leaving.
            a.Close()
            Assert.True(WaitFor(Function() server.State = "Connected 1", 5))
        End Using
        server.StopMultiClientServerMode()
        Assert.True(WaitFor(Function() server.State = "Stopped", 5))
        ' Once the server is stopped, nothing listens on port 6950, so a fresh connect is refused.
        Assert.Throws(Of SocketException)(Sub() Call New TcpClient().Connect(HostAddress(), 6950))
    End Sub

    <Fact>
    Public Sub ClientOnlyModeSendsReceivesAndReconnects()
        ' Port 0 makes the system pick a free port, and stopping the listener leaves that port
        ' free with nothing listening, so the client's first tries are refused.
        Dim listener As New TcpListener(HostAddress(), 0)
        listener.Start()
        Dim port = CType(listener.LocalEndpoint, IPEndPoint).Port
        listener.Stop()
        Dim client As New TCPServer(Nothing)
        Dim received As New Concurrent.BlockingCollection(Of Byte())
        AddHandler client.NewMessage, Sub(bytes) received.Add(bytes)
        ' These bytes are sent before the mode starts; the peer later reads exactly {4, 5}, so a
        ' message sent before any connection is kept until one exists.
        client.SendByteMessage(New Byte() {4, 5})
        client.StartClientOnlyMode(HostAddress().ToString(), port, True)
        ' Refused, it tries again every pass, and leaves no socket open from each try.
        Thread.Sleep(500)
        ' The entries of /proc/self/fd are this process's open descriptors on Linux; the margin of
        ' 10 allows for other handles opened during the second of retries.
        Dim open = Directory.GetFiles("/proc/self/fd").Length
        Thread.Sleep(1000)
        Assert.InRange(Directory.GetFiles("/proc/self/fd").Length, 0, open + 10)
        listener = New TcpListener(HostAddress(), port)
        listener.Start()
        Using peer = listener.AcceptTcpClient()
            Dim got(1) As Byte
            peer.GetStream().Read(got, 0, 2)
            Assert.Equal({4, 5}, got)
            peer.GetStream().Write({7}, 0, 1)
            Dim message As Byte() = Nothing
            Assert.True(received.TryTake(message, 5000))
            Assert.Equal({7}, message)
        End Using
        ' The peer has gone: the client connects again.
        listener.Server.ReceiveTimeout = 5000
        ' A second accept shows the client connected again after the first peer closed.
        Using again = listener.AcceptTcpClient()
            Assert.True(WaitFor(Function() client.State = "Connected", 5))
            client.StopClientOnlyMode()
            Assert.True(WaitFor(Function() client.State = "Stopped", 5))
        End Using
        listener.Stop()
    End Sub

    ''' <summary>
    ''' With a sync object, each mode is stopped while that object's thread queues messages. The
    ''' stop's status events wait for that thread, so the server must not hold its lock meanwhile.
    ''' </summary>
    <Fact>
    Public Sub EachModeStopsWhileTheSyncThreadQueuesMessages()
        ' The control is built on its own STA thread running a message loop, so that BeginInvoke
        ' has a thread on which to run queued work.
        Dim sync As Control = Nothing
        Dim ui As New Thread(Sub()
                                 sync = New Control()
                                 sync.CreateControl()
                                 Application.Run()
                             End Sub) With {.IsBackground = True}
        ui.SetApartmentState(ApartmentState.STA)
        ui.Start()
        ' BeginInvoke needs the control's handle, so the test waits until the handle exists.
        Assert.True(WaitFor(Function() sync IsNot Nothing AndAlso sync.IsHandleCreated, 10))
        ' Each mode gets its own port, so sockets left by one mode do not affect the next; nothing
        ' listens on 6962, so client-only mode keeps retrying but is not "Stopped".
        Dim starts As Action(Of TCPServer)() = {
            Sub(s) s.StartMultiClientServerMode(6960, True),
            Sub(s) s.StartSingleClientServerMode(6961, True),
            Sub(s) s.StartClientOnlyMode(HostAddress().ToString(), 6962, True)}
        For Each start In starts
            Dim server As New TCPServer(sync)
            Dim lastStatus = ""
            AddHandler server.StatusInfo, Sub(info) lastStatus = info
            start(server)
            Assert.True(WaitFor(Function() server.State <> "Stopped", 5))
            ' StopConnection and 500 sends run on the sync thread; if WaitOne returns false after
            ' 5000 ms, that work did not finish, which is the case the interrupt below handles.
            Dim queued = sync.BeginInvoke(Sub()
                                               server.StopConnection()
                                               Try
                                                   For n = 1 To 500
                                                       server.SendByteMessage(New Byte() {1})
                                                       Thread.Sleep(1)
                                                   Next
                                               Catch ex As ThreadInterruptedException
                                               End Try
                                           End Sub).AsyncWaitHandle.WaitOne(5000)
            ' Where the two wait for each other, the interrupt frees the sync object's thread.
            If Not queued Then ui.Interrupt()
            Assert.True(queued)
            ' A last status ending "stopped." shows that the stop's status event got through the
            ' sync thread.
            Assert.True(WaitFor(Function() server.State = "Stopped" AndAlso lastStatus.EndsWith("stopped."), 5))
        Next
        ' Leaving the message loop lets the background UI thread end.
        sync.BeginInvoke(Sub() Application.ExitThread())
    End Sub
End Class
