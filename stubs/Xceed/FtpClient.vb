' Stand-in for Xceed.Ftp's FtpClient, FtpClientState and FileTransferStatusEventArgs (Xceed FTP): the
' members the utility library calls. Each command is handed on to System.Net.FtpWebRequest; the client keeps
' the server, the login and the current folder (relative to the login folder) between them.
Imports System.Net
Imports System.Net.Sockets

Namespace Xceed.Ftp

    ''' <summary>
    ''' Turns each FTP command into a new System.Net.FtpWebRequest, built from the host, port, login
    ''' and current folder that the client keeps. Connect must come first, because Request throws
    ''' while the client is not connected; Connect itself only opens and closes a TCP probe. Login
    ''' and ChangeCurrentFolder each send a request, so a bad login or folder fails at once, and the
    ''' folder is stored only after its listing succeeds. Transfers copy in 64 KB chunks and raise
    ''' FileTransferStatus after each one.
    ''' </summary>
    Public Enum FtpClientState
        NotConnected
        Connected
    End Enum

    Public Class FileTransferStatusEventArgs
        Inherits EventArgs

        Public Sub New(ByVal remoteFilename As String, ByVal allBytesTransferred As Long, ByVal allBytesTotal As Long)
            Me.RemoteFilename = remoteFilename
            Me.AllBytesTransferred = allBytesTransferred
            Me.AllBytesTotal = allBytesTotal
        End Sub

        Public ReadOnly Property RemoteFilename As String
        Public ReadOnly Property AllBytesTransferred As Long
        Public ReadOnly Property AllBytesTotal As Long
    End Class

    Public Class FtpClient

        Private m_host As String
        Private m_port As Integer
        Private m_credentials As NetworkCredential
        Private m_folder As String = ""

        Public Property PassiveTransfer As Boolean = True
        Public ReadOnly Property State As FtpClientState = FtpClientState.NotConnected

        Public ReadOnly Property Connected As Boolean
            Get
                Return State = FtpClientState.Connected
            End Get
        End Property

        Public Event FileTransferStatus(ByVal sender As Object, ByVal e As FileTransferStatusEventArgs)

        ''' <summary>Checks that a server answers at host:port; the commands open their own connections.</summary>
        Public Sub Connect(ByVal hostName As String, ByVal port As Integer)
            Using probe As New TcpClient(hostName, port)
            End Using
            m_host = hostName
            m_port = port
            _State = FtpClientState.Connected
        End Sub

        Public Sub Login(ByVal userName As String, ByVal password As String)
            m_credentials = New NetworkCredential(userName, password)
            Using Request(m_folder, WebRequestMethods.Ftp.PrintWorkingDirectory).GetResponse()
            End Using
        End Sub

        Public Sub Disconnect()
            m_credentials = Nothing
            _State = FtpClientState.NotConnected
        End Sub

        ''' <summary>A folder starting with "/" is taken from the login folder, others from the current one.</summary>
        Public Sub ChangeCurrentFolder(ByVal folderName As String)
            Dim folder As String = RemotePath(folderName)
            Using Request(folder & "/", WebRequestMethods.Ftp.ListDirectory).GetResponse()
            End Using
            m_folder = folder
        End Sub

        Public Sub SendFile(ByVal localFilename As String)
            Dim remote As String = System.IO.Path.GetFileName(localFilename)
            Dim upload As FtpWebRequest = Request(RemotePath(remote), WebRequestMethods.Ftp.UploadFile)
            Using input As Stream = System.IO.File.OpenRead(localFilename)
                Using output As Stream = upload.GetRequestStream()
                    Transfer(remote, input, output, input.Length)
                End Using
            End Using
            Using upload.GetResponse()
            End Using
        End Sub

        ''' <summary>AllBytesTotal is the size that the server announces, or -1 (Mono's FtpWebRequest reads none).</summary>
        Public Sub ReceiveFile(ByVal remoteFilename As String, ByVal localFilename As String)
            Using response = Request(RemotePath(remoteFilename), WebRequestMethods.Ftp.DownloadFile).GetResponse(),
                  input As Stream = response.GetResponseStream(), output As Stream = System.IO.File.Create(localFilename)
                Transfer(remoteFilename, input, output, response.ContentLength)
            End Using
        End Sub

        Private Sub Transfer(ByVal remote As String, ByVal input As Stream, ByVal output As Stream, ByVal total As Long)
            Dim buffer(65535) As Byte
            Dim done As Long = 0
            Do
                Dim count As Integer = input.Read(buffer, 0, buffer.Length)
                If count = 0 Then Exit Do
                output.Write(buffer, 0, count)
                done += count
                RaiseEvent FileTransferStatus(Me, New FileTransferStatusEventArgs(remote, done, total))
            Loop
        End Sub

        Private Function RemotePath(ByVal name As String) As String
            Return If(name.StartsWith("/"), name.Trim("/"c), (m_folder & "/" & name).Trim("/"c))
        End Function

        Private Function Request(ByVal path As String, ByVal method As String) As FtpWebRequest
            If Not Connected Then Throw New InvalidOperationException("The FtpClient is not connected.")
            Dim ftp = CType(WebRequest.Create(New UriBuilder("ftp", m_host, m_port, path).Uri), FtpWebRequest)
            ftp.Method = method
            ftp.Credentials = m_credentials
            ftp.UsePassive = PassiveTransfer
            ftp.UseBinary = True
            ftp.KeepAlive = False
            Return ftp
        End Function

    End Class

End Namespace
