Imports System.Collections.Concurrent
Imports System.Net.Sockets
Imports System.Threading

''' <summary>
''' Listens on every local interface at myPort and gives each accepted client its own
''' TCPServerClientClass.
''' </summary>
Public Class TCPServerClass
    Inherits IPServerInterface

    Public Overrides ReadOnly Property protocolType As IPConnectionManager.ProtocolTypeEnum
    Public Sub New(ByRef mySupportedIDs As List(Of Integer))

        MyBase.New(mySupportedIDs)
        protocolType = IPConnectionManager.ProtocolTypeEnum.TCP_PROTOCOL
    End Sub

    Protected Overrides Sub ControlThread()
        Do
            ' The first two states each run once. After that the loop stays in
            ' SERVER_CREATION_COMPLETE and accepts clients, or ends on SERVER_CREATION_FAILED.
            Select Case serverState
                Case ServerStateEnum.INITIALIZING
                    'Update the server state and create a server port to listen for new client connections
                    serverState = ServerStateEnum.CREATING_SERVER_PORT
                    RaiseServerStatusChangedEvent(serverState)
                Case ServerStateEnum.CREATING_SERVER_PORT
                    'Create a new server.
                    server = New TcpListener(System.Net.IPAddress.Any, myPort)
                    Try
                        'Start the new server
                        server.Start()
                    Catch ex As SocketException
                        ' For example, the port is in use: no server is left to listen.
                        Console.WriteLine("Server could not listen: " + ex.Message)
                        server = Nothing
                    End Try
                    If Not IsNothing(server) Then
                        'Update the local information
                        Dim localBinding As System.Net.IPEndPoint
                        localBinding = server.LocalEndpoint
                        ' With IPAddress.Any this is the wildcard address, not a specific
                        ' interface.
                        serverAddress = localBinding.Address
                        'Update the server state. Since the server is new, socket status is not an issue
                        serverState = ServerStateEnum.SERVER_CREATION_COMPLETE
                        RaiseServerStatusChangedEvent(serverState)
                    Else
                        serverState = ServerStateEnum.SERVER_CREATION_FAILED
                        ' Nothing is left to do, so the thread ends.
                        killThreads = True
                        RaiseServerStatusChangedEvent(serverState)
                    End If
                Case ServerStateEnum.SERVER_CREATION_COMPLETE
                    Try
                        Dim clientStream As System.Net.Sockets.TcpClient
                        'Wait for a client to connect to our server
                        clientStream = server.AcceptTcpClient()
                        Dim newClient As New TCPServerClientClass(msgRxCollection, clientStream, Me)
                        'Lock the clients list so we can add a new client
                        If (clientListMutex.WaitOne()) Then
                            clients.Add(newClient)
                            Dim theRemote As System.Net.IPEndPoint
                            theRemote = clientStream.Client.RemoteEndPoint
                            Console.WriteLine("Added new client: " & theRemote.Address.ToString() & ":" & theRemote.Port & " - Total of " & clients.Count & " clients.")
                            clientListMutex.ReleaseMutex()
                            RaiseClientStatusChangedEvent(ServerClientStatusEnum.CLIENT_CONNECTED, newClient)
                        End If
                    Catch ex As Exception
                        Console.WriteLine("Server Control Thread exception: " + ex.Message)
                    End Try
            End Select

        Loop Until killThreads
    End Sub
End Class
