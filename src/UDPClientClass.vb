Imports System.Net.Sockets

Public Class UDPClientClass
    Inherits IPClientInterface

    ''' <summary>
    ''' Created in OpenConnection, not in the constructor.
    ''' </summary>
    Dim client As UdpClient

    Public Overrides ReadOnly Property protocolType As IPConnectionManager.ProtocolTypeEnum

    ''' <summary>
    ''' Creates the socket, stores the target address and port and starts the thread that sends.
    ''' Nothing is sent or connected here.
    ''' </summary>
    Public Overrides Function OpenConnection(serverAddress As Net.IPAddress, serverPort As Integer) As Boolean
        Try
            client = New UdpClient()
            Me.serverAddress = serverAddress
            Me.serverPort = serverPort
            controlThreadID = New Thread(AddressOf Me.ControlThread)
            controlThreadID.Name = "UDP Client Control Thread"
            controlThreadID.Start()
            Return True
        Catch ex As Exception

        End Try
    End Function

    Public Sub New(channelID As Object, ByRef mySupportedIDs As List(Of Integer))
        MyBase.New(channelID, mySupportedIDs)
        protocolType = IPConnectionManager.ProtocolTypeEnum.UDP_PROTOCOL
    End Sub

    ''' <summary>
    ''' Sends each message that SendData queues as one datagram to the address and port given to
    ''' OpenConnection.
    ''' </summary>
    Protected Overrides Sub ControlThread()
        Dim msg As IPMsgType = Nothing
        Do
            ' As in TXThread, the 500 ms wait lets the loop recheck killThreads.
            If (msgTxCollection.TryTake(msg, 500)) Then
                Try
                    client.Send(msg.data, msg.Count, New IPEndPoint(serverAddress, serverPort))
                Catch ex As Exception
                    Console.WriteLine(ex)
                End Try
            End If
        Loop Until killThreads
    End Sub

    ' Nothing is received over UDP.
    Protected Overrides Sub ProcessRXMessages(ByRef data() As Byte)
    End Sub

    Public Overrides Function CloseConnection() As Boolean
        client.Close()
        Return True
    End Function

End Class
