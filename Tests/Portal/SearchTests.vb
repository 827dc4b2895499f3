Imports System.Drawing
Imports System.Net
Imports System.Text.RegularExpressions

''' <summary>
''' The recipe search, the recipe module's settings page and the imager, on the portal with the
''' recipe test data (RecipeSite).
''' </summary>
Public Class SearchTests
    Implements IClassFixture(Of RecipeSite)

    ''' <summary>
    ''' The RecipeSite fixture that xUnit shares across this class's tests, so database changes made
    ''' by one test, such as the Tabs update or the admin's module settings, can carry over to the
    ''' others.
    ''' </summary>
    Private ReadOnly _site As RecipeSite
    ''' <summary>
    ''' Path relative to the site's URL, used both for the search page and as the base of the
    ''' GetRecipeNamesData page-method URL.
    ''' </summary>
    Private Const Search As String = "RecipeModules/RecipeSearchModule.aspx"

    Public Sub New(ByVal site As RecipeSite)
        _site = site
    End Sub

    ''' <summary>The recipes the search lists (after the desktop put the system and language in session).</summary>
    Private Shared Function Found(ByVal b As Browser, ByVal text As String) As String()
        ' With no text, a plain GET shows the listing without a filter. Otherwise the search form
        ' is posted back with the text and all six section boxes switched on, so a word found in a
        ' title, header, ingredient, procedure, note or utensil all count as a match.
        If text Is Nothing Then
            b.Get(Search)
        Else
            b.PostBack(Search, "", "searchTextbox", text, "searchTitles", "on", "searchHeaders", "on", "searchIngredients", "on",
                       "searchProcedures", "on", "searchNotes", "on", "searchUtensils", "on")
        End If
        ' Takes the text of the first cell of each row whose tag has the class RecipeSearchRow, in
        ' page order and not HTML-decoded. For example, `<tr class="RecipeSearchRow" ...> <td>Old
        ' Bread</td>` yields "Old Bread". A page with no such rows gives an empty array.
        Return Regex.Matches(b.Page, "class=""RecipeSearchRow""[^>]*>\s*<td>([^<]*)</td>").Cast(Of Match).Select(Function(m) m.Groups(1).Value).ToArray()
    End Function

    <Fact>
    Public Sub SearchListsTheRecipesThatHoldTheWordAndNoneForAnUnknownWord()
        Dim b As New Browser(_site)
        ' The desktop page is visited first so that the session holds a system and a language
        ' before the search page is read.
        b.Get("DesktopDefault.aspx")
        ' Assert.Equal compares arrays element by element, so the unfiltered listing must come out
        ' in exactly this order.
        Assert.Equal({"Chocolate Cake", "Old Bread", "Tomato Soup"}, Found(b, Nothing))
        ' Each row's onClick goes to RecipeViewer with the test data's rid, gid and lid. In the
        ' page the quotes are encoded as &#39; and the ampersands as &amp;, which is why the
        ' pattern contains those forms.
        Assert.Matches("onClick=""window.location = &#39;\./RecipeViewer\.aspx\?rid=70000000-0000-0000-0000-000000000003&amp;gid=60000000-0000-0000-0000-000000000002&amp;lid=1a000000-0000-0000-0000-000000000001&#39;", b.Page)
        ' "flour" is found only in Old Bread. "large pot" is a two-word phrase found only in
        ' Tomato Soup.
        Assert.Equal({"Old Bread"}, Found(b, "flour"))
        Assert.Equal({"Tomato Soup"}, Found(b, "large pot"))
        ' A word that no recipe holds gives no rows, and the page shows the no-match message
        ' instead.
        Assert.Empty(Found(b, "caviar"))
        Assert.Contains("No recipe matches the search.", b.Page)
    End Sub

    <Fact>
    Public Sub NameSuggestionsAreTheRecipeNamesInTheLanguage()
        ' The page method is called directly with JSON, with no browser session, so the language
        ' and the system are passed in the request body.
        Using client As New WebClient
            ' Each pair is a language id and the expected contents of the JSON array. The first
            ' language yields one name; the second yields three, in an order that differs from the
            ' search listing.
            For Each language As String() In {New String() {"1a000000-0000-0000-0000-000000000002", """Sopa de tomate"""},
                                              New String() {"1a000000-0000-0000-0000-000000000001", """Tomato Soup"",""Chocolate Cake"",""Old Bread"""}}
                ' ASP.NET page methods accept only a JSON content type, and they wrap their result
                ' in a "d" member.
                client.Headers("Content-Type") = "application/json; charset=utf-8"
                ' This is an exact string comparison, so the order of the names, the quoting and
                ' the absence of spaces all matter. The userName is sent empty.
                Assert.Equal("{""d"":[" & language(1) & "]}", client.UploadString(_site.Url & Search & "/GetRecipeNamesData",
                    "{""currentLanguageId"":""" & language(0) & """,""currentRecipeSystemId"":""5e000000-0000-0000-0000-000000000001"",""userName"":""""}"))
            Next
        End Using
    End Sub

    <Fact>
    Public Sub AdminChoosesTheModulesViewerGroupsAndTheModuleAndTheSearchKeepToThem()
        Dim b As Browser = Browser.SignIn(_site, "admin", "admin")
        ' The module id is read from the Modules table by its title, so the edit URL does not
        ' depend on the identity value the database assigned.
        Dim edit As String = "RecipeModules/EditRecipeModule.aspx?Mid=" & CInt(_site.Sql("SELECT ModuleID FROM Modules WHERE ModuleTitle = 'Recipes'")) & "&tabid=1&tabindex=0"
        b.Get(edit)
        ' Before any change, the module's recipe system select has Kitchen preselected.
        Assert.Contains("<option selected=""selected"" value=""5e000000-0000-0000-0000-000000000001"">Kitchen</option>", b.Page)
        ' Each pattern continues "name=\"cmbVG": a select number, then a selected option with the
        ' given label. The tempered token `(?:(?!</select>)[\s\S])*` stops at the end of that
        ' select, so the match cannot borrow a selected option from a later select. The result is
        ' that cmbVG1 starts on Soups and cmbVG3 on Desserts and Breads.
        For Each chosen As String In {"1""[^>]*>(?:(?!</select>)[\s\S])*selected=""selected"" value=""[^""]*"">Soups<", "3""[^>]*>(?:(?!</select>)[\s\S])*selected=""selected"" value=""[^""]*"">Desserts and Breads<"}
            Assert.Matches("name=""cmbVG" & chosen, b.Page)
        Next

        ' The post keeps the system and sets cmbVG1 to another group.
        Dim fields As New List(Of String) From {"cmbRecipeSystems", "5e000000-0000-0000-0000-000000000001", "cmbVG1", "60000000-0000-0000-0000-000000000002"}
        ' Runs for 2 through 10 inclusive, so nine more selects are posted, each with Guid.Empty,
        ' making ten viewer-group fields in all.
        For i As Integer = 2 To 10
            fields.AddRange({"cmbVG" & i, Guid.Empty.ToString()})
        Next
        b.PostBack(edit, "Update", fields.ToArray())
        ' After the update the site redirects to the desktop tab; b.Location holds that redirect
        ' target.
        Assert.Equal("/DesktopDefault.aspx?tabindex=0&tabid=1", b.Location)
        ' Reads the values of the group buttons, HTML-decodes them (so &amp; becomes &), collapses
        ' runs of whitespace into one space and trims. For example, "New &amp;\n   Modified"
        ' becomes "New & Modified". The remaining buttons are the new viewer group and "New &
        ' Modified".
        Assert.Equal({"Desserts and Breads", "New & Modified"}, Regex.Matches(b.Get(b.Location), "value=""([^""]*)"" id=""[^""]*"" class=""RecipeModuleGroupButton\w*""").Cast(Of Match).Select(
            Function(m) Regex.Replace(WebUtility.HtmlDecode(m.Groups(1).Value), "\s+", " ").Trim()).ToArray())

        ' A signed-in user searches the groups of the recipe modules on the tabs of the user's roles.
        _site.Sql("UPDATE Tabs SET AuthorizedRoles = 'All Users;Admins;' WHERE TabName = 'Home'")
        ' Compared with the first test, Tomato Soup drops out of the search, which now keeps to
        ' the groups the admin just chose for the module.
        Assert.Equal({"Chocolate Cake", "Old Bread"}, Found(b, Nothing))
    End Sub

    <Fact>
    Public Sub ImagerDrawsTheCaptionAsJpegTurnedByRf()
        Using client As New WebClient
            ' The four captions cover: no rf, rf=1, an rf value that is not a number, and an empty
            ' caption.
            For Each query As String In {"caption=Soup", "caption=Soup&rf=1", "caption=Soup&rf=x", "caption="}
                ' The downloaded bytes are decoded into a Bitmap, so a response that is not a
                ' valid image fails here rather than at the size check.
                Using image As New Bitmap(New MemoryStream(client.DownloadData(_site.Url & "Imager.aspx?" & query)))
                    Assert.Equal("image/jpg", client.ResponseHeaders("Content-Type"))
                    ' Only a query ending in "rf=1" turns the image to 26 wide by 150 high. "rf=x"
                    ' and a missing rf both keep it 150 by 26.
                    Assert.Equal(If(query.EndsWith("rf=1"), New Size(26, 150), New Size(150, 26)), image.Size)
                    ' Counts the pixels whose HSL brightness is above one half, out of 150 × 26 =
                    ' 3900. The caption text is expected to give more than 30 of them, while an
                    ' empty caption must give none. The failure message shows the query together
                    ' with its count.
                    Dim bright As Integer = 0
                    For x As Integer = 0 To image.Width - 1
                        For y As Integer = 0 To image.Height - 1
                            If image.GetPixel(x, y).GetBrightness() > 0.5 Then bright += 1
                        Next
                    Next
                    Assert.True(If(query = "caption=", bright = 0, bright > 30), query & ": " & bright)
                End Using
            Next
        End Using
    End Sub

