Imports System
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

Namespace Web.Client
    ''' <summary>
    ''' A replacement for the older BaseSocket (UDP Based) class. May have things progamers are familiar with,
    ''' but is much more powerful and less glitchy. Handles multiple connections and more...
    ''' </summary>
    ''' <remarks>This class will create a new read loop and listening loop on each new thread setup</remarks>
    Public MustInherit Class BaseUDP

        Private m_clientSocket As Socket
        Private m_clientStream As NetworkStream
        Private m_remoteEndPoint As IPEndPoint
        ''' <summary>
        ''' Upper bound 1024 gives a 1025-byte buffer.
        ''' </summary>
        Private m_recievedData(1024) As Byte
        Private m_remoteAddress As String = "localhost"
        Private m_remotePort As Integer = 80
        ''' <summary>
        ''' Carries a partial message across reads until its zero terminator arrives.
        ''' </summary>
        Private m_commandBuilder As New StringBuilder
        Private m_disconnect As Boolean = False
        Private m_index As Integer = 0

        ''' <summary>
        ''' Occurs when a socket has been disconnected. This kills the socket from within, but create a event incase something
        ''' else should know we disconnected.
        ''' </summary>
        ''' <remarks></remarks>
        Public Event SocketDisconnected(ByVal Sender As BaseUDP)

        ''' <summary>
        ''' Contructor. New instances of the TCP object enviroment.
        ''' </summary>
        ''' <param name="Address">IP or Host name</param>
        ''' <param name="RemotePort">Remote Connection PORT</param>
        ''' <param name="LocalPort">Local Connection PORT</param>
        Sub New(ByVal Address As String, ByVal RemotePort As Integer, ByVal LocalPort As Integer)

            m_clientSocket = New Socket(Sockets.AddressFamily.InterNetwork, SocketType.Dgram, ProtocolType.Udp)
            m_clientSocket.Bind(New IPEndPoint(IPAddress.Any, LocalPort))
            m_clientSocket.Connect(Address, RemotePort)
            m_remoteEndPoint = m_clientSocket.RemoteEndPoint

            ' The constructor itself starts the receive loop; DoStreamReceive queues every later
            ' read.
            m_clientSocket.BeginReceive(m_recievedData, 0, 1024, SocketFlags.None, New AsyncCallback(AddressOf DoStreamReceive), Nothing)

        End Sub

        ''' <summary>
        ''' Property. Returns the remote address that we connected to.
        ''' </summary>
        ''' <remarks></remarks>
        ReadOnly Property RemoteAddress() As String
            Get
                Return m_remoteEndPoint.Address.ToString()
                Exit Property
            End Get
        End Property

        ''' <summary>
        ''' Property. Returns the PORT that we are connected to.
        ''' </summary>
        ''' <remarks></remarks>
        ReadOnly Property RemotePort() As Integer
            Get

                Return m_remoteEndPoint.Port

                Exit Property
            End Get
        End Property

        ''' <summary>
        ''' Property. Returns the Remote IP endpoint we are using.
        ''' </summary>
        Public ReadOnly Property RemoteIPEndPoint() As System.Net.IPEndPoint
            Get
                Return m_remoteEndPoint
                Exit Property
            End Get

        End Property

        ''' <summary>
        ''' Private. Kills this client if it is to be disconnected.
        ''' </summary>
        Private Sub DoStreamReceive(ByVal ar As IAsyncResult)

            Dim asyncCount As Integer

            Try

                ' dont break our stream because other clients are using it!
                SyncLock m_clientSocket
                    asyncCount = m_clientSocket.EndReceive(ar)

                End SyncLock

                ' A zero-byte result ends the loop. Unlike the TCP client, this class leaves the
                ' socket open on disconnect; only Disconnect closes it.
                If asyncCount < 1 Then

                    m_disconnect = True
                    RaiseEvent SocketDisconnected(Me)
                    Exit Sub

                End If

                ' Only the bytes just read are passed on.
                BuildOutput(m_recievedData, 0, asyncCount)

            Catch ex As Exception
                m_disconnect = True
                RaiseEvent SocketDisconnected(Me)

            Finally

                ' Queue the next read while no disconnect has been flagged.
                If Not m_disconnect Then

                    SyncLock m_clientSocket

                        Try

                            m_clientSocket.BeginReceive(m_recievedData, 0, 1024, SocketFlags.None, New AsyncCallback(AddressOf DoStreamReceive), Nothing)

                        Catch ex As Exception

                            m_disconnect = True
                            RaiseEvent SocketDisconnected(Me)

                        End Try

                    End SyncLock

                Else

                End If

            End Try

        End Sub

        ''' <summary>
        ''' Disconnects the TCP Socket
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub Disconnect()

            ' Set the flag first so a pending read callback stops queuing reads.
            m_disconnect = True

            If m_clientSocket.Connected Then m_clientSocket.Close()

            ' Raised whether or not the socket was connected.
            RaiseEvent SocketDisconnected(Me)

            Exit Sub

        End Sub

        ''' <summary>
        ''' Sends data to the remote server/client. 
        ''' </summary>
        ''' <param name="Data">The raw data to send to the connected client.</param>
        ''' <returns>Returns a value indicating success. Do not assume success, recieve an acknowlegement 
        ''' from the client, or developer your own acknowlegement like methods.</returns>
        ''' <remarks>The vital flaw with this send function, is in network speed. Unless you assume that the cleint
        ''' is connected on a LAN, you must have a acknowlegement sent soon after getting the input. Sleep at least 5 seconds after
        ''' sending to allow a response. Assume failure otherwise</remarks>

        Public Overridable Function Send(ByVal Data As String) As Boolean

            ' Encoding.Default is the system ANSI code page. No zero terminator is added, and each
            ' call sends one datagram.
            m_clientSocket.SendTo(System.Text.Encoding.Default.GetBytes(Data), m_remoteEndPoint)

            ' Always True once SendTo returns; failures surface as exceptions.
            Return True

        End Function

        ''' <summary>
        ''' Delegate, recieves a command string from the BaseSocket Enviroment
        ''' </summary>
        ''' <param name="strCommand">The data recieved</param>
        ''' <remarks>This is run on the current thread for the socket, be sure to create a new thread if the command
        ''' is going to be time consuming!</remarks>

        Public Overridable Sub Recieve(ByVal strCommand As String)

        End Sub

        ''' <summary>
        ''' Delegate, builds the output from incoming text. This automaticaly converts data into strings and sends
        ''' them in 0 terminated format.
        ''' </summary>
        ''' <param name="Bytes">The bytes data</param>
        ''' <param name="offset">The position to start at</param>
        ''' <param name="count">The number of bytes to check</param>
        ''' <remarks></remarks>
        Public Overridable Sub BuildOutput(ByVal Bytes() As Byte, ByVal offset As Integer, ByVal count As Integer)

            Dim Loop1 As Integer

            For Loop1 = offset To offset + count - 1

                ' A zero byte ends a message and delivers it; the following bytes start the next
                ' one.
                If Bytes(Loop1) = 0 Then
                    'Terminated string.
                    Recieve(m_commandBuilder.ToString)

                    m_commandBuilder = New StringBuilder

                Else
                    ' One character per byte, so byte &H80 becomes U+0080, not the code-page
                    ' character for that byte.
                    m_commandBuilder.Append(ChrW(Bytes(Loop1)))

                End If

            Next Loop1

        End Sub

    End Class
End Namespace
