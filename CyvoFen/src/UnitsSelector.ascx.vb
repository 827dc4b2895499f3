Imports System.Web.UI.WebControls

''' <summary>
''' Lets the user pick an organisation and a role from PortalGlobals.RolesAndRights, and raises
''' Selected when the button is clicked. 0 stands for any organisation or any role.
''' </summary>
Public Class UnitsSelector
    Inherits System.Web.UI.UserControl

    Protected WithEvents Orgs As DropDownList
    Protected WithEvents Roles As DropDownList
    Protected WithEvents btnSelect As Button

    Public Event Selected(ByVal OrgID As Integer, ByVal OrgRoleID As Integer)

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        If Not IsPostBack Then BindData()
    End Sub

    ''' <summary>
    ''' Organisations and roles that are not deleted, by name; roles show their organisation type.
    ''' </summary>
    Public Sub BindData()
        Dim Data As DataSet = PortalGlobals.RolesAndRights

        Dim OrgsView As New DataView(Data.Tables("OrgsView"))
        OrgsView.Sort = "Name"
        OrgsView.RowFilter = "Deleted=0"
        Orgs.Items.Clear()
        Orgs.Items.Add(New ListItem("Any", 0))
        For Each OrgView As DataRowView In OrgsView
            Orgs.Items.Add(New ListItem(DBStr(OrgView("Name")), OrgView("OrgID")))
        Next

        Dim RolesView As New DataView(Data.Tables("OrgRolesView"))
        RolesView.Sort = "Name"
        RolesView.RowFilter = "Deleted=0"
        Roles.Items.Clear()
        Roles.Items.Add(New ListItem("Any", 0))
        For Each RoleView As DataRowView In RolesView
            Roles.Items.Add(New ListItem(DBStr(RoleView("Name")) & " (" & DBStr(RoleView("OrgTypeName")) & ")", RoleView("OrgRoleID")))
        Next
    End Sub

    Private Sub btnSelect_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSelect.Click
        RaiseEvent Selected(IntValue(Orgs.SelectedValue), IntValue(Roles.SelectedValue))
    End Sub

End Class
