''' <summary>
''' Example: a TCP server and a client on 127.0.0.1 exchange one message and a reply.
''' </summary>
Module Program

    ''' <summary>
    ''' MSG_ID is the ID in each message's header, the only ID the client requests, and one of the
    ''' two IDs the server supports.
    ''' </summary>
    Const MSG_ID As Integer = 10

    ''' <summary>
    ''' The first two bytes hold the ID (MSG_ID, 0), and the UTF-8 text follows. "hi" gives {10, 0,
    ''' 104, 105}.
    ''' </summary>
    Function Message(text As String) As Byte()
        Dim data() As Byte = {MSG_ID, 0}
        Return data.Concat(Encoding.UTF8.GetBytes(text)).ToArray()
    End Function

    ''' <summary>
    ''' Returns 0 once the reply arrives. Returns 1 on bad arguments, or when the connection or the
    ''' reply takes more than ten seconds.
    ''' </summary>
    Function Main(args() As String) As Integer
        If (args.Length < 2) Then
            Console.WriteLine("Usage: mono IPConnectionExample.exe <port> <text> [log folder]")
            Return 1
        End If
        Dim port As Integer = Integer.Parse(args(0))
        ' Both events are set by handlers on the library's threads while Main waits on them.
        Dim replied As New ManualResetEvent(False)
        Dim connected As New ManualResetEvent(False)

        ' The optional third argument names the log folder. Without it Nothing is passed.
        Using manager As New IPConnectionManager(If(args.Length > 2, args(2), Nothing))
            Dim server = manager.CreateServer(IPConnectionManager.ProtocolTypeEnum.TCP_PROTOCOL, port, 10, New List(Of Integer) From {MSG_ID, 20})
            AddHandler server.ServerStatusChanged, Sub(status, ByRef s) Console.WriteLine("Server: " & status.ToString())
            AddHandler server.ClientStatusChanged,
                Sub(status, ByRef serverClient)
                    Console.WriteLine("Server client " & serverClient.IPEndPoint.ToString() & ": " & status.ToString())
                    If (status = IPServerInterface.ServerClientStatusEnum.CLIENT_CONNECTED) Then
                        ' serverClient is a ByRef parameter, which a VB lambda cannot use, so the
                        ' nested handler captures this copy.
                        Dim replier = serverClient
                        AddHandler replier.MsgReceived,
                            Sub(ByRef msg As IPMsgType)
                                If (IPInterfaceClass.GetMsgID(msg.data) = MSG_ID) Then
                                    ' Skips the two ID bytes, so Count - 2 is the length of the
                                    ' text.
                                    Dim text As String = Encoding.UTF8.GetString(msg.data, 2, msg.Count - 2)
                                    Console.WriteLine("Server client received: " & text)
                                    replier.SendData(Message("Reply to " & text))
                                End If
                            End Sub
                    End If
                End Sub
            ' The server starts listening on its own thread.
            Thread.Sleep(500)

            ' The client asks only for MSG_ID. The server agrees because its list holds it.
            Dim client = manager.CreateClientConnection(IPConnectionManager.ProtocolTypeEnum.TCP_PROTOCOL, IPAddress.Loopback, port, New List(Of Integer) From {MSG_ID})
            AddHandler client.StatusChanged,
                Sub(status, ByRef c)
                    Console.WriteLine("Client: " & status.ToString())
                    ' CONNECTION_OK is raised only after the server has answered with its
                    ' supported IDs.
                    If (status = IPClientInterface.ClientStatusEnum.CONNECTION_OK) Then connected.Set()
                End Sub
            AddHandler client.MsgReceived,
                Sub(ByRef msg As IPMsgType)
                    If (IPInterfaceClass.GetMsgID(msg.data) = MSG_ID) Then
                        Console.WriteLine("Client received: " & Encoding.UTF8.GetString(msg.data, 2, msg.Count - 2))
                        replied.Set()
                    End If
                End Sub

            ' Sending waits until the ID exchange is done, so the server already knows the client
            ' requested MSG_ID.
            If (Not connected.WaitOne(10000)) Then
                Console.WriteLine("The client did not connect")
                Return 1
            End If
            client.SendData(Message(args(1)))
            If (Not replied.WaitOne(10000)) Then
                Console.WriteLine("No reply came back")
                Return 1
            End If
            ' Sends the disconnect message and closes the socket once it is written.
            client.CloseConnection()
            ' Lets the server remove the closed client before the manager disposes the rest.
            Thread.Sleep(1000)
        End Using
        Return 0
    End Function

End Module
