''' <summary>
''' One member of the organisation manager: the user's name and e-mail and the roles the user holds
''' in organisations. An ID of 0, or an unknown one, hides it.
''' </summary>
Public Class Member_Edit
    Inherits System.Web.UI.UserControl

    Protected MemberName As System.Web.UI.WebControls.Label
    Protected MemberRoles As System.Web.UI.WebControls.ListBox

    Public Sub BindData(ByVal MemberID As Integer)
        Dim ds As DataSet = PortalGlobals.RolesAndRights(False)
        Dim users As New DataView(ds.Tables("UsersView"), "UserID=" & MemberID, "", DataViewRowState.CurrentRows)
        Me.Visible = users.Count > 0
        If users.Count = 0 Then Exit Sub

        MemberName.Text = Server.HtmlEncode(DBStr(users(0)("Name")) & " (" & DBStr(users(0)("Email")) & ")")
        MemberRoles.Items.Clear()
        For Each role As DataRowView In New DataView(ds.Tables("UserOrgRolesView"), "UserID=" & MemberID, "", DataViewRowState.CurrentRows)
            MemberRoles.Items.Add(OrgName(DBInt(role("OrgID"))) & ": " & OrgRoleName(DBInt(role("OrgRoleID"))))
        Next
    End Sub

End Class
