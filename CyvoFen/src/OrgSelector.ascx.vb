' Shows four linked drop-down lists (organization type, right, role and organization) filled from
' the shared RolesAndRights dataset, and raises Selected with a composed right string when the
' select button is clicked. The type list is filled once on the first request. The right, role and
' organization lists are then refilled, each filtered by the type that OrgTypeID reads back from
' the type list. Changing the type posts back and refills the dependent lists. The ID properties
' turn the current selections into integers, with 0 meaning nothing chosen, and the visibility
' properties let a host page hide individual cells.
Option Strict Off
Option Explicit On

Imports System.Web.UI
Imports System.Web.UI.WebControls

Public Class OrgSelector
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

    ''' <summary>
    ''' Carries the chosen type, right and organization IDs together with the right string built in
    ''' btnSelect_Click.
    ''' </summary>
    Public Event Selected(ByVal OrgTypeID As Integer, ByVal OrgRightID As Integer, ByVal OrgID As Integer, ByVal RightString As String)

    ''' <summary>
    ''' On the first request the lists are filled with no preselection; later requests keep their
    ''' items through postback state.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'These controls will normally be bound to a dataset by the page that includes this control
        'but, if we need to, we can bind once the first time also
        If Not IsPostBack Then BindData()
    End Sub

    Public Sub UnbindData()
        OrgTypes.Items.Clear()
        Rights.Items.Clear()
        Roles.Items.Clear()
        Orgs.Items.Clear()
    End Sub

    ''' <summary>
    ''' On the first request the type list is built and the given selections are applied. On
    ''' postback the arguments are ignored and each dependent list is reset to its leading entry for
    ''' the type now selected. The type list must be filled and selected first, because BindRights,
    ''' BindRoles and BindOrgs all filter through OrgTypeID.
    ''' </summary>
    Public Sub BindData(Optional ByVal SelectedOrgType As Integer = 0, Optional ByVal SelectedRight As Integer = 0, Optional ByVal SelectedOrg As Integer = 0, Optional ByVal SelectedRole As Integer = 0)
        If Not IsPostBack Then
            'bind the org types
            Dim Data As DataSet = PortalGlobals.RolesAndRights
            Dim OrgTypesView As DataView
            With Data.Tables("OrgTypesView")
                OrgTypesView = New DataView(Data.Tables("OrgTypesView"))
                OrgTypesView.Sort = "Name"
                OrgTypesView.RowFilter = "Deleted=0"
            End With
            OrgTypes.Items.Clear()
            ' The blank entry with value 0 stands for no type. The three fixed entries are
            ' pseudo-types that btnSelect_Click turns into fixed right strings, not into
            ' type:org:right triples.
            OrgTypes.Items.Add(New ListItem("", 0))
            OrgTypes.Items.Add(New ListItem("Everyone", OrgRight.RIGHT_EVERYONE))
            OrgTypes.Items.Add(New ListItem("Authenticated", OrgRight.RIGHT_AUTHENTICATED))
            OrgTypes.Items.Add(New ListItem("Unauthenticated", OrgRight.RIGHT_UNAUTHENTICATED))
            For Each OrgTypeView As DataRowView In OrgTypesView
                OrgTypes.Items.Add(New ListItem(DBStr(OrgTypeView("Name")), OrgTypeView("OrgTypeID")))
            Next
            OrgTypes.SelectedIndex = 0
            If SelectedOrgType <> 0 Then
                ' If the value is not in the list, FindByValue gives Nothing and IndexOf gives -1.
                ' That clears the selection, so OrgTypeID then reads 0.
                OrgTypes.SelectedIndex = OrgTypes.Items.IndexOf(OrgTypes.Items.FindByValue(SelectedOrgType))
            End If
            ' The select button is shown only while some type, real or pseudo, is selected.
            ButtonCell.Visible = Not OrgTypeID = 0

            BindRights(SelectedRight)
            BindRoles(SelectedRole)
            BindOrgs(SelectedOrg)
        Else
            BindRights(0)
            BindRoles(0)
            BindOrgs(0)
            ButtonCell.Visible = Not OrgTypeID = 0
        End If
    End Sub

    ''' <summary>
    ''' Fills the rights list for the selected type, then puts a value-0 entry at the top. That
    ''' entry reads "Any" when a type is chosen and is blank otherwise.
    ''' </summary>
    Private Sub BindRights(ByVal SelectedRightID As Integer)
        Dim Data As DataSet = PortalGlobals.RolesAndRights
        Dim RightsView As DataView
        With Data.Tables("OrgRightsView")
            RightsView = New DataView(Data.Tables("OrgRightsView"))
            RightsView.Sort = "Name"
            RightsView.RowFilter = "OrgTypeID=" & OrgTypeID
        End With

        Rights.Items.Clear()
        Dim RightView As DataRowView
        For Each RightView In RightsView
            Rights.Items.Add(New ListItem(DBStr(RightView("Name")), RightView("OrgRightID")))
        Next

        Dim Name As String = ""
        If OrgTypeID <> 0 Then Name = "Any"
        ' The entry is inserted after the loop so it stays first even though the view is sorted by
        ' name.
        Rights.Items.Insert(0, New ListItem(Name, 0))

        Rights.SelectedIndex = 0
        If SelectedRightID <> 0 Then
            Rights.SelectedIndex = Rights.Items.IndexOf(Rights.Items.FindByValue(SelectedRightID))
        End If
        ' The list is enabled only for real types with positive IDs, so choosing a pseudo-type
        ' such as Everyone disables it.
        Rights.Enabled = 0 < OrgTypeID
    End Sub

    ''' <summary>
    ''' Works the same way as BindRights, but over OrgRolesView. Its leading value-0 entry reads
    ''' "Any authorized role".
    ''' </summary>
    Private Sub BindRoles(ByVal SelectedRoleID As Integer)
        Dim Data As DataSet = PortalGlobals.RolesAndRights
        Dim RolesView As DataView
        With Data.Tables("OrgRolesView")
            RolesView = New DataView(Data.Tables("OrgRolesView"))
            RolesView.Sort = "Name"
            RolesView.RowFilter = "OrgTypeID=" & OrgTypeID
        End With

        Roles.Items.Clear()
        Dim RoleView As DataRowView
        For Each RoleView In RolesView
            Roles.Items.Add(New ListItem(DBStr(RoleView("Name")), RoleView("OrgRoleID")))
        Next

        Dim Name As String = ""
        If OrgTypeID <> 0 Then Name = "Any authorized role"
        Roles.Items.Insert(0, New ListItem(Name, 0))

        Roles.SelectedIndex = 0
        If SelectedRoleID <> 0 Then
            Roles.SelectedIndex = Roles.Items.IndexOf(Roles.Items.FindByValue(SelectedRoleID))
        End If
        Roles.Enabled = 0 < OrgTypeID
    End Sub


    ''' <summary>
    ''' Works the same way as BindRights, but it also skips organizations marked deleted. Its
    ''' leading entry names the type: for example, a type named Club gives "Any Club".
    ''' </summary>
    Private Sub BindOrgs(ByVal SelectedOrgID As Integer)
        Dim Data As DataSet = PortalGlobals.RolesAndRights
        Dim OrgsView As DataView
        With Data.Tables("OrgsView")
            OrgsView = New DataView(Data.Tables("OrgsView"))
            OrgsView.Sort = "Name"
            OrgsView.RowFilter = "Deleted=0 and OrgTypeID=" & OrgTypeID
        End With

        Orgs.Items.Clear()
        Dim OrgView As DataRowView
        For Each OrgView In OrgsView
            Orgs.Items.Add(New ListItem(DBStr(OrgView("Name")), OrgView("OrgID")))
        Next

        Dim Name As String = ""
        If OrgTypeID <> 0 Then Name = "Any " & OrgTypeName(OrgTypeID)
        Orgs.Items.Insert(0, New ListItem(Name, 0))

        Orgs.SelectedIndex = 0
        Orgs.SelectedIndex = 0
        If SelectedOrgID <> 0 Then
            Orgs.SelectedIndex = Orgs.Items.IndexOf(Orgs.Items.FindByValue(SelectedOrgID))
        End If
        Orgs.Enabled = 0 < OrgTypeID
    End Sub

    Private Sub btnSelect_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSelect.Click
        Dim RightString As String = ""
        ' Negative type IDs are the pseudo-types. A negative value other than -2, -3 or -4 leaves
        ' RightString empty.
        If OrgTypeID < 0 Then
            Select Case OrgTypeID
                Case -2
                    RightString = OrgRight.RightString_Everyone()
                Case -3
                    RightString = OrgRight.RightString_Authenticated()
                Case -4
                    RightString = OrgRight.RightString_Unauthenticated()
            End Select
        Else
            ' For a real type, the string joins type, organization and right with colons. For
            ' example, type 5, organization 12 and right 3 give "5:12:3", while leaving both on
            ' their "Any" entries gives "5:0:0".
            RightString = OrgTypeID & ":" & OrgID & ":" & OrgRightID
        End If
        RaiseEvent Selected(OrgTypeID, OrgRightID, OrgID, RightString)
    End Sub

    Public ReadOnly Property OrgTypeID() As Integer
        Get
            ' Returns 0 when nothing is selected. Otherwise the string value is converted to an
            ' integer by late binding, which Option Strict Off allows.
            If OrgTypes.SelectedIndex = -1 Then Return 0
            Return OrgTypes.SelectedItem.Value
        End Get
    End Property

    Public ReadOnly Property OrgRightID() As Integer
        Get
            If Rights.SelectedIndex = -1 Then Return 0
            Return Rights.SelectedItem.Value
        End Get
    End Property

    Public ReadOnly Property OrgRoleID() As Integer
        Get
            If Roles.SelectedIndex = -1 Then Return 0
            Return Roles.SelectedItem.Value
        End Get
    End Property

    Public ReadOnly Property OrgID() As Integer
        Get
            If Orgs.SelectedIndex = -1 Then Return 0
            Return Orgs.SelectedItem.Value
        End Get
    End Property

    Private Sub OrgTypes_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OrgTypes.SelectedIndexChanged
        ' Refills the dependent lists for the new type, since on postback BindData resets them to
        ' their leading entries.
        BindData()
    End Sub

    Private Sub Rights_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Rights.SelectedIndexChanged
    End Sub

    Private Sub Orgs_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Orgs.SelectedIndexChanged
    End Sub

    ''' <summary>
    ''' These visibility properties only show or hide the containing cells. The lists keep their
    ''' items, and the ID properties still report their selections.
    ''' </summary>
    Public Property OrgTypesVisible() As Boolean
        Get
            Return OrgTypeCell.Visible
        End Get
        Set(ByVal Value As Boolean)
            OrgTypeCell.Visible = Value
        End Set
    End Property

    Public Property RightsVisible() As Boolean
        Get
            Return OrgRightCell.Visible
        End Get
        Set(ByVal Value As Boolean)
            OrgRightCell.Visible = Value
        End Set
    End Property

    Public Property OrgsVisible() As Boolean
        Get
            Return OrgCell.Visible
        End Get
        Set(ByVal Value As Boolean)
            OrgCell.Visible = Value
        End Set
    End Property

    Public Property RolesVisible() As Boolean
        Get
            Return OrgRoleCell.Visible
        End Get
        Set(ByVal Value As Boolean)
            OrgRoleCell.Visible = Value
        End Set
    End Property

    Public Property ButtonCellVisible() As Boolean
        Get
            Return ButtonCell.Visible
        End Get
        Set(ByVal Value As Boolean)
            ButtonCell.Visible = Value
        End Set
    End Property


End Class
