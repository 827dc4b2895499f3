' Maps one extra column of a recipe detail to a row of the Recipe.Recipes.Details.Columns table.
' Each row holds the parent detail's ID, a parent object fetched on demand and a display order. An
' instance comes from a parent detail and a name, from an ID that is loaded at once, or from a
' data row that is filled directly. The SQL layout is built once into a builder shared by every
' instance. Deleting first clears rows in the ingredient columns table that carry this column's
' ID, then runs the base delete.
Imports TorreTo.Data
Imports TorreTo.Data.Connectivity
Imports System.ComponentModel

''' <summary>
''' Provides additional columns of ingredient information.
''' </summary>
Public Class RecipeDetailColumn
    Inherits NamedTimestampedObject

#Region " Member Variables "
    Private m_RecipeDetailId As Guid = Guid.Empty
    Private m_Detail As RecipeDetail = Nothing
    Private m_DisplayOrder As Integer = 0
    ''' <summary>
    ''' Shared by every instance; it stays Nothing until BaseQueryBuilder first builds it and is
    ''' reused after that.
    ''' </summary>
    Private Shared m_QueryBuilder As QueryBuilder = Nothing
#End Region

#Region " Constructors "
    Public Sub New()
        MyBase.New()
    End Sub
    Public Sub New(ByVal Detail As RecipeDetail, ByVal ColumnName As String)
        MyBase.New(ColumnName)
        Me.Detail = Detail
        ' Places the new column after the detail's existing ones, so a detail with three columns
        ' gives this one 4. Detail must not be Nothing here.
        DisplayOrder = Detail.Columns.Count + 1
    End Sub
    Public Sub New(ByVal ObjectID As Guid)
        MyBase.New(ObjectID)
        ' The base constructor stores the ID first, so Load can fetch the matching row.
        Load(False)
    End Sub
    Public Sub New(ByVal row As DataRow)
        MyBase.New()
        Fill(row)
    End Sub
#End Region

#Region " Binding Properties "
    <DataObjectListParentId()> _
    <DataFieldBinding("RecipeDetailId")> _
    <Browsable(True)> _
    <Category("Default")> _
    <Description("Gets or Sets the Parent Detail Id")> _
    Public Property RecipeDetailId() As Guid
        Get
            Return m_RecipeDetailId
        End Get
        Set(ByVal value As Guid)
            m_RecipeDetailId = value
            ' Dropping the cached parent makes the Detail getter rebuild it for the new ID.
            m_Detail = Nothing
        End Set
    End Property
#End Region

#Region " Normal Properties "
    <Browsable(True)> _
    <Category("Default")> _
    <Description("Gets or Sets the parent Detail Object")> _
    Public Property Detail() As RecipeDetail
        Get
            ' A cached parent is reused, and a new object with none returns Nothing. Otherwise the
            ' parent is built from the stored ID and cached.
            If (Not m_Detail Is Nothing) OrElse IsNew Then
            Else : m_Detail = New RecipeDetail(m_RecipeDetailId)
            End If
            Return m_Detail
        End Get
        Set(ByVal value As RecipeDetail)
            m_Detail = value
            If Not value Is Nothing Then
                ' Keeps the bound ID in step with the object; assigning Nothing stores Guid.Empty.
                m_RecipeDetailId = value.ID
            Else : m_RecipeDetailId = Guid.Empty
            End If
        End Set
    End Property

    <DataFieldBinding("RecipeDetailColumnSequenceNumber")> _
    <Browsable(True)> _
    <Category("Default")> _
    <Description("Gets or Sets the display order, used for sorting on the website.")> _
    Public Property DisplayOrder() As Integer
        Get
            Return m_DisplayOrder
        End Get
        Set(ByVal value As Integer)
            m_DisplayOrder = value
        End Set
    End Property
#End Region

#Region " Delete Overrides "
    Public Overrides Function Delete(Optional ByVal DeleteAll As Boolean = True) As Boolean
        ' Delete from our table with one command.
        Dim commands As New List(Of String)
        Dim args As New List(Of SqlClient.SqlParameter)
        commands.Add("Delete From [Recipe.Recipes.Details.Steps.Ingredients.Columns] Where RecipeDetailColumnId = @ColumnId")
        args.Add(New SqlClient.SqlParameter("@ColumnId", Me.ID))
        ' The single command runs in a transaction and finishes before the base delete removes
        ' this object's own row.
        Me.Connection.ExecuteTransaction(commands, args.ToArray())

        ' This will delete us.
        Return MyBase.Delete(DeleteAll)
    End Function
#End Region

#Region " Query Builder "
    Protected Overrides ReadOnly Property BaseQueryBuilder() As QueryBuilder
        Get
            If m_QueryBuilder Is Nothing Then
                m_QueryBuilder = CreatePrivateQueryBuilder()
            End If
            Return m_QueryBuilder
        End Get
    End Property

    Private Function CreatePrivateQueryBuilder() As QueryBuilder
        Dim qb As New QueryBuilder(MyBase.BaseQueryBuilder)
        With qb
            .Table = "Recipe.Recipes.Details.Columns"
            ' Only the key, name and description are fixed here. The other fields carry
            ' DataFieldBinding attributes, and BindAttributes is handed the builder after these
            ' rows.
            .Schema.Rows.Add("RecipeDetailColumnId", "ID", ColumnFlags.PrimaryKey Or ColumnFlags.NotNull Or ColumnFlags.Readonly)
            .Schema.Rows.Add("RecipeDetailColumnName", "Name")
            .Schema.Rows.Add("RecipeDetailColumnDescription", "Description")
        End With
        BindAttributes(qb)
        Return qb
    End Function
#End Region

End Class
