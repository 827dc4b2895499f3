Imports System.Collections.Concurrent
Imports System.Net
Imports TorreTo.TorreTo.Web

Public Class NetTests

    ''' <summary>
    ''' The server is given the type TcpServerSide and not an instance, so it makes the server's end
    ''' of each connection itself.
    ''' </summary>
    Private Class TcpServer
        Inherits Server.BaseTCP
        Public Sub New(ByVal port As Integer)
            MyBase.New(port, GetType(TcpServerSide))
        End Sub
    End Class

    ''' <summary>The server's end of each connection: answers every message. An empty address means an accepted socket.</summary>
    Public Class TcpServerSide
        Inherits Client.BaseTCP
        Public Sub New()
            MyBase.New("", 0)
        End Sub
        ''' <summary>
        ''' A null character is added as the terminator, and the client below receives each reply
        ''' without it.
        ''' </summary>
        Public Overrides Sub Recieve(ByVal strCommand As String)
            Send("echo:" & strCommand & vbNullChar)
        End Sub
    End Class

    Private Class TcpCaller
        Inherits Client.BaseTCP
        ''' <summary>
        ''' A BlockingCollection lets the test thread wait for messages that arrive on another
        ''' thread.
        ''' </summary>
        Public ReadOnly Got As New BlockingCollection(Of String)
        Public Sub New(ByVal port As Integer)
            MyBase.New("127.0.0.1", port)
        End Sub
        Public Overrides Sub Recieve(ByVal strCommand As String)
            Got.Add(strCommand)
        End Sub
    End Class

    Private Class UdpServer
        Inherits Server.BaseUDP
        Public ReadOnly Got As New BlockingCollection(Of String)
        Public Sub New(ByVal port As Integer)
            MyBase.New(port)
        End Sub
        Public Overrides Sub Recieve(ByVal remoteEP As IPEndPoint, ByVal m_buff As String)
            Got.Add(m_buff)
            Send("pong" & vbNullChar, remoteEP)
        End Sub
    End Class

    Private Class UdpCaller
        Inherits Client.BaseUDP
        Public ReadOnly Got As New BlockingCollection(Of String)
        Public Sub New(ByVal port As Integer)
            MyBase.New("127.0.0.1", port, 0)
        End Sub
        Public Overrides Sub Recieve(ByVal strCommand As String)
            Got.Add(strCommand)
        End Sub
    End Class

    ''' <summary>
    ''' TryTake leaves item as Nothing when nothing arrives in time, so a missing message shows up
    ''' as Nothing rather than a hang.
    ''' </summary>
    Private Shared Function NextOf(ByVal queue As BlockingCollection(Of String), Optional ByVal waitMs As Integer = 5000) As String
        Dim item As String = Nothing
        queue.TryTake(item, waitMs)
        Return item
    End Function

    <Fact>
    Public Sub TcpClientAndServerExchangeZeroTerminatedMessages()
        Dim port = FreePort()
        Dim server As New TcpServer(port)
        server.Listen()
        WaitForPort(port)
        Dim caller As New TcpCaller(port)
        caller.Initialize()
        ' Both messages go in a single Send, so the receiver must split them at each null
        ' character into two Recieve calls.
        Assert.True(caller.Send("one" & vbNullChar & "two" & vbNullChar))

        Assert.Equal("echo:one", NextOf(caller.Got))
        Assert.Equal("echo:two", NextOf(caller.Got))
        ' A short wait that finds nothing shows that no third, empty message was made from the
        ' final terminator.
        Assert.Null(NextOf(caller.Got, 300))
        caller.Disconnect()
        server.EndListen()
    End Sub

    <Fact>
    Public Sub UdpClientAndServerExchangeDatagrams()
        Dim port = FreePort()
        Dim server As New UdpServer(port)
        server.Listen()
        Using probe As New Sockets.UdpClient()
            For i = 1 To 50
                probe.Send({1}, 1, "127.0.0.1", port)
                If NextOf(server.Got, 100) IsNot Nothing Then Exit For
            Next
        End Using
        ' A probe that came later than the 100 ms wait must not be taken for the caller's ping.
        Do While NextOf(server.Got, 300) IsNot Nothing
        Loop

        Dim caller As New UdpCaller(port)
        ' "ping" is sent without a null character, and the server still receives it as the exact
        ' text "ping".
        caller.Send("ping")
        Assert.Equal("ping", NextOf(server.Got))
        Assert.Equal("pong", NextOf(caller.Got))
        ' Only one reply may arrive for the one ping.
        Assert.Null(NextOf(caller.Got, 300))
        caller.Disconnect()
        server.EndListen()
    End Sub

End Class
