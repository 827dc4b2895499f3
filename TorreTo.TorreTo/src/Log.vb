Imports System.IO
Imports System.Windows.Forms

''' <summary>
''' A Logging class that allows logging to multiple providers.
''' </summary>
Public Class Log

#Region "Constructor"

    ''' <summary>
    ''' Creates logs under the startup folder, then the default entries folder ./logs/, which
    ''' resolves against the current working directory and so can be a different folder.
    ''' </summary>
    Public Sub New()

        'We create the directory to use by default.

        Directory.CreateDirectory(Application.StartupPath & "\logs\")
        Directory.CreateDirectory(m_logFilePath)

    End Sub

#End Region

#Region "Properties"

    ''' <summary>
    ''' When True, LogItem also hands each entry to [Event].Logger.LogEvent under ApplicationName;
    ''' it is off by default.
    ''' </summary>
    Private m_logEvent As Boolean = False

    Public Property LogEvent() As Boolean
        Get
            Return m_logEvent
        End Get
        Set(ByVal Value As Boolean)
            m_logEvent = Value
        End Set
    End Property

    ''' <summary>
    ''' Path of the XML wrapper. The defaults of m_logFileName and m_logFilePath below equal what
    ''' LoadInternalFileNames derives from "./logs/log.xml", so the fields agree even if LogFile is
    ''' never set.
    ''' </summary>
    Private m_logFile As String = "./logs/log.xml"

    Public Property LogFile() As String
        Get
            Return m_logFile
        End Get
        Set(ByVal Value As String)

            m_logFile = Value

            'After setting the log file we need to load the proper internal log file names.
            LoadInternalFileNames()

            ' The wrapper and entries file are made only when no wrapper exists at the new path;
            ' an existing wrapper is kept as it is.
            If Not System.IO.File.Exists(LogFile) Then

                CreateLogFile()

            End If


        End Set
    End Property

    ''' <summary>
    ''' Name and folder of the entries file logfile-&lt;name&gt;.log, which is
    ''' ./logs/logfile-log.log by default; only LoadInternalFileNames changes them.
    ''' </summary>
    Private m_logFileName As String = "log"
    Private m_logFilePath As String = "./logs/"

    Private m_applicationCode As Integer = 0

    Public Property ApplicationCode() As Integer
        Get
            Return m_applicationCode
        End Get
        Set(ByVal Value As Integer)
            m_applicationCode = Value
        End Set
    End Property

    ''' <summary>
    ''' Written as the application attribute of each &lt;logitem&gt; and passed to [Event].Logger.
    ''' </summary>
    Private m_applicationName As String = "TorreTo.Net"

    Public Property ApplicationName() As String
        Get
            Return m_applicationName
        End Get
        Set(ByVal Value As String)
            m_applicationName = Value
        End Set
    End Property

    Private m_appendLog As Boolean = True

    Public Property AppendLog() As Boolean
        Get
            Return m_appendLog
        End Get
        Set(ByVal Value As Boolean)
            m_appendLog = Value
        End Set
    End Property

    ''' <summary>
    ''' SMTP host passed to SendEmail for each notification mail.
    ''' </summary>
    Private m_smtpServer As String = "localhost"

    Public Property SMTPServer() As String
        Get
            Return m_smtpServer
        End Get
        Set(ByVal Value As String)
            m_smtpServer = Value
        End Set
    End Property

    ''' <summary>
    ''' Sender address of notification mails.
    ''' </summary>
    Private m_logEmail As String = "admin@localhost"

    Public Property LogEmail() As String
        Get
            Return m_logEmail
        End Get
        Set(ByVal Value As String)
            m_logEmail = Value
        End Set
    End Property

    Private m_logSize As Integer = 1024000

    ''' <summary>
    ''' Maps each subscriber address to a codes string such as "1;5;", which LogItem splits on ";".
    ''' Keys use Hashtable's default case-sensitive comparison, so addresses that differ only in
    ''' case are separate entries.
    ''' </summary>
    Private m_notifications As Hashtable = New Hashtable

#End Region

