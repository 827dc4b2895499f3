' Represents a named group of recipes stored in [Recipe.Groups], together with its recipe links in
' [Recipe.Groups.Recipes], its per-language names in [Recipe.Languages.Strings] and its
' viewer-group rows in [Recipe.ViewerGroups.Groups]. The recipe list and the language strings are
' loaded on first access, or all at once through LoadAssociatedObjects. SaveAssociatedObjects
' saves the links, rewrites the language rows and then reloads the links from the database. Delete
' with DeleteAll first removes the link, viewer-group and language rows through separate
' ExecuteTransaction calls, then lets the base class delete the group row. The row query is built
' once and shared by every instance.
Option Explicit On

Imports TorreTo.Data
Imports TorreTo.Data.Connectivity
Imports System.ComponentModel
Imports System.Data.Common
Imports System.Data.SqlClient
Imports System.Text
Imports System.Drawing

Public Class RecipeGroup
    Inherits SystemObject

#Region "Variables"

    ''' <summary>
    ''' Stays Nothing until Recipes, LoadRecipes or LoadAssociatedObjects runs. RecipeCount uses
    ''' this to decide whether the count comes from the stored column or from the loaded list.
    ''' </summary>
    Private m_Recipes As DataObjectList(Of RecipeGroupRecipe) = Nothing
    ''' <summary>
    ''' Filled from the RecipeCount column of the group query, so a group that is listed without
    ''' loading its recipes can still report how many it has.
    ''' </summary>
    Private m_RecipeCount As Integer = 0
    ''' <summary>
    ''' Maps a language id to a display name. After loading, each system language with a non-empty
    ''' id has an entry, which defaults to Name.
    ''' </summary>
    Private m_LanguageStrings As Dictionary(Of Guid, String) = Nothing
    ''' <summary>
    ''' Cached per instance and holds no id. The group id is bound as a parameter on each read, so
    ''' the cached query stays valid.
    ''' </summary>
    Private m_CachedCategoryQueryBuilder As QueryBuilder = Nothing
    Private m_ButtonBackgroundColor As String = "None"
    Private m_ButtonTextColor As String = "None"

    ''' <summary>
    ''' Shared by all RecipeGroup instances and built on first use by BaseQueryBuilder.
    ''' </summary>
    Private Shared m_QueryBuilder As QueryBuilder = Nothing

#End Region

#Region "Constructors"

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(ByVal ObjectName As String)
        MyBase.New(ObjectName)
    End Sub

    Public Sub New(ByVal ObjectID As Guid)
        MyBase.New(ObjectID)
        Load(False)
    End Sub

    Public Sub New(ByVal row As DataRow)
        Fill(row)
    End Sub

#End Region

#Region "Public Properties"

    <Browsable(True)> _
    <Category("Default")> _
   <Description("Gets a list of Recipes in this group")> _
    Public ReadOnly Property Recipes() As DataObjectList(Of RecipeGroupRecipe)
        Get
            ' The first access reads from the database. Callers that only need the number can use
            ' RecipeCount and avoid that read.
            If m_Recipes Is Nothing Then LoadRecipes()
            Return m_Recipes
        End Get
    End Property


    ''' <summary>
    ''' Get the number of recipes in this group
    ''' </summary>
    Public Property RecipeCount() As Integer
        Get
            ' Until the list is loaded, the stored count from the query is returned. Once the list
            ' is loaded, its live count replaces the field, so links added or removed in memory
            ' show up at once. For example, a stored count of 5 with the list loaded reads 5, and
            ' after AppendRecipe it reads 6.
            If m_Recipes Is Nothing Then Return m_RecipeCount

            m_RecipeCount = m_Recipes.Count
            Return m_RecipeCount
        End Get
        Set(ByVal value As Integer)
            ' This value only matters while the list is unloaded, because any read after loading
            ' overwrites it.
            m_RecipeCount = value
        End Set
    End Property


#End Region

