Imports System
Imports System.Net.Sockets
Imports System.Threading

Namespace Web.Server
    ''' <summary>
    ''' The Bases TCP Server
    ''' </summary>
    ''' <remarks></remarks>
    Public MustInherit Class BaseTCP

        Private m_serverThread As Thread
        Private m_serverListener As TcpListener
        Private m_localPort As Integer = 1000
        ''' <summary>
        ''' Maps each client's Index, as a string, to the client; AcceptSocket probes it for the
        ''' lowest free key.
        ''' </summary>
        Private m_Clients As New Collections.Hashtable
        ''' <summary>
        ''' Must implement ITCPClient and have a public parameterless constructor, since
        ''' CreateObject is called without arguments.
        ''' </summary>
        Private m_clientType As Type

        ''' <summary>
        ''' Constructor
        ''' </summary>
        ''' <param name="Port">The port to listen on</param>
        ''' <param name="ClientType">The type of transport TCpClient</param>
        ''' <remarks></remarks>
        Sub New(ByVal Port As Integer, ByVal ClientType As Type)
            m_localPort = Port
            m_clientType = ClientType
        End Sub

        ''' <summary>
        ''' The Local Port to listen to
        ''' </summary>
        Public Property LocalPort() As Integer
            Get
                Return m_localPort
                Exit Property
            End Get
            Set(ByVal Value As Integer)
                m_localPort = Value
                Exit Property
            End Set
        End Property


        ''' <summary>
        ''' Starts The TCP Server
        ''' </summary>
        Public Sub Listen()

            m_serverThread = New Thread(AddressOf TCPListening)
            m_serverThread.Start()

        End Sub

        ''' <summary>
        ''' Ends the listening methods.
        ''' </summary>
        Public Sub EndListen()

            m_serverListener.Stop()
            m_serverThread.Abort()

        End Sub

        ''' <summary>
        ''' Main Listener loop.
        ''' </summary>
        Private Sub TCPListening()

            Dim Errors As Integer

            Do

                Try

                    'if there is an error, we assume the tcp port is unavailable.
                    m_serverListener = New TcpListener(New System.Net.IPEndPoint(System.Net.IPAddress.Any, m_localPort))
                    m_serverListener.Start()

                    'this is the main loop
                    Do

                        ' Blocks until a client connects, then loops for the next one.
                        AcceptSocket(m_serverListener)

                    Loop While True

                Catch ex As Exception

                    ' Release the port held by the failed listener before any new one is built.
                    If Not m_serverListener Is Nothing Then m_serverListener.Stop()

                    ' Error number 5 ends the thread; any other error builds a new listener and
                    ' tries again.
                    If Err.Number <> 5 Then
                        Errors += 1
                    Else
                        Exit Sub
                    End If

                End Try

            Loop

        End Sub

        ''' <summary>
        ''' Disconnect a TCP Client
        ''' </summary>
        ''' <param name="Sender">The client to disconnect</param>
        ''' <remarks></remarks>
        Public Overridable Sub TCPDisconnect(ByVal Sender As Global.TorreTo.TorreTo.Web.Client.ITCPClient)

            If Not Sender.Socket Is Nothing Then
                Sender.Socket.Close()
                ' Setting Socket to Nothing also makes the client's own cleanup skip its Close,
                ' since that cleanup checks for Nothing.
                Sender.Socket = Nothing
            End If

            GC.Collect()

        End Sub

        ''' <summary>
        ''' Accept Socket from  aninterface
        ''' </summary>
        ''' <param name="TCPL">The current listener</param>
        ''' <remarks></remarks>
        Public Overridable Sub AcceptSocket(ByVal TCPL As TcpListener)

            Dim TCPC As Client.ITCPClient
            Dim ExistingIndex As Integer

            TCPC = CType(Utilities.Utilities.CreateObject(m_clientType), Client.ITCPClient)
            ' Blocks on the listener until a connection arrives.
            TCPC.Socket = TCPL.AcceptSocket
            AddHandler TCPC.SocketDisconnected, AddressOf SocketDisconnect

            Dim Loop1 As Integer
            Dim TCPCAB As Client.ITCPClient

            Do

                Loop1 += 1

                Try

                    ' A missing key returns Nothing, so reading Index throws and the catch claims
                    ' that number. With keys 1, 2 and 4 in use, the new client gets 3.
                    TCPCAB = m_Clients.Item(CStr(Loop1))
                    ExistingIndex = TCPCAB.Index

                Catch

                    TCPC.Index = Loop1
                    Exit Do

                End Try

            Loop

            ' Add throws on a duplicate key; the probe above found this key free.
            m_Clients.Add(CStr(TCPC.Index), TCPC)
            TCPC.Initialize()

        End Sub

        ''' <summary>
        ''' Receives a disconnect delegate from our client.
        ''' </summary>
        ''' <param name="Sender">The disconnecting socket</param>
        ''' <remarks></remarks>
        Private Sub SocketDisconnect(ByVal Sender As Global.TorreTo.TorreTo.Web.Client.ITCPClient)

            ' Removing the entry first frees the index for the next accepted client.
            m_Clients.Remove(CStr(Sender.Index))
            TCPDisconnect(Sender)

        End Sub

    End Class
End Namespace
