''' <summary>
''' Shows and edits a permissions string that lives in ViewState. Each read of OrgRights parses a
''' fresh OrgRights from that string, and BindData binds its Rights to RightsList, keyed by
''' RightString. A right picked in RightsSelector is added, and a "remove" command from the list
''' removes a right. Both paths parse the current string, change it, write it back through
''' RightsString (whose setter rebinds), raise PermissionsChanged with the new string and rebind.
''' The edit and cancel links swap which of two table rows is visible. The indexed properties return
''' fields of an OrgRight list item for use in templates.
''' </summary>
Public Class Permissions_editor
    Inherits System.Web.UI.UserControl

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Protected WithEvents btnEdit As System.Web.UI.WebControls.LinkButton
    Protected WithEvents EditLinkRow As System.Web.UI.HtmlControls.HtmlTableRow
    Protected WithEvents EditRow As System.Web.UI.HtmlControls.HtmlTableRow
    Protected WithEvents btnCancel As System.Web.UI.WebControls.LinkButton
    Protected WithEvents RightsList As System.Web.UI.WebControls.DataList

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Public Event PermissionsChanged(ByVal sender As Object, ByVal PermissionsString As String)
    Protected WithEvents RightsSelector As OrgSelector
    Private bAllowEdit As Boolean = False

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Put user code to initialize the page here
        Me.RightsSelector = Me.FindControl("RightsSelector")
        ' The declared fields are re-pointed at the controls found by ID, so the handlers below
        ' work on those instances.
        RightsList = Me.FindControl("RightsList")
        RightsList.EnableViewState = True
        ' On load, the list binds only when the query string has a non-empty tabindex and editing
        ' is off. Otherwise it binds after a RightsString set or a list command.
        If Request.QueryString("tabindex") <> "" And Not bAllowEdit Then BindData()
    End Sub

    Public Property AllowEdit() As Boolean
        Get
            Return bAllowEdit
        End Get
        Set(ByVal Value As Boolean)
            bAllowEdit = Value
        End Set
    End Property

    Public Sub BindData()
        RightsList.DataKeyField = "RightString"
        RightsList.DataSource = Me.OrgRights.Rights
        RightsList.DataBind()
    End Sub

    Private Sub btnEdit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnEdit.Click
        EditRow.Visible = True
        EditLinkRow.Visible = False
    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        EditRow.Visible = False
        EditLinkRow.Visible = True
    End Sub

    Private Sub RightsSelector_Selected(ByVal OrgTypeID As Integer, ByVal OrgRightID As Integer, ByVal OrgID As Integer, ByVal RightString As String) Handles RightsSelector.Selected
        Dim newrights As New OrgRights(RightsString)
        newrights.AddRight(RightString, Nothing)
        RightsString = newrights.RightsString
        RaiseEvent PermissionsChanged(Me, RightsString)
        BindData()
    End Sub

    Public Property RightsString() As String
        Get
            ' Returns Nothing until a value has been stored, since the value comes straight from
            ' ViewState.
            Return ViewState("RightsString")
        End Get
        Set(ByVal Value As String)
            ViewState("RightsString") = Value
            ' Every assignment rebinds the list, so callers see the new rights at once.
            BindData()
        End Set
    End Property

    Public ReadOnly Property OrgRights() As OrgRights
        Get
            ' A new OrgRights is built on every read, so changes made to the returned object are
            ' lost unless its RightsString is written back.
            Return New OrgRights(RightsString)
        End Get
    End Property

    ''' <summary>
    ''' As the default property, this can be reached as control(item) from a binding expression.
    ''' </summary>
    Default Public ReadOnly Property OrgTypeName(ByVal Item As Object) As String
        Get
            Dim t As New OrgRight
            ' A new OrgRight is tested against Item's runtime type, so an OrgRight item passes and
            ' an unrelated type, such as a String, gives an empty string. A Nothing item throws on
            ' GetType.
            If Item.GetType.IsInstanceOfType(t) Then Return CType(Item, OrgRight).OrgTypeName
            Return ""
        End Get
    End Property

    Public ReadOnly Property OrgName(ByVal Item As Object) As String
        Get
            Dim t As New OrgRight
            If Item.GetType.IsInstanceOfType(t) Then Return CType(Item, OrgRight).OrgName
            Return ""
        End Get
    End Property

    Public ReadOnly Property RightName(ByVal Item As Object) As String
        Get
            Dim t As New OrgRight
            If Item.GetType.IsInstanceOfType(t) Then Return CType(Item, OrgRight).RightName
            Return ""
        End Get
    End Property

    Private Sub RightsList_ItemCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataListCommandEventArgs) Handles RightsList.ItemCommand
        Dim intIndex As Integer
        Dim datakey As String
        Dim rights As OrgRights
        ' DataKeys is filled from the RightString field set in BindData, so the clicked item's
        ' index yields that row's right string.
        intIndex = CType(e.Item.ItemIndex, Integer)
        datakey = RightsList.DataKeys(intIndex)
        Select Case e.CommandName.ToLower
            Case "remove"
                rights = New OrgRights(RightsString)
                rights.RemoveRight(datakey)
                RightsString = rights.RightsString
                RaiseEvent PermissionsChanged(Me, RightsString)
        End Select
        ' The list is rebound after any command, including ones not matched above.
        BindData()
    End Sub
End Class
