Option Strict Off
Option Explicit On
''' <summary>
''' Edits or deletes one organisation type and tells the host page through Changed or Deleted.
''' </summary>
Public Class OrgType_Edit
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

    Public Event Changed(ByVal sender As Object, ByVal OrgTypeID As Integer)
    Public Event Deleted(ByVal sender As Object, ByVal OrgTypeID As Integer)

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

    End Sub

    ''' <summary>
    ''' The ID is stored before the checks, so postback handlers still have it. The control hides
    ''' itself for ID 0 or an unknown type. Null columns are read through DBStr.
    ''' </summary>
    Public Sub BindData(ByVal ItemID As Integer)
        OrgTypeID = ItemID
        If OrgTypeID = 0 Then Me.Visible = False : Exit Sub

        Dim dtView As DataTable = RolesAndRights.Tables("OrgTypesView")
        Dim View As DataView
        View = New DataView(dtView)
        View.RowFilter = "OrgTypeID=" & ItemID
        If View.Count < 1 Then Me.Visible = False : Exit Sub

        Name.Text = DBStr(View(0)("Name"))
        Code.Text = DBStr(View(0)("OrgTypeCode"))
        Description.Text = DBStr(View(0)("Description"))
    End Sub

    ''' <summary>
    ''' The ID is kept in ViewState across postbacks. If it was never set, it reads as 0.
    ''' </summary>
    Public Property OrgTypeID() As Integer
        Get
            Return ViewState("OrgTypeID")
        End Get
        Set(ByVal Value As Integer)
            ViewState("OrgTypeID") = Value
        End Set
    End Property

#Region " Event Handlers "
#Region " Event Handlers: Buttons "
    Private Sub btnUpdate_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnUpdate.Click
        ' Only the code is trimmed before saving. The name and description are passed exactly as
        ' typed.
        UpdateOrgType(OrgTypeID, Name.Text, Description.Text, Trim(Code.Text))
        RaiseEvent Changed(Me, OrgTypeID)
    End Sub
    Private Sub btnDelete_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnDelete.Click
        ' Deleted carries the ID of the removed type so the host page can refresh its own lists.
        DeleteOrgType(OrgTypeID)
        RaiseEvent Deleted(Me, OrgTypeID)
    End Sub
#End Region
#End Region

End Class