#Region "Email List Management."

    ''' <summary>
    ''' Returns the live table, not a copy, so changes the caller makes to it alter the subscriber
    ''' list. A repeated address throws GenericException instead of replacing its codes; EditEmail
    ''' does that.
    ''' </summary>
    Public Function AddEmail(ByVal Email As String, ByVal Codes As String) As Hashtable

        If Not m_notifications.Contains(Email) Then
            m_notifications.Add(Email, Codes)
        Else
            Throw New Exceptions.GenericException("Email " & Email & " already exists in this email list.", "TorreTo.Log")
        End If

        Return m_notifications

    End Function

    ''' <summary>
    ''' Removing an address that is not listed does nothing and does not throw.
    ''' </summary>
    Public Function RemoveEmail(ByVal Email As String) As Hashtable

        If m_notifications.Contains(Email) Then
            m_notifications.Remove(Email)
        End If

        Return m_notifications

    End Function

    ''' <summary>
    ''' Replaces the whole codes string of a listed address; an unknown address throws rather than
    ''' being added.
    ''' </summary>
    Public Function EditEmail(ByVal Email As String, ByVal Codes As String) As Hashtable

        If m_notifications.Contains(Email) Then
            m_notifications.Item(Email) = Codes
        Else
            Throw New Exceptions.GenericException("Email " & Email & " does not exist in this email list.", "TorreTo.Log")
        End If

        Return m_notifications

    End Function

    Public Function ClearEmail() As Hashtable

        m_notifications.Clear()

        Return m_notifications

    End Function

#End Region

