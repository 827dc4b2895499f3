' Builds a pane editor for each grid pane of the active tab and binds every editor to the site
' settings. Grid editors are created in Page_Init so that, on a postback, they exist with the same
' IDs before view state and events are processed. Page_Load then checks the Admins role and binds
' the three named editors and the grid editors. Any editor event goes to PaneChanged, which
' reloads the page.
Namespace ASPNET.StarterKit.Portal

    ''' <summary>
    ''' The tab layout page (Admin/TabLayout.aspx?tabid=), for Admins: a pane editor for each pane of
    ''' the tab, the named panes and the tab's grid panes from the site settings. After a change the
    ''' page is requested anew, so every editor shows the tab as it now is.
    ''' </summary>
    Public Class TabLayout
        Inherits PortalPage

        Protected WithEvents LeftPane As PaneEditor
        Protected WithEvents ContentPane As PaneEditor
        Protected WithEvents RightPane As PaneEditor
        Protected GridPanes As PlaceHolder

        ''' <summary>
        ''' The grid pane rows chosen in Page_Init, kept so Page_Load walks the same panes in the
        ''' same order.
        ''' </summary>
        Private _gridPanes() As DataRow

        Private Sub Page_Init(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Init
            Dim siteSettings As SiteConfiguration = CType(Context.Items("SiteSettings"), SiteConfiguration)
            ' Only rows with both Row and Column above 0 count as grid panes; the named editors
            ' are bound with row and column 0.
            _gridPanes = siteSettings.Panes.Select("TabId = " & TabId() & " and [Row] > 0 and [Column] > 0", "[Row], [Column]")
            For Each paneRow As DataRow In _gridPanes
                Dim editor As PaneEditor = CType(LoadControl("PaneEditor.ascx"), PaneEditor)
                editor.ID = DBStr(paneRow("PaneName"))
                ' Grid editors need AddHandler, since the Handles clause on PaneChanged covers
                ' only the three declared editor fields.
                AddHandler editor.PaneContentsChanged, AddressOf PaneChanged
                AddHandler editor.PagePropertiesChanged, AddressOf PaneChanged
                GridPanes.Controls.Add(New LiteralControl("<br />" & Server.HtmlEncode(editor.ID) & "<br />"))
                GridPanes.Controls.Add(editor)
            Next
        End Sub

        Private Sub Page_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
            If Not PortalSecurity.IsInRoles("Admins") Then Response.Redirect("~/Admin/EditAccessDenied.aspx")

            Dim siteSettings As SiteConfiguration = CType(Context.Items("SiteSettings"), SiteConfiguration)
            For Each editor As PaneEditor In New PaneEditor() {LeftPane, ContentPane, RightPane}
                editor.TabID = TabId()
                ' The last argument is true only on the first request, not on postbacks.
                editor.BindData(siteSettings, editor.ID, 0, 0, Not IsPostBack)
            Next
            For Each paneRow As DataRow In _gridPanes
                ' Looked up by the ID given to the editor in Page_Init.
                Dim editor As PaneEditor = CType(GridPanes.FindControl(DBStr(paneRow("PaneName"))), PaneEditor)
                editor.TabID = TabId()
                editor.BindData(siteSettings, editor.ID, DBInt(paneRow("Row")), DBInt(paneRow("Column")), Not IsPostBack)
            Next
        End Sub

        Private Function TabId() As Integer
            Return CType(Context.Items("PortalSettings"), PortalSettings).ActiveTab.TabId
        End Function

        ''' <summary>
        ''' A single handler serves both events of every editor, and the sender is not used.
        ''' </summary>
        Private Sub PaneChanged(ByVal sender As Object) Handles LeftPane.PaneContentsChanged, ContentPane.PaneContentsChanged, RightPane.PaneContentsChanged,
                LeftPane.PagePropertiesChanged, ContentPane.PagePropertiesChanged, RightPane.PagePropertiesChanged
            Response.Redirect(Request.RawUrl)
        End Sub

    End Class

End Namespace
