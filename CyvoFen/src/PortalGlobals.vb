''' <summary>
''' Holds relation-name constants and a process-wide cached DataSet. The set contains organisation
''' types, orgs, roles, rights, user roles, membership views, role rights and inferred role rights,
''' users (ID, name and email only) and dim_unit, which is read through the separate CyvoFen
''' connection string. The first call, or any call with Refresh True, loads every table into a new
''' DataSet and adds ten relations: seven named by the constants here and three left unnamed. Later
''' calls without Refresh return the cached set as it is.
''' </summary>
Public Class PortalGlobals

#Region "Constants"
    Public Const MAX_HEIRARCHYLEVELS As Integer = 100

    Public Const REL_ORGTYPES_ORGS As String = "OrgTypes_Orgs"
    Public Const REL_ORGTYPES_ROLES As String = "OrgTypes_Roles"
    Public Const REL_ORGTYPES_RIGHTS As String = "OrgTypes_Rights"
    Public Const REL_ORGTYPES_ORG As String = "OrgTypes_Org"
    Public Const REL_ORGROLES_ORGROLERIGHTS As String = "OrgRoles_OrgRoleRights"
    Public Const REL_ORGRIGHTS_ORGROLERIGHTS As String = "OrgRights_OrgRoleRights"
    Public Const REL_ORGROLES_ORGROLEINFERREDRIGHTS As String = "OrgRoles_OrgRoleInferredRights"
    Public Const REL_ORGRIGHTS_ORGROLEINFERREDRIGHTS As String = "OrgRights_OrgRoleInferredRights"


#End Region

#Region "Global"
    Private Shared _rolesAndRights As DataSet = Nothing
    Public Shared ReadOnly Property RolesAndRights(Optional ByVal Refresh As Boolean = False) As DataSet
        Get
            If Refresh = False And Not IsNothing(_rolesAndRights) Then
                Return _rolesAndRights
            End If

            Dim ds As New DataSet("RolesAndRights")
            Dim ConnString As String
            Dim conn As SqlClient.SqlConnection

            ConnString = NetSetting("ConnectionString")
            conn = New SqlClient.SqlConnection(ConnString)

            Dim connCyvoFen As New SqlClient.SqlConnection(NetSetting("CyvoFenConnectionString"))

            DataUtil.AddTable(ds, "OrgTypesView", "select * from OrgTypesView", conn, True)
            DataUtil.AddTable(ds, "OrgsView", "select * from OrgsView", conn, True)
            DataUtil.AddTable(ds, "OrgRolesView", "select * from OrgRolesView", conn, True)
            DataUtil.AddTable(ds, "OrgRightsView", "select * from OrgRightsView", conn, True)
            DataUtil.AddTable(ds, "UserOrgRolesView", "select * from UserOrgRolesView", conn, True)
            DataUtil.AddTable(ds, "OrgMemberOrgsView", "select * from OrgMemberOrgsView", conn, True)
            DataUtil.AddTable(ds, "OrgAllMemberOrgsView", "select * from OrgAllMemberOrgsView", conn, True)
            DataUtil.AddTable(ds, "OrgRoleRightsView", "select * from OrgRoleRightsView", conn, True)
            DataUtil.AddTable(ds, "OrgRoleInferredRightsView", "select * from OrgRoleInferredRightsView", conn, True)
            DataUtil.AddTable(ds, "UsersView", "select UserID, Name, Email from Portal_Users", conn, True)
            DataUtil.AddTable(ds, "Dim_Unit", "select * from dim_unit", connCyvoFen, False)

            DataUtil.AddRelationship(ds, "OrgsView", "OrgTypeID", "OrgTypesView", "OrgTypeID", REL_ORGTYPES_ORGS)
            DataUtil.AddRelationship(ds, "OrgRolesView", "OrgTypeID", "OrgTypesView", "OrgTypeID", REL_ORGTYPES_ROLES)
            DataUtil.AddRelationship(ds, "OrgRightsView", "OrgTypeID", "OrgTypesView", "OrgTypeID", REL_ORGTYPES_RIGHTS)

            DataUtil.AddRelationship(ds, "OrgRoleRightsView", "OrgRoleID", "OrgRolesView", "OrgRoleID", REL_ORGROLES_ORGROLERIGHTS)
            DataUtil.AddRelationship(ds, "OrgRoleRightsView", "OrgRightID", "OrgRightsView", "OrgRightID", REL_ORGRIGHTS_ORGROLERIGHTS)
            DataUtil.AddRelationship(ds, "OrgRoleInferredRightsView", "OrgRoleID", "OrgRolesView", "OrgRoleID", REL_ORGROLES_ORGROLEINFERREDRIGHTS)
            DataUtil.AddRelationship(ds, "OrgRoleInferredRightsView", "OrgRightID", "OrgRightsView", "OrgRightID", REL_ORGRIGHTS_ORGROLEINFERREDRIGHTS)

            DataUtil.AddRelationship(ds, "OrgMemberOrgsView", "OrgID", "OrgsView", "OrgID", "")
            DataUtil.AddRelationship(ds, "OrgMemberOrgsView", "MemberOrgID", "OrgsView", "OrgID", "")
            DataUtil.AddRelationship(ds, "UserOrgRolesView", "UserID", "UsersView", "UserID", "")

            _rolesAndRights = ds
            ' The users' rights come from these tables, so a refresh loads each user again.
            If Refresh Then Call New PortalUser().ClearUserTable()
            Return _rolesAndRights

        End Get
    End Property
#End Region

End Class
