' Base for both ends of a connection: it holds the TcpClient and its stream, a transmit queue, a
' receive queue and the worker-thread references, and supplies generic receive and transmit loops.
' SendData only queues bytes, and TXThread takes them off the queue and writes them to the stream.
' RXThread reads whatever arrives, passes it to the derived ProcessRXMessages, then queues it on
' the receive collection and raises MsgReceived. Both loops run until killThreads is set. Dispose
' sets that flag, then stops the threads and releases the queues, socket and stream in a fixed
' order. Derived classes supply the control thread, the message processing and the protocol type;
' nothing here starts a thread.
Imports System.Threading
Imports System.Net.Sockets
Imports System.IO
Imports System.Collections.Concurrent

Public MustInherit Class IPInterfaceClass
    Implements IDisposable

#Region "Class Variables"

    Protected theClient As TcpClient
    Protected theStream As NetworkStream

    Protected connectionWaitHandle As EventWaitHandle

    Protected msgTxCollection As BlockingCollection(Of IPMsgType)
    ''' <summary>
    ''' Records whether this object made msgRxCollection, so Dispose completes and disposes only a
    ''' receive queue it owns; a queue passed to the constructor is left to whoever passed it.
    ''' </summary>
    Private msgRxCollectionCreated As Boolean = False
    Protected msgRxCollection As BlockingCollection(Of IPMsgType)

    ''' <summary>
    ''' Checked by the RX and TX loops at the end of each pass; because TX waits up to 500 ms per
    ''' take, a stop can take about that long to be seen.
    ''' </summary>
    Protected killThreads As Boolean = False
    Protected rxThreadID As Thread
    Protected txThreadID As Thread
    Protected controlThreadID As Thread

    Protected myPort As Integer = 0
    Protected supportedIDs As List(Of Integer)

    Public Event MsgReceived(ByRef msg As IPMsgType)

    Public Enum TIMEOUT_STATE_ENUM
        TIMEOUT_NONE = 0
        TIMEOUT_IDLE = 1
        TIMEOUT_WAITING_FOR_PING_RESPONSE = 2
    End Enum
#End Region
#Region "Properties"


    Public ReadOnly Property LocalPort() As Integer
        Get
            Return myPort
        End Get
    End Property

    Public MustOverride ReadOnly Property protocolType() As IPConnectionManager.ProtocolTypeEnum

    ''' <summary>
    ''' Reads the first two bytes as a little-endian 16-bit ID: 03 00 gives 3 and 05 01 gives 261.
    ''' It throws on arrays shorter than two bytes.
    ''' </summary>
    Public Shared Function GetMsgID(ByRef msgData() As Byte) As Integer
        GetMsgID = msgData(0) + (CInt(msgData(1)) << 8)
    End Function

    Public ReadOnly Property MySupportedIDs As List(Of Integer)
        Get
            Return supportedIDs
        End Get
    End Property

