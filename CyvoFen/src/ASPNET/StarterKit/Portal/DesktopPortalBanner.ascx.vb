' Renders the desktop portal's top banner from the PortalSettings stored in the request's
' Context.Items. It shows a logo, a welcome line, a logoff link for forms sign-in, and a tab strip
' bound to only the tabs the current user may see. For members of Admins it also builds links for
' the active tab. The click handlers for those links edit an in-memory copy of the tab list,
' renumber and save tab orders through Configuration, and then redirect. The handlers index
' portalTabs by tabIndex, so Page_Load must have run BindTabs in the same request before any click
' is handled.
Imports System.Web
Imports System.Web.Security
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Web.Mail
Imports System.Drawing
Imports System.Xml.XPath

Namespace ASPNET.StarterKit.Portal

    Public MustInherit Class DesktopPortalBanner : Inherits System.Web.UI.UserControl

        Protected WelcomeMessage As Label
        Protected siteName As Label
        Protected imgLogo As System.Web.UI.WebControls.Image
        Protected tabs As DataList

        ''' <summary>
        ''' Position of the active tab in the full DesktopTabs list, not in the visible list; the
        ''' handlers use it to index portalTabs, which BindTabs builds in the same order.
        ''' </summary>
        Public tabIndex As Integer

        ''' <summary>
        ''' When False, Page_Load skips the tab strip and every admin link.
        ''' </summary>
        Public ShowTabs As Boolean = True
        ''' <summary>
        ''' Stays empty unless the user is signed in with forms authentication.
        ''' </summary>
        Protected LogoffLink As String = ""
        ''' <summary>
        ''' Receives the admin links built in Page_Load for the active tab.
        ''' </summary>
        Protected WithEvents AdminControl As PlaceHolder
        Protected EditLink As String = ""

        Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
            'CODEGEN: This method call is required by the Web Form Designer
            'Do not modify it using the code editor.
            InitializeComponent()
        End Sub
#Region " Web Form Designer Generated Code "

        'This call is required by the Web Form Designer.
        <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

        End Sub

#End Region

        Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
            Dim _portalSettings As PortalSettings = CType(HttpContext.Current.Items("PortalSettings"), PortalSettings)

            imgLogo.ImageUrl = _portalSettings.PortalImage

            If Request.IsAuthenticated = True Then
                WelcomeMessage.Text = "Welcome " & Context.User.Identity.Name & "! <span class=Accent>|</span>"
                ' A logoff link is built only for forms authentication; any other authentication
                ' type leaves LogoffLink empty.
                If Context.User.Identity.AuthenticationType = "Forms" Then
                    LogoffLink = "<span class=""Accent"">|</span>" & vbCr & "<a href=" & [Global].GetApplicationPath(Request) & "/Admin/Logoff.aspx class=SiteLink> Logoff</a>"
                End If
            End If

            If ShowTabs = True Then
                tabIndex = _portalSettings.ActiveTab.TabIndex
                Dim i As Integer
                Dim ArrVisibleTabs As New ArrayList()
                Dim TabStrip As TabStripDetails
                Dim AdminTabEdit As Label
                Dim LinkButton As LinkButton
                i = 0

                Dim tabCount As Integer
                ' One pass over every desktop tab builds the admin links when it reaches the
                ' active tab and collects the tabs the user may see.
                For tabCount = 0 To _portalSettings.DesktopTabs.Count - 1
                    TabStrip = CType(_portalSettings.DesktopTabs(tabCount), TabStripDetails)
                    If tabCount = tabIndex Then
                        ' These links are dynamic controls, so they have to be added again on
                        ' every request, postbacks included, or ASP.NET cannot route their clicks
                        ' to AddTab, MoveLeft, MoveRight or DeleteTab.
                        If (PortalSecurity.IsInRoles("Admins")) Then
                            EditLink = "Admin Tools <span class=""Accent"">|</span> <a href=" & [Global].GetApplicationPath(Request) & "/Admin/TabLayout.aspx?tabid=" & TabStrip.TabId & " class=SiteLink> Edit Tab</a>"

                            AdminTabEdit = New Label
                            AdminTabEdit.Text = EditLink
                            AdminControl.Controls.Add(AdminTabEdit)

                            AdminTabEdit = New Label
                            AdminTabEdit.Text = "&nbsp;<span class=""Accent"">|</span>&nbsp;"
                            AdminControl.Controls.Add(AdminTabEdit)

                            LinkButton = New LinkButton
                            LinkButton.CssClass = "SiteLink"
                            LinkButton.Text = "New Tab"
                            AddHandler LinkButton.Click, AddressOf AddTab
                            AdminControl.Controls.Add(LinkButton)

                            AdminTabEdit = New Label
                            AdminTabEdit.Text = "&nbsp;<span class=""Accent"">|</span>&nbsp;"
                            AdminControl.Controls.Add(AdminTabEdit)

                            LinkButton = New LinkButton
                            LinkButton.CssClass = "SiteLink"
                            LinkButton.Text = "Move Left"
                            AddHandler LinkButton.Click, AddressOf MoveLeft
                            AdminControl.Controls.Add(LinkButton)

                            AdminTabEdit = New Label
                            AdminTabEdit.Text = "&nbsp;<span class=""Accent"">|</span>&nbsp;"
                            AdminControl.Controls.Add(AdminTabEdit)

                            LinkButton = New LinkButton
                            LinkButton.CssClass = "SiteLink"
                            LinkButton.Text = "Move Right"
                            AddHandler LinkButton.Click, AddressOf MoveRight
                            AdminControl.Controls.Add(LinkButton)

                            AdminTabEdit = New Label
                            AdminTabEdit.Text = "&nbsp;<span class=""Accent"">|</span>&nbsp;"
                            AdminControl.Controls.Add(AdminTabEdit)

                            LinkButton = New LinkButton
                            LinkButton.CssClass = "SiteLink"
                            LinkButton.Text = "Delete Tab"
                            AddHandler LinkButton.Click, AddressOf DeleteTab
                            AdminControl.Controls.Add(LinkButton)

                            ' Fills portalTabs, which every admin click handler reads; for
                            ' non-admins it is never filled.
                            BindTabs()
                        Else
                            EditLink = ""
                        End If
                    End If
                    ' A tab is listed when the user is in one of its authorized roles or has its
                    ' access rights. If the active tab is hidden, SelectedIndex is not set by this
                    ' loop.
                    If PortalSecurity.IsInRoles(TabStrip.AuthorizedRoles) Or PortalSecurity.HasRights(TabStrip.AccessRights) Then
                        ' i counts the visible tabs, so SelectedIndex is the active tab's visible position.
                        If tabCount = tabIndex Then
                            tabs.SelectedIndex = i
                        End If
                        ArrVisibleTabs.Add(TabStrip)
                        i = i + 1
                    End If
                Next

                ' The DataList is bound to the filtered list, so item positions match the visible
                ' count kept in i.
                tabs.DataSource = ArrVisibleTabs
                tabs.DataBind()
            End If

        End Sub
        ''' <summary>
        ''' Editable copy of the tab list, with one TabItem per desktop tab in DesktopTabs order so
        ''' that tabIndex addresses the active tab; it is Nothing unless BindTabs ran in this
        ''' request.
        ''' </summary>
        Protected portalTabs As ArrayList

        ''' <summary>
        ''' Copies the name, id and order of each desktop tab into a new TabItem, so the handlers
        ''' can change orders without altering the PortalSettings objects.
        ''' </summary>
        Private Sub BindTabs()
            Dim _portalSettings As PortalSettings = CType(Context.Items("PortalSettings"), PortalSettings)

            portalTabs = New ArrayList
            Dim portalTab As TabStripDetails
            For Each portalTab In _portalSettings.DesktopTabs
                Dim myTab As New TabItem
                myTab.TabName = portalTab.TabName
                myTab.TabId = portalTab.TabId
                myTab.TabOrder = portalTab.TabOrder
                portalTabs.Add(myTab)
            Next

        End Sub

        ''' <summary>
        ''' Sorts portalTabs with TabItem's own comparison, then renumbers orders 1, 3, 5 and so on.
        ''' Because of the spacing of 2, a change of 3 carries a tab's order past exactly one
        ''' neighbour. For example, with 1, 3, 5, moving the last tab left gives 2, which lies
        ''' between 1 and 3.
        ''' </summary>
        Private Sub OrderTabs()
            Dim t As Integer = 1
            portalTabs.Sort()

            Dim tab As TabItem
            Dim updateTabs As Boolean
            For Each tab In portalTabs
                If tab.TabOrder = 999 Then updateTabs = True
                tab.TabOrder = t
                t = t + 2
                '/* Persist into the Database */
                Dim config As New Configuration
                ' Each tab's order is written with its own UpdateTabOrder call, including tabs
                ' whose number did not change.
                config.UpdateTabOrder(tab.TabId, tab.TabOrder)
            Next

        End Sub

        Private Sub AddTab(ByVal Sender As Object, ByVal e As EventArgs)
            Dim _portalSettings As PortalSettings = CType(Context.Items("PortalSettings"), PortalSettings)
            Dim newTab As New TabItem
            newTab.TabName = "New Tab"
            ' -1 is only a placeholder until the database returns the real id below.
            newTab.TabId = -1
            ' Order 2 falls between the first tab's 1 and the second's 3 once OrderTabs has spaced
            ' the orders.
            newTab.TabOrder = 2

            portalTabs.Add(newTab)

            'Add new tab to the database
            Dim myConfig As New Configuration
            ' The returned id is used by the following update, the new PortalSettings and the
            ' redirect.
            newTab.TabId = myConfig.AddTab(_portalSettings.PortalId, newTab.TabName, newTab.TabOrder)

            'Update the Name of the Tab
            myConfig.UpdateTab(_portalSettings.PortalId, newTab.TabId, newTab.TabName, newTab.TabOrder, NetSetting("DefaultAccessRoles"), newTab.TabName, False, NetSetting("DefaultAccessRights"))

            'Update Portal Settings Hashtable -- because we're not reloading
            Context.Items("PortalSettings") = New PortalSettings(_portalSettings.PortalId, newTab.TabId)

            ' Renumbers all tabs, the new one included, and writes their orders to the database.
            OrderTabs()

            ' Opens the layout page for the new tab; Response.Redirect ends the current response.
            Response.Redirect("~/Admin/TabLayout.aspx?tabid=" & newTab.TabId)
        End Sub


        Private Sub DeleteTab(ByVal Sender As Object, ByVal e As EventArgs)
            ' Two-step confirmation: the first click shows an alert, marks the button Validated
            ' and stops, and only a click that finds Validated goes on to delete.
            If CType(Sender, LinkButton).CommandName <> "Validated" Then
                AddJavascriptAlert(Page, "This will permanently delete this tab. You will have to hit delete again to confirm.")
                CType(Sender, LinkButton).CommandName = "Validated"
                Exit Sub
            End If

            ' tabIndex can index portalTabs because both lists follow DesktopTabs order.
            Dim delTab As TabItem = CType(portalTabs(tabIndex), TabItem)

            '/* Delete Tab from Database */
            Dim config As New Configuration
            config.DeleteTab(delTab.TabId)

            ' The entry is removed before OrderTabs, so the remaining tabs are renumbered without
            ' a gap.
            portalTabs.RemoveAt(tabIndex)
            OrderTabs()

            Response.Redirect("~/DesktopDefault.aspx")
            CType(Sender, LinkButton).CommandName = ""
        End Sub

        Private Sub MoveLeft(ByVal Sender As Object, ByVal e As EventArgs)
            ' With orders spaced by 2, a step of -3 places the tab just before its left neighbour.
            Dim moveValue As Integer = -3

            Dim currentTab As TabItem = CType(portalTabs(tabIndex), TabItem)

            currentTab.TabOrder += moveValue
            OrderTabs()

            'Set the position of the tab on the tablist
            Dim _portalSettings As PortalSettings = CType(Context.Items("PortalSettings"), PortalSettings)
            Dim i As Integer
            Dim newIndex As Integer
            Dim tab As TabStripDetails
            ' DesktopTabs still holds the order from before the move, so the new position is the
            ' old index minus one; a tab at index 2 lands at index 1.
            For i = 0 To _portalSettings.DesktopTabs.Count - 1
                tab = CType(_portalSettings.DesktopTabs(i), TabStripDetails)
                If tab.TabId = currentTab.TabId Then
                    newIndex = i - 1
                    Exit For
                End If
            Next
            ' A tab that is already first stays at index 0.
            If newIndex < 0 Then newIndex = 0 'Put in lower bound check


            ' Reloads the desktop with the moved tab selected at its new position.
            Response.Redirect("~/DesktopDefault.aspx?tabindex=" & newIndex & "&tabid=" & currentTab.TabId)

        End Sub

        Private Sub MoveRight(ByVal Sender As Object, ByVal e As EventArgs)
            ' With orders spaced by 2, a step of +3 places the tab just after its right neighbour.
            Dim moveValue As Integer = 3
            Dim currentTab As TabItem = CType(portalTabs(tabIndex), TabItem)

            currentTab.TabOrder += moveValue
            OrderTabs()

            'Set the position of the tab on the tablist
            Dim _portalSettings As PortalSettings = CType(Context.Items("PortalSettings"), PortalSettings)
            Dim i As Integer
            Dim newIndex As Integer
            Dim tab As TabStripDetails
            ' The new position is the old index plus one; a tab at index 1 moves to index 2.
            For i = 0 To _portalSettings.DesktopTabs.Count - 1
                tab = CType(_portalSettings.DesktopTabs(i), TabStripDetails)
                If tab.TabId = currentTab.TabId Then
                    newIndex = i + 1
                    Exit For
                End If
            Next
            ' A tab that is already last stays at index Count - 1.
            If newIndex > _portalSettings.DesktopTabs.Count - 1 Then newIndex = _portalSettings.DesktopTabs.Count - 1 'Put in upper bound check
            Response.Redirect("~/DesktopDefault.aspx?tabindex=" & newIndex & "&tabid=" & currentTab.TabId)
        End Sub

    End Class
End Namespace
