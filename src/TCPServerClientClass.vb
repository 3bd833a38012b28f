' Drives one accepted TCP client on the server side through a handshake and then handles its
' incoming messages. ControlThread starts the RX and TX threads and waits up to five seconds for
' ProcessRXMessages to signal, through the shared connectionWaitHandle, that the client's
' requested IDs arrived. If that signal comes, it replies with the IDs both sides support; if not,
' the connection fails and killThreads ends the loop.
Imports System.Collections.Concurrent
Imports System.Net.Sockets
Imports System.Threading

Public Class TCPServerClientClass
    Inherits IPServerClientInterface

    Public Sub New(ByRef rxCollection As BlockingCollection(Of IPMsgType), ByRef theClient As Object, ByRef parent As IPServerInterface)
        MyBase.New(rxCollection, theClient, parent)
    End Sub

    Protected Overrides Sub ControlThread()
        Dim oldState As ClientStateEnum
        Do
            oldState = connectionState
            Select Case connectionState
                Case ClientStateEnum.CONNECTION_REQUESTED
                    If Not IsNothing(theClient) AndAlso theClient.Connected Then
                        theStream = theClient.GetStream()
                        Console.WriteLine("Spawning Server Client RX Thread")
                        ' The state is set and the handle reset before the RX thread starts, so an
                        ' early REQUESTED_IDS message finds the waiting state and its signal is
                        ' not lost to a later Reset.
                        connectionState = ClientStateEnum.WAITING_FOR_REQUESTED_IDS
                        connectionWaitHandle.Reset()
                        rxThreadID = New Thread(AddressOf RXThread)
                        rxThreadID.Name = "TCP Server Client RX Thread"
                        rxThreadID.Start()
                        Console.WriteLine("Spawning Server Client TX Thread")
                        txThreadID = New Thread(AddressOf TXThread)
                        txThreadID.Name = "TCP Server Client TX Thread"
                        txThreadID.Start()
                    Else
                        ' The state is unchanged, so the loop retries after its 500 ms sleep.
                        Console.WriteLine("RX Client connection failed")
                    End If

                Case ClientStateEnum.WAITING_FOR_REQUESTED_IDS
                    If Not connectionWaitHandle.WaitOne(5000) Then
                        connectionState = ClientStateEnum.CONNECTION_FAILED
                        killThreads = True
                        Console.WriteLine("Connection Failed while WAITING_FOR_LISTENING_PORT in ServerClient")
                    Else
                        connectionState = ClientStateEnum.CONNECTION_CREATED
                    End If

                Case ClientStateEnum.CONNECTION_CREATED
                    ' The reply holds only IDs present in both lists: a client asking for 3, 5 and
                    ' 9 on a server supporting 5 and 9 gets 5 and 9.
                    Dim agreedIDs As New List(Of Integer)
                    For Each ID In supportedIDs
                        If ((parent.MySupportedIDs.Contains(ID))) Then
                            agreedIDs.Add(ID)
                        End If
                    Next
                    SendMsgIDsMessage(agreedIDs)
                    connectionState = ClientStateEnum.CONNECTION_COMPLETE
                Case ClientStateEnum.CONNECTION_COMPLETE
            End Select
            ' The loop sleeps only when a pass changed nothing, so handshake steps follow each
            ' other at once, and CONNECTION_COMPLETE idles at 500 ms per pass.
            If (connectionState = oldState) Then
                Thread.Sleep(500)
            End If
        Loop Until killThreads
    End Sub

    Protected Overrides Sub ProcessRXMessages(ByRef data() As Byte)

        ' The count stops growing instead of overflowing.
        If (totalByteCount < Long.MaxValue - (data.Length)) Then
            totalByteCount += data.Length
        End If

        commTmr.Interval = cTimeoutValue
        timeoutState = TIMEOUT_STATE_ENUM.TIMEOUT_NONE
        Select Case GetMsgID(data)
            Case IPConnectionManager.IP_PING
                SendMsgPingResponse()
            Case IPConnectionManager.IP_PING_RESPONSE
                'Ignore this message
            Case IPConnectionManager.REQUESTED_IDS
                Dim ID As Integer
                Dim numIDs As Integer
                ' After a two-byte header the payload is pairs of low-then-high bytes: a six-byte
                ' message yields two IDs, and bytes 0x05, 0x01 give 261. An odd trailing byte is
                ' ignored.
                numIDs = (data.Length - 2) \ 2
                For i = 0 To numIDs - 1
                    ID = (CInt(data(3 + i * 2)) << 8) + (data(2 + i * 2))
                    If Not supportedIDs.Contains(ID) Then
                        supportedIDs.Add(ID)
                    End If
                Next
                Dim msgIDs As String
                msgIDs = ""
                For Each msgID In supportedIDs
                    msgIDs &= msgID
                    msgIDs += ", "
                Next
                If (msgIDs.Length) > 1 Then
                    ' Removes the final ", "; with no IDs the string stays empty.
                    msgIDs = msgIDs.TrimEnd(" "c, ","c)
                End If
                Console.WriteLine("Client requested IDs: " + msgIDs)
                ' Only the handshake waits on this signal; a later request just adds IDs.
                If (connectionState = ClientStateEnum.WAITING_FOR_REQUESTED_IDS) Then
                    connectionWaitHandle.Set()
                End If

            Case IPConnectionManager.SUPPORTED_ID_RESPONSE
            Case IPConnectionManager.CLIENT_DISCONNECTING
                requestRemoval = True
                Dim theRemote As System.Net.IPEndPoint
                theRemote = theClient.Client.RemoteEndPoint
                Console.WriteLine("Client closing connection: " & theRemote.Address.ToString() & ":" & theRemote.Port)

        End Select

    End Sub


End Class
