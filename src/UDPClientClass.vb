Imports System.Net.Sockets

Public Class UDPClientClass
    Inherits IPClientInterface

    ''' <summary>
    ''' Created in OpenConnection, not in the constructor.
    ''' </summary>
    Dim client As UdpClient

    Public Overrides ReadOnly Property protocolType As IPConnectionManager.ProtocolTypeEnum

    ''' <summary>
    ''' Only creates the socket and stores the target address and port. Nothing is sent or connected
    ''' here.
    ''' </summary>
    Public Overrides Function OpenConnection(serverAddress As Net.IPAddress, serverPort As Integer) As Boolean
        Try
            client = New UdpClient()
            Me.serverAddress = serverAddress
            Me.serverPort = serverPort
        Catch ex As Exception

        End Try
    End Function

    Public Sub New(channelID As Object, ByRef mySupportedIDs As List(Of Integer))
        MyBase.New(channelID, mySupportedIDs)
        protocolType = IPConnectionManager.ProtocolTypeEnum.UDP_PROTOCOL
    End Sub

End Class
