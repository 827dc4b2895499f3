' Represents one language's version of a recipe: its name, section titles, external code and five
' child lists (headers, ingredient columns, steps, notes, utensils), stored in the
' Recipe.Recipes.Details table. Each child list stays Nothing until its property is first read or
' its Load method runs; that method queries rows by this detail's ID, ordered by sequence number.
' Append methods add children through those properties, so the list is loaded before the add. Move
' methods reorder a list by adjusting DisplayOrder and re-sorting. On save, list positions become
' DisplayOrder 1..N before each list is saved under this ID; a full delete removes the children
' before the base delete.
Imports TorreTo.Data
Imports TorreTo.Core
Imports TorreTo.Data.Connectivity

''' <summary>
''' RecipeDetail Object
''' </summary>
Public Class RecipeDetail
  Inherits UniqueTimestampedObject

#Region " Private Member Variables "
  ''' <summary>
  ''' Parent key and cached parent object; the RecipeId setter clears the cache so a later Recipe
  ''' read reloads from the new key instead of returning the old parent.
  ''' </summary>
  Private m_RecipeId As System.Guid = Guid.Empty
  Private m_Recipe As Recipe = Nothing
  Private m_LanguageId As System.Guid = Guid.Empty
  Private m_Name As String = String.Empty
  Private m_IngredientTitle As String = String.Empty
  Private m_QuantityTitle As String = String.Empty
  Private m_ProcedureTitle As String = String.Empty
  Private m_NoteTitle As String = String.Empty
  Private m_UtensilTitle As String = String.Empty
  Private m_ExternalCode As String = String.Empty

  ''' <summary>
  ''' Nothing here means the list has not been loaded yet, which is different from an empty list;
  ''' the read-only properties use that difference to decide whether to query.
  ''' </summary>
  Private m_Headers As UniqueObjectList(Of RecipeDetailHeader) = Nothing
  Private m_Columns As UniqueObjectList(Of RecipeDetailColumn) = Nothing
  Private m_Steps As UniqueObjectList(Of RecipeStep) = Nothing
  Private m_Notes As UniqueObjectList(Of RecipeNote) = Nothing
  Private m_Utensils As UniqueObjectList(Of RecipeUtensil) = Nothing

#End Region

  ''' <summary>
  ''' Constructor
  ''' </summary>
  Public Sub New()
    MyBase.New()
  End Sub
  ''' <summary>
  ''' Constructor that creates a default recipe based on the number of headers and columns that were specified
  ''' in the system object
  ''' </summary>
  Public Sub New(ByVal ParentRecipe As Recipe, ByVal Language As TorreTo.Core.Language)
    ' ParentRecipe and Language are both dereferenced, so neither may be Nothing. Only the
    ' parent's Id is stored, not the object, so a later Recipe read may load a fresh Recipe rather
    ' than returning ParentRecipe.
    MyBase.New()
    Me.RecipeId = ParentRecipe.Id
    Me.LanguageId = Language.Id

    ' With DefaultHeaderCount = 2 this adds "Header 1" and "Header 2"; a count of zero or less
    ' adds nothing. Each AppendHeader goes through Headers, which runs LoadHeaders on first use.
    For i = 1 To ParentRecipe.System.DefaultHeaderCount
      Me.AppendHeader("Header " & i)
    Next

    ' Ingredient columns are named by number only, so a count of 3 gives columns "1", "2" and "3".
    For i = 1 To ParentRecipe.System.DefaultIngredientColumnCount
      Me.AppendColumn(CStr(i))
    Next

  End Sub

  ''' <summary>
  ''' Constructor with Object ID
  ''' </summary>
  ''' <remarks>This constructor will automatically populate the object from the database</remarks>
  Public Sub New(ByVal ObjectID As Guid)
    MyBase.New(ObjectID)
    ' Populates the object from the database straight away using the ID passed to the base
    ' constructor.
    Me.Load(False)
  End Sub
  Public Sub New(ByVal row As DataRow)
    MyBase.New()
    ' Fills from a row the caller has already fetched, so no query is run for the detail itself.
    Me.Fill(row)
  End Sub

