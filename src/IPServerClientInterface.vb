' Server-side base for one accepted connection: it records the server that accepted it and the
' remote endpoint, and starts the derived control thread from the constructor. Received messages
' go to a receive queue supplied by the server, so one queue can collect traffic from several
' connections. Its inactivity timer follows the client's two-step scheme with a longer first
' interval. On the second expiry it sets requestRemoval instead of raising an event, leaving
' removal to whoever reads that flag. Its ID message answers with SUPPORTED_ID_RESPONSE rather
' than REQUESTED_IDS.
Imports System.Threading
Imports System.Net.Sockets
Imports System.Net
Imports System.Collections.Concurrent
Imports System.Timers
Imports System.Security.Cryptography

Public MustInherit Class IPServerClientInterface
    Inherits IPInterfaceClass

#Region "Class Variables"

    ''' <summary>
    ''' 60 s of silence before a ping, then 20 s for a reply, so an idle connection is flagged for
    ''' removal after 80 s.
    ''' </summary>
    Protected Const cTimeoutValue As Integer = 60000
    Protected Const cPingResponseTimeoutValue As Integer = 20000

    Protected parent As IPServerInterface

    Protected totalByteCount As Long = 0

    Public Enum ClientStateEnum
        CONNECTION_REQUESTED
        WAITING_FOR_REQUESTED_IDS
        CONNECTION_CREATED
        CONNECTION_COMPLETE
        CONNECTION_CLOSED
        CONNECTION_FAILED
    End Enum

    Protected connectionState As ClientStateEnum

    Protected ep As IPEndPoint

    Protected timeoutState As TIMEOUT_STATE_ENUM
    Protected commTmr As New System.Timers.Timer


    ''' <summary>
    ''' Public so the owner can poll it; the second timeout step is what sets it.
    ''' </summary>
    Public requestRemoval As Boolean = False

    ''' <summary>
    ''' An auto-implemented read-only property that overrides the abstract one; it is fixed to TCP.
    ''' </summary>
    Public Overrides ReadOnly Property protocolType() As IPConnectionManager.ProtocolTypeEnum = IPConnectionManager.ProtocolTypeEnum.TCP_PROTOCOL

#End Region
#Region "Properties"

    Public ReadOnly Property Client() As Object
        Get
            Return theClient
        End Get
    End Property


    Public ReadOnly Property IPEndPoint As System.Net.IPEndPoint
        Get
            Return ep
        End Get
    End Property


    Public ReadOnly Property TotalDataBytesReceived As Long
        Get
            Return totalByteCount
        End Get
    End Property

#End Region

    ''' <summary>
    ''' theClient is typed Object but stored in a TcpClient field, so it must be a TcpClient or the
    ''' assignment fails at run time. The receive queue, transmit queue and wait handle made by the
    ''' base constructor are replaced by the ones set up here.
    ''' </summary>
    Public Sub New(ByRef rxCollection As BlockingCollection(Of IPMsgType), theClient As Object, ByRef parent As IPServerInterface)
        MyBase.New(rxCollection)
        Me.theClient = theClient
        Me.parent = parent
        ep = Me.theClient.Client.RemoteEndPoint
        supportedIDs = New List(Of Integer)
        msgRxCollection = rxCollection

        msgTxCollection = New BlockingCollection(Of IPMsgType)()
        killThreads = False
        connectionWaitHandle = New EventWaitHandle(False, EventResetMode.ManualReset)

        ' The control thread is started before timeoutState and the timer interval are set up.
        controlThreadID = New Thread(AddressOf Me.ControlThread)
        controlThreadID.Name = "TCP Server Client Control Thread"
        controlThreadID.Start()

        ' Lets start our Communication Timeout
        timeoutState = TIMEOUT_STATE_ENUM.TIMEOUT_NONE
        commTmr.Interval = cTimeoutValue
        commTmr.Enabled = True
        ' Elapsed runs on thread-pool threads, alongside the control thread.
        AddHandler commTmr.Elapsed, AddressOf CommTimeout

    End Sub

    ''' <summary>
    ''' First expiry sends a ping and switches to the 20 s interval; the second stops the timer and
    ''' flags the connection for removal.
    ''' </summary>
    Private Sub CommTimeout()
        If (timeoutState = TIMEOUT_STATE_ENUM.TIMEOUT_NONE) Then
            timeoutState = TIMEOUT_STATE_ENUM.TIMEOUT_IDLE
            commTmr.Interval = cPingResponseTimeoutValue
            SendMsgPingRequest()
        ElseIf (timeoutState = TIMEOUT_STATE_ENUM.TIMEOUT_IDLE) Then
            timeoutState = TIMEOUT_STATE_ENUM.TIMEOUT_WAITING_FOR_PING_RESPONSE
            commTmr.Enabled = False
            requestRemoval = True
            Console.WriteLine("Client Communication has timed out in server. Removing connection")
        Else
            Console.WriteLine("Should not be able to get to this timeout in Server-Client")
        End If
    End Sub

    ''' <summary>
    ''' Same layout as the client's ID message but with SUPPORTED_ID_RESPONSE as the ID: IDs 20 and
    ''' 300 give 04 00 14 00 2C 01.
    ''' </summary>
    Protected Function SendMsgIDsMessage(ByRef supportedIDs As List(Of Integer)) As Boolean
        Dim data(2 + supportedIDs.Count * 2 - 1) As Byte
        data(0) = IPConnectionManager.SUPPORTED_ID_RESPONSE
        data(1) = 0
        Dim index As Integer = 2
        For Each id As Integer In supportedIDs
            data(index) = (id) And &HFF
            index += 1
            data(index) = (id >> 8) And &HFF
            index += 1
        Next


        Return SendData(data)
    End Function

End Class
