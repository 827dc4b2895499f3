' Defines a recipe record that lives in the Recipe.Recipes table and owns four child collections
' (language details, images, variations and group links). Each collection is read from the
' database the first time its property is touched, and a recipe not stored yet gets an empty list
' instead. Saving writes the recipe row first and then SaveAssociatedObjects stores the children
' under the recipe's ID. Delete works the other way round: children and link rows go before the
' base row. ToXML builds a text snapshot of the recipe and its children, and ContainsChanges
' compares that snapshot with one taken from a freshly loaded copy.
Imports TorreTo.Data
Imports System.Xml
Imports System.Text
Imports System.ComponentModel

''' <summary>
''' A class that can access Sales Recorder Recipes.
''' </summary>
Public Class Recipe
    Inherits SystemObject


    ''' <summary>
    ''' Bound to the RecipeViewCount column. Copy resets it to 0, so a duplicated recipe starts with
    ''' no views.
    ''' </summary>
    Private m_ViewCount As Integer = 0
    ''' <summary>
    ''' The four list fields stay Nothing until their property or a Load method runs. Nothing here
    ''' means "not loaded yet", which is different from an empty list.
    ''' </summary>
    Private m_Details As DataObjectList(Of RecipeDetail) = Nothing
    Private m_Images As UniqueObjectList(Of RecipeImage) = Nothing
    Private m_Variations As DataObjectList(Of RecipeVariation) = Nothing
    Private m_Groups As NamedObjectList(Of RecipeGroup) = Nothing
    ''' <summary>
    ''' Nothing for a Date is Date.MinValue. The property getters treat that value as unset.
    ''' </summary>
    Private m_UserCreatedDate As Date = Nothing
    Private m_UserModifiedDate As Date = Nothing
    ''' <summary>
    ''' Holds the image object itself, not its ID. ShowMediaFirst turns it into a Guid for the data
    ''' binding.
    ''' </summary>
    Private m_ShowMedia As RecipeImage = Nothing
    ''' <summary>
    ''' The two button colours are stored as strings and default to the literal "None".
    ''' </summary>
    Private m_ButtonBackgroundColor As String = "None"
    Private m_ButtonTextColor As String = "None"

    Private m_RecipeLayoutMode As Integer = 0

    ''' <summary>
    ''' Parameterless form used by the Load methods, e.g. New RecipeDetail(), to get at QueryBuilder
    ''' without loading a row.
    ''' </summary>
    Public Sub New()
        MyBase.New()
    End Sub
    ''' <summary>
    ''' Creates a named recipe that is not stored yet. System must be set so that default-language
    ''' lookups and copies can resolve languages.
    ''' </summary>
    Public Sub New(ByVal System As RecipeSystem, ByVal ObjectName As String)
        MyBase.New(ObjectName)
        Me.System = System
    End Sub

    ''' <summary>
    ''' Loads the row for ObjectID straight away through Load(False).
    ''' </summary>
    Public Sub New(ByVal ObjectID As Guid)
        MyBase.New(ObjectID)
        Me.Load(False)
    End Sub

    ''' <summary>
    ''' Builds the object from a row that has already been queried, so no query of its own runs.
    ''' </summary>
    Public Sub New(ByVal row As DataRow)
        MyBase.New()
        Me.Fill(row)
    End Sub

    ''' <summary>
    ''' System is assigned before Copy because Copy compares SystemID and resolves languages through
    ''' Me.System.
    ''' </summary>
    Public Sub New(ByVal System As RecipeSystem, ByVal SourceRecipe As Recipe)
        MyBase.New()
        Me.System = System
        Me.Copy(SourceRecipe)
    End Sub

    <Category("Default"), Browsable(True), DataFieldBindingAttribute("RecipeViewCount"), Description("Gets the number of times this recipe has been viewed")> _
    Public Property ViewCount() As Integer
        Get
            Return m_ViewCount
        End Get
        Set(ByVal Value As Integer)
            m_ViewCount = Value
        End Set
    End Property

    ''' <summary>
    ''' Reading any of the four list properties can run a database query the first time. After that
    ''' the cached list is returned until a Load method replaces it.
    ''' </summary>
    <Category("Default"), Browsable(True), Description("Gets a list of Recipe Details By Language")> _
    Public ReadOnly Property Details() As DataObjectList(Of RecipeDetail)
        Get
            If m_Details Is Nothing Then LoadDetails()
            Return m_Details
        End Get
    End Property

    <Category("Default"), Browsable(True), Description("Gets a list of Images")> _
    Public ReadOnly Property Images() As UniqueObjectList(Of RecipeImage)
        Get
            If m_Images Is Nothing Then LoadImages()
            Return m_Images
        End Get
    End Property

    <Category("Default"), Browsable(True), Description("Gets a list of variations")> _
    Public ReadOnly Property Variations() As DataObjectList(Of RecipeVariation)
        Get
            If m_Variations Is Nothing Then LoadVariations()
            Return m_Variations
        End Get
    End Property

    <Category("Default"), Browsable(True), Description("Gets a list of Recipe Groups associated to this recipe")> _
    Public ReadOnly Property Groups() As NamedObjectList(Of RecipeGroup)
        Get
            If m_Groups Is Nothing Then LoadGroups()
            Return m_Groups
        End Get
    End Property

    ''' <summary>
    ''' The first read of an unset date stores Now(), so later reads return that same moment and a
    ''' save writes it.
    ''' </summary>
    <Category("Default"), Browsable(True), Description("Gets or Sets the CreatedDate set by the users."), DataFieldBinding("UserCreatedDate")> _
    Public Property UserCreatedDate() As DateTime
        Get
            If Me.m_UserCreatedDate = Nothing Then Me.m_UserCreatedDate = Now()
            Return Me.m_UserCreatedDate
        End Get
        Set(ByVal Value As DateTime)
            Me.m_UserCreatedDate = Value
        End Set
    End Property

    ''' <summary>
    ''' Same lazy default as UserCreatedDate: an unset modified date becomes the time of the first
    ''' read.
    ''' </summary>
    <Category("Default"), Browsable(True), Description("Gets or Sets the ModifiedDate set by the users."), DataFieldBinding("UserModifiedDate")> _
    Public Property UserModifiedDate() As DateTime
        Get
            If Me.m_UserModifiedDate = Nothing Then Me.m_UserModifiedDate = Now()
            Return Me.m_UserModifiedDate
        End Get
        Set(ByVal Value As DateTime)
            Me.m_UserModifiedDate = Value
        End Set
    End Property

    <Category("Default"), Browsable(True), Description("Gets or Sets ShowMediaFirst set by the users."), DataFieldBinding("ShowMediaFirst")> _
    Public Property ShowMediaFirst() As Guid
        Get
            ' Returns Guid.Empty when no media is chosen, and SaveAssociatedObjects relies on that
            ' value.
            Dim Result As Guid = Guid.Empty
            If Me.m_ShowMedia IsNot Nothing Then Result = Me.m_ShowMedia.ID
            Return Result
        End Get
        Set(ByVal value As Guid)
            ' Only an ID found in Images is accepted; any other ID, including Guid.Empty, clears
            ' the choice. Reading Images here can trigger the lazy image load.
            If Me.Images.Contains(value) Then Me.m_ShowMedia = Me.Images(value) Else Me.m_ShowMedia = Nothing
        End Set
    End Property

    ''' <summary>
    ''' Unlike ShowMediaFirst, this setter does not check whether the image belongs to Images.
    ''' </summary>
    Public Property ShowMedia As RecipeImage
        Get
            Return Me.m_ShowMedia
        End Get
        Set(value As RecipeImage)
            Me.m_ShowMedia = value
        End Set
    End Property

    <Category("Default"), Browsable(True), Description("Gets or Sets the Button Background Color"), DataFieldBinding("ButtonBackgroundColor")> _
    Public Property ButtonBackgroundColor() As String
        Get
            Return Me.m_ButtonBackgroundColor
        End Get
        Set(ByVal Value As String)
            Me.m_ButtonBackgroundColor = Value
        End Set
    End Property

    <Category("Default"), Browsable(True), Description("Gets or Sets the Button text Color"), DataFieldBinding("ButtonTextColor")> _
    Public Property ButtonTextColor() As String
        Get
            Return Me.m_ButtonTextColor
        End Get
        Set(ByVal Value As String)
            Me.m_ButtonTextColor = Value
        End Set
    End Property

    ''' <summary>
    ''' Stored as a plain integer with no range check here.
    ''' </summary>
    <Category("Default"), Browsable(True), Description("Gets the Recipe Layout Mode"), DataFieldBinding("RecipeLayoutMode")> _
    Public Property RecipeLayoutMode() As Integer
        Get
            Return Me.m_RecipeLayoutMode
        End Get
        Set(value As Integer)
            Me.m_RecipeLayoutMode = value
        End Set
    End Property

#Region "Details"

    ''' <summary>
    ''' Returns a detail in a given language
    ''' </summary>
    ''' <param name="Language">The language to return the detail for</param>
    ''' <returns>Returns a matching detail or nothing</returns>
    Public Function GetDetailByLanguage(ByVal Language As Language) As RecipeDetail
        ' A Nothing language falls back to the default-language detail, which can append one.
        ' Otherwise the first detail whose LanguageId matches is returned, or Nothing.
        Dim Result As RecipeDetail = Nothing
        If Language Is Nothing Then
            'Try and find the detail with the default language instead
            Result = Me.GetDefaultDetail()
        Else
            For Each Detail As RecipeDetail In Me.Details
                If Detail.LanguageId = Language.ID Then
                    Result = Detail
                    Exit For
                End If
            Next
        End If
        Return Result
    End Function

    ''' <summary>
    ''' Guid.Empty plays the part of the Nothing language in the overload above and leads to
    ''' GetDefaultDetail.
    ''' </summary>
    Public Function GetDetailByLanguage(ByVal LanguageId As Guid) As RecipeDetail
        Dim Result As RecipeDetail = Nothing
        If LanguageId = Guid.Empty Then
            'Try and find the detail with the default language instead
            Result = Me.GetDefaultDetail()
        Else
            For Each Detail As RecipeDetail In Me.Details
                If Detail.LanguageId = LanguageId Then
                    Result = Detail
                    Exit For
                End If
            Next
        End If
        Return Result
    End Function

    ''' <summary>
    ''' Return a detail in the default language
    ''' If none exists it is created
    ''' </summary>
    Public Function GetDefaultDetail() As RecipeDetail
        ' The loop has no Exit For, so if several details share the default language the last one
        ' wins.
        Dim Result As RecipeDetail = Nothing
        For Each Detail As RecipeDetail In Me.Details
            If Detail.LanguageId = Me.System.DefaultLanguage.ID Then
                Result = Detail
            End If
        Next
        'Return a new default detail if it doesn't already exist
        If Result Is Nothing Then Result = Me.AppendDetail()
        Return Result
    End Function


    Public Function AppendDetail(ByVal Language As Language) As RecipeDetail
        ' A new detail is built first, then replaced by an existing detail of the same language if
        ' there is one. In that case the existing instance is what is passed to Details.Add.
        Dim Result As New RecipeDetail(Me, Language)
        'Check if the Detail already exists
        For Each Detail As RecipeDetail In Me.Details
            If Detail.LanguageId = Result.LanguageId Then Result = Detail
        Next
        Return Me.Details.Add(Result)

    End Function

    Public Function AppendDetail() As RecipeDetail
        Dim Result As RecipeDetail = Nothing
        ' Adds a default-language detail only to an empty list and returns Nothing otherwise.
        ' GetDefaultDetail's fallback depends on this.
        If Me.Details.Count = 0 Then Result = AppendDetail(System.DefaultLanguage)
        Return Result
    End Function

