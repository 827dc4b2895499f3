Imports System.Net
Imports System.Net.Sockets

''' <summary>Fresh temporary folders and free local ports for the tests (other test runs share this machine).</summary>
Public Module Scratch

    Public Function NewDir() As String
        Return Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "tt-" & Guid.NewGuid().ToString("N"))).FullName
    End Function

    Private ReadOnly Given As New HashSet(Of Integer)

    ''' <summary>
    ''' A port that was free and that no other caller in this test run was given: a port is probed by
    ''' listening on port 0 and closing, so the system may hand the same one out again.
    ''' </summary>
    Public Function FreePort() As Integer
        SyncLock Given
            Do
                Dim probe As New TcpListener(IPAddress.Loopback, 0)
                probe.Start()
                FreePort = CType(probe.LocalEndpoint, IPEndPoint).Port
                probe.Stop()
            Loop Until Given.Add(FreePort)
        End SyncLock
    End Function

    ''' <summary>Waits until something accepts TCP connections on 127.0.0.1:port.</summary>
    Public Sub WaitForPort(ByVal port As Integer)
        For i = 1 To 100
            Try
                Using c As New TcpClient("127.0.0.1", port)
                    Return
                End Using
            Catch ex As SocketException
                Threading.Thread.Sleep(100)
            End Try
        Next
        Throw New TimeoutException("Nothing listens on port " & port)
    End Sub

End Module
