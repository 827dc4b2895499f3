Imports Xceed.Ftp

Namespace Utilities

    ''' <summary>
    ''' A wrapper class for the Xceed Ftp library to send and receive files to and from an FTP Server.
    ''' </summary>
    ''' <remarks>
    ''' Wraps most of the needed functions to send and receive files in a simplified manner.
    ''' </remarks>
    Public Class FTP : Implements IDisposable

        Private m_XceedFTP As Xceed.Ftp.FtpClient

#Region "Constructor"

        Public Sub New(ByVal FTPServer As String, ByVal FTPPort As Integer, ByVal FTPUser As String, ByVal FTPPass As String, ByVal UsePASV As Boolean)

            ' The licence is set per instance, before the FtpClient is created.
            Xceed.Ftp.Licenser.LicenseKey = "<XCEED-FTP-LICENSE-KEY>"

            m_XceedFTP = New Xceed.Ftp.FtpClient()

            ' The mode is set before Connect so that every transfer uses it.
            m_XceedFTP.PassiveTransfer = UsePASV
            ' A port of zero or less falls back to the standard FTP port 21.
            Try


                'Connects to the ftp server using the FTP port.
                m_XceedFTP.Connect(FTPServer, If(FTPPort > 0, FTPPort, 21))


            Catch ex As Exception

                ' The underlying error is discarded, so callers see only this message.
                Throw New Exception("Cannot Connect to FTP")

            End Try

            'If Connection was successful it will update both parameters to true.
            If m_XceedFTP.State = Xceed.Ftp.FtpClientState.Connected Then

                Try
                    'Try a simple login using the provided credentials.
                    m_XceedFTP.Login(FTPUser, FTPPass)

                Catch ex2 As Exception
                    ' Disconnects before throwing, because a failed constructor leaves no object
                    ' for the caller to Dispose.
                    m_XceedFTP.Disconnect()
                    Throw New Exception("Can not Login")

                End Try

            Else
                Throw New Exception("Cannot Connect To FTP")

            End If

        End Sub

#End Region

#Region "Public Methods"

        Public Function ChangeFolder(ByVal Folder As String) As Boolean

            ' After Dispose the client is Nothing, and these methods return False without
            ' throwing. Only a live but disconnected client throws.
            If Not m_XceedFTP Is Nothing Then

                If m_XceedFTP.Connected Then
                    Try

                        m_XceedFTP.ChangeCurrentFolder(Folder)

                        Return True

                    Catch ex As Exception

                        Return False

                    End Try

                Else
                    Throw New Exception("Not Connected To FTP")

                End If

            End If

        End Function

        Public Function SendFile(ByVal FileName As String) As Boolean

            If Not m_XceedFTP Is Nothing Then

                If m_XceedFTP.Connected Then
                    Try
                        ' The handler is attached for the length of this transfer only.
                        AddHandler m_XceedFTP.FileTransferStatus, AddressOf UpdateTransferStatus

                        m_XceedFTP.SendFile(FileName)

                        Return True

                    Catch ex As Exception

                        Return False

                    Finally

                        RemoveHandler m_XceedFTP.FileTransferStatus, AddressOf UpdateTransferStatus

                    End Try

                Else
                    Throw New Exception("Not Connected To FTP")

                End If

            End If

        End Function

        Public Function GetFile(ByVal RemoteFileName As String, ByVal LocalFileName As String) As Boolean

            If Not m_XceedFTP Is Nothing Then

                If m_XceedFTP.Connected Then
                    Try
                        AddHandler m_XceedFTP.FileTransferStatus, AddressOf UpdateTransferStatus

                        m_XceedFTP.ReceiveFile(RemoteFileName, LocalFileName)

                        Return True

                    Catch ex As Exception

                        Return False

                    Finally

                        RemoveHandler m_XceedFTP.FileTransferStatus, AddressOf UpdateTransferStatus

                    End Try

                Else
                    Throw New Exception("Not Connected To FTP")

                End If

            End If

        End Function

#End Region

#Region "Private Events"

        Private Sub UpdateTransferStatus(ByVal sender As Object, ByVal e As FileTransferStatusEventArgs)

            ' Byte counts are narrowed to Integer, and values above 2,147,483,647 are reported
            ' as Integer.MaxValue.
            RaiseEvent TransferStatus(e.RemoteFilename, CInt(Math.Min(e.AllBytesTransferred, Integer.MaxValue)), CInt(Math.Min(e.AllBytesTotal, Integer.MaxValue)))

        End Sub

#End Region


#Region "IDisposable Support"

        Private disposedValue As Boolean = False        ' To detect redundant calls

        ' IDisposable
        Protected Overridable Sub Dispose(ByVal disposing As Boolean)
            ' Repeat calls do nothing.
            If Not Me.disposedValue Then
                If disposing Then
                    If Not m_XceedFTP Is Nothing Then

                        If m_XceedFTP.Connected Then
                            m_XceedFTP.Disconnect()
                        End If

                        m_XceedFTP = Nothing
                    End If

                End If

            End If
            Me.disposedValue = True
        End Sub

        ' This code added by Visual Basic to correctly implement the disposable pattern.
        Public Sub Dispose() Implements IDisposable.Dispose
            ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub


#End Region

#Region "Public Events"

        Public Event TransferStatus(ByVal FileName As String, ByVal BytesTransfered As Integer, ByVal Totalbytes As Integer)

#End Region

    End Class


End Namespace
