' Runs one of three TCP roles on a worker thread: a server that accepts many clients and sends
' each outgoing message to all of them, a server that holds one client at a time, or a client that
' keeps reconnecting to a given address. Each Start method stores its settings, clears its own
' stop flag under m_sync and starts a thread whose loop uses zero-timeout polls and sleeps about
' 10 ms per pass. Callers hand bytes in through SendByteMessage, which fills one output queue that
' whichever loop is running drains. Received bytes go out through the NewMessage event, and
' connection changes go out through StatusInfo and the State string, marshalled onto the thread of
' the optional sync object.
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

Namespace TcpSock
Public Class TCPServer
    ''' <summary>
    ''' Settings shared by all three modes. The Set and Start methods write them on the caller's
    ''' thread, and the loop thread started afterwards reads them without the lock.
    ''' </summary>
    Dim m_Port As Integer
    Dim m_IP As String
    Dim m_NoDelay As Boolean

    ''' <summary>
    ''' Bytes waiting to go out, shared by every mode and filled by SendByteMessage. Each loop
    ''' dequeues under m_sync and treats the items as Byte() arrays.
    ''' </summary>
    Dim m_OutputByteQue As New Queue
    ''' <summary>
    ''' The multi-client and client loops add received chunks here under m_sync and also raise them
    ''' through NewMessage; the single-client loop only raises the event.
    ''' </summary>
    Dim m_InputByteQue As New Queue

    ''' <summary>
    ''' The loop threads write this under m_sync. A reader outside the class reads it without taking
    ''' the lock.
    ''' </summary>
    Public State As String = "Stopped"
    ''' <summary>
    ''' Guards both byte queues, the three stop flags, State and instanceIndex. The loops hold it
    ''' only for short steps and release it before raising events.
    ''' </summary>
    Dim m_sync As New Object
    ''' <summary>
    ''' Optional; when Nothing, events are raised directly on the loop thread.
    ''' </summary>
    Private m_syncObj As System.ComponentModel.ISynchronizeInvoke

#Region " Status Event"
    Public Event StatusInfo As Action(Of String)
    Private Sub RaiseStatusEvent(ByVal Info As String)
        ' Raises the event directly when there is no sync object or the caller is already on its
        ' thread. Otherwise Invoke blocks this loop thread until the sync object's thread has run
        ' every handler.
        If Me.m_syncObj Is Nothing OrElse Not Me.m_syncObj.InvokeRequired Then
            RaiseEvent StatusInfo(Info)
        Else
            ' StatusInfoEvent is the delegate field Visual Basic declares behind the StatusInfo
            ' event. It is Nothing while no handler is attached, and then nothing is marshalled.
            If (StatusInfoEvent IsNot Nothing) Then
                Dim args() As Object = {Info}
                Try
                    ' Exceptions from Invoke or from a handler are dropped, so a failing handler
                    ' does not end the loop thread.
                    Me.m_syncObj.Invoke(StatusInfoEvent, args)
                Catch ex As Exception
                    ' ignore if control not loaded
                End Try
            End If
        End If
    End Sub
#End Region

#Region " New Message Event"
    Public Event NewMessage As Action(Of Byte())
    Private Sub RaiseNewMessageEvent(ByVal Bytes As Byte())
        ' Same marshalling as RaiseStatusEvent, with the received array passed as the only
        ' argument.
        If Me.m_syncObj Is Nothing OrElse Not Me.m_syncObj.InvokeRequired Then
            RaiseEvent NewMessage(Bytes)
        Else
            If (NewMessageEvent IsNot Nothing) Then
                Dim args() As Object = {Bytes}
                Try
                    Me.m_syncObj.Invoke(NewMessageEvent, args)
                Catch ex As Exception
                    ' ignore if control not loaded
                End Try
            End If
        End If
    End Sub
#End Region

    ''' <summary>
    ''' sync may be Nothing, and then handlers run on whichever loop thread raised the event.
    ''' </summary>
    Public Sub New(ByVal sync As System.ComponentModel.ISynchronizeInvoke)
        m_syncObj = sync
    End Sub

    ''' <summary>
    ''' Stores the port only; nothing listens until StartMultiClientServerMode, which sets the port
    ''' again.
    ''' </summary>
    Public Sub SetMultiClientServerMode(ByVal Port As Integer)
        m_Port = Port
    End Sub
    ''' <summary>
    ''' Call once per run: a second call starts another thread that reads and clears the same stop
    ''' flag and drains the same output queue.
    ''' </summary>
    Public Sub StartMultiClientServerMode(ByVal Port As Integer, ByVal NoDelay As Boolean)
        m_Port = Port
        m_NoDelay = NoDelay
        ' Cleared before the thread starts, so that an earlier StopConnection does not end this
        ' run at once.
        SyncLock m_sync
            m_StopMultiClientServerMode = False
        End SyncLock

        ' Unlike the single-client thread, this one is not marked background, so it keeps the
        ' process alive until its loop sees the stop flag.
        m_TCPMultiClientServerThread = New Thread(AddressOf TCPServerMultiClient)
        m_TCPMultiClientServerThread.Name = "TCPMultiClientServerThread on Port " & Port.ToString
        m_TCPMultiClientServerThread.Start()
    End Sub
    Private m_TCPMultiClientServerThread As Thread
    Private m_StopMultiClientServerMode As Boolean
    ''' <summary>
    ''' Only requests the stop. The loop thread sees the request on its next pass and does the
    ''' closing itself.
    ''' </summary>
    Public Sub StopMultiClientServerMode()
        SyncLock m_sync
            m_StopMultiClientServerMode = True
        End SyncLock
    End Sub

    ''' <summary>
    ''' Stores the port only; StartSingleClientServerMode sets it again.
    ''' </summary>
    Public Sub SetSingleClientServerMode(ByVal Port As Integer)
        m_Port = Port
    End Sub
    ''' <summary>
    ''' A background thread: a status event that the stopped UI thread never runs leaves it waiting
    ''' in Invoke, and that must not keep the process alive once the window has closed.
    ''' </summary>
    Public Sub StartSingleClientServerMode(ByVal Port As Integer, ByVal NoDelay As Boolean)
        m_Port = Port
        m_NoDelay = NoDelay
        SyncLock m_sync
            m_StopSingleClientServerMode = False
        End SyncLock

        m_TCPSingleClientServerThread = New Thread(AddressOf TCPServerSingleClient)
        m_TCPSingleClientServerThread.Name = "TCPSingleClientServerThread on Port " & Port.ToString
        m_TCPSingleClientServerThread.IsBackground = True
        m_TCPSingleClientServerThread.Start()
    End Sub
    Private m_TCPSingleClientServerThread As Thread
    Private m_StopSingleClientServerMode As Boolean
    ''' <summary>
    ''' Request only. The single-client loop reads and clears the flag on its next pass and closes
    ''' both sockets itself.
    ''' </summary>
    Public Sub StopSingleClientServerMode()
        SyncLock m_sync
            m_StopSingleClientServerMode = True
        End SyncLock

    End Sub
    ''' <summary>
    ''' Stores the address and port without starting the client thread.
    ''' </summary>
    Public Sub SetClientOnlyMode(ByVal IP As String, ByVal Port As Integer)
        m_Port = Port
        m_IP = IP
    End Sub
    Public Sub StartClientOnlyMode(ByVal IP As String, ByVal Port As Integer, ByVal NoDelay As Boolean)
        m_Port = Port
        m_NoDelay = NoDelay
        m_IP = IP
        ' Cleared here rather than on the thread, so that a stop right after this call is kept.
        SyncLock m_sync
            m_StopClientOnlyMode = False
        End SyncLock

        ' Like the multi-client thread, this one is not background.
        m_TCPClientOnlyModeThread = New Thread(AddressOf TCPClient)
        m_TCPClientOnlyModeThread.Name = "TCPClientOnlyModeThread on IP " & IP & " on Port " & Port.ToString
        m_TCPClientOnlyModeThread.Start()
    End Sub
    Private m_TCPClientOnlyModeThread As Thread
    Private m_StopClientOnlyMode As Boolean
    ''' <summary>
    ''' Request only. If Connect is blocking at that moment, the stop takes effect only after
    ''' Connect returns and the next pass begins.
    ''' </summary>
    Public Sub StopClientOnlyMode()
        SyncLock m_sync
            m_StopClientOnlyMode = True
        End SyncLock
    End Sub


    ''' <summary>
    ''' Sets all three stop flags. Flags for modes that are not running stay True until that mode is
    ''' started again: each start clears its own flag.
    ''' </summary>
    Public Sub StopConnection()
        SyncLock m_sync
            m_StopMultiClientServerMode = True
            m_StopSingleClientServerMode = True
            m_StopClientOnlyMode = True
        End SyncLock
    End Sub

    ''' <summary>
    ''' Each pass checks the stop flag, accepts at most one pending client, sends every queued
    ''' output message to all clients, and reads once from each client that is readable, then sleeps
    ''' 10 ms.
    ''' </summary>
    Private Sub TCPServerMultiClient()
        Dim ip As IPAddress = Nothing
        Try

            ' Takes the first host address whose family is not IPv6. If there is none, ip stays
            ' Nothing, the IPEndPoint below throws, and the thread ends with the port-settings
            ' message.
            For n = 0 To Dns.GetHostEntry(My.Computer.Name).AddressList.Length - 1

                If Dns.GetHostEntry(My.Computer.Name).AddressList(n).AddressFamily <> Sockets.AddressFamily.InterNetworkV6 Then
                    ip = Dns.GetHostEntry(My.Computer.Name).AddressList(n)
                    Exit For
                End If
            Next
        Catch ex As Exception
            RaiseStatusEvent("Server could not be started. No network connection available.")
            Exit Sub
        End Try

        Dim serverSocket As Sockets.Socket
        Dim ep As IPEndPoint

        Try
            ' Throws for a Nothing address or a port outside 0 to 65535; both cases end up at the
            ' same status message.
            ep = New IPEndPoint(ip, m_Port)
            serverSocket = New Sockets.Socket(ep.Address.AddressFamily, SocketType.Stream, ProtocolType.Tcp)

            If m_NoDelay Then
                serverSocket.SetSocketOption(SocketOptionLevel.Tcp, SocketOptionName.NoDelay, 1)
            End If
        Catch ex As Exception
            RaiseStatusEvent("Server could not be started. Check Port settings.")
            Exit Sub
        End Try

        ' Tracks the number of non-Nothing entries in sockList and only feeds the status text and
        ' State.
        Dim clientCount As Integer = 0
        ' Slots are reused: a disconnect sets its entry to Nothing instead of removing it, so an
        ' index stays tied to one client while it is connected. Capacity 256 only presizes the
        ' list; Add grows it past that.
        Dim sockList As New ArrayList          'list of tcpSock
        sockList.Capacity = 256

        Dim ie As Integer

        Dim ic As Integer

        Try
            ' Non-blocking, so after a readable Poll, Accept returns at once; Listen asks for a
            ' backlog of 32 waiting connections.
            serverSocket.Blocking = False
            serverSocket.Bind(ep)
            serverSocket.Listen(32)
        Catch ex As Exception
            serverSocket.Close()
            MessageBox.Show("Could not create Server, Port " & m_Port & " is already in use.")
            Exit Sub
        End Try

        SyncLock m_sync
            State = "Started"
        End SyncLock

        Console.WriteLine("{0}: listening to port {1}", Dns.GetHostName(), ep.Port)
        RaiseStatusEvent("Server on Port" & m_Port & " started - Client count: " & clientCount)
        Dim i As Integer

        ' Runs until a stop request; the only exit is the Exit While in the stop branch.
        While 1

            Dim stopNow As Boolean
            SyncLock m_sync
                ' Read and cleared together, so each stop request is consumed once.
                stopNow = m_StopMultiClientServerMode
                m_StopMultiClientServerMode = False
            End SyncLock
            ' The lock is not held while stopping: each status event waits for the sync object's
            ' thread, which may itself be waiting for the lock in SendByteMessage.
            If stopNow Then
                Try
                    serverSocket.Shutdown(SocketShutdown.Both)
                Catch
                End Try

                serverSocket.Close()
                serverSocket = Nothing

                ' The listening socket is already closed, so no new client can arrive. Each
                ' remaining client is shut down, closed and reported with its own status event,
                ' which brings clientCount back to zero.
                For i = 0 To sockList.Count - 1
                    If Not sockList(i) Is Nothing Then
                        DirectCast(sockList(i), TcpSock).tcpSock.Shutdown(SocketShutdown.Both)
                        DirectCast(sockList(i), TcpSock).tcpSock.Close()
                        Console.WriteLine("Client {0} disconnected.", i)
                        clientCount -= 1
                        RaiseStatusEvent("Client " & DirectCast(sockList(i), TcpSock).tcpClientIP.ToString & " disconnected, client count " & clientCount)
                        sockList(i) = Nothing
                    End If
                Next
                SyncLock m_sync
                    State = "Stopped"
                End SyncLock
                Console.WriteLine("MultiClientServer on Port " & m_Port & " disposed.")
                RaiseStatusEvent("Server on Port" & m_Port & "stopped.")

                Exit While
            End If

            'test if new client can be accepted
            If serverSocket.Poll(0, SelectMode.SelectRead) Then
                Dim found As Boolean = False
                Dim client As TcpSock = AcceptClient(serverSocket)
                ' When the pending connection was reset, the rest of this pass is skipped,
                ' including the sleep, and the loop goes back to the stop check.
                If client Is Nothing Then Continue While
                ' Fills the first Nothing slot: for entries [A, Nothing, C], the new client takes
                ' index 1. With no free slot, Add appends and returns the new index, which would
                ' be 3 for [A, B, C].
                For ie = 0 To sockList.Count - 1
                    If sockList(ie) Is Nothing Then
                        sockList(ie) = client
                        found = True
                        Exit For
                    End If
                Next
                If Not found Then
                    ie = sockList.Add(client)
                End If
                Console.WriteLine("Client {0} connected.", ie)
                Console.WriteLine(DirectCast(sockList(ie), TcpSock).tcpSock.RemoteEndPoint.ToString)

                clientCount += 1

                SyncLock m_sync
                    State = "Connected " & clientCount
                End SyncLock
                RaiseStatusEvent("Client " & DirectCast(sockList(ie), TcpSock).tcpClientIP.ToString & " connected, client count " & clientCount)
            End If

            ' The lock is held while sending, so SendByteMessage callers wait until the whole
            ' queue has been written to every client.
            SyncLock m_sync
                'write messages from outputstring to all clients
                While m_OutputByteQue.Count > 0
                    ' One Try covers the whole broadcast of a message. If SendBytes throws for one
                    ' client, the remaining clients miss that message, which is already dequeued
                    ' and is not retried.
                    Try
                        Dim Arr As Byte() = DirectCast(m_OutputByteQue.Dequeue(), Byte())
                        For ic = 0 To sockList.Count - 1
                            If sockList(ic) IsNot Nothing Then
                                sockList(ic).SendBytes(Arr)
                            End If
                        Next
                    Catch
                    End Try
                End While
            End SyncLock

            'write messages from socket to inputstring list and InputBox for each client
            For i = 0 To sockList.Count - 1
                If Not DirectCast(sockList(i), TcpSock) Is Nothing AndAlso DirectCast(sockList(i), TcpSock).tcpSock.Poll(0, SelectMode.SelectRead) Then
                    ' NB this returns true if connection closed too!
                    Dim ByteMsg As Byte() = Nothing
                    ' A result above zero is a message. Zero or less is taken as the peer closing,
                    ' and the slot is freed.
                    If DirectCast(sockList(i), TcpSock).RecvBytes(ByteMsg) > 0 Then
                        SyncLock m_sync
                            ' The chunk is queued under the lock, and the event is raised after
                            ' the lock is released, since Invoke may wait for the sync object's
                            ' thread.
                            m_InputByteQue.Enqueue(ByteMsg)
                        End SyncLock

                        'write ReceivedString to Inputbox, pass through event to GUI
                        RaiseNewMessageEvent(ByteMsg)
                    Else
                        ' Shutdown throws where the peer reset the connection.
                        Try
                            DirectCast(sockList(i), TcpSock).tcpSock.Shutdown(SocketShutdown.Both)
                        Catch
                        End Try
                        DirectCast(sockList(i), TcpSock).tcpSock.Close()
                        Console.WriteLine("Client {0} disconnected.", i)
                        clientCount -= 1
                        SyncLock m_sync
                            State = "Connected " & clientCount
                        End SyncLock
                        RaiseStatusEvent("Client " & DirectCast(sockList(i), TcpSock).tcpClientIP.ToString & " disconnected, client count " & clientCount)
                        ' Freeing the slot lets the next accepted client reuse index i.
                        sockList(i) = Nothing

                    End If
                End If
            Next
            ' Every socket check in the pass is a zero-timeout poll, so this sleep sets the loop's
            ' pace and keeps it from spinning.
            Thread.Sleep(10)
        End While
    End Sub

    ''' <summary>
    ''' Same setup as the multi-client loop, but with Listen(0) and one client at a time. On each
    ''' accept it sends two shared arrays carrying the instance number before reporting the client.
    ''' </summary>
    Private Sub TCPServerSingleClient()
        Dim ip As IPAddress = Nothing
        Dim appCount As Integer
        Try

            For i = 0 To Dns.GetHostEntry(My.Computer.Name).AddressList.Length - 1

                If Dns.GetHostEntry(My.Computer.Name).AddressList(i).AddressFamily <> Sockets.AddressFamily.InterNetworkV6 Then
                    ip = Dns.GetHostEntry(My.Computer.Name).AddressList(i)
                    Exit For
                End If
            Next
        Catch ex As Exception
            RaiseStatusEvent("Server could not be started. No network connection available.")
            Exit Sub
        End Try

        Dim serverSocket As Sockets.Socket
        Dim ep As IPEndPoint

        Try
            ep = New IPEndPoint(ip, m_Port)
            serverSocket = New Sockets.Socket(ep.Address.AddressFamily, SocketType.Stream, ProtocolType.Tcp)

            If m_NoDelay Then
                serverSocket.SetSocketOption(SocketOptionLevel.Tcp, SocketOptionName.NoDelay, 1)
            End If
        Catch ex As Exception
            RaiseStatusEvent("Server could not be started. Check Port settings.")
            Exit Sub
        End Try

        Dim clientSock As TcpSock = Nothing
        Dim digit As Char
        Dim instanceIndex As Integer

        Try
            serverSocket.Blocking = False
            serverSocket.Bind(ep)
            ' While a client is held, Poll is not called on this socket, so further connections
            ' wait in the backlog until the current client disconnects.
            serverSocket.Listen(0)
        Catch ex As Exception
            serverSocket.Close()
            RaiseStatusEvent("Could not create Server, Port " & m_Port & " is already in use.")
            Exit Sub
        End Try

        SyncLock m_sync
            State = "Started"
        End SyncLock

        Console.WriteLine("{0}: listening to port {1}", Dns.GetHostName(), ep.Port)
        RaiseStatusEvent("Server on Port " & m_Port & " started.")

        ' Starts at 1 and adds one per running process whose name contains "PB_Desktop_Streamer".
        ' instanceIndex below is appCount - 1, which is that process count and never negative.
        appCount = 1

        Try
            ' Counted once per thread start, so processes started later do not change the number
            ' sent to clients. An exception while listing leaves the count where it stopped.
            For Each prs As System.Diagnostics.Process In System.Diagnostics.Process.GetProcesses()
                If prs.ProcessName.Contains("PB_Desktop_Streamer") Then
                    appCount += 1
                End If
            Next
        Catch ex As Exception
        End Try

        While 1

            Dim stopNow As Boolean
            SyncLock m_sync
                stopNow = m_StopSingleClientServerMode
                m_StopSingleClientServerMode = False
            End SyncLock
            ' Stopped outside the lock, as in the multi-client loop.
            If stopNow Then
                ' The listening socket is closed first, then the held client is shut down and
                ' closed.
                serverSocket.Close()
                serverSocket = Nothing

                If clientSock IsNot Nothing Then
                    clientSock.tcpSock.Shutdown(Net.Sockets.SocketShutdown.Both)
                    clientSock.tcpSock.Close()
                    clientSock = Nothing
                End If

                SyncLock m_sync
                    State = "Stopped"
                End SyncLock
                Console.WriteLine("SingleClientServer on Port " & m_Port & " disposed.")
                RaiseStatusEvent("Server on Port " & m_Port & " stopped.")
                Exit While
            End If

            'test if new client can be accepted
            If clientSock Is Nothing AndAlso serverSocket.Poll(0, SelectMode.SelectRead) Then
                clientSock = AcceptClient(serverSocket)
                If clientSock Is Nothing Then Continue While
                SyncLock m_sync
                    instanceIndex = appCount - 1
                End SyncLock

                ' Writes the decimal digits of instanceIndex as character codes into the shared
                ' message array. For 12, position 25 gets 49 ('1') and 26 gets 50 ('2'). Positions
                ' not written keep earlier contents. For 5, positions 24 and 25 stay as they were.
                If instanceIndex < 10 Then
                    digit = instanceIndex.ToString.Substring(0, 1)
                    UDPSender.CITP_Bytes_PNam_Message(26) = Convert.ToByte(digit)
                End If
                If instanceIndex < 100 And instanceIndex > 9 Then
                    digit = instanceIndex.ToString.Substring(0, 1)
                    UDPSender.CITP_Bytes_PNam_Message(25) = Convert.ToByte(digit)
                    digit = instanceIndex.ToString.Substring(1, 1)
                    UDPSender.CITP_Bytes_PNam_Message(26) = Convert.ToByte(digit)
                End If

                If instanceIndex < 1000 And instanceIndex > 99 Then
                    digit = instanceIndex.ToString.Substring(0, 1)
                    UDPSender.CITP_Bytes_PNam_Message(24) = Convert.ToByte(digit)
                    digit = instanceIndex.ToString.Substring(1, 1)
                    UDPSender.CITP_Bytes_PNam_Message(25) = Convert.ToByte(digit)
                    digit = instanceIndex.ToString.Substring(2, 1)
                    UDPSender.CITP_Bytes_PNam_Message(26) = Convert.ToByte(digit)
                End If
                ' Both arrays reach the client before anything from the output queue, which is
                ' drained later in the same pass.
                clientSock.SendBytes(UDPSender.CITP_Bytes_PNam_Message)

                ' The second array gets the same digits two bytes apart, ending at position 30.
                ' For 12, position 28 gets 49 and position 30 gets 50; for 345, positions 26, 28
                ' and 30 get 51, 52 and 53. A number of 1000 or more changes neither array.
                If instanceIndex < 10 Then
                    digit = instanceIndex.ToString.Substring(0, 1)
                    UDPSender.CITP_Bytes_MSEX_SInf_Message(30) = Convert.ToByte(digit)
                End If
                If instanceIndex < 100 And instanceIndex > 9 Then
                    digit = instanceIndex.ToString.Substring(0, 1)
                    UDPSender.CITP_Bytes_MSEX_SInf_Message(28) = Convert.ToByte(digit)
                    digit = instanceIndex.ToString.Substring(1, 1)
                    UDPSender.CITP_Bytes_MSEX_SInf_Message(30) = Convert.ToByte(digit)
                End If

                If instanceIndex < 1000 And instanceIndex > 99 Then
                    digit = instanceIndex.ToString.Substring(0, 1)
                    UDPSender.CITP_Bytes_MSEX_SInf_Message(26) = Convert.ToByte(digit)
                    digit = instanceIndex.ToString.Substring(1, 1)
                    UDPSender.CITP_Bytes_MSEX_SInf_Message(28) = Convert.ToByte(digit)
                    digit = instanceIndex.ToString.Substring(2, 1)
                    UDPSender.CITP_Bytes_MSEX_SInf_Message(30) = Convert.ToByte(digit)
                End If

                clientSock.SendBytes(UDPSender.CITP_Bytes_MSEX_SInf_Message)

                SyncLock m_sync
                    State = "Connected"
                End SyncLock
                Console.WriteLine("Client connected.")
                Console.WriteLine(clientSock.tcpSock.RemoteEndPoint.ToString)
                RaiseStatusEvent("Client " & clientSock.tcpClientIP.ToString & " connected to Port " & m_Port & ".")
            End If


            ' Runs even with no client held. SendBytes on Nothing then throws, the empty Catch
            ' takes it, and each queued message is dropped.
            SyncLock m_sync
                'write messages from outputstring to client
                While m_OutputByteQue.Count > 0
                    Try
                        clientSock.SendBytes(DirectCast(m_OutputByteQue.Dequeue(), Byte()))
                    Catch
                    End Try
                End While
            End SyncLock

            'write messages from socket to inputbox for client
            If Not clientSock Is Nothing AndAlso clientSock.tcpSock.Poll(0, SelectMode.SelectRead) Then
                Dim ByteMsg As Byte() = Nothing
                ' Zero or less ends this connection only. The thread keeps listening and can
                ' accept the next client on a later pass.
                If clientSock.RecvBytes(ByteMsg) > 0 Then
                    RaiseNewMessageEvent(ByteMsg)
                Else
                    ' Shutdown throws where the peer reset the connection.
                    Try
                        clientSock.tcpSock.Shutdown(SocketShutdown.Both)
                    Catch
                    End Try
                    clientSock.tcpSock.Close()
                    clientSock = Nothing

                    SyncLock m_sync
                        State = "Disconnected"
                    End SyncLock
                    Console.WriteLine("Client disconnected.")
                    RaiseStatusEvent("Client disconnected")
                End If
            End If
            Thread.Sleep(10)
        End While
    End Sub

    ''' <summary>
    ''' The next pending connection, or Nothing where the peer reset it before it was accepted.
    ''' </summary>
    Private Function AcceptClient(ByVal serverSocket As Sockets.Socket) As TcpSock
        ' Declared outside the Try so the Catch can close a socket that Accept returned when the
        ' TcpSock constructor throws a SocketException.
        Dim accepted As Sockets.Socket = Nothing
        Try
            accepted = serverSocket.Accept
            Return New TcpSock(accepted)
        Catch ex As SocketException
            If accepted IsNot Nothing Then accepted.Close()
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Each pass checks the stop flag, connects if there is no socket, then sends queued output and
    ''' reads the bytes waiting. Any failure drops the socket, and the next pass connects again, so
    ''' the loop keeps retrying until stopped.
    ''' </summary>
    Private Sub TCPClient()

        Dim ip As IPAddress = Nothing
        Try
            ' The local address only decides the address family of the socket created below;
            ' Connect itself goes to m_IP and m_Port.
            For i = 0 To Dns.GetHostEntry(My.Computer.Name).AddressList.Length - 1

                If Dns.GetHostEntry(My.Computer.Name).AddressList(i).AddressFamily <> Sockets.AddressFamily.InterNetworkV6 Then
                    ip = Dns.GetHostEntry(My.Computer.Name).AddressList(i)
                    Exit For
                End If
            Next
        Catch ex As Exception
            RaiseStatusEvent("Server could not be started. No network connection available.")
            Exit Sub
        End Try

        Dim clientSocket As Sockets.Socket = Nothing

        Dim ep As IPEndPoint
        Dim sin As Integer

        Try
            ' Throws for a port out of range or when no non-IPv6 local address was found.
            ep = New IPEndPoint(ip, m_Port)
        Catch ex As Exception
            RaiseStatusEvent("Client could not be started. Check Port settings.")
            Exit Sub
        End Try
        sin = 0

        SyncLock m_sync
            State = "Waiting for connection..."
        End SyncLock

        Console.WriteLine("Trying to connect to IP " & m_IP & " on Port " & m_Port)
        RaiseStatusEvent("Waiting for connection...")

        While 1

            Dim stopNow As Boolean
            SyncLock m_sync
                ' Only read, not cleared, unlike in the server loops, so the flag stays True after
                ' this thread ends until StartClientOnlyMode clears it.
                stopNow = m_StopClientOnlyMode
            End SyncLock
            ' Stopped outside the lock, as in the multi-client loop.
            If stopNow Then
                If Not clientSocket Is Nothing Then
                    clientSocket.Close()
                    clientSocket = Nothing
                End If
                SyncLock m_sync
                    State = "Stopped"
                End SyncLock
                Console.WriteLine("Client on Port " & m_Port & " disposed.")
                RaiseStatusEvent("Client stopped.")
                Exit While
            End If

            'try connect
            If clientSocket Is Nothing Then
                Try
                    clientSocket = New Sockets.Socket(ep.Address.AddressFamily, SocketType.Stream, ProtocolType.Tcp)

                    If m_NoDelay Then
                        clientSocket.SetSocketOption(SocketOptionLevel.Tcp, SocketOptionName.NoDelay, 1)
                    End If

                    ' The socket is blocking, so Connect waits until it succeeds or fails. A
                    ' failure closes clientSocket and sets it back to Nothing, and the next pass
                    ' retries about 10 ms later.
                    clientSocket.Connect(m_IP, m_Port)

                    SyncLock m_sync
                        State = "Connected"
                    End SyncLock
                    Console.WriteLine("Client connected.")
                    RaiseStatusEvent("Client connected.")

                Catch ex As Exception
                    If clientSocket IsNot Nothing Then clientSocket.Close()
                    clientSocket = Nothing
                End Try
            End If

            'already connected? -> send or receive data
            If Not clientSocket Is Nothing Then
                Try
                    ' Output is sent only when no received bytes are waiting, so incoming data is
                    ' read before more is written. Each dequeued Object has to be a Byte() array
                    ' for Send.
                    If clientSocket.Connected And clientSocket.Available = 0 Then
                        'write messages from outputstring to socket
                        SyncLock m_sync
                            While m_OutputByteQue.Count > 0
                                Try
                                    clientSocket.Send(m_OutputByteQue.Dequeue())
                                Catch
                                End Try
                            End While
                        End SyncLock
                    End If

                    'write messages from socket to inputstring
                    If clientSocket.Poll(0, SelectMode.SelectRead) Then
                        ' After a readable Poll, an Available of 0 means the peer closed: Arr(-1)
                        ' makes an empty array, its Length is 0, and the Else branch closes the
                        ' socket. With 5 bytes waiting, Arr has 5 elements and all five are read.
                        sin = clientSocket.Available
                        Dim Arr(sin - 1) As Byte
                        Try
                            sin = clientSocket.Receive(Arr, 0, sin, SocketFlags.None)
                        Catch
                        End Try

                        If Arr.Length > 0 Then
                            SyncLock m_sync
                                m_InputByteQue.Enqueue(Arr)
                            End SyncLock

                            'write ReceivedString to Inputbox, pass through event to GUI
                            RaiseNewMessageEvent(Arr)
                        Else
                            clientSocket.Close()
                            clientSocket = Nothing

                            SyncLock m_sync
                                State = "Disconnected"
                            End SyncLock
                            Console.WriteLine("Client disconnected.")
                            RaiseStatusEvent("Client disconnected from Server.")
                        End If


                    End If
                Catch
                    ' Any exception in the send or receive step closes the socket. clientSocket
                    ' becomes Nothing, so the next pass reconnects.
                    clientSocket.Close()
                    clientSocket = Nothing
                    SyncLock m_sync
                        State = "Disconnected"
                    End SyncLock
                    Console.WriteLine("Client disconnected.")
                    RaiseStatusEvent("Client disconnected")
                End Try

            End If
            Thread.Sleep(10)
        End While
    End Sub

    ''' <summary>
    ''' Can be called from any thread; the message waits until the running loop's next pass. The
    ''' queue is not cleared on stop, so a message sent while no loop runs stays for the next mode
    ''' started.
    ''' </summary>
    Public Sub SendByteMessage(ByVal Message As Object)
        SyncLock m_sync
            m_OutputByteQue.Enqueue(Message)
        End SyncLock
    End Sub


End Class
End Namespace
