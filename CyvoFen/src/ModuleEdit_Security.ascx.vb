Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls

Imports ASPNET.StarterKit.Portal

Partial Public Class ModuleEdit_Security
    Inherits System.Web.UI.UserControl

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    Protected WithEvents PermissionsEditor As Permissions_editor

    Public Event Changed(ByVal sender As Object, ByVal ModuleID As Integer)
    Public Event Updated(ByVal sender As Object, ByVal ModuleID As Integer)

    Dim moduleId As Integer = 0

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        '
        ' CODEGEN: This call is required by the ASP.NET Web Form Designer.
        '
        InitializeComponent()
    End Sub

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        If Not Request.Params("mid") Is Nothing Then
            ' Reads the module id from the query string. If "mid" is absent it stays 0, and a
            ' non-numeric value makes Int32.Parse throw.
            moduleId = Int32.Parse(Request.Params("mid"))
        End If

        ' Both fields are looked up by id on every load, so these ids must match the control ids
        ' in the markup.
        PermissionsEditor = Me.FindControl("permissionseditor")

        authEditRoles = Me.FindControl("authEditRoles")
    End Sub

    Public Sub DoLayout(ByVal PortalSettings As PortalSettings, _
                        ByVal Settings As ModuleSettings)
    End Sub

    Public Sub BindData(ByVal PortalSettings As PortalSettings, _
                        ByVal Settings As ModuleSettings)
        ' Obtain all global roles defined for this portal
        Dim rolesDB As New RolesDB
        Dim roles As DataTable = rolesDB.GetPortalRoles(PortalSettings.PortalId)
        Dim role As ListItem

        ' Clear the checkbox list
        authEditRoles.Items.Clear()

        ' Add all available roles to the AuthEdit checkboxlist
        role = New ListItem
        ' No Value is set here, so the list falls back to the text. Update stores item text, not
        ' RoleID, either way.
        role.Text = "All Users"
        PermissionsEditor.RightsString = Trim(Settings.AuthorizedAccessRights)

        ' Check the field if the role was previously selected
        If (";" & Settings.AuthorizedEditRoles & ";").IndexOf(";All Users;") > -1 Then
            role.Selected = True
        End If

        authEditRoles.Items.Add(role)

        For r As Integer = 0 To roles.Rows.Count - 1
            role = New ListItem
            role.Text = CType(roles.Rows(r)("RoleName"), String)
            role.Value = roles.Rows(r)("RoleID").ToString()

            ' Check the field if the role was previously selected
            If (";" & Settings.AuthorizedEditRoles & ";").IndexOf(";" & role.Text & ";") > -1 Then
                role.Selected = True
            End If

            authEditRoles.Items.Add(role)
        Next r
    End Sub

    Public Sub Update(ByVal PortalSettings As PortalSettings, _
                      ByVal Settings As ModuleSettings)
        Settings.AuthorizedAccessRights = PermissionsEditor.RightsString

        ' Enumerate through the role checkboxes and build a string
        ' to persist all of the selected roles
        Dim listItem As ListItem
        Dim authEditRoleStr As String = ""

        For Each listItem In authEditRoles.Items
            If listItem.Selected Then
                ' Selecting "All Users" and "Admins" gives "All Users;Admins;" with a trailing
                ' separator. Selecting nothing stores an empty string.
                authEditRoleStr += listItem.Text & ";"
            End If
        Next

        Settings.AuthorizedEditRoles = authEditRoleStr

    End Sub

    Public Function GetModule() As ModuleSettings
        ' Requires "PortalSettings" to be put in the request items earlier in the same request.
        Dim portalSettings As PortalSettings = CType(HttpContext.Current.Items("PortalSettings"), PortalSettings)

        For Each pModule As ModuleSettings In portalSettings.ActiveTab.Modules
            If pModule.ModuleId = Me.moduleId Then
                Return pModule
            End If
        Next
        ' Returned when no module on the active tab has this id.
        Return Nothing
    End Function

End Class
