Imports System.Net
Imports System.Xml
Imports CyvoFen.Recipe.DataObjects
Imports Db = BackEnd.Tests.RecipeDatabase

''' <summary>
''' An XMLIntegration plug-in that reads a vendor's menu from its web service and imports each dish
''' through the vendor's XSL; media that the system holds already (by file name) is used again.
''' </summary>
<Collection("SqlServer")>
Public Class XMLIntegrationTests

    ''' <summary>
    ''' Builds or reuses the recipe database and points the data objects at it.
    ''' </summary>
    Public Sub New(ByVal server As SqlServerFixture)
        Db.Open(server)
    End Sub

    ''' <summary>
    ''' GetRecipes downloads the menu from MenuUrl. It copies each dish into its own document, so
    ''' the XSL sees one dish as the root, and lets Transform fill the ByRef recipe.
    ''' </summary>
    Private Class VendorIntegration
        Inherits XMLIntegration

        Public MenuUrl As String

        Public Sub New()
            ImportDuplicateMediaName = False
        End Sub

        Public Overrides ReadOnly Property ConfigPage() As Type
            Get
                Return Nothing
            End Get
        End Property

        Public Overrides Function GetRecipes(ByRef MessagesList As List(Of String), ByRef WarningsList As List(Of String), ByRef ErrorsList As List(Of String)) As NamedTimestampedObjectList(Of Recipe)
            Dim result As New NamedTimestampedObjectList(Of Recipe)
            Dim menu As New XmlDocument
            Using client As New WebClient
                menu.LoadXml(client.DownloadString(MenuUrl))
            End Using
            For Each dish As XmlNode In menu.SelectNodes("/menu/dish")
                Dim vendorXml As New XmlDocument
                vendorXml.LoadXml(dish.OuterXml)
                Dim r As Recipe = Nothing
                Transform(r, vendorXml)
                result.Add(r)
            Next
            Return result
        End Function
    End Class

    <Fact>
    Public Sub VendorMenuIsImportedIntoRecipesGroupsAndMedia()
        Dim s As RecipeSystem = Db.NewSystem("Vendor")
        Dim port As Integer = FreePort()
        Using service As New HttpListener
            service.Prefixes.Add("http://127.0.0.1:" & port & "/")
            service.Start()
            ' A background loop answers every request with vendor.xml, whatever the path. When
            ' service.Stop makes GetContext throw, the loop ends.
            Dim serving = Threading.Tasks.Task.Run(
                Sub()
                    While service.IsListening
                        Dim context As HttpListenerContext
                        Try
                            context = service.GetContext()
                        Catch ex As HttpListenerException
                            Return
                        End Try
                        Dim body As Byte() = File.ReadAllBytes(Path.Combine(Db.Folder, "vendor.xml"))
                        context.Response.ContentType = "text/xml"
                        context.Response.OutputStream.Write(body, 0, body.Length)
                        context.Response.Close()
                    End While
                End Sub)

            Dim integration As New VendorIntegration With {.RecipeSystem = s, .MenuUrl = "http://127.0.0.1:" & port & "/menu"}
            integration.XSLDocument = New XmlDocument
            integration.XSLDocument.Load(Path.Combine(Db.Folder, "vendor.xsl"))
            Dim added As New List(Of String)
            ' Collects the names in the order the recipes were added: the order of the dishes in
            ' the menu.
            AddHandler integration.RecipeAdded, Sub(sender, e) added.Add(e.Recipe.Name)

            Assert.True(integration.SaveRecipes())
            Assert.Equal({"Tomato Soup", "Bread"}, added)
            ' RecipeVariations is keyed by the vendor's numbers; dish 101 has 102 as its only
            ' variation.
            Assert.Equal({102}, integration.RecipeVariations(101))

            Dim loaded As New RecipeSystem(s.ID)
            Assert.Equal({"Bread", "Tomato Soup"}, loaded.Recipes.Select(Function(r) r.Name))
            Dim soup As Recipe = loaded.Recipes("Tomato Soup")
            Assert.Equal("Classic tomato soup", soup.Description)
            Assert.Equal(New Date(2020, 1, 2), soup.UserCreatedDate)
            Dim d As RecipeDetail = soup.Details.Single()
            Assert.Equal({"Amount"}, d.Columns.Select(Function(c) c.Name))
            Assert.Equal("4", d.Headers.Single().Text)
            Assert.Equal({"Tomatoes 500 g", "Stock 1 l"}, d.Steps.Single().Ingredients.Select(Function(i) i.Value & " " & i.ColumnValues.Single()))
            Assert.Equal("Simmer for 20 minutes", d.Steps.Single().Procedures.Single().Value)
            Assert.Equal("Serve hot", d.Notes.Single().Text)
            Assert.Equal("Pot", d.Utensils.Single().Text)
            Assert.Equal("Tips", d.NoteTitle)
            Dim media As CyvoFen.Recipe.DataObjects.Image = soup.Images(0).Image
            Assert.Equal(CyvoFen.Recipe.DataObjects.Image.ImageTypes.Url, media.ImageType)
            Assert.Equal("http://media.example/soup.jpg", media.FileName)
            Assert.Equal("Soup bowl", media.Description)
            Assert.Equal({"Soups", "Starters"}, loaded.RecipeGroups.Select(Function(g) g.Name))
            ' Both imported recipes fall in Starters.
            Assert.Equal(2, loaded.RecipeGroups("Starters").RecipeCount)
            Assert.Equal({"Soups", "Starters"}, soup.Groups.Select(Function(g) g.Name))

            ' A second import, as from a new process: the system's images are loaded without their data.
            RecipeSystem.LoadImages(False)
            ' The second import must succeed against media the first import already stored.
            Assert.True(integration.SaveRecipes())
            ' The size is read back from a freshly loaded image, so the stored image data must
            ' survive the second import.
            Assert.Equal(New Drawing.Size(3, 2), New CyvoFen.Recipe.DataObjects.Image(soup.Images(1).ImageId).Image.Size)
            ' Stopping the listener ends the serving loop before the Using disposes it.
            service.Stop()
        End Using
    End Sub

End Class
