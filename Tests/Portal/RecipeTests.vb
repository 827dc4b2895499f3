Imports System.Net
Imports System.Text.RegularExpressions

''' <summary>
''' The portal with the recipe test data (RecipeSeed.sql) in its recipe database and its recipe module
''' set to the system Kitchen with the groups Soups and "Desserts and Breads", before any request.
''' </summary>
Public Class RecipeSite
    Inherits PortalSite

    ''' <summary>
    ''' These are query-string parts that name seeded recipes by id. Tests append them to the viewer
    ''' URLs.
    ''' </summary>
    Public Const Soup As String = "rid=70000000-0000-0000-0000-000000000001"
    Public Const Cake As String = "rid=70000000-0000-0000-0000-000000000002"
    Public Const Bread As String = "rid=70000000-0000-0000-0000-000000000003"

    Public Sub New()
        ' The whole seed script runs as one command on recipe.system. It is read from the Portal
        ' folder under the test output directory.
        Sql(File.ReadAllText(Path.Combine(AppContext.BaseDirectory, "Portal", "RecipeSeed.sql")), "recipe.system")
        ' Three UPDATEs in one batch on recipe.portal set the module's recipe system and viewer
        ' group slots 1 and 3. The tests later pick those slots by posting ViewerGroup.1 and
        ' ViewerGroup.3.
        Sql("UPDATE ModuleSettings SET SettingValue = '5e000000-0000-0000-0000-000000000001' WHERE SettingName = 'RecipeSystem'" & vbLf &
                "UPDATE ModuleSettings SET SettingValue = '60000000-0000-0000-0000-000000000001' WHERE SettingName = 'ViewerGroup1'" & vbLf &
                "UPDATE ModuleSettings SET SettingValue = '60000000-0000-0000-0000-000000000002' WHERE SettingName = 'ViewerGroup3'", "recipe.portal")
    End Sub

End Class

