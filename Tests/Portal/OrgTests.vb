Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.RegularExpressions

''' <summary>
''' The portal with three more users (password "pw"): cook, clerk and boss.
''' </summary>
Public Class OrgSite
    Inherits PortalSite

    ''' <summary>
    ''' The password is stored as the SHA-256 digest of the UTF-8 bytes of "pw", written as
    ''' uppercase hex with the dashes from BitConverter removed (64 characters). The three users are
    ''' inserted in one statement. Each one's Email holds the short name that Browser.SignIn later
    ''' posts in its email field.
    ''' </summary>
    Public Sub New()
        Dim hash As String = BitConverter.ToString(SHA256.Create().ComputeHash(Encoding.UTF8.GetBytes("pw"))).Replace("-", "")
        Sql("INSERT INTO Users (Name, Password, Email) VALUES ('Cook', '" & hash & "', 'cook'), ('Clerk', '" & hash & "', 'clerk'), ('Boss', '" & hash & "', 'boss')")
    End Sub

    Public Function UserId(ByVal email As String) As String
        ' ExecuteScalar returns the first column of the first matching row, so if two users shared
        ' an email, only one UserID would come back. CStr turns the id into the text that list
        ' values are posted as.
        Return CStr(Sql("SELECT UserID FROM Users WHERE Email = '" & email & "'"))
    End Function

    ''' <summary>
    ''' A Contacts module with that title and access rights on the Home tab.
    ''' </summary>
    Public Function AddModule(ByVal title As String, ByVal accessRights As String) As String
        ' The INSERT…SELECT copies the ModuleDefID of the definition named Contacts and places the
        ' module on tab 1 in ContentPane at order 9, editable by Admins and not cached. The
        ' batch's second statement, SELECT SCOPE_IDENTITY(), supplies the new ModuleID as the
        ' scalar result.
        Return CStr(Sql("INSERT INTO Modules (TabID, ModuleDefID, ModuleOrder, PaneName, ModuleTitle, AuthorizedEditRoles, CacheTime, ShowMobile, AccessRights, IsFrame) " &
            "SELECT 1, ModuleDefID, 9, 'ContentPane', '" & title & "', 'Admins;', 0, 0, '" & accessRights & "', 0 FROM ModuleDefinitions WHERE FriendlyName = 'Contacts'; SELECT SCOPE_IDENTITY()"))
    End Function

End Class

