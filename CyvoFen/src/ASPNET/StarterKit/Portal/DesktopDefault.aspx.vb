Imports System.Web.UI.HtmlControls

Namespace ASPNET.StarterKit.Portal

    ''' <summary>
    ''' The portal's desktop: the banner with the tabs, and the active tab's modules in their panes.
    ''' Named panes LeftPane, ContentPane and RightPane come from the markup; the tab's grid panes
    ''' (site settings with a row and column) are added below ContentPane. With mid in the request
    ''' (the pop-up that the client function popModule opens) only that module is shown, zoomed, in
    ''' ContentPane and without the banner.
    ''' </summary>
    Public Class DesktopDefault
        Inherits PortalPage

        Protected ContentTable As HtmlTable
        Protected LeftPane As HtmlTableCell
        Protected ContentPane As HtmlTableCell
        Protected RightPane As HtmlTableCell
        Protected Banner As DesktopPortalBanner
        Private panes As New Hashtable(StringComparer.OrdinalIgnoreCase)

        Private Sub Page_Init(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Init
            Dim portalSettings As PortalSettings = CType(Context.Items("PortalSettings"), PortalSettings)
            Dim siteSettings As SiteConfiguration = CType(Context.Items("SiteSettings"), SiteConfiguration)
            Dim activeTab As TabSettings = portalSettings.ActiveTab
            Title = portalSettings.PortalName

            If Not (PortalSecurity.IsInRoles(activeTab.AuthorizedRoles) Or PortalSecurity.HasRights(activeTab.AccessRights)) Then
                FormsAuthentication.RedirectToLoginPage()
                Response.End()
            End If

            panes("LeftPane") = LeftPane
            panes("ContentPane") = ContentPane
            panes("RightPane") = RightPane
            AddGridPanes(siteSettings, activeTab.TabId, panes)
            Dim zoomId As Integer = IntValue(Request("mid"))
            Banner.Visible = zoomId = 0

            For Each moduleSettings As ModuleSettings In activeTab.Modules
                If zoomId <> 0 AndAlso moduleSettings.ModuleId <> zoomId Then Continue For
                If moduleSettings.AuthorizedAccessRights <> "" AndAlso Not PortalSecurity.HasRights(moduleSettings.AuthorizedAccessRights) Then Continue For
                Dim moduleControl As Control = LoadControl("~/" & moduleSettings.DesktopSrc)
                If TypeOf moduleControl Is PortalModuleControl Then
                    DirectCast(moduleControl, PortalModuleControl).ModuleConfiguration = moduleSettings
                    DirectCast(moduleControl, PortalModuleControl).TabID = activeTab.TabId
                    DirectCast(moduleControl, PortalModuleControl).IsZoomed = zoomId <> 0
                End If
                Dim frame As New HtmlGenericControl("div")
                frame.Attributes("class") = If(moduleSettings.IsFrame, "Module ModuleFrame", "Module")
                frame.Controls.Add(moduleControl)
                Dim pane As HtmlTableCell = CType(If(zoomId <> 0, ContentPane, If(panes(moduleSettings.PaneName), ContentPane)), HtmlTableCell)
                pane.Controls.Add(frame)
            Next
        End Sub

        ''' <summary>
        ''' After the modules' Load, in which a module may hide itself (the sign-in module for a signed-in user).
        ''' </summary>
        Private Sub Page_PreRender(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.PreRender
            Dim siteSettings As SiteConfiguration = CType(Context.Items("SiteSettings"), SiteConfiguration)
            For Each paneName As String In panes.Keys
                ApplyPaneSettings(CType(panes(paneName), HtmlTableCell), siteSettings(CType(Context.Items("PortalSettings"), PortalSettings).ActiveTab.TabId, paneName))
            Next
        End Sub

        ''' <summary>
        ''' Without indentation: Mono's writer indents the text of a textarea with tabs, which the
        ''' browser then posts back as part of its value.
        ''' </summary>
        Protected Overrides Function CreateHtmlTextWriter(ByVal tw As IO.TextWriter) As HtmlTextWriter
            Return New HtmlTextWriter(tw, "")
        End Function

        ''' <summary>
        ''' One table row per grid row under ContentPane, one cell per grid pane in column order.
        ''' </summary>
        Private Sub AddGridPanes(ByVal siteSettings As SiteConfiguration, ByVal tabId As Integer, ByVal panes As Hashtable)
            Dim rows As New SortedList
            Dim columns As Integer = 1
            For Each paneRow As DataRow In siteSettings.Panes.Select("TabId = " & tabId & " and [Row] > 0 and [Column] > 0", "[Row], [Column]")
                Dim r As Integer = DBInt(paneRow("Row"))
                If Not rows.ContainsKey(r) Then
                    rows(r) = New HtmlTableRow
                    ContentTable.Rows.Add(CType(rows(r), HtmlTableRow))
                End If
                Dim cell As New HtmlTableCell
                cell.ID = DBStr(paneRow("PaneName"))
                CType(rows(r), HtmlTableRow).Cells.Add(cell)
                columns = Math.Max(columns, CType(rows(r), HtmlTableRow).Cells.Count)
                panes(cell.ID) = cell
            Next
            ContentPane.ColSpan = columns
        End Sub

        Private Sub ApplyPaneSettings(ByVal pane As HtmlTableCell, ByVal settings As DataRow)
            Dim ifEmpty As String = ""
            If Not IsNothing(settings) Then
                If DBStr(settings("width")) <> "" Then pane.Width = DBStr(settings("width"))
                If DBStr(settings("height")) <> "" Then pane.Height = DBStr(settings("height"))
                If DBStr(settings("Align")) <> "" Then pane.Align = DBStr(settings("Align"))
                If DBStr(settings("VAlign")) <> "" Then pane.VAlign = DBStr(settings("VAlign"))
                If DBStr(settings("BGColor")) <> "" Then pane.BgColor = DBStr(settings("BGColor"))
                If DBBool(settings("IsFrame")) Then pane.Attributes("class") = "PaneFrame"
                ifEmpty = DBStr(settings("IfEmpty"))
            End If
            ' A pane whose modules are all hidden is empty.
            Dim shown As Boolean = False
            For Each frame As Control In pane.Controls
                If frame.Controls(0).Visible Then shown = True
            Next
            If Not shown Then
                If ifEmpty = "Hide" Then pane.Visible = False
                If ifEmpty = "Pad" Then pane.Controls.Add(New LiteralControl("&nbsp;"))
            End If
        End Sub

    End Class

End Namespace
