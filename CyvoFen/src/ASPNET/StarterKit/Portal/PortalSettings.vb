Imports System.Data.SqlClient

Namespace ASPNET.StarterKit.Portal

    ''' <summary>
    ''' The portal as one request sees it: the portal, its tabs in order and the active tab with its
    ''' modules. Global builds one per request from the tabindex and tabid query values.
    ''' </summary>
    Public Class PortalSettings

        Public PortalId As Integer
        Public PortalName As String = ""
        Public PortalImage As String = ""
        ''' <summary>
        ''' Every tab of the portal as TabStripDetails, in tab order; hidden ones included.
        ''' </summary>
        Public DesktopTabs As New ArrayList
        Public ActiveTab As New TabSettings

        ''' <summary>
        ''' The active tab is the one with TabId; when no tab has it, the one at TabIndex, else the
        ''' first. ActiveTab.TabIndex is the active tab's position in DesktopTabs.
        ''' </summary>
        Public Sub New(ByVal tabIndex As Integer, ByVal tabId As Integer)
            Dim portal As DataTable = PortalData.GetTable("select PortalID, PortalName, PortalImage from Portals order by PortalID")
            If portal.Rows.Count = 0 Then Return
            PortalId = DBInt(portal.Rows(0)("PortalID"))
            PortalName = DBStr(portal.Rows(0)("PortalName"))
            PortalImage = DBStr(portal.Rows(0)("PortalImage"))

            Dim active As Integer = -1
            For Each row As DataRow In PortalData.GetTable("select TabID, TabName, TabOrder, AuthorizedRoles, AccessRights from Tabs where PortalID = @PortalID order by TabOrder, TabID", "@PortalID", PortalId).Rows
                Dim tab As New TabStripDetails
                tab.TabId = DBInt(row("TabID"))
                tab.TabName = DBStr(row("TabName"))
                tab.TabOrder = DBInt(row("TabOrder"))
                tab.AuthorizedRoles = DBStr(row("AuthorizedRoles"))
                tab.AccessRights = DBStr(row("AccessRights"))
                If tab.TabId = tabId Then active = DesktopTabs.Count
                DesktopTabs.Add(tab)
            Next
            If active < 0 Then active = If(tabIndex >= 0 And tabIndex < DesktopTabs.Count, tabIndex, 0)
            If DesktopTabs.Count = 0 Then Return

            Dim current As TabStripDetails = CType(DesktopTabs(active), TabStripDetails)
            ActiveTab.TabIndex = active
            ActiveTab.TabId = current.TabId
            ActiveTab.AuthorizedRoles = current.AuthorizedRoles
            ActiveTab.AccessRights = current.AccessRights

            For Each row As DataRow In PortalData.GetTable("select m.ModuleID, m.ModuleDefID, m.ModuleOrder, m.PaneName, m.ModuleTitle, m.AuthorizedEditRoles, m.CacheTime, m.ShowMobile, m.AccessRights, m.IsFrame, d.DesktopSrc " &
                    "from Modules m inner join ModuleDefinitions d on d.ModuleDefID = m.ModuleDefID where m.TabID = @TabID order by m.ModuleOrder, m.ModuleID", "@TabID", current.TabId).Rows
                Dim m As New ModuleSettings
                m.ModuleId = DBInt(row("ModuleID"))
                m.ModuleDefID = DBInt(row("ModuleDefID"))
                m.ModuleOrder = DBInt(row("ModuleOrder"))
                m.PaneName = DBStr(row("PaneName"))
                m.ModuleTitle = DBStr(row("ModuleTitle"))
                m.AuthorizedEditRoles = DBStr(row("AuthorizedEditRoles"))
                m.CacheTime = DBInt(row("CacheTime"))
                m.ShowMobile = DBBool(row("ShowMobile"))
                m.AuthorizedAccessRights = DBStr(row("AccessRights"))
                m.IsFrame = DBBool(row("IsFrame"))
                m.DesktopSrc = DBStr(row("DesktopSrc"))
                ActiveTab.Modules.Add(m)
            Next
        End Sub

    End Class

    ''' <summary>
    ''' One tab of the tab strip.
    ''' </summary>
    Public Class TabStripDetails
        Public Property TabId As Integer
        Public Property TabName As String = ""
        Public Property TabOrder As Integer
        ''' <summary>
        ''' Roles that see the tab, each followed by ";"; "All Users" is everyone.
        ''' </summary>
        Public Property AuthorizedRoles As String = ""
        ''' <summary>
        ''' Organisation rights that also show the tab ("type:org:right;...").
        ''' </summary>
        Public Property AccessRights As String = ""
    End Class

    ''' <summary>
    ''' The active tab with its modules (ModuleSettings) in module order.
    ''' </summary>
    Public Class TabSettings
        Public Property TabIndex As Integer
        Public Property TabId As Integer
        Public Property AuthorizedRoles As String = ""
        Public Property AccessRights As String = ""
        Public Property Modules As New ArrayList
    End Class

    ''' <summary>
    ''' One module placed on a tab.
    ''' </summary>
    Public Class ModuleSettings
        Public Property ModuleId As Integer
        Public Property ModuleDefID As Integer
        Public Property ModuleOrder As Integer
        Public Property PaneName As String = ""
        Public Property ModuleTitle As String = ""
        Public Property CacheTime As Integer
        ''' <summary>
        ''' Roles that may edit the module, each followed by ";".
        ''' </summary>
        Public Property AuthorizedEditRoles As String = ""
        Public Property ShowMobile As Boolean
        ''' <summary>
        ''' Organisation rights that see the module ("type:org:right;..."); empty for everyone who
        ''' sees the tab.
        ''' </summary>
        Public Property AuthorizedAccessRights As String = ""
        Public Property IsFrame As Boolean
        ''' <summary>
        ''' The module's control, relative to the application root, e.g. "DesktopModules/Signin.ascx".
        ''' </summary>
        Public Property DesktopSrc As String = ""
    End Class

End Namespace