''' <summary>
''' The organisation manager on the Admin tab, in the admin's browser session: types, roles, rights,
''' organisations and members, and what the rights let users see.
''' </summary>
Public Class OrgTests
    Implements IClassFixture(Of OrgSite)

    ''' <summary>
    ''' Every postback in these tests goes to this URL, so the posted form is always the
    ''' organisation manager's form.
    ''' </summary>
    Private Const AdminTab As String = "DesktopDefault.aspx?tabindex=1&tabid=2"
    ''' <summary>
    ''' xUnit builds one OrgSite for the whole class and shares it with every test. Data added by
    ''' one test stays visible to the others, which is why each test uses its own type names.
    ''' </summary>
    Private ReadOnly _site As OrgSite

    Public Sub New(ByVal site As OrgSite)
        _site = site
    End Sub

    ''' <summary>
    ''' The user's home page; the admin's organisation manager.
    ''' </summary>
    Private Function SignIn(ByVal email As String) As Browser
        ' The admin signs in with password "admin" and the seeded users with "pw". Only the
        ' admin's session then loads AdminTab, so that later PostBacks find the manager's form in
        ' Page. A user's Page stays on the page reached after sign-in, and that page is what Sees
        ' searches.
        Dim b As Browser = Browser.SignIn(_site, email, If(email = "admin", "admin", "pw"))
        If email = "admin" Then b.Get(AdminTab)
        Return b
    End Function

    ''' <summary>
    ''' The value of the option with that text.
    ''' </summary>
    Private Shared Function Value(ByVal b As Browser, ByVal text As String) As String
        ' This returns the digits of the first option anywhere on the page whose text is exactly
        ' the given text. For example, <option value="17">Unit</option> gives "17". It returns ""
        ' when nothing matches.
        Return Regex.Match(b.Page, "value=""(\d+)"">" & text & "</option>").Groups(1).Value
    End Function

    ''' <summary>
    ''' The texts of a list's options.
    ''' </summary>
    Private Shared Function Items(ByVal b As Browser, ByVal list As String) As String()
        ' list is used as a regex fragment after a "$" in the select's name, which is why callers
        ' escape it ("RightsEdit\$Rights"). Singleline lets the lazy .*? cross lines and stop at
        ' the first </select>. When there is no such select, html is "" and the result is an empty
        ' array.
        Dim html As String = Regex.Match(b.Page, "name=""[^""]*\$" & list & """.*?</select>", RegexOptions.Singleline).Value
        ' Option texts come back in page order and are not HTML-decoded.
        Return Regex.Matches(html, ">([^<]*)</option>").Cast(Of Match).Select(Function(m) m.Groups(1).Value).ToArray()
    End Function

    ''' <summary>
    ''' The full name of the check box of a check box list that has that value.
    ''' </summary>
    Private Shared Function CheckBox(ByVal b As Browser, ByVal list As String, ByVal value As String) As String
        ' The result is a full name such as prefix$RoleRights$2. Posting that name with the role's
        ' id as its value ticks the box. The match requires the value attribute to come directly
        ' after the name attribute.
        Return Regex.Match(b.Page, "name=""([^""]*\$" & list & "\$\d+)"" value=""" & value & """").Groups(1).Value
    End Function

    ''' <summary>
    ''' Chooses in the lists OrgTypes, Orgs, Roles and Members (an empty value is none) and posts each choice.
    ''' </summary>
    Private Function Choose(ByVal b As Browser, ByVal type As String, Optional ByVal org As String = "", Optional ByVal role As String = "", Optional ByVal member As String = "") As String()
        ' chosen gathers name/value pairs, so each postback sends all earlier choices again
        ' together with the new one.
        Dim chosen As New List(Of String)
        For Each c As String() In New String()() {New String() {"OrgTypes", type}, New String() {"Orgs", org}, New String() {"Roles", role}, New String() {"Members", member}}
            ' An empty argument skips that list. This lets Choose(b, type, "", role) pick a type
            ' and a role without choosing an organisation.
            If c(1) = "" Then Continue For
            chosen.AddRange(c)
            ' __EVENTTARGET is set to the full name of the list just chosen, read from the page
            ' left by the previous choice. The page therefore treats the post as a change of that
            ' list.
            b.PostBack(AdminTab, "", chosen.Concat({"__EVENTTARGET", Regex.Match(b.Page, "name=""([^""]*\$" & c(0) & ")""").Groups(1).Value}).ToArray())
        Next
        ' The result is a flat array of pairs, for example {"OrgTypes", "5", "Orgs", "9"}, which
        ' callers post again together with a button.
        Return chosen.ToArray()
    End Function

    Private Function AddType(ByVal b As Browser, ByVal name As String, Optional ByVal contains As String = "0") As String
        b.PostBack(AdminTab, "New type")
        ' The name is posted as the type's code too. contains becomes SubOrgType: "0" by default,
        ' or the id of another type, as the test does for Region.
        b.PostBack(AdminTab, "Add type", "NewOrgType", name, "NewOrgTypeCode", name, "SubOrgType", contains)
        Return Value(b, name)
    End Function

    Private Function AddRole(ByVal b As Browser, ByVal type As String, ByVal name As String) As String
        ' Each Add… helper first selects the type, then posts the same choices with both the "New
        ' …" link and the "Add …" link, so the selection survives both round trips.
        Dim chosen As String() = Choose(b, type)
        b.PostBack(AdminTab, "New role", chosen)
        b.PostBack(AdminTab, "Add role", chosen.Concat({"NewRole", name}).ToArray())
        Return Value(b, name)
    End Function

    Private Function AddOrg(ByVal b As Browser, ByVal type As String, ByVal name As String, ByVal code As String) As String
        Dim chosen As String() = Choose(b, type)
        b.PostBack(AdminTab, "New organization", chosen)
        b.PostBack(AdminTab, "Add organization", chosen.Concat({"NewOrg", name, "NewOrgCode", code}).ToArray())
        Return Value(b, name)
    End Function

    Private Function AddRight(ByVal b As Browser, ByVal type As String, ByVal name As String, ByVal code As String) As String
        Dim chosen As String() = Choose(b, type)
        b.PostBack(AdminTab, "New right", chosen)
        ' The link text "Add Right" must match exactly, including case. "on" is the value a ticked
        ' check box posts.
        b.PostBack(AdminTab, "Add Right", chosen.Concat({"RightsName", name, "RightsCode", code, "chkIsInferrable", "on"}).ToArray())
        Return Value(b, name)
    End Function

    Private Sub AddMember(ByVal b As Browser, ByVal type As String, ByVal org As String, ByVal role As String, ByVal email As String)
        Dim chosen As String() = Choose(b, type, org, role)
        b.PostBack(AdminTab, "New member", chosen)
        ' The member list takes the user's UserID as its value, not their email.
        b.PostBack(AdminTab, "Add member", chosen.Concat({"NewMemberList", _site.UserId(email)}).ToArray())
    End Sub

    Private Function Sees(ByVal email As String, ByVal title As String) As Boolean
        ' Each call signs in afresh, and the test looks for the module title inside a span.
        Return SignIn(email).Page.Contains(">" & title & "</span>")
    End Function

    <Fact>
    Public Sub MemberOfAUnitSeesTheModuleOfItsRoleRightAsDoesTheRegionRoleThatInfersIt()
        Dim b As Browser = SignIn("admin")
        Dim unit As String = AddType(b, "Unit")
        ' Region's SubOrgType is the Unit type's id.
        Dim region As String = AddType(b, "Region", unit)
        Dim manager As String = AddRole(b, unit, "Manager")
        Dim director As String = AddRole(b, region, "Director")
        Dim right As String = AddRight(b, unit, "Review sales", "ReviewSalesUnit")
        Dim chosen As String() = Choose(b, unit).Concat({"RightsEdit\$Rights", right}).ToArray()
        ' This post, with no link, selects the right in RightsEdit so that the role check box
        ' lists for that right are on the page before they are ticked.
        b.PostBack(AdminTab, "", chosen)
        b.PostBack(AdminTab, "Update roles", chosen.Concat({CheckBox(b, "RoleRights", manager), manager}).ToArray())
        ' Director is a Region role. It is ticked in the inferring list, not in the direct list.
        b.PostBack(AdminTab, "Update inferring roles", chosen.Concat({CheckBox(b, "RoleInferredRights", director), director}).ToArray())
        Assert.Matches("checked=""checked"" value=""" & director & """ /><label[^>]*>Director \[Region\]", b.Page)

        Dim north As String = AddOrg(b, region, "North", "R1")
        Dim harbor As String = AddOrg(b, unit, "Harbor", "101")
        ' Harbor is added as a member organisation of North, and the assertion that follows
        ' expects its codes ("101", "R1") in the row for Harbor in the "cyvofen" database.
        b.PostBack(AdminTab, "Add", Choose(b, region, north).Concat({"NewMemberOrg", harbor}).ToArray())
        Assert.Equal("101 R1", _site.Sql("SELECT Unit_Number + ' ' + Unit_District FROM Dim_Unit WHERE Unit_Key = " & harbor, "cyvofen"))

        AddMember(b, unit, harbor, manager, "cook")
        AddMember(b, region, north, director, "boss")
        ' The rights string is built as type id:0:right id. For example, a unit id of 3 and a
        ' right id of 7 give "3:0:7".
        _site.AddModule("Harbor sales", unit & ":0:" & right)
        ' Cook sees the module through Manager in Harbor, and Boss through Director in North,
        ' which contains Harbor. Clerk has no membership.
        Assert.True(Sees("cook", "Harbor sales"))
        Assert.True(Sees("boss", "Harbor sales"))
        Assert.False(Sees("clerk", "Harbor sales"))

        ' Passing the member's UserID as the fourth choice selects the membership whose roles
        ' MemberRoles shows.
        Dim member As String() = Choose(b, unit, harbor, manager, _site.UserId("cook"))
        Assert.Equal({"Harbor: Manager"}, Items(b, "MemberRoles"))
        b.PostBack(AdminTab, "Remove member", member)
        Assert.False(Sees("cook", "Harbor sales"))
    End Sub

    <Fact>
    Public Sub TypeIsRenamedAndIsDeletedOnlyWithoutOrganizations()
        Dim b As Browser = SignIn("admin")
        Dim type As String = AddType(b, "Area")
        Dim org As String = AddOrg(b, type, "West", "W1")
        Dim chosen As String() = Choose(b, type)
        ' The update button is posted as an ordinary field, by its name and value, because it is a
        ' submit button rather than a postback link.
        b.PostBack(AdminTab, "", chosen.Concat({"OrgTypeEdit\$Name", "Zone", "OrgTypeEdit\$Code", "Zone", "OrgTypeEdit\$btnUpdate", "Update type"}).ToArray())
        Assert.Contains("Zone", Items(b, "OrgTypes"))
        Assert.DoesNotContain("Area", Items(b, "OrgTypes"))

        ' While West still exists, deleting the type leaves it in the list.
        b.PostBack(AdminTab, "Delete type", Choose(b, type))
        Assert.Contains("Zone", Items(b, "OrgTypes"))
        b.PostBack(AdminTab, "Delete organization", Choose(b, type, org))
        Assert.Empty(Items(b, "Orgs"))
        b.PostBack(AdminTab, "Delete type", Choose(b, type))
        Assert.DoesNotContain("Zone", Items(b, "OrgTypes"))
    End Sub

    <Fact>
    Public Sub RoleIsRenamedAndDeleted()
        Dim b As Browser = SignIn("admin")
        Dim type As String = AddType(b, "Kitchen")
        Dim role As String = AddRole(b, type, "Chef")
        b.PostBack(AdminTab, "", Choose(b, type, "", role).Concat({"OrgRoleEdit\$Name", "Head Chef", "OrgRoleEdit\$btnUpdate", "Update role"}).ToArray())
        Assert.Equal({"Head Chef"}, Items(b, "Roles"))
        b.PostBack(AdminTab, "Delete role", Choose(b, type, "", role))
        Assert.Empty(Items(b, "Roles"))
    End Sub

    <Fact>
    Public Sub RightsCodeIsUniqueAndTheRightIsRenamedAndDeleted()
        Dim b As Browser = SignIn("admin")
        Dim type As String = AddType(b, "Bar")
        Dim right As String = AddRight(b, type, "Pour", "Pour")
        AddRight(b, type, "Again", "Pour")
        ' A second right with the code "Pour" is refused with this alert, and the list still holds
        ' only the first right.
        Assert.Contains("alert('Unable to add/update this right');", b.Page)
        Assert.Equal({"Pour"}, Items(b, "RightsEdit\$Rights"))

        ' Reloading gives the next postbacks a fresh form instead of the page left by the refused
        ' add.
        b.Get(AdminTab)
        Dim chosen As String() = Choose(b, type).Concat({"RightsEdit\$Rights", right}).ToArray()
        b.PostBack(AdminTab, "", chosen)
        ' Keeping the code "Pour" is accepted because the right being updated is the one that owns
        ' it.
        b.PostBack(AdminTab, "Update Right", chosen.Concat({"RightsName", "Serve", "RightsCode", "Pour"}).ToArray())
        Assert.Equal({"Serve"}, Items(b, "RightsEdit\$Rights"))
        b.PostBack(AdminTab, "Delete right", chosen)
        Assert.Empty(Items(b, "RightsEdit\$Rights"))
    End Sub

    <Fact>
    Public Sub AccessRightIsRemovedInTheSettingsOfAModuleChosenInTheTabLayout()
        Dim moduleId As String = _site.AddModule("Notices", "-3:0:0;-2:0:0")
        Dim b As Browser = SignIn("admin")
        b.Get("Admin/TabLayout.aspx?tabid=1")
        ' The module is chosen in ContentPane's list. The edit button is an image button, so it
        ' posts x/y coordinates, and the response redirects to the module's settings.
        b.PostBack("Admin/TabLayout.aspx?tabid=1", "", "ContentPane\$ModulesList", moduleId, "ContentPane$btnEditModule.x", "1", "ContentPane$btnEditModule.y", "1")
        Dim settings As String = b.Location.TrimStart("/"c)
        b.Get(settings)
        ' The regex takes the postback target of the link that follows the entry text
        ' "Authenticated : Any : Any". The quotes in that link appear as &#39;.
        b.PostBack(settings, "", "__EVENTTARGET", Regex.Match(b.Page, "Authenticated : Any : Any\s*<a href=""javascript:__doPostBack\(&#39;([^&]*)").Groups(1).Value)
        b.PostBack(settings, "Apply", "moduleTitle", "Notices", "cacheTime", "0")
        ' After Apply, only "-2:0:0" remains in AccessRights, so the entry that was clicked has
        ' been removed.
        Assert.Equal("-2:0:0", _site.Sql("SELECT AccessRights FROM Modules WHERE ModuleID = " & moduleId))
    End Sub

End Class
