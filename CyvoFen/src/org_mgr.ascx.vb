' Runs a user control for managing organization types, their roles and rights, the organizations
' of each type, and which users hold a role in an organization. The lists are chained: picking a
' type fills the organization and role lists, and picking an organization or role fills the member
' list. Reads come from the data set returned by PortalGlobals.RolesAndRights, and writes go
' through stored procedures. After each write the lists are rebuilt with the refresh flag set,
' putting the previous selections back by ID. The tab strip's selected tab is kept in view state
' and restored before each render.
Imports System.Web.UI.WebControls
Imports System.Web.UI
Imports System
Imports System.Configuration
Imports System.Data
Imports System.Data.SqlClient
Imports System.Diagnostics

Public Class org_mgr
    Inherits System.Web.UI.UserControl
    ''' <summary>
    ''' Tab strip positions; index 0 is the organization type tab, where every edit and error
    ''' handler below returns the user.
    ''' </summary>
    Const TAB_ORGTYPE As Integer = 0
    Const TAB_RIGHTS As Integer = 1
    Const TAB_ROLE As Integer = 2
    Const TAB_ORG As Integer = 3

    Const ORG_DETAIL_TAB As String = "Organization Details"
    Const ROLE_DETAIL_TAB As String = "Role Details"
    Const RIGHTS_TAB As String = "Rights"
    Const MEMBER_DETAIL_TAB As String = "Member Details"

    Protected WithEvents RightsEdit As Rights_Edit
    Protected WithEvents OrgUnitMgr1 As OrgUnit_Mgr
    Protected WithEvents MemberEdit As Member_Edit
    Protected WithEvents OrgRoleEdit As OrgRole_Edit
    Protected WithEvents OrgTypeEdit As OrgType_Edit
    Protected WithEvents AddOrgTypePanel As System.Web.UI.WebControls.Panel
    Protected WithEvents btnAddOrgType As System.Web.UI.WebControls.LinkButton
    Protected WithEvents btnNewOrgType As System.Web.UI.WebControls.LinkButton
    Protected WithEvents btnCancelOrgType As System.Web.UI.WebControls.LinkButton
    Protected WithEvents NewOrgType As System.Web.UI.WebControls.TextBox
    Protected WithEvents NewOrgTypeCode As System.Web.UI.WebControls.TextBox
    Protected WithEvents AddRolePanel As System.Web.UI.WebControls.Panel
    Protected WithEvents btnAddRole As System.Web.UI.WebControls.LinkButton
    Protected WithEvents btnNewRole As System.Web.UI.WebControls.LinkButton
    Protected WithEvents btnCancelRole As System.Web.UI.WebControls.LinkButton
    Protected WithEvents NewRole As System.Web.UI.WebControls.TextBox
    Protected WithEvents AddOrgPanel As System.Web.UI.WebControls.Panel
    Protected WithEvents btnAddOrg As System.Web.UI.WebControls.LinkButton
    Protected WithEvents btnNewOrg As System.Web.UI.WebControls.LinkButton
    Protected WithEvents btnCancelOrg As System.Web.UI.WebControls.LinkButton
    Protected WithEvents NewOrg As System.Web.UI.WebControls.TextBox
    Protected WithEvents NewOrgCode As System.Web.UI.WebControls.TextBox
    Protected WithEvents AddMemberPanel As System.Web.UI.WebControls.Panel
    Protected WithEvents btnAddMember As System.Web.UI.WebControls.LinkButton
    Protected WithEvents btnRemoveMember As System.Web.UI.WebControls.LinkButton
    Protected WithEvents btnNewMember As System.Web.UI.WebControls.LinkButton
    Protected WithEvents btnCancelMember As System.Web.UI.WebControls.LinkButton
    Protected WithEvents NewMemberList As System.Web.UI.WebControls.DropDownList
    Protected WithEvents Literal1 As System.Web.UI.WebControls.Literal
    Protected WithEvents Literal2 As System.Web.UI.WebControls.Literal

    Protected WithEvents RoleRights As System.Web.UI.WebControls.ListBox
    Protected WithEvents Linkbutton5 As System.Web.UI.WebControls.LinkButton
    Protected WithEvents RoleRightsPanel As System.Web.UI.WebControls.Panel

    Protected WithEvents RoleInferredRights As System.Web.UI.WebControls.ListBox
    Protected WithEvents Linkbutton7 As System.Web.UI.WebControls.LinkButton
    Protected WithEvents RoleInferredRightsPanel As System.Web.UI.WebControls.Panel
    Protected WithEvents tabOrg As Telerik.WebControls.RadTabStrip
    Protected SubOrgType As System.Web.UI.WebControls.DropDownList
    Protected WithEvents LinkButton3 As System.Web.UI.WebControls.LinkButton
    Protected WithEvents LinkButton1 As System.Web.UI.WebControls.LinkButton
    Protected WithEvents LinkButton2 As System.Web.UI.WebControls.LinkButton
    Protected WithEvents OrgTypes As System.Web.UI.WebControls.ListBox
    Protected WithEvents Roles As System.Web.UI.WebControls.ListBox
    Protected WithEvents Rights As System.Web.UI.WebControls.ListBox
    Protected WithEvents Orgs As System.Web.UI.WebControls.ListBox
    Protected WithEvents Members As System.Web.UI.WebControls.ListBox
    Protected WithEvents RolesPanel As System.Web.UI.WebControls.Panel
    Protected WithEvents OrganizationsPanel As System.Web.UI.WebControls.Panel
    Protected WithEvents MembersPanel As System.Web.UI.WebControls.Panel

    Private designerPlaceholderDeclaration As System.Object

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    ''' <summary>
    ''' The child controls live inside the tab strip, so each field is looked up through
    ''' tabOrg.FindControl. A name that isn't found leaves its field Nothing.
    ''' </summary>
    Private Sub Page_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
        Literal1 = Me.tabOrg.FindControl("Literal1")
        OrgTypes = Me.tabOrg.FindControl("OrgTypes")
        btnNewOrgType = Me.tabOrg.FindControl("btnNewOrgType")
        AddOrgTypePanel = Me.tabOrg.FindControl("AddOrgTypePanel")
        Literal2 = Me.tabOrg.FindControl("Literal2")
        NewOrgType = Me.tabOrg.FindControl("NewOrgType")
        NewOrgTypeCode = Me.tabOrg.FindControl("NewOrgTypeCode")
        SubOrgType = Me.tabOrg.FindControl("SubOrgType")

        btnAddOrgType = Me.tabOrg.FindControl("btnAddOrgType")

        btnCancelOrgType = Me.tabOrg.FindControl("btnCancelOrgType")
        RolesPanel = Me.tabOrg.FindControl("RolesPanel")
        Roles = Me.tabOrg.FindControl("Roles")
        btnNewRole = Me.tabOrg.FindControl("btnNewRole")
        AddRolePanel = Me.tabOrg.FindControl("AddRolePanel")
        NewRole = Me.tabOrg.FindControl("NewRole")
        btnAddRole = Me.tabOrg.FindControl("btnAddRole")
        btnCancelRole = Me.tabOrg.FindControl("btnCancelRole")
        OrganizationsPanel = Me.tabOrg.FindControl("OrganizationsPanel")
        Orgs = Me.tabOrg.FindControl("Orgs")
        btnNewOrg = Me.tabOrg.FindControl("btnNewOrg")
        AddOrgPanel = Me.tabOrg.FindControl("AddOrgPanel")
        NewOrg = Me.tabOrg.FindControl("NewOrg")
        NewOrgCode = Me.tabOrg.FindControl("NewOrgCode")
        btnAddOrg = Me.tabOrg.FindControl("btnAddOrg")
        btnCancelOrg = Me.tabOrg.FindControl("btnCancelOrg")
        MembersPanel = Me.tabOrg.FindControl("MembersPanel")
        Members = Me.tabOrg.FindControl("Members")
        btnNewMember = Me.tabOrg.FindControl("btnNewMember")
        btnRemoveMember = Me.tabOrg.FindControl("btnRemoveMember")
        AddMemberPanel = Me.tabOrg.FindControl("AddMemberPanel")
        NewMemberList = Me.tabOrg.FindControl("NewMemberList")
        btnAddMember = Me.tabOrg.FindControl("btnAddMember")
        btnCancelMember = Me.tabOrg.FindControl("btnCancelMember")
        RoleRightsPanel = Me.tabOrg.FindControl("RoleRightsPanel")
        RoleRights = Me.tabOrg.FindControl("RoleRights")
        Linkbutton5 = Me.tabOrg.FindControl("Linkbutton5")
        RoleInferredRightsPanel = Me.tabOrg.FindControl("RoleInferredRightsPanel")
        RoleInferredRights = Me.tabOrg.FindControl("RoleInferredRights")
        Linkbutton7 = Me.tabOrg.FindControl("Linkbutton7")

        ''::: Setting the controls for Rights Edit User Control
        OrgTypeEdit = Me.tabOrg.FindControl("OrgTypeEdit")
        RightsEdit = Me.tabOrg.FindControl("RightsEdit")

        ''::: Setting the controls for Role Edit User Control
        OrgRoleEdit = Me.tabOrg.FindControl("OrgRoleEdit")

        ''::: Setting the controls for Org Edit User Control
        OrgUnitMgr1 = Me.tabOrg.FindControl("OrgUnitMgr1")

        ''::: Setting the controls for Member Edit User Control
        MemberEdit = Me.tabOrg.FindControl("MemberEdit")

    End Sub

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' The lists are filled only on the first request, so postbacks depend on view state to
        ' restore their items and selections.
        EnableViewState = True

        If Not IsPostBack Then
            BindData()
        End If
    End Sub

    ''' <summary>
    ''' SelectedOrgType is 0, so only the type list is filled and nothing is selected; the -1 role
    ''' is never used on this path.
    ''' </summary>
    Private Sub BindData()
        BindOrganizationTypes(False, 0, -1)
    End Sub

    ''' <summary>
    ''' Fills the organization type list. When SelectedOrgType is not zero, that type is selected
    ''' again and the dependent lists are rebuilt with the given role and organization selected. The
    ''' data set is asked to refresh on the first request or when ForceRefresh is set.
    ''' </summary>
    Private Sub BindOrganizationTypes(Optional ByVal ForceRefresh As Boolean = False, Optional ByVal SelectedOrgType As Integer = 0, Optional ByVal SelectedRole As Integer = 0, Optional ByVal SelectedOrg As Integer = 0)
        Dim bRefresh As Boolean = Not IsPostBack Or ForceRefresh
        Dim d As DataSet = PortalGlobals.RolesAndRights(bRefresh)
        Dim t As DataTable = d.Tables("OrgTypesView")

        Dim view As DataView = New DataView(t)

        view.RowFilter = "Deleted=0"
        ' Highest IDs come first, so a newly created type appears at the top of the list.
        view.Sort = "OrgTypeId DESC"

        OrgTypes.Items.Clear()

        Dim row As DataRowView
        For Each row In view
            OrgTypes.Items.Add(New ListItem(DataUtil.DBStr(row.Item("Name")), row.Item("OrgTypeID")))
        Next

        If SelectedOrgType <> 0 Then
            ' An ID that isn't in the list makes FindByValue return Nothing and IndexOf return -1,
            ' so no type is selected.
            OrgTypes.SelectedIndex = OrgTypes.Items.IndexOf(OrgTypes.Items.FindByValue(SelectedOrgType))
            ' The refresh flag is passed as True here, so the dependent lists are also built from
            ' a refreshed data set.
            BindOrganizationType(SelectedRole, SelectedOrg, True)
        End If

    End Sub


    ''' <summary>
    ''' Rebuilds everything that depends on the selected type: the organization and role lists, then
    ''' the edit controls and the member list. The lists must be filled before BindRole, BindRights,
    ''' BindMembers and BindOrganization run, because those methods read the lists' current
    ''' selections.
    ''' </summary>
    Private Sub BindOrganizationType(Optional ByVal SelectedRole As Integer = 0, Optional ByVal SelectedOrg As Integer = 0, Optional ByVal bRefresh As Boolean = False)
        Dim OrgTypeID As Integer = 0
        If OrgTypes.SelectedIndex <> -1 Then
            OrgTypeID = CInt(OrgTypes.SelectedItem.Value)
        End If

        ' With no type selected, the role and organization panels are hidden and nothing below is
        ' bound.
        If OrgTypeID = 0 Then
            RolesPanel.Visible = False
            OrganizationsPanel.Visible = False
            Exit Sub
        End If
        Dim d As DataSet = PortalGlobals.RolesAndRights(bRefresh)
        Dim t As DataTable = d.Tables("OrgsView")

        Dim view As DataView = New DataView(t)

        view.RowFilter = "Deleted=0 and OrgTypeID=" & CStr(OrgTypeID)
        view.Sort = "Name"

        ' Clearing the items also clears the old selection. An organization is selected again only
        ' when SelectedOrg names one that is still listed.
        Orgs.Items.Clear()

        Dim row As DataRowView
        For Each row In view
            Orgs.Items.Add(New ListItem(DataUtil.DBStr(row.Item("Name")), row.Item("OrgID")))
        Next

        If SelectedOrg <> 0 Then
            Orgs.SelectedIndex = Orgs.Items.IndexOf(Orgs.Items.FindByValue(SelectedOrg))
        End If

        t = d.Tables("OrgRolesView")

        view = New DataView(t)
        view.RowFilter = "Deleted=0 and OrgTypeID=" & CStr(OrgTypeID)
        view.Sort = "Name"
        Roles.Items.Clear()

        Dim roleRow As DataRowView
        For Each roleRow In view
            Roles.Items.Add(New ListItem(DataUtil.DBStr(roleRow.Item("Name")), roleRow.Item("OrgRoleID")))
        Next

        ' The role selection is reset explicitly, so a role is selected only when SelectedRole
        ' asks for one.
        Roles.SelectedIndex = -1
        If SelectedRole <> 0 Then
            Roles.SelectedIndex = Roles.Items.IndexOf(Roles.Items.FindByValue(SelectedRole))
        End If

        RolesPanel.Visible = True
        OrganizationsPanel.Visible = True

        If OrgTypeID <> 0 Then OrgTypeEdit.BindData(OrgTypeID)
        BindRole()

        BindRights()

        BindMembers()

        BindOrganization()

        t = d.Tables("OrgTypesView")

        view = New DataView(t)
        ' No Deleted filter is applied to this lookup, so the code is found for any type ID that
        ' is in the list.
        view.RowFilter = "OrgTypeID=" & CStr(OrgTypeID)
        Dim OrgtypeCode As String = view.Item(0).Row.Item("OrgTypeCode").ToString.ToUpper

        ' The comparison ignores case because the code is upper-cased. Organizations can't be
        ' added to a type whose code is "NATIONAL".
        Select Case OrgtypeCode
            Case "NATIONAL"
                btnNewOrg.Enabled = False
            Case Else
                btnNewOrg.Enabled = True
        End Select
    End Sub

    ''' <summary>
    ''' The Current*ID properties return the selected item's value, or 0 when nothing is selected.
    ''' Callers treat 0 as "none selected".
    ''' </summary>
    Private ReadOnly Property CurrentOrgTypeID() As Integer
        Get
            Dim i As Integer = 0
            If OrgTypes.SelectedIndex <> -1 Then
                i = CInt(OrgTypes.SelectedItem.Value)
            End If
            Return i
        End Get
    End Property

    ''' <summary>
    ''' Reads the selected type's code directly from the database with a parameterized query. Any
    ''' exception is swallowed, and the property then returns an empty string.
    ''' </summary>
    Private ReadOnly Property CurrentOrgType() As String
        Get
            Dim str As String = ""
            Try

                Dim command As New SqlCommand("Select OrgTypeCode from OrgTypes Where OrgTypeId=@OrgTypeId", ASPNET.StarterKit.Portal.[Global].NSPortalDatabase.Connection)
                command.Parameters.AddWithValue("@OrgTypeId", CurrentOrgTypeID)
                str = command.ExecuteScalar()
                command.Dispose()
                command = Nothing
            Catch ex As Exception

            End Try
            Return str
        End Get
    End Property

    Private ReadOnly Property CurrentOrgRoleID() As Integer
        Get
            Dim i As Integer = 0
            If Roles.SelectedIndex <> -1 Then
                i = CInt(Roles.SelectedItem.Value)
            End If
            Return i
        End Get
    End Property

    Private ReadOnly Property CurrentOrgID() As Integer
        Get
            Dim i As Integer = 0
            If Orgs.SelectedIndex <> -1 Then
                i = CInt(Orgs.SelectedItem.Value)
            End If
            Return i
        End Get
    End Property

    ''' <summary>
    ''' The Members list uses UserID values, so this returns the selected user's ID, not a
    ''' membership row ID.
    ''' </summary>
    Private ReadOnly Property CurrentMemberID() As Integer
        Get
            Dim i As Integer = 0
            If Members.SelectedIndex <> -1 Then
                i = CInt(Members.SelectedItem.Value)
            End If
            Return i
        End Get
    End Property

    Private Sub BindRights()
        Dim OrgTypeID As Integer = 0
        If OrgTypes.SelectedIndex <> -1 Then
            OrgTypeID = CInt(OrgTypes.SelectedItem.Value)
        End If

        ' The right list is scoped to the type alone; the second argument is always 0 here.
        If OrgTypeID <> 0 Then RightsEdit.BindData(OrgTypeID, 0, False)
    End Sub

    Private Sub BindRole()
        Dim OrgRoleID As Integer = 0
        If Roles.SelectedIndex <> -1 Then
            OrgRoleID = CInt(Roles.SelectedItem.Value)
        End If

        If OrgRoleID <> 0 Then OrgRoleEdit.BindData(OrgRoleID)
    End Sub

    Private Sub BindMember()
        Dim MemberID As Integer = 0

        If Members.SelectedIndex <> -1 Then
            MemberID = CInt(Members.SelectedItem.Value)
        End If

        If MemberID <> 0 Then MemberEdit.BindData(MemberID)
    End Sub

    Private Sub BindOrganization()
        Dim OrgID As Integer = 0

        If Orgs.SelectedIndex <> -1 Then
            OrgID = CInt(Orgs.SelectedItem.Value)
        End If

        ' This is the only bind that checks for a missing child control. It runs even when OrgID
        ' is 0.
        If Not (IsNothing(OrgUnitMgr1)) Then OrgUnitMgr1.BindData(OrgID)
    End Sub

    ''' <summary>
    ''' Lists the users who hold the selected role in the selected organization, or who match
    ''' whichever of the two is selected. It also fills the drop-down of users that can be added.
    ''' The panel stays hidden when neither an organization nor a role is selected.
    ''' </summary>
    Private Sub BindMembers()
        Dim OrgID As Integer = 0
        Dim OrgRoleID As Integer = 0

        Members.Items.Clear()
        MembersPanel.Visible = False

        If Orgs.SelectedIndex <> -1 Then
            OrgID = CInt(Orgs.SelectedItem.Value)
        End If

        If Roles.SelectedIndex <> -1 Then
            OrgRoleID = CInt(Roles.SelectedItem.Value)
        End If

        If OrgID = 0 And OrgRoleID = 0 Then Exit Sub

        Dim d As DataSet = PortalGlobals.RolesAndRights(False)
        Dim t As DataTable = d.Tables("UsersView")
        Dim userview As New DataView(t)

        t = d.Tables("UserOrgRolesView")

        Dim view As New DataView(t)
        Dim filter As String = ""
        ' Each clause is built with a leading " and", and the first one is stripped below. For
        ' example, OrgID 7 and role 3 give " and OrgID=7 and OrgRoleID=3"; Mid from position 5 and
        ' Trim turn it into "OrgID=7 and OrgRoleID=3".
        If OrgID <> 0 Then
            filter &= " and OrgID=" & OrgID
        End If

        If OrgRoleID <> 0 Then
            filter &= " and OrgRoleID=" & OrgRoleID
        End If

        If filter <> "" Then
            If filter.StartsWith(" and") Then filter = Mid(filter, 5)
            filter = Trim(filter)
        End If

        view.RowFilter = filter

        'Read members already in this organizational role
        Members.Items.Clear()
        Dim row As DataRowView
        ' Each membership row is matched to its user by UserID. When only one filter is set, a
        ' user with several matching rows is listed once per row.
        For Each row In view
            Dim StoredUserID As Integer = row("UserID")

            userview.RowFilter = "UserID=" & StoredUserID
            Dim userrow As DataRowView
            For Each userrow In userview
                Dim UserName As String = DataUtil.DBStr(userrow.Item("Name")) & " (" & DataUtil.DBStr(userrow.Item("Email")) & ")"
                Members.Items.Add(New ListItem(UserName, userrow.Item("UserID")))
            Next
        Next

        'Read users that can be added to this organizational role
        Dim sql As String = "select UserID, Name, Email from Portal_users Order By Name"
        ' The candidate list holds every portal user, ordered by name, including users who are
        ' already members.
        Dim cn As SqlConnection = New SqlConnection(NetSetting("ConnectionString"))
        Dim UsersTable As DataTable = DataUtil.AddTable(Nothing, "Users", sql, cn, False)

        NewMemberList.Items.Clear()
        ' The blank first entry has value 0, which btnAddMember_Click treats as "no user chosen".
        NewMemberList.Items.Add(New ListItem("", 0))

        Dim userDataRow As DataRow
        For Each userDataRow In UsersTable.Rows
            Dim UserName As String = DataUtil.DBStr(userDataRow.Item("Name")) & " (" & DataUtil.DBStr(userDataRow.Item("Email")) & ")"
            NewMemberList.Items.Add(New ListItem(UserName, userDataRow("UserID")))
        Next
        NewMemberList.SelectedIndex = 0

        ' Adding or removing a member needs both a role and an organization, because a membership
        ' is keyed by user, role and organization together.
        btnNewMember.Visible = CurrentOrgRoleID <> 0 And CurrentOrgID <> 0
        btnRemoveMember.Visible = Members.Items.Count > 0 And CurrentOrgRoleID <> 0 And CurrentOrgID <> 0
        MembersPanel.Visible = True
    End Sub

    Private Sub OrgTypes_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OrgTypes.SelectedIndexChanged
        ' The default arguments clear the role and organization selections and don't ask for a
        ' refresh.
        BindOrganizationType()
    End Sub

    Private Sub Roles_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Roles.SelectedIndexChanged
        BindRole()
        ' The member list depends on the role, so it is rebuilt together with the role editor.
        BindMembers()
    End Sub

    Private Sub Members_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Members.SelectedIndexChanged
        BindMember()
    End Sub

    ''' <summary>
    ''' Rebinds only what depends on the organization: its editor and the member list.
    ''' </summary>
    Private Sub BindOrgType()

        BindOrganization()
        BindMembers()

    End Sub

    Private Sub Orgs_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Orgs.SelectedIndexChanged
        BindOrgType()
    End Sub

    ''' <summary>
    ''' Creates an organization type from the entered name and code, after checking that both are
    ''' filled in and unused.
    ''' </summary>
    Private Sub btnAddOrgType_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAddOrgType.Click
        NewOrgType.Text = Trim(NewOrgType.Text)
        NewOrgTypeCode.Text = Trim(NewOrgTypeCode.Text)
        If NewOrgType.Text = "" Or NewOrgTypeCode.Text = "" Then
            Dim OrgName As String = ""
            AddJavascriptAlert(Me.Page, "Name and a unique code are required")
            Exit Sub
        End If
        Dim d As DataSet = PortalGlobals.RolesAndRights(False)
        Dim t As DataTable = d.Tables("OrgTypesView")
        Dim view As New DataView(t)

        ' Single quotes are doubled so the DataView filter expression stays valid. The check runs
        ' against every type row, deleted ones included, so a deleted type's code or name is still
        ' counted as taken.
        view.RowFilter = "OrgTypeCode = '" & NewOrgTypeCode.Text.Replace("'", "''") & "'"
        If view.Count > 0 Then
            AddJavascriptAlert(Me.Page, "This code is already used")
            Exit Sub
        End If

        view.RowFilter = "Name = '" & NewOrgType.Text.Replace("'", "''") & "'"
        If view.Count > 0 Then
            AddJavascriptAlert(Me.Page, "This name is already used")
            Exit Sub
        End If

        Dim qp As New StoredProcEx
        qp.AddSQLParameter("@Name", NewOrgType.Text, 0, ParameterDirection.Input)
        ' The name is stored as the description as well.
        qp.AddSQLParameter("@Description", NewOrgType.Text, 0, ParameterDirection.Input)
        ' A value of 0 comes from the "Contains (opt.)" entry, meaning no contained type was
        ' chosen.
        qp.AddSQLParameter("@OrgMembersType", CInt(SubOrgType.SelectedItem.Value), ParameterDirection.Input)
        qp.AddSQLParameter("@OrgTypeCode", Trim(NewOrgTypeCode.Text), 0, ParameterDirection.Input)
        Try
            qp.Exec("sp_OrgType_Create", "")
            ' No selection is passed, so after a successful add the type list is rebuilt with
            ' nothing selected.
            BindOrganizationTypes(True)
        Catch ex As Exception
            AddJavascriptAlert(Me.Page, "Adding new organization type failed")
        End Try
        DataUtil.SafeClose(qp)

        ' The form is closed whether the insert succeeded or failed.
        SubOrgType.Items.Clear()
        btnNewOrgType.Visible = True
        AddOrgTypePanel.Visible = False
    End Sub

    ''' <summary>
    ''' Opens the add form. The "contains" drop-down holds every non-deleted type, with a 0 entry
    ''' first for none.
    ''' </summary>
    Private Sub btnNewOrgType_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnNewOrgType.Click
        Dim d As DataSet = PortalGlobals.RolesAndRights(False)
        Dim t As DataTable = d.Tables("OrgTypesView")
        Dim view As New DataView(t)

        view.RowFilter = "Deleted=0"

        SubOrgType.Items.Clear()

        SubOrgType.Items.Add(New ListItem("Contains (opt.)", 0))
        Dim row As DataRowView
        For Each row In view
            SubOrgType.Items.Add(New ListItem(DataUtil.DBStr(row.Item("Name")), row.Item("OrgTypeID")))
        Next

        SubOrgType.SelectedIndex = 0
        NewOrgType.Text = ""
        NewOrgTypeCode.Text = ""

        btnNewOrgType.Visible = False
        AddOrgTypePanel.Visible = True
    End Sub

    Private Sub btnCancelOrgType_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancelOrgType.Click
        btnNewOrgType.Visible = True
        AddOrgTypePanel.Visible = False
        SubOrgType.Items.Clear()
    End Sub

    ''' <summary>
    ''' Creates an organization under the selected type after checking its name and code. The code
    ''' and name must be unused among all organizations, not only those of this type.
    ''' </summary>
    Private Sub btnAddOrg_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAddOrg.Click
        NewOrg.Text = Trim(NewOrg.Text)
        NewOrgCode.Text = Trim(NewOrgCode.Text)
        If NewOrg.Text = "" Or NewOrgCode.Text = "" Then
            AddJavascriptAlert(Me.Page, "Name and a unique code are required")
            Exit Sub
        End If
        Dim d As DataSet = PortalGlobals.RolesAndRights(False)
        Dim t As DataTable = d.Tables("OrgsView")
        Dim view As New DataView(t)

        view.RowFilter = "OrgCode = '" & NewOrgCode.Text.Replace("'", "''") & "'"
        If view.Count > 0 Then
            AddJavascriptAlert(Me.Page, "This code is already used")
            Exit Sub
        End If

        view.RowFilter = "Name = '" & NewOrg.Text.Replace("'", "''") & "'"
        If view.Count > 0 Then
            AddJavascriptAlert(Me.Page, "This name is already used")
            Exit Sub
        End If

        Dim qp As New StoredProcEx
        qp.AddSQLParameter("@Name", NewOrg.Text, 0, ParameterDirection.Input)
        qp.AddSQLParameter("@Description", NewOrg.Text, 0, ParameterDirection.Input)
        qp.AddSQLParameter("@OrgTypeID", CurrentOrgTypeID, ParameterDirection.Input)
        qp.AddSQLParameter("@OrgCode", Trim(NewOrgCode.Text), 0, ParameterDirection.Input)

        Try
            qp.Exec("sp_Org_Create", "")

            ' Retval is used as the new OrgID so the new organization is selected after the
            ' rebind.
            Dim newOrgID As Integer = qp.Retval
            ' VB evaluates the arguments before the call, so they capture the selections that
            ' existed before the lists are cleared.
            BindOrganizationTypes(True, CurrentOrgTypeID, CurrentOrgRoleID, newOrgID)

            ' The type is selected again by the rebind, so CurrentOrgType reads the code of the
            ' same type. An extra unit record is created only when that code equals "unit",
            ' ignoring case.
            If CurrentOrgType.ToLower = "unit" Then
                modCyvoFen.AddUnit(newOrgID, NewOrgCode.Text, "", NewOrg.Text, "", 0)
            End If


        Catch ex As Exception
            AddJavascriptAlert(Me.Page, "Adding new organization failed")
        End Try
        DataUtil.SafeClose(qp)

        NewOrg.Text = ""
        NewOrgCode.Text = ""

        btnNewOrg.Visible = True
        AddOrgPanel.Visible = False
    End Sub

    Private Sub btnCancelOrg_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancelOrg.Click
        btnNewOrg.Visible = True
        AddOrgPanel.Visible = False
    End Sub


    Private Sub btnNewOrg_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnNewOrg.Click
        NewOrg.Text = ""
        NewOrgCode.Text = ""

        btnNewOrg.Visible = False
        AddOrgPanel.Visible = True
    End Sub

    Private Sub btnCancelRole_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancelRole.Click
        btnNewRole.Visible = True
        AddRolePanel.Visible = False
    End Sub

    ''' <summary>
    ''' Creates a role under the selected type. Its code is derived from the name by replacing
    ''' spaces with underscores, so "Field Lead" becomes "Field_Lead".
    ''' </summary>
    Private Sub btnAddRole_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAddRole.Click
        NewRole.Text = Trim(NewRole.Text)
        If NewRole.Text = "" Then
            AddJavascriptAlert(Me.Page, "Name and a unique code are required")
            Exit Sub
        End If

        Dim d As DataSet = PortalGlobals.RolesAndRights(False)
        Dim t As DataTable = d.Tables("OrgRolesView")
        Dim view As New DataView(t)

        ' Like the name, the derived code is checked against all roles, across every type.
        view.RowFilter = "RoleCode = '" & Trim(NewRole.Text).Replace(" ", "_").Replace("'", "''") & "'"
        If view.Count > 0 Then
            AddJavascriptAlert(Me.Page, "This code is already used")
            Exit Sub
        End If

        view.RowFilter = "Name = '" & NewRole.Text.Replace("'", "''") & "'"
        If view.Count > 0 Then
            AddJavascriptAlert(Me.Page, "This name is already used")
            Exit Sub
        End If

        Dim qp As New StoredProcEx
        qp.AddSQLParameter("@Name", NewRole.Text, 0, ParameterDirection.Input)
        qp.AddSQLParameter("@Description", NewRole.Text, 0, ParameterDirection.Input)
        qp.AddSQLParameter("@OrgTypeID", CurrentOrgTypeID, ParameterDirection.Input)
        qp.AddSQLParameter("@RoleCode", Trim(NewRole.Text).Replace(" ", "_"), 0, ParameterDirection.Input)
        Try
            qp.Exec("sp_OrgRole_Create", "")
            Dim newOrgRoleID As Integer = qp.Retval

            ' Retval is taken as the new role's ID so the rebuilt list selects it. The
            ' organization selection is kept.
            BindOrganizationTypes(True, CurrentOrgTypeID, newOrgRoleID, CurrentOrgID)
        Catch ex As Exception
            AddJavascriptAlert(Me.Page, "Adding new role")
        End Try
        DataUtil.SafeClose(qp)

        NewRole.Text = ""
        btnNewRole.Visible = True
        AddRolePanel.Visible = False
    End Sub

    Private Sub btnNewRole_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnNewRole.Click
        NewRole.Text = ""
        btnNewRole.Visible = False
        AddRolePanel.Visible = True
    End Sub

    ''' <summary>
    ''' Adds the chosen user to the selected role in the selected organization.
    ''' </summary>
    Private Sub btnAddMember_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAddMember.Click
        If CurrentOrgID = 0 Then
            AddJavascriptAlert(Me.Page, "No organization selected")
            Exit Sub
        End If

        If CurrentOrgRoleID = 0 Then
            AddJavascriptAlert(Me.Page, "No role selected")
            Exit Sub
        End If

        Dim NewUserID As Integer = 0
        If NewMemberList.SelectedIndex <> -1 Then
            NewUserID = CInt(NewMemberList.SelectedItem.Value)
        End If

        ' When the blank entry is chosen, nothing is written, but the form still closes.
        If NewUserID <> 0 Then
            Dim qp As New StoredProcEx
            qp.AddSQLParameter("@UserID", NewUserID, ParameterDirection.Input)
            qp.AddSQLParameter("@OrgRoleID", CurrentOrgRoleID, ParameterDirection.Input)
            qp.AddSQLParameter("@OrgID", CurrentOrgID, ParameterDirection.Input)
            Try
                qp.Exec("sp_UserOrgRoles_Add", "")
                ' Refreshing and reselecting the type, role and organization rebuilds the member
                ' list so the new member shows up.
                BindOrganizationTypes(True, CurrentOrgTypeID, CurrentOrgRoleID, CurrentOrgID)
            Catch ex As Exception
                AddJavascriptAlert(Me.Page, "Failed to add user to this role")
            End Try
            DataUtil.SafeClose(qp)
        End If

        NewMemberList.SelectedIndex = 0
        btnNewMember.Visible = True
        AddMemberPanel.Visible = False

    End Sub

    Private Sub btnNewMember_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnNewMember.Click
        btnNewMember.Visible = False
        AddMemberPanel.Visible = True
    End Sub

    Private Sub btnCancelMember_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancelMember.Click
        btnNewMember.Visible = True
        AddMemberPanel.Visible = False
    End Sub

    ''' <summary>
    ''' Removes the selected user from the selected role in the selected organization. The user
    ''' account itself is left alone.
    ''' </summary>
    Private Sub btnRemoveMember_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnRemoveMember.Click
        Dim ID As Integer = CurrentMemberID

        If ID = 0 Then
            AddJavascriptAlert(Me.Page, "Please select a member to remove")
            Exit Sub
        End If

        If CurrentOrgRoleID = 0 Or CurrentOrgID = 0 Then
            AddJavascriptAlert(Me.Page, "Please select a role/organization from which this member should be removed")
            Exit Sub
        End If

        Dim qp As New StoredProcEx
        qp.AddSQLParameter("@UserID", ID, ParameterDirection.Input)
        qp.AddSQLParameter("@OrgRoleID", CurrentOrgRoleID, ParameterDirection.Input)
        qp.AddSQLParameter("@OrgID", CurrentOrgID, ParameterDirection.Input)
        Try
            qp.Exec("sp_UserOrgRoles_Remove", "")
            BindOrganizationTypes(True, CurrentOrgTypeID, CurrentOrgRoleID, CurrentOrgID)
        Catch ex As Exception
            AddJavascriptAlert(Me.Page, "Failed to remove user from this role")
        End Try
        DataUtil.SafeClose(qp)

    End Sub

    ''' <summary>
    ''' A detail tab is shown and enabled only when its subject is selected. The type and rights
    ''' tabs need a type, the role tab needs a role, and the organization tab needs an organization.
    ''' </summary>
    Protected Overrides Sub OnPreRender(ByVal e As System.EventArgs)
        tabOrg.TabCollection("tbOrgType").Enabled = (CurrentOrgTypeID > 0)
        tabOrg.TabCollection("tbRights").Enabled = (CurrentOrgTypeID > 0)
        tabOrg.TabCollection("tbRole").Enabled = (CurrentOrgRoleID > 0)
        tabOrg.TabCollection("tbOrg").Enabled = (CurrentOrgID > 0)

        tabOrg.TabCollection("tbOrgType").Visible = (CurrentOrgTypeID > 0)
        tabOrg.TabCollection("tbRights").Visible = (CurrentOrgTypeID > 0)
        tabOrg.TabCollection("tbRole").Visible = (CurrentOrgRoleID > 0)
        tabOrg.TabCollection("tbOrg").Visible = (CurrentOrgID > 0)
        Try

            ' Restores the tab index saved by tabOrg_TabClick. Any exception, such as a failed
            ' conversion, sends the strip back to the first tab and saves that index.
            If Not (Me.ViewState("tabOrg:SelectedTab") Is Nothing) Then
                If Not (Me.tabOrg.SelectedIndex >= Me.tabOrg.TabCollection.Count) Then
                    Me.tabOrg.SelectedIndex = CInt(Me.ViewState("tabOrg:SelectedTab"))

                End If
            End If
        Catch 'if an error occur set selected index to zero and select first tab.
            Me.tabOrg.SelectedIndex = TAB_ORGTYPE
            Me.tabOrg_TabClick(Nothing, Nothing)

        End Try
    End Sub

    ''' <summary>
    ''' Returns to the first tab and records it. The role selection is cleared, then the selected
    ''' type's lists are rebuilt from refreshed data with no role or organization selected.
    ''' </summary>
    Private Sub OrgRoleEdit_Changed(ByVal sender As Object, ByVal OrgRoleID As Integer) Handles OrgRoleEdit.Changed
        tabOrg.SelectedIndex = TAB_ORGTYPE
        Me.tabOrg_TabClick(Nothing, Nothing)

        Roles.SelectedIndex = -1
        BindOrganizationType(0, 0, True)
    End Sub

    Private Sub OrgRoleEdit_Deleted(ByVal sender As Object, ByVal OrgRoleID As Integer) Handles OrgRoleEdit.Deleted
        Roles.SelectedIndex = -1
        tabOrg.SelectedIndex = TAB_ORGTYPE
        Me.tabOrg_TabClick(Nothing, Nothing)
        BindOrganizationType(0, 0, True)

    End Sub

    ''' <summary>
    ''' After a change to an organization's members, the organization selection is cleared and the
    ''' type's lists are rebuilt from refreshed data.
    ''' </summary>
    Private Sub OrgUnitMgr1_OrgMembersChanged(ByVal sender As Object, ByVal OrgID As Integer) Handles OrgUnitMgr1.Changed
        tabOrg.SelectedIndex = TAB_ORGTYPE
        Me.tabOrg_TabClick(Nothing, Nothing)

        Orgs.SelectedIndex = -1
        BindOrganizationType(0, 0, True)
    End Sub

    Private Sub OrgUnitMgr1_Deleted(ByVal sender As Object, ByVal OrgID As Integer) Handles OrgUnitMgr1.Deleted
        tabOrg.SelectedIndex = TAB_ORGTYPE
        Me.tabOrg_TabClick(Nothing, Nothing)

        Orgs.SelectedIndex = -1
        BindOrganizationType(0, 0, True)
    End Sub

    Private Sub OrgTypeEdit_Changed(ByVal sender As Object, ByVal OrgTypeID As Integer) Handles OrgTypeEdit.Changed
        tabOrg.SelectedIndex = TAB_ORGTYPE
        Me.tabOrg_TabClick(Nothing, Nothing)
        ' The edited type stays selected, and its dependent lists are rebuilt from refreshed data.
        BindOrganizationTypes(True, CurrentOrgTypeID)
    End Sub

    Private Sub OrgTypeEdit_Deleted(ByVal sender As Object, ByVal OrgTypeID As Integer) Handles OrgTypeEdit.Deleted
        tabOrg.SelectedIndex = TAB_ORGTYPE
        Me.tabOrg_TabClick(Nothing, Nothing)

        ' The deleted type can't be selected again, so the type list is rebuilt with nothing
        ' selected.
        BindOrganizationTypes(True)
    End Sub

    ''' <summary>
    ''' Saves the strip's current index in view state for OnPreRender to restore. Other handlers
    ''' call it with Nothing arguments, so it must not read sender or args.
    ''' </summary>
    Private Sub tabOrg_TabClick(ByVal sender As System.Object, ByVal args As Telerik.WebControls.TabStripEventArgs) Handles tabOrg.TabClick
        If Me.ViewState("tabOrg:SelectedTab") Is Nothing Then
            Me.ViewState.Add("tabOrg:SelectedTab", Me.tabOrg.SelectedIndex)
        Else
            Me.ViewState("tabOrg:SelectedTab") = Me.tabOrg.SelectedIndex
        End If

    End Sub

End Class
