Imports System.Drawing
Imports CyvoFen.Recipe.DataObjects
Imports Db = BackEnd.Tests.RecipeDatabase

''' <summary>
''' The recipe data objects' jobs, and the rules they rest on, through its own classes on the recipe database.
''' </summary>
<Collection("SqlServer")>
Public Class RecipeDataObjectsTests

    ''' <summary>
    ''' xUnit builds a new instance for every test. Db.Open builds the database only when its
    ''' connection string differs from the one the data objects already use, and it sets the en-US
    ''' culture every time.
    ''' </summary>
    Public Sub New(ByVal server As SqlServerFixture)
        Db.Open(server)
    End Sub

    <Fact>
    Public Sub RecipeSystemsAreListed()
        Dim open As RecipeSystem = Db.NewSystem("Listed")
        Dim closed As New RecipeSystem("Closed") With {.Disabled = True}
        closed.Save()

        ' Reloads the shared list, so it now holds both systems saved above.
        RecipeSystem.LoadRecipeSystems()

        Assert.Equal("Listed", RecipeSystem.RecipeSystems(open.ID).Name)
        Assert.True(RecipeSystem.RecipeSystems.Contains(closed.ID))
        ' GetActive leaves out disabled systems, so looking up the closed one returns Nothing.
        Assert.Null(RecipeSystem.RecipeSystems.GetActive()(closed.ID))
    End Sub

    <Fact>
    Public Sub SystemKeepsItsSettingsAndLanguages()
        Dim s As New RecipeSystem("Settings")
        s.NumberOfDaysToMarkNew = 7
        s.Company = "Bistro"
        s.Save()
        ' The language is appended between two saves; the second save stores it together with the
        ' changed EnableUtensils.
        s.AppendLanguage("Deutsch")
        s.EnableUtensils = False
        s.Save()

        Dim loaded As New RecipeSystem(s.ID)
        Assert.Equal(7, loaded.NumberOfDaysToMarkNew)
        ' This setting is never assigned, so 15 is the value a system gets without it.
        Assert.Equal(15, loaded.NumberOfDaysToMarkModified)
        Assert.Equal("Bistro", loaded.Company)
        Assert.False(loaded.EnableUtensils)
        ' English, which the first save adds, comes first, followed by Deutsch.
        Assert.Equal({"English", "Deutsch"}, loaded.Languages.Select(Function(l) l.Name))
        Assert.Equal("English", loaded.DefaultLanguage.Name)

        ' A neutral culture's English name has no "(" to cut at.
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("en")
        Try
            Dim neutral As New RecipeSystem("Neutral")
            ' Save must still succeed when the culture's English name holds no parenthesis.
            Assert.True(neutral.Save())
            Assert.Equal("English", New RecipeSystem(neutral.ID).DefaultLanguage.Name)
        Finally
            ' Restoring en-US keeps later tests on this thread from running under the neutral
            ' culture.
            Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("en-US")
        End Try
    End Sub

    <Fact>
    Public Sub GroupsAndViewerGroupsHoldRecipes()
        Dim s As RecipeSystem = Db.NewSystem("Groups", "Deutsch")
        Dim soup As Recipe = s.AppendRecipe("Soup")
        Dim stew As Recipe = s.AppendRecipe("Stew")
        ' Both recipes are saved before they join the group; the group and the viewer group are
        ' stored later by the system's Save.
        soup.Save()
        stew.Save()
        Dim hot As RecipeGroup = s.AppendRecipeGroup("Hot dishes")
        hot.AppendRecipe(soup)
        hot.AppendRecipe(stew)
        hot.LanguageStrings(s.Languages("Deutsch").ID) = "Warme Gerichte"
        s.AppendViewerGroup("Menu").AppendGroup(hot)
        s.Save()

        Dim loaded As New RecipeSystem(s.ID)
        Dim group As RecipeGroup = loaded.RecipeGroups("Hot dishes")
        Assert.Equal(2, group.RecipeCount)
        Assert.Equal({"Soup", "Stew"}, group.Recipes.Select(Function(link) link.Recipe.Name))
        Assert.Equal("Warme Gerichte", group.LanguageStrings(s.Languages("Deutsch").ID))
        Assert.Equal("Hot dishes", group.LanguageStrings(s.DefaultLanguage.ID))
        Assert.True(group.InCategory)
        Assert.Equal("Hot dishes", loaded.Recipes("Stew").Groups.Single().Name)
        Assert.Equal(group.ID, loaded.ViewerGroups("Menu").RecipeGroups.Single().RecipeGroupId)

        ' The removal is saved through the group alone, and a RecipeGroup freshly loaded by ID
        ' confirms it.
        group.RemoveRecipe(soup)
        group.Save()
        Assert.Equal({"Stew"}, New RecipeGroup(group.ID).Recipes.Select(Function(link) link.Recipe.Name))

        ' A saved recipe that joins a saved group is linked once.
        group.AppendRecipe(loaded.Recipes("Soup"))
        Assert.True(loaded.Save())
        ' Db.Rows counts the rows of the link table directly, so a duplicate link would give 2
        ' here.
        Assert.Equal(1, Db.Rows("Recipe.Groups.Recipes", "RecipeId", soup.ID))
    End Sub

    ''' <summary>A recipe with a detail in the default language holding every kind of part.</summary>
    Private Shared Function FullRecipe(ByVal s As RecipeSystem, ByVal name As String) As Recipe
        ' A recipe created by AppendRecipe already has a detail in the default language at
        ' Details(0), along with the headers and columns it starts with. Here the first header and
        ' the first column are filled in.
        Dim r As Recipe = s.AppendRecipe(name)
        Dim d As RecipeDetail = r.Details(0)
        d.Headers(0).Text = "4 servings"
        d.Columns(0).Name = "Metric"
        With d.AppendStep()
            .AppendIngredient("Flour", "200 g", "1 cup")
            .AppendProcedure("Whisk")
        End With
        d.AppendNote("Rest the batter")
        d.AppendUtensil("Pan")
        Return r
    End Function

    <Fact>
    Public Sub RecipeDetailIsSavedAndLoadedWithEveryPart()
        Dim s As RecipeSystem = Db.NewSystem("Details", "Deutsch")
        Dim r As Recipe = FullRecipe(s, "Pancakes")
        ' Adds a Deutsch detail and sets its name. The single Save on the next line stores both
        ' details.
        r.AppendDetail(s.Languages("Deutsch")).Name = "Pfannkuchen"
        Assert.True(r.Save())

        Dim loaded As New Recipe(r.ID)
        Assert.Equal(2, loaded.Details.Count)
        Assert.Equal("Pfannkuchen", loaded.GetDetailByLanguage(s.Languages("Deutsch").ID).Name)
        Dim d As RecipeDetail = loaded.GetDetailByLanguage(s.DefaultLanguage.ID)
        ' The two headers keep their starting names; only the first header's text was changed.
        Assert.Equal({"Header 1", "Header 2"}, d.Headers.Select(Function(h) h.Name))
        Assert.Equal("4 servings", d.Headers(0).Text)
        ' Only the first column was renamed; the second keeps its starting name "2".
        Assert.Equal({"Metric", "2"}, d.Columns.Select(Function(c) c.Name))
        Dim st As RecipeStep = d.Steps.Single()
        Assert.Equal("Flour", st.Ingredients.Single().Value)
        Assert.Equal({"200 g", "1 cup"}, st.Ingredients.Single().ColumnValues)
        Assert.Equal("Whisk", st.Procedures.Single().Value)
        Assert.Equal("Rest the batter", d.Notes.Single().Text)
        Assert.Equal("Pan", d.Utensils.Single().Text)
    End Sub

    <Fact>
    Public Sub ANewLanguageAndARecipeWithADetailInItAreSavedWithOneSave()
        Dim s As RecipeSystem = Db.NewSystem("One save")
        Dim fr As Language = s.AppendLanguage("Francais")
        ' The French language is not saved yet, but the recipe's detail refers to it. A single
        ' system Save must store the language as well as the recipe and its detail.
        s.AppendRecipe("Soup").AppendDetail(fr).AppendNote("Servir chaud")
        Assert.True(s.Save())

        Dim loaded As Recipe = New RecipeSystem(s.ID).Recipes("Soup")
        ' Two details: the default-language one that AppendRecipe adds, and the French one.
        Assert.Equal(2, loaded.Details.Count)
        Assert.Equal("Servir chaud", loaded.GetDetailByLanguage(fr.ID).Notes.Single().Text)
    End Sub

    <Fact>
    Public Sub ImagesKeepTheirNotesAndRecipesTheirVariations()
        Dim s As RecipeSystem = Db.NewSystem("Media")
        Dim cheese As Recipe = s.AppendRecipe("Cheeseburger")
        cheese.Save()
        ' A data image holding a 4 by 3 bitmap, saved before any recipe refers to it.
        Dim photo As New CyvoFen.Recipe.DataObjects.Image("Burger photo") With {.ImageType = CyvoFen.Recipe.DataObjects.Image.ImageTypes.DataImage, .Image = New Bitmap(4, 3)}
        photo.Save()
        Dim r As Recipe = s.AppendRecipe("Burger")
        Dim shown As RecipeImage = r.AppendImage(photo)
        shown.AppendNote("Served hot", "Tip")
        ' ShowMedia takes the RecipeImage; after loading, ShowMediaFirst holds that image's ID.
        r.ShowMedia = shown
        r.AppendVariation(cheese, photo)
        r.Save()

        Dim loaded As New Recipe(r.ID)
        Dim image As RecipeImage = loaded.Images.Single()
        Assert.Equal(shown.ID, loaded.ShowMediaFirst)
        ' The recipe read through its system shows the same image first, and saving the system keeps it.
        Dim system As New RecipeSystem(s.ID)
        Assert.Equal(shown.ID, system.Recipes("Burger").ShowMediaFirst)
        Assert.True(system.Save())
        Assert.Equal(shown.ID, New Recipe(r.ID).ShowMediaFirst)
        Assert.Equal(New Size(4, 3), image.Image.Image.Size)
        Assert.Equal("Burger photo", image.Image.Name)
        ' Notes are looked up by language. AppendNote took the text first and the title second.
        Assert.Equal({"Tip: Served hot"}, image.Notes(s.DefaultLanguage).Select(Function(n) n.Title & ": " & n.Text))
        Dim variation As RecipeVariation = loaded.Variations.Single()
        Assert.Equal("Cheeseburger", variation.Variation.Name)
        Assert.Equal(photo.ID, variation.ImageId)
        Assert.True(photo.IsUsedInRecipes())
        Assert.True(photo.IsUsedInVariations())

        ' A variation without an image is saved too.
        Dim plain As Recipe = s.AppendRecipe("Plain burger")
        ' An image of Nothing is accepted, and the variation loads with Guid.Empty as its ImageId.
        plain.AppendVariation(cheese, Nothing)
        Assert.True(plain.Save())
        Assert.Equal(Guid.Empty, New Recipe(plain.ID).Variations.Single().ImageId)
    End Sub

    <Fact>
    Public Sub DeletingARecipeDeletesItsParts()
        Dim s As RecipeSystem = Db.NewSystem("Delete")
        Dim r As Recipe = FullRecipe(s, "Toast")
        Dim photo As New CyvoFen.Recipe.DataObjects.Image("Toast photo")
        r.AppendImage(photo).AppendNote("Golden")
        Dim g As RecipeGroup = s.AppendRecipeGroup("Breakfast")
        g.AppendRecipe(r)
        r.Save()
        Dim d As RecipeDetail = r.Details(0)
        Dim st As RecipeStep = d.Steps(0)
        ' Each key is "table|column" and each value is the id whose rows must exist before the
        ' delete and be gone after it.
        Dim parts As New Dictionary(Of String, Guid) From {
            {"Recipe.Recipes|RecipeId", r.ID}, {"Recipe.Recipes.Details|RecipeId", r.ID},
            {"Recipe.Recipes.Details.Headers|RecipeDetailId", d.ID}, {"Recipe.Recipes.Details.Columns|RecipeDetailId", d.ID},
            {"Recipe.Recipes.Details.Steps|RecipeDetailId", d.ID}, {"Recipe.Recipes.Details.Notes|RecipeDetailId", d.ID},
            {"Recipe.Recipes.Details.Utensils|RecipeDetailId", d.ID},
            {"Recipe.Recipes.Details.Steps.Ingredients|RecipeDetailStepId", st.ID},
            {"Recipe.Recipes.Details.Steps.Ingredients.Columns|RecipeDetailStepIngredientId", st.Ingredients(0).ID},
            {"Recipe.Recipes.Details.Steps.Procedures|RecipeDetailStepId", st.ID},
            {"Recipe.Recipes.Images|RecipeId", r.ID}, {"Recipe.Recipes.Images.Notes|RecipeImageId", r.Images(0).ID},
            {"Recipe.Groups.Recipes|RecipeId", r.ID}}
        Assert.All(parts, Sub(p) Assert.NotEqual(0, Db.Rows(p.Key.Split("|"c)(0), p.Key.Split("|"c)(1), p.Value)))

        ' The delete runs on a freshly loaded recipe, not on r, so it has to find the parts from
        ' the database.
        Assert.True(New Recipe(r.ID).Delete())

        Assert.All(parts, Sub(p) Assert.Equal(0, Db.Rows(p.Key.Split("|"c)(0), p.Key.Split("|"c)(1), p.Value)))
        ' The image and the group can be shared, so they outlive the recipe; only the links to
        ' them are removed.
        Assert.Equal(1, Db.Rows("Recipe.Images", "ImageId", photo.ID))
        Assert.Equal(1, Db.Rows("Recipe.Groups", "GroupId", g.ID))
    End Sub

    <Fact>
    Public Sub ANewObjectIsNewUntilSaved()
        Dim s As RecipeSystem = Db.NewSystem("New")
        ' The ID is assigned at construction. Delete returns False while the object is unsaved,
        ' and Save keeps that same ID.
        Dim r As New Recipe(s, "Fresh")
        Dim id As Guid = r.ID
        Assert.False(r.Delete())

        Assert.True(r.Save())
        Assert.Equal(id, r.ID)
        Assert.Equal("Fresh", New Recipe(r.ID).Name)
        Assert.True(r.Delete())
        Assert.Equal(0, Db.Rows("Recipe.Recipes", "RecipeId", r.ID))
    End Sub

    <Fact>
    Public Sub SavingStampsTheTimeAndTheCurrentUser()
        Dim s As RecipeSystem = Db.NewSystem("Stamps")
        Dim r As New Recipe(s, "Stamped")
        ' Leaves one second of slack below the start time for the stamp.
        Dim before As Date = Date.Now.AddSeconds(-1)
        r.Save()
        ' Environment.UserName has an account row that RecipeDatabase.Open inserts, and saves are
        ' stamped with that name.
        Assert.Equal(Environment.UserName, r.CreatedBy)
        Assert.Equal(r.CreatedDate, r.ModifiedDate)
        Assert.InRange(r.CreatedDate, before, Date.Now)

        Dim created As Date = r.CreatedDate
        r.Description = "Changed"
        r.Save()
        Assert.Equal(created, r.CreatedDate)
        ' Uses >= because the second save can fall on the same tick as the first.
        Assert.True(r.ModifiedDate >= created)

        Dim loaded As New Recipe(r.ID)
        Assert.Equal(Environment.UserName, loaded.CreatedBy)
        Assert.Equal(Environment.UserName, loaded.ModifiedBy)
        Assert.InRange(loaded.CreatedDate, before, Date.Now)
        Assert.Equal("Changed", loaded.Description)
    End Sub

    <Fact>
    Public Sub AFailingSaveLeavesTheObjectUnchanged()
        Dim s As RecipeSystem = Db.NewSystem("Failing")
        Dim r As New Recipe(s, "Unnamed")
        ' A recipe with no name makes Save return False.
        r.Name = Nothing

        Assert.False(r.Save())

        Assert.True(r.IsNew)
        ' The failed save leaves no stamp on the object and no row in the database.
        Assert.Equal(Date.MinValue, r.CreatedDate)
        Assert.Equal(0, CInt(Db.Scalar("SELECT COUNT(*) FROM [Recipe.Recipes] WHERE SystemId=@p0", s.ID)))
    End Sub

End Class