#End Region

    Protected MustOverride Sub ControlThread()

    Protected MustOverride Sub ProcessRXMessages(ByRef data() As Byte)

    ' Constructor. If the rxCollection is given, then this property is telegraphed to all child Server Clients
    ' else, it is created internally in this class
    Public Sub New(Optional ByRef rxCollection As BlockingCollection(Of IPMsgType) = Nothing)
        killThreads = False
        connectionWaitHandle = New EventWaitHandle(False, EventResetMode.ManualReset)
        If (IsNothing(rxCollection)) Then
            msgRxCollection = New BlockingCollection(Of IPMsgType)()
            msgRxCollectionCreated = True
        Else
            msgRxCollection = rxCollection
            msgRxCollectionCreated = False
        End If

        msgTxCollection = New BlockingCollection(Of IPMsgType)()


    End Sub

    ''' <summary>
    ''' Same layout as the other control messages: the message ID as two little-endian bytes, then
    ''' one fixed trailing byte.
    ''' </summary>
    Protected Function SendMsgPingRequest() As Boolean
        Dim data(2) As Byte
        data(0) = IPConnectionManager.IP_PING
        data(1) = 0
        data(2) = &HFE
        Return SendData(data)
    End Function

    Protected Function SendMsgPingResponse() As Boolean
        Dim data(2) As Byte
        data(0) = IPConnectionManager.IP_PING_RESPONSE
        data(1) = 0
        data(2) = &HFD

        Return SendData(data)
    End Function
    ''' <summary>
    ''' Returns True once the message is queued, not once it is sent. It returns False when the
    ''' queue is Nothing or closed for adding. The data setter copies the bytes into the message, so
    ''' the caller may reuse its array afterwards.
    ''' </summary>
    Public Overridable Function SendData(ByRef data() As Byte) As Boolean
        Dim success As Boolean = False
        If (Not IsNothing(msgTxCollection)) Then
            If (Not msgTxCollection.IsAddingCompleted) Then
                Dim msg As New IPMsgType(data.Length)
                msg.data = data
                msgTxCollection.Add(msg)
                success = True
            End If
        End If

        Return success
    End Function


    ' Thread runs all the time, sleeping its a quick time when nothing is received or when the stream is not ready to be read from :(
    Protected Overridable Sub RXThread()
        ' ReceiveBufferSize is used as an upper bound, so the buffer holds one byte more than each
        ' Read asks for; theClient must already be set when the thread starts.
        Dim data(theClient.ReceiveBufferSize) As Byte

        Do
            ' A disconnected client is only reported, then checked again every 500 ms; the loop
            ' keeps running until killThreads is set.
            If (Not IsNothing(theClient)) AndAlso (Not theClient.Connected) Then
                Console.WriteLine("RX Client is broken")
                Thread.Sleep(500)
            Else
                If (Not IsNothing(theStream)) AndAlso (theStream.CanRead) Then
                    Try
                        ' Blocks until bytes arrive. TCP keeps no message boundaries, so one Read
                        ' may hold part of a message or several messages, and no splitting happens
                        ' here.
                        Dim length As Integer = theStream.Read(data, 0, theClient.ReceiveBufferSize)
                        If (length > 0) Then
                            ' Copies exactly the bytes read: a 7-byte read gives a 7-element array
                            ' with upper bound 6.
                            Dim newData(length - 1) As Byte
                            Array.Copy(data, newData, length)
                            ' Runs before the message is queued and raised. Because the array is
                            ' passed ByRef, an array the override puts in its place is what gets
                            ' queued and raised.
                            ProcessRXMessages(newData)
                            Dim msg As New IPMsgType(newData.Length, Me)
                            msg.data = newData
                            If (Not IsNothing(msgRxCollection)) Then
                                If (Not msgRxCollection.IsAddingCompleted) Then
                                    msgRxCollection.Add(msg)
                                End If
                            End If

                            ' Raised on the RX thread, so no further reads happen until every
                            ' handler returns.
                            RaiseEvent MsgReceived(msg)
                        Else
                            ' No bytes: the other side has closed. Closing this end too lets the
                            ' Connected check above see it.
                            theClient.Close()
                        End If

                    Catch ex As System.Exception
                        ' A failed Read is written to the console and the loop tries again on its
                        ' next pass.
                        Console.WriteLine(ex)
                    End Try

                Else
                    Console.WriteLine("Stream can't be read")
                    Thread.Sleep(500)
                End If
            End If

        Loop Until killThreads

    End Sub

    Protected Overridable Sub TXThread()
        Dim msg As IPMsgType = Nothing

        Console.WriteLine("Started 'TXThread'")
        Do
            Try
                ' The 500 ms timeout lets the loop check killThreads at least twice a second, even
                ' when there is nothing to send.
                If (msgTxCollection.TryTake(msg, 500)) Then
                    ' A message taken while the socket is missing, closed or unwritable is
                    ' dropped, not put back on the queue.
                    If (Not IsNothing(theClient)) Then
                        If (theClient.Connected) Then
                            If (Not IsNothing(theStream)) Then
                                If (theStream.CanWrite) Then
                                    Dim data() As Byte = msg.data
                                    Try

                                        ' Writes Count bytes, which equals the array length for
                                        ' messages built by SendData.
                                        theStream.Write(data, 0, msg.Count)
                                    Catch ex As Exception
                                        Console.WriteLine(ex)

                                    End Try

                                End If
                            End If
                        End If
                    End If
                End If
            Catch
            End Try

        Loop Until killThreads

        Console.WriteLine("Ended 'TXThread'")
    End Sub


#Region " IDisposable Support "
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' The order matters. The stop flag is set first so the loops can end, then the control and
        ' TX threads are joined, then the queues and socket are closed. The RX thread may be
        ' blocked in Read, so it is aborted before the join, and the stream is flushed and closed
        ' last.
        If Not Me.disposedValue Then
            If disposing Then
                killThreads = True

                If (Not IsNothing(controlThreadID)) Then
                    controlThreadID.Join()
                    controlThreadID = Nothing
                End If

                If (Not IsNothing(txThreadID)) Then
                    txThreadID.Join()
                    txThreadID = Nothing
                End If

                msgTxCollection.CompleteAdding()
                msgTxCollection.Dispose()

                If (msgRxCollectionCreated) Then
                    msgRxCollection.CompleteAdding()
                    msgRxCollection.Dispose()
                End If


                If (Not IsNothing(theClient)) Then
                    theClient.Close()
                    theClient = Nothing
                End If

                If (Not IsNothing(rxThreadID)) Then
                    rxThreadID.Abort()
                    rxThreadID.Join()
                    rxThreadID = Nothing
                End If

                If (Not IsNothing(theStream)) Then
                    theStream.Flush()
                    theStream.Close()
                    theStream.Dispose()
                    theStream = Nothing
                End If
            End If

            Me.disposedValue = True
        End If
    End Sub


    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
    End Sub
#End Region

End Class