#Region "Public properties"

    Public ReadOnly Property LanguageStrings() As Dictionary(Of Guid, String)
        Get
            ' The first read queries [Recipe.Languages.Strings] unless the group is new.
            If m_LanguageStrings Is Nothing Then LoadLanguageStrings()
            Return m_LanguageStrings
        End Get
    End Property

    ''' <summary>
    ''' Returns a True/False indicating if this group is associated
    ''' with a Category
    ''' </summary>
    Public ReadOnly Property InCategory() As Boolean
        Get
            ' Built once per instance, on the first read.
            If m_CachedCategoryQueryBuilder Is Nothing Then
                m_CachedCategoryQueryBuilder = New QueryBuilder()
                m_CachedCategoryQueryBuilder.Table = "Recipe.ViewerGroups.Groups"
                m_CachedCategoryQueryBuilder.Schema.Rows.Add("COUNT(*) as RowCounter")
                m_CachedCategoryQueryBuilder.AppendWhere("GroupId=@GroupId")
            End If

            ' True when at least one row in [Recipe.ViewerGroups.Groups] references this group.
            ' Each read runs the query again rather than caching the answer.
            Return Connection.ExecuteScalar(m_CachedCategoryQueryBuilder.GetSelectQuery(), New DbParameter() {New SqlParameter("@GroupId", ID)}) <> 0
        End Get
    End Property

    ''' <summary>
    ''' Gets or Sets the Button Background Color
    ''' </summary>
    <Category("Default")> _
    <Browsable(True)> _
    <DataFieldBinding("ButtonBackgroundColor")> _
    <Description("Gets or Sets the Button Background Color")> _
    Public Property ButtonBackgroundColor() As String
        Get
            Return m_ButtonBackgroundColor
        End Get
        Set(ByVal value As String)
            m_ButtonBackgroundColor = value
        End Set
    End Property

    ''' <summary>
    ''' Gets or Sets the Button text Color
    ''' </summary>
    <Category("Default")> _
    <Browsable(True)> _
    <Description("Gets or Sets the Button text Color")> _
    <DataFieldBinding("ButtonTextColor")> _
    Public Property ButtonTextColor() As String
        Get
            Return m_ButtonTextColor
        End Get
        Set(ByVal value As String)
            m_ButtonTextColor = value
        End Set
    End Property


#End Region


#Region "Public Methods"


    ''' <summary>
    ''' Append a new recipe relationship
    ''' </summary>
    Public Function AppendRecipe(ByVal Recipe As Recipe) As RecipeGroupRecipe
        ' Links both sides in memory. The recipe's Groups gains this group, and this group's list
        ' gains a new link whose DisplayOrder is the current count plus one (3 links give 4).
        ' Nothing is written until SaveAssociatedObjects runs.
        Recipe.Groups.Add(Me)
        Return Recipes.Add(New RecipeGroupRecipe(Recipe, Me))
    End Function

    ''' <summary>
    ''' Returns a true/false if the group contains the recipe
    ''' </summary>
    Public Function ContainsRecipe(ByVal Recipe As Recipe) As Boolean
        ' Matches by ID, so a separately loaded instance of the same recipe counts as contained.
        ' The list is loaded first if needed.
        For Each recipeGroup As RecipeGroupRecipe In Recipes
            If recipeGroup.Recipe.ID = Recipe.ID Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' Removes the recipe from the group
    ''' </summary>
    Public Sub RemoveRecipe(ByVal Recipe As Recipe)
        ' Only the first link with a matching recipe id is taken, so a recipe linked twice keeps
        ' its later link.
        Dim rgr As RecipeGroupRecipe = Nothing
        For Each recipeGroup As RecipeGroupRecipe In Recipes
            If recipeGroup.Recipe.ID = Recipe.ID Then
                rgr = recipeGroup
                Exit For
            End If
        Next

        Recipes.Remove(rgr, True)

    End Sub


    ''' <summary>
    ''' Removes the recipe with the given id from the group
    ''' </summary>
    Public Sub RemoveRecipe(ByVal RecipeId As Guid)
        ' Same search as the Recipe overload, but by id, so no Recipe object is needed.
        Dim rgr As RecipeGroupRecipe = Nothing
        For Each recipeGroup As RecipeGroupRecipe In Recipes
            If recipeGroup.Recipe.ID = RecipeId Then
                rgr = recipeGroup
                Exit For
            End If
        Next

        Recipes.Remove(rgr, True)

    End Sub


    ''' <summary>
    ''' Returns a list of all the active Recipes
    ''' associated with this group
    ''' </summary>
    Public Function GetActiveRecipes() As NamedTimestampedObjectList(Of Recipe)
        Dim list As New NamedTimestampedObjectList(Of Recipe)
        For Each recipeGroup As RecipeGroupRecipe In Recipes
            ' Disabled recipes are left out. The order follows the loaded list, which is sorted by
            ' sequence number in LoadRecipes.
            If Not recipeGroup.Recipe.Disabled Then list.Add(recipeGroup.Recipe)
        Next

        Return list
    End Function

#End Region

