Imports TorreTo.TorreTo.Utilities

''' <summary>An FTP server from Debian's python3-pyftpdlib on 127.0.0.1, started for these tests and stopped after.</summary>
Public Class FtpServer
    Implements IDisposable

    ''' <summary>
    ''' The port and the root folder are set as fields before the constructor runs, and the
    ''' constructor uses both to start the server.
    ''' </summary>
    Public ReadOnly Port As Integer = FreePort()
    Public ReadOnly Root As String = NewDir()
    Private ReadOnly m_process As Process

    Public Sub New()
        ' The "in" folder and seed.txt exist before the server starts: the upload test changes
        ' into "in" and the download test fetches seed.txt.
        Directory.CreateDirectory(Path.Combine(Root, "in"))
        File.WriteAllText(Path.Combine(Root, "seed.txt"), "seeded")
        m_process = Process.Start(New ProcessStartInfo("/usr/bin/python3",
            String.Format("-m pyftpdlib -i 127.0.0.1 -p {0} -w -d ""{1}"" -u user -P secret", Port, Root)) With {.UseShellExecute = False, .RedirectStandardError = True})
        ' Standard error is redirected and read asynchronously; if it were never read, a full pipe
        ' could block the server.
        m_process.BeginErrorReadLine()
        ' The tests connect only after something accepts connections on the port.
        WaitForPort(Port)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        m_process.Kill()
        m_process.WaitForExit()
    End Sub
End Class

''' <summary>
''' IClassFixture gives both tests the same running server, so each works with file names of its
''' own.
''' </summary>
Public Class FtpTests
    Implements IClassFixture(Of FtpServer)

    Private ReadOnly m_server As FtpServer

    Public Sub New(ByVal server As FtpServer)
        m_server = server
    End Sub

    <Fact>
    Public Sub SendFileAndGetFileCarryAFileThroughTheServer()
        Dim local = Path.Combine(NewDir(), "up.txt"), back = Path.Combine(NewDir(), "back.txt")
        File.WriteAllText(local, "payload")
        Dim last As String = ""
        ' The last argument is True here and False in the test below, which its name calls active
        ' mode.
        Using ftp As New FTP("127.0.0.1", m_server.Port, "user", "secret", True)
            AddHandler ftp.TransferStatus, Sub(name, done, total) last = name & ":" & done & "/" & total
            Assert.True(ftp.ChangeFolder("in"))
            Assert.True(ftp.SendFile(local))
            ' "payload" is 7 bytes, so the last TransferStatus event must report the file name
            ' with 7 of 7 bytes done.
            Assert.Equal("up.txt:7/7", last)
            ' The upload is checked on the server's disk, under Root/in, to prove that
            ' ChangeFolder had taken effect.
            Assert.Equal("payload", File.ReadAllText(Path.Combine(m_server.Root, "in", "up.txt")))
            Assert.True(ftp.GetFile("up.txt", back))
            Assert.Equal("payload", File.ReadAllText(back))
        End Using
    End Sub

    <Fact>
    Public Sub ActiveModeTransfersAndFailuresAreReported()
        Dim back = Path.Combine(NewDir(), "seed.txt")
        Dim ftp As New FTP("127.0.0.1", m_server.Port, "user", "secret", False)
        Assert.True(ftp.GetFile("seed.txt", back))
        Assert.Equal("seeded", File.ReadAllText(back))
        ' A folder or file that is missing gives False, not an exception.
        Assert.False(ftp.ChangeFolder("missing"))
        Assert.False(ftp.GetFile("missing.txt", back))
        ftp.Dispose()
        ' After Dispose, SendFile returns False instead of throwing.
        Assert.False(ftp.SendFile(back))

        ' A wrong password and a port nothing listens on each fail in the constructor, each with a
        ' message of its own.
        Assert.Equal("Can not Login", Assert.Throws(Of Exception)(Function() New FTP("127.0.0.1", m_server.Port, "user", "wrong", True)).Message)
        Assert.Equal("Cannot Connect to FTP", Assert.Throws(Of Exception)(Function() New FTP("127.0.0.1", FreePort(), "user", "secret", True)).Message)
    End Sub

End Class
