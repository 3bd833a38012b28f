''' <summary>
''' Client side of a TCP connection. Its control thread connects, sends the requested IDs and waits
''' for the IDs that the server supports of them.
''' </summary>
Public Class TCPClientClass
    Inherits IPClientInterface

    Public Overrides ReadOnly Property protocolType As IPConnectionManager.ProtocolTypeEnum

    Public Sub New(channelID As Object, ByRef mySupportedIDs As List(Of Integer))
        MyBase.New(channelID, mySupportedIDs)
        protocolType = IPConnectionManager.ProtocolTypeEnum.TCP_PROTOCOL
    End Sub

    ''' <summary>
    ''' Only starts the control thread: the outcome is raised through StatusChanged.
    ''' </summary>
    Public Overrides Function OpenConnection(serverAddress As IPAddress, serverPort As Integer) As Boolean
        Me.serverAddress = serverAddress
        Me.serverPort = serverPort
        controlThreadID = New Thread(AddressOf Me.ControlThread)
        controlThreadID.Name = "TCP Client Control Thread"
        controlThreadID.Start()
        Return True
    End Function

    Private Sub ChangeStatus(status As ClientStatusEnum)
        myStatus = status
        RaiseStatusChangedEvent(status, Me)
    End Sub

    Private Sub ConnectionFailed(status As ClientStatusEnum)
        connectionState = ConnectionStateEnum.CONNECTION_FAILED
        killThreads = True
        ChangeStatus(status)
    End Sub

    ''' <summary>
    ''' Dispose sets commTmr to Nothing while the threads may still run, so they use a copy.
    ''' </summary>
    Private Sub RestartTimer(enable As Boolean)
        Dim tmr = commTmr
        If (Not IsNothing(tmr)) Then
            tmr.Interval = cStandardTimeoutValue
            If (enable) Then
                tmr.Enabled = True
            End If
        End If
    End Sub

    Protected Overrides Sub ControlThread()
        Dim oldState As ConnectionStateEnum
        Do
            oldState = connectionState
            Select Case connectionState
                Case ConnectionStateEnum.INITIALIZING
                    ChangeStatus(ClientStatusEnum.CONNECTING_TO_SERVER)
                    connectionState = ConnectionStateEnum.ATTEMPING_REMOTE_CONNECTION
                Case ConnectionStateEnum.ATTEMPING_REMOTE_CONNECTION
                    Try
                        theClient = New TcpClient()
                        theClient.Connect(serverAddress, serverPort)
                        theStream = theClient.GetStream()
                        myPort = CType(theClient.Client.LocalEndPoint, IPEndPoint).Port
                        ' Reset before the RX thread runs, so that only this connection's answer
                        ' ends the wait below.
                        connectionWaitHandle.Reset()
                        rxThreadID = New Thread(AddressOf RXThread)
                        rxThreadID.Name = "TCP Client RX Thread"
                        rxThreadID.Start()
                        txThreadID = New Thread(AddressOf TXThread)
                        txThreadID.Name = "TCP Client TX Thread"
                        txThreadID.Start()
                        connectionState = ConnectionStateEnum.SENDING_REQUESTED_IDS
                    Catch ex As Exception
                        Console.WriteLine("Client could not connect: " + ex.Message)
                        ConnectionFailed(ClientStatusEnum.CONNECTION_FAILED_CONNECTING_TO_SERVER)
                    End Try
                Case ConnectionStateEnum.SENDING_REQUESTED_IDS
                    If (SendMsgIDsMessage(supportedIDs)) Then
                        connectionState = ConnectionStateEnum.WAITING_FOR_SUPPORTED_IDS_FROM_REMOTE
                    Else
                        ConnectionFailed(ClientStatusEnum.CONNECTION_FAILED_WHILE_SENDING_REQUESTED_IDS)
                    End If
                Case ConnectionStateEnum.WAITING_FOR_SUPPORTED_IDS_FROM_REMOTE
                    ' The server has 5 seconds to answer with the IDs it supports.
                    If (connectionWaitHandle.WaitOne(5000)) Then
                        connectionState = ConnectionStateEnum.CONNECTION_COMPLETE
                        timeoutState = TIMEOUT_STATE_ENUM.TIMEOUT_NONE
                        RestartTimer(True)
                        ChangeStatus(ClientStatusEnum.CONNECTION_OK)
                    Else
                        ConnectionFailed(ClientStatusEnum.CONNECTION_FAILED_WAITING_FOR_SUPPORTED_IDS)
                    End If
                Case ConnectionStateEnum.CONNECTION_COMPLETE
            End Select
            ' Sleep only when nothing changed, so state transitions follow each other without
            ' delay.
            If (connectionState = oldState) Then
                Thread.Sleep(500)
            End If
        Loop Until killThreads
    End Sub

    Protected Overrides Sub ProcessRXMessages(ByRef data() As Byte)
        ' Any received message restarts the timer and clears the timeout state.
        RestartTimer(False)
        timeoutState = TIMEOUT_STATE_ENUM.TIMEOUT_NONE
        Select Case GetMsgID(data)
            Case IPConnectionManager.IP_PING
                SendMsgPingResponse()
            Case IPConnectionManager.SUPPORTED_ID_RESPONSE
                ' The IDs follow the 2-byte header as 2-byte little-endian pairs.
                Dim agreedIDs As New List(Of Integer)
                For i = 2 To data.Length - 2 Step 2
                    agreedIDs.Add(data(i) + (CInt(data(i + 1)) << 8))
                Next
                supportedIDs = agreedIDs
                connectionWaitHandle.Set()
        End Select
    End Sub

    ''' <summary>
    ''' Sends message 5 and, once the TX thread has written it, ends the threads and closes the
    ''' socket. Returns whether the message was queued.
    ''' </summary>
    Public Overrides Function CloseConnection() As Boolean
        Dim success As Boolean = SendMsgDisconnectRequest()
        commTmr.Enabled = False
        ' Once the queue is empty the TX thread holds the message, and it writes it before it
        ' checks killThreads.
        SpinWait.SpinUntil(Function() msgTxCollection.Count = 0, 5000)
        killThreads = True
        If (Not IsNothing(txThreadID)) Then
            txThreadID.Join()
        End If
        If (Not IsNothing(theClient)) Then
            theClient.Close()
        End If
        Return success
    End Function

End Class
