Imports System.Xml
Imports TT = TorreTo.TorreTo

''' <summary>
''' Each test uses its own log file in a new folder, so the entry counts are not disturbed by other
''' runs.
''' </summary>
Public Class LogTests

    <Fact>
    Public Sub LogItemAddsEntriesThatTheLogFileShowsThroughItsEntity()
        Dim name = Path.Combine(NewDir(), "app.xml")
        Dim log As New TT.Log() With {.ApplicationName = "Tests"}
        log.LogFile = name
        ' "a<b" has to be escaped when written, since the read below finds the text "a<b"
        ' unchanged.
        log.LogItem("a<b", 5)
        Try
            Throw New InvalidOperationException("boom")
        Catch ex As Exception
            ' Logging an exception writes its message, here "boom", and the code 1, as the
            ' assertions below check.
            log.LogItem(ex)
        End Try

        Dim doc As New XmlDocument()
        ' The reader parses the DTD and uses a URL resolver, so entity references in the file are
        ' expanded before /log/logitem is queried.
        Using reader = XmlReader.Create(name, New XmlReaderSettings With {.DtdProcessing = DtdProcessing.Parse, .XmlResolver = New XmlUrlResolver()})
            doc.Load(reader)
        End Using
        Dim items = doc.SelectNodes("/log/logitem")
        Assert.Equal(2, items.Count)
        Assert.Equal("a<b", items(0).InnerText)
        Assert.Equal("5", items(0).Attributes("code").Value)
        Assert.Equal("Tests", items(0).Attributes("application").Value)
        Assert.StartsWith("boom", items(1).InnerText)
        Assert.Equal("1", items(1).Attributes("code").Value)
    End Sub

    <Fact>
    Public Sub LogEventWritesToTheEventLogUnderTheApplicationName()
        ' Mono keeps event logs in files when MONO_EVENTLOG_TYPE says so; Windows has its own.
        Environment.SetEnvironmentVariable("MONO_EVENTLOG_TYPE", "local:" & NewDir())
        Dim log As New TT.Log() With {.ApplicationName = "TorreToTests", .LogEvent = True}
        log.LogFile = Path.Combine(NewDir(), "app.xml")
        log.LogItem("to the event log", 42)

        ' The entry just written is expected to be the last one in the Application log.
        Dim entry = New EventLog("Application").Entries.Cast(Of EventLogEntry)().Last()
        Assert.Equal("to the event log", entry.Message)
        Assert.Equal("TorreToTests", entry.Source)
        ' The number given to LogItem, 42, comes back as the entry's InstanceId.
        Assert.Equal(42L, entry.InstanceId)
        ' Clearing the events also removes the event source, which the next assertion checks.
        Assert.True(TT.Event.Logger.ClearLoggedEvents(TT.Event.EventType.Application, "TorreToTests"))
        Assert.False(EventLog.SourceExists("TorreToTests"))
    End Sub

    <Fact>
    Public Sub TheEmailListRefusesDuplicatesAndUnknownAddresses()
        Dim log As New TT.Log()
        log.AddEmail("cook@example.org", "1;5")
        ' Adding an address that is already listed throws, and so does editing one that was never
        ' added.
        Assert.Throws(Of TT.Exceptions.GenericException)(Function() log.AddEmail("cook@example.org", "2"))
        Assert.Throws(Of TT.Exceptions.GenericException)(Function() log.EditEmail("nobody@example.org", "2"))
        ' EditEmail returns the list of addresses, which maps each address to its new value.
        Assert.Equal("2", log.EditEmail("cook@example.org", "2")("cook@example.org"))
    End Sub

End Class
