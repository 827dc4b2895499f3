' Edits the fields of a single org right and writes them back through stored procedures. A parent
' calls EditRight, which records the right and type IDs in ViewState and fills the form either
' blank for ID 0 (add mode) or from the cached OrgRightsView row. On postback btnUpdate_Click
' creates or updates the right and raises Updated with its ID, and btnDelete_Click raises Deleted,
' so the parent can rebuild its lists.
Partial Class Rights_Updater
    Inherits System.Web.UI.UserControl

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Public Event Updated(ByVal sender As Object, ByVal OrgRightID As Integer)
    Public Event Deleted(ByVal sender As Object, ByVal OrgRightID As Integer)
    Public Event Cancelled()

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Put user code to initialize the page here
    End Sub

    ''' <summary>
    ''' For a nonzero OrgRightID the right must be in the cached OrgRightsView, since the first
    ''' filtered row supplies every field. The same ID also switches the button caption between add
    ''' and update.
    ''' </summary>
    Public Sub EditRight(ByVal OrgRightID As Integer, ByVal OrgTypeID As Integer)
        Me.OrgRightID = OrgRightID
        Me.OrgTypeID = OrgTypeID
        Dim ds As DataSet = PortalGlobals.RolesAndRights(False)
        Dim dt As DataTable = ds.Tables("OrgRightsView")
        Dim dv As New DataView(dt)
        dv.RowFilter = "OrgRightID=" & OrgRightID
        If OrgRightID = 0 Then
            RightsName.Text = ""
            RightsCode.Text = ""
            Description.Text = ""
            chkIsInferrable.Checked = False
        Else
            Dim dvr As DataRowView = dv(0)
            RightsName.Text = DataUtil.DBStr(dvr("Name"))
            RightsCode.Text = DataUtil.DBStr(dvr("RightsCode"))
            Description.Text = DataUtil.DBStr(dvr("Description"))
            chkIsInferrable.Checked = DataUtil.DBBool(dvr("IsInferrable"))
            dvr = Nothing
        End If

        If OrgRightID = 0 Then
            btnUpdate.Text = "Add Right"
        Else
            btnUpdate.Text = "Update Right"
        End If
    End Sub

    ''' <summary>
    ''' 0 marks a new right; both IDs live in ViewState so a postback knows what EditRight loaded.
    ''' </summary>
    Public Property OrgRightID() As Integer
        Get
            Return CInt(ViewState("OrgRightID"))
        End Get
        Set(ByVal Value As Integer)
            ViewState("OrgRightID") = Value
        End Set
    End Property

    Public Property OrgTypeID() As Integer
        Get
            Return CInt(ViewState("OrgTypeID"))
        End Get
        Set(ByVal Value As Integer)
            ViewState("OrgTypeID") = Value
        End Set
    End Property

    ''' <summary>
    ''' Name and code are trimmed in place and both required; the description is sent as typed.
    ''' </summary>
    Private Sub btnUpdate_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnUpdate.Click
        RightsName.Text = Trim(RightsName.Text)
        RightsCode.Text = Trim(RightsCode.Text)
        If RightsName.Text = "" Or RightsCode.Text = "" Then
            AddJavascriptAlert(Page, "Name and a unique code are required")
            Return
        End If

        Dim sp As New StoredProcEx
        sp.AddSQLParameter("@Name", RightsName.Text, 0, ParameterDirection.Input)
        sp.AddSQLParameter("@Description", Description.Text, 0, ParameterDirection.Input)
        sp.AddSQLParameter("@RightsCode", RightsCode.Text, 0, ParameterDirection.Input)
        sp.AddSQLParameter("@IsInferrable", chkIsInferrable.Checked, ParameterDirection.Input)

        Try
            ' Creation needs the org type while an update names the row by ID; after a create the
            ' procedure's return value becomes the ID, so the Updated event and any later click
            ' use the new right.
            If OrgRightID = 0 Then
                sp.AddSQLParameter("@OrgTypeID", OrgTypeID, ParameterDirection.Input)
                sp.Exec("sp_OrgRight_Create", "")
                OrgRightID = sp.Retval
            Else
                sp.AddSQLParameter("@OrgRightID", OrgRightID, ParameterDirection.Input)
                sp.Exec("sp_OrgRight_Update", "")
            End If
        Catch ex As Exception
            ' On failure only the alert is shown and Updated is not raised, so the parent keeps
            ' its current lists.
            AddJavascriptAlert(Page, "Unable to add/update this right")
            Return
        End Try
        RaiseEvent Updated(Me, OrgRightID)
    End Sub

    ''' <summary>
    ''' Reflects the checkbox that EditRight sets from the loaded right, so a parent can read it
    ''' right after calling EditRight.
    ''' </summary>
    ReadOnly Property IsInferrable() As Boolean
        Get
            Return chkIsInferrable.Checked
        End Get
    End Property

    Private Sub btnDelete_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnDelete.Click
        ' Deleted carries the ID read from ViewState.
        DeleteRight(OrgRightID)
        RaiseEvent Deleted(Me, OrgRightID)
    End Sub

End Class
