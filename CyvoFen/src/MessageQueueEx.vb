' Extends MessageQueue so one constructor can open a queue, create a missing path-named queue on
' request and choose the message formatter. DirectFormatName builds direct format names, and
' IsFormatName decides whether the existence check and creation are attempted.
Imports System.Messaging
Imports System.Text

Public Class MessageQueueEx
    Inherits MessageQueue

    Public Enum DirectAddressTypes
        HostName = 1
        IPAddress = 2
    End Enum
    ''' <summary>
    ''' Builds FormatName:DIRECT= followed by OS: for a host name or TCP: for an IP address, then
    ''' the address, an optional \private$ segment and the queue name; for example HostName, srv,
    ''' orders and private give FormatName:DIRECT=OS:srv\private$\orders. Any other type value
    ''' throws.
    ''' </summary>
    Public Shared ReadOnly Property DirectFormatName(ByVal AddressType As DirectAddressTypes, ByVal Address As String, ByVal QueueName As String, ByVal IsPrivate As Boolean) As String
        Get
            Dim sb As New StringBuilder
            sb.Append("FormatName:DIRECT=")
            Select Case AddressType
                Case DirectAddressTypes.HostName
                    sb.Append("OS:")
                Case DirectAddressTypes.IPAddress
                    sb.Append("TCP:")
                Case Else
                    Throw New Exception("Invalid direct-format address type")
            End Select
            sb.Append(Address)
            If IsPrivate Then
                sb.Append("\private$")
            End If
            sb.Append("\" & QueueName)
            Return sb.ToString()
        End Get
    End Property

    Dim _binaryQueue As Boolean = False
    Public Function IsFormatName(ByVal QueuePath As String) As Boolean
        ' The test ignores case; an empty path is False, and a path counts as a format name only
        ' if it starts with formatname: or direct=.
        Dim QP As String = LCase(QueuePath)
        If QP = "" Then
            Return False
        End If

        If QP.StartsWith("formatname:") Then
            Return True
        End If
        If QP.StartsWith("direct=") Then
            Return True
        End If
        Return False
    End Function

    Public Sub New(ByVal QueuePath As String, ByVal bCreateIfDoesntExist As Boolean, Optional ByVal bBinaryQueue As Boolean = False)
        MyBase.New(QueuePath)
        ' The existence check and creation run only for path names; any failure there is rethrown
        ' to the caller.
        If Not Me.IsFormatName(QueuePath) Then
            Try
                If Not MessageQueue.Exists(QueuePath) And bCreateIfDoesntExist Then
                    'Then Create it
                    Try
                        MessageQueue.Create(QueuePath)

                    Catch ex As Exception
                        Throw ex

                    End Try
                End If

            Catch ex As Exception
                Throw ex

            End Try
        End If

        ' This is a shared MessageQueue setting, so it applies to every queue in the process, not
        ' just this one.
        MessageQueue.EnableConnectionCache = True

        Me.BinaryQueue = bBinaryQueue
    End Sub

    ''' <summary>
    ''' True selects the binary formatter; False selects an XML formatter whose only target type is
    ''' String.
    ''' </summary>
    Public WriteOnly Property BinaryQueue() As Boolean
        Set(ByVal Value As Boolean)
            _binaryQueue = Value
            If Value = True Then
                Me.Formatter = New System.Messaging.BinaryMessageFormatter
            Else
                Me.Formatter = New System.Messaging.XmlMessageFormatter(New Type() {GetType(System.String)})
            End If
        End Set
    End Property

End Class
