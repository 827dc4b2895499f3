Imports System
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

Namespace Web.Server
    ''' <summary>
    ''' The base server class for UDP data transfer. (More overhead, less reliable, but useful for applications
    ''' where something every couple miliseconds is good enough.)
    ''' </summary>
    ''' <remarks></remarks>
    Public MustInherit Class BaseUDP

        Private m_serverThread As Thread
        Private m_serverListener As Socket
        Private m_localPort As Integer

        ''' <summary>
        ''' Constructor. A new Base UDP Server instance.
        ''' </summary>
        ''' <param name="Port"></param>
        ''' <remarks></remarks>
        Sub New(ByVal Port As Integer)

            m_localPort = Port

        End Sub

        ''' <summary>
        ''' Starts The UDP Listener.
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub Listen()

            m_serverThread = New Thread(AddressOf UDPListening)
            m_serverThread.Start()

        End Sub

        ''' <summary>
        ''' Ends the UDP Listener
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub EndListen()

            ' Closing the socket ends a blocking ReceiveFrom before the thread is aborted.
            m_serverListener.Close()
            m_serverThread.Abort()

        End Sub

        ''' <summary>
        ''' The UDP listener thread. can kill/create when needed/desired.
        ''' </summary>
        ''' <remarks></remarks>
        Private Sub UDPListening()
            Dim Errors As Integer
            Do

                Try

                    'if there is an error, we assume the tcp port is unavailable.
                    m_serverListener = New Socket(Sockets.AddressFamily.InterNetwork, SocketType.Dgram, ProtocolType.Udp)
                    ' ReuseAddress lets a rebuilt socket bind the same port again after an error.
                    m_serverListener.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, 1)
                    ' ReceiveFrom waits until a datagram arrives.
                    m_serverListener.Blocking = True
                    m_serverListener.Bind(New IPEndPoint(IPAddress.Any, m_localPort))

                    Dim m_buff() As Byte
                    Dim remoteEP As Net.EndPoint
                    Dim msgLength As Integer

                    'the main read wait loop...
                    Do
                        ' Upper bound 4096 gives a 4097-byte buffer, cleared to zeros on each
                        ' pass.
                        ReDim m_buff(4096)
                        ' ReceiveFrom takes the endpoint by reference and replaces it with the
                        ' sender's address.
                        remoteEP = New IPEndPoint(IPAddress.Any, 0)
                        msgLength = m_serverListener.ReceiveFrom(m_buff, remoteEP)
                        ' Keeps the msgLength bytes received.
                        ReDim Preserve m_buff(msgLength - 1)
                        ' Recieve runs on the listener thread; the next datagram is read only
                        ' after it returns.
                        Recieve(remoteEP, System.Text.Encoding.Default.GetString(m_buff))
                    Loop While True

                Catch ex As Exception

                    ' Error number 5 ends the thread; any other error rebuilds the socket and
                    ' binds again.
                    If Err.Number <> 5 Then
                        Errors += 1
                    Else
                        Exit Sub
                    End If

                End Try

            Loop
        End Sub

        ''' <summary>
        ''' Delegate Function. Listens to data comming in from a UDP Server.
        ''' </summary>
        ''' <param name="remoteEP">The remote endpoint</param>
        ''' <param name="m_buff">The data recieved</param>
        ''' <remarks></remarks>
        Public Overridable Sub Recieve(ByVal remoteEP As IPEndPoint, ByVal m_buff As String)

        End Sub

        ''' <summary>
        ''' Sends data to a specified end point on the server. Used in conjunction with Recieve for easy data retrieval.
        ''' </summary>
        ''' <param name="Data">The data to send</param>
        ''' <param name="remoteEP">The remote endpoint</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Overridable Function Send(ByVal Data As String, ByVal remoteEP As IPEndPoint) As Boolean

            ' Replies leave from the listening socket, so they come from LocalPort; the listener
            ' thread must have bound it first.
            m_serverListener.SendTo(System.Text.Encoding.Default.GetBytes(Data), remoteEP)

            Return True

        End Function

    End Class

End Namespace
