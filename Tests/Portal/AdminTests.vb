Imports System.Text.RegularExpressions

''' <summary>
''' The portal's administration in a browser session against the started site: users and their
''' roles, passwords and password categories; the tab layout; a module's settings and its editors.
''' </summary>
Public Class AdminTests
    Implements IClassFixture(Of PortalSite)

    ''' <summary>
    ''' Each test in the class shares this one site instance, so users, tabs, modules and settings
    ''' that one test adds stay there for the tests that run after it. That is why each test creates
    ''' its own user, tab or module, and why a test that moves a module puts it back.
    ''' </summary>
    Private ReadOnly _site As PortalSite

    Public Sub New(ByVal site As PortalSite)
        _site = site
    End Sub

    ''' <summary>
    ''' The admin creates a user with this e-mail and password; returns the user's page.
    ''' </summary>
    Private Function CreateUser(ByVal admin As Browser, ByVal email As String, ByVal password As String) As String
        ' Fetching the users page without a user name is expected to redirect to a blank user's
        ' page, and Location holds that redirect target. The form is then posted, and the redirect
        ' after "Apply Changes" leads to the user's own page. That page is fetched last, so
        ' admin.Page holds it for the callers that assert on the "Manage User:" heading.
        admin.Get("Admin/ManageUsers.aspx")
        Dim created As String = admin.Location
        admin.Get(created)
        ' Password and ConfirmPassword carry the same value, so the page's comparison between the
        ' two fields passes and the user is saved. FullName is the same fixed value for every user
        ' created here.
        admin.PostBack(created, "Apply Changes", "Email", email, "FullName", "Cook", "Password", password, "ConfirmPassword", password)
        Dim page As String = admin.Location
        admin.Get(page)
        Return page
    End Function

    ''' <summary>
    ''' A module of the message center (whose editor is modedit_messagecenter), or of another
    ''' definition, on a tab of its own.
    ''' </summary>
    Private Function AddMessageModule(ByVal tabId As Object, ByVal title As String, Optional ByVal definition As String = "Message Center") As Integer
        ' The module's definition ID comes from the ModuleDefinitions row whose friendly name
        ' matches, because this is an INSERT … SELECT. If no definition has that name, no module
        ' row is inserted. The second statement, SELECT SCOPE_IDENTITY(), returns the new
        ' ModuleID, which is converted to Integer. Edit roles start as 'Admins;', and every module
        ' added here gets order 9 in ContentPane.
        Return CInt(_site.Sql("INSERT INTO Modules (TabID, ModuleDefID, ModuleOrder, PaneName, ModuleTitle, AuthorizedEditRoles, CacheTime, ShowMobile, AccessRights, IsFrame) " &
            "SELECT " & tabId & ", ModuleDefID, 9, 'ContentPane', '" & title & "', 'Admins;', 0, 0, '', 0 FROM ModuleDefinitions WHERE FriendlyName = '" & definition & "'; SELECT SCOPE_IDENTITY()"))
    End Function

    Private Function AddTab() As Object
        ' The SCOPE_IDENTITY() result is returned untyped, and callers only turn it into text with
        ' ToString() to build URLs and queries. The new tab belongs to portal 1 and has no
        ' authorized roles.
        Return _site.Sql("INSERT INTO Tabs (PortalID, TabOrder, TabName, AuthorizedRoles, MobileTabName, ShowMobile, AccessRights) VALUES (1, 9, 'Spare', '', '', 0, ''); SELECT SCOPE_IDENTITY()")
    End Function

    ''' <summary>
    ''' The desktop page from the pane's cell to the next column's (or the form's end).
    ''' </summary>
    Private Shared Function Pane(ByVal page As String, ByVal name As String, ByVal nextColumn As String) As String
        ' The pattern is lazy and uses Singleline, so it spans line breaks and stops at the first
        ' cell whose id or class equals nextColumn, or at </form>. For example, Pane(page,
        ' "ContentPane", "RightPane") runs from <td id="ContentPane" up to <td id="RightPane". If
        ' the pane's cell is missing, the result is "", so Contains fails and DoesNotContain
        ' passes.
        Return Regex.Match(page, "<td id=""" & name & """.*?(<td (id|class)=""" & nextColumn & """|</form>)", RegexOptions.Singleline).Value
    End Function

    ''' <summary>
    ''' A new user without roles sees only Home. After the user gains role 1, which the next page
    ''' lists as Admins, the Admin tab appears too. Each check signs in afresh, so the tabs reflect
    ''' the roles as they stand at that sign-in.
    ''' </summary>
    <Fact>
    Public Sub CreatedUserWithARoleSignsInAndSeesTheRolesTabs()
        Dim admin As Browser = Browser.SignIn(_site, "admin", "admin")
        Dim page As String = CreateUser(admin, "cook@example.com", "pw1")
        Assert.Contains("Manage User: cook@example.com", admin.Page)
        Assert.Equal({"Home"}, Browser.SignIn(_site, "cook@example.com", "pw1").Tabs())

        ' The value "1" picked in the role list is the role that the following assertion finds
        ' listed as Admins.
        admin.PostBack(page, "Add user to this role", "allRoles", "1")
        Assert.Matches(">Remove</a>\s*Admins", admin.Page)
        Assert.Equal({"Home", "Admin"}, Browser.SignIn(_site, "cook@example.com", "pw1").Tabs())
    End Sub

    ''' <summary>
    ''' Only the password fields are posted to the user's page. After that, signing in with the old
    ''' password fails and signing in with the new one is welcomed.
    ''' </summary>
    <Fact>
    Public Sub ChangedPasswordRefusesTheOldOne()
        Dim admin As Browser = Browser.SignIn(_site, "admin", "admin")
        Dim page As String = CreateUser(admin, "baker+pastry@example.com", "old")
        Assert.Contains("Manage User: baker+pastry@example.com", admin.Page)
        admin.PostBack(page, "Apply Changes", "Password", "new", "ConfirmPassword", "new")
        Assert.Contains("Login Failed!", Browser.SignIn(_site, "baker+pastry@example.com", "old").Page)
        Assert.Contains("Welcome baker+pastry@example.com!", Browser.SignIn(_site, "baker+pastry@example.com", "new").Page)
    End Sub

    <Fact>
    Public Sub MismatchedPasswordConfirmationShowsItsMessage()
        Dim admin As Browser = Browser.SignIn(_site, "admin", "admin")
        ' The checks below look for the validator's client-script declarations, so the request
        ' presents a desktop browser's user agent before the page is fetched.
        admin.UserAgent = "Mozilla/5.0 (X11; Linux x86_64) AppleWebKit/537.36 (KHTML, like Gecko) Chrome/120.0 Safari/537.36"
        ' No form is posted here: the mismatch message is already present in the rendered span,
        ' next to the script that names the two fields the validator compares.
        admin.Get("Admin/ManageUsers.aspx?username=admin")
        Assert.Contains("CompareValidator1.controltovalidate = ""ConfirmPassword"";", admin.Page)
        Assert.Contains("CompareValidator1.controltocompare = ""Password"";", admin.Page)
        Assert.Matches("<span id=""CompareValidator1""[^>]*>Password fields do not match.</span>", admin.Page)
    End Sub

    <Fact>
    Public Sub UsersPagesOpenedAtTheSameTimeEachShowThePasswordCategories()
        ' Threads of their own, as pool threads held waiting would hold up the other tests' callbacks.
        Dim pages As New Concurrent.ConcurrentQueue(Of String)
        ' ToArray runs the sign-ins and the thread creation one after another on the test thread,
        ' so all six sessions exist before any request starts.
        Dim sessions As Threading.Thread() = Enumerable.Range(0, 6).Select(Function(i) Browser.SignIn(_site, "admin", "admin")).Select(
            Function(admin) New Threading.Thread(Sub()
                                                     For i As Integer = 1 To 10
                                                         pages.Enqueue(admin.Get("Admin/ManageUsers.aspx?username=admin"))
                                                     Next
                                                 End Sub)).ToArray()
        ' All threads start before any is joined, so the six sessions' requests overlap. The
        ' second pass waits for every thread to finish.
        Array.ForEach(sessions, Sub(t) t.Start())
        Array.ForEach(sessions, Sub(t) t.Join())
        ' 6 sessions × 10 requests = 60 pages. The concurrent queue lets the threads add pages
        ' without a lock.
        Assert.Equal(60, pages.Count)
        Assert.All(pages, Sub(page) Assert.Contains("cmbPasswordCats", page))
    End Sub

    <Fact>
    Public Sub PasswordCategoryIsAddedKeepsCredentialsIsRenamedAndDeleted()
        Dim admin As Browser = Browser.SignIn(_site, "admin", "admin")
        Dim page As String = CreateUser(admin, "clerk@example.com", "pw")
        ' "Add category" opens the box for a new name, and "Update" saves it. The saved category
        ' comes back as the selected option, and its numeric value is captured. Groups(1).Value is
        ' "" when nothing matches, which the next assertion rejects.
        admin.PostBack(page, "Add category")
        admin.PostBack(page, "Update", "txtNewPasswordCat", "Payroll")
        Dim category As String = Regex.Match(admin.Page, "<option selected=""selected"" value=""(\d+)"">Payroll</option>").Groups(1).Value
        Assert.NotEqual("", category)

        ' The alternate credentials are saved under the chosen category. Fetching the page again
        ' shows that they were stored, not just echoed back by the postback.
        admin.PostBack(page, "Save credentials", "cmbPasswordCats", category, "txtAltUserName", "clerk7", "txtAltPassword", "s3cret")
        admin.Get(page)
        Assert.Matches("value=""clerk7""[^>]*name=""txtAltUserName""", admin.Page)
        Assert.Matches("value=""s3cret""[^>]*name=""txtAltPassword""", admin.Page)

        ' Image buttons are clicked by posting their name with .x and .y coordinates. Editing and
        ' then updating renames the category in place, so the option keeps the same value.
        admin.PostBack(page, "", "cmbPasswordCats", category, "btEditPasswordCat.x", "1", "btEditPasswordCat.y", "1")
        admin.PostBack(page, "Update", "txtNewPasswordCat", "Wages")
        Assert.Contains("value=""" & category & """>Wages</option>", admin.Page)

        ' Delete is clicked the same way, with coordinates, and the renamed option disappears.
        admin.PostBack(page, "", "cmbPasswordCats", category, "btDeletePasswordCat.x", "1", "btDeletePasswordCat.y", "1")
        Assert.DoesNotContain(">Wages</option>", admin.Page)
    End Sub

    <Fact>
    Public Sub ModuleMovedToAnotherPaneShowsThereOnTheDesktop()
        Dim admin As Browser = Browser.SignIn(_site, "admin", "admin")
        admin.Get("DesktopDefault.aspx?tabindex=0&tabid=1")
        ' The tab-layout link in the desktop page is an unquoted href ended by a space. The group
        ' captures the address without its leading slash.
        Dim layout As String = Regex.Match(admin.Page, "href=/(Admin/TabLayout\.aspx\?tabid=1) ").Groups(1).Value
        admin.Get(layout)
        ' Module 1 is the sign-in module, as the $SigninBtn checks below show. It is selected in
        ' the left pane's list and its right arrow is clicked, which moves it to the content pane.
        ' An anonymous session then shows where it lands.
        admin.PostBack(layout, "", "LeftPane\$ModulesList", "1", "LeftPane$RightBtn.x", "1", "LeftPane$RightBtn.y", "1")
        Dim anonymous As New Browser(_site)
        anonymous.Get("DesktopDefault.aspx")
        ' ContentPane is bounded by the RightPane cell, and LeftPane by the ContentColumn cell, so
        ' each check sees only its own pane.
        Assert.Contains("$SigninBtn", Pane(anonymous.Page, "ContentPane", "RightPane"))
        Assert.DoesNotContain("$SigninBtn", Pane(anonymous.Page, "LeftPane", "ContentColumn"))

        admin.Get(layout)
        ' The left arrow moves the module back, so later tests find the Home tab's left pane as it
        ' started.
        admin.PostBack(layout, "", "ContentPane\$ModulesList", "1", "ContentPane$LeftBtn.x", "1", "ContentPane$LeftBtn.y", "1")
        anonymous.Get("DesktopDefault.aspx")
        Assert.Contains("$SigninBtn", Pane(anonymous.Page, "LeftPane", "ContentColumn"))
    End Sub

    <Fact>
    Public Sub PaneSettingsAreSavedAndShapeThePaneOnTheDesktop()
        Dim admin As Browser = Browser.SignIn(_site, "admin", "admin")
        admin.Get("Admin/TabLayout.aspx?tabid=1")
        ' "Pane settings..." opens the settings form, and Update saves the left pane's width,
        ' background colour and empty action. These settings are not reset afterwards. The
        ' anonymous desktop then renders them as attributes of the pane's cell.
        admin.PostBack("Admin/TabLayout.aspx?tabid=1", "Pane settings...")
        admin.PostBack("Admin/TabLayout.aspx?tabid=1", "Update", "LeftPane\$txtWidth", "240", "LeftPane\$txtBGColor", "#ffeecc", "LeftPane\$EmptyAction", "Pad")
        Dim anonymous As New Browser(_site)
        anonymous.Get("DesktopDefault.aspx")
        ' [^>]* keeps each match inside the cell's opening tag.
        Assert.Matches("<td id=""LeftPane""[^>]*width=""240""", anonymous.Page)
        Assert.Matches("<td id=""LeftPane""[^>]*bgcolor=""#ffeecc""", anonymous.Page)
    End Sub

    <Fact>
    Public Sub ModulesAreOrderedWithinAPaneAndDeleted()
        ' A tab of its own holds the two modules, so no other module affects the order in its
        ' content pane. Both modules are added with the same order value, and the list first shows
        ' First followed by Second.
        Dim tabId As Object = AddTab()
        Dim first As Integer = AddMessageModule(tabId, "First")
        Dim second As Integer = AddMessageModule(tabId, "Second")
        Dim admin As Browser = Browser.SignIn(_site, "admin", "admin")
        Dim layout As String = "Admin/TabLayout.aspx?tabid=" & tabId.ToString()
        admin.Get(layout)
        ' The option after First must carry Second's ID, so the check covers both the adjacency
        ' and the value.
        Assert.Matches("First - Message Center</option>\s*<option value=""" & second & """>Second", admin.Page)

        ' Moving Second up puts it ahead of First. Deleting First then leaves only Second in the
        ' list.
        admin.PostBack(layout, "", "ContentPane\$ModulesList", CStr(second), "ContentPane$btnMoveUpInPane.x", "1", "ContentPane$btnMoveUpInPane.y", "1")
        admin.Get(layout)
        Assert.Matches("Second - Message Center</option>\s*<option value=""" & first & """>First", admin.Page)

        admin.PostBack(layout, "", "ContentPane\$ModulesList", CStr(first), "ContentPane$btnDeleteModule.x", "1", "ContentPane$btnDeleteModule.y", "1")
        admin.Get(layout)
        Assert.DoesNotContain(">First - ", admin.Page)
        Assert.Contains(">Second - Message Center</option>", admin.Page)
    End Sub

    <Fact>
    Public Sub ModuleTitleAndEditRolesAreSavedInItsSettings()
        Dim admin As Browser = Browser.SignIn(_site, "admin", "admin")
        Dim settings As String = "Admin/modulesettings.aspx?tabid=1&mid=1"
        admin.Get(settings)
        ' Another tab's click keeps what was typed and not yet applied.
        Dim strip As String = Regex.Match(admin.Page, "__doPostBack\(&#39;([^&]*TabStrip1)&#39;").Groups(1).Value
        ' Switching to another tab of the strip with an unapplied title returns the form still
        ' holding "Draft title".
        admin.PostBack(settings, "", "__EVENTTARGET", strip, "__EVENTARGUMENT", "1", "moduleTitle", "Draft title", "cacheTime", "0")
        Assert.Contains("value=""Draft title""", admin.Page)
        ' A blank cache time stops the whole apply, Zoomable too, and says why.
        admin.PostBack(settings, "Apply", "moduleTitle", "Members", "cacheTime", "", "chkZoom", "on")
        Assert.Contains("'Cache time' must not be left blank.", admin.Page)
        Assert.NotEqual("True", CStr(_site.Sql("SELECT SettingValue FROM ModuleSettings WHERE ModuleID = 1 AND SettingName = 'Zoomable'")))
        ' Checking the first edit-role box, "All Users", lets even an anonymous session open the
        ' settings page. An empty Location means the settings page was served without a redirect,
        ' and the new title shows on the desktop.
        admin.PostBack(settings, "Apply", "moduleTitle", "Members", "cacheTime", "0", "authEditRoles\$0", "All Users")
        Dim anonymous As New Browser(_site)
        anonymous.Get("DesktopDefault.aspx")
        Assert.Contains(">Members</span>", anonymous.Page)
        anonymous.Get(settings)
        Assert.Equal("", anonymous.Location)

        admin.Get(settings)
        ' The title returns to "Account Login" and only the second role box is posted, so "All
        ' Users" becomes unchecked. An anonymous request for the settings page is now redirected
        ' to the access-denied page.
        admin.PostBack(settings, "Apply", "moduleTitle", "Account Login", "cacheTime", "0", "authEditRoles\$1", "1")
        anonymous.Get(settings)
        Assert.Equal("/Admin/EditAccessDenied.aspx", anonymous.Location)
        anonymous.Get(anonymous.Location)
        Assert.Contains("You do not have permission", anonymous.Page)
    End Sub

    <Fact>
    Public Sub ModuleEditorSettingsAreSavedAndReadBack()
        Dim tabId As Object = AddTab()
        Dim moduleId As Integer = AddMessageModule(tabId, "Inbox")
        Dim admin As Browser = Browser.SignIn(_site, "admin", "admin")
        Dim settings As String = "Admin/modulesettings.aspx?tabid=" & tabId.ToString() & "&mid=" & moduleId
        ' The settings page for a message module shows that module's own editor, with a "Messages"
        ' tab. The mailbox choice and the grid width saved there are read back on a fresh fetch.
        admin.Get(settings)
        Assert.Contains(">Messages</a>", admin.Page)
        admin.PostBack(settings, "Apply", "moduleTitle", "Inbox", "cacheTime", "0", "MailboxList", "out", "GridWidth", "420")
        Assert.Contains("The settings are saved.", admin.Page)

        admin.Get(settings)
        Assert.Contains("<option selected=""selected"" value=""out"">", admin.Page)
        ' The width field's name has a control prefix before $GridWidth, which [^"]* skips.
        Assert.Matches("value=""420""[^>]*name=""[^""]*\$GridWidth""", admin.Page)
    End Sub

    <Fact>
    Public Sub HotListsAddedInTheHotListEditorAreKeptForTheModule()
        ' Only this test inserts this definition, so the lookup by friendly name in
        ' AddMessageModule finds exactly one row.
        _site.Sql("INSERT INTO ModuleDefinitions (PortalID, FriendlyName, DesktopSrc) VALUES (1, 'Sales Hot List', 'DesktopModules/SalesHotList.ascx')")
        Dim tabId As Object = AddTab()
        Dim moduleId As Integer = AddMessageModule(tabId, "Hot", "Sales Hot List")
        Dim admin As Browser = Browser.SignIn(_site, "admin", "admin")
        Dim settings As String = "Admin/modulesettings.aspx?tabid=" & tabId.ToString() & "&mid=" & moduleId
        admin.Get(settings)
        ' One named list is added first, then the defaults. The expected order shows the added
        ' list first, followed by the six default lists, all as options whose values start with
        ' "List".
        admin.PostBack(settings, "Add", "HotListName", "Favourites")
        admin.PostBack(settings, "Create the default lists")

        admin.Get(settings)
        Dim names As String() = Regex.Matches(admin.Page, "<option value=""List\d+"">([^<]*)</option>").Cast(Of Match).Select(Function(m) m.Groups(1).Value).ToArray()
        Assert.Equal({"Favourites", "Top Sellers", "Bottom Sellers", "High Profit $", "High Profit %", "Low Profit $", "Low Profit %"}, names)
    End Sub

    <Fact>
    Public Sub AccessRightChosenInTheSecurityTabIsSaved()
        Dim tabId As Object = AddTab()
        Dim moduleId As Integer = AddMessageModule(tabId, "Notes")
        Dim admin As Browser = Browser.SignIn(_site, "admin", "admin")
        Dim settings As String = "Admin/modulesettings.aspx?tabid=" & tabId.ToString() & "&mid=" & moduleId
        admin.Get(settings)
        admin.PostBack(settings, "Add access right...")
        ' "Add access right..." opens the rights selector. Its org-type list's full name is found,
        ' and a postback with that list as the event target applies the choice -3.
        Dim orgTypes As String = Regex.Match(admin.Page, "name=""([^""]*\$RightsSelector\$OrgTypes)""").Groups(1).Value
        admin.PostBack(settings, "", "__EVENTTARGET", orgTypes, "OrgTypes", "-3")
        admin.PostBack(settings, "", "btnSelect", "Add")
        admin.PostBack(settings, "Apply", "moduleTitle", "Notes", "cacheTime", "0")
        ' The Modules row stores the right as "-3:0:0". The settings page shows it back as
        ' "Authenticated : Any : Any".
        Assert.Equal("-3:0:0", _site.Sql("SELECT AccessRights FROM Modules WHERE ModuleID = " & moduleId))
        admin.Get(settings)
        Assert.Matches("Authenticated : Any : Any", admin.Page)
    End Sub

End Class
