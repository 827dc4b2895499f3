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
    Public MustInherit Class BaseTCP
        Implements ITCPClient

        Private m_clientSocket As Socket
        Private m_clientStream As NetworkStream
        Private m_remoteAddress As String = "localhost"
        Private m_remotePort As Integer = 80
        ''' <summary>
        ''' Holds the text of a message until its zero terminator arrives, so a message split across
        ''' reads is joined.
        ''' </summary>
        Private m_commandBuilder As New StringBuilder
        ''' <summary>
        ''' Once True, the read callback closes the socket instead of queuing another read.
        ''' </summary>
        Private m_disconnect As Boolean = False
        ''' <summary>
        ''' Upper bound 1024 gives 1025 bytes; each read asks for at most 1024, so no read fills the
        ''' last byte.
        ''' </summary>
        Private m_recievedData(1024) As Byte
        Private m_index As Integer = 0

        ''' <summary>
        ''' Occurs when a socket has been disconnected. This kills the socket from within, but create a event incase something
        ''' else should know we disconnected.
        ''' </summary>
        ''' <remarks></remarks>
        Public Event SocketDisconnected(ByVal Sender As ITCPClient) Implements ITCPClient.SocketDisconnected

        ''' <summary>
        ''' Constructor. New instances of the TCP object enviroment
        ''' </summary>
        ''' <remarks>Requires Initialize or another function to be called befor the event loop will start</remarks>
        Sub New()
        End Sub

        ''' <summary>
        ''' Contructor. New instances of the TCP object enviroment.
        ''' </summary>
        ''' <param name="Address">IP or Host name</param>
        ''' <param name="Port">Connection PORT</param>
        ''' <remarks></remarks>
        Sub New(ByVal Address As String, ByVal Port As Integer)

            ' Only this constructor creates a socket; with the parameterless one, Socket must be
            ' assigned before Initialize.
            m_remoteAddress = Address
            m_remotePort = Port
            m_clientSocket = New Socket(Sockets.AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)

        End Sub


        ''' <summary>
        ''' Property. Gets or sets a index value
        ''' </summary>
        Property Index() As Integer Implements ITCPClient.Index
            Get
                ' Set by the server to this client's key in its table; 0 until then.
                Return m_index
                Exit Property
            End Get
            Set(ByVal Value As Integer)
                m_index = Value
                Exit Property
            End Set
        End Property

        ''' <summary>
        ''' Property. Returns the remote address that we connected to.
        ''' </summary>
        ''' <remarks></remarks>
        ReadOnly Property RemoteAddress() As String Implements ITCPClient.RemoteAddress
            Get
                Return m_remoteAddress
                Exit Property
            End Get
        End Property

        ''' <summary>
        ''' Property. Returns the PORT that we are connected to.
        ''' </summary>
        ''' <remarks></remarks>
        ReadOnly Property RemotePort() As Integer Implements ITCPClient.RemotePort
            Get
                Return m_remotePort
                Exit Property
            End Get
        End Property

        ''' <summary>
        ''' Property. Returns or assigns a socket to the enviroment.
        ''' </summary>
        Property Socket() As Socket Implements ITCPClient.Socket
            Get
                Return m_clientSocket
                Exit Property
            End Get
            Set(ByVal Value As Socket)
                m_clientSocket = Value
                Exit Property
            End Set
        End Property

        ''' <summary>
        ''' Property. Returns the Remote IP endpoint we are using.
        ''' </summary>
        Public ReadOnly Property RemoteIPEndPoint() As System.Net.IPEndPoint Implements ITCPClient.RemoteIPEndPoint
            Get
                Return m_clientSocket.RemoteEndPoint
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
                SyncLock m_clientStream
                    asyncCount = m_clientStream.EndRead(ar)

                End SyncLock

                ' EndRead returns 0 when the peer has closed the connection. Exit Sub still runs
                ' the Finally block, which closes the socket.
                If asyncCount < 1 Then

                    m_disconnect = True
                    RaiseEvent SocketDisconnected(Me)
                    Exit Sub

                End If

                ' Only the asyncCount bytes just read are passed on.
                BuildOutput(m_recievedData, 0, asyncCount)

            Catch ex As Exception

                m_disconnect = True
                RaiseEvent SocketDisconnected(Me)

            Finally

                ' Queue the next read; the loop runs until a read fails or returns nothing.
                If Not m_disconnect Then

                    SyncLock m_clientStream

                        Try

                            m_clientStream = New NetworkStream(m_clientSocket)
                            m_clientStream.BeginRead(m_recievedData, 0, 1024, New AsyncCallback(AddressOf DoStreamReceive), Nothing)

                        Catch ex As Exception

                            m_disconnect = True
                            RaiseEvent SocketDisconnected(Me)

                        End Try

                    End SyncLock

                Else

                    ' A SocketDisconnected handler, such as the server's, may already have closed
                    ' the socket and set Socket to Nothing.
                    If Not m_clientSocket Is Nothing Then

                        m_clientSocket.Close()
                        m_clientSocket = Nothing

                    End If

                End If

            End Try

        End Sub

        ''' <summary>
        ''' Initializes the Basetcp Enviroment.
        ''' </summary>
        ''' <remarks>Use this function to initialize the TCP Enviroment. (Calling receive delegate and connecting)</remarks>
        Public Sub Initialize() Implements ITCPClient.Initialize

            ' An empty address skips Connect, for a socket that is already connected, such as one
            ' taken from a listener.
            If Not m_remoteAddress = "" Then m_clientSocket.Connect(m_remoteAddress, m_remotePort)

            ' The first read is queued here and every later one by DoStreamReceive, so this starts
            ' the receive loop.
            m_clientStream = New NetworkStream(m_clientSocket)
            m_clientStream.BeginRead(m_recievedData, 0, 1024, New AsyncCallback(AddressOf DoStreamReceive), Nothing)

        End Sub

        ''' <summary>
        ''' Disconnects the TCP Socket
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub Disconnect() Implements ITCPClient.Disconnect

            ' Set the flag first so a pending read callback closes the socket rather than queuing
            ' another read.
            m_disconnect = True

            If m_clientSocket.Connected Then m_clientSocket.Close()

            ' Raised even when the socket was not connected.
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

        Public Overridable Function Send(ByVal Data As String) As Boolean Implements ITCPClient.Send

            ' Initialize must have run first, since m_clientStream is only set there; the lock
            ' shares the stream with the read callback.
            SyncLock m_clientStream

                ' StreamWriter encodes as UTF-8 by default and adds no zero terminator; append one
                ' if the peer splits messages the way BuildOutput does.
                Dim ClientWriter As New System.IO.StreamWriter(m_clientStream)

                ClientWriter.Write(Data)
                ClientWriter.Flush()

                ' Always True once the write returns; a failed write surfaces as an exception
                ' instead.
                Return True

            End SyncLock

        End Function

        ''' <summary>
        ''' Delegate, recieves a command string from the BaseSocket Enviroment
        ''' </summary>
        ''' <param name="strCommand">The data recieved</param>
        ''' <remarks>This is run on the current thread for the socket, be sure to create a new thread if the command
        ''' is going to be time consuming!</remarks>

        Public Overridable Sub Recieve(ByVal strCommand As String) Implements ITCPClient.Recieve

        End Sub

        ''' <summary>
        ''' Delegate, builds the output from incoming text. This automaticaly converts data into strings and sends
        ''' them in 0 terminated format.
        ''' </summary>
        ''' <param name="Bytes">The bytes data</param>
        ''' <param name="offset">The position to start at</param>
        ''' <param name="count">The number of bytes to check</param>
        ''' <remarks></remarks>
        Public Overridable Sub BuildOutput(ByVal Bytes() As Byte, ByVal offset As Integer, ByVal count As Integer) Implements ITCPClient.BuildOutput

            Dim Loop1 As Integer

            For Loop1 = offset To Math.Min(offset + count - 1, Bytes.Length - 1)

                ' A zero byte ends a message and delivers it to Recieve; the bytes after it start
                ' the next message.
                If Bytes(Loop1) = 0 Then
                    'Terminated string.
                    Recieve(m_commandBuilder.ToString)

                    m_commandBuilder = New StringBuilder

                Else
                    ' Each byte becomes one character, so é sent as UTF-8 (C3 A9) arrives as the
                    ' two characters U+00C3 and U+00A9.
                    m_commandBuilder.Append(ChrW(Bytes(Loop1)))

                End If

            Next Loop1

        End Sub

    End Class
End Namespace
