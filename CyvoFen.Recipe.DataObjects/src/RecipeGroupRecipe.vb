' Represents one link row in [Recipe.Groups.Recipes] that ties a recipe to a recipe group, with
' its position in that group. Each side is held both as an id and as a cached object. Setting an
' object copies its ID, setting an id drops the cached object, and a missing object is built from
' the id on first read once the link is saved. RecipeGroup creates these links in AppendRecipe and
' loads them in LoadRecipes, filtered on GroupId and ordered by RecipeGroupSequenceNumber.
Imports TorreTo.Data
Imports System.ComponentModel

Public Class RecipeGroupRecipe
    Inherits UniqueTimestampedObject

#Region "Variables"

    Private m_RecipeId As Guid = Guid.Empty
    Private m_Recipe As Recipe = Nothing
    Private m_RecipeGroupId As Guid = Guid.Empty
    Private m_RecipeGroup As RecipeGroup = Nothing
    ''' <summary>
    ''' Position within the group, stored as RecipeGroupSequenceNumber. RecipeGroup.LoadRecipes
    ''' sorts on it.
    ''' </summary>
    Private m_DisplayOrder As Integer = 0

    Private Shared m_QueryBuilder As QueryBuilder = Nothing

#End Region

    Public Sub New()
        MyBase.New()
    End Sub


    Public Sub New(ByVal Recipe As Recipe, ByVal Group As RecipeGroup)
        MyBase.New()
        Me.Recipe = Recipe
        Me.RecipeGroup = Group
        ' Numbers the new link one past the group's current link count (2 existing give 3).
        ' Reading Recipes may load the group's links first. The number is computed before the
        ' caller adds this link to the list.
        Me.DisplayOrder = Me.RecipeGroup.Recipes.Count + 1
    End Sub

    Public Sub New(ByVal ObjectID As Guid)
        MyBase.New(ObjectID)
        Load(False)
    End Sub

    Public Sub New(ByVal row As DataRow)
        Fill(row)
    End Sub

#Region "Public Properties"

    ''' <summary>
    ''' Gets or Sets the associated Recipe uniqueidentifier
    ''' </summary>
    <Browsable(True)> _
    <DataFieldBinding("RecipeId")> _
    <Category("Default")> _
    <Description("Gets or Sets the associated recipe.")> _
        Public Property RecipeId() As Guid
        Get
            ' Fills an empty id from the associated Recipe, so a link built from an object reports
            ' that object's id.
            If m_RecipeId = Guid.Empty AndAlso Recipe IsNot Nothing Then
                m_RecipeId = Recipe.ID
            End If
            Return m_RecipeId
        End Get
        Set(ByVal value As Guid)
            m_RecipeId = value
            ' Dropping the cached object makes the next Recipe read build the recipe for the new
            ' id.
            m_Recipe = Nothing
        End Set
    End Property

    ''' <summary>
    ''' Gets or Sets the associated Recipe
    ''' </summary>
    <Category("Default")> _
    <Browsable(True)> _
    <Description("Gets or Sets the associated Recipe")> _
    Public Property Recipe() As Recipe
        Get
            ' A new link never loads from the database; it only returns whatever object was set.
            If m_Recipe Is Nothing AndAlso Not IsNew Then
                m_Recipe = New Recipe(m_RecipeId)
            End If
            Return m_Recipe
        End Get
        Set(ByVal value As Recipe)
            m_Recipe = value
            If value IsNot Nothing Then
                m_RecipeId = m_Recipe.ID
            Else
                m_RecipeId = Guid.Empty
            End If
        End Set
    End Property

    ''' <summary>
    ''' Gets or Sets the associated Group uniqueidentifier
    ''' </summary>
    <Category("Default")> _
<DataFieldBinding("GroupId")> _
<Browsable(True)> _
<Description("Gets or Sets the associated group id")> _
        Public Property RecipeGroupId() As Guid
        Get
            If m_RecipeGroupId = Guid.Empty AndAlso RecipeGroup IsNot Nothing Then
                m_RecipeGroupId = RecipeGroup.ID
            End If
            Return m_RecipeGroupId
        End Get
        Set(ByVal value As Guid)
            m_RecipeGroupId = value
            ' Dropping the cached group makes the next RecipeGroup read build the group for the
            ' new id.
            m_RecipeGroup = Nothing
        End Set
    End Property

    ''' <summary>
    ''' Gets or Sets the associated Group
    ''' </summary>
    <Category("Default")> _
    <Browsable(True)> _
    <Description("Gets or Sets the associated Group")> _
    Public Property RecipeGroup() As RecipeGroup
        Get
            If m_RecipeGroup Is Nothing AndAlso Not IsNew Then
                ' Building a RecipeGroup from an id loads that group's row.
                m_RecipeGroup = New RecipeGroup(m_RecipeGroupId)
            End If
            Return m_RecipeGroup
        End Get
        Set(ByVal value As RecipeGroup)
            m_RecipeGroup = value
            If value IsNot Nothing Then
                m_RecipeGroupId = value.ID
            Else
                m_RecipeGroupId = Guid.Empty
            End If
        End Set
    End Property

    ''' <summary>
    ''' Gets or Sets the Display Order of the Recipe
    ''' </summary>
    <Browsable(True)> _
    <Description("Gets or Sets the Display Order of the Recipe")> _
    <DataFieldBinding("RecipeGroupSequenceNumber")> _
    <Category("Default")> _
    Public Property DisplayOrder() As Integer
        Get
            Return m_DisplayOrder
        End Get
        Set(ByVal value As Integer)
            m_DisplayOrder = value
        End Set
    End Property

#End Region

#Region "Query Builder"

    Protected Overrides ReadOnly Property BaseQueryBuilder() As QueryBuilder
        Get
            ' If the shared variable hasn't yet been initialized, create it
            If m_QueryBuilder Is Nothing Then m_QueryBuilder = CreatePrivateQueryBuilder()
            Return m_QueryBuilder
        End Get
    End Property

    Private Function CreatePrivateQueryBuilder() As QueryBuilder
        Dim qb As New QueryBuilder(MyBase.BaseQueryBuilder)

        With qb
            .Table = "Recipe.Groups.Recipes"
            ' RecipeGroupId here is the link row's own key column, mapped to ID. The RecipeGroupId
            ' property instead binds to GroupId.
            .Schema.Rows.Add("RecipeGroupId", "ID", ColumnFlags.PrimaryKey Or ColumnFlags.NeverUpdate Or ColumnFlags.Insertable)
            BindAttributes(qb)
        End With
        Return qb
    End Function

#End Region

End Class
