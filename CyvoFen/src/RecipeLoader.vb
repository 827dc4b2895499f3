' Loads recipe groups and the recipes in a group from the recipe database into plain objects. Each
' shared function builds a select query with a query builder and runs it through the portal's
' recipe connection with one Guid parameter. It then wraps every returned row in one of the nested
' types. Both nested types fill their public fields by reflection from columns of the same name,
' so the column aliases in the queries decide which fields get a value. A query with no rows gives
' an empty list or dictionary.
Imports System.Reflection

Public Class RecipeLoader

    ''' <summary>
    ''' Returns one entry per enabled recipe of the group for each language of the group's system
    ''' that has a detail row for that recipe, in the group's sequence order. For example, 3 enabled
    ''' recipes in a system with 2 languages, all with details, give 6 entries.
    ''' </summary>
    Public Shared Function GetGroupRecipes(ByVal ID As Guid) As List(Of VariationGroupRecipe)
        Dim toReturn As New List(Of VariationGroupRecipe)
        Dim qb As New TorreTo.Data.QueryBuilder
        qb.Table = "Recipe.Groups"
        qb.Schema.Rows.Add("[Recipe.Groups].GroupId as GroupId")
        qb.Schema.Rows.Add("[Recipe.Groups].SystemId as SystemId")
        qb.Schema.Rows.Add("GroupName")
        qb.Schema.Rows.Add("RecipeName")
        ' Takes the user-entered date when present and falls back to the recipe's own date column.
        qb.Schema.Rows.Add("ISNULL(UserCreatedDate, [Recipe.Recipes].CreatedDate) as UserCreatedDate")
        qb.Schema.Rows.Add("ISNULL(UserModifiedDate, [Recipe.Recipes].ModifiedDate) as UserModifiedDate")
        qb.Schema.Rows.Add("RecipeDetailName")
        ' A null colour becomes the text 'none', so the string fields always receive text from
        ' these two columns.
        qb.Schema.Rows.Add("ISNULL([Recipe.Recipes].ButtonTextColor,'none') as ButtonTextColor")
        qb.Schema.Rows.Add("ISNULL([Recipe.Recipes].ButtonBackgroundColor,'none') as ButtonBackgroundColor")
        qb.Schema.Rows.Add("[Recipe.Languages].LanguageId as LanguageId")
        qb.Schema.Rows.Add("[Recipe.Groups].GroupId as GroupId")
        qb.Schema.Rows.Add("[Recipe.Recipes].RecipeId as RecipeId")
        qb.Schema.Rows.Add("[Recipe.Recipes.Details].RecipeDetailId as RecipeDetailId")
        qb.AppendJoin("INNER JOIN [Recipe.Languages] ON [Recipe.Languages].SystemId = [Recipe.Groups].SystemId")
        qb.AppendJoin("INNER JOIN [Recipe.Groups.Recipes] ON [Recipe.Groups.Recipes].GroupId = [Recipe.Groups].GroupId")
        ' Disabled recipes are dropped in the join itself, so they never reach the list.
        qb.AppendJoin("INNER JOIN [Recipe.Recipes] ON [Recipe.Recipes].RecipeId = [Recipe.Groups.Recipes].RecipeId AND [Recipe.Recipes].Disabled = 'False'")
        ' Matching details on both recipe and language pairs each recipe with its name in every
        ' language.
        qb.AppendJoin("INNER JOIN [Recipe.Recipes.Details] ON [Recipe.Recipes.Details].RecipeId = [Recipe.Recipes].RecipeId AND [Recipe.Recipes.Details].LanguageId = [Recipe.Languages].LanguageId")
        qb.AppendWhere("[Recipe.Groups].GroupId=@GroupId")
        qb.AppendOrderBy("[Recipe.Groups.Recipes].RecipeGroupSequenceNumber")
        ' The table is disposed once its rows have been copied into objects, so nothing returned
        ' depends on it.
        Using dt As DataTable = ASPNET.StarterKit.Portal.Global.RecipeConnection.ExecuteDataTable(qb.GetSelectQuery, New System.Data.SqlClient.SqlParameter("@GroupId", ID))
            If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                For Each row As DataRow In dt.Rows
                    toReturn.Add(New VariationGroupRecipe(row))
                Next
            End If
        End Using
        Return toReturn
    End Function

    Public Shared Function GetGroups(ByVal ID As Guid) As Dictionary(Of Guid, VariationGroup)
        Dim toReturn As New Dictionary(Of Guid, VariationGroup)
        ' Starts from the query that the RecipeGroup data object defines and only adds the system
        ' filter.
        Dim qb As New TorreTo.Data.QueryBuilder(New CyvoFen.Recipe.DataObjects.RecipeGroup().QueryBuilder)
        qb.AppendWhere("SystemId=@SystemId")
        Using dt As DataTable = ASPNET.StarterKit.Portal.Global.RecipeConnection.ExecuteDataTable(qb.GetSelectQuery, New System.Data.SqlClient.SqlParameter("@SystemId", ID))
            If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                For Each row As DataRow In dt.Rows
                    ' Keys each group by its GroupId column, and Dictionary.Add throws if two rows
                    ' share one.
                    toReturn.Add(CType(row("GroupId"), Guid), New VariationGroup(row))
                Next
            End If
        End Using
        Return toReturn
    End Function

    ''' <summary>
    ''' One row of the group-recipe query, combining group, recipe, detail and language data.
    ''' </summary>
    Public Class VariationGroupRecipe
        Public SystemId As Guid
        Public LanguageId As Guid
        Public GroupName As String
        Public GroupId As Guid
        Public RecipeName As String
        Public RecipeId As Guid
        Public RecipeDetailName As String
        Public RecipeDetailId As Guid
        Public UserCreatedDate As DateTime
        Public UserModifiedDate As DateTime
        Public ButtonTextColor As String
        Public ButtonBackgroundColor As String

        ''' <summary>
        ''' GetFields returns the public instance fields. Each field with a same-named column is set
        ''' from it; extra columns are ignored, and fields without a column keep their defaults
        ''' (Guid.Empty, Nothing, DateTime.MinValue).
        ''' </summary>
        Public Sub New(ByVal row As DataRow)
            For Each field As FieldInfo In Me.GetType.GetFields
                If row.Table.Columns.Contains(field.Name) Then
                    Me.GetType.GetField(field.Name).SetValue(Me, row(field.Name))
                End If
            Next
        End Sub
    End Class

    ''' <summary>
    ''' One group row from GetGroups, and only these three columns are taken from it.
    ''' </summary>
    Public Class VariationGroup
        Public SystemId As Guid
        Public GroupName As String
        Public GroupId As Guid

        Public Sub New(ByVal row As DataRow)
            For Each field As FieldInfo In Me.GetType.GetFields
                If row.Table.Columns.Contains(field.Name) Then
                    Me.GetType.GetField(field.Name).SetValue(Me, row(field.Name))
                End If
            Next
        End Sub
    End Class

End Class
