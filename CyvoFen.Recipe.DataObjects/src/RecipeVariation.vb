' A variation links a source recipe to another recipe offered as its variation, with an optional
' image and a sequence number used for ordering on the site. Each link is stored as an ID bound to
' a column plus a cached object, which is loaded from that ID on first read once the row is saved.
' RecipeId is marked as the parent side. Save writes the image and the variation recipe before the
' link row, so the IDs the row stores come from saved objects.
Imports System.ComponentModel
Imports System.Data.Common
Imports TorreTo.Data
Imports Recipes = CyvoFen.Recipe.DataObjects

Public Class RecipeVariation
  Inherits UniqueTimestampedObject


  ''' <summary>
  ''' Setting an ID through its property drops the matching cached object; setting an object copies
  ''' its ID, or Guid.Empty for Nothing.
  ''' </summary>
  Private m_RecipeId As Guid = Guid.Empty
  Private m_Recipe As Recipes.Recipe = Nothing
  Private m_VariationId As Guid = Guid.Empty
  Private m_Variation As Recipes.Recipe = Nothing
  Private m_DisplayOrder As Integer = 0
  Private m_ImageId As Guid = Guid.Empty
  Private m_Image As Recipes.Image = Nothing

  Public Sub New()
  End Sub

  ' used to reload a variation from the database.
  Public Sub New(ByVal ObjectID As Guid)
    MyBase.New(ObjectID)
    Me.Load(False)
  End Sub

  ' used to load a variation from the database that has been pre-loaded into 
  ' a datatable.
  Public Sub New(ByVal row As DataRow)
    Me.Fill(row)
  End Sub

  Public Sub New(ByVal SourceRecipe As Recipes.Recipe, ByVal AssociatedRecipe As Recipes.Recipe, ByVal AssociatedImage As Recipes.Image)
    Me.Recipe = SourceRecipe
    Me.Variation = AssociatedRecipe
    Me.Image = AssociatedImage
    ' Numbered after the source recipe's current variations, so 1 existing variation gives 2. The
    ' new variation is not added to that list here.
    Me.DisplayOrder = SourceRecipe.Variations.Count + 1
  End Sub

  <DataObjectListParentId(), DataFieldBinding("RecipeVariationRecipeId")> _
  Public Property RecipeId() As Guid
    Get
      Return m_RecipeId
    End Get
    Set(ByVal value As Guid)
      m_RecipeId = value
      m_Recipe = Nothing
    End Set
  End Property

  <Category("Default"), _
        Description("Gets or Sets the Source Recipe"), _
        Browsable(True)> _
  Public Property Recipe() As Recipes.Recipe
    Get
      ' A new variation returns only an assigned recipe, never one loaded by ID.
      If m_Recipe Is Nothing AndAlso Not IsNew Then
        m_Recipe = New Recipes.Recipe(m_RecipeId)
      End If
      Return m_Recipe
    End Get
    Set(ByVal value As Recipes.Recipe)
      m_Recipe = value
      If Not value Is Nothing Then
        m_RecipeId = value.ID
      Else
        m_RecipeId = Guid.Empty
      End If
    End Set
  End Property

  <DataFieldBinding("RecipeVariationVariationId")> _
  Public Property VariationId() As System.Guid
    Get
      Return m_VariationId
    End Get
    Set(ByVal Value As System.Guid)
      m_VariationId = Value
      ' Clearing the cache makes Variation reload by the new ID on its next read.
      m_Variation = Nothing
    End Set
  End Property

  <Category("Default"), _
        Description("Gets or Sets the Variation Recipe"), _
        Browsable(True)> _
Public Property Variation() As Recipes.Recipe
    Get
      If (m_Variation Is Nothing) AndAlso Not IsNew Then
        m_Variation = New Recipes.Recipe(m_VariationId)
      End If
      Return m_Variation
    End Get
    Set(ByVal Value As Recipes.Recipe)
      m_Variation = Value
      If Not Value Is Nothing Then
        m_VariationId = Value.ID
      Else
        m_VariationId = Guid.Empty
      End If
    End Set
  End Property

  <Browsable(True), _
         DataFieldBinding("RecipeVariationSequenceNumber"), _
         Category("Default"), _
         Description("Gets or Sets the display order, used for sorting on the website.")> _
    Public Property DisplayOrder() As Integer
    Get
      Return m_DisplayOrder
    End Get
    Set(ByVal Value As Integer)
      m_DisplayOrder = Value
    End Set
  End Property

  <DataFieldBinding("RecipeVariationImageId"), _
        Category("Default"), _
        Description("Gets or Sets an image associated with this variation."), _
        Browsable(True)> _
  Public Property ImageId() As Guid
    Get
      Return m_ImageId
    End Get
    Set(ByVal Value As Guid)
      m_ImageId = Value
      m_Image = Nothing
    End Set
  End Property

Public Property Image() As Recipes.Image
    Get
      If m_Image Is Nothing AndAlso Not IsNew Then
        m_Image = New Recipes.Image(m_ImageId)
      End If
      Return m_Image
    End Get
    Set(ByVal Value As Recipes.Image)
      m_Image = Value
      If Not Value Is Nothing Then
        m_ImageId = Value.ID
      Else
        m_ImageId = Guid.Empty
      End If
    End Set
  End Property

  Public Overrides Function Save(Optional ByVal SaveAll As Boolean = True) As Boolean
    ' The image is saved with the caller's SaveAll flag, while the variation recipe is saved with
    ' False.
    If Not Me.Image Is Nothing Then Me.Image.Save(SaveAll)
    ' VariationId is taken again from the saved recipe so the stored column matches its ID; later
    ' reads of Variation reload it by that ID.
    Me.Variation.Save(False)
    ' Setting VariationId also clears the cached Variation.
    Me.VariationId = Me.Variation.ID
    ' The link row is written last, through the base Save.
    Return MyBase.Save(SaveAll)
  End Function

  ''' <summary>
  ''' Built once on first read of BaseQueryBuilder and shared by all instances.
  ''' </summary>
  Private Shared m_QueryBuilder As QueryBuilder = Nothing
  Protected Overrides ReadOnly Property BaseQueryBuilder() As QueryBuilder
    Get
      If m_QueryBuilder Is Nothing Then
        m_QueryBuilder = CreatePrivateQueryBuilder()
      End If
      Return m_QueryBuilder
    End Get
  End Property

  Private Function CreatePrivateQueryBuilder() As QueryBuilder

    ' Copies the base builder, names the variations table and maps RecipeVariationId to ID as
    ' primary key before BindAttributes runs.
    Dim ThisQueryBuilder As New QueryBuilder(MyBase.BaseQueryBuilder)
    With ThisQueryBuilder
      .Table = "Recipe.Recipes.Variations"
      .Schema.Rows.Add("RecipeVariationId", "ID", ColumnFlags.PrimaryKey Or ColumnFlags.Insert Or ColumnFlags.Update)
      BindAttributes(ThisQueryBuilder)
    End With
    Return ThisQueryBuilder
  End Function
End Class
