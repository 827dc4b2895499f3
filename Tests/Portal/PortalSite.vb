Imports System.Net
Imports System.Text.RegularExpressions

''' <summary>
''' The portal started by CyvoFen/start.sh on free ports, from a copy of the site and with its
''' own data folder; stopped by stop.sh.
''' </summary>
Public Class PortalSite
    Implements IDisposable

    Public ReadOnly Url As String
    Private ReadOnly _work As String = Path.Combine(Path.GetTempPath(), "portal-test-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly _portalFolder As String

    ''' <summary>The site's folder (web.config, bin).</summary>
    Public ReadOnly Property SiteFolder As String
        Get
            Return _work & "/site"
        End Get
    End Property

    Public Sub New()
        Dim root As String = AppContext.BaseDirectory
        Do Until File.Exists(Path.Combine(root, "BackEnd.sln"))
            root = Path.GetDirectoryName(root)
        Loop
        _portalFolder = Path.Combine(root, "CyvoFen")
        Directory.CreateDirectory(_work)
        Run("cp", "-r '" & Path.Combine(_portalFolder, "site") & "' '" & _work & "/site'")
        Url = Run("bash", "'" & Path.Combine(_portalFolder, "start.sh") & "'").Trim()
    End Sub

    Private Function Run(ByVal program As String, ByVal arguments As String) As String
        Dim info As New ProcessStartInfo(program, arguments)
        info.UseShellExecute = False
        info.RedirectStandardOutput = True
        info.EnvironmentVariables("PORTAL_HTTP_PORT") = FreePort(0)
        info.EnvironmentVariables("PORTAL_FASTCGI_PORT") = FreePort(1)
        info.EnvironmentVariables("PORTAL_SQL_PORT") = FreePort(2)
        info.EnvironmentVariables("PORTAL_DATA") = _work & "/run"
        info.EnvironmentVariables("PORTAL_SITE") = _work & "/site"
        Using p As Process = Process.Start(info)
            Dim output As String = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            If p.ExitCode <> 0 Then Throw New Exception(program & " " & arguments & " failed: " & output)
            Return output
        End Using
    End Function

    ''' <summary>
    ''' The connection string of one of the site's databases in its SQL Server stand-in.
    ''' </summary>
    Public Function ConnectionString(ByVal database As String) As String
        Return "server=127.0.0.1," & FreePort(2) & ";database=" & database & ";uid=sa;pwd=sa;"
    End Function

    Private ReadOnly _ports As New List(Of String)
    Private Function FreePort(ByVal i As Integer) As String
        Do While _ports.Count <= i
            _ports.Add(CStr(Scratch.FreePort()))
        Loop
        Return _ports(i)
    End Function

    ''' <summary>
    ''' Runs a command on one of the site's databases (the portal database unless named) and returns
    ''' its first value.
    ''' </summary>
    Public Function Sql(ByVal command As String, Optional ByVal database As String = "recipe.portal") As Object
        Using cn As New SqlClient.SqlConnection(ConnectionString(database)), cmd As New SqlClient.SqlCommand(command, cn)
            cn.Open()
            Return cmd.ExecuteScalar()
        End Using
    End Function

    ''' <summary>Stops the portal and starts it again on the same ports and data.</summary>
    Public Sub Restart()
        Run("bash", "'" & Path.Combine(_portalFolder, "stop.sh") & "'")
        Run("bash", "'" & Path.Combine(_portalFolder, "start.sh") & "'")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Run("bash", "'" & Path.Combine(_portalFolder, "stop.sh") & "'")
        Directory.Delete(_work, True)
    End Sub

End Class

''' <summary>
''' A browser session: keeps cookies, posts forms back with their hidden fields.
''' </summary>
Public Class Browser
    Private ReadOnly _site As String
    Private ReadOnly _cookies As New CookieContainer
    Public Page As String = ""
    Public Location As String = ""
    Public UserAgent As String = ""

    Public Sub New(ByVal site As PortalSite)
        _site = site.Url
    End Sub

    ''' <summary>
    ''' A session signed in through the Home tab's sign-in module, its redirect followed.
    ''' </summary>
    Public Shared Function SignIn(ByVal site As PortalSite, ByVal email As String, ByVal password As String) As Browser
        Dim b As New Browser(site)
        b.Get("DesktopDefault.aspx")
        b.PostBack("DesktopDefault.aspx", "", "email", email, "password", password, "SigninBtn", "Sign In")
        If b.Location <> "" Then b.Get(b.Location)
        Return b
    End Function

    ''' <summary>
    ''' Requests the page (no redirects followed); the answer is in Page, a redirect in Location.
    ''' </summary>
    Public Function [Get](ByVal path As String) As String
        Return Send(path, Nothing)
    End Function

    ''' <summary>
    ''' Posts the last page's form back with its hidden fields and the given fields (a pattern of a
    ''' field's name after its naming containers, else the name itself); an event target is a
    ''' control whose postback link is named by its text.
    ''' </summary>
    Public Function PostBack(ByVal path As String, ByVal linkText As String, ParamArray fields() As String) As String
        Dim form As New Dictionary(Of String, String)
        For Each m As Match In Regex.Matches(Page, "<input type=""hidden"" name=""([^""]*)"" id=""[^""]*"" value=""([^""]*)""")
            form(m.Groups(1).Value) = WebUtility.HtmlDecode(m.Groups(2).Value)
        Next
        If linkText <> "" Then form("__EVENTTARGET") = Regex.Match(Page, "__doPostBack\(&#39;([^&]*)&#39;,&#39;&#39;\)"">" & linkText & "<").Groups(1).Value
        For i As Integer = 0 To fields.Length - 2 Step 2
            Dim named As Match = Regex.Match(Page, "name=""((?:[^""]*\$)?" & fields(i) & ")""")
            form(If(named.Success, named.Groups(1).Value, fields(i))) = fields(i + 1)
        Next
        Return Send(path, String.Join("&", form.Select(Function(f) WebUtility.UrlEncode(f.Key) & "=" & WebUtility.UrlEncode(f.Value))))
    End Function

    Private Function Send(ByVal path As String, ByVal body As String) As String
        Dim request As HttpWebRequest = CType(WebRequest.Create(_site & path.TrimStart("/"c)), HttpWebRequest)
        request.CookieContainer = _cookies
        request.AllowAutoRedirect = False
        If UserAgent <> "" Then request.UserAgent = UserAgent
        If body IsNot Nothing Then
            request.Method = "POST"
            request.ContentType = "application/x-www-form-urlencoded"
            Using w As New StreamWriter(request.GetRequestStream())
                w.Write(body)
            End Using
        End If
        Dim response As HttpWebResponse
        Try
            response = CType(request.GetResponse(), HttpWebResponse)
        Catch ex As WebException When ex.Response IsNot Nothing
            response = CType(ex.Response, HttpWebResponse)
        End Try
        Using response
            Location = If(response.Headers("Location"), "")
            Using r As New StreamReader(response.GetResponseStream())
                Page = r.ReadToEnd()
            End Using
        End Using
        Return Page
    End Function

    ''' <summary>
    ''' Requests a file, such as an image, and returns its bytes.
    ''' </summary>
    Public Function Download(ByVal path As String) As Byte()
        Dim request As HttpWebRequest = CType(WebRequest.Create(_site & path.TrimStart("/"c)), HttpWebRequest)
        request.CookieContainer = _cookies
        Using response As WebResponse = request.GetResponse(), data As New MemoryStream
            response.GetResponseStream().CopyTo(data)
            Return data.ToArray()
        End Using
    End Function

    ''' <summary>
    ''' The names of the tabs in the banner, in order.
    ''' </summary>
    Public Function Tabs() As String()
        Return Regex.Matches(Page, "class=""Tab[^""]*""[^>]*>([^<]*)</a>").Cast(Of Match).Select(Function(m) m.Groups(1).Value).ToArray()
    End Function
End Class
