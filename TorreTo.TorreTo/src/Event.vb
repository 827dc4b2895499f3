' Writes entries to the Windows event log under a named source. Logger is a flat-argument front
' end that builds a CustomEvent and passes it to WriteEvent.
Imports System
Imports System.Diagnostics

Public Class [Event]
    ''' <summary>
    ''' Member names double as event log names, because WriteEvent passes Type.ToString to EventLog.
    ''' </summary>
    Public Enum EventType
        Application = 0
        System = 1
        Security = 2
    End Enum

#Region " Event "
    Public Structure CustomEvent
        Public Code As Integer
        Public Type As EventType
        Public Description As String
    End Structure

    Public Shared Function WriteEvent(ByVal NewEvent As CustomEvent, Optional ByVal AppName As String = "TorreTo.Net") As Boolean
        ' If the source is not yet registered, it is created and bound to this log. The entry is
        ' then written as Information, with Code as its event ID.
        Using EvtLog As New EventLog(NewEvent.Type.ToString)

        If Not EventLog.SourceExists(AppName) Then
            EventLog.CreateEventSource(AppName, NewEvent.Type.ToString)
        End If

        EvtLog.Source = AppName

        EvtLog.WriteEntry(NewEvent.Description, EventLogEntryType.Information, NewEvent.Code)

        End Using

        Return True
    End Function

    Public Shared Function ClearEvents(ByVal Section As EventType, Optional ByVal AppName As String = "TorreTo.Net") As Boolean
        ' Removes the source's registration, not the individual entries.
        EventLog.DeleteEventSource(AppName)
        Return True
    End Function

#Region " Logger "
    Public Class Logger
        Public Shared Function LogEvent(ByVal Description As String, ByVal Section As EventType, ByVal Code As Integer, Optional ByVal AppName As String = "TorreTo.Net") As Boolean
            Dim NewEvent As New CustomEvent
            NewEvent.Description = Description
            NewEvent.Type = Section
            NewEvent.Code = Code

            WriteEvent(NewEvent, AppName)

            Return True
        End Function

        Public Shared Function ClearLoggedEvents(ByVal Section As EventType, Optional ByVal AppName As String = "TorreTo.Net") As Boolean
            ClearEvents(Section, AppName)
            Return True
        End Function
    End Class
#End Region
#End Region

End Class
