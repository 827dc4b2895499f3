' A recipe step row belongs to one recipe detail and owns ordered lists of ingredients and
' procedures, plus an optional image or media file. Related objects load lazily: the detail and
' the image are built on first read from their stored IDs, and the two lists come from
' LoadIngredients and LoadProcedures, which query child rows by this step's ID in sequence-number
' order. Saving writes the step through the base class, and SaveAssociatedObjects then saves both
' lists under this step's ID, followed by the image. Deleting with DeleteAll removes both child
' lists before the step itself.
Imports System.ComponentModel
Imports System.Data.Common
Imports TorreTo.Data
Imports Recipes = CyvoFen.Recipe.DataObjects

Public Class RecipeStep
    Inherits UniqueTimestampedObject

    ''' <summary>
    ''' Each ID field and its cached object are kept in step by the paired properties: setting an ID
    ''' drops the cache, and setting an object copies its ID, or Guid.Empty for Nothing.
    ''' </summary>
    Private m_RecipeDetailId As Guid = Guid.Empty
    Private m_RecipeDetail As Recipes.RecipeDetail = Nothing
    Private m_DisplayOrder As Integer = 0
    Private m_Ingredients As DataObjectList(Of Recipes.RecipeIngredient) = Nothing
    Private m_Procedures As DataObjectList(Of Recipes.RecipeProcedure) = Nothing
    Private m_ImageId As Guid = Guid.Empty
    Private m_Image As Recipes.Image = Nothing

    Public Sub New()
    End Sub

    Public Sub New(ByVal ObjectID As Guid)
      MyBase.New(ObjectID)
      ' Load runs right after the base constructor has recorded the ID.
      Me.Load(False)
    End Sub

    Public Sub New(ByVal Detail As Recipes.RecipeDetail)
      Me.RecipeDetail = Detail
      ' Numbers the new step after the detail's current steps, so a detail holding 3 steps gives
      ' DisplayOrder 4. The step is not added to Detail.Steps here, so two steps built before
      ' either is added get the same number.
      Me.DisplayOrder = Detail.Steps.Count + 1
    End Sub

    Public Sub New(ByVal row As DataRow)
      Me.Fill(row)
    End Sub

    <Description("Gets or Sets the Detail ID"), _
        DataFieldBinding("RecipeDetailId"), _
        Category("Default"), _
        DataObjectListParentId, _
        Browsable(True)> _
    Public Property RecipeDetailId() As Guid
      Get
        Return m_RecipeDetailId
      End Get
      Set(ByVal Value As Guid)
        m_RecipeDetailId = Value
        ' Dropping the cached detail makes the next read of RecipeDetail load the one matching the
        ' new ID.
        m_RecipeDetail = Nothing
      End Set
    End Property

    Public Property RecipeDetail() As Recipes.RecipeDetail
      Get
        ' A new step never loads its detail from the database; it returns only what was assigned,
        ' or Nothing.
        If m_RecipeDetail Is Nothing AndAlso Not Me.IsNew Then
          m_RecipeDetail = New Recipes.RecipeDetail(m_RecipeDetailId)
        End If
        Return m_RecipeDetail
      End Get
      Set(ByVal value As Recipes.RecipeDetail)
        m_RecipeDetail = value
        If Not value Is Nothing Then
          m_RecipeDetailId = value.ID
        Else
          m_RecipeDetailId = Guid.Empty
        End If
      End Set
    End Property

    <Browsable(True), _
      Category("Default"), _
      Description("Gets or Sets the order the step is displayed on the web portal"), _
      DataFieldBinding("RecipeDetailStepSequenceNumber")> _
    Public Property DisplayOrder() As Integer
      Get
        Return m_DisplayOrder
      End Get
      Set(ByVal Value As Integer)
        m_DisplayOrder = Value
      End Set
    End Property

    <Description("Gets a list of ingredients associated to this recipe step"), _
        Category("Default"), _
        Browsable(True)> _
    Public ReadOnly Property Ingredients() As DataObjectList(Of Recipes.RecipeIngredient)
      Get
        ' Loads on first read only, so later reads return the same list, including unsaved
        ' additions.
        If m_Ingredients Is Nothing Then
          LoadIngredients()
        End If
        Return m_Ingredients
      End Get
    End Property

    <Browsable(True), _
          Category("Default"), _
          Description("Gets a list of Procedures associated to this recipe step")> _
    Public ReadOnly Property Procedures() As DataObjectList(Of Recipes.RecipeProcedure)
      Get
        If m_Procedures Is Nothing Then
          LoadProcedures()
        End If
        Return m_Procedures
      End Get
    End Property

    <Category("Default"), _
      DataFieldBinding("RecipeDetailStepImageId"), _
      Description("Gets or Sets an image associated with this step."), _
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
        ' Loads only for a saved step with a non-empty ImageId, so a step without an image returns
        ' Nothing and runs no query.
        If m_Image Is Nothing AndAlso m_ImageId <> Guid.Empty AndAlso Not IsNew Then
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

    ''' <summary>
    ''' Both Append methods go through the lazy list properties, so stored rows are loaded before
    ''' the new item is added, and they return what the list's Add returns.
    ''' </summary>
    Public Function AppendProcedure(ByVal Procedure As String) As Recipes.RecipeProcedure
      Return Me.Procedures.Add(New Recipes.RecipeProcedure(Me, Procedure))
    End Function

    Public Function AppendIngredient(ByVal Ingredient As String, ByVal ParamArray Columns() As String) As Recipes.RecipeIngredient
      Return Me.Ingredients.Add(New Recipes.RecipeIngredient(Me, Ingredient, Columns))
    End Function

    Public Sub SetImage(ByVal FileName As String)
      ' An empty name clears the step's image and returns; a path that does not exist leaves the
      ' image unchanged and raises no error.
      If FileName.Length = 0 Then
        Me.Image = Nothing
        Exit Sub
      End If

      If System.IO.File.Exists(FileName) Then
        ' The extension is lower-cased, so a file named Pasta.PNG matches: the image is named
        ' Pasta, the bitmap is read from disk, and only Pasta.PNG is kept as FileName.
        Select Case System.IO.Path.GetExtension(FileName).ToLower()
          Case ".jpg", ".jpeg", ".gif", ".png", ".bmp"
            Me.Image = RecipeSystem.Images.Add(New Recipes.Image(System.IO.Path.GetFileNameWithoutExtension(FileName)))
            Me.Image.Image = System.Drawing.Image.FromFile(FileName)
            Me.Image.FileName = System.IO.Path.GetFileName(FileName)
          ' Video and Flash files keep the full path in FileName and only set ImageType; no
          ' content is read.
          Case ".wmv", ".mov", ".mpeg", ".avi"
            Me.Image = RecipeSystem.Images.Add(New Recipes.Image(System.IO.Path.GetFileNameWithoutExtension(FileName)))
            Me.Image.ImageType = Recipes.Image.ImageTypes.Video
            Me.Image.FileName = FileName
          Case ".swf"
            Me.Image = RecipeSystem.Images.Add(New Recipes.Image(System.IO.Path.GetFileNameWithoutExtension(FileName)))
            Me.Image.ImageType = Recipes.Image.ImageTypes.Flash
            Me.Image.FileName = FileName
          Case Else
            ' Reached only when the file exists but has another extension.
            Throw New NotSupportedException("Image Format Not Supported")
        End Select
      End If
    End Sub

    Public Sub MoveIngredientUp(ByVal id As Integer)
      ' id is a list position, not a record ID. With orders 1, 2, 3, MoveIngredientUp(2) sets
      ' index 1 to 3 and index 2 to 2, and the sort then puts the moved item at index 1. Position
      ' 0 is ignored.
      If id > 0 Then
        Me.Ingredients(id - 1).DisplayOrder += 1
        Me.Ingredients(id).DisplayOrder -= 1
        Me.Ingredients.Sort(
          Function(ByVal x1 As Recipes.RecipeIngredient, ByVal x2 As Recipes.RecipeIngredient) x1.DisplayOrder.CompareTo(x2.DisplayOrder))
      End If
    End Sub

    Public Sub MoveIngredientDown(ByVal id As Integer)
      ' The last position is ignored; otherwise the item at id and the one after it trade
      ' DisplayOrder values before the re-sort.
      If id < Me.Ingredients.Count - 1 Then
        Me.Ingredients(id + 1).DisplayOrder -= 1
        Me.Ingredients(id).DisplayOrder += 1
        Me.Ingredients.Sort(
          Function(ByVal x1 As Recipes.RecipeIngredient, ByVal x2 As Recipes.RecipeIngredient) x1.DisplayOrder.CompareTo(x2.DisplayOrder))
      End If

    End Sub

    Public Sub MoveProcedureUp(ByVal id As Integer)
      ' Same swap-and-sort as the ingredient moves, applied to the procedures list.
      If id > 0 Then
        Me.Procedures(id - 1).DisplayOrder += 1
        Me.Procedures(id).DisplayOrder -= 1
        Me.Procedures.Sort(
          Function(ByVal x1 As Recipes.RecipeProcedure, ByVal x2 As Recipes.RecipeProcedure) x1.DisplayOrder.CompareTo(x2.DisplayOrder))
      End If
    End Sub

    Public Sub MoveProcedureDown(ByVal id As Integer)
      If id < Me.Procedures.Count - 1 Then
        Me.Procedures(id + 1).DisplayOrder -= 1
        Me.Procedures(id).DisplayOrder += 1
        Me.Procedures.Sort(
          Function(ByVal x1 As Recipes.RecipeProcedure, ByVal x2 As Recipes.RecipeProcedure) x1.DisplayOrder.CompareTo(x2.DisplayOrder))
      End If
    End Sub


    ''' <summary>
    ''' Shared by all RecipeStep instances and built once, on first use of BaseQueryBuilder.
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
      ' Starts from the base class's builder, names this table and maps RecipeDetailStepId to the
      ' ID property as primary key before BindAttributes runs.
      Dim ThisQueryBuilder As New QueryBuilder(MyBase.BaseQueryBuilder)
      With ThisQueryBuilder
        .Table = "Recipe.Recipes.Details.Steps"
        .Schema.Rows.Add("RecipeDetailStepId", "ID", ColumnFlags.PrimaryKey Or ColumnFlags.Insert Or ColumnFlags.Update)
        BindAttributes(ThisQueryBuilder)
      End With
      Return ThisQueryBuilder
    End Function

    Public Overrides Sub LoadAssociatedObjects()
      MyBase.LoadAssociatedObjects()
      LoadIngredients()
      LoadProcedures()
    End Sub

    Public Sub LoadIngredients()
      ' Always replaces the list, so an explicit call discards unsaved in-memory additions; a new
      ' step ends with an empty list and no query.
      m_Ingredients = New DataObjectList(Of Recipes.RecipeIngredient)
      If Not Me.IsNew Then
        Dim QB As QueryBuilder = (New Recipes.RecipeIngredient).QueryBuilder
        QB.AppendWhere("RecipeDetailStepId=@StepId")
        ' Ordering by sequence number makes list positions match display order, which the
        ' index-based Move methods rely on.
        QB.AppendOrderBy("RecipeDetailStepIngredientSequenceNumber")
        Using DT As DataTable = Me.Connection.ExecuteDataTable(QB.GetSelectQuery,
                                                               New System.Data.SqlClient.SqlParameter("@StepId", Me.ID))
          ' An empty or missing result leaves the list empty.
          If Not DT Is Nothing AndAlso DT.Rows.Count > 0 Then
            For Each DR As DataRow In DT.Rows
              m_Ingredients.Add(New Recipes.RecipeIngredient(DR))
            Next
          End If
        End Using
      End If
    End Sub

    Public Sub LoadProcedures()
      ' Same pattern as LoadIngredients, for this step's procedure rows.
      m_Procedures = New DataObjectList(Of Recipes.RecipeProcedure)
      If Not Me.IsNew Then
        Dim QB As QueryBuilder = (New Recipes.RecipeProcedure).QueryBuilder
        QB.AppendWhere("RecipeDetailStepId=@StepId")
        QB.AppendOrderBy("RecipeDetailStepProcedureSequenceNumber")
        Using DT As DataTable = Me.Connection.ExecuteDataTable(QB.GetSelectQuery,
                                                               New System.Data.SqlClient.SqlParameter("@StepId", Me.ID))
          If Not DT Is Nothing AndAlso DT.Rows.Count > 0 Then
            For Each DR As DataRow In DT.Rows
              m_Procedures.Add(New Recipes.RecipeProcedure(DR))
            Next
          End If
        End Using
      End If
    End Sub

    Public Overrides Sub SaveAssociatedObjects()
      MyBase.SaveAssociatedObjects()
      ' Reading the lists here loads them if they were never read, and each is saved with this
      ' step's ID as the parent ID.
      Me.Ingredients.Save(Me.ID, True)
      Me.Procedures.Save(Me.ID, True)
      ' The image is saved last, only when one is assigned or can be loaded from ImageId.
      If Not Me.Image Is Nothing Then
        Me.Image.Save(True)
      End If
    End Sub

    Public Overrides Function Delete(Optional ByVal DeleteAll As Boolean = True) As Boolean
      ' Child lists are removed first, while this step's ID still identifies their rows; with
      ' DeleteAll false they are left untouched.
      If DeleteAll Then DeleteAssociatedObjects()
      Return MyBase.Delete(DeleteAll)
    End Function

    Public Overrides Sub DeleteAssociatedObjects()
      MyBase.DeleteAssociatedObjects()
      ' Reading the lists loads stored children if needed, so the delete also covers rows never
      ' read into memory.
      Me.Ingredients.Delete()
      Me.Procedures.Delete()
    End Sub

    Public Overrides Function DumpObject(Optional Indent As Integer = 0) As String
      Dim Buffer As New System.Text.StringBuilder

      Buffer.AppendLine(MyBase.DumpObject(Indent))
      ' Children are dumped ten columns deeper than the step.
      Buffer.AppendLine(Me.Ingredients.Dump("Ingredients", Indent + 10))
      Buffer.AppendLine(Me.Procedures.Dump("Procedure", Indent + 10))
      Return Buffer.ToString
    End Function

  End Class