#Region "Public Overrides"

    Public Overrides Sub LoadAssociatedObjects()
        MyBase.LoadAssociatedObjects()
        LoadRecipes()
        LoadLanguageStrings()
    End Sub

    ''' <summary>
    ''' Load all associated Recipes
    ''' </summary>
    Public Overloads Sub LoadRecipes()
        ' The list is replaced rather than refilled, so any unsaved additions are discarded. A new
        ' group gets an empty list without touching the database.
        m_Recipes = New DataObjectList(Of RecipeGroupRecipe)
        If Not IsNew Then
            Dim tempObject As New RecipeGroupRecipe
            ' The link type's query builder supplies the column mapping; only the group filter and
            ' the ordering are added here.
            Dim qb As QueryBuilder = tempObject.QueryBuilder
            qb.AppendWhere("GroupId=@GroupId")
            ' Sorting by sequence number returns the links in DisplayOrder order.
            qb.AppendOrderBy("RecipeGroupSequenceNumber")
            Dim dt As DataTable = Connection.ExecuteDataTable(qb.GetSelectQuery(), New DbParameter() {New SqlParameter("@GroupId", ID)})
            Try
                If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                    For Each row As DataRow In dt.Rows
                        m_Recipes.Add(New RecipeGroupRecipe(row))
                    Next
                End If
            Finally
                ' The table is disposed even if building a link from a row throws.
                If dt IsNot Nothing Then dt.Dispose()
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Load the language strings.
    ''' </summary>
    Public Overloads Sub LoadLanguageStrings()
        m_LanguageStrings = New Dictionary(Of Guid, String)
        If Not IsNew Then
            ' Always force a language entry for the system languages
            For Each language As Language In Me.System.Languages
                ' Seeds each system language with the group's Name, so a language without its own
                ' row still has an entry. Languages with an empty id are skipped.
                If language.ID <> Guid.Empty Then m_LanguageStrings(language.ID) = Me.Name
            Next

            Dim qb As New QueryBuilder()
            qb.Table = "Recipe.Languages.Strings"
            qb.Schema.Rows.Add("LanguageId")
            qb.Schema.Rows.Add("ObjectId")
            qb.Schema.Rows.Add("LanguageString")
            qb.AppendWhere("ObjectId = @Id")

            Dim dtMessage As DataTable = Connection.ExecuteDataTable(qb.GetSelectQuery(), New DbParameter() {New SqlParameter("@Id", Me.ID)})

            Try
                If dtMessage IsNot Nothing AndAlso dtMessage.Rows.Count > 0 Then
                    For Each row As DataRow In dtMessage.Rows
                        ' Stored translations overwrite the seeded Name, while empty strings are
                        ' skipped so the default stays. A row for a language outside the system
                        ' list still adds an entry.
                        If row("LanguageString").ToString.Length > 0 Then m_LanguageStrings(CType(row("LanguageId"), Guid)) = CStr(row("LanguageString"))
                    Next
                End If
            Finally
                If dtMessage IsNot Nothing Then dtMessage.Dispose()
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Save all associated objects
    ''' </summary>
    Public Overrides Sub SaveAssociatedObjects()
        MyBase.SaveAssociatedObjects()
        ' Link rows are saved under this group's id before the language rows are rewritten.
        Recipes.Save(ID, True)
        SaveLanguageStrings()
        ' Reloads the links so the in-memory list matches the stored rows in sequence order.
        LoadRecipes()
    End Sub

    ''' <summary>
    ''' Save the language strings
    ''' </summary>
    Public Sub SaveLanguageStrings()
        Dim commands As New List(Of String)
        Dim paramList As New List(Of SqlParameter)
        ' All commands go to ExecuteTransaction together, and every existing row for this object
        ' is deleted before the current set is inserted.
        commands.Add("Delete From [Recipe.Languages.Strings] Where ObjectId = @Id")
        paramList.Add(New SqlParameter("@Id", Me.ID))

        Dim counter As Integer = 0

        For Each Key As Guid In LanguageStrings.Keys
            ' Entries equal to Name are not stored, because LoadLanguageStrings re-creates them as
            ' defaults. Only real overrides become rows.
            If LanguageStrings(Key) <> Me.Name Then
                ' The counter gives each insert its own parameter names. With two overrides, the
                ' commands use @LangId0/@LangString0 and @LangId1/@LangString1, and all share @Id.
                commands.Add("INSERT INTO [Recipe.Languages.Strings] (ObjectId, LanguageId, LanguageString) VALUES (@Id, @LangId" & counter.ToString & ", @LangString" & counter.ToString & ")")
                paramList.Add(New SqlParameter("@LangId" & counter.ToString, Key))
                paramList.Add(New SqlParameter("@LangString" & counter.ToString, LanguageStrings(Key)))
                counter += 1
            End If
        Next

        Connection.ExecuteTransaction(commands, paramList.ToArray())
    End Sub

    ''' <summary>
    ''' Overloaded delete.
    ''' </summary>
    Public Overrides Function Delete(Optional ByVal DeleteAll As Boolean = True) As Boolean

        ' Child rows are removed before the base class deletes the group row. With DeleteAll
        ' False, they are left in place.
        If DeleteAll Then DeleteAssociatedObjects()

        Return MyBase.Delete(DeleteAll)

    End Function

    ''' <summary>
    ''' Delete all sub dependencies
    ''' </summary>
    Public Overrides Sub DeleteAssociatedObjects()
        MyBase.DeleteAssociatedObjects()
        DeleteRecipes()
        DeleteLanguageStrings()
    End Sub

    ''' <summary>
    ''' Overloaded Delete Recipes to prevent an unnecessary load of the database objects.
    ''' </summary>
    Public Overloads Sub DeleteRecipes()

        ' Removes the recipe links and the viewer-group rows for this group in one call, without
        ' loading any link objects.
        Dim commands As New List(Of String)
        Dim paramList As New List(Of SqlParameter)
        commands.Add("Delete From [Recipe.Groups.Recipes] Where GroupId=@GroupId")
        commands.Add("Delete From [Recipe.ViewerGroups.Groups] Where GroupId=@GroupId")
        paramList.Add(New SqlParameter("@GroupId", ID))
        Connection.ExecuteTransaction(commands, paramList.ToArray())
        ' If the list was never loaded, this read loads it first, after the rows are already gone;
        ' the in-memory list is then emptied.
        Me.Recipes.Clear(False)

    End Sub

    ''' <summary>
    ''' Overloaded Delete Language Strings to prevent an unnecessary load of the database objects.
    ''' </summary>
    Public Overloads Sub DeleteLanguageStrings()
        Dim commands As New List(Of String)
        Dim paramList As New List(Of SqlParameter)
        commands.Add("Delete From [Recipe.Languages.Strings] Where ObjectId = @Id")
        paramList.Add(New SqlParameter("@Id", Me.ID))

        Connection.ExecuteTransaction(commands, paramList.ToArray())
        ' Reading LanguageStrings here may load it, which re-seeds the default Name entries before
        ' they are cleared.
        Me.LanguageStrings.Clear()
    End Sub