#End Region

#Region "Images"

    Public Function AppendImage(ByVal FileName As String) As RecipeImage
        Dim Ri As RecipeImage = Nothing
        ' An empty name or a path that does not exist gives Nothing and adds no image. Only an
        ' existing file with an unknown extension throws.
        If FileName.Length = 0 Then
            Ri = Nothing
        ElseIf IO.File.Exists(FileName) Then
            ' This placeholder Image is replaced in every supported branch by the one registered
            ' in RecipeSystem.Images.
            Ri = New RecipeImage(Me, New Image(IO.Path.GetFileNameWithoutExtension(FileName)))
            ' The extension is lowercased, so "Photo.JPG" matches ".jpg".
            Dim Extension As String = IO.Path.GetExtension(FileName).ToLower
            Select Case Extension
                Case ".jpg", ".jpeg", ".gif", ".png", ".bmp"
                    'Supported Image Types
                    Ri.Image = RecipeSystem.Images.Add(New Image(IO.Path.GetFileNameWithoutExtension(FileName)))
                    ' Still images are read into a bitmap and keep only the bare file name. Video
                    ' and Flash entries below keep the full path and load no content.
                    Ri.Image.Image = Global.System.Drawing.Bitmap.FromFile(FileName)
                    Ri.Image.FileName = IO.Path.GetFileName(FileName)
                Case ".wmv", ".mov", ".mpeg", ".avi"
                    Ri.Image = RecipeSystem.Images.Add(New Image(IO.Path.GetFileNameWithoutExtension(FileName)))
                    Ri.Image.ImageType = Image.ImageTypes.Video
                    Ri.Image.FileName = FileName
                Case ".swf"
                    Ri.Image = RecipeSystem.Images.Add(New Image(IO.Path.GetFileNameWithoutExtension(FileName)))
                    Ri.Image.ImageType = Image.ImageTypes.Flash
                    Ri.Image.FileName = FileName
                Case Else
                    Throw New NotSupportedException("Image Format Not Supported")
            End Select
        Else
            Ri = Nothing
        End If
        'Add it to the list of images
        If Not Ri Is Nothing Then
            ' The image is added to this recipe's list only after it is registered in
            ' RecipeSystem.Images. Reading Images can load the stored images first.
            Return Me.Images.Add(Ri)
        Else
            Return Nothing
        End If
    End Function

    Public Function AppendImage() As RecipeImage
        Return Me.Images.Add(New RecipeImage(Me))
    End Function

    Public Function AppendImage(ByVal Image As Image) As RecipeImage
        Return Me.Images.Add(New RecipeImage(Me, Image))
    End Function

