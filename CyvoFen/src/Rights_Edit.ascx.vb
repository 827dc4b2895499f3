' Lets a user pick one right of an org type and edit which roles hold it directly and which roles
' may infer it. BindData stores the type ID in ViewState, fills the Rights list from the cached
' RolesAndRights data set and calls BindRights. BindRights loads the selected right into the child
' RightsUpdater control and ticks role checkboxes from the cached link tables. The two update
' buttons compare the checkboxes with those tables, call add or remove procedures only where they
' differ, then refresh the cache and rebind. BindData must run before any postback handler, since
' they all read the type ID back from ViewState.
Imports System.Web.UI.WebControls

Partial Class Rights_Edit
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

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Put user code to initialize the page here
    End Sub

    ''' <summary>
    ''' Rebuilds the Rights list for one org type and reselects SelectedRight when it is nonzero.
    ''' bRefresh is handed to RolesAndRights so callers that just changed the database get fresh
    ''' tables. For ItemID 5 the filter is "OrgTypeID=5", sorted by Name.
    ''' </summary>
    Public Sub BindData(ByVal ItemID As Integer, Optional ByVal SelectedRight As Integer = 0, Optional ByVal bRefresh As Boolean = False)
        Me.OrgTypeID = ItemID

        Dim OrgTypeID As Integer = ItemID

        Dim ds As DataSet = PortalGlobals.RolesAndRights(bRefresh)
        Dim dt As DataTable = ds.Tables("OrgRightsView")
        Dim dv As New DataView(dt)
        dv.RowFilter = "OrgTypeID=" & OrgTypeID
        dv.Sort = "Name"

        Rights.Items.Clear()

        Dim dvr As DataRowView
        For Each dvr In dv
            Rights.Items.Add(New ListItem(DataUtil.DBStr(dvr("Name")), dvr("OrgRightID")))
        Next

        If SelectedRight <> 0 Then
            ' FindByValue matches on the item's string value; when no item matches, no right ends
            ' up selected and BindRights hides the editing panels.
            Rights.SelectedIndex = Rights.Items.IndexOf(Rights.Items.FindByValue(SelectedRight))
        End If

        BindRights()
    End Sub

    ''' <summary>
    ''' Returning Nothing from an Integer property gives 0, and callers treat 0 as no right
    ''' selected.
    ''' </summary>
    Private ReadOnly Property CurrentRightID() As Integer
        Get
            If Rights.SelectedIndex = -1 Then Return Nothing
            Return CInt(Rights.SelectedItem.Value)
        End Get
    End Property

    ''' <summary>
    ''' Shows the selected right's details and role assignments, or hides all three panels when
    ''' nothing is selected. Each role of the current org type becomes a checkbox, ticked when
    ''' OrgRoleRightsView has a row for this right and that role.
    ''' </summary>
    Private Sub BindRights()
        Dim OrgTypeID As Integer = Me.OrgTypeID
        Dim OrgRightID = CurrentRightID

        RoleRights.Items.Clear()
        RoleInferredRights.Items.Clear()
        If OrgRightID = 0 Then
            RoleRightsPanel.Visible = False
            RoleInferredRightsPanel.Visible = False
            RightsUpdater.Visible = False
            Return
        End If

        ' The child editor is loaded first because IsInferrable below reads the checkbox that
        ' EditRight sets from the right's row.
        RightsUpdater.EditRight(OrgRightID, Me.OrgTypeID)
        RightsUpdater.Visible = True

        Dim ds As DataSet = PortalGlobals.RolesAndRights(False)
        Dim dt As DataTable
        Dim dv As DataView

        'Assign the roles
        dt = ds.Tables("OrgRolesView")
        dv = New DataView(dt)
        dv.RowFilter = "OrgTypeID=" & OrgTypeID
        dt = ds.Tables("OrgRoleRightsView")
        Dim dvRights As New DataView(dt)
        RoleRights.Items.Clear()
        RoleInferredRights.Items.Clear()
        Dim dvr As DataRowView
        For Each dvr In dv
            Dim OrgRoleID = CInt(dvr("OrgRoleID"))
            Dim li As New ListItem(DataUtil.DBStr(dvr("Name")), OrgRoleID)
            ' One DataView is reused and only its filter changes per role; right 7 and role 3 give
            ' "OrgRightID=7 and OrgRoleID=3", and any matching row means the role already holds
            ' the right.
            dvRights.RowFilter = "OrgRightID=" & OrgRightID & " and OrgRoleID=" & OrgRoleID
            li.Selected = dvRights.Count > 0
            RoleRights.Items.Add(li)
        Next

        ' Inferred candidates come from other org types reached through OrgMembersType, not from
        ' this type's own roles, and each is ticked when OrgRoleInferredRightsView links it to
        ' this right.
        If RightsUpdater.IsInferrable Then
            'List of summaries indicating which roles can grant the current right
            Dim ListOfRoles As New Collection
            'Tricky fix to bug 266.  We should be reporting sp_OrgRoleRight_Add()
            'procedure as failing due to the "Recursion level limit exceeded"
            Dim _level As Integer = 0

            AddRolesThatCanInferThisRight(ds, OrgTypeID, ListOfRoles, _level)

            dt = ds.Tables("OrgRoleInferredRightsView")
            dv = New DataView(dt)
            Dim Summary As RoleSummary
            For Each Summary In ListOfRoles
                Dim OrgRoleID As Integer = Summary.OrgRoleID
                Dim li As New ListItem(Summary.LongName, OrgRoleID)
                dv.RowFilter = "OrgRightID=" & OrgRightID & " and OrgRoleID=" & OrgRoleID
                li.Selected = dv.Count > 0
                RoleInferredRights.Items.Add(li)
            Next
            RoleInferredRightsPanel.Visible = True
        Else
            RoleInferredRightsPanel.Visible = False
        End If

        RoleRightsPanel.Visible = True
    End Sub

    ''' <summary>
    ''' Walks from OrgTypeID to every type whose OrgMembersType equals it, adds all roles of those
    ''' types to Roles keyed by role ID, then repeats from each such type. _level is ByRef, so one
    ''' counter is shared by the whole walk: it rises once per type visited and recursion stops once
    ''' it reaches 100, even if the type links loop back. With types B and C both pointing at A,
    ''' visiting B makes it 1 before B's own walk, and C continues from whatever count B's walk
    ''' left.
    ''' </summary>
    Private Sub AddRolesThatCanInferThisRight(ByVal ds As DataSet, ByVal OrgTypeID As Integer, ByVal Roles As Collection, ByRef _level As Integer)
        Dim dv As New DataView(ds.Tables("OrgTypesView"))
        dv.RowFilter = "OrgMembersType=" & OrgTypeID

        For Each dvr As DataRowView In dv
            Dim _OrgTypeID As Integer = dvr("OrgTypeID")
            Dim dv2 As New DataView(ds.Tables("OrgRolesView"))
            dv2.RowFilter = "OrgTypeID=" & _OrgTypeID
            For Each dvr2 As DataRowView In dv2
                Try
                    Dim s As New RoleSummary()
                    s.OrgRoleID = CInt(dvr2("OrgRoleID"))
                    s.Name = CStr(dvr2("Name"))
                    s.LongName = dvr2("Name") & " [" & dvr2("OrgTypeName") & "]"
                    ' Collection.Add throws when the key is already present, so the empty Catch
                    ' skips a role reached along a second path and keeps its first summary.
                    Roles.Add(s, s.OrgRoleID)
                Catch ex As Exception ' += bugfix 968, fail silently 205 += bugfix 1581
                End Try
            Next
            _level += 1
            If _level < 100 Then AddRolesThatCanInferThisRight(ds, _OrgTypeID, Roles, _level)
        Next

    End Sub

    Private Class RoleSummary
        Public OrgRoleID As Integer
        Public Name As String
        Public LongName As String
    End Class

    ''' <summary>
    ''' Held in ViewState under "OTID" so it survives postbacks; before BindData has set it, CInt of
    ''' the missing entry yields 0.
    ''' </summary>
    Private Property OrgTypeID() As Integer
        Get
            Return CInt(ViewState("OTID"))
        End Get
        Set(ByVal Value As Integer)
            ViewState("OTID") = Value
        End Set
    End Property

    Private Sub Rights_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Rights.SelectedIndexChanged
        BindRights()
    End Sub

    Private Sub btnAddRights_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAddRights.Click
        ' Passing 0 puts the child editor in add mode for the current org type.
        RightsUpdater.EditRight(0, OrgTypeID)
        RightsUpdater.Visible = True
    End Sub

    Private Sub btnUpdateRolesWithRight_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnUpdateRolesWithRight.Click
        Dim OrgRightID As Integer = CurrentRightID
        Dim ds As DataSet = PortalGlobals.RolesAndRights(False)
        Dim dt As DataTable = ds.Tables("OrgRoleRightsView")
        Dim dv As New DataView(dt)

        Dim bError As Boolean = False

        Dim li As ListItem
        For Each li In RoleRights.Items
            Dim OrgRoleID As Integer = CInt(li.Value)
            dv.RowFilter = "OrgRightID = " & OrgRightID & " and OrgRoleID=" & OrgRoleID
            Dim sp As New StoredProcEx()
            sp.AddSQLParameter("@OrgRoleID", OrgRoleID, ParameterDirection.Input)
            sp.AddSQLParameter("@OrgRightID", OrgRightID, ParameterDirection.Input)
            Try
                If dv.Count > 0 Then
                    If Not li.Selected Then
                        sp.Exec("sp_OrgRoleRight_Remove", "")
                    End If
                Else
                    If li.Selected Then
                        sp.Exec("sp_OrgRoleRight_Add", "")
                    End If
                End If
            Catch ex As Exception
                ' A failed call only sets the flag, so the remaining roles are still processed and
                ' one alert covers every failure.
                bError = True
            End Try
        Next
        ' Reloading the cache after all calls lets BindData show the database state, and passing
        ' OrgRightID reselects the same right.
        ds = PortalGlobals.RolesAndRights(True)
        If bError Then
            AddJavascriptAlert(Page, "Errors were encountered while updating the roles")
        End If
        BindData(OrgTypeID, OrgRightID)
    End Sub

    ''' <summary>
    ''' Same comparison as the direct update, applied to the inferred list against
    ''' OrgRoleInferredRightsView with the inferred add and remove procedures.
    ''' </summary>
    Private Sub btnUpdateRolesWithInferredRight_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnUpdateRolesWithInferredRight.Click
        Dim OrgRightID As Integer = CurrentRightID
        Dim ds As DataSet = PortalGlobals.RolesAndRights(False)
        Dim dt As DataTable = ds.Tables("OrgRoleInferredRightsView")
        Dim dv As New DataView(dt)

        Dim bError As Boolean = False

        Dim li As ListItem
        For Each li In RoleInferredRights.Items
            Dim OrgRoleID As Integer = CInt(li.Value)
            dv.RowFilter = "OrgRightID = " & OrgRightID & " and OrgRoleID=" & OrgRoleID
            Dim sp As New StoredProcEx()
            sp.AddSQLParameter("@OrgRoleID", OrgRoleID, ParameterDirection.Input)
            sp.AddSQLParameter("@OrgRightID", OrgRightID, ParameterDirection.Input)
            Try
                If dv.Count > 0 Then
                    If Not li.Selected Then
                        sp.Exec("sp_OrgRoleInferredRight_Remove", "")
                    End If
                Else
                    If li.Selected Then
                        sp.Exec("sp_OrgRoleInferredRight_Add", "")
                    End If
                End If
            Catch ex As Exception
                bError = True
            End Try
        Next
        ds = PortalGlobals.RolesAndRights(True)
        If bError Then
            AddJavascriptAlert(Page, "Errors were encountered while updating the roles")
        End If
        BindData(OrgTypeID, OrgRightID)
    End Sub

    ''' <summary>
    ''' The cache is refreshed because the child just wrote to the database; the ID it passes back
    ''' selects the new or updated right in the rebuilt list.
    ''' </summary>
    Private Sub RightsUpdater_Updated(ByVal sender As Object, ByVal OrgRightID As Integer) Handles RightsUpdater.Updated
        BindData(OrgTypeID, OrgRightID, True)
    End Sub

    ''' <summary>
    ''' The list is rebuilt from a refreshed cache after the child's delete.
    ''' </summary>
    Private Sub RightsUpdater_Deleted(ByVal sender As Object, ByVal OrgRightID As Integer) Handles RightsUpdater.Deleted
        BindData(OrgTypeID, OrgRightID, True)
    End Sub

End Class
