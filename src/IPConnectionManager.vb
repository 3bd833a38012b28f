' Creates connections and owns them: it builds TCP clients and servers on request, opens them
' straight away, keeps each one in a list and disposes them all when the manager is disposed. It
' also owns an optional debug log file that every instance shares. The connection classes write to
' it through the static WriteLineToDebugFile, and lines are dropped while no file is open. It
' defines the protocol message IDs that the client and server classes put in the first two bytes
' of their messages. UDP exists as an enum value, but both factory functions return Nothing for
' it.
Imports System.Net.Sockets
Imports System.Net
Imports System.IO


Public Class IPConnectionManager
    Implements IDisposable

    ' Protocol Type
    Public Enum ProtocolTypeEnum
        UDP_PROTOCOL = 0
        TCP_PROTOCOL = 1
    End Enum

    ' Useful Messages
    Public Const IP_PING As Integer = 1
    Public Const IP_PING_RESPONSE As Integer = 2
    Public Const REQUESTED_IDS As Integer = 3
    Public Const SUPPORTED_ID_RESPONSE As Integer = 4
    Public Const CLIENT_DISCONNECTING As Integer = 5

    Public Const MAX_STACK_MSG_ID As Integer = 19

#Region "Class Variables"

    Private clientList As List(Of IPClientInterface)
    Private serverList As List(Of IPServerInterface)

    ''' <summary>
    ''' Shared by all managers: the last manager built with a log directory sets the writer, and the
    ''' first manager that opened a log and is then disposed closes it for every instance.
    ''' </summary>
    Private Shared fWriter As StreamWriter
    ' The library's threads write at once, and one manager's Dispose may close the file meanwhile.
    Private Shared ReadOnly fWriterLock As New Object
    ''' <summary>
    ''' Set only by this instance's constructor, so only a manager that opened a log closes the
    ''' shared writer when it is disposed.
    ''' </summary>
    Private openedLog As Boolean = False

    ''' <summary>
    ''' Prefixes a local timestamp with milliseconds and AM/PM. With no open writer the line is
    ''' discarded silently, and AutoFlush sends each written line to disk at once.
    ''' </summary>
    Friend Shared Sub WriteLineToDebugFile(line As String)
        SyncLock fWriterLock
            If (Not IsNothing(fWriter)) Then
                line = line.Insert(0, System.DateTime.Now.ToString("ddd MMM dd,yyyy  hh:mm:ss:fff tt") & " :  ")
                fWriter.WriteLine(line)
            End If
        End SyncLock

    End Sub

#End Region

    Sub New(Optional ByVal logDir As String = Nothing)
        clientList = New List(Of IPClientInterface)()
        serverList = New List(Of IPServerInterface)()

        ' The file is opened in append mode, so earlier lines are kept; with logDir left as
        ' Nothing this instance opens no log and will never close one.
        If (Not IsNothing(logDir)) Then
            SyncLock fWriterLock
                fWriter = New StreamWriter(Path.Combine(logDir, "IPConnectionLib.log"), True)
                fWriter.AutoFlush = True
                openedLog = True
            End SyncLock
        End If
    End Sub

    ' Client Connections are Created Here
    Public Function CreateClientConnection(protocol As ProtocolTypeEnum, serverAddress As IPAddress, serverPort As Integer, ByRef supportedIDs As List(Of Integer)) As IPClientInterface
        ' UDP and unknown values fall through to Return Nothing, so callers must check the result.
        Select Case protocol
            Case ProtocolTypeEnum.UDP_PROTOCOL
            Case ProtocolTypeEnum.TCP_PROTOCOL
                Dim client As New TCPClientClass(1, supportedIDs)
                ' The client is listed and returned whatever OpenConnection reports, so it is
                ' disposed with the manager either way.
                client.OpenConnection(serverAddress, serverPort)
                clientList.Add(client)
                Return client
            Case Else
        End Select
        Return Nothing
    End Function

    ' Server is created here
    Public Function CreateServer(protocol As ProtocolTypeEnum, serverPort As Integer, maxConnections As Integer, ByRef supportedIDs As List(Of Integer)) As IPServerInterface
        Select Case protocol
            Case ProtocolTypeEnum.UDP_PROTOCOL
            Case ProtocolTypeEnum.TCP_PROTOCOL
                Dim serverClass As New TCPServerClass(supportedIDs)
                ' As with clients, the server is kept for disposal regardless of what its open
                ' call returns.
                serverClass.OpenConnection(serverPort, Nothing)
                serverList.Add(serverClass)
                Return serverClass
            Case Else

        End Select
        Return Nothing
    End Function

#Region "IDisposable"

    Private disposedValue As Boolean

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' Clients are disposed before servers, and the log is closed only after both, so anything
        ' they log while being disposed still reaches the file.
        If Not Me.disposedValue Then
            If disposing Then

                If (Not IsNothing(clientList)) Then
                    For Each client In clientList
                        client.Dispose()
                    Next
                End If

                If (Not IsNothing(serverList)) Then
                    For Each server In serverList
                        server.Dispose()
                    Next
                End If

                If (openedLog) Then
                    SyncLock fWriterLock
                        ' Done under the lock, so a concurrent WriteLineToDebugFile never writes
                        ' to a closed writer.
                        fWriter.Close()
                        fWriter = Nothing
                    End SyncLock
                End If


            End If

            ' The lists are dropped even when disposing is False, and the flag is set outside the
            ' guard, so repeat calls do nothing.
            clientList = Nothing
            serverList = Nothing
        End If
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
    End Sub

#End Region
End Class