#End Region

#Region "Variations"

    Public Function AppendVariation(ByVal Variation As Recipe, ByVal Image As Image) As RecipeVariation
        ' Variation is another Recipe; the new link row is added to the lazily loaded Variations
        ' list.
        Return Me.Variations.Add(New RecipeVariation(Me, Variation, Image))
    End Function

    ''' <summary>
    ''' id is a list index, not a record ID. Example: id 2 removes the item and lowers its
    ''' DisplayOrder, puts it back at index 1, and raises the DisplayOrder of the neighbour that now
    ''' sits at index 2. The result is a swap of both position and order. Index 0 is ignored.
    ''' </summary>
    Public Sub MoveVariationUp(ByVal id As Integer)
        If id > 0 Then
            Dim v As RecipeVariation = Me.Variations.Item(id)
            Me.Variations.RemoveAt(id)
            v.DisplayOrder -= 1
            Me.Variations.Insert(id - 1, v)
            Me.Variations.Item(id).DisplayOrder += 1
        End If
    End Sub

    Public Sub MoveVariationDown(ByVal id As Integer)
        ' The last index cannot move down. Otherwise the item at id and the one below swap places,
        ' with +1 and -1 applied to their DisplayOrder values.
        If id < Me.Variations.Count - 1 Then
            Dim v As RecipeVariation = Me.Variations.Item(id)
            Me.Variations.RemoveAt(id)
            v.DisplayOrder += 1
            Me.Variations.Insert(id + 1, v)
            Me.Variations.Item(id).DisplayOrder -= 1
        End If
    End Sub

#End Region

    ''' <summary>
    ''' The snapshot walks groups, variations, images and details in list order, so two recipes only
    ''' compare equal if their children come in the same order too.
    ''' </summary>
    Private Function ToXML() As String
        Dim Result As New StringBuilder
        ' The writer writes into Result through a StringWriter, so Result.ToString at the end
        ' holds the whole document.
        Dim x As New XmlTextWriter(New IO.StringWriter(Result))
        x.WriteStartElement("Recipe")
        x.WriteElementString("Id", Me.ID.ToString)
        x.WriteElementString("Name", Me.Name)
        x.WriteElementString("Description", Me.Description)
        x.WriteStartElement("Groups")
        For Each g As RecipeGroup In Me.Groups
            x.WriteStartElement("Group")
            x.WriteAttributeString("Id", g.ID.ToString)
            x.WriteAttributeString("Name", g.Name)
            x.WriteEndElement()
        Next
        x.WriteEndElement()
        x.WriteStartElement("Variations")
        For Each v As RecipeVariation In Me.Variations
            ' Any exception inside one variation is swallowed so the remaining variations and
            ' sections are still written.
            Try
                x.WriteStartElement("Variation")
                x.WriteAttributeString("Id", v.Recipe.ID.ToString)
                x.WriteAttributeString("Name", v.Variation.ToString)
                x.WriteAttributeString("ImageName", v.Image.Name)
                Try
                    ' An image whose content is not in memory is reloaded by its ID before it is
                    ' tested for embedded data.
                    If v.Image.Image Is Nothing Then v.Image = New Image(v.Image.ID)
                    ' Data images are embedded as Base64 text in their original RawFormat. Other
                    ' types, or a failure while saving, write FileName, Width and Height
                    ' attributes instead.
                    If v.Image.ImageType = Image.ImageTypes.DataImage AndAlso Not v.Image.Image Is Nothing Then
                        'Write the Image file too.
                        Using ms As New IO.MemoryStream
                            v.Image.Image.Save(ms, v.Image.Image.RawFormat)
                            x.WriteString(Convert.ToBase64String(ms.ToArray))
                            ms.Close()
                        End Using
                    Else
                        x.WriteAttributeString("FileName", v.Image.FileName)
                        x.WriteAttributeString("Width", v.Image.Width)
                        x.WriteAttributeString("Height", v.Image.Height)
                    End If

                Catch ex As Exception
                    x.WriteAttributeString("FileName", v.Image.FileName)
                    x.WriteAttributeString("Width", v.Image.Width)
                    x.WriteAttributeString("Height", v.Image.Height)
                End Try

            x.WriteEndElement()
            Catch ex As Exception

            End Try
        Next
        x.WriteEndElement()
        x.WriteStartElement("Images")
        For Each img As RecipeImage In Me.Images
            x.WriteStartElement("Image")
            x.WriteAttributeString("Name", img.Image.Name)
            x.WriteAttributeString("FileName", img.Image.FileName)
            x.WriteAttributeString("Width", img.Image.Width)
            x.WriteAttributeString("Height", img.Image.Height)
            ' Only DataImage entries carry an ImageData element. A failure while encoding is
            ' ignored, and the element is then left out.
            If img.Image.ImageType = Image.ImageTypes.DataImage Then
                Using ms As New IO.MemoryStream
                    Try
                        img.Image.Image.Save(ms, img.Image.Image.RawFormat)
                        x.WriteElementString("ImageData", Convert.ToBase64String(ms.ToArray))
                    Catch
                        'Pass the exception
                    Finally
                        ms.Close()
                    End Try
                End Using
            End If
            x.WriteStartElement("Notes")
            For Each n As RecipeImageNote In img.Notes
                x.WriteStartElement("Note")
                x.WriteAttributeString("LanguageName", n.Language.Name)
                x.WriteCData(n.Text)
                x.WriteEndElement()
            Next
            x.WriteEndElement()
            x.WriteEndElement()
        Next
        x.WriteEndElement()
        x.WriteStartElement("Details")
        For Each d As RecipeDetail In Me.Details
            x.WriteStartElement("Detail")
            ' Details store only a language ID, so the name is looked up in System.Languages for
            ' the snapshot.
            x.WriteAttributeString("LanguageName", Me.System.Languages(d.LanguageId).Name)
            x.WriteAttributeString("Name", d.Name)
            x.WriteAttributeString("NoteTitle", d.NoteTitle)
            x.WriteAttributeString("UtensilTitle", d.UtensilTitle)
            x.WriteStartElement("Headers")
            For Each h As RecipeDetailHeader In d.Headers
                x.WriteStartElement("Header")
                x.WriteAttributeString("Name", h.Name)
                x.WriteCData(h.Text)
                x.WriteEndElement()
            Next
            x.WriteEndElement()
            x.WriteStartElement("Columns")
            For Each c As RecipeDetailColumn In d.Columns
                x.WriteStartElement("Column")
                x.WriteCData(c.Name)
                x.WriteEndElement()
            Next
            x.WriteEndElement()
            x.WriteStartElement("Steps")
            For Each s As RecipeStep In d.Steps
                x.WriteStartElement("Step")
                For Each i As RecipeIngredient In s.Ingredients
                    x.WriteStartElement("Ingredient")
                    x.WriteCData(i.Value)
                    ' Each ingredient's column values become Quantity elements in list order,
                    ' matching the Columns written just above.
                    For Each c As String In i.ColumnValues
                        x.WriteStartElement("Quantity")
                        x.WriteCData(c)
                        x.WriteEndElement()
                    Next
                    x.WriteEndElement()
                Next
                For Each p As RecipeProcedure In s.Procedures
                    x.WriteStartElement("Procedure")
                    x.WriteCData(p.Value)
                    x.WriteEndElement()
                Next
                x.WriteEndElement()
            Next
            x.WriteEndElement()
            x.WriteStartElement("Notes")
            For Each p As RecipeNote In d.Notes
                x.WriteStartElement("Note")
                x.WriteCData(p.Text)
                x.WriteEndElement()
            Next

            x.WriteEndElement()
            x.WriteStartElement("Utensils")
            For Each p As RecipeUtensil In d.Utensils
                x.WriteStartElement("Utensil")
                x.WriteCData(p.Text)
                x.WriteEndElement()
            Next
            x.WriteEndElement()
            x.WriteEndElement()
        Next
        x.WriteEndElement()
        x.WriteEndElement()
        Return Result.ToString
    End Function

    Private Function FromXML(ByVal RecipeXML As String) As Boolean
        Dim Result As Boolean = False

        Return Result
    End Function

    Public Function ContainsChanges() As Boolean
        Dim Result As Boolean = False
        ' A recipe that has never been stored always counts as changed.
        If Me.IsNew Then
            Result = True
        Else
            Using r As New Recipe(Me.ID)
                r.Load(True)
                If Not String.Equals(Me.ToXML, r.ToXML) Then Result = True
            End Using
        End If
        Return Result
    End Function

#Region "Query Builder"

    ''' <summary>
    ''' Shared by every Recipe instance, so the query builder is built only once, on first use.
    ''' </summary>
    Private Shared m_QueryBuilder As QueryBuilder = Nothing

    Protected Overrides ReadOnly Property BaseQueryBuilder() As TorreTo.Data.QueryBuilder
        Get
            If m_QueryBuilder Is Nothing Then m_QueryBuilder = CreatePrivateQueryBuilder()
            Return m_QueryBuilder
        End Get
    End Property


    Private Function CreatePrivateQueryBuilder() As QueryBuilder
        ' The builder extends the base class's builder. It maps RecipeId, RecipeName and
        ' RecipeDescription to ID, Name and Description, and RecipeId gets ColumnFlags.All.
        Dim Result As New QueryBuilder(MyBase.BaseQueryBuilder)
        With Result
            .Table = "Recipe.Recipes"
            .Schema.Rows.Add("RecipeId", "ID", TorreTo.Data.ColumnFlags.All)
            .Schema.Rows.Add("RecipeName", "Name")
            .Schema.Rows.Add("RecipeDescription", "Description")
        End With
        ' MyBase.BindAttributes receives the builder after the three explicit columns are added.
        MyBase.BindAttributes(Result)


        Return Result
    End Function

