''' <summary>
''' Tests servers and clients over loopback sockets: ID agreement, message routing, removal of
''' closing and silent clients, failure reporting, keep-alive timing, UDP datagrams and the debug
''' log. Some tests go through an IPConnectionManager. Others build TCPServerClass or TCPClientClass
''' directly, so that handlers are attached before OpenConnection starts the control thread. A raw
''' TcpClient or TcpListener plays the other side, so the exact bytes can be written and checked.
''' Helpers turn events into blocking collections, and most waits take a timeout, so a missing event
''' fails an assertion rather than hanging.
''' </summary>
Public Class ServerTests

    <Fact>
    Public Sub ServerAgreesIDsRoutesMessagesAndRemovesClosingClient()
        Dim port = FreePort()
        Dim connected As New BlockingCollection(Of IPServerClientInterface)
        Dim disconnected As New BlockingCollection(Of IPServerClientInterface)
        ' Created as the manager creates it, so that the handlers are there before it starts.
        Using server As New TCPServerClass(New List(Of Integer) From {10, 20}), tcp As New TcpClient()
            ' WatchServer is attached before OpenConnection, so the first status,
            ' CREATING_SERVER_PORT, cannot be missed.
            Dim states = WatchServer(server)
            WatchClients(server, connected, disconnected)
            server.OpenConnection(port, Nothing)
            Assert.True(WaitFor(states, IPServerInterface.ServerStateEnum.CREATING_SERVER_PORT, 5000))
            ' WaitFor consumes what it passes over, so this second wait sees only states raised
            ' after CREATING_SERVER_PORT, which checks their order.
            Assert.True(WaitFor(states, IPServerInterface.ServerStateEnum.SERVER_CREATION_COMPLETE, 5000))
            tcp.Connect(IPAddress.Loopback, port)
            Dim stream = tcp.GetStream()
            Dim serverClient As IPServerClientInterface = Nothing
            Assert.True(connected.TryTake(serverClient, 5000))
            ' The server client's IPEndPoint is the far end of the accepted socket, so it equals
            ' this TcpClient's local endpoint.
            Assert.Equal(tcp.Client.LocalEndPoint, serverClient.IPEndPoint)
            Dim received = WatchMessages(serverClient)

            ' IDs 10 and 11, then 10 again: the server supports 10 of them, once.
            Send(stream, 3, 0, 10, 0, 11, 0, 10, 0)
            ' The reply carries ID 4 and lists only 10. ID 11 is not among the server's {10, 20},
            ' and the repeated 10 is listed once.
            Assert.Equal({4, 0, 10, 0}, Receive(stream))
            Send(stream, 10, 0, 1, 2, 3)
            ' NextMessage passes over the ID-3 message, which the handler may also have recorded.
            Assert.Equal({10, 0, 1, 2, 3}, NextMessage(received, 10))
            ' 13 = 8 bytes of the ID message + 5 bytes of this one, so every received byte is
            ' counted, not only application data.
            Assert.Equal(13, serverClient.TotalDataBytesReceived)

            ' Only the requested ID is handed on: had ID 20 been, it would be read first.
            Assert.False(server.SendData({20, 0, 9}))
            ' True because the raw client requested 10, so its server client took the message and
            ' wrote it to the socket.
            Assert.True(server.SendData({10, 0, 7}))
            Assert.Equal({10, 0, 7}, Receive(stream))

            ' ID 5 is the message TCPClientClass.CloseConnection sends. The server flags the
            ' client, and the removal timer takes it out within about half a second.
            Send(stream, 5, 0, &HFC)
            Dim removed As IPServerClientInterface = Nothing
            Assert.True(disconnected.TryTake(removed, 5000))
            ' The removed object is the same instance that was reported on connect, not a copy.
            Assert.Same(serverClient, removed)

            ' A client that closes its end is seen as closed, not read from again and again.
            Using closing As New TcpClient()
                closing.Connect(IPAddress.Loopback, port)
                Dim closingClient As IPServerClientInterface = Nothing
                Assert.True(connected.TryTake(closingClient, 5000))
                closing.Close()
                Assert.True(SpinWait.SpinUntil(Function() Not CType(closingClient.Client, TcpClient).Connected, 5000))
            End Using

            ' A second server on the port in use fails and says so.
            Using second As New TCPServerClass(New List(Of Integer) From {10})
                Dim secondStates = WatchServer(second)
                second.OpenConnection(port, Nothing)
                ' The first server still holds the port, so binding fails and the second server
                ' reports SERVER_CREATION_FAILED.
                Assert.True(WaitFor(secondStates, IPServerInterface.ServerStateEnum.SERVER_CREATION_FAILED, 5000))
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub DisposeEndsEverythingPromptlyAndFreesThePort()
        Dim port = FreePort()
        Dim manager As New IPConnectionManager()
        StartServer(manager, port, New BlockingCollection(Of IPServerClientInterface), New BlockingCollection(Of IPServerClientInterface))
        Dim client = manager.CreateClientConnection(TCP, IPAddress.Loopback, port, New List(Of Integer) From {10, 11})
        ' Polling the agreed IDs shows the connection is complete. The server agrees to 10 only,
        ' so the list becomes exactly {10}.
        Assert.True(SpinWait.SpinUntil(Function() client.MySupportedIDs.SequenceEqual({10}), 5000))

        Dim watch = Stopwatch.StartNew()
        manager.Dispose()
        ' Dispose must stop the listener, the clients and their threads within five seconds.
        Assert.InRange(watch.ElapsedMilliseconds, 0, 5000)
        Dim listener As New TcpListener(IPAddress.Any, port)
        ' Start throws if the disposed server still held the port, so reaching Stop shows the port
        ' was freed.
        listener.Start()
        listener.Stop()
    End Sub

End Class

Public Class ClientTests

    <Fact>
    Public Sub ClientAgreesIDsExchangesMessagesAndCloses()
        Dim port = FreePort()
        Dim connected As New BlockingCollection(Of IPServerClientInterface)
        Dim disconnected As New BlockingCollection(Of IPServerClientInterface)
        Using manager As New IPConnectionManager()
            StartServer(manager, port, connected, disconnected)
            Dim client = manager.CreateClientConnection(TCP, IPAddress.Loopback, port, New List(Of Integer) From {10, 11})
            ' A handler added after CreateClientConnection returns may miss CONNECTION_OK.
            Assert.True(SpinWait.SpinUntil(Function() client.MySupportedIDs.SequenceEqual({10}), 5000))
            Dim serverClient As IPServerClientInterface = Nothing
            Assert.True(connected.TryTake(serverClient, 5000))
            Dim serverReceived = WatchMessages(serverClient)
            ' Handlers are attached on both ends before any data moves, so no message is missed.
            Dim clientReceived = WatchMessages(client)

            Assert.True(client.SendData({10, 0, 42}))
            Assert.Equal({10, 0, 42}, NextMessage(serverReceived, 10))
            Assert.True(serverClient.SendData({10, 0, 43}))
            Assert.Equal({10, 0, 43}, NextMessage(clientReceived, 10))

            ' True means the disconnect message was queued. CloseConnection waits for the TX
            ' thread to write it before closing the socket.
            Assert.True(client.CloseConnection())
            Dim removed As IPServerClientInterface = Nothing
            Assert.True(disconnected.TryTake(removed, 5000))
            ' The server removes the same server client that connected, after reading the
            ' disconnect message.
            Assert.Same(serverClient, removed)
        End Using
    End Sub

    <Fact>
    Public Sub ClientReportsWhereConnectingFailed()
        ' Created as the manager creates them, so that the handlers are there before they start.
        Dim port = FreePort()
        ' Nothing listens on the free port, so Connect throws, and CONNECTING_TO_SERVER is
        ' followed by CONNECTION_FAILED_CONNECTING_TO_SERVER.
        Using noServer As New TCPClientClass(1, New List(Of Integer) From {10})
            Dim statuses = WatchStatus(noServer)
            noServer.OpenConnection(IPAddress.Loopback, port)
            Assert.True(WaitFor(statuses, IPClientInterface.ClientStatusEnum.CONNECTING_TO_SERVER, 5000))
            Assert.True(WaitFor(statuses, IPClientInterface.ClientStatusEnum.CONNECTION_FAILED_CONNECTING_TO_SERVER, 5000))
        End Using

        ' This listener lets the TCP connection complete but never answers the IDs. The client's
        ' five-second wait fails, and 10000 ms leaves room for that and the control thread's
        ' sleeps.
        Dim silent As New TcpListener(IPAddress.Loopback, port)
        silent.Start()
        Using unanswered As New TCPClientClass(1, New List(Of Integer) From {10})
            Dim statuses = WatchStatus(unanswered)
            unanswered.OpenConnection(IPAddress.Loopback, port)
            Assert.True(WaitFor(statuses, IPClientInterface.ClientStatusEnum.CONNECTION_FAILED_WAITING_FOR_SUPPORTED_IDS, 10000))
        End Using
        silent.Stop()
    End Sub

End Class

Public Class ClientKeepAliveTests

    <Fact>
    Public Sub SilentServerIsPingedThenTimedOutWhileAnsweringOneStays()
        Dim ids As New List(Of Integer) From {10}
        Dim plainPort = FreePort()
        Dim listener As New TcpListener(IPAddress.Loopback, plainPort)
        listener.Start()
        Using manager As New IPConnectionManager()
            Dim serverPort = FreePort()
            StartServer(manager, serverPort, New BlockingCollection(Of IPServerClientInterface), New BlockingCollection(Of IPServerClientInterface))
            ' This client goes to a real server that answers it, so it must never report a timeout
            ' during the test's silence.
            Dim staying = WatchStatus(manager.CreateClientConnection(TCP, IPAddress.Loopback, serverPort, ids))

            ' The plain listener plays the server by hand, so the test controls every byte the
            ' client gets.
            Dim client = manager.CreateClientConnection(TCP, IPAddress.Loopback, plainPort, ids)
            Dim statuses = WatchStatus(client)
            Using accepted = listener.AcceptTcpClient()
                Dim stream = accepted.GetStream()
                ' The client's first message is ID 3 with its requested IDs, here only 10.
                Assert.Equal({3, 0, 10, 0}, Receive(stream))
                ' Answering with ID 4 and ID 10 ends the client's wait and makes it report
                ' CONNECTION_OK.
                Send(stream, 4, 0, 10, 0)
                Assert.True(WaitFor(statuses, IPClientInterface.ClientStatusEnum.CONNECTION_OK, 5000))
                Send(stream, 1, 0, &HFE)
                ' The client answers the ID-1 message with an ID-2 message. Any received message
                ' also restarts its timer.
                Assert.Equal({2, 0, &HFD}, Receive(stream))

                Dim watch = Stopwatch.StartNew()
                ' After that the listener stays silent. The client's own ID-1 message arrives 29
                ' to 35 seconds later.
                Assert.Equal({1, 0, &HFE}, Receive(stream, 35000))
                Assert.InRange(watch.ElapsedMilliseconds, 29000, 35000)
                Assert.True(WaitFor(statuses, IPClientInterface.ClientStatusEnum.DISCONNECTED_FROM_SERVER_DUE_TO_TIMEOUT, 25000))
                ' The timeout status comes 49 to 55 seconds from the start, about 20 seconds after
                ' the unanswered ID-1 message.
                Assert.InRange(watch.ElapsedMilliseconds, 49000, 55000)
            End Using
            ' The staying client's collection was never drained, so this checks every status it
            ' raised.
            Assert.DoesNotContain(IPClientInterface.ClientStatusEnum.DISCONNECTED_FROM_SERVER_DUE_TO_TIMEOUT, staying)
        End Using
        listener.Stop()
    End Sub

End Class

Public Class ServerKeepAliveTests

    <Fact>
    Public Sub SilentClientIsPingedThenRemoved()
        Dim port = FreePort()
        Dim disconnected As New BlockingCollection(Of IPServerClientInterface)
        Using manager As New IPConnectionManager(), tcp As New TcpClient()
            StartServer(manager, port, New BlockingCollection(Of IPServerClientInterface), disconnected)
            tcp.Connect(IPAddress.Loopback, port)
            Dim stream = tcp.GetStream()
            ' The raw client does the ID exchange by hand, so the server treats it as a connected
            ' client.
            Send(stream, 3, 0, 10, 0)
            Assert.Equal({4, 0, 10, 0}, Receive(stream))
            Send(stream, 1, 0, &HFE)
            Assert.Equal({2, 0, &HFD}, Receive(stream))

            Dim watch = Stopwatch.StartNew()
            ' The server side waits longer than the client side: its ID-1 message comes 59 to 65
            ' seconds after the last traffic.
            Assert.Equal({1, 0, &HFE}, Receive(stream, 65000))
            Assert.InRange(watch.ElapsedMilliseconds, 59000, 65000)
            ' The silent raw client is removed 79 to 85 seconds from the start, about 20 seconds
            ' after the unanswered ID-1 message.
            Assert.True(disconnected.TryTake(Nothing, 25000))
            Assert.InRange(watch.ElapsedMilliseconds, 79000, 85000)
        End Using
    End Sub

End Class

Public Class UDPClientTests

    <Fact>
    Public Sub EachMessageIsOneDatagram()
        Using receiver As New UdpClient(New IPEndPoint(IPAddress.Loopback, 0)), client As New UDPClientClass(1, New List(Of Integer)), manager As New IPConnectionManager()
            Dim port = CType(receiver.Client.LocalEndPoint, IPEndPoint).Port
            ' The manager gives Nothing for a UDP client, so the test builds UDPClientClass
            ' itself.
            Assert.Null(manager.CreateClientConnection(IPConnectionManager.ProtocolTypeEnum.UDP_PROTOCOL, IPAddress.Loopback, port, New List(Of Integer)))
            receiver.Client.ReceiveTimeout = 5000
            ' UDP needs no answer from the peer, so OpenConnection returns True with only a plain
            ' UdpClient listening.
            Assert.True(client.OpenConnection(IPAddress.Loopback, port))
            client.SendData({10, 0, 1})
            client.SendData({11, 0, 2, 3})
            Dim from As IPEndPoint = Nothing
            ' Each Receive returns one datagram. The two SendData calls arrive as two separate
            ' messages, never merged.
            Assert.Equal({10, 0, 1}, receiver.Receive(from))
            Assert.Equal({11, 0, 2, 3}, receiver.Receive(from))
            Assert.True(client.CloseConnection())
        End Using
    End Sub

End Class

Public Class DebugLogTests

    <Fact>
    Public Sub StatusChangesAreWrittenWithTimeStamps()
        ' A fresh random folder makes the log file the only file, which Single relies on.
        Dim dir = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(dir)
        Using manager As New IPConnectionManager(dir)
            Dim port = FreePort()
            StartServer(manager, port, New BlockingCollection(Of IPServerClientInterface), New BlockingCollection(Of IPServerClientInterface))
            Dim client = manager.CreateClientConnection(TCP, IPAddress.Loopback, port, New List(Of Integer) From {10, 11})
            Assert.True(SpinWait.SpinUntil(Function() client.MySupportedIDs.SequenceEqual({10}), 5000))
        End Using

        Dim lines = File.ReadAllLines(Directory.GetFiles(dir).Single())
        For Each line In lines
            ' Everything before " :  " is the time stamp. ParseExact throws on any line whose
            ' stamp does not match the format, failing the test.
            Dim stamp = line.Substring(0, line.IndexOf(" :  "))
            DateTime.ParseExact(stamp, "ddd MMM dd,yyyy  hh:mm:ss:fff tt", Nothing)
        Next
        ' A server status line ends with the status name. The client line puts the endpoint after
        ' CLIENT_CONNECTED, so it is matched with Contains.
        Assert.Contains(lines, Function(l) l.EndsWith("SERVER_CREATION_COMPLETE"))
        Assert.Contains(lines, Function(l) l.Contains("CLIENT_CONNECTED"))
        Assert.Contains(lines, Function(l) l.EndsWith("CONNECTION_OK"))
        Directory.Delete(dir, True)
    End Sub

End Class
