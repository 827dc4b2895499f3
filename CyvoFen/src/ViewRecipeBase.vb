''' <summary>
''' Base of the recipe layouts that RecipeDisplayControl loads by the recipe's layout mode. It holds
''' the recipe's data (the result sets of [Recipe.GetRecipeDetail]) and titles, relates the steps to
''' their ingredients and procedures, and binds a step's ingredients, quantity columns and procedures.
''' </summary>
Public Class ViewRecipeBase
    Inherits System.Web.UI.UserControl

    Public Property RecipeData As DataSet
    Public Property IngredientTitle As String
    Public Property ProcedureTitle As String
    Public Property QuantityTitle As String

    ''' <summary>
    ''' The recipe system's setting EnableQuantityColumnFilter: one quantity column at a time, chosen
    ''' from a list, instead of all of them.
    ''' </summary>
    Public ReadOnly Property EnableQuantityColumnFilter() As Boolean
        Get
            Dim enabled As Boolean = False
            Boolean.TryParse(RecipeItem.GetSettingValue(RecipeData.Tables(RecipeItem.RecipeDataType.RecipeSettings), "EnableQuantityColumnFilter"), enabled)
            Return enabled
        End Get
    End Property

    ''' <summary>
    ''' Adds the relations StepToIngredient and StepToProcedure (step id to the rows' StepId).
    ''' </summary>
    Public Overridable Sub BindControls()
        If RecipeData.Relations.Contains("StepToIngredient") Then Return
        Dim stepId As DataColumn = RecipeData.Tables(RecipeItem.RecipeDataType.Steps).Columns("RecipeDetailStepID")
        RecipeData.Relations.Add(New DataRelation("StepToIngredient", stepId, RecipeData.Tables(RecipeItem.RecipeDataType.Ingredients).Columns("StepId"), False))
        RecipeData.Relations.Add(New DataRelation("StepToProcedure", stepId, RecipeData.Tables(RecipeItem.RecipeDataType.Procedures).Columns("StepId"), False))
    End Sub

    ''' <summary>
    ''' Binds a step's repeaters: rpIngredients, rpStepColumns (one item per quantity column, tagged
    ''' with the step) and rpProcedures.
    ''' </summary>
    Protected Overridable Sub ItemDataBound(ByVal sender As Object, ByVal e As RepeaterItemEventArgs)
        Dim stepRow As DataRowView = TryCast(e.Item.DataItem, DataRowView)
        If stepRow Is Nothing Then Return
        Dim ingredients As Repeater = CType(e.Item.FindControl("rpIngredients"), Repeater)
        ingredients.DataSource = stepRow.CreateChildView("StepToIngredient")
        ingredients.DataBind()

        Dim columns As DataTable = RecipeData.Tables(RecipeItem.RecipeDataType.ColumnHeaders).Copy
        columns.Columns.Add(New DataColumn("StepId", GetType(Guid)))
        For Each row As DataRow In columns.Rows
            row("StepId") = stepRow("RecipeDetailStepID")
        Next
        Dim stepColumns As Repeater = CType(e.Item.FindControl("rpStepColumns"), Repeater)
        stepColumns.DataSource = columns
        AddHandler stepColumns.ItemDataBound, AddressOf IngredientColumnDataBound
        stepColumns.DataBind()

        Dim procedures As Repeater = CType(e.Item.FindControl("rpProcedures"), Repeater)
        procedures.DataSource = stepRow.CreateChildView("StepToProcedure")
        procedures.DataBind()
    End Sub

    ''' <summary>
    ''' Binds one quantity column of one step (a row of the column titles with the step's id): its
    ''' repeater rpColumnValues gets the column's value for each of the step's ingredients, in their
    ''' order, "&amp;nbsp;" where an ingredient has none.
    ''' </summary>
    Protected Sub IngredientColumnDataBound(ByVal sender As Object, ByVal e As RepeaterItemEventArgs)
        Dim column As DataRowView = TryCast(e.Item.DataItem, DataRowView)
        If column Is Nothing Then Return
        Dim values As New List(Of String)
        For Each ingredient As DataRow In RecipeData.Tables(RecipeItem.RecipeDataType.Ingredients).Select(String.Format("StepId = '{0}'", column("StepId")))
            Dim cells As DataRow() = RecipeData.Tables(RecipeItem.RecipeDataType.IngredientColumns).Select(String.Format("RecipeDetailStepIngredientID = '{0}' AND RecipeDetailColumnID = '{1}'", ingredient("RecipeDetailStepIngredientID"), column("RecipeDetailColumnID")))
            values.Add(If(cells.Length > 0, DBStr(cells(0)("IngredientColumnText")), "&nbsp;"))
        Next
        Dim columnValues As Repeater = CType(e.Item.FindControl("rpColumnValues"), Repeater)
        columnValues.DataSource = values
        columnValues.DataBind()
    End Sub

End Class