#End Region

#Region "Query Builder"

    Protected Overrides ReadOnly Property BaseQueryBuilder() As QueryBuilder
        Get
            ' If the shared variable hasn't yet been initialized, create it
            If m_QueryBuilder Is Nothing Then m_QueryBuilder = CreatePrivateQueryBuilder()
            ' After the first call, every instance reuses the same shared builder.
            Return m_QueryBuilder
        End Get
    End Property

    Private Function CreatePrivateQueryBuilder() As QueryBuilder
        Dim qb As New QueryBuilder(MyBase.BaseQueryBuilder)

        With qb
            .Table = "Recipe.Groups"
            ' GroupId is the key and maps to ID, while the name and description columns map to
            ' Name and Description.
            .Schema.Rows.Add("GroupId", "ID", ColumnFlags.PrimaryKey Or ColumnFlags.NeverUpdate Or ColumnFlags.Insertable)
            .Schema.Rows.Add("GroupName", "Name")
            .Schema.Rows.Add("GroupDescription", "Description")
            ' Two columns feed RecipeCount: a plain column and a calculated one taken from the
            ' joined per-group count below.
            .Schema.Rows.Add("RecipeCount", "RecipeCount", ColumnFlags.AlwaysRead)
            .Schema.Rows.Add("counter.RecipeCount AS 'RecipeCount'", "RecipeCount", ColumnFlags.Calculated)
            ' The derived table counts link rows per GroupId and is left-joined, so groups without
            ' links still appear in results. For example, three rows in [Recipe.Groups.Recipes]
            ' for a group give a RecipeCount of 3.
            .AppendJoin("LEFT OUTER JOIN (SELECT COUNT(*) AS RecipeCount, GroupId AS RecipeGroupId FROM [Recipe.Groups.Recipes] GROUP BY GroupId) counter ON counter.RecipeGroupId=" & qb.GetQualifiedColumn("GroupId"))
            BindAttributes(qb)
        End With

        Return qb

    End Function


#End Region
#Region "Debug Info"

    Public Overrides Function DumpObject(Optional ByVal Indent As Integer = 0) As String


        ' Append Module properties
        Dim sb As New System.Text.StringBuilder

        sb.AppendLine(MyBase.DumpObject(Indent))
        ' Reading Recipes loads the list if it was not loaded, so dumping can query the database.
        ' Recipes are indented ten more than the group.
        sb.AppendLine(CType(Recipes.Dump("Recipes", Indent + 10), String))

        ' Return finished string
        Return sb.ToString()

    End Function


#End Region


End Class
