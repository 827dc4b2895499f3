''' <summary>
''' The organisation tab of the organisation manager: one organisation's name, code and description,
''' for a unit also its row in the CyvoFen database's Dim_Unit, and the organisations it contains
''' (of its type's contained type), whose units' district and region follow. Changed is raised after
''' an update or a change of the contained organisations, Deleted after a delete; an ID of 0 hides it.
''' </summary>
Public Class OrgUnit_Mgr
    Inherits System.Web.UI.UserControl

    Protected OrgName As System.Web.UI.WebControls.TextBox
    Protected Code As System.Web.UI.WebControls.TextBox
    Protected Description As System.Web.UI.WebControls.TextBox
    Protected UnitPanel As System.Web.UI.WebControls.Panel
    Protected ShortName As System.Web.UI.WebControls.TextBox
    Protected CompDate As System.Web.UI.WebControls.TextBox
    Protected CloseDate As System.Web.UI.WebControls.TextBox
    Protected CompanyCode As System.Web.UI.WebControls.TextBox
    Protected MemberOrgsPanel As System.Web.UI.WebControls.Panel
    Protected MemberOrgs As System.Web.UI.WebControls.ListBox
    Protected NewMemberOrg As System.Web.UI.WebControls.DropDownList
    Protected WithEvents btnUpdate As System.Web.UI.WebControls.Button
    Protected WithEvents btnDelete As System.Web.UI.WebControls.LinkButton
    Protected WithEvents btnAddMemberOrg As System.Web.UI.WebControls.LinkButton
    Protected WithEvents btnRemoveMemberOrg As System.Web.UI.WebControls.LinkButton

    Public Event Changed(ByVal sender As Object, ByVal OrgID As Integer)
    Public Event Deleted(ByVal sender As Object, ByVal OrgID As Integer)

    ''' <summary>
    ''' Kept in ViewState for the button handlers of the next postback.
    ''' </summary>
    Public Property OrgID() As Integer
        Get
            ' CInt of an empty ViewState entry gives 0, so before the first BindData the handlers
            ' see OrgID 0.
            Return CInt(ViewState("OrgID"))
        End Get
        Set(ByVal Value As Integer)
            ViewState("OrgID") = Value
        End Set
    End Property

    ''' <summary>
    ''' BindData sets this so that btnUpdate and btnDelete know on postback whether to touch the
    ''' Dim_Unit row without reading the organisation type again; an empty entry reads as False.
    ''' </summary>
    Private Property IsUnit() As Boolean
        Get
            Return CBool(ViewState("IsUnit"))
        End Get
        Set(ByVal Value As Boolean)
            ViewState("IsUnit") = Value
        End Set
    End Property

    Public Sub BindData(ByVal ItemID As Integer)
        ' OrgID is stored before the lookup, so it holds ItemID even when the control ends up
        ' hidden.
        OrgID = ItemID
        Dim ds As DataSet = PortalGlobals.RolesAndRights(False)
        ' The filter compares numbers, e.g. ItemID 12 gives "OrgID=12"; only current rows count.
        Dim orgs As New DataView(ds.Tables("OrgsView"), "OrgID=" & ItemID, "", DataViewRowState.CurrentRows)
        Me.Visible = orgs.Count > 0
        ' An unknown organisation leaves the text boxes and lists as they were and only hides the
        ' control.
        If orgs.Count = 0 Then Exit Sub

        OrgName.Text = DBStr(orgs(0)("Name"))
        Code.Text = DBStr(orgs(0)("OrgCode"))
        Description.Text = DBStr(orgs(0)("Description"))
        Dim types As New DataView(ds.Tables("OrgTypesView"), "OrgTypeID=" & DBInt(orgs(0)("OrgTypeID")), "", DataViewRowState.CurrentRows)
        ' The type code is compared without regard to case (the True argument) with the code of
        ' the operational-unit type.
        IsUnit = String.Compare(DBStr(types(0)("OrgTypeCode")), OrgTypeCodeFromConstant(ORGTYPE_OPERATIONAL_UNIT), True) = 0
        UnitPanel.Visible = IsUnit
        ' The Dim_Unit row shares its key with the OrgID; when there is no such row, the four unit
        ' boxes are not cleared and keep their earlier text.
        Dim units As New DataView(ds.Tables("Dim_Unit"), "Unit_Key=" & ItemID, "", DataViewRowState.CurrentRows)
        If units.Count > 0 Then
            ShortName.Text = DBStr(units(0)("Unit_Shortname"))
            CompDate.Text = DateText(units(0)("Unit_Comp_Date"))
            CloseDate.Text = DateText(units(0)("Unit_Close_Date"))
            CompanyCode.Text = DBStr(units(0)("CompanyCode"))
        End If

        ' OrgMembersType is the OrgTypeID of the organisations this type may contain; 0 hides the
        ' panel, but both lists are still filled.
        Dim memberType As Integer = DBInt(types(0)("OrgMembersType"))
        MemberOrgsPanel.Visible = memberType <> 0
        MemberOrgs.Items.Clear()
        ' Rows are sorted by ChildOrgCode; each item shows the member's name and carries its
        ' MemberOrgID as text.
        For Each member As DataRowView In New DataView(ds.Tables("OrgMemberOrgsView"), "OrgID=" & ItemID, "ChildOrgCode", DataViewRowState.CurrentRows)
            MemberOrgs.Items.Add(New ListItem(modUtil.OrgName(DBInt(member("MemberOrgID"))), DBStr(member("MemberOrgID"))))
        Next
        NewMemberOrg.Items.Clear()
        ' Only organisations that are not deleted and are of the contained type are offered, by
        ' name; with memberType 0 the filter becomes "OrgTypeID=0".
        For Each org As DataRowView In New DataView(ds.Tables("OrgsView"), "Deleted=0 and OrgTypeID=" & memberType, "Name", DataViewRowState.CurrentRows)
            ' FindByValue compares text, so both sides go through DBStr; organisations already
            ' contained are left out of the drop-down.
            If IsNothing(MemberOrgs.Items.FindByValue(DBStr(org("OrgID")))) Then NewMemberOrg.Items.Add(New ListItem(DBStr(org("Name")), DBStr(org("OrgID"))))
        Next
    End Sub

    Private Shared Function DateText(ByVal Value As Object) As String
        ' Dates are shown as a four-digit year, month and day; anything else, DBNull included,
        ' goes through DBStr.
        If IsDate(Value) Then Return CDate(Value).ToString("yyyy-MM-dd")
        Return DBStr(Value)
    End Function

    Private Sub btnUpdate_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnUpdate.Click
        UpdateOrganization(OrgID, Trim(OrgName.Text), Trim(Description.Text), Code.Text)
        ' The unit gets the trimmed code, description and date texts as typed, and CompanyCode
        ' converted by DBInt.
        If IsUnit Then UpdateUnit(OrgID, Trim(Code.Text), Trim(ShortName.Text), Trim(Description.Text), Trim(CompDate.Text), DBInt(CompanyCode.Text), Trim(CloseDate.Text))
        RaiseEvent Changed(Me, OrgID)
    End Sub

    ''' <summary>
    ''' The units below the organisation lose it as their district or region.
    ''' </summary>
    Private Sub btnDelete_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnDelete.Click
        ' The units below the organisation are read before it is deleted, so that each of them can
        ' have its district and region set again afterwards.
        Dim units As Collection = GetOrgUnits(OrgID)
        DeleteOrganization(OrgID)
        If IsUnit Then DeleteUnit(OrgID)
        For Each unit As String In units
            ' The collection holds the unit IDs as strings, hence the CInt.
            UpdateUnitDistrictRegion(CInt(unit))
        Next
        RaiseEvent Deleted(Me, OrgID)
    End Sub

    Private Sub btnAddMemberOrg_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnAddMemberOrg.Click
        ' SelectedIndex is -1 when nothing is chosen or the list is empty; then nothing changes
        ' and Changed is not raised.
        If NewMemberOrg.SelectedIndex = -1 Then Exit Sub
        ChangeMemberOrg("sp_OrgMemberOrg_Add", CInt(NewMemberOrg.SelectedValue))
    End Sub

    Private Sub btnRemoveMemberOrg_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnRemoveMemberOrg.Click
        If MemberOrgs.SelectedIndex = -1 Then Exit Sub
        ChangeMemberOrg("sp_OrgMemberOrg_Remove", CInt(MemberOrgs.SelectedValue))
    End Sub

    ''' <summary>
    ''' Adds or removes the contained organisation, then sets the district and region of the units
    ''' at or below it.
    ''' </summary>
    Private Sub ChangeMemberOrg(ByVal Procedure As String, ByVal MemberOrgID As Integer)
        Dim proc As New StoredProcEx
        proc.AddSQLParameter("@OrgID", OrgID, ParameterDirection.Input)
        proc.AddSQLParameter("@MemberOrgID", MemberOrgID, ParameterDirection.Input)
        Try
            proc.Exec(Procedure)
            ' This runs only if the procedure succeeded, because a failure jumps to the Catch.
            UpdateUnitDistrictRegion(MemberOrgID)
        Catch ex As Exception
            ' Any failure of the procedure or of the district update is reported in the browser
            ' and not thrown.
            AddJavascriptAlert(Page, "Changing the member organizations failed")
        End Try
        ' The exception is caught, so the close is reached on failure too.
        DataUtil.SafeClose(proc)
        ' Changed is raised whether or not the change worked, so the listener can rebind either
        ' way.
        RaiseEvent Changed(Me, OrgID)
    End Sub

End Class
