Namespace ASPNET.StarterKit.Portal

    ''' <summary>
    ''' Admin page for editing one portal user: the Page_Load guard admits only members of the
    ''' Admins role. The page edits the user's email, name and password, adds and removes role
    ''' memberships, and keeps per-category alternate user names and passwords. Every request
    ''' re-reads the user id, user name, tab id and tab index from the query string. Each save
    ''' redirects back here with those values so the page reloads fresh data.
    ''' </summary>
    Public Class ManageUsers
        Inherits PortalPage

        ' implement an Email control
        Protected WithEvents Email As System.Web.UI.WebControls.TextBox
        ' implement a FullName control
        Protected WithEvents FullName As System.Web.UI.WebControls.TextBox
        ' implement a Password control
        Protected WithEvents Password As System.Web.UI.WebControls.TextBox

        ' Our New User roles
        Protected WithEvents allRoles As System.Web.UI.WebControls.DropDownList
        Protected WithEvents addExisting As System.Web.UI.WebControls.LinkButton
        Protected WithEvents userRoles As System.Web.UI.WebControls.DataList

        Protected WithEvents saveBtn As System.Web.UI.WebControls.LinkButton

        ' Our page title
        Protected WithEvents lblTitle As System.Web.UI.HtmlControls.HtmlGenericControl

        Protected WithEvents UpdateUserBtn As System.Web.UI.WebControls.LinkButton

        ' keep track of the userid - this is the key
        Dim userId As Integer = -1
        ''' <summary>
        ''' Stays empty when the query string has no username, which makes Page_Load create a
        ''' placeholder user. Otherwise BindData uses it as the key for the user lookup and the role
        ''' list.
        ''' </summary>
        Dim userName As String = ""
        ''' <summary>
        ''' The tab index and tabId are only carried along in every redirect so the admin returns to
        ''' the same portal tab.
        ''' </summary>
        Dim tabIndex As Integer = 0

        ' implement a RequiredFieldValidator control
        Protected WithEvents RequiredFieldValidator1 As System.Web.UI.WebControls.RequiredFieldValidator
        ' implement a ConfirmPassword control
        Protected WithEvents ConfirmPassword As System.Web.UI.WebControls.TextBox
        ' implement a RequiredFieldValidator control
        Protected WithEvents RequiredFieldValidator2 As System.Web.UI.WebControls.RequiredFieldValidator
        ' implement a CompareValidator control
        Protected WithEvents CompareValidator1 As System.Web.UI.WebControls.CompareValidator

        ' implement a password category control
        Protected WithEvents cmbPasswordCats As System.Web.UI.WebControls.DropDownList
        Protected WithEvents txtAltUserName As System.Web.UI.WebControls.TextBox
        Protected WithEvents txtAltPassword As System.Web.UI.WebControls.TextBox

        Protected WithEvents addAltUserPassword As System.Web.UI.WebControls.LinkButton

        Protected WithEvents btAddPasswordCat As System.Web.UI.WebControls.LinkButton
        Protected WithEvents txtNewPasswordCat As System.Web.UI.WebControls.TextBox
        Protected WithEvents btUpdatePasswordCat As System.Web.UI.WebControls.LinkButton
        Protected WithEvents btCancelPasswordCat As System.Web.UI.WebControls.LinkButton
        Protected WithEvents btEditPasswordCat As System.Web.UI.WebControls.ImageButton
        Protected WithEvents btDeletePasswordCat As System.Web.UI.WebControls.ImageButton

        Protected WithEvents btBackButton As System.Web.UI.WebControls.HyperLink

        ''' <summary>
        ''' Defaults to 0 when the query string has no tabid.
        ''' </summary>
        Dim tabId As Integer = 0


        <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

        End Sub

        Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
            'CODEGEN: This method call is required by the Web Form Designer
            'Do not modify it using the code editor.
            InitializeComponent()
        End Sub

        ''' <summary>
        ''' The fields are reset on each request because a new page instance is built every time.
        ''' This parsing therefore runs on postbacks too, and every handler depends on it.
        ''' Int32.Parse throws on a non-numeric userid, tabid or tabindex.
        ''' </summary>
        Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
            ' Verify that current user has access to access this page
            If PortalSecurity.IsInRoles("Admins") = False Then
                ' The one-argument Response.Redirect ends the request, so nothing below runs for a
                ' user outside Admins.
                Response.Redirect("~/Admin/EditAccessDenied.aspx")
            End If

            ' Obtain userid
            If Not Request.Params("userid") Is Nothing Then
                userId = Int32.Parse(Request.Params("userid"))
            End If
            If Not Request.Params("username") Is Nothing Then
                userName = DirectCast(Request.Params("username"), String)
            End If
            ' Obtain tabid
            If Not Request.Params("tabid") Is Nothing Then
                tabId = Int32.Parse(Request.Params("tabid"))
            End If

            ' Obtain tabindex
            If Not Request.Params("tabindex") Is Nothing Then
                tabIndex = Int32.Parse(Request.Params("tabindex"))
            End If

            If Not Page.IsPostBack Then
                ' The back link takes the referrer only when its host matches this request's host,
                ' compared ordinally and ignoring case. Otherwise the link keeps whatever target
                ' the markup gave it.
                If Not Request.UrlReferrer Is Nothing AndAlso String.Equals(Request.UrlReferrer.Host, Request.Url.Host, StringComparison.OrdinalIgnoreCase) Then
                    btBackButton.NavigateUrl = Request.UrlReferrer.ToString
                End If
                ' With no username, a placeholder user is created first and the page reloads
                ' itself for it, so BindData always has a user row to read.
                If userName = "" Then
                    Dim myUser As New UsersDB
                    Dim newUserId As Integer = -1
                    Dim userIndex As Integer = 0
                    ' AddUser is retried with a rising suffix until it returns something other
                    ' than -1. For example, if "New User 0" and "New User 1" both return -1, the
                    ' third attempt uses "New User 2" and that id goes into the redirect.
                    While newUserId = -1
                        userName = "New User " & userIndex
                        Dim strFullName As String = userName
                        newUserId = myUser.AddUser(strFullName, userName, "")
                        userIndex += 1
                    End While
                    Response.Redirect("~/Admin/ManageUsers.aspx?userId=" & newUserId & "&username=" & userName & "&tabindex=" & tabIndex & "&tabid=" & tabId)
                End If
                ' Binding happens only on the first GET. Postbacks keep control contents from view
                ' state, and each handler rebinds or redirects after it changes data.
                BindData()
            End If
        End Sub

        Private Sub Save_Click(ByVal Sender As Object, ByVal e As EventArgs) Handles saveBtn.Click
            ' redirect back to the portal home page
            Response.Redirect("~/DesktopDefault.aspx?tabindex=" & tabIndex & "&tabid=" & tabId)
        End Sub

        ''' <summary>
        ''' Adds the role picked in the full portal role list to the user whose id came from the
        ''' query string, then rebinds so the user's role list shows it.
        ''' </summary>
        Private Sub AddRole_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles addExisting.Click
            ' Add selected role to user
            Dim roleID As Integer
            roleID = Integer.Parse(allRoles.SelectedItem.Value)

            Dim rolesDB As New RolesDB()
            rolesDB.AddUserRole(roleID, userId)

            ' Rebind data to the page
            BindData()
        End Sub

        Private Sub UpdateUser_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles UpdateUserBtn.Click
            ' An empty or whitespace-only full name falls back to the email text, so a name is
            ' always stored.
            If Trim(FullName.Text) = "" Then
                FullName.Text = Email.Text
            End If

            ' Update user data
            Dim myUser As New UsersDB
            ' The password passes through PortalSecurity.Encrypt before UpdateUser, so the stored
            ' value is the encrypted form. The name is stored trimmed.
            Call myUser.UpdateUser(userId, Email.Text, PortalSecurity.Encrypt(Password.Text), Trim(FullName.Text))
            ' The reload uses the new email as the username. BindData then looks the user up by
            ' that email, so a changed email still finds the record just saved.
            Response.Redirect("~/Admin/ManageUsers.aspx?userId=" & userId & "&username=" & Server.UrlEncode(Email.Text) & "&tabindex=" & tabIndex & "&tabid=" & tabId)
        End Sub

        Private Sub UserRoles_ItemCommand(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataListCommandEventArgs) Handles userRoles.ItemCommand
            ' Because we are going to be using the DataKeys collection,
            ' make sure that your associated dataadapter populates the 
            ' primary key information with its fill command, otherwise
            ' the item.itemindex will be incorrect after sort operations
            ' if users are paging or using a combination of sort/filters
            ' against the datalist.

            ' identify the role
            Dim roleId As Integer
            Dim rolesDB As New RolesDB
            ' The removed role's id comes from DataKeys at the clicked row's index, not from the
            ' row's text.
            roleId = CType(userRoles.DataKeys(CType(e.Item.ItemIndex, Integer)), Integer)

            ' Remove User from Role
            rolesDB.DeleteUserRole(roleId, userId)

            ' Rebind
            userRoles.EditItemIndex = -1
            BindData()
        End Sub

        ''' <summary>
        ''' Rebinds the whole page from the database in a fixed order. First the password
        ''' categories, then the alternate credentials for the selected category, then the user's
        ''' email and name, then the user's roles, and last the full portal role list.
        ''' </summary>
        Sub BindData()

            'get password cats
            Dim myTaskInfo As New TaskListDB
            ' The old items are cleared before rebinding so a category that was added, renamed or
            ' deleted shows its current state.
            cmbPasswordCats.Items.Clear()
            cmbPasswordCats.DataSource = myTaskInfo.GetUserPasswordCats()
            cmbPasswordCats.DataTextField = "PasswordCatTitle"
            cmbPasswordCats.DataValueField = "PasswordCatID"
            cmbPasswordCats.DataBind()

            ' The credential lookup is skipped when no categories exist, since SelectedValue would
            ' then be empty and the Integer cast would throw.
            If cmbPasswordCats.Items.Count > 0 Then
                Dim passwdDs As New DataSet
                ' Right after a fresh bind the selection is the first category, so after any
                ' rebind the credential boxes show the first category's values.
                passwdDs = myTaskInfo.GetUserPasswordDataByUserID(userId, CType(cmbPasswordCats.SelectedValue, Integer))
                ' No saved row means blank boxes. A DBNull column also gives a blank box instead
                ' of an assignment error.
                If passwdDs.Tables(0).Rows.Count > 0 Then
                    If Not IsDBNull(passwdDs.Tables(0).Rows(0).Item("UserName")) Then
                        txtAltUserName.Text = passwdDs.Tables(0).Rows(0).Item("UserName")
                    Else
                        txtAltUserName.Text = ""
                    End If
                    If Not IsDBNull(passwdDs.Tables(0).Rows(0).Item("Password")) Then
                        txtAltPassword.Text = passwdDs.Tables(0).Rows(0).Item("Password")
                    Else
                        txtAltPassword.Text = ""
                    End If
                Else
                    txtAltPassword.Text = ""
                    txtAltUserName.Text = ""
                End If
            End If

            ' find user
            Dim myUser As New UsersDB
            ' The lookup is by user name. Rows(0) expects at least one match and throws if there
            ' is none.
            Dim users As DataTable = myUser.GetSingleUser(userName)

            ' assign properties to controls
            Email.Text = users.Rows(0).Item("Email")
            FullName.Text = users.Rows(0).Item("Name")

            ' Set the page title
            If Not userName = "" Then
                ' The title keeps its markup default when the user name is empty.
                lblTitle.InnerText = "Manage User: " & userName
            End If

            ' assign user roles
            userRoles.DataSource = myUser.GetRolesByUser(userName)
            userRoles.DataBind()

            ' Obtain PortalSettings
            Dim _portalSettings As PortalSettings = CType(Context.Items("PortalSettings"), PortalSettings)

            ' Populate role drop down lists
            Dim portalId As Integer = _portalSettings.PortalId
            ' The role list covers only the current portal, taken from the PortalSettings stored
            ' in Context.Items.
            Dim myRole As New RolesDB
            allRoles.DataSource = myRole.GetPortalRoles(portalId)
            allRoles.DataBind()
        End Sub

        ''' <summary>
        ''' Repeats the credential lookup from BindData for the newly chosen category, so switching
        ''' categories refreshes only the two credential boxes.
        ''' </summary>
        Private Sub cmbPasswordCats_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmbPasswordCats.SelectedIndexChanged
            Dim myTaskInfo As New TaskListDB
            Dim passwdDs As New DataSet
            passwdDs = myTaskInfo.GetUserPasswordDataByUserID(userId, CType(cmbPasswordCats.SelectedValue, Integer))
            If passwdDs.Tables(0).Rows.Count > 0 Then
                If Not IsDBNull(passwdDs.Tables(0).Rows(0).Item("UserName")) Then
                    txtAltUserName.Text = passwdDs.Tables(0).Rows(0).Item("UserName")
                Else
                    txtAltUserName.Text = ""
                End If
                If Not IsDBNull(passwdDs.Tables(0).Rows(0).Item("Password")) Then
                    txtAltPassword.Text = passwdDs.Tables(0).Rows(0).Item("Password")
                Else
                    txtAltPassword.Text = ""
                End If
            Else
                txtAltPassword.Text = ""
                txtAltUserName.Text = ""
            End If
        End Sub
        ''' <summary>
        ''' Saves the alternate credentials for the selected category. An existing row is updated,
        ''' otherwise a new one is added.
        ''' </summary>
        Private Sub addAltUserPassword_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles addAltUserPassword.Click
            'first try to update any existing password record
            Dim myTaskInfo As New TaskListDB
            Dim passwdDs As New DataSet
            passwdDs = myTaskInfo.GetUserPasswordDataByUserID(userId, CType(cmbPasswordCats.SelectedValue, Integer))
            If passwdDs.Tables(0).Rows.Count > 0 Then
                ' Both boxes must be non-empty, or nothing is saved in either branch. The redirect
                ' below still reloads the page either way.
                If txtAltUserName.Text <> "" Then
                    If txtAltPassword.Text <> "" Then
                        Call myTaskInfo.UpdateUserPasswordData(userId, CType(cmbPasswordCats.SelectedValue, Integer), txtAltUserName.Text, txtAltPassword.Text)
                    End If
                End If
            Else
                If txtAltUserName.Text <> "" Then
                    If txtAltPassword.Text <> "" Then
                        Call myTaskInfo.AddUserPasswordData(userId, CType(cmbPasswordCats.SelectedValue, Integer), txtAltUserName.Text, txtAltPassword.Text)
                    End If
                End If
            End If
            ' The reload uses Email.Text as the username, matching the key UpdateUser_Click sets.
            Response.Redirect("~/Admin/ManageUsers.aspx?userId=" & userId & "&username=" & Server.UrlEncode(Email.Text) & "&tabindex=" & tabIndex & "&tabid=" & tabId)
        End Sub

        ''' <summary>
        ''' Switches the category area into text-entry mode by hiding the list and its buttons and
        ''' showing the text box with Update and Cancel.
        ''' </summary>
        Private Sub btAddPasswordCat_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btAddPasswordCat.Click
            btAddPasswordCat.Visible = False
            btEditPasswordCat.Visible = False
            btDeletePasswordCat.Visible = False
            cmbPasswordCats.Visible = False
            btUpdatePasswordCat.Visible = True
            btCancelPasswordCat.Visible = True
            txtNewPasswordCat.Visible = True
            ' CommandName holds the mode for btUpdatePasswordCat_Click. It is "add" here and
            ' "update" from the edit button, and it lives in the button's view state across the
            ' postback.
            btUpdatePasswordCat.CommandName = "add"
        End Sub
        ''' <summary>
        ''' Restores the normal category view. It is also called directly after a successful add or
        ''' rename, which is why it ignores its arguments.
        ''' </summary>
        Private Sub btCancelPasswordCat_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btCancelPasswordCat.Click
            btAddPasswordCat.Visible = True
            btEditPasswordCat.Visible = True
            btDeletePasswordCat.Visible = True
            cmbPasswordCats.Visible = True
            btUpdatePasswordCat.Visible = False
            btCancelPasswordCat.Visible = False
            txtNewPasswordCat.Visible = False
        End Sub
        Private Sub btUpdatePasswordCat_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btUpdatePasswordCat.Click
            ' Empty text does nothing and the page stays in entry mode.
            If txtNewPasswordCat.Text <> "" Then
                Dim myTaskObj As New TaskListDB
                If btUpdatePasswordCat.CommandName = "add" Then
                    ' Only a True return rebinds and leaves entry mode. On False the entry
                    ' controls stay visible with the typed text.
                    If myTaskObj.AddPortalUserPasswordCat(txtNewPasswordCat.Text) Then
                        BindData()
                        btCancelPasswordCat_Click(Nothing, Nothing)
                        txtNewPasswordCat.Text = ""
                    End If
                ElseIf btUpdatePasswordCat.CommandName = "update" Then
                    Dim retval As Boolean
                    ' The rename targets the currently selected category. Visibility changes don't
                    ' alter the selection, so it is still the one selected when Edit was clicked.
                    retval = myTaskObj.EditPortalUserPasswordCat(CType(cmbPasswordCats.SelectedValue, Integer), txtNewPasswordCat.Text)
                    If retval = True Then
                        BindData()
                        btCancelPasswordCat_Click(Nothing, Nothing)
                        txtNewPasswordCat.Text = ""
                    End If
                End If
            End If
        End Sub
        Private Sub btDeletePasswordCat_Click(ByVal sender As System.Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles btDeletePasswordCat.Click
            ' Deletes the selected category only when one is selected. The rebind runs only on a
            ' True return.
            If cmbPasswordCats.SelectedIndex <> -1 Then
                Dim myTaskObj As New TaskListDB
                If myTaskObj.DeletePortalUserPasswordCat(CType(cmbPasswordCats.SelectedValue, Integer)) = True Then
                    BindData()
                End If
            End If
        End Sub
        Private Sub btEditPasswordCat_Click(ByVal sender As System.Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles btEditPasswordCat.Click
            ' Editing needs a selected category, since its title fills the text box.
            If cmbPasswordCats.SelectedItem Is Nothing Then Exit Sub
            btAddPasswordCat.Visible = False
            btEditPasswordCat.Visible = False
            btDeletePasswordCat.Visible = False
            cmbPasswordCats.Visible = False
            btUpdatePasswordCat.Visible = True
            btCancelPasswordCat.Visible = True
            txtNewPasswordCat.Visible = True
            ' The text box is pre-filled with the current title, so the admin changes it instead
            ' of typing it again.
            txtNewPasswordCat.Text = cmbPasswordCats.SelectedItem.Text
            btUpdatePasswordCat.CommandName = "update"
        End Sub
    End Class

End Namespace
