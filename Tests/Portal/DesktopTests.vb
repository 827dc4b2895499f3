Imports System.Text.RegularExpressions

''' <summary>
''' The portal's desktop, sign-in, tab administration and log-off, in a browser session against the
''' site that the start script runs.
''' </summary>
Public Class DesktopTests
    Implements IClassFixture(Of PortalSite)

    ''' <summary>
    ''' Each test in the class shares this site instance. A tab that a test adds is deleted again
    ''' before the test ends, so the other tests still see only Home and Admin.
    ''' </summary>
    Private ReadOnly _site As PortalSite

    Public Sub New(ByVal site As PortalSite)
        _site = site
    End Sub

    <Fact>
    Public Sub DesktopShowsTheTabsAnonymousUsersMaySee()
        Dim b As New Browser(_site)
        ' An anonymous session at the site root sees only the Home tab. The title check allows
        ' whitespace around the text.
        b.Get("")
        Assert.Equal({"Home"}, b.Tabs())
        Assert.Matches("<title>\s*CyvoFen Portal\s*</title>", b.Page)
    End Sub

    <Fact>
    Public Sub SignInModuleRendersInsideTheLeftPaneOfTheHomeTab()
        Dim b As New Browser(_site)
        b.Get("DesktopDefault.aspx?tabindex=0&tabid=1")
        ' The capture runs from the left pane's cell to the content column's cell, so only the
        ' left pane's markup is checked.
        Dim leftPane As String = Regex.Match(b.Page, "<td id=""LeftPane""[^>]*>(.*?)</td>\s*<td class=""ContentColumn""", RegexOptions.Singleline).Groups(1).Value
        Assert.Contains("Account Login", leftPane)
        Assert.Contains("$SigninBtn", leftPane)
    End Sub

    <Fact>
    Public Sub WrongPasswordIsRefused()
        ' The failed sign-in leaves the session anonymous, with only the Home tab.
        Dim b As Browser = Browser.SignIn(_site, "admin", "wrong")
        Assert.Contains("Login Failed!", b.Page)
        Assert.Equal({"Home"}, b.Tabs())
    End Sub

    <Fact>
    Public Sub AdminSignsInAndSeesTheAdminTab()
        Dim b As Browser = Browser.SignIn(_site, "admin", "admin")
        Assert.Equal({"Home", "Admin"}, b.Tabs())
        Assert.Contains("Welcome admin!", b.Page)
        Assert.DoesNotContain("$SigninBtn", b.Page)
        b.Get("DesktopDefault.aspx?tabindex=1&tabid=2")
        Assert.Contains("New Tab</a>", b.Page)
    End Sub

    <Fact>
    Public Sub AdminAddsMovesAndDeletesATab()
        Dim b As Browser = Browser.SignIn(_site, "admin", "admin")
        ' "New Tab" redirects to the new tab's layout page, and its ID is read from that redirect.
        ' "Move Right" swaps the new tab with Admin, so it moves to index 2. The first "Delete
        ' Tab" click only shows a warning, and the second one deletes the tab.
        b.PostBack("DesktopDefault.aspx", "New Tab")
        Dim newTab As String = Regex.Match(b.Location, "TabLayout\.aspx\?tabid=(\d+)").Groups(1).Value
        b.Get("DesktopDefault.aspx?tabindex=1&tabid=" & newTab)
        Assert.Equal({"Home", "New Tab", "Admin"}, b.Tabs())

        b.PostBack("DesktopDefault.aspx?tabindex=1&tabid=" & newTab, "Move Right")
        b.Get(b.Location)
        Assert.Equal({"Home", "Admin", "New Tab"}, b.Tabs())

        b.PostBack("DesktopDefault.aspx?tabindex=2&tabid=" & newTab, "Delete Tab")
        Assert.Contains("alert(", b.Page)
        Assert.Equal({"Home", "Admin", "New Tab"}, b.Tabs())
        b.PostBack("DesktopDefault.aspx?tabindex=2&tabid=" & newTab, "Delete Tab")
        b.Get(b.Location)
        Assert.Equal({"Home", "Admin"}, b.Tabs())
    End Sub

    <Fact>
    Public Sub TabLayoutPageWarnsBeforeItsBannerDeletesTheTab()
        Dim b As Browser = Browser.SignIn(_site, "admin", "admin")
        b.PostBack("DesktopDefault.aspx", "New Tab")
        Dim layout As String = b.Location
        b.Get(layout)
        ' The layout page's own Delete Tab button also warns on the first click and deletes on the
        ' second, leaving only Home and Admin.
        b.PostBack(layout, "Delete Tab")
        Assert.Contains("alert('This will permanently delete this tab.", b.Page)
        Assert.Contains("New Tab", b.Tabs())
        b.PostBack(layout, "Delete Tab")
        b.Get(b.Location)
        Assert.Equal({"Home", "Admin"}, b.Tabs())
    End Sub

    <Fact>
    Public Sub LogOffEndsTheSession()
        Dim b As Browser = Browser.SignIn(_site, "admin", "admin")
        ' Logging off redirects, and following that redirect shows the anonymous desktop. After
        ' that, a request for the Admin tab is redirected to the desktop.
        b.Get("Admin/Logoff.aspx")
        b.Get(b.Location)
        Assert.Equal({"Home"}, b.Tabs())
        Assert.Contains("$SigninBtn", b.Page)
        b.Get("DesktopDefault.aspx?tabindex=1&tabid=2")
        Assert.StartsWith("/DesktopDefault.aspx", b.Location)
    End Sub

End Class