#Region "Log Management"

    ''' <summary>
    ''' Logs an entry.
    ''' </summary>
    ''' <param name="LogEntry">The log entry (probably a description of what happened).</param>
    Public Overloads Sub LogItem(ByVal LogEntry As String, Optional ByVal Code As Integer = 0)

        ' Serialises LogItem calls with CreateLogFile and AppendTextLog, which take the same lock
        ' again; SyncLock is re-entrant on one thread. Mails are sent while the lock is held, so a
        ' slow SMTP server delays other callers on this instance.
        SyncLock (Me)

            If LogEvent Then
                Try
                    ' Errors from the event log are dropped so that mail and file logging still
                    ' run.
                    [Event].Logger.LogEvent(LogEntry, [Event].EventType.Application, Code, ApplicationName)
                Catch ex As Exception

                End Try

            End If

            For Each eemail As String In m_notifications.Keys
                Try

                    ' Empty pieces, such as the one after a trailing ";", are skipped below. A
                    ' non-numeric piece makes CInt throw, and the Catch then skips the
                    ' remaining codes of that address only. A code listed twice sends two mails.
                    Dim codes() As String = Split(m_notifications.Item(eemail), ";")

                    For Each code2 As String In codes

                        If Not code2 = "" Then
                            ' A match picks the body from templates under
                            ' ./common2/Templates/Emails/, relative to the working directory. For
                            ' code 5, Log_5.htm is sent as HTML, else Log_5.txt as plain text,
                            ' else the entry alone as plain text.
                            If CInt(code2) = Code Then
                                'We found the right email so now we will format the text for it.
                                If System.IO.File.Exists("./common2/Templates/Emails/Log_" & Code & ".htm") Then
                                    'A format exists.
                                    Dim eformat As TorreTo.File.Text
                                    eformat = New TorreTo.File.Text("./common2/Templates/Emails/Log_" & Code & ".htm")

                                    ' Each #ENTRY# in the template is replaced by the entry text;
                                    ' the subject is always "Log Event Code " followed by the
                                    ' code.
                                    Utilities.Utilities.SendEmail(SMTPServer, eemail, LogEmail, "Log Event Code " & Code, eformat.Read.Replace("#ENTRY#", LogEntry), True)

                                    eformat = Nothing

                                Else

                                    If System.IO.File.Exists("./common2/Templates/Emails/Log_" & Code & ".txt") Then

                                        Dim eformat As TorreTo.File.Text
                                        eformat = New TorreTo.File.Text("./common2/templates/emails/Log_" & Code & ".txt")

                                        Utilities.Utilities.SendEmail(SMTPServer, eemail, LogEmail, "Log Event Code " & Code, eformat.Read.Replace("#ENTRY#", LogEntry), False)

                                        eformat = Nothing


                                    Else
                                        'No template file so we will send the log entry as raw text.
                                        Utilities.Utilities.SendEmail(SMTPServer, eemail, LogEmail, "Log Event Code " & Code, LogEntry, False)
                                    End If

                                End If
                            End If
                        End If

                    Next

                Catch ex As Exception

                End Try
            Next

            Try
                ' The HH:mm:ss:ff format writes 14:05:09.37 as 14:05:09:37, with hundredths after
                ' the last colon. The date follows the current culture's short format. The entry
                ' text goes through File.XML.MakeSafeXML before it is placed in the element.
                AppendTextLog("<logitem date=""" & Now.ToShortDateString & """ time=""" _
                                    & Format(Now, "HH:mm:ss:ff") & """ code=""" & Code & """ application=""" & ApplicationName & """>" _
                                    & File.XML.MakeSafeXML(LogEntry) & "</logitem>")

            Catch ex As Exception

            End Try

        End SyncLock



    End Sub

    ''' <summary>
    ''' Logs an exception under the fixed code 1, using Message, Source and StackTrace joined by
    ''' CRLF as the entry text. Subscribers whose codes include 1 therefore get these mails as well
    ''' as string entries logged with code 1. The steps otherwise match the string overload.
    ''' </summary>
    Public Overloads Sub LogItem(ByVal [Error] As System.Exception)

        SyncLock (Me)

            If LogEvent Then
                Try
                    [Event].Logger.LogEvent([Error].Message.ToString & vbCrLf & [Error].Source & vbCrLf & [Error].StackTrace, [Event].EventType.Application, 1, ApplicationName)
                Catch ex As Exception

                End Try

            End If

                For Each eemail As String In m_notifications.Keys
                Try

                    Dim codes() As String = Split(m_notifications.Item(eemail), ";")

                    For Each code2 As String In codes

                        If Not code2 = "" Then
                            If CInt(code2) = 1 Then
                                'We found the right email so now we will format the text for it.
                                If System.IO.File.Exists("./common2/Templates/Emails/Log_" & 1 & ".htm") Then
                                    'A format exists.
                                    Dim eformat As TorreTo.File.Text
                                    eformat = New TorreTo.File.Text("./common2/Templates/Emails/Log_" & 1 & ".htm")

                                    Utilities.Utilities.SendEmail(SMTPServer, eemail, LogEmail, "Log Event Code " & 1, eformat.Read.Replace("#ENTRY#", [Error].Message.ToString & vbCrLf & [Error].Source & vbCrLf & [Error].StackTrace), True)

                                    eformat = Nothing

                                Else

                                    If System.IO.File.Exists("./common2/Templates/Emails/Log_" & 1 & ".txt") Then

                                        Dim eformat As TorreTo.File.Text
                                        eformat = New TorreTo.File.Text("./common2/templates/emails/Log_" & 1 & ".txt")

                                        Utilities.Utilities.SendEmail(SMTPServer, eemail, LogEmail, "Log Event Code " & 1, eformat.Read.Replace("#ENTRY#", [Error].Message.ToString & vbCrLf & [Error].Source & vbCrLf & [Error].StackTrace), False)

                                        eformat = Nothing


                                    Else
                                        'No template file so we will send the log entry as raw text.
                                        Utilities.Utilities.SendEmail(SMTPServer, eemail, LogEmail, "Log Event Code " & 1, [Error].Message.ToString & vbCrLf & [Error].Source & vbCrLf & [Error].StackTrace, False)
                                    End If

                                End If
                            End If
                        End If

                    Next

                Catch ex As Exception

                End Try
                Next


            Try
                ' The time attribute uses the culture's short time format, which usually omits
                ' seconds, unlike the HH:mm:ss:ff of the string overload.
                AppendTextLog("<logitem date=""" & Now.ToShortDateString & """ time=""" _
                                    & Now.ToShortTimeString & """ code=""" & 1 & """ application=""" & ApplicationName & """>" _
                                    & File.XML.MakeSafeXML([Error].Message.ToString & vbCrLf & [Error].Source & vbCrLf & [Error].StackTrace) & "</logitem>")

            Catch ex As Exception

            End Try

        End SyncLock



    End Sub


    ''' <summary>
    ''' Clears the log file and/or the windows event log.
    ''' </summary>
    Private Sub ClearLog(ByVal ClearFile As Boolean, ByVal ClearEventLog As Boolean)

        ' Deleting LogFile removes only the XML wrapper; the logfile-<name>.log file that holds
        ' the entries stays in place.
        If ClearFile Then
            If System.IO.File.Exists(LogFile) Then
                System.IO.File.Delete(LogFile)
            End If
        End If

        If ClearEventLog Then
            [Event].Logger.ClearLoggedEvents([Event].EventType.Application, ApplicationName)
        End If

    End Sub

    ''' <summary>
    ''' Creates a new log file if an existing one is not present.
    ''' </summary>
    Private Sub CreateLogFile()

        Dim ltext As TorreTo.File.Text

        SyncLock (Me)
            ltext = New TorreTo.File.Text(LogFile)

            ltext.Write("<?xml version=""1.0"" encoding=""utf-8""?>", False)

            ' The wrapper declares the entries file as the external entity "events" and references
            ' it inside <log>. A parser that resolves external entities then sees every entry as a
            ' child of <log>. Because the entries file has no root element, AppendTextLog can add
            ' one line per entry without rewriting a closing tag.
            ltext.Write("<!DOCTYPE logfile [<!ENTITY events SYSTEM ""logfile-" & m_logFileName & ".log"">]>", True)

            ltext.Write("<log>", True)
            ltext.Write("&events;", True)
            ltext.Write("</log>", True)

            ltext = Nothing

            ' Written to the wrapper's own folder, which is where the relative entity path in the
            ' DOCTYPE resolves.
            ltext = New TorreTo.File.Text(m_logFilePath & "logfile-" & m_logFileName & ".log")

            ' The empty write makes sure the entries file exists before AppendTextLog opens it.
            ltext.Write("", False)

            ltext = Nothing
        End SyncLock


    End Sub

    ''' <summary>
    ''' Load the internal log file name used to store logs inside this object.
    ''' </summary>
    Private Sub LoadInternalFileNames()

        Dim filename As String

        ' Backslash is checked before slash. The last segment, lowercased with every ".xml"
        ' removed, becomes the name: "C:\Data\App.xml" gives "app", and "a.xml.bak" gives "a.bak".
        ' A path with no separator, such as "App.xml", gets "logfile", so its entries go to
        ' ./logfile-logfile.log.
        If LogFile.Split("\").Length > 1 Then
            filename = LogFile.Split("\")(LogFile.Split("\").Length - 1).ToLower.Replace(".xml", "")

        Else
            If LogFile.Split("/").Length > 1 Then
                filename = LogFile.Split("/")(LogFile.Split("/").Length - 1).ToLower.Replace(".xml", "")

            Else
                filename = "logfile"

            End If

        End If

        Dim path As String

        ' InStrRev is 1-based, so using it as the Substring length keeps the trailing
        ' separator. In "C:\Data\App.xml" the last "\" is at position 8, giving "C:\Data\".
        ' With no separator the path falls back to the wrapper's folder, ./.
        If InStrRev(LogFile, "\") > 0 Then
            path = LogFile.Substring(0, InStrRev(LogFile, "\"))

        Else
            If InStrRev(LogFile, "/") > 0 Then
                path = LogFile.Substring(0, InStrRev(LogFile, "/"))

            Else
                path = "./"

            End If

        End If

        m_logFileName = filename
        m_logFilePath = path

    End Sub

#End Region


#Region "Text File Management Methods"

    ''' <summary>
    ''' Appends the given xml to the log file.
    ''' </summary>
    ''' <param name="XML">A valid XML block.</param>
    Private Sub AppendTextLog(ByVal XML As String)

        Dim swriter As System.IO.StreamWriter

        SyncLock (Me)

            ' When the entries file is missing, CreateLogFile rewrites the wrapper as well and
            ' starts an empty entries file.
            If Not System.IO.File.Exists(m_logFilePath & "logfile-" & m_logFileName & ".log") Then
                CreateLogFile()
            End If

            ' The file is opened in append mode for each entry and closed straight after, so it
            ' stays unlocked between entries. StreamWriter writes UTF-8, which matches the
            ' wrapper's declared encoding.
            swriter = New StreamWriter(m_logFilePath & "logfile-" & m_logFileName & ".log", True)

            swriter.WriteLine(XML)
            swriter.Flush()

            swriter.Close()

            swriter = Nothing

        End SyncLock

    End Sub


#End Region

End Class