End Class

''' <summary>
''' The database update (Utilities.Versioning through RunSql --update, as the README runs it) on
''' databases made from the base schemas, and the recipe audit trail it brings.
''' </summary>
<Collection("SqlServer")>
Public Class DatabaseUpdateTests
    ''' <summary>
    ''' The fixture of the "SqlServer" collection; its Port goes into the connection prefix Server.
    ''' </summary>
    Private ReadOnly _server As SqlServerFixture
    ''' <summary>
    ''' Worked out once for the class; the script and tool paths are all built from it.
    ''' </summary>
    Private Shared ReadOnly Root As String = FindRoot()

    Public Sub New(ByVal server As SqlServerFixture)
        _server = server
    End Sub

    ''' <summary>
    ''' Walks up from the test output folder, one directory at a time, until it reaches the folder
    ''' that holds BackEnd.sln.
    ''' </summary>
    Private Shared Function FindRoot() As String
        Dim dir As String = AppContext.BaseDirectory
        Do Until File.Exists(Path.Combine(dir, "BackEnd.sln"))
            dir = Path.GetDirectoryName(dir)
        Loop
        Return dir
    End Function

    ''' <summary>
    ''' Runs RunSql.exe under mono with every argument wrapped in quotes. Standard output is read to
    ''' the end before WaitForExit, because waiting first can block once the pipe buffer fills. Any
    ''' exit code other than zero fails the test.
    ''' </summary>
    Private Function RunSql(ByVal ParamArray args() As String) As String
        Dim info As New ProcessStartInfo("mono", """" & Path.Combine(Root, "CyvoFen/tools/RunSql/bin/Debug/RunSql.exe") & """ " &
            String.Join(" ", args.Select(Function(a) """" & a & """"))) With {.UseShellExecute = False, .RedirectStandardOutput = True}
        Using p As Process = Process.Start(info)
            Dim output As String = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            Assert.Equal(0, p.ExitCode)
            Return output
        End Using
    End Function

    Private ReadOnly Property Server As String
        Get
            Return "server=127.0.0.1," & _server.Port & ";uid=sa;pwd=sa;"
        End Get
    End Property

    ''' <summary>
    ''' Flattens every result set of the batch into one string: the fields of a row are joined with
    ''' "|" and the rows with a line feed. For example, SELECT 1, 'a' gives "1|a". A DBNull becomes
    ''' an empty field, and a batch with no rows gives an empty string.
    ''' </summary>
    Private Function Query(ByVal database As String, ByVal sql As String) As String
        Dim rows As New List(Of String)
        Using cn As New SqlClient.SqlConnection(Server & "database=" & database & ";"), cmd As New SqlClient.SqlCommand(sql, cn)
            cn.Open()
            Using r As SqlClient.SqlDataReader = cmd.ExecuteReader()
                Do
                    While r.Read()
                        rows.Add(String.Join("|", Enumerable.Range(0, r.FieldCount).Select(Function(i) Convert.ToString(r.GetValue(i)))))
                    End While
                Loop While r.NextResult()
            End Using
        End Using
        Return String.Join(vbLf, rows)
    End Function

    ''' <summary>The objects with their versions, the columns and the routines' text.</summary>
    Private Function Schema(ByVal database As String) As String
        ' Three result sets go into one string: each object with its type and its Version extended
        ' property, every column, and every routine's text. Each set is ordered, so two snapshots
        ' of an unchanged database compare equal.
        Return Query(database, "SELECT o.type, o.name, ISNULL(p.value, '') FROM sys.objects o LEFT JOIN sys.extended_properties p ON p.major_id = o.object_id AND p.name = 'Version' ORDER BY o.name;" &
            "SELECT TABLE_NAME, COLUMN_NAME FROM INFORMATION_SCHEMA.COLUMNS ORDER BY TABLE_NAME, COLUMN_NAME; SELECT ROUTINE_NAME, ROUTINE_DEFINITION FROM INFORMATION_SCHEMA.ROUTINES ORDER BY ROUTINE_NAME")
    End Function

    Private Function FreshDatabases(ByVal name As String) As String()
        ' The portal database is built from its schema and data scripts, the recipe database from
        ' its schema only. RunSql takes the server, the database and then the scripts. The names
        ' are returned in the order portal, then recipe.
        RunSql(Server, name & "_portal", Path.Combine(Root, "CyvoFen/sql/RecipePortalSchema.sql"), Path.Combine(Root, "CyvoFen/sql/RecipePortalData.sql"))
        RunSql(Server, name & "_recipe", Path.Combine(Root, "CyvoFen.Recipe.DataObjects/sql/RecipeSystemSchema.sql"))
        Return {name & "_portal", name & "_recipe"}
    End Function

    <Fact>
    Public Sub UpdateBringsFreshDatabasesToTheCurrentVersionAndASecondRunChangesNothing()
        Dim db As String() = FreshDatabases("update")
        ' The update output lists each database followed by its routines, one per line, indented,
        ' each with version 1.
        Dim listed As String = RunSql("--update", Server, db(0), db(1))
        ' Line feeds are turned into "|" so that the whole listing can be compared as a single
        ' string.
        Assert.Equal(db(0) & ":|  GetAnnouncements 1|  GetDocuments 1|" & db(1) & ":|  Recipe.GetRecipeByExternalCodes 1|  Recipe.GetRecipeDetail 1|  Recipe.GetRecipeImages 1|" &
                     "  Recipe.UpdateViewCount 1|  StripHtml 1|  StripHtmlFontTag 1|", listed.Replace(vbLf, "|"))
        Dim recipe As String = Schema(db(1)), portal As String = Schema(db(0))
        ' Counts the lines of the form "TR|<name>.AuditTrail|", which are triggers with an empty
        ' Version. The update must have created nine of them.
        Assert.Equal(9, Regex.Matches(recipe, "^TR\|.*\.AuditTrail\|$", RegexOptions.Multiline).Count)
        Assert.Contains("Recipe.Recipes|RecipeLayoutMode", recipe)
        Assert.Contains("Recipe.Recipes.Details.Steps.Ingredients|RecipeDetailStepIngredientImageId", recipe)
        Assert.Contains("Recipe.Tracking|TrackingDate", recipe)
        ' StripHtml removes the tags and keeps the text between them.
        Assert.Equal("Tomato", Query(db(1), "SELECT dbo.StripHtml('<b>Tom</b>ato')"))

        ' A second run must print the same listing and leave both schemas exactly as they were.
        Assert.Equal(listed, RunSql("--update", Server, db(0), db(1)))
        Assert.Equal(recipe, Schema(db(1)))
        Assert.Equal(portal, Schema(db(0)))
    End Sub

    <Fact>
    Public Sub AuditTrailDatesTheRecipeWhenItsContentChangesButNotWhenItIsViewed()
        Dim db As String() = FreshDatabases("audit")
        RunSql("--update", Server, db(0), db(1))
        ' Run before each step that is checked, it pushes ModifiedDate back to a year long past,
        ' so that a current year afterwards can only come from the audit trail.
        Dim old As String = "UPDATE [Recipe.Recipes] SET ModifiedDate = '2001-01-01';"
        Query(db(1), "INSERT INTO [Recipe.Recipes] (RecipeId, RecipeName, SystemId) VALUES ('70000000-0000-0000-0000-000000000001', 'Soup', NEWID());" &
            "INSERT INTO [Recipe.Recipes.Details] (RecipeDetailId, RecipeId, LanguageId) VALUES ('d0000000-0000-0000-0000-000000000001', '70000000-0000-0000-0000-000000000001', NEWID());" &
            "INSERT INTO [Recipe.Recipes.Details.Steps] (RecipeDetailStepId, RecipeDetailId) VALUES ('50000000-0000-0000-0000-000000000001', 'd0000000-0000-0000-0000-000000000001');" &
            old & "INSERT INTO [Recipe.Recipes.Details.Steps.Ingredients] (RecipeDetailStepIngredientId, RecipeDetailStepId, RecipeDetailStepIngredientValue) VALUES (NEWID(), '50000000-0000-0000-0000-000000000001', 'Salt')")
        Dim modified As String = "SELECT YEAR(ModifiedDate), RecipeViewCount FROM [Recipe.Recipes]"
        ' The query returns "year|view count"; right after the inserts this is the current year
        ' with 0 views.
        Assert.Equal(Date.Now.Year & "|0", Query(db(1), modified))
        ' Counting a view raises RecipeViewCount to 1 but leaves the old year in place.
        Assert.Equal("2001|1", Query(db(1), old & "EXEC [Recipe.UpdateViewCount] '70000000-0000-0000-0000-000000000001';" & modified))
        Assert.Equal(Date.Now.Year & "|1", Query(db(1), old & "DELETE FROM [Recipe.Recipes.Details.Steps.Ingredients];" & modified))
        Assert.Equal(Date.Now.Year & "|1", Query(db(1), old & "UPDATE [Recipe.Recipes] SET RecipeName = 'Tomato soup';" & modified))
    End Sub

End Class
