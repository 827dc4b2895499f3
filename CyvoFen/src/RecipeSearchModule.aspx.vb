Imports System
Imports System.Collections.Generic
Imports System.Text
Imports System.Data.SqlClient
Imports System.Configuration
Imports System.Web
Imports System.Web.Services
Imports System.Web.UI
Imports System.Web.UI.WebControls

''' <summary>
''' Runs a recipe search page. Page_Load copies the signed-in user's name and the session's recipe
''' system, language and search-option values into page controls. UpdateDataSource then reads those
''' controls, plus the search textbox and field checkboxes, builds a SQL query for RecipeDataSource
''' and rebinds recipeSearchGrid. GetGroupList limits which recipes are visible by turning the
''' user's portal module settings into a quoted, comma-separated list, which both UpdateDataSource
''' and the shared GetRecipeNamesData put into an IN clause. The checkbox and paging handlers run
''' UpdateDataSource again after Page_Load has already bound once, and every grid row becomes a link
''' to the recipe viewer.
''' </summary>
Public Class RecipeSearchModule
    Inherits PortalPage

    ''' <summary>
    ''' Runs on every request, postbacks included. It must fill the controls before UpdateDataSource
    ''' runs, because that method builds its language, system and group filters from their values.
    ''' When a session key is absent, the matching control keeps whatever value it already had.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load
        If Context.User.Identity IsNot Nothing Then
            userName.Value = Context.User.Identity.Name
        End If
        If Session("CurrentRecipeSystem") IsNot Nothing Then
            currentRecipeSystemId.Value = Session("CurrentRecipeSystem").ToString
        End If
        If Session("CurrentLanguage") IsNot Nothing Then
            currentLanguageId.Value = Session("CurrentLanguage").ToString
        End If
        If Session("EnableOnScreenSearchOptions") IsNot Nothing Then
            EnableOnScreenSearchOptions.Value = CType(Session("EnableOnScreenSearchOptions"), String)
        End If

        UpdateDataSource()
    End Sub

    ''' <summary>
    ''' Returns the distinct recipe names for one language and recipe system, read through the
    ''' Recipe connection string, with HTML stripped, &amp;nbsp; removed and the ends trimmed. The
    ''' joins and the disabled-flag filters match UpdateDataSource but add no search terms, so the
    ''' result is the set of names an unfiltered search could list. Language and system are bound as
    ''' SQL parameters rather than written into the text.
    ''' </summary>
    <WebMethod()> _
    Public Shared Function GetRecipeNamesData( _
            ByVal currentLanguageId As String, _
            ByVal currentRecipeSystemId As String, _
            ByVal userName As String) As String()

        Dim namesList As New List(Of String)

        Dim context As HttpContext = HttpContext.Current
        ' The userName argument is overwritten with the current request's identity name. With no
        ' context, user or name it stays empty, and the group restriction below is left out.
        userName = String.Empty
        If context IsNot Nothing AndAlso context.User IsNot Nothing AndAlso context.User.Identity IsNot Nothing _
                AndAlso context.User.Identity.Name IsNot Nothing Then
            userName = context.User.Identity.Name
        End If

        Dim sqlQuery As StringBuilder
        sqlQuery = New StringBuilder
        sqlQuery.Append("SELECT ")
        sqlQuery.Append("DISTINCT ")
        sqlQuery.Append("TOP (100) PERCENT ")
        sqlQuery.Append("LTRIM(RTRIM(REPLACE(dbo.StripHtml(dbo.[Recipe.Recipes.Details].RecipeDetailName),'&nbsp;',''))) AS RecipeDetailName ")
        sqlQuery.Append("FROM ")
        sqlQuery.Append("dbo.[Recipe.ViewerGroups.Groups] ")
        sqlQuery.Append("INNER JOIN ")
        sqlQuery.Append("dbo.[Recipe.Groups.Recipes] ")
        sqlQuery.Append("INNER JOIN ")
        sqlQuery.Append("dbo.[Recipe.Groups] ")
        sqlQuery.Append("ON ")
        sqlQuery.Append("dbo.[Recipe.Groups.Recipes].GroupId = dbo.[Recipe.Groups].GroupId ")
        sqlQuery.Append("INNER JOIN ")
        sqlQuery.Append("dbo.[Recipe.Recipes] ")
        sqlQuery.Append("ON ")
        sqlQuery.Append("dbo.[Recipe.Groups.Recipes].RecipeId = dbo.[Recipe.Recipes].RecipeId ")
        sqlQuery.Append("ON ")
        sqlQuery.Append("dbo.[Recipe.ViewerGroups.Groups].GroupId = dbo.[Recipe.Groups.Recipes].GroupId ")
        sqlQuery.Append("INNER JOIN ")
        sqlQuery.Append("dbo.[Recipe.Recipes.Details] ")
        sqlQuery.Append("ON ")
        sqlQuery.Append("dbo.[Recipe.Recipes].RecipeId = dbo.[Recipe.Recipes.Details].RecipeId ")
        sqlQuery.Append("WHERE ")
        sqlQuery.Append("(dbo.[Recipe.Recipes.Details].LanguageId = @languageId) ")
        sqlQuery.Append("AND ")
        sqlQuery.Append("(dbo.[Recipe.Recipes].SystemId = @systemId) ")
        ' GetGroupList's result goes straight into the SQL text. When it returns NULL, the IN test
        ' matches no row, so the user gets no names.
        If userName.Length > 0 Then
            sqlQuery.Append("AND ")
            sqlQuery.Append(String.Format("(dbo.[Recipe.ViewerGroups.Groups].GroupId IN ({0})) ", GetGroupList(userName)))
        End If
        sqlQuery.Append("AND ")
        sqlQuery.Append("(dbo.[Recipe.Groups].Disabled = 0) ")
        sqlQuery.Append("AND ")
        sqlQuery.Append("(dbo.[Recipe.Recipes].Disabled = 0) ")

        Using connection As New SqlConnection(ConfigurationManager.ConnectionStrings("Recipe").ConnectionString), _
            command As New SqlCommand(sqlQuery.ToString(), connection)

            command.Parameters.AddWithValue("@languageId", currentLanguageId)
            command.Parameters.AddWithValue("@systemId", currentRecipeSystemId)

            connection.Open()
            Using reader As SqlDataReader = command.ExecuteReader()
                While reader.Read()
                    namesList.Add(reader.GetString(0))
                End While
            End Using
        End Using

        Return namesList.ToArray()
    End Function

    ''' <summary>
    ''' Rebuilds RecipeDataSource.SelectCommand from the page controls and rebinds the grid. The
    ''' inner query joins recipes to their details and to every optional detail table, which gives
    ''' many rows per recipe; the outer query keeps one of them and sorts by name.
    ''' </summary>
    <WebMethod()> _
    Public Sub UpdateDataSource()

        Dim searchResult As String = String.Empty
        Dim sqlQuery As New StringBuilder

        ' Single quotes are doubled so the text stays inside the N'%...%' literals below, and the
        ' keyboard prompt and any "..." are removed so an untouched box counts as empty. Example:
        ' "  O'Brien... " becomes "O''Brien".
        searchResult = searchTextbox.Value.Replace("'", "''").Replace("Touch here to activate keyboard...", "").Replace("...", "").Trim()

        sqlQuery.Append("SELECT ")
        sqlQuery.Append("* ")
        sqlQuery.Append("FROM ")
        sqlQuery.Append("( ")
        sqlQuery.Append("SELECT ")
        sqlQuery.Append("DISTINCT ")
        sqlQuery.Append("TOP (100) PERCENT ")
        sqlQuery.Append("dbo.[Recipe.Recipes].SystemId, ")
        sqlQuery.Append("dbo.[Recipe.Languages].LanguageId, ")
        sqlQuery.Append("dbo.[Recipe.Groups].GroupId, ")
        sqlQuery.Append("dbo.[Recipe.Recipes].RecipeId, ")
        sqlQuery.Append("LTRIM(RTRIM(REPLACE(dbo.StripHtml(dbo.[Recipe.Recipes.Details].RecipeDetailName),'&nbsp;',''))) AS RecipeDetailName, ")
        sqlQuery.Append("dbo.StripHtml(dbo.[Recipe.Recipes].RecipeDescription) AS RecipeDescription, ")
        sqlQuery.Append("dbo.[Recipe.Recipes].RecipeViewCount, ")
        sqlQuery.Append("dbo.[Recipe.Recipes].UserCreatedDate, ")
        sqlQuery.Append("dbo.[Recipe.Recipes].UserModifiedDate, ")
        ' The rows of each RecipeId are numbered so the outer RN = 1 filter can drop the
        ' duplicates created by the one-to-many joins. Since they are ordered by RecipeId itself,
        ' the query does not decide which of them survives.
        sqlQuery.Append("ROW_NUMBER() OVER(PARTITION BY dbo.[Recipe.Recipes].RecipeId ORDER BY dbo.[Recipe.Recipes].RecipeId DESC) RN ")
        sqlQuery.Append("FROM ")
        sqlQuery.Append("dbo.[Recipe.ViewerGroups.Groups] ")
        sqlQuery.Append("INNER JOIN ")
        sqlQuery.Append("dbo.[Recipe.Groups.Recipes] ")
        sqlQuery.Append("INNER JOIN ")
        sqlQuery.Append("dbo.[Recipe.Groups] ")
        sqlQuery.Append("ON ")
        sqlQuery.Append("dbo.[Recipe.Groups.Recipes].GroupId = dbo.[Recipe.Groups].GroupId ")
        sqlQuery.Append("INNER JOIN ")
        sqlQuery.Append("dbo.[Recipe.Recipes] ")
        sqlQuery.Append("ON ")
        sqlQuery.Append("dbo.[Recipe.Groups.Recipes].RecipeId = dbo.[Recipe.Recipes].RecipeId ")
        sqlQuery.Append("INNER JOIN ")
        sqlQuery.Append("dbo.[Recipe.Languages] ")
        sqlQuery.Append("ON ")
        ' Languages is matched to the group's system, and the later Details join also requires the
        ' same LanguageId, so each row pairs a recipe with its translation in that language.
        sqlQuery.Append("dbo.[Recipe.Groups].SystemId = dbo.[Recipe.Languages].SystemId ")
        sqlQuery.Append("ON ")
        sqlQuery.Append("dbo.[Recipe.ViewerGroups.Groups].GroupId = dbo.[Recipe.Groups].GroupId ")
        sqlQuery.Append("INNER JOIN ")
        sqlQuery.Append("dbo.[Recipe.ViewerGroups] ON dbo.[Recipe.ViewerGroups.Groups].ViewerGroupId = dbo.[Recipe.ViewerGroups].ViewerGroupId ")
        ' Utensils, headers, notes and the nested step tables hang off Details through outer
        ' joins. A recipe missing any of them still appears; those columns are NULL and simply
        ' fail their LIKE test.
        sqlQuery.Append("LEFT OUTER JOIN ")
        sqlQuery.Append("dbo.[Recipe.Recipes.Details.Utensils] ")
        sqlQuery.Append("RIGHT OUTER JOIN ")
        sqlQuery.Append("dbo.[Recipe.Recipes.Details] ")
        sqlQuery.Append("ON ")
        sqlQuery.Append("dbo.[Recipe.Recipes.Details.Utensils].RecipeDetailId = dbo.[Recipe.Recipes.Details].RecipeDetailId ")
        sqlQuery.Append("LEFT OUTER JOIN ")
        sqlQuery.Append("dbo.[Recipe.Recipes.Details.Headers] ")
        sqlQuery.Append("ON ")
        sqlQuery.Append("dbo.[Recipe.Recipes.Details].RecipeDetailId = dbo.[Recipe.Recipes.Details.Headers].RecipeDetailId ")
        sqlQuery.Append("LEFT OUTER JOIN ")
        sqlQuery.Append("dbo.[Recipe.Recipes.Details.Notes] ")
        sqlQuery.Append("ON ")
        sqlQuery.Append("dbo.[Recipe.Recipes.Details].RecipeDetailId = dbo.[Recipe.Recipes.Details.Notes].RecipeDetailId ")
        sqlQuery.Append("LEFT OUTER JOIN ")
        sqlQuery.Append("dbo.[Recipe.Recipes.Details.Steps.Ingredients] ")
        sqlQuery.Append("RIGHT OUTER JOIN ")
        sqlQuery.Append("dbo.[Recipe.Recipes.Details.Steps] ")
        sqlQuery.Append("ON ")
        sqlQuery.Append("dbo.[Recipe.Recipes.Details.Steps.Ingredients].RecipeDetailStepId = dbo.[Recipe.Recipes.Details.Steps].RecipeDetailStepId ")
        sqlQuery.Append("LEFT OUTER JOIN ")
        sqlQuery.Append("dbo.[Recipe.Recipes.Details.Steps.Procedures] ")
        sqlQuery.Append("ON ")
        sqlQuery.Append("dbo.[Recipe.Recipes.Details.Steps].RecipeDetailStepId = dbo.[Recipe.Recipes.Details.Steps.Procedures].RecipeDetailStepId ")
        sqlQuery.Append("ON ")
        sqlQuery.Append("dbo.[Recipe.Recipes.Details].RecipeDetailId = dbo.[Recipe.Recipes.Details.Steps].RecipeDetailId ")
        sqlQuery.Append("ON ")
        sqlQuery.Append("dbo.[Recipe.Recipes].RecipeId = dbo.[Recipe.Recipes.Details].RecipeId ")
        sqlQuery.Append("AND ")
        sqlQuery.Append("dbo.[Recipe.Languages].LanguageId = dbo.[Recipe.Recipes.Details].LanguageId ")
        sqlQuery.Append("WHERE ")
        ' Language and system are written in as quoted literals with their quotes doubled, whereas
        ' GetRecipeNamesData binds them as parameters.
        sqlQuery.Append(String.Format("(dbo.[Recipe.Recipes.Details].LanguageId = '{0}') ", currentLanguageId.Value.ToString.Replace("'", "''")))
        sqlQuery.Append("AND ")
        sqlQuery.Append(String.Format("(dbo.[Recipe.Recipes].SystemId = '{0}') ", currentRecipeSystemId.Value.ToString.Replace("'", "''")))
        ' The group filter is added only when Page_Load found a user name; a NULL list from
        ' GetGroupList hides every recipe.
        If userName.Value.Length > 0 Then
            sqlQuery.Append("AND ")
            sqlQuery.Append(String.Format("(dbo.[Recipe.ViewerGroups.Groups].GroupId IN ({0})) ", GetGroupList(userName.Value)))
        End If
        sqlQuery.Append("AND ")
        sqlQuery.Append("(dbo.[Recipe.Recipes].Disabled = 0) ")
        sqlQuery.Append("AND ")
        sqlQuery.Append("(dbo.[Recipe.Groups].Disabled = 0) ")

        ' Check if we have a search key
        If searchResult <> String.Empty And (searchTitles.Checked Or _
                                    searchProcedures.Checked Or _
                                    searchIngredients.Checked Or _
                                    searchNotes.Checked Or _
                                    searchHeaders.Checked Or _
                                    searchUtensils.Checked) Then
            ' Build the list 
            sqlQuery.Append("AND ")
            ' Each field's LIKE test is put before "OR" only if some earlier box is checked, so no
            ' OR leads the group. Example: with only Notes and Utensils checked, the group reads
            ' "( notes LIKE OR utensils LIKE )".
            sqlQuery.Append("( ")
            ' Add first condition
            If searchTitles.Checked Then
                sqlQuery.Append(String.Format("(LTRIM(RTRIM(REPLACE(dbo.StripHtml(dbo.[Recipe.Recipes.Details].RecipeDetailName),'&nbsp;',''))) LIKE N'%{0}%') ", searchResult))
            End If
            If searchProcedures.Checked Then
                If searchTitles.Checked Then
                    sqlQuery.Append("OR ")
                End If
                sqlQuery.Append(String.Format("(dbo.StripHtml(dbo.[Recipe.Recipes.Details.Steps.Procedures].RecipeDetailStepProcedureValue) LIKE N'%{0}%') ", searchResult))
            End If
            If searchIngredients.Checked Then
                If searchTitles.Checked Or searchProcedures.Checked Then
                    sqlQuery.Append("OR ")
                End If
                sqlQuery.Append(String.Format("(dbo.StripHtml(dbo.[Recipe.Recipes.Details.Steps.Ingredients].RecipeDetailStepIngredientValue) LIKE N'%{0}%') ", searchResult))
            End If
            If searchNotes.Checked Then
                If searchTitles.Checked Or searchProcedures.Checked Or searchIngredients.Checked Then
                    sqlQuery.Append("OR ")
                End If
                sqlQuery.Append(String.Format("(dbo.StripHtml(dbo.[Recipe.Recipes.Details.Notes].RecipeDetailNoteText) LIKE N'%{0}%') ", searchResult))
            End If
            If searchHeaders.Checked Then
                If searchTitles.Checked Or searchProcedures.Checked Or searchIngredients.Checked Or searchNotes.Checked Then
                    sqlQuery.Append("OR ")
                End If
                sqlQuery.Append(String.Format("(dbo.StripHtml(dbo.[Recipe.Recipes.Details.Headers].RecipeDetailHeaderValue) LIKE N'%{0}%') ", searchResult))
            End If
            If searchUtensils.Checked Then
                If searchTitles.Checked Or searchProcedures.Checked Or searchIngredients.Checked Or searchNotes.Checked Or searchHeaders.Checked Then
                    sqlQuery.Append("OR ")
                End If
                sqlQuery.Append(String.Format("(dbo.StripHtml(dbo.[Recipe.Recipes.Details.Utensils].RecipeDetailUtensilText) LIKE N'%{0}%') ", searchResult))
            End If
            ' Close
            sqlQuery.Append(") ")
        End If

        ' Closes derived table A. The search clause sits inside it, so rows are filtered before
        ' duplicates are cut down to RN = 1, and a recipe matches if any of its joined rows does.
        sqlQuery.Append(") A ")
        sqlQuery.Append("WHERE RN = 1 ")
        sqlQuery.Append("ORDER BY ")
        sqlQuery.Append("A.RecipeDetailName ")

        ' There are three outcomes. Text with at least one field checked uses the filtered query.
        ' Text with no field checked sets an empty SelectCommand. No text uses the query without
        ' any LIKE clause, which lists every visible recipe.
        If searchResult <> String.Empty And (searchTitles.Checked Or _
                                    searchProcedures.Checked Or _
                                    searchIngredients.Checked Or _
                                    searchNotes.Checked Or _
                                    searchHeaders.Checked Or _
                                    searchUtensils.Checked) Then
            RecipeDataSource.SelectCommand = sqlQuery.ToString()
        ElseIf searchResult <> String.Empty Then
            RecipeDataSource.SelectCommand = String.Empty
        Else
            RecipeDataSource.SelectCommand = sqlQuery.ToString()
        End If

        ' Binding here, rather than relying on automatic binding, makes the grid use the
        ' SelectCommand just set, including after the checkbox and paging events.
        recipeSearchGrid.DataBind()
    End Sub

    ''' <summary>
    ''' Returns the setting values of portal modules on tabs the user may see, read through the
    ''' Portal connection string. Each value is wrapped in single quotes and the values are joined
    ''' with commas, ready to go inside an SQL IN (...) list.
    ''' </summary>
    <WebMethod()> _
    Shared Function GetGroupList(ByVal userName As String) As String

        Dim portalIdValues As New List(Of String)

        Dim sqlQuery As StringBuilder
        sqlQuery = New StringBuilder
        sqlQuery.Append("SELECT ")
        sqlQuery.Append("TOP (100) PERCENT ")
        ' The SQL literal '''' is a single quote, so a setting value abc comes back as 'abc'.
        sqlQuery.Append("'''' + dbo.ModuleSettings.SettingValue + '''' ")
        sqlQuery.Append("FROM ")
        sqlQuery.Append("dbo.Tabs ")
        sqlQuery.Append("INNER JOIN ")
        sqlQuery.Append("dbo.Portals ")
        sqlQuery.Append("ON ")
        sqlQuery.Append("dbo.Tabs.PortalID = dbo.Portals.PortalID ")
        sqlQuery.Append("INNER JOIN ")
        sqlQuery.Append("dbo.Modules ")
        sqlQuery.Append("ON ")
        sqlQuery.Append("dbo.Tabs.TabID = dbo.Modules.TabID ")
        sqlQuery.Append("INNER JOIN ")
        sqlQuery.Append("dbo.UserRoles ")
        sqlQuery.Append("INNER JOIN ")
        sqlQuery.Append("dbo.Users ")
        sqlQuery.Append("ON ")
        sqlQuery.Append("dbo.UserRoles.UserID = dbo.Users.UserID ")
        sqlQuery.Append("INNER JOIN ")
        sqlQuery.Append("dbo.Roles ")
        sqlQuery.Append("ON ")
        sqlQuery.Append("dbo.UserRoles.RoleID = dbo.Roles.RoleID ")
        sqlQuery.Append("ON ")
        sqlQuery.Append("dbo.Portals.PortalID = dbo.Roles.PortalID ")
        sqlQuery.Append("INNER JOIN ")
        sqlQuery.Append("dbo.ModuleSettings ")
        sqlQuery.Append("ON ")
        sqlQuery.Append("dbo.Modules.ModuleID = dbo.ModuleSettings.ModuleID ")
        sqlQuery.Append("WHERE ")
        sqlQuery.Append("(dbo.Users.Email = @userName) ")
        sqlQuery.Append("AND ")
        ' A tab counts when its AuthorizedRoles text contains the name of a role the user holds.
        ' This is a substring match, so a role name that appears inside another role's name also
        ' matches.
        sqlQuery.Append("(dbo.Tabs.AuthorizedRoles LIKE N'%' + dbo.Roles.RoleName + N'%') ")
        sqlQuery.Append("AND ")
        sqlQuery.Append("(NOT (dbo.ModuleSettings.SettingValue = CAST(CAST(0 AS binary) AS uniqueidentifier))) ")

        Using connection As New SqlConnection(ConfigurationManager.ConnectionStrings("Portal").ConnectionString), _
                command As New SqlCommand(sqlQuery.ToString(), connection)

            ' The name is compared with Users.Email, so callers must pass an email as the identity
            ' name.
            command.Parameters.AddWithValue("@userName", userName)

            connection.Open()
            Using reader As SqlDataReader = command.ExecuteReader()
                While reader.Read()
                    portalIdValues.Add(reader.GetString(0))
                End While
            End Using
        End Using

        ' An empty list becomes NULL, which matches no group in the callers' IN lists.
        If portalIdValues.Count = 0 Then Return "NULL"
        ' Example: two rows 'a' and 'b' give "'a','b'". Duplicate setting values are not removed,
        ' which does not change an IN test.
        Return [String].Join(",", portalIdValues.ToArray())
    End Function

    ''' <summary>
    ''' The new index must be set before UpdateDataSource rebinds, or the grid would show the old
    ''' page again.
    ''' </summary>
    Public Overloads Sub recipeSearchGrid_PageIndexChanging(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewPageEventArgs) Handles recipeSearchGrid.PageIndexChanging
        recipeSearchGrid.PageIndex = e.NewPageIndex

        UpdateDataSource()
    End Sub

    ''' <summary>
    ''' Makes each data row clickable, opening RecipeViewer.aspx for that recipe, group and
    ''' language. Header, footer and pager rows are skipped.
    ''' </summary>
    Public Overloads Sub RecipeSearchGrid_RowDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewRowEventArgs) Handles recipeSearchGrid.RowDataBound
        If (e.Row.RowType = DataControlRowType.DataRow) Then
            ' The bound values are converted to Guid, so the RecipeId, LanguageId and GroupId
            ' columns must hold uniqueidentifier values.
            Dim recipeId As Guid = DataBinder.Eval(e.Row.DataItem, "RecipeId")
            Dim languageId As Guid = DataBinder.Eval(e.Row.DataItem, "LanguageId")
            Dim groupId As Guid = DataBinder.Eval(e.Row.DataItem, "GroupId")
            e.Row.Attributes("onClick") = String.Format("window.location = './RecipeViewer.aspx?rid={0}&gid={1}&lid={2}';return false;", recipeId.ToString(), groupId.ToString(), languageId.ToString())
        End If
    End Sub

    ''' <summary>
    ''' Every field checkbox shares this handler. Changing any of them rebuilds the query, so
    ''' results follow the new set of searched fields at once.
    ''' </summary>
    Public Sub CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles searchTitles.CheckedChanged, searchHeaders.CheckedChanged, searchIngredients.CheckedChanged, searchProcedures.CheckedChanged, searchNotes.CheckedChanged, searchUtensils.CheckedChanged
        UpdateDataSource()
    End Sub

End Class
