''' <summary>
''' Edits or deletes one organisation role and tells the host page through Changed or Deleted.
''' </summary>
Public Class OrgRole_Edit
    Inherits System.Web.UI.UserControl

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    'NOTE: The following procedure is required by the Web Form Designer
    'It can be modified using the Web Form Designer.  
    'Do not modify it using the code editor.
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#Region " Code written by the Web Form Designer "


#End Region

    Public Event Changed(ByVal sender As Object, ByVal OrgRoleID As Integer)
    Public Event Deleted(ByVal sender As Object, ByVal OrgRoleID As Integer)

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

    End Sub

    ''' <summary>
    ''' The ID is stored before the checks, so the button handlers on a later postback still see it.
    ''' The control hides itself for ID 0 or for an ID with no matching row.
    ''' </summary>
    Public Sub BindData(ByVal ItemID As Integer)
        OrgRoleID = ItemID
        If OrgRoleID = 0 Then Me.Visible = False : Exit Sub

        Dim dtView As DataTable = RolesAndRights.Tables("OrgRolesView")
        Dim View As DataView
        View = New DataView(dtView)
        View.RowFilter = "OrgRoleID=" & ItemID
        If View.Count < 1 Then Me.Visible = False : Exit Sub

        Name.Text = DBStr(View(0)("Name"))
    End Sub

    ''' <summary>
    ''' The ID is kept in ViewState across postbacks. If it was never set, it reads as 0.
    ''' </summary>
    Public Property OrgRoleID() As Integer
        Get
            Return ViewState("OrgRoleID")
        End Get
        Set(ByVal Value As Integer)
            ViewState("OrgRoleID") = Value
        End Set
    End Property

#Region " Event Handlers "
#Region " Event Handlers: Buttons "
    Private Sub btnUpdate_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnUpdate.Click
        ' Only the name is edited here, so the other arguments go as empty strings and False.
        ' Changed fires after the update so the host can rebind.
        UpdateRole(OrgRoleID, Name.Text, "", "", False)
        RaiseEvent Changed(Me, OrgRoleID)
    End Sub
    Private Sub btnDelete_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnDelete.Click
        DeleteOrgRole(OrgRoleID)
        RaiseEvent Deleted(Me, OrgRoleID)
    End Sub
#End Region
#End Region

End Class