#End Region

#Region "NamedObject Implementation"

    ''' <summary>
    ''' Only details and images are loaded eagerly here. Variations and groups still wait for their
    ''' properties to be read.
    ''' </summary>
    Public Overrides Sub LoadAssociatedObjects()
        MyBase.LoadAssociatedObjects()
        Me.LoadDetails()
        Me.LoadImages()
    End Sub

    Public Sub LoadDetails()
        'Load the child details from the database
        Me.m_Details = New DataObjectList(Of RecipeDetail)
        If Not Me.IsNew Then
            Dim qb As TorreTo.Data.QueryBuilder = New RecipeDetail().QueryBuilder
            qb.AppendWhere("RecipeId=@RecipeId")
            ' The recipe ID is passed as the @RecipeId parameter rather than being built into the
            ' SQL text.
            Using dt As DataTable = Me.Connection.ExecuteDataTable(qb.GetSelectQuery, New SqlClient.SqlParameter("@RecipeId", Me.ID))
                If (Not dt Is Nothing) AndAlso (dt.Rows.Count > 0) Then
                    Dim Detail As RecipeDetail
                    For Each dr As DataRow In dt.Rows
                        'Load the attributes of the details and add to the details collection
                        Detail = New RecipeDetail(dr)
                        Me.m_Details.Add(Detail)
                    Next
                End If
            End Using
        End If
    End Sub

    Public Sub LoadImages()
        'Load the child images from the database
        Me.m_Images = New UniqueObjectList(Of RecipeImage)
        If Not Me.IsNew Then
            Dim qb As TorreTo.Data.QueryBuilder = New RecipeImage().QueryBuilder
            qb.AppendWhere("RecipeId=@RecipeId")
            ' Images come back in RecipeImageSequenceNumber order, which fixes their position in
            ' Images and in the ToXML snapshot.
            qb.AppendOrderBy("RecipeImageSequenceNumber")
            Using dt As DataTable = Me.Connection.ExecuteDataTable(qb.GetSelectQuery, New SqlClient.SqlParameter("@RecipeId", Me.ID))
                If (Not dt Is Nothing) AndAlso (dt.Rows.Count > 0) Then
                    Dim RecipeImage As RecipeImage
                    For Each dr As DataRow In dt.Rows
                        'Load the attributes of the images and add to the images collection
                        RecipeImage = New RecipeImage(dr)
                        Me.m_Images.Add(RecipeImage)
                    Next
                End If
            End Using
        End If
    End Sub

    Public Sub LoadVariations()
        'Load the child variations from the database
        Me.m_Variations = New DataObjectList(Of RecipeVariation)
        If Not Me.IsNew Then
            Dim qb As TorreTo.Data.QueryBuilder = New RecipeVariation().QueryBuilder
            qb.AppendWhere("RecipeVariationRecipeId=@RecipeId")
            qb.AppendOrderBy("RecipeVariationSequenceNumber")
            ' Joins the variation rows (aliased t) to the recipe each one points at. Variations
            ' whose target recipe row is gone are therefore not returned.
            qb.AppendJoin("INNER JOIN [Recipe.Recipes] r ON r.RecipeId = t.RecipeVariationVariationId")
            Using dt As DataTable = Me.Connection.ExecuteDataTable(qb.GetSelectQuery, New SqlClient.SqlParameter("@RecipeId", Me.ID))
                If (Not dt Is Nothing) AndAlso (dt.Rows.Count > 0) Then
                    Dim Variation As RecipeVariation
                    For Each dr As DataRow In dt.Rows
                        'Load the attributes of the Variation and add to the Variation collection
                        Variation = New RecipeVariation(dr)
                        Me.m_Variations.Add(Variation)
                    Next
                End If
            End Using
        End If
    End Sub

    Public Sub LoadGroups()
        'Load the child groups from the database
        Me.m_Groups = New NamedObjectList(Of RecipeGroup)
        If Not Me.IsNew Then
            Dim qb As TorreTo.Data.QueryBuilder = New RecipeGroup().QueryBuilder
            ' Groups are reached through the Recipe.Groups.Recipes link table and sorted by group
            ' name.
            qb.AppendJoin("INNER JOIN [Recipe.Groups.Recipes] ON " & qb.GetQualifiedColumn("GroupId") & " = [Recipe.Groups.Recipes].GroupId")
            qb.AppendWhere("RecipeId=@RecipeId")
            qb.AppendOrderBy(qb.GetAliasedColumn("GroupName"))
            Using dt As DataTable = Me.Connection.ExecuteDataTable(qb.GetSelectQuery, New SqlClient.SqlParameter("@RecipeId", Me.ID))
                If (Not dt Is Nothing) AndAlso (dt.Rows.Count > 0) Then
                    Dim Group As RecipeGroup
                    For Each dr As DataRow In dt.Rows
                        'Load the attributes of the Group and add to the Group collection
                        Group = New RecipeGroup(dr)
                        Me.m_Groups.Add(Group)
                    Next
                End If
            End Using
        End If
    End Sub

    ''' <summary>
    ''' Children are saved with this recipe's ID as the parent. Call this only once the recipe row
    ''' itself is stored.
    ''' </summary>
    Public Overrides Sub SaveAssociatedObjects()
        MyBase.SaveAssociatedObjects()
        'Save the child details (replication of code in parent to avoid excessive inheritance)
        Me.Details.Save(Me.ID, True)
        Me.Images.Save(Me.ID, True)
        Me.Variations.Save(Me.ID, True)
        Me.SaveGroups()
        'Update the record to reflect which image is First
        If Me.ShowMediaFirst <> Guid.Empty Then Me.Save(False)
    End Sub

    ''' <summary>
    ''' Writes the group links as a full replacement. All existing links for this recipe are
    ''' deleted, then one link per distinct group is inserted. A group not saved yet is saved
    ''' first so that its link refers to a stored group.
    ''' </summary>
    Public Sub SaveGroups()
        ' Collects one link per distinct group. Example: if Groups holds group A twice, the second
        ' pass finds A already queued and adds nothing.
        Dim ChildGroups As New DataObjectList(Of RecipeGroupRecipe)
        For Each Group As RecipeGroup In Me.Groups
            If Group.IsNew Then
                Group.Save()
            End If
            Dim AddRecipeGroup As Boolean = False
            For Each GroupDetail As RecipeGroupRecipe In ChildGroups
                'Check if it exists and if so move on to next child category
                If GroupDetail.RecipeGroupId = Group.ID Then
                    ' Despite its name, True here means a link for this group is already in
                    ' ChildGroups.
                    AddRecipeGroup = True
                    Exit For
                End If
            Next
            'If it didn't exist or got modified then add/update it here
            If Not AddRecipeGroup Then
                Dim RecipeGroupRecipe As RecipeGroupRecipe = ChildGroups.Add(New RecipeGroupRecipe(Me, Group))
                'Find the Recipe in the Recipes List of the Group
                For Each Recipe As RecipeGroupRecipe In Group.Recipes
                    'If the Recipe is Found, set the Display Order Accordingly
                    If Recipe.RecipeId = Me.ID Then
                        ' The group's own display order for this recipe is carried over. Without a
                        ' matching entry the new link keeps its default order.
                        RecipeGroupRecipe.DisplayOrder = Recipe.DisplayOrder
                        ' The group's own unsaved link gives way to this one, which is saved below,
                        ' so that saving the group doesn't insert a second link.
                        If Recipe.IsNew Then Group.Recipes(Group.Recipes.IndexOf(Recipe)) = RecipeGroupRecipe
                        Exit For
                    End If
                Next
            End If
        Next
        'Delete any stale assignments
        Dim SQL As New List(Of String)
        Dim Params As New List(Of SqlClient.SqlParameter)
        ' Every stored link for the recipe is deleted before the collected links are saved, so
        ' groups removed from the list lose their link.
        SQL.Add("Delete From [Recipe.Groups.Recipes] Where RecipeId = @RecipeId")
        Params.Add(New SqlClient.SqlParameter("@RecipeId", Me.ID))
        Me.Connection.ExecuteTransaction(SQL, Params.ToArray)
        ' Guid.Empty is passed as the parent ID because each link was already built with both the
        ' recipe and the group.
        ChildGroups.Save(Guid.Empty, False)
    End Sub

    Public Overrides Function Delete(Optional ByVal DeleteAll As Boolean = True) As Boolean
        ' Children and link rows are removed before the base row when DeleteAll is True. With
        ' False only the base delete runs.
        If DeleteAll Then Me.DeleteAssociatedObjects()
        Return MyBase.Delete(DeleteAll)
    End Function

    Public Sub DeleteGroupsAndVariations()
        Dim SQL As New List(Of String)
        Dim Params As New List(Of SqlClient.SqlParameter)
        ' Both statements run in one transaction and share the single @RecipeId parameter.
        SQL.Add("Delete From [Recipe.Groups.Recipes] Where RecipeId = @RecipeId")
        Params.Add(New SqlClient.SqlParameter("@RecipeId", Me.ID))
        ' Removes variation rows in other recipes that point at this recipe. This recipe's own
        ' variations are deleted through the Variations list.
        SQL.Add("Delete from [Recipe.Recipes.Variations] Where RecipeVariationVariationId = @RecipeId")
        Me.Connection.ExecuteTransaction(SQL, Params.ToArray)
    End Sub

    Public Sub DeleteIntegrations()
        Dim SQL As New List(Of String)
        Dim Params As New List(Of SqlClient.SqlParameter)
        ' Only integrations for this recipe within its own system are removed.
        SQL.Add("DELETE FROM [Recipe.Integrations] Where SystemID = @SystemId AND RecipeId = @RecipeId")
        Params.Add(New SqlClient.SqlParameter("@SystemId", Me.System.ID))
        Params.Add(New SqlClient.SqlParameter("@RecipeId", ID))
        Me.Connection.ExecuteTransaction(SQL, Params.ToArray)
    End Sub

    Public Sub SaveIntegration(ByVal vendorID As Integer)
        ' Runs the delete and then the insert, in two separate transactions. Each call therefore
        ' leaves one integration row per system and recipe from this method.
        DeleteIntegrations()
        Dim SQL As New List(Of String)
        Dim Params As New List(Of SqlClient.SqlParameter)
        SQL.Add("INSERT INTO [Recipe.Integrations] (SystemId, RecipeId, IntegrationId) VALUES (@SystemId, @RecipeId, @IntegrationId)")
        Params.Add(New SqlClient.SqlParameter("@SystemId", Me.System.ID))
        Params.Add(New SqlClient.SqlParameter("@RecipeId", ID))
        Params.Add(New SqlClient.SqlParameter("@IntegrationId", vendorID))
        Me.Connection.ExecuteTransaction(SQL, Params.ToArray)
    End Sub

    Public Overrides Sub DeleteAssociatedObjects()
        MyBase.DeleteAssociatedObjects()
        ' Reading each list first loads it from the database, so the stored children are the ones
        ' deleted.
        Me.Details.Delete()
        Me.Images.Delete()
        Me.Variations.Delete()
        Me.DeleteGroupsAndVariations()
        Me.DeleteIntegrations()
    End Sub

    Public Overloads Sub Copy(ByVal SourceObject As Recipe)
        'Copy the parent values
        Me.Copy(SourceObject, True)
        If Not SourceObject Is Nothing Then
            With SourceObject
                ' Inside the same system the copy is renamed "Copy Of <name>" so it can be told
                ' apart. Copied to another system, it keeps the name unchanged.
                If SourceObject.SystemID = Me.SystemID Then
                    Me.Name = String.Format("Copy Of {0}", .Name)
                Else
                    Me.Name = .Name
                End If
                ' Reading the source dates can stamp them with Now() if they were never set.
                UserCreatedDate = SourceObject.UserCreatedDate
                UserModifiedDate = SourceObject.UserModifiedDate
                Me.ViewCount = 0
                'Copy the child objects, details, variations and images
                Me.Details.Clear(True)
                For Each d As RecipeDetail In .Details
                    ' Languages are matched by name across systems. A source detail whose language
                    ' name is missing in the target system is skipped.
                    If Me.System.Languages.Contains(SourceObject.System.Languages(d.LanguageId).Name) Then
                        With Me.AppendDetail(Me.System.Languages(SourceObject.System.Languages(d.LanguageId).Name))
                            .Name = d.Name
                            'Copy child objects
                            .Headers.Clear(True)
                            .Columns.Clear(True)
                            For Each h As RecipeDetailHeader In d.Headers
                                .AppendHeader(h.Name, h.Text)
                            Next
                            For Each col As RecipeDetailColumn In d.Columns
                                .AppendColumn(col.Name)
                            Next
                            'Copy the steps, utensils, notes etc.
                            .IngredientTitle = d.IngredientTitle
                            .QuantityTitle = d.QuantityTitle
                            .ProcedureTitle = d.ProcedureTitle
                            For Each s As RecipeStep In d.Steps
                                With .AppendStep
                                    'Copy the Step attributes
                                    For Each i As RecipeIngredient In s.Ingredients
                                        ' Ingredient column values are passed as an array, and the
                                        ' image reference is shared with the source rather than
                                        ' duplicated.
                                        With .AppendIngredient(i.Value, i.ColumnValues.ToArray)
                                            .Image = i.Image
                                        End With
                                    Next
                                    For Each p As RecipeProcedure In s.Procedures
                                        With .AppendProcedure(p.Value)
                                            .Image = p.Image
                                        End With
                                    Next
                                End With
                            Next
                            For Each n As RecipeNote In d.Notes
                                .AppendNote(n.Text)
                            Next
                            .NoteTitle = d.NoteTitle
                            For Each p As RecipeUtensil In d.Utensils
                                .AppendUtensil(p.Text)
                            Next
                            .UtensilTitle = d.UtensilTitle
                        End With
                    End If
                Next
                'Copy the Images List
                Me.Images.Clear(True)
                For Each img As RecipeImage In .Images
                    ' Each image is appended with the source's Image object itself, and then only
                    ' the note texts are copied.
                    With Me.AppendImage(img.Image)
                        For Each n As RecipeImageNote In img.Notes
                            .AppendNote(n.Text)
                        Next
                    End With
                Next

                'Copy the variations and Groups List for Recipes From Same Vendor
                If SourceObject.SystemID = Me.SystemID Then
                    Me.Variations.Clear(True)
                    For Each v As RecipeVariation In .Variations
                        Me.AppendVariation(v.Variation, v.Image)
                    Next
                    'Copy Group List
                    Me.Groups.Clear(True)
                    For Each g As RecipeGroup In .Groups
                        Me.Groups.Add(g)
                    Next
                End If
            End With
        End If
    End Sub

#End Region

    ''' <summary>
    ''' Child lists are indented 10 places deeper than the recipe. Dumping them can trigger the lazy
    ''' loads, and groups are not part of the dump.
    ''' </summary>
    Public Overrides Function DumpObject(Optional ByVal Indent As Integer = 0) As String
        Dim Result As New StringBuilder
        Result.AppendLine(MyBase.DumpObject(Indent))
        Result.AppendLine(Me.Details.Dump("Details", Indent + 10))
        Result.AppendLine(Me.Images.Dump("Images", Indent + 10))
        Result.AppendLine(Me.Variations.Dump("Variations", Indent + 10))
        Return Result.ToString
    End Function
End Class
