''' <summary>
''' Shared test helpers that turn the library's events into BlockingCollections and read and write
''' raw bytes on a NetworkStream. The Watch functions attach handlers that add each event's value to
''' a new collection. WaitFor and NextMessage then take from that collection with a timeout and
''' consume the items they pass over, so each later wait sees only later items. Events raised before
''' a handler is attached are lost, so callers attach handlers before a server or client starts when
''' its early events matter.
''' </summary>
Module Helpers

    Public ReadOnly TCP As IPConnectionManager.ProtocolTypeEnum = IPConnectionManager.ProtocolTypeEnum.TCP_PROTOCOL

    ''' <summary>
    ''' Binding to port 0 makes the system choose a free port. The port is read and the listener is
    ''' stopped, so the caller can bind it.
    ''' </summary>
    Public Function FreePort() As Integer
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        FreePort = CType(listener.LocalEndpoint, IPEndPoint).Port
        listener.Stop()
    End Function

    ''' <summary>
    ''' A manager's server on the port supporting {10, 20}. A handler added after CreateServer
    ''' returns may miss the first statuses, so the wait for SERVER_CREATION_COMPLETE is only a pause
    ''' of at most a second.
    ''' </summary>
    Public Function StartServer(manager As IPConnectionManager, port As Integer, connected As BlockingCollection(Of IPServerClientInterface), disconnected As BlockingCollection(Of IPServerClientInterface)) As IPServerInterface
        ' The server supports {10, 20}, so a client requesting {10, 11} ends up with {10}.
        Dim server = manager.CreateServer(TCP, port, 10, New List(Of Integer) From {10, 20})
        WatchClients(server, connected, disconnected)
        WaitFor(WatchServer(server), IPServerInterface.ServerStateEnum.SERVER_CREATION_COMPLETE, 1000)
        Return server
    End Function

    Public Sub WatchClients(server As IPServerInterface, connected As BlockingCollection(Of IPServerClientInterface), disconnected As BlockingCollection(Of IPServerClientInterface))
        AddHandler server.ClientStatusChanged,
            Sub(status, ByRef client)
                ' ClientStatusChanged has only two values, so every status other than
                ' CLIENT_CONNECTED is a disconnection.
                If (status = IPServerInterface.ServerClientStatusEnum.CLIENT_CONNECTED) Then connected.Add(client) Else disconnected.Add(client)
            End Sub
    End Sub

    Public Function WatchServer(server As IPServerInterface) As BlockingCollection(Of IPServerInterface.ServerStateEnum)
        Dim states As New BlockingCollection(Of IPServerInterface.ServerStateEnum)
        AddHandler server.ServerStatusChanged, Sub(status, ByRef s) states.Add(status)
        Return states
    End Function

    Public Function WatchStatus(client As IPClientInterface) As BlockingCollection(Of IPClientInterface.ClientStatusEnum)
        Dim statuses As New BlockingCollection(Of IPClientInterface.ClientStatusEnum)
        AddHandler client.StatusChanged, Sub(status, ByRef c) statuses.Add(status)
        Return statuses
    End Function

    Public Function WatchMessages(connection As IPInterfaceClass) As BlockingCollection(Of Byte())
        Dim messages As New BlockingCollection(Of Byte())
        ' The handler stores msg.data itself, so tests compare whole messages, header included.
        AddHandler connection.MsgReceived, Sub(ByRef msg As IPMsgType) messages.Add(msg.data)
        Return messages
    End Function

    ''' <summary>Waits for the value, passing over the others; False when it does not come in time.</summary>
    Public Function WaitFor(Of T)(items As BlockingCollection(Of T), wanted As T, milliseconds As Integer) As Boolean
        Dim item As T
        ' The timeout applies to each take, not to the whole wait. Unwanted items arriving
        ' steadily can stretch it past milliseconds.
        Do While items.TryTake(item, milliseconds)
            ' Equals is used because a generic T cannot use =.
            If (item.Equals(wanted)) Then Return True
        Loop
        Return False
    End Function

    ''' <summary>The next message with the ID, passing over the protocol's own.</summary>
    Public Function NextMessage(messages As BlockingCollection(Of Byte()), id As Integer) As Byte()
        Dim data() As Byte = Nothing
        ' Returns Nothing once five seconds pass with no further message, so a test then fails on
        ' the comparison rather than hanging.
        Do While messages.TryTake(data, 5000)
            If (IPInterfaceClass.GetMsgID(data) = id) Then Return data
        Loop
        Return Nothing
    End Function

    Public Sub Send(stream As NetworkStream, ParamArray data() As Byte)
        stream.Write(data, 0, data.Length)
    End Sub

    ''' <summary>One read from a plain socket: one message.</summary>
    Public Function Receive(stream As NetworkStream, Optional milliseconds As Integer = 5000) As Byte()
        Dim buffer(1023) As Byte
        ' With ReadTimeout set, a silent peer makes Read throw an IOException instead of blocking
        ' forever.
        stream.ReadTimeout = milliseconds
        Dim length As Integer = stream.Read(buffer, 0, buffer.Length)
        ' Only the bytes actually read are kept. If the peer closed its end, length is 0 and an
        ' empty array comes back.
        Return buffer.Take(length).ToArray()
    End Function

End Module
