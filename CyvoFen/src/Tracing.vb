Public Module Tracing
#Region "Public Enumerations"
    ''' <summary>
    ''' Lower values are more severe. A message is sent when its level is at or below the current
    ''' level.
    ''' </summary>
    Public Enum TraceLevel As Integer
        None = 0
        CriticalOnly = 1
        ErrorsOnly = 2
        Low = 3
        Normal = 5
        High = 7
        Debug = 8
        Verbose = 9
    End Enum
#End Region

#Region "Private Variables"
    ''' <summary>
    ''' Stays Normal until Initialize reads the TraceLevel setting.
    ''' </summary>
    Public m_traceLevel As TraceLevel = TraceLevel.Normal
    Private _initialized As Boolean = False
    Private _traceQueues As Collection
#End Region

#Region "Public Properties"
    Private Property TraceQueues() As Collection
        Get
            Return _traceQueues
        End Get
        Set(ByVal Value As Collection)
            _traceQueues = Value
        End Set
    End Property
    Public Property CurrentTraceLevel() As TraceLevel
        Get
            Return m_traceLevel
        End Get
        Set(ByVal Value As TraceLevel)
            m_traceLevel = Value
        End Set
    End Property
    Public ReadOnly Property TraceIdentifier() As String
        Get
            Return NetSetting("TraceIdentifier")
        End Get
    End Property
#End Region

#Region "Public Methods"
    Public Sub Initialize()
        Dim myTrace As MessageQueueEx

        ' A missing or non-numeric setting gives 0, which is None, so tracing is off.
        CurrentTraceLevel = CType(IntSetting("TraceLevel"), TraceLevel)

        Dim QueueCollection As New Collection

        Dim i As Integer
        Dim key, QueueString As String
        ' Reads the keys TracingQueue, TracingQueue1 through TracingQueue10, so at most eleven
        ' queues. Blank settings are skipped.
        For i = 0 To 10
            key = "TracingQueue"
            If i > 0 Then key &= i
            QueueString = NetSetting(key)

            If (QueueString <> "") Then
                Try
                    myTrace = New MessageQueueEx(QueueString, True, False)
                    myTrace.DefaultPropertiesToSend.Recoverable = True

                    ' If we made it here without throwing an exception,
                    ' then we continue to configure this queue.
                    QueueCollection.Add(myTrace)
                Catch MQex As Exception
                    ' If the trace queue is temporarily unavailable, we just ignore it.
                    ' The next page load will try it again.
                End Try
            End If
        Next

        TraceQueues = QueueCollection

        'if no trace queues, set trace level to none
        If QueueCollection.Count = 0 Then CurrentTraceLevel = TraceLevel.None

        _initialized = True


    End Sub
    Public Sub Trace(ByVal Subject As String, Optional ByVal Message As String = "", Optional ByVal TraceLevel As TraceLevel = TraceLevel.Normal)
        ' The check comes before Initialize. Before initialization the level is Normal, so High,
        ' Debug and Verbose calls never trigger Initialize.
        If TraceLevel > CurrentTraceLevel Then Exit Sub

        If Not _initialized Then
            Initialize()
        End If

        Dim myTrace As MessageQueueEx

        'Send to each trace queue...
        Dim now As DateTime = DateTime.Now
        ' For example, 9:05:03.007 gives "[09:05:03.007] " followed by the trace identifier and a
        ' space.
        Dim StampedSubject As String = "[" & CStr(now.Hour).PadLeft(2, "0"c) & ":" & _
                          CStr(now.Minute).PadLeft(2, "0"c) & ":" & _
                          CStr(now.Second).PadLeft(2, "0"c) & "." & _
                          CStr(now.Millisecond).PadLeft(3, "0"c) & "] " & _
                          NetSetting("TraceIdentifier") & " "

        For Each myTrace In TraceQueues
            Try
                ' The body is the stamped subject with the Message on the next line; the label is
                ' TraceIdentifier.
                myTrace.Send(StampedSubject & Subject & vbCrLf & Message, TraceIdentifier)
            Catch Ex As Exception
                ' if a trace queue goes down, we just skip trace to it, and try again on the next trace
            End Try
        Next

    End Sub
#End Region


End Module