''' <summary>
''' The recipe module on the Home tab and the recipe viewers, in a browser session.
''' </summary>
Public Class RecipeTests
    Implements IClassFixture(Of RecipeSite)

    ''' <summary>
    ''' The fixture is shared by every test in the class, so counts such as views and tracking rows
    ''' keep growing across tests. Tests that check them measure the change from a value read first.
    ''' </summary>
    Private ReadOnly _site As RecipeSite

    Public Sub New(ByVal site As RecipeSite)
        _site = site
    End Sub

    ''' <summary>The module's group, new-and-modified and language buttons; "*" marks the selected one.</summary>
    Private Shared Function ModuleButtons(ByVal page As String) As String()
        ' The lazy \w*? leaves "Selected" for the optional group. For example, class
        ' "RecipeModuleButtonSelected" with value "English" gives "English*", whereas a greedy \w*
        ' would consume "Selected" and no star would be added. Values are HTML-decoded and their
        ' whitespace is collapsed, so "New &amp; Modified" becomes "New & Modified".
        Return Regex.Matches(page, "value=""([^""]*)"" id=""[^""]*"" class=""RecipeModule\w*?(Selected)?""").Cast(Of Match).Select(
            Function(m) Regex.Replace(WebUtility.HtmlDecode(m.Groups(1).Value), "\s+", " ").Trim() & If(m.Groups(2).Success, "*", "")).ToArray()
    End Function

    Private Shared Function Listed(ByVal page As String, ByVal list As String) As String()
        ' list is the prefix of the anchors' class, for example "RecipeList" or "RecipeHistory".
        ' The texts are returned in page order without decoding.
        Return Regex.Matches(page, "class=""" & list & "Button"">([^<]*)</a>").Cast(Of Match).Select(Function(m) m.Groups(1).Value).ToArray()
    End Function

    Private Function Viewer(ByVal b As Browser, ByVal query As String) As String
        ' The viewer page is returned and is also left in b.Page for later postbacks.
        Return b.Get("RecipeModules/RecipeViewer.aspx?" & query)
    End Function

    <Fact>
    Public Sub ModuleShowsItsViewerGroupsAndLanguages()
        Dim b As New Browser(_site)
        Assert.Equal({"Soups", "Desserts and Breads", "New & Modified", "English*", "Español"}, ModuleButtons(b.Get("DesktopDefault.aspx")))
    End Sub

    <Fact>
    Public Sub OnlyEditorsGetTheEditLinkToTheModulesSettings()
        Dim b As New Browser(_site)
        ' An anonymous request for the default page has no Edit link.
        Assert.DoesNotContain(">Edit</a>", b.Get(""))
        b.PostBack("", "", "email", "admin", "password", "admin", "SigninBtn", "Sign In")
        b.Get("")
        ' Clicking Edit by its link text makes the server answer with a redirect, so the settings
        ' URL is read from Location.
        b.PostBack("", "Edit")
        Assert.Matches("^/RecipeModules/EditRecipeModule\.aspx\?Mid=\d+&tabid=1&tabindex=0$", b.Location)
        ' The settings page preselects Kitchen, the recipe system that the fixture set.
        Assert.Contains("selected=""selected"" value=""5e000000-0000-0000-0000-000000000001"">Kitchen</option>", b.Get(b.Location))
    End Sub

    <Fact>
    Public Sub GroupShowsItsRecipesInOrderAndOpensThemInTheViewer()
        Dim b As New Browser(_site)
        b.Get("DesktopDefault.aspx")
        ' PostBack resolves the pattern to the full name of the slot 3 button. Posting any value
        ' under that name counts as pressing the button.
        b.PostBack("DesktopDefault.aspx", "", "ViewerGroup\.3\.[^""]*", "x")
        Assert.Equal({"Chocolate Cake", "Old Bread"}, Listed(b.Page, "RecipeList"))
        Assert.Contains("Desserts and Breads*", ModuleButtons(b.Page))
        ' The link is relative ("./"), and HtmlDecode turns &amp; in its query back into &.
        Dim link As String = Regex.Match(b.Page, "href=""\./(RecipeModules/RecipeViewer\.aspx\?[^""]*)"" class=""RecipeListButton"">Old Bread").Groups(1).Value
        Assert.Contains("Knead the dough.", b.Get(WebUtility.HtmlDecode(link)))
    End Sub

    <Fact>
    Public Sub NewAndModifiedListsTheRecentRecipesOfAllGroupsOnce()
        Dim b As New Browser(_site)
        b.Get("DesktopDefault.aspx")
        ' Slot 0 gives the new-and-modified list. Its two recipes come from different groups, each
        ' is listed once, and each carries one New marker.
        b.PostBack("DesktopDefault.aspx", "", "ViewerGroup\.0\.[^""]*", "x")
        Assert.Equal({"Tomato Soup", "Chocolate Cake"}, Listed(b.Page, "RecipeList"))
        Assert.Equal(2, Regex.Matches(b.Page, "<span class=""RecipeListNew"">New</span>").Count)
    End Sub

    <Fact>
    Public Sub LanguageSwitchShowsTheOtherLanguagesTexts()
        Dim b As New Browser(_site)
        b.Get("DesktopDefault.aspx")
        ' Posting the button whose name ends in this id switches the module to Español, as the
        ' next assertion shows.
        b.PostBack("DesktopDefault.aspx", "", "1a000000-0000-0000-0000-000000000002", "x")
        Assert.Equal({"Sopas", "Postres y panes", "New & Modified", "English", "Español*"}, ModuleButtons(b.Page))
        b.PostBack("DesktopDefault.aspx", "", "ViewerGroup\.1\.[^""]*", "x")
        Assert.Equal({"Sopa de tomate"}, Listed(b.Page, "RecipeList"))
        ' A plain GET still shows Español, so the choice is kept between requests of the session.
        Assert.Equal({"Sopas", "Postres y panes", "New & Modified", "English", "Español*"}, ModuleButtons(b.Get("DesktopDefault.aspx")))

        ' gid and lid in the query set the group and the language the viewer shows.
        Viewer(b, RecipeSite.Soup & "&gid=60000000-0000-0000-0000-000000000001&lid=1a000000-0000-0000-0000-000000000002")
        For Each text As String In {"Sopa de tomate", "Sopas", "Ingredientes", "Tomates", "Preparación", "Picar los tomates.", "Notas", "Servir caliente."}
            Assert.Contains(">" & text & "<", b.Page)
        Next
        ' The English ingredient name must not appear once the other language is chosen.
        Assert.DoesNotContain("Tomatoes", b.Page)
        ' The language button leads to the recipe's other language.
        Assert.Matches("pnlLanguageButton""[^>]*rid=70000000-0000-0000-0000-000000000001&amp;lid=1a000000-0000-0000-0000-000000000001", b.Page)
    End Sub

    <Fact>
    Public Sub RecipeShowsItsHeadersStepsColumnsProceduresNotesAndUtensils()
        Dim b As New Browser(_site)
        Viewer(b, RecipeSite.Soup & "&gid=60000000-0000-0000-0000-000000000001&lid=1a000000-0000-0000-0000-000000000001")
        ' Everything from pnlRecipeView onwards has its tags replaced by spaces and its whitespace
        ' collapsed, so the assertions compare the visible text in order. Entities such as &nbsp;
        ' stay undecoded.
        Dim text As String = Regex.Replace(Regex.Replace(b.Page.Substring(b.Page.IndexOf("pnlRecipeView")), "<[^>]*>", " "), "\s+", " ")
        Assert.Contains("Tomato Soup Soups Yield : 4 portions Created: ", text)
        Assert.Contains("Time : 30 minutes Revised: ", text)
        Assert.Contains("Ingredients Quantity Procedure Single batch Double batch " &
                        "Tomatoes Onion 1 kg &nbsp; 2 kg 2 pieces Chop the tomatoes and the onion. " &
                        "Vegetable stock 1 litre &nbsp; Simmer in the stock for 20 minutes. Notes Serve hot. Utensils Large pot", text)
        Assert.Contains("RecipeLayout SideBySide", b.Page)
    End Sub

    <Fact>
    Public Sub EachLayoutModeShowsTheRecipeInItsLayout()
        Dim b As New Browser(_site)
        Try
            For Each layout As String In {"SideBySide", "Stacked", "Staged", "StackedIngredientsRight"}
                ' The layout mode stored is the name's index in the array: SideBySide 0, Stacked
                ' 1, Staged 2, StackedIngredientsRight 3.
                _site.Sql("UPDATE [Recipe.Recipes] SET RecipeLayoutMode = " & Array.IndexOf({"SideBySide", "Stacked", "Staged", "StackedIngredientsRight"}, layout) & " WHERE RecipeName = 'Chocolate Cake'", "recipe.system")
                Viewer(b, RecipeSite.Cake)
                Assert.Contains("class=""RecipeLayout " & layout & """", b.Page)
                Assert.Contains(">Dark chocolate<", b.Page)
                Assert.Contains(">Melt the chocolate.<", b.Page)
            Next
        Finally
            ' Finally leaves the cake in mode 1 even when an assertion fails, because the fixture
            ' is shared.
            _site.Sql("UPDATE [Recipe.Recipes] SET RecipeLayoutMode = 1 WHERE RecipeName = 'Chocolate Cake'", "recipe.system")
        End Try
    End Sub

    <Fact>
    Public Sub HistoryListsTheRecipesSeenLatestFirst()
        Dim b As New Browser(_site)
        Viewer(b, RecipeSite.Soup)
        Viewer(b, RecipeSite.Cake)
        Viewer(b, RecipeSite.Soup)
        ' History is an image button posted with coordinates. The soup was viewed twice but is
        ' listed once, as the latest.
        b.PostBack("RecipeModules/RecipeViewer.aspx?" & RecipeSite.Soup, "", "cmdHistory.x", "1", "cmdHistory.y", "1")
        Assert.Equal({"Tomato Soup", "Chocolate Cake"}, Listed(b.Page, "RecipeHistory"))
    End Sub

    <Fact>
    Public Sub ImageOfTheRecipeOpensInTheImageViewer()
        Dim b As New Browser(_site)
        Viewer(b, RecipeSite.Soup)
        b.PostBack("RecipeModules/RecipeViewer.aspx?" & RecipeSite.Soup, "", "cmdImages.x", "1", "cmdImages.y", "1")
        Dim imageViewer As String = b.Page.Substring(b.Page.IndexOf("id=""pnlImageViewer"""))
        Assert.Contains("<h4 class=""RecipeNoteText"">Plating</h4><div>Garnish with basil.</div>", imageViewer)
        ' The image URL in the viewer is relative ("../"), so the captured part is appended to the
        ' site URL.
        Dim src As String = Regex.Match(imageViewer, "<img src=""\.\./(images/ImageViewer\.aspx\?rid=70000000-0000-0000-0000-000000000001&iid=1e000000-0000-0000-0000-000000000001&itype=\.jpg&[^""]*)""").Groups(1).Value
        Using client As New WebClient
            ' The separate WebClient sends none of the session's cookies. ExecuteScalar gives the
            ' first row's ImageData.
            Assert.Equal(CType(_site.Sql("SELECT ImageData FROM [Recipe.Images]", "recipe.system"), Byte()), client.DownloadData(_site.Url & src))
            Assert.Equal("image/jpeg", client.ResponseHeaders("Content-Type"))
        End Using
    End Sub

    <Fact>
    Public Sub GetMediaShowsAMediaItemWithItsNotesAndNothingForAnEmptyId()
        ' The number of tracking rows with this RecipeImageId is compared before and after the
        ' call.
        Dim tracked As String = "SELECT COUNT(*) FROM [Recipe.Tracking] WHERE RecipeImageId = '2e000000-0000-0000-0000-000000000001'"
        Dim before As Integer = CInt(_site.Sql(tracked, "recipe.system"))
        Using client As New WebClient
            client.Headers("Content-Type") = "application/json; charset=utf-8"
            ' GetMedia is called as a JSON page method. Its id is four ids joined by dots.
            Dim media As String = client.UploadString(_site.Url & "RecipeModules/RecipeViewer.aspx/GetMedia", "{""id"":""1a000000-0000-0000-0000-000000000001.60000000-0000-0000-0000-000000000001.70000000-0000-0000-0000-000000000001.1e000000-0000-0000-0000-000000000001""}")
            Assert.Contains("ImageViewer.aspx?rid=70000000-0000-0000-0000-000000000001&iid=1e000000-0000-0000-0000-000000000001", media)
            Assert.Contains("Garnish with basil.", media)
            Assert.Equal(before + 1, CInt(_site.Sql(tracked, "recipe.system")))
            client.Headers("Content-Type") = "application/json; charset=utf-8"
            ' An empty id returns an empty string, wrapped by the page method in the "d" property.
            Assert.Equal("{""d"":""""}", client.UploadString(_site.Url & "RecipeModules/RecipeViewer.aspx/GetMedia", "{""id"":""""}"))
        End Using
    End Sub

    <Fact>
    Public Sub EachViewOfBothViewersRaisesTheViewCountAndIsTracked()
        Dim before As Integer = CInt(_site.Sql("SELECT RecipeViewCount FROM [Recipe.Recipes] WHERE RecipeName = 'Old Bread'", "recipe.system"))
        Dim tracked As Integer = CInt(_site.Sql("SELECT COUNT(*) FROM [Recipe.Tracking] WHERE RecipeId = '70000000-0000-0000-0000-000000000003'", "recipe.system"))
        Dim b As New Browser(_site)
        Viewer(b, RecipeSite.Bread)
        Assert.Contains(">Knead the dough.<", b.Get("RecipeModules/RecipeViewerNoNav.aspx?" & RecipeSite.Bread))
        ' One view in each viewer raises RecipeViewCount by two, while the tracking rows for the
        ' recipe grow by one.
        Assert.Equal(before + 2, CInt(_site.Sql("SELECT RecipeViewCount FROM [Recipe.Recipes] WHERE RecipeName = 'Old Bread'", "recipe.system")))
        Assert.Equal(tracked + 1, CInt(_site.Sql("SELECT COUNT(*) FROM [Recipe.Tracking] WHERE RecipeId = '70000000-0000-0000-0000-000000000003'", "recipe.system")))
    End Sub

    <Fact>
    Public Sub WithoutLanguageAndGroupTheRecipeShowsInTheDefaultLanguageWithoutGroup()
        Dim b As New Browser(_site)
        ' With no lid or gid, the name is shown and the group span is left empty.
        Viewer(b, RecipeSite.Soup)
        Assert.Contains("<span id=""rdRecipe_RecipeName"">Tomato Soup</span>", b.Page)
        Assert.Contains("<span id=""rdRecipe_RecipeGroupName""></span>", b.Page)
    End Sub

    <Fact>
    Public Sub BackWithNothingEarlierReturnsToTheDesktopTabOfTheModule()
        Dim b As New Browser(_site)
        Viewer(b, RecipeSite.Cake)
        b.PostBack("RecipeModules/RecipeViewer.aspx?" & RecipeSite.Cake, "", "cmdBack.x", "1", "cmdBack.y", "1")
        ' With no earlier desktop page in the session, Back redirects to the default desktop page.
        Assert.Equal("/DesktopDefault.aspx", b.Location)
        b.Get("DesktopDefault.aspx?tabindex=0&tabid=1")
        Viewer(b, RecipeSite.Cake)
        b.PostBack("RecipeModules/RecipeViewer.aspx?" & RecipeSite.Cake, "", "cmdBack.x", "1", "cmdBack.y", "1")
        ' After the tab page has been requested, Back returns to that exact URL.
        Assert.Equal("/DesktopDefault.aspx?tabindex=0&tabid=1", b.Location)
    End Sub

End Class
