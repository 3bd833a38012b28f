''' <summary>
''' Base for servers. Keeps the accepted clients, removes those that set requestRemoval and hands
''' the server's own SendData on to each client that requested the message's ID.
''' </summary>
Public MustInherit Class IPServerInterface
    Inherits IPInterfaceClass

#Region "Class Variables"

    Public Enum ServerStateEnum
        INITIALIZING
        CREATING_SERVER_PORT
        SERVER_CREATION_COMPLETE
        SERVER_CREATION_FAILED
    End Enum

    Public Enum ServerClientStatusEnum
        CLIENT_CONNECTED
        CLIENT_DISCONNECTED
    End Enum

    Public Event ServerStatusChanged(ByVal status As ServerStateEnum, ByRef server As IPServerInterface)
    Public Event ClientStatusChanged(ByVal status As ServerClientStatusEnum, ByRef client As IPServerClientInterface)

    Protected serverState As ServerStateEnum
    Protected server As TcpListener
    Protected serverAddress As IPAddress

    Protected clients As New List(Of IPServerClientInterface)
    Protected clientListMutex As New Mutex()

    ' The control thread blocks in AcceptTcpClient, so flagged clients are removed on this timer.
    Private removalTmr As New System.Timers.Timer(500)

#End Region

    Public Sub New(ByRef mySupportedIDs As List(Of Integer))
        MyBase.New()
        supportedIDs = mySupportedIDs
        AddHandler removalTmr.Elapsed, AddressOf RemoveClients
    End Sub

    ''' <summary>
    ''' serverAddress is kept until the listener reports the address it is bound to.
    ''' </summary>
    Public Function OpenConnection(serverPort As Integer, serverAddress As IPAddress) As Boolean
        myPort = serverPort
        Me.serverAddress = serverAddress
        controlThreadID = New Thread(AddressOf Me.ControlThread)
        controlThreadID.Name = "Server Control Thread"
        controlThreadID.Start()
        removalTmr.Enabled = True
        Return True
    End Function

    Protected Sub RaiseServerStatusChangedEvent(status As ServerStateEnum)
        IPConnectionManager.WriteLineToDebugFile("Server on port " & myPort & ": " & status.ToString())
        RaiseEvent ServerStatusChanged(status, Me)
    End Sub

    Protected Sub RaiseClientStatusChangedEvent(status As ServerClientStatusEnum, ByRef client As IPServerClientInterface)
        IPConnectionManager.WriteLineToDebugFile("Server on port " & myPort & ": " & status.ToString() & " " & client.IPEndPoint.ToString())
        RaiseEvent ClientStatusChanged(status, client)
    End Sub

    Private Sub RemoveClients()
        If (clientListMutex.WaitOne()) Then
            For Each client In clients.FindAll(Function(c) c.requestRemoval)
                clients.Remove(client)
                client.Dispose()
                RaiseClientStatusChangedEvent(ServerClientStatusEnum.CLIENT_DISCONNECTED, client)
            Next
            clientListMutex.ReleaseMutex()
        End If
    End Sub

    ''' <summary>
    ''' Queues the message on every client whose requested IDs hold its ID. Returns whether any
    ''' client took it.
    ''' </summary>
    Public Overrides Function SendData(ByRef data() As Byte) As Boolean
        Dim success As Boolean = False
        Dim id As Integer = GetMsgID(data)
        If (clientListMutex.WaitOne()) Then
            For Each client In clients
                If (client.MySupportedIDs.Contains(id)) Then
                    success = client.SendData(data) Or success
                End If
            Next
            clientListMutex.ReleaseMutex()
        End If
        Return success
    End Function

    ' The server itself reads nothing: each client reads its own connection.
    Protected Overrides Sub ProcessRXMessages(ByRef data() As Byte)
    End Sub

#Region " Overrides for IDisposable Support "
    Private disposedValue As Boolean

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                ' Stopping the listener ends the control thread's AcceptTcpClient, so that the
                ' base Dispose can join it.
                killThreads = True
                removalTmr.Enabled = False
                If (Not IsNothing(server)) Then
                    server.Stop()
                End If
                If (clientListMutex.WaitOne()) Then
                    For Each client In clients
                        client.Dispose()
                    Next
                    clients.Clear()
                    clientListMutex.ReleaseMutex()
                End If

                Me.disposedValue = True
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub
#End Region

End Class
