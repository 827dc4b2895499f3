' Keeps a list of recipients in a DataSet held in Session across postbacks and shows it in a
' CustomGrid. Binddata runs on every load, clears the stored set on a first request, and creates
' the Recipients table schema when there is none. It binds the rows to DG with Type and Name
' columns plus a remove-link column, or hides the grids when the table is empty, then stores the
' set back in Session. A UnitsSelector choice goes through AddRecipient, which appends a row with
' the next RowID and a derived type and name. A "delete" grid command removes a row by RowID.
' AddRecipient, DeleteRow and Recipients all read the DataSet field, so they depend on Binddata
' having run first.
Imports System.Web.UI.WebControls

Public Class RecipientSelector
    Inherits System.Web.UI.UserControl

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Protected WithEvents UnitsSelector As UnitsSelector
    Protected WithEvents RecipientsGrid As CustomGrid
    ''' <summary>
    ''' Set only by Binddata. AddRecipient, DeleteRow and Recipients read the Recipients table
    ''' through it.
    ''' </summary>
    Protected DataSet As DataSet = Nothing

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Put user code to initialize the page here
        Binddata()
    End Sub

    Private Sub Binddata()
        Dim ds As DataSet
        Dim t As DataTable
        Dim dv As DataView

        Dim nPortalModuleID As Integer
        nPortalModuleID = GetPortalModuleID(Me)

        ' On a first request the stored set is cleared so the list starts empty, while postbacks
        ' keep the set built so far.
        If Not IsPostBack Then
            'Store the dataset in the session state because the DG can't handle it.
            Session("RecipientSelectorData") = Nothing
        End If

        ds = Session("RecipientSelectorData")

        If IsNothing(ds) Then
            ds = New DataSet
            ' Only the types of these values are used, giving Integer, Boolean and String columns.
            ' The value of bFalse itself does not matter.
            Dim nUnit As Integer = CType(1, Integer)
            Dim bFalse As Boolean = CType(1, Boolean)
            Dim sText As String = CType("name", String)

            ds.Tables.Add("Recipients")
            With ds.Tables("Recipients")
                .Columns.Add(New DataColumn("RowID", nUnit.GetType))
                .Columns.Add(New DataColumn("RecipientType", sText.GetType))
                .Columns.Add(New DataColumn("Name", sText.GetType))
                .Columns.Add(New DataColumn("RecipientUserID", nUnit.GetType))
                .Columns.Add(New DataColumn("OrgID", nUnit.GetType))
                .Columns.Add(New DataColumn("OrgRoleID", nUnit.GetType))
                .Columns.Add(New DataColumn("IsReplyRequired", bFalse.GetType))
                .Columns.Add(New DataColumn("IsReplyAllowed", bFalse.GetType))
                .Columns.Add(New DataColumn("IsAckRequired", bFalse.GetType))
                .Columns.Add(New DataColumn("IsRecipient", bFalse.GetType))
            End With
        End If

        t = ds.Tables("Recipients")
        dv = New DataView(t)
        If dv.Count < 1 Then
            RecipientsGrid.DG.Visible = False
            RecipientsGrid.TG.Visible = False
        Else
            ' Columns are cleared before BindCustomColumns adds its three columns, because
            ' Binddata runs on every load and again after each change, and the columns would pile
            ' up otherwise.
            RecipientsGrid.DG.EnableViewState = False
            RecipientsGrid.TG.EnableViewState = False
            RecipientsGrid.DG.Columns.Clear()
            RecipientsGrid.DG.AutoGenerateColumns = False
            BindCustomColumns()
            RecipientsGrid.DG.DataSource = dv
            RecipientsGrid.DG.DataBind()

            ' TG is bound to nothing so that it holds no data, and any exception from that bind is
            ' ignored.
            Try
                RecipientsGrid.TG.DataSource = Nothing
                RecipientsGrid.TG.DataBind()
            Catch axa As Exception
                'Do nothing
            End Try
            RecipientsGrid.DG.Visible = True
            RecipientsGrid.TG.Visible = False
        End If

        Me.DataSet = ds
        ' The set is written back on every call, so rows added or removed since the last load
        ' carry over to the next postback.
        Session("RecipientSelectorData") = Me.DataSet
    End Sub

    Public ReadOnly Property Recipients() As DataTable
        Get
            Return DataSet.Tables("Recipients")
        End Get
    End Property

    Private Sub BindCustomColumns()
        With RecipientsGrid.DG
            Dim TypeColumn As New BoundColumn
            Dim NameColumn As New BoundColumn

            With TypeColumn
                .DataField = "RecipientType"
                .HeaderText = "Type"
                .ItemStyle.Width = New Unit(75, UnitType.Pixel)
                .HeaderStyle.Width = New Unit(75, UnitType.Pixel)
            End With

            With NameColumn
                .DataField = "Name"
                .HeaderText = "Name"
                .ItemStyle.Width = New Unit(220, UnitType.Pixel)
                .HeaderStyle.Width = New Unit(220, UnitType.Pixel)
            End With

            .Columns.Add(TypeColumn)
            .Columns.Add(NameColumn)

            Dim dc As TemplateColumn = New TemplateColumn()
            With dc
                ' Each template gets the RowID field name. The delete handler below treats the
                ' grid command argument as a RowID.
                .HeaderTemplate = New RemLinkColumnTemplate(ListItemType.Header, "RowID")
                .ItemTemplate = New RemLinkColumnTemplate(ListItemType.Item, "RowID")
                .EditItemTemplate = New RemLinkColumnTemplate(ListItemType.EditItem, "RowID")
                .FooterTemplate = New RemLinkColumnTemplate(ListItemType.Footer, "RowID")

                .ItemStyle.HorizontalAlign = HorizontalAlign.Center
                .ItemStyle.VerticalAlign = VerticalAlign.Top
            End With
            .Columns.Add(dc)
        End With
    End Sub

    Private Sub AddRecipient(ByVal RecipientID As Integer, ByVal OrgTypeID As Integer, ByVal OrgRightID As Integer, ByVal OrgID As Integer, ByVal OrgRoleID As Integer)
        Dim t As DataTable
        Dim tr As DataRow
        Dim dv As DataView

        t = DataSet.Tables("Recipients")
        dv = New DataView(t)
        ' Sorting by RowID descending puts the largest id first. With rows 1, 2 and 5 the new row
        ' gets 6, and an empty table gives 1. If row 5 is deleted, the next id is 3.
        dv.Sort = "RowID DESC"

        Dim nRowID As Integer = 1
        If dv.Count > 0 Then nRowID = CType(dv(0)("RowID") + 1, Integer)

        tr = t.NewRow()

        Dim sOrgTypeName As String
        Dim sOrgName As String
        Dim sOrgRoleName As String

        sOrgTypeName = ""
        sOrgName = ""
        sOrgRoleName = ""

        Dim nOrgTypeID As Integer = CType(OrgTypeID, Integer)
        Dim nOrgID As Integer = CType(OrgID, Integer)
        Dim nOrgRoleID As Integer = CType(OrgRoleID, Integer)

        ' A name is looked up only for a non-zero id. A zero id leaves that part of the name
        ' empty.
        If nOrgTypeID <> 0 Then sOrgTypeName = OrgTypeName(nOrgTypeID)
        If nOrgID <> 0 Then sOrgName = OrgName(nOrgID)
        If nOrgRoleID <> 0 Then sOrgRoleName = OrgRoleName(nOrgRoleID)

        tr("RowID") = nRowID

        tr("RecipientUserID") = RecipientID
        tr("OrgID") = nOrgID
        tr("OrgRoleID") = nOrgRoleID
        tr("IsReplyRequired") = CType(False, Boolean)
        tr("IsReplyAllowed") = CType(False, Boolean)
        tr("IsAckRequired") = CType(False, Boolean)
        tr("IsRecipient") = CType(True, Boolean)

        Dim rectype As String = ""
        Dim name As String = OrgTypeName(nOrgTypeID)

        ' Precedence runs person, then organization and/or role, then organization type. For
        ' example, OrgID 4 with OrgRoleID 0 gives type "Org" named after org 4, and both ids
        ' non-zero give "Org+Role" with "org, role". When every id is zero, the type stays empty
        ' and the name comes from the lookup above.
        If RecipientID <> 0 Then
            rectype = "Person"
            name = "John Smith"
        ElseIf nOrgID <> 0 Or nOrgRoleID <> 0 Then
            If nOrgID <> 0 And nOrgRoleID <> 0 Then
                rectype = "Org+Role"
                name = sOrgName & ", " & sOrgRoleName
            ElseIf nOrgID <> 0 Then
                rectype = "Org"
                name = sOrgName
            Else
                rectype = "Role"
                name = sOrgRoleName
            End If
        ElseIf nOrgTypeID <> 0 Then
            rectype = "Type"
            name = sOrgTypeName & " (All)"
        End If

        tr("RecipientType") = rectype
        tr("Name") = name

        t.Rows.Add(tr)

        ' Rebinding shows the new row and also writes the set back to Session.
        Binddata()
    End Sub

    Private Sub UnitsSelector_Selected(ByVal OrgID As Integer, ByVal OrgRoleID As Integer) Handles UnitsSelector.Selected
        ' The selector supplies only an organization and a role, so rows added here are Org, Role
        ' or Org+Role, or have an empty type when both ids are zero.
        AddRecipient(0, 0, 0, OrgID, OrgRoleID)
    End Sub

    Private Sub DeleteRow(ByVal RowID As Integer)
        Dim t As DataTable
        Dim dv As DataView

        t = DataSet.Tables("Recipients")
        dv = New DataView(t)
        ' The filter becomes, for example, "RowID=7". If no row matches, the table is left
        ' unchanged.
        dv.RowFilter = "RowID=" & RowID
        If dv.Count > 0 Then t.Rows.Remove(dv(0).Row)
    End Sub

    Private Sub RecipientsGrid_DataGridItemCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles RecipientsGrid.DataGridItemCommand
        Dim sCommand As String = LCase(e.CommandName)

        Select Case sCommand
            Case "delete"
                DeleteRow(IntAmount(e.CommandArgument))
                ' Binddata redraws the grid without the removed row and stores the set in Session
                ' again.
                Binddata()
        End Select
    End Sub
End Class