#Region " Database Properties "

  <System.ComponentModel.Category("Default"),
  System.ComponentModel.Browsable(True),
  System.ComponentModel.Description("Id of the parent recipe."),
  DataObjectListParentIdAttribute(),
  DataFieldBinding("RecipeId")>
  Public Property RecipeId() As Guid
    Get
      Return m_RecipeId
    End Get
    Set(ByVal Value As Guid)
      m_RecipeId = Value
      m_Recipe = Nothing
    End Set
  End Property

  <System.ComponentModel.Category("Default"),
  System.ComponentModel.Browsable(True),
  System.ComponentModel.Description("Gets or Sets the Recipe Object")>
  Public Property Recipe() As Recipe
    Get
      ' Lazy loading of the parent happens only for stored details; on a new detail with no
      ' assigned Recipe this returns Nothing.
      If m_Recipe Is Nothing AndAlso IsNew = False Then
        m_Recipe = New Recipe(m_RecipeId)
      End If
      Return m_Recipe
    End Get
    Set(ByVal Value As Recipe)
      m_Recipe = Value
      ' Keeps the key in step with the object; assigning Nothing resets the key to Guid.Empty.
      If Value IsNot Nothing Then
        m_RecipeId = Value.Id
      Else
        m_RecipeId = Guid.Empty
      End If
    End Set
  End Property

  <System.ComponentModel.Category("Default"),
  System.ComponentModel.Browsable(True),
  System.ComponentModel.Description("Id of the language this detail is associated to."),
  DataFieldBinding("LanguageId")>
  Public Property LanguageId() As Guid
    Get
      Return m_LanguageId
    End Get
    Set(ByVal Value As Guid)
      m_LanguageId = Value
    End Set
  End Property

  <System.ComponentModel.Category("Default"),
  System.ComponentModel.Browsable(True),
  System.ComponentModel.Description("Gets or Sets the name of the recipe for the specified language"),
  DataFieldBinding("RecipeDetailName")>
  Public Property Name() As String
    Get
      Return m_Name
    End Get
    Set(ByVal Value As String)
      m_Name = Value
    End Set
  End Property

  ''' <summary>
  ''' Gets or Sets the Ingredient Title
  ''' </summary>
  <System.ComponentModel.Category("Default"),
  System.ComponentModel.Browsable(True),
  System.ComponentModel.Description("Gets or Sets the Ingredient Title"),
  DataFieldBinding("RecipeDetailIngredientText")>
  Public Property IngredientTitle As String
    Get
      ' An empty title is replaced by "Ingredients" and that default is written back to the field,
      ' so every later read sees it. If the setter was given Nothing, reading Length here throws
      ' instead of defaulting.
      If m_IngredientTitle.Length = "0" Then
        m_IngredientTitle = "Ingredients"
      End If
      Return m_IngredientTitle
    End Get
    Set(ByVal value As String)
      m_IngredientTitle = value
    End Set
  End Property
  <System.ComponentModel.Category("Default"),
  System.ComponentModel.Browsable(True),
  System.ComponentModel.Description("Gets or Sets the Quantity Title"),
  DataFieldBinding("RecipeDetailQuantityText")>
  Public Property QuantityTitle As String
    Get
      ' Same default-on-empty rule as IngredientTitle, with "Quantity" as the fallback.
      If m_QuantityTitle.Length = 0 Then
        m_QuantityTitle = "Quantity"
      End If
      Return m_QuantityTitle
    End Get
    Set(ByVal value As String)
      m_QuantityTitle = value
    End Set
  End Property
  <System.ComponentModel.Category("Default"),
  System.ComponentModel.Browsable(True),
  System.ComponentModel.Description("Gets or Sets the Procedure Title"),
  DataFieldBinding("RecipeDetailProcedureText")>
  Public Property ProcedureTitle As String
    Get
      ' Fallback is "Procedures"; like the other titles, the default is stored in the field on the
      ' first read.
      If m_ProcedureTitle.Length = 0 Then
        m_ProcedureTitle = "Procedures"
      End If
      Return m_ProcedureTitle
    End Get
    Set(ByVal Value As String)
      m_ProcedureTitle = Value
    End Set
  End Property
  ''' <summary>
  ''' Gets or sets the Note Title
  ''' </summary>
  <System.ComponentModel.Category("Default"),
  System.ComponentModel.Browsable(True),
  System.ComponentModel.Description("Gets or Sets the title of the Note field that is displayed on the Web Site."),
  DataFieldBinding("RecipeDetailNoteText")>
  Public Property NoteTitle As String
    Get
      ' Fallback is "Notes", written back into the field on the first empty read.
      If m_NoteTitle.Length = 0 Then
        m_NoteTitle = "Notes"
      End If
      Return m_NoteTitle
    End Get
    Set(ByVal Value As String)
      m_NoteTitle = Value
    End Set
  End Property
  ''' <summary>
  ''' Gets or sets the Utensil Title
  ''' </summary>
  <System.ComponentModel.Category("Default"),
  System.ComponentModel.Browsable(True),
  System.ComponentModel.Description("Gets or Sets the title of the Utensil field that is displayed on the Web Site."),
  DataFieldBinding("RecipeDetailUtensilText")>
  Public Property UtensilTitle As String
    Get
      ' Fallback is "Utensils", written back into the field on the first empty read.
      If m_UtensilTitle.Length = 0 Then
        m_UtensilTitle = "Utensils"
      End If
      Return m_UtensilTitle
    End Get
    Set(ByVal Value As String)
      m_UtensilTitle = Value
    End Set
  End Property

  ''' <summary>
  ''' Gets or Sets the ExternalCode
  ''' </summary>
  <System.ComponentModel.Category("Default"),
  System.ComponentModel.Browsable(True),
  System.ComponentModel.Description("Gets or Sets the external code field that can be used to access a specific recipe in a specific language."),
  DataFieldBinding("ExternalCode")>
  Public Property ExternalCode As String
    Get
      Return m_ExternalCode
    End Get
    Set(ByVal Value As String)
      m_ExternalCode = Value
    End Set
  End Property

  ''' <summary>
  ''' Gets a list of headers associated with the detail
  ''' </summary>
  <System.ComponentModel.Category("Default"),
  System.ComponentModel.Browsable(True),
  System.ComponentModel.Description("Gets a list of headers associated with the detail")>
  Public ReadOnly Property Headers() As UniqueObjectList(Of RecipeDetailHeader)
    Get
      ' LoadHeaders builds a new list each time it runs, so only the first read loads; later reads
      ' return the same list, including headers appended since.
      If m_Headers Is Nothing Then
        LoadHeaders()
      End If
      Return m_Headers
    End Get
  End Property
  ''' <summary>
  ''' Gets a list of Columns associated with the detail
  ''' </summary>
  <System.ComponentModel.Category("Default"),
  System.ComponentModel.Browsable(True),
  System.ComponentModel.Description("Gets a list of columns associated with the detail for ingredients")>
  Public ReadOnly Property Columns() As UniqueObjectList(Of RecipeDetailColumn)
    Get
      If m_Columns Is Nothing Then
        LoadColumns()
      End If
      Return m_Columns
    End Get
  End Property
  ''' <summary>
  ''' Gets a list of Steps associated with the detail
  ''' </summary>
  <System.ComponentModel.Category("Default"),
  System.ComponentModel.Browsable(True),
  System.ComponentModel.Description("Gets a list of steps associated with the detail")>
  Public ReadOnly Property Steps() As UniqueObjectList(Of RecipeStep)
    Get
      If m_Steps Is Nothing Then
        LoadSteps()
      End If
      Return m_Steps
    End Get
  End Property
  ''' <summary>
  ''' Gets a list of notes associated with the detail
  ''' </summary>
  <System.ComponentModel.Category("Default"),
  System.ComponentModel.Browsable(True),
  System.ComponentModel.Description("Gets a list of notes associated with the detail")>
  Public ReadOnly Property Notes() As UniqueObjectList(Of RecipeNote)
    Get
      If m_Notes Is Nothing Then
        LoadNotes()
      End If
      Return m_Notes
    End Get
  End Property

  ''' <summary>
  ''' Gets a list of Utensils associated with the detail
  ''' </summary>
  <System.ComponentModel.Category("Default"),
  System.ComponentModel.Browsable(True),
  System.ComponentModel.Description("Gets a list of Utensils associated with the detail")>
  Public ReadOnly Property Utensils() As UniqueObjectList(Of RecipeUtensil)
    Get
      If m_Utensils Is Nothing Then
        LoadUtensils()
      End If
      Return m_Utensils
    End Get
  End Property
#End Region

#Region " Custom Methods "
  Public Function AppendStep() As RecipeStep
    ' Steps is read first, so existing steps are loaded before the new one joins them; the new
    ' step gets this detail as its parent, and the method returns whatever Add returns.
    Return Me.Steps.Add(New RecipeStep(Me))
  End Function
  Public Function AppendColumn(ByVal ColumnName As String) As RecipeDetailColumn
    Return Me.Columns.Add(New RecipeDetailColumn(Me, ColumnName))
  End Function

  Public Function AppendHeader(ByVal HeaderTitle As String) As RecipeDetailHeader
    Return Me.Headers.Add(New RecipeDetailHeader(Me, HeaderTitle))
  End Function
  Public Function AppendHeader(ByVal HeaderTitle As String, ByVal HeaderText As String) As RecipeDetailHeader
    Dim header As RecipeDetailHeader
    ' Text is set after the header joins the list, on the object that Add returned.
    header = Me.Headers.Add(New RecipeDetailHeader(Me, HeaderTitle))
    header.Text = HeaderText
    Return header
  End Function

  Public Function AppendNote(ByVal Text As String) As RecipeNote
    Return Me.Notes.Add(New RecipeNote(Me, Text))
  End Function

  Public Function AppendUtensil(ByVal Text As String) As RecipeUtensil
    Return Me.Utensils.Add(New RecipeUtensil(Me, Text))
  End Function

  ''' <summary>
  ''' id is a list position, not an object ID; position 0 cannot move up. Example: positions 1 and 2
  ''' with DisplayOrder 2 and 3 become 3 and 2, and the sort puts the moved step at position 1. This
  ''' swap relies on neighbours having consecutive DisplayOrder values, as SaveAssociatedObjects
  ''' assigns; values such as 1 and 5 would become 2 and 4 and not change places.
  ''' </summary>
  Public Sub MoveStepUp(id As Integer)
    If id > 0 Then
      Me.Steps.Item(id - 1).DisplayOrder += 1
      Me.Steps.Item(id).DisplayOrder -= 1
      Me.Steps.Sort(Function(x1 As RecipeStep, x2 As RecipeStep) x1.DisplayOrder.CompareTo(x2.DisplayOrder))
    End If
  End Sub

  ''' <summary>
  ''' The last position (Count - 1) cannot move down. Otherwise this mirrors MoveStepUp: the next
  ''' item loses one, this item gains one, and the sort reorders the list.
  ''' </summary>
  Public Sub MoveStepDown(id As Integer)
    If id < Me.Steps.Count - 1 Then
      Me.Steps.Item(id + 1).DisplayOrder -= 1
      Me.Steps.Item(id).DisplayOrder += 1
      Me.Steps.Sort(Function(x1 As RecipeStep, x2 As RecipeStep) x1.DisplayOrder.CompareTo(x2.DisplayOrder))
    End If
  End Sub

  ''' <summary>
  ''' Same position-based swap as MoveStepUp, applied to notes.
  ''' </summary>
  Public Sub MoveNoteUp(id As Integer)
    If id > 0 Then
      Me.Notes.Item(id - 1).DisplayOrder += 1
      Me.Notes.Item(id).DisplayOrder -= 1
      Me.Notes.Sort(Function(x1 As RecipeNote, x2 As RecipeNote) x1.DisplayOrder.CompareTo(x2.DisplayOrder))
    End If
  End Sub

  ''' <summary>
  ''' Same as MoveStepDown, applied to notes; the last position is left unchanged.
  ''' </summary>
  Public Sub MoveNoteDown(id As Integer)
    If id < Me.Notes.Count - 1 Then
      Me.Notes.Item(id + 1).DisplayOrder -= 1
      Me.Notes.Item(id).DisplayOrder += 1
      Me.Notes.Sort(Function(x1 As RecipeNote, x2 As RecipeNote) x1.DisplayOrder.CompareTo(x2.DisplayOrder))
    End If
  End Sub

  ''' <summary>
  ''' Same position-based swap as MoveStepUp, applied to utensils.
  ''' </summary>
  Public Sub MoveUtensilUp(id As Integer)
    If id > 0 Then
      Me.Utensils.Item(id - 1).DisplayOrder += 1
      Me.Utensils.Item(id).DisplayOrder -= 1
      Me.Utensils.Sort(Function(x1 As RecipeUtensil, x2 As RecipeUtensil) x1.DisplayOrder.CompareTo(x2.DisplayOrder))
    End If
  End Sub

  ''' <summary>
  ''' Same as MoveStepDown, applied to utensils; the last position is left unchanged.
  ''' </summary>
  Public Sub MoveUtensilDown(id As Integer)
    If id < Me.Utensils.Count - 1 Then
      Me.Utensils.Item(id + 1).DisplayOrder -= 1
      Me.Utensils.Item(id).DisplayOrder += 1
      Me.Utensils.Sort(Function(x1 As RecipeUtensil, x2 As RecipeUtensil) x1.DisplayOrder.CompareTo(x2.DisplayOrder))
    End If
  End Sub

#End Region

#Region " Base Object Implementation "

  ''' <summary>
  ''' Shared by every RecipeDetail instance and built on the first read of BaseQueryBuilder; after
  ''' that, all instances reuse the same builder.
  ''' </summary>
  Private Shared m_QueryBuilder As QueryBuilder = Nothing
  Protected Overrides ReadOnly Property BaseQueryBuilder() As TorreTo.Data.QueryBuilder
    Get
      If m_QueryBuilder Is Nothing Then
        m_QueryBuilder = CreatePrivateQueryBuilder()
      End If
      Return m_QueryBuilder
    End Get
  End Property

  Private Function CreatePrivateQueryBuilder() As QueryBuilder
    ' Starts from the base class's builder, then sets the table and the RecipeDetailId key column,
    ' which maps to ID, before BindAttributes is called on it.
    Dim qb As New QueryBuilder(MyBase.BaseQueryBuilder)

    With qb
      .Table = "Recipe.Recipes.Details"
      .Schema.Rows.Add("RecipeDetailId", "ID", ColumnFlags.PrimaryKey Or ColumnFlags.ReadOnlyField Or ColumnFlags.SerializeField Or ColumnFlags.UpdateField)
      BindAttributes(qb)
    End With

    Return qb

  End Function

  ''' <summary>
  ''' Only columns, steps and headers are loaded eagerly here; notes and utensils still load lazily
  ''' on first access.
  ''' </summary>
  Public Overrides Sub LoadAssociatedObjects()
    MyBase.LoadAssociatedObjects()
    LoadColumns()
    LoadSteps()
    LoadHeaders()
  End Sub

  Public Sub LoadHeaders()
    ' The list is replaced before the IsNew check, so a new detail gets an empty list without any
    ' query, and any unsaved headers already in the list are discarded.
    m_Headers = New UniqueObjectList(Of RecipeDetailHeader)
    If IsNew = False Then
      Dim qb As QueryBuilder = New RecipeDetailHeader().QueryBuilder
      qb.AppendWhere("RecipeDetailId=@DetailId")
      qb.AppendOrderBy("RecipeDetailHeaderSequenceNumber")
      ' The detail's ID is passed as the @DetailId parameter, and rows come back ordered by
      ' sequence number, so list positions match the stored order that the Move methods work on.
      Using dt As DataTable = Connection.ExecuteDataTable(qb.GetSelectQuery, New System.Data.SqlClient.SqlParameter("@DetailId", ID))
        ' A Nothing table or zero rows leaves the list empty. The Using block disposes the table
        ' once the rows have been turned into objects.
        If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
          For Each dr As DataRow In dt.Rows
            m_Headers.Add(New RecipeDetailHeader(dr))
          Next
        End If
      End Using
    End If
  End Sub
  Public Sub LoadColumns()
    ' Same load pattern as LoadHeaders, ordered by the column sequence number.
    m_Columns = New UniqueObjectList(Of RecipeDetailColumn)
    If IsNew = False Then
      Dim qb As QueryBuilder = New RecipeDetailColumn().QueryBuilder
      qb.AppendWhere("RecipeDetailId=@DetailId")
      qb.AppendOrderBy("RecipeDetailColumnSequenceNumber")
      Using dt As DataTable = Connection.ExecuteDataTable(qb.GetSelectQuery, New System.Data.SqlClient.SqlParameter("@DetailId", ID))
        If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
          For Each dr As DataRow In dt.Rows
            m_Columns.Add(New RecipeDetailColumn(dr))
          Next
        End If
      End Using
    End If
  End Sub

  Public Sub LoadSteps()
    ' Same load pattern as LoadHeaders, ordered by the step sequence number.
    m_Steps = New UniqueObjectList(Of RecipeStep)
    If IsNew = False Then
      Dim qb As QueryBuilder = New RecipeStep().QueryBuilder
      qb.AppendWhere("RecipeDetailId=@DetailId")
      qb.AppendOrderBy("RecipeDetailStepSequenceNumber")
      Using dt As DataTable = Connection.ExecuteDataTable(qb.GetSelectQuery, New System.Data.SqlClient.SqlParameter("@DetailId", ID))
        If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
          For Each dr As DataRow In dt.Rows
            m_Steps.Add(New RecipeStep(dr))
          Next
        End If
      End Using
    End If
  End Sub

  Public Sub LoadNotes()
    ' Same load pattern as LoadHeaders, ordered by the note sequence number.
    m_Notes = New UniqueObjectList(Of RecipeNote)
    If IsNew = False Then
      Dim qb As QueryBuilder = New RecipeNote().QueryBuilder
      qb.AppendWhere("RecipeDetailId=@DetailId")
      qb.AppendOrderBy("RecipeDetailNoteSequenceNumber")
      Using dt As DataTable = Connection.ExecuteDataTable(qb.GetSelectQuery, New System.Data.SqlClient.SqlParameter("@DetailId", ID))
        If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
          For Each dr As DataRow In dt.Rows
            m_Notes.Add(New RecipeNote(dr))
          Next
        End If
      End Using
    End If
  End Sub

  Public Sub LoadUtensils()
    ' Same load pattern as LoadHeaders, ordered by the utensil sequence number.
    m_Utensils = New UniqueObjectList(Of RecipeUtensil)
    If IsNew = False Then
      Dim qb As QueryBuilder = New RecipeUtensil().QueryBuilder
      qb.AppendWhere("RecipeDetailId=@DetailId")
      qb.AppendOrderBy("RecipeDetailUtensilSequenceNumber")
      Using dt As DataTable = Connection.ExecuteDataTable(qb.GetSelectQuery, New System.Data.SqlClient.SqlParameter("@DetailId", ID))
        If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
          For Each dr As DataRow In dt.Rows
            m_Utensils.Add(New RecipeUtensil(dr))
          Next
        End If
      End Using
    End If
  End Sub

  ''' <summary>
  ''' The base save runs first. Then each list's DisplayOrder is rewritten from its position, so
  ''' after a Move and sort, positions 0, 1, 2 become 1, 2, 3. Reading each property also loads any
  ''' list not yet loaded, so every list is saved with this detail's ID.
  ''' </summary>
  Public Overrides Sub SaveAssociatedObjects()
    MyBase.SaveAssociatedObjects()

    For Each column As RecipeDetailColumn In Me.Columns
      column.DisplayOrder = Me.Columns.IndexOf(column) + 1
    Next
    For Each step1 As RecipeStep In Me.Steps
      step1.DisplayOrder = Me.Steps.IndexOf(step1) + 1
    Next
    For Each header As RecipeDetailHeader In Me.Headers
      header.DisplayOrder = Me.Headers.IndexOf(header) + 1
    Next
    For Each note As RecipeNote In Me.Notes
      note.DisplayOrder = Me.Notes.IndexOf(note) + 1
    Next
    For Each utensil As RecipeUtensil In Me.Utensils
      utensil.DisplayOrder = Me.Utensils.IndexOf(utensil) + 1
    Next

    Me.Columns.Save(Me.ID, True)
    Me.Steps.Save(Me.ID, True)
    Me.Headers.Save(Me.ID, True)
    Me.Notes.Save(Me.ID, True)
    Me.Utensils.Save(Me.ID, True)
  End Sub

  Public Overrides Function Delete(Optional ByVal DeleteAll As Boolean = True) As Boolean
    ' With DeleteAll False the children are left in place and only the base delete runs.
    If DeleteAll Then
      DeleteAssociatedObjects()
    End If

    Return MyBase.Delete(DeleteAll)
  End Function

  Public Overrides Sub DeleteAssociatedObjects()
    ' The base delete runs first, then each list is deleted. Reading the properties loads lists
    ' that are not loaded yet, so the delete reaches children that are only in the database.
    MyBase.DeleteAssociatedObjects()

    Me.Steps.Delete()
    Me.Columns.Delete()
    Me.Headers.Delete()
    Me.Notes.Delete()
    Me.Utensils.Delete()
  End Sub

  ''' <summary>
  ''' Builds the base dump, then the headers, columns, steps and notes lists in that order, each
  ''' indented 10 more than Indent.
  ''' </summary>
  Public Overrides Function DumpObject(Optional ByVal Indent As Integer = 0) As String
    Dim s As New System.Text.StringBuilder

    s.AppendLine(MyBase.DumpObject(Indent))
    s.AppendLine(CStr(Me.Headers.Dump("Headers", Indent + 10)))
    s.AppendLine(CStr(Me.Columns.Dump("Columns", Indent + 10)))
    s.AppendLine(CStr(Me.Steps.Dump("Steps", Indent + 10)))
    s.AppendLine(CStr(Me.Notes.Dump("Notes", Indent + 10)))

    ' Assigning to the function name sets the return value.
    DumpObject = s.ToString
  End Function

#End Region

End Class
