' Handles the portal's per-request events and offers shared helpers for database access and setup
' checks. At the start of each request it resets the minimal database versions, builds a
' PortalSettings from the tabindex and tabid request values, and stores it with the site settings
' in Context.Items. During authentication it replaces the user principal with one that carries
' roles, read from an encrypted role cookie or fetched through UsersDB and then cached in that
' cookie. The two database properties lazily open a per-thread SqlConnection and refresh its
' Version from tblVersion on every read. The two Validate functions exercise those connections and
' a fixed list of paths, and render any failures into the HTML page from ErrorString via
' GetErrorTemplate.
Imports System.Web.Configuration
Imports System.Web.Security
Imports System.Data.SqlClient
Imports System.Web.UI
Imports System.IO
Imports System.Text

Namespace ASPNET.StarterKit.Portal
Public Class [Global]
    Inherits System.Web.HttpApplication

    ''' <summary>
    ''' One for each thread, so requests running at the same time don't share a connection. Each
    ''' thread's connection is created on its first use.
    ''' </summary>
    <ThreadStatic()> Private Shared m_CyvoFen As ApplicationDatabase
    ''' <summary>
    ''' Per-thread slot for the portal database, filled by NSPortalDatabase in the same way as
    ''' m_CyvoFen.
    ''' </summary>
    <ThreadStatic()> Private Shared m_NSPortal As ApplicationDatabase
    ''' <summary>
    ''' The version minimums are stored as strings; the Double setters convert the value to text and
    ''' the getters parse it back with CType, so storing 1.1 reads back as 1.1.
    ''' </summary>
    Private Shared m_NSDBVersion As String = "1.0"
    Private Shared m_NSPDBVersion As String = "1.0"
    Public Shared ReadOnly PortalVersion As String = GetType([Global]).Assembly.GetName().Version.ToString()
    ''' <summary>
    ''' Unlike the thread-static database slots, this single instance is shared by every thread.
    ''' </summary>
    Public Shared ReadOnly RecipeConnection As New TorreTo.Data.Connectivity.Connection

    Public Shared Property MinimalCyvoFenDatabaseVersion() As Double
        Get
            Return CType(m_NSDBVersion, Double)
        End Get
        Set(ByVal Value As Double)
            m_NSDBVersion = Value
        End Set
    End Property
    Public Shared Property MinimalCyvoFenPortalDatabaseVersion() As Double
        Get
            Return CType(m_NSPDBVersion, Double)
        End Get
        Set(ByVal Value As Double)
            m_NSPDBVersion = Value
        End Set
    End Property

    ''' <summary>
    ''' Runs at the start of each request, so the two minimums below are reassigned every time and
    ''' any other assignment lasts only until the next request.
    ''' </summary>
    Sub Application_BeginRequest(ByVal sender As Object, ByVal e As EventArgs)
        MinimalCyvoFenDatabaseVersion = 1.1 ' this is the Version the CyvoFen DataBase needs to Be for the portal to function properly
        MinimalCyvoFenPortalDatabaseVersion = 1.0 'this is the version the portal database needs to be for the portal to function properly
        'Fired at the BEGINING of every request
        'Initialize Portal Settings and intelligently cache with the User Context
        Dim tabIndex As Integer = 0
        ' Defaults used when the request carries no value: tab index 0 and tab id 1.
        Dim tabId As Integer = 1
        If Not Request.Params("tabindex") Is Nothing Then
            ' Request.Params searches the query string, form, cookies and server variables; a
            ' non-numeric value such as "abc" makes CInt throw and the request fails here.
            tabIndex = CInt(Request.Params("tabindex"))
        End If
        If Not Request.Params("tabid") Is Nothing Then
            tabId = CInt(Request.Params("tabid"))
        End If
        ' Context.Items lives for one request only, so the "PortalSettings" key is new each time
        ' and Add does not collide.
        Context.Items.Add("PortalSettings", New PortalSettings(tabIndex, tabId))

        'Gets the Site Settings
        Dim config As New Configuration
        ' Stored under "SiteSettings" for other code to read during the same request.
        Context.Items.Add("SiteSettings", config.GetSiteSettings)

    End Sub

    ''' <summary>
    ''' Runs before authorization, so roles attached to Context.User here are the ones used by role
    ''' checks later in the request.
    ''' </summary>
    Sub Application_AuthenticateRequest(ByVal sender As Object, ByVal e As EventArgs)

        'As compared to the OnAuthorize event that occurs after authorization, the Authentication event only fires before attempted authorization. 
        'At this point, no authorization has been attempted and we can modify the user context to append our own roles. 
        'We will read any cookie of the user information for portable roles, 
        'or look up the list of roles from our  Data store, to generate a roles list.

        If Request.IsAuthenticated Then

            Dim roles As String()

            ' With no role cookie, the roles come from the data store and are cached in a fresh
            ' cookie for later requests.
            If Request.Cookies("NSportalroles") Is Nothing Then

                'we need to create the cookie for future requests
                Dim AUTH As New UsersDB()
                roles = AUTH.GetRoles(Context.User.Identity.Name)

                Dim rolecookieData As String = ""
                Dim itm As String
                For Each itm In roles
                    ' Each role is followed by ";", so {"Admins","Users"} becomes "Admins;Users;",
                    ' the form that the Split call further down reads back.
                    rolecookieData += itm
                    rolecookieData += ";"
                Next

                Dim UserInfoTicket As FormsAuthenticationTicket
                ' Version 1 ticket for the current user name, issued now, expiring one hour later,
                ' not persistent, with the joined roles as its user data.
                UserInfoTicket = New System.Web.Security.FormsAuthenticationTicket(1, Context.User.Identity.Name, System.DateTime.Now, System.DateTime.Now.AddHours(1), False, rolecookieData)

                Dim encUserInfoTicket As String
                ' Encrypt protects the ticket so that Decrypt can later recover and check it.
                encUserInfoTicket = System.Web.Security.FormsAuthentication.Encrypt(UserInfoTicket)
                Response.Cookies("NSportalroles").Value = encUserInfoTicket
                Response.Cookies("NSportalroles").Path = "/"
                ' The browser keeps the cookie for one minute, so roles are reloaded from the
                ' store at least that often, even though the ticket inside stays valid for an
                ' hour.
                Response.Cookies("NSportalroles").Expires = DateTime.Now.AddMinutes(1)

            Else

                Dim fat As FormsAuthenticationTicket = System.Web.Security.FormsAuthentication.Decrypt(Context.Request.Cookies("NSportalroles").Value)
                ' Falls back to the store when the ticket cannot be read, has passed its one-hour
                ' expiry, or belongs to another user name; this branch does not rewrite the
                ' cookie.
                If fat Is Nothing OrElse fat.Expired OrElse fat.Name <> Context.User.Identity.Name Then
                    Dim AUTH As New UsersDB()
                    roles = AUTH.GetRoles(Context.User.Identity.Name)
                Else
                    Dim arr As ArrayList = New ArrayList

                    Dim r As String
                    ' The trailing ";" yields a last empty entry, so "Admins;Users;" gives
                    ' "Admins", "Users" and "".
                    For Each r In fat.UserData.Split(CChar(";"))
                        arr.Add(r)
                    Next
                    roles = CType(arr.ToArray(GetType(System.String)), String())
                End If
            End If

            ' Keeps the authenticated identity but swaps in a principal whose IsInRole answers
            ' from the roles gathered above.
            Context.User = New System.Security.Principal.GenericPrincipal(Context.User.Identity, roles)
        End If

    End Sub

    ''' <summary>
    ''' Returns "" for an application at the site root and otherwise the virtual path, such as
    ''' "/portal", so callers can prefix it to build links without producing "//".
    ''' </summary>
    Public Shared Function GetApplicationPath(ByVal request As System.Web.HttpRequest) As String

        'the purpose of this function is to make database connections as clean as possible
        'regardless of the actual installation path of the portal files.  this means that when
        'database operations are performed inside the portal controls, we are not just doing
        'Server.MapPath("") to get the file path.
        Dim AppPath As String = String.Empty
        Try
            If request.ApplicationPath <> "/" Then
                AppPath = request.ApplicationPath
            End If
        Catch ex As Exception
            Throw ex
        End Try

        Return AppPath

    End Function

    ''' <summary>
    ''' On each read on the calling thread, creates the connection from the
    ''' "CyvoFenConnectionString" setting if there is none, opens it if it is closed, and re-queries
    ''' the version. The result is a copy of the structure, although its Connection still refers to
    ''' the same per-thread connection.
    ''' </summary>
    Public Shared ReadOnly Property CyvoFenDatabase() As ApplicationDatabase
        Get
            Try

                If m_CyvoFen.Connection Is Nothing Then
                    Dim connstring As String = modUtil.NetSetting("CyvoFenConnectionString")
                    m_CyvoFen.Connection = New SqlClient.SqlConnection(connstring)

                End If
                ' Only the Closed state triggers Open; any other state is returned unchanged.
                If m_CyvoFen.Connection.State = ConnectionState.Closed Then
                    m_CyvoFen.Connection.Open()
                End If
                ' Runs a query on every property read, so each access costs a database round trip.
                m_CyvoFen.Version = GetDatabaseVersion(m_CyvoFen.Connection)
                Return m_CyvoFen
            Catch ex As Exception
                Throw ex
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Same as CyvoFenDatabase but built from the "ConnectionString" setting and kept in
    ''' m_NSPortal.
    ''' </summary>
    Public Shared ReadOnly Property NSPortalDatabase() As ApplicationDatabase
        Get
            Try
                If m_NSPortal.Connection Is Nothing Then
                    Dim connstring As String = modUtil.NetSetting("ConnectionString")
                    m_NSPortal.Connection = New SqlClient.SqlConnection(connstring)
                End If
                If m_NSPortal.Connection.State = ConnectionState.Closed Then
                    m_NSPortal.Connection.Open()
                End If
                m_NSPortal.Version = GetDatabaseVersion(m_NSPortal.Connection)
                Return m_NSPortal
            Catch ex As Exception
                Throw ex
            End Try
        End Get
    End Property

    Private Shared Function GetDatabaseVersion(ByVal Connection As SqlConnection) As Double
        Dim ActiveVersion As Double = 0.0
        Dim dt As New DataTable
        ' An aggregate without GROUP BY returns exactly one row, and isnull turns an empty
        ' tblVersion into 0.
        Dim commv As New SqlClient.SqlCommand("select isnull(max(version),0) from tblVersion", Connection)
        Dim adapterv As New SqlClient.SqlDataAdapter(commv)
        adapterv.Fill(dt)
        adapterv = Nothing
        commv = Nothing

        If dt.Rows.Count > 0 Then
            ' Converts the value in the first column to Double; a stored 1.1 becomes 1.1.
            ActiveVersion = CType(dt.Rows(0).Item(0), Double)
        Else
            ActiveVersion = 0.0
        End If

        dt = Nothing

        Return ActiveVersion
    End Function


    ''' <summary>
    ''' Pairs an open connection with the version last read through it; as a value type, each
    ''' thread-static field holds its own independent copy.
    ''' </summary>
    Public Structure ApplicationDatabase
        Public Version As Double
        Public Connection As SqlConnection
    End Structure


    ''' <summary>
    ''' Reading each property opens its connection and runs the version query; any exception becomes
    ''' a list item with its message. Returns "" when both succeed, otherwise a complete HTML error
    ''' page.
    ''' </summary>
    Public Shared Function ValidateDatabasePermissions() As String
        Dim Msg As String = ""
        Dim sError As String = ""
        Try
            Dim Con As SqlConnection = CyvoFenDatabase.Connection
        Catch ex As Exception
            sError += "<li>CyvoFen Database<br /><i>" + ex.Message.ToString + "</i></li>"
        End Try
        Try
            Dim Con As SqlConnection = NSPortalDatabase.Connection
        Catch ex As Exception
            sError += "<li>NSPortal Database<br /><i>" + ex.Message.ToString + "</i></li>"
        End Try

        If sError.Length > 0 Then
            Msg = GetErrorTemplate("Invalid Database Permissions", "<p>You can generally resolve this issue by giving the <b>NETWORK SERVICE</b> Windows user account db_owner permissions to the following SQL Connections</p><ul>" + sError + "</ul>")
        Else : Msg = ""
        End If
        Return msg
    End Function
    ''' <summary>
    ''' Opening a path in Append mode needs write access and creates the file if it is missing;
    ''' directory entries end in "0.dir", so the probe file tests the directory itself.
    ''' </summary>
    Public Shared Function ValidateFilePermissions() As String
        Dim Msg As String = ""
        Dim sError As String = ""
        Dim fs As FileStream
        Dim FileID As String, ex As Exception
        ' SortedList orders by key, so failures are listed as Hot List, Portal Config, Portal
        ' Images, Uploads, User Settings, Web Config.
        For Each FileID In GetFileList.Values
            Try
                fs = New FileStream(FileID, FileMode.Append)
                fs.Close()
            Catch ex
                sError += "<li>" + FileID.Replace("0.dir", "") + "<br /><i>" + ex.Message.ToString.Replace("0.dir", "") + "</i></li>"
            End Try
        Next
        If sError.Length > 0 Then
            Msg = GetErrorTemplate("Invalid File Permissions", "<p>You can generally resolve this issue by giving the <b>NETWORK SERVICE</b> Windows user account read/write access to the following file and/or directories</p><ul>" + sError + "</ul>")
        Else : Msg = ""
        End If
        fs = Nothing
        Return msg
    End Function
    Private Shared Function GetFileList() As SortedList

        Dim fl As New SortedList
        ' The Page object is created only to reach Server.MapPath; "./" paths resolve against the
        ' directory of the current request.
        Dim tempPage As Page = New Page
        fl.Add("Web Config", tempPage.Server.MapPath("./web.config"))
        fl.Add("Portal Config", tempPage.Server.MapPath("./portalcfg.xml"))
        fl.Add("Hot List Directory", tempPage.Server.MapPath("./config/hotlists/0.dir"))
        fl.Add("User Settings Directory", tempPage.Server.MapPath("./config/usersettings/0.dir"))
        ' The image directory comes from the TempImageDir setting, with the probe file name
        ' appended.
        fl.Add("Portal Images Directory", tempPage.Server.MapPath(modUtil.NetSetting("TempImageDir") + "/0.dir"))
        fl.Add("Uploads Directory", tempPage.Server.MapPath("./uploads/0.dir"))
        tempPage = Nothing
        Return fl
    End Function

    Public Shared Function GetErrorTemplate(ByVal Text As String, Optional ByVal Details As String = "") As String
        ' Inserts Text and Details verbatim, so callers can pass markup; leaving out Details
        ' removes that placeholder.
        Return ErrorString.Replace("{#ERRORTEXT#}", Text).Replace("{#ERRORDETAILS#}", Details)
    End Function

    Public Shared Function ErrorString() As String
        Dim StrEr As New StringBuilder
        StrEr.AppendLine("<html>")
        StrEr.AppendLine("<head>")
        StrEr.AppendLine("<title>CyvoFen Portal Configuration Error</title>")
        StrEr.AppendLine("<style type='text/css'>")
        StrEr.AppendLine("	.CommonMessageError table {")
        StrEr.AppendLine("		margin-top: 8px;")
        StrEr.AppendLine("		margin-bottom: 8px;")
        StrEr.AppendLine("		padding: 4px;")
        StrEr.AppendLine("		font-family: Tahoma, Arial, Helvetica;")
        StrEr.AppendLine("		font-size: 100%;")
        StrEr.AppendLine("		font-weight: bold;")
        StrEr.AppendLine("		color: #910709;")
        StrEr.AppendLine("		border: solid;")
        StrEr.AppendLine("		border-width: 1px;")
        StrEr.AppendLine("		border-color: #910709;")
        StrEr.AppendLine("		background-color: #EBD9D9;")
        ' When SuppressDatabaseAndPermissionErrors is on, both blocks receive display:none, so the
        ' page is still returned but shows nothing.
        If modUtil.NetBoolSetting("SuppressDatabaseAndPermissionErrors") Then
            StrEr.AppendLine("		display: none;")
        End If
        StrEr.AppendLine("	}")
        StrEr.AppendLine("   .Common {")
        StrEr.AppendLine("		margin-top:8px;")
        StrEr.AppendLine("		margin-bottom:8px;")
        StrEr.AppendLine("		padding:4px;")
        StrEr.AppendLine("		font-family: Tahoma, Arial, Helvetica;")
        StrEr.AppendLine("		font-size:10px;")
        StrEr.AppendLine("		font-weight:normal;")
        StrEr.AppendLine("		color:#000000;")
        StrEr.AppendLine("		border:solid;")
        StrEr.AppendLine("		border-width:0px;")
        StrEr.AppendLine("		border-color:#910709;")
        StrEr.AppendLine("		background-color:#FFFFFF;")
        If modUtil.NetBoolSetting("SuppressDatabaseAndPermissionErrors") Then
            StrEr.AppendLine("		display: none;")
        End If
        StrEr.AppendLine("	}")
        StrEr.AppendLine("</style>")
        StrEr.AppendLine("</head>")
        StrEr.AppendLine("<body>")
        StrEr.AppendLine("<div class='CommonMessageError'>")
        StrEr.AppendLine("	<table width='100%' cellspacing='0' cellpadding='0' border='0'>")
        StrEr.AppendLine("		<tr>")
        StrEr.AppendLine("			<td style='padding-right:8px;'>")
        ' Relative to the page serving the response.
        StrEr.AppendLine("				<img src='./images/error.gif' align='absmiddle' />")
        StrEr.AppendLine("			</td>")
        StrEr.AppendLine("			<td width='100%'>")
        StrEr.AppendLine("				{#ERRORTEXT#}")
        StrEr.AppendLine("			</td>")
        StrEr.AppendLine("		</tr>")
        StrEr.AppendLine("	</table>")
        StrEr.AppendLine("</div>")
        StrEr.AppendLine("<div class='Common'>")
        StrEr.AppendLine("{#ERRORDETAILS#}")
        StrEr.AppendLine("</div>")
        StrEr.AppendLine("</body>")
        StrEr.AppendLine("</html>")

        Return StrEr.ToString
    End Function

End Class
End Namespace
