' Contract for one TCP connection, implemented by the client BaseTCP. The server's AcceptSocket
' builds one, sets Socket and Index, subscribes to SocketDisconnected, then calls Initialize.
Imports System.Net.Sockets

Namespace Web.Client
    Public Interface ITCPClient

        Event SocketDisconnected(ByVal Sender As ITCPClient)

        ReadOnly Property RemoteAddress() As String
        ReadOnly Property RemotePort() As Integer
        ReadOnly Property RemoteIPEndPoint() As System.Net.IPEndPoint

        Property Socket() As Socket
        ''' <summary>
        ''' The server stores each client under this value as a string key, and its disconnect
        ''' handler removes that key.
        ''' </summary>
        Property Index() As Integer

        Sub Initialize()
        Sub Disconnect()
        Sub Recieve(ByVal strCommand As String)

        Sub BuildOutput(ByVal Bytes() As Byte, ByVal offset As Integer, ByVal count As Integer)
        Function Send(ByVal Data As String) As Boolean

    End Interface
End Namespace
