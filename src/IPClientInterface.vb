' Client side of a connection: it holds the channel, the server endpoint, the handshake state and
' an inactivity timer, and leaves opening and closing the connection to derived classes. Protocol
' messages are built here as byte arrays and handed to the inherited SendData, which only queues
' them for the transmit thread. The timer is created stopped and drives a two-step timeout on a
' thread-pool thread. The first expiry sends a ping and shortens the interval; the second stops
' the timer and raises StatusChanged with the timeout status. Each status change is written to the
' shared debug log before the event is raised.
Imports System.Timers
Imports System.Threading
Imports System.Net.Sockets
Imports System.Net
Imports System.Collections.Concurrent

Public MustInherit Class IPClientInterface
    Inherits IPInterfaceClass


#Region "Class Variables "

    Public Event StatusChanged(ByVal status As ClientStatusEnum, ByRef client As IPClientInterface)

    ''' <summary>
    ''' Idle time in milliseconds (30 s) before the first timeout step sends a ping.
    ''' </summary>
    Protected Const cStandardTimeoutValue As Integer = 30000
    ''' <summary>
    ''' Interval (20 s) the timer switches to once a ping has gone out; a second expiry at this
    ''' interval reports the client as timed out.
    ''' </summary>
    Protected Const cPingResponseTimeoutValue As Integer = 20000

    Protected myChannel As Object
    Protected serverPort As Integer
    Protected serverAddress As IPAddress

    Public Enum ConnectionStateEnum As Integer
        INITIALIZING
        ATTEMPING_REMOTE_CONNECTION
        SENDING_REQUESTED_IDS
        WAITING_FOR_SUPPORTED_IDS_FROM_REMOTE
        CONNECTION_COMPLETE
        CONNECTION_FAILED
    End Enum

    Protected connectionState As ConnectionStateEnum

    Protected commTmr As System.Timers.Timer


    ''' <summary>
    ''' Step of the two-step inactivity timeout; it starts as TIMEOUT_NONE, the enum's zero value,
    ''' and CommTimeout moves it forward.
    ''' </summary>
    Protected timeoutState As TIMEOUT_STATE_ENUM


    Public Enum ClientStatusEnum As Integer
        CONNECTING_TO_SERVER
        CONNECTION_FAILED_TIMEOUT
        CONNECTION_FAILED_CONNECTING_TO_SERVER
        CONNECTION_FAILED_WHILE_SENDING_REQUESTED_IDS
        CONNECTION_FAILED_WAITING_FOR_SUPPORTED_IDS
        CONNECTION_OK
        DISCONNECTED_FROM_SERVER_DUE_TO_TIMEOUT
    End Enum
    Protected myStatus As ClientStatusEnum

#End Region
#Region "Properties"
    Public ReadOnly Property channelID() As Object
        Get
            Return myChannel
        End Get
    End Property

#End Region

    ''' <summary>
    ''' The list is stored by reference, not copied, so later changes to the caller's list show
    ''' through MySupportedIDs.
    ''' </summary>
    Public Sub New(channelID As Object, ByRef mySupportedIDs As List(Of Integer))
        MyBase.New()
        myChannel = channelID
        supportedIDs = mySupportedIDs
        ' Enabled once the connection is complete.
        commTmr = New System.Timers.Timer(cStandardTimeoutValue)
        ' Elapsed is raised on a thread-pool thread, so CommTimeout runs alongside the RX and TX
        ' threads.
        AddHandler commTmr.Elapsed, AddressOf CommTimeout
    End Sub

    ''' <summary>
    ''' The log line is written before the event, so it comes before anything a handler logs;
    ''' serverAddress must be set by then, or ToString throws.
    ''' </summary>
    Protected Sub RaiseStatusChangedEvent(status As ClientStatusEnum, ByRef client As IPClientInterface)
        IPConnectionManager.WriteLineToDebugFile("Client " & serverAddress.ToString() & ":" & serverPort & ": " & status.ToString())
        RaiseEvent StatusChanged(status, client)
    End Sub
    ''' <summary>
    ''' With no traffic and nothing resetting timeoutState, the ping goes out after 30 s and the
    ''' disconnect status is raised 20 s later, 50 s in all. Setting Interval restarts the count.
    ''' </summary>
    Private Sub CommTimeout()
        If (timeoutState = TIMEOUT_STATE_ENUM.TIMEOUT_NONE) Then
            timeoutState = TIMEOUT_STATE_ENUM.TIMEOUT_IDLE
            commTmr.Interval = cPingResponseTimeoutValue
            Console.WriteLine("Timed out due to inactivity. Sending Ping Request")
            SendMsgPingRequest()
        ElseIf (timeoutState = TIMEOUT_STATE_ENUM.TIMEOUT_IDLE) Then
            timeoutState = TIMEOUT_STATE_ENUM.TIMEOUT_WAITING_FOR_PING_RESPONSE
            ' Stopping the timer keeps it from reaching the last branch; this method only reports
            ' the disconnect and leaves the reaction to StatusChanged handlers.
            commTmr.Enabled = False
            RaiseStatusChangedEvent(ClientStatusEnum.DISCONNECTED_FROM_SERVER_DUE_TO_TIMEOUT, Me)

            Console.WriteLine("Timed out waiting for ping response. Need to throw in towel!!")

        Else
            Console.WriteLine("Should not be able to get to this timeout")
        End If
    End Sub


    ''' <summary>
    ''' Builds the REQUESTED_IDS message: the message ID as two little-endian bytes (3, 0), then
    ''' each ID as two bytes, low byte first. For example, IDs 20 and 300 give 03 00 14 00 2C 01.
    ''' Only the low 16 bits of each ID are sent.
    ''' </summary>
    Protected Function SendMsgIDsMessage(ByRef supportedIDs As List(Of Integer)) As Boolean
        ' VB array bounds are upper indices, hence the -1: two header bytes plus two per ID, so
        ' three IDs give 8 bytes.
        Dim data(2 + supportedIDs.Count * 2 - 1) As Byte
        data(0) = IPConnectionManager.REQUESTED_IDS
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

    ''' <summary>
    ''' Three bytes: CLIENT_DISCONNECTING as a little-endian ID, then the fixed trailing byte
    ''' &amp;HFC.
    ''' </summary>
    Protected Function SendMsgDisconnectRequest() As Boolean
        Dim data(2) As Byte
        data(0) = IPConnectionManager.CLIENT_DISCONNECTING
        data(1) = 0
        data(2) = &HFC

        Return SendData(data)
    End Function


#Region " Overrides for IDisposable Support "
    Private disposedValue As Boolean


    ' IDisposable
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' The timer is stopped before its reference is dropped, so it schedules no further Elapsed
        ' on a half-disposed object.
        If Not Me.disposedValue Then
            If disposing Then

                commTmr.Enabled = False
                commTmr = Nothing

                Me.disposedValue = True
            End If

        End If
        ' Called even when disposing is False; the base class has its own repeat guard and stops
        ' the threads and releases the socket.
        MyBase.Dispose(disposing)
    End Sub


    Public MustOverride Function CloseConnection() As Boolean
    Public MustOverride Function OpenConnection(serverAddress As IPAddress, serverPort As Integer) As Boolean

#End Region

End Class
