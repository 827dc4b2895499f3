Imports System.ComponentModel
Imports System.Data.SqlClient
Imports TorreTo.Data
Imports Recipes = CyvoFen.Recipe.DataObjects

''' <summary>
''' An ingredient of a recipe step, stored in Recipe.Recipes.Details.Steps.Ingredients. Its column
''' values (quantities) are kept in Recipe.Recipes.Details.Steps.Ingredients.Columns, one row per column
''' of the step's detail: the value at index i belongs to the detail's column i.
''' </summary>
Public Class RecipeIngredient
    Inherits UniqueTimestampedObject

    Private m_RecipeDetailStepId As Guid = Guid.Empty
    Private m_RecipeStep As Recipes.RecipeStep = Nothing
    Private m_DisplayOrder As Integer = 0
    Private m_Value As String = String.Empty
    ''' <summary>
    ''' Nothing means the values were never read or set. SaveAssociatedObjects then leaves the
    ''' stored values untouched, so this field must stay Nothing until something loads or assigns
    ''' it.
    ''' </summary>
    Private m_ColumnValues As List(Of String) = Nothing
    Private m_ImageId As Guid = Guid.Empty
    Private m_Image As Recipes.Image = Nothing

    Public Sub New()
    End Sub

    Public Sub New(ByVal row As DataRow)
        Me.Fill(row)
    End Sub

    ''' <summary>
    ''' RecipeStep must not be Nothing. The ingredient goes after the step's existing ones.
    ''' </summary>
    Public Sub New(ByVal RecipeStep As Recipes.RecipeStep, ByVal Ingredient As String, ByVal Columns() As String)
        ' The step is set first so that its ID fills RecipeDetailStepId. The order counts the
        ' step's Ingredients: a step with 2 ingredients gives 3. The ingredient is not added to
        ' that list here.
        Me.RecipeStep = RecipeStep
        Me.DisplayOrder = RecipeStep.Ingredients.Count + 1
        Me.Value = Ingredient
        ' A list is made even when Columns is Nothing, so a later save still runs. It deletes the
        ' stored values and inserts none. AddRange copies the array's elements, so later changes
        ' to the array do not reach this list.
        m_ColumnValues = New List(Of String)
        If Columns IsNot Nothing Then m_ColumnValues.AddRange(Columns)
    End Sub

    <DataFieldBinding("RecipeDetailStepId"), _
        DataObjectListParentId()> _
    Public Property RecipeDetailStepId() As Guid
        Get
            Return m_RecipeDetailStepId
        End Get
        Set(ByVal Value As Guid)
            ' Dropping the cached step makes the next RecipeStep read build it from the new ID.
            m_RecipeDetailStepId = Value
            m_RecipeStep = Nothing
        End Set
    End Property

    Public Property RecipeStep() As Recipes.RecipeStep
        Get
            ' A new ingredient never builds its step from the ID, so only an assigned step is
            ' returned.
            If m_RecipeStep Is Nothing AndAlso Not IsNew Then m_RecipeStep = New Recipes.RecipeStep(m_RecipeDetailStepId)
            Return m_RecipeStep
        End Get
        Set(ByVal value As Recipes.RecipeStep)
            m_RecipeStep = value
            m_RecipeDetailStepId = If(value Is Nothing, Guid.Empty, value.ID)
        End Set
    End Property

    <Description("Gets or Sets the display order, used for sorting on the website."), _
        DataFieldBinding("RecipeDetailStepIngredientSequenceNumber")> _
    Public Property DisplayOrder() As Integer
        Get
            Return m_DisplayOrder
        End Get
        Set(ByVal Value As Integer)
            m_DisplayOrder = Value
        End Set
    End Property

    <Description("Gets or Sets the ingredient"), _
        DataFieldBinding("RecipeDetailStepIngredientValue")> _
    Public Property Value() As String
        Get
            Return m_Value
        End Get
        Set(ByVal Value As String)
            m_Value = Value
        End Set
    End Property

    ''' <summary>
    ''' The values of the detail's columns, in column order. Loaded on first read.
    ''' </summary>
    Public ReadOnly Property ColumnValues() As List(Of String)
        Get
            ' For a new ingredient the load runs no query and leaves an empty list. The list
            ' returned is the field itself, so edits made through it are what
            ' SaveAssociatedObjects writes.
            If m_ColumnValues Is Nothing Then LoadColumnValues()
            Return m_ColumnValues
        End Get
    End Property

    <DataFieldBinding("RecipeDetailStepIngredientImageId")> _
    Public Property ImageId() As Guid
        Get
            Return m_ImageId
        End Get
        Set(ByVal Value As Guid)
            m_ImageId = Value
            ' Dropping the cached image makes the next Image read build it from the new ID.
            m_Image = Nothing
        End Set
    End Property

    ''' <summary>
    ''' Nothing means the ingredient has no image.
    ''' </summary>
    Public Property Image() As Recipes.Image
        Get
            ' Builds the image only for a saved ingredient with a non-empty ImageId.
            If m_Image Is Nothing AndAlso m_ImageId <> Guid.Empty AndAlso Not IsNew Then m_Image = New Recipes.Image(m_ImageId)
            Return m_Image
        End Get
        Set(ByVal Value As Recipes.Image)
            m_Image = Value
            m_ImageId = If(Value Is Nothing, Guid.Empty, Value.ID)
        End Set
    End Property

    Public Overrides Sub LoadAssociatedObjects()
        MyBase.LoadAssociatedObjects()
        ' Reloading here replaces any unsaved edits to ColumnValues with the stored values.
        LoadColumnValues()
    End Sub

    Public Sub LoadColumnValues()
        ' The list is reset before the query, so a new or failed lookup leaves an empty list
        ' rather than Nothing.
        m_ColumnValues = New List(Of String)
        If Not Me.IsNew Then
            ' The join orders values by the detail column's sequence number, which gives the index
            ' i to column i pairing. Values whose column row no longer exists are dropped by the
            ' inner join.
            Using dt As DataTable = Me.Connection.ExecuteDataTable( _
                "SELECT v.RecipeDetailStepIngredientColumnValue FROM [Recipe.Recipes.Details.Steps.Ingredients.Columns] v" & _
                " INNER JOIN [Recipe.Recipes.Details.Columns] c ON c.RecipeDetailColumnId = v.RecipeDetailColumnId" & _
                " WHERE v.RecipeDetailStepIngredientId=@IngredientId ORDER BY c.RecipeDetailColumnSequenceNumber", _
                New SqlParameter("@IngredientId", Me.ID))
                If dt IsNot Nothing Then
                    For Each dr As DataRow In dt.Rows
                        ' A database null becomes an empty string through DBNull.ToString.
                        m_ColumnValues.Add(dr(0).ToString())
                    Next
                End If
            End Using
        End If
    End Sub

    ''' <summary>
    ''' Rewrites the stored column values when they were read or set; a value beyond the detail's
    ''' columns is not stored.
    ''' </summary>
    Public Overrides Sub SaveAssociatedObjects()
        MyBase.SaveAssociatedObjects()
        ' The values were never loaded or set, so the stored rows are kept as they are.
        If m_ColumnValues Is Nothing Then Return
        Dim commands As New List(Of String)
        Dim params As New List(Of SqlParameter)
        ' All stored values are deleted and then inserted again. Both go to ExecuteTransaction as
        ' one list of commands.
        commands.Add("DELETE FROM [Recipe.Recipes.Details.Steps.Ingredients.Columns] WHERE RecipeDetailStepIngredientId=@IngredientId")
        params.Add(New SqlParameter("@IngredientId", Me.ID))
        ' Needs RecipeStep and its RecipeDetail to be reachable, since the column IDs come from
        ' there.
        Dim columns As UniqueObjectList(Of RecipeDetailColumn) = Me.RecipeStep.RecipeDetail.Columns
        ' Min limits the rows to what both lists cover. With 5 values and 3 columns, indices 0 to
        ' 2 are written. With 0 values, the loop runs 0 To -1 and only the delete runs.
        For i As Integer = 0 To Math.Min(m_ColumnValues.Count, columns.Count) - 1
            ' The index suffix keeps each row's parameter names distinct, while @IngredientId is
            ' shared by every command.
            commands.Add(String.Format("INSERT INTO [Recipe.Recipes.Details.Steps.Ingredients.Columns] (RecipeDetailStepIngredientColumnId, RecipeDetailStepIngredientId, RecipeDetailColumnId, RecipeDetailStepIngredientColumnValue) VALUES (@Id{0}, @IngredientId, @ColumnId{0}, @Value{0})", i))
            ' Each save gives every value row a new ID.
            params.Add(New SqlParameter("@Id" & i, Guid.NewGuid()))
            params.Add(New SqlParameter("@ColumnId" & i, columns(i).ID))
            ' A Nothing entry is stored as an empty string.
            params.Add(New SqlParameter("@Value" & i, If(m_ColumnValues(i), String.Empty)))
        Next
        Me.Connection.ExecuteTransaction(commands, params.ToArray())
    End Sub

    Public Overrides Function Delete(Optional ByVal DeleteAll As Boolean = True) As Boolean
        ' With DeleteAll, the column value rows are deleted first, then the base delete runs.
        If DeleteAll Then DeleteAssociatedObjects()
        Return MyBase.Delete(DeleteAll)
    End Function

    Public Overrides Sub DeleteAssociatedObjects()
        MyBase.DeleteAssociatedObjects()
        Dim commands As New List(Of String)
        commands.Add("DELETE FROM [Recipe.Recipes.Details.Steps.Ingredients.Columns] WHERE RecipeDetailStepIngredientId=@IngredientId")
        ' Removes every column value row of this ingredient, matched by its ID.
        Me.Connection.ExecuteTransaction(commands, New SqlParameter() {New SqlParameter("@IngredientId", Me.ID)})
    End Sub

    ''' <summary>
    ''' Shared, so the builder is made once and reused by every RecipeIngredient instance.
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
        Dim ThisQueryBuilder As New QueryBuilder(MyBase.BaseQueryBuilder)
        With ThisQueryBuilder
            .Table = "Recipe.Recipes.Details.Steps.Ingredients"
            ' The key row maps column RecipeDetailStepIngredientId to the ID property. The table
            ' and key are set before BindAttributes is handed the builder.
            .Schema.Rows.Add("RecipeDetailStepIngredientId", "ID", ColumnFlags.PrimaryKey Or ColumnFlags.Insert Or ColumnFlags.Update)
            BindAttributes(ThisQueryBuilder)
        End With
        Return ThisQueryBuilder
    End Function

End Class
