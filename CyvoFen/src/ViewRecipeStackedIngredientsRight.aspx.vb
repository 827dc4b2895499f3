' Renders a recipe with ingredients and procedures bound through separate step repeaters, plus a
' quantity header that is either spread over one cell per quantity column or replaced by a
' drop-down filter. BindControls fills the titles and that header, then binds the Steps table to
' rpSteps and rpSteps2. ItemDataBound is attached to both repeaters, tells them apart by repeater
' ID, and binds each step's nested repeaters from child views of the shared RecipeData set.
Imports System.Web.UI.WebControls

Partial Class ViewRecipeStackedIngredientsRight
    Inherits ViewRecipeBase

    Public stepsStyle As String = String.Empty

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

    End Sub
    Public Overrides Sub BindControls()
        MyBase.BindControls()
        lblIngredientTitle.Text = Me.IngredientTitle
        lblProcedureTitle.Text = Me.ProcedureTitle
        lblQuantityTitle.Text = Me.QuantityTitle

        ' The ColumnHeaders table holds one row per quantity column. With no rows, the quantity header cell is
        ' hidden.
        If RecipeData.Tables(RecipeItem.RecipeDataType.ColumnHeaders).Rows.Count > 0 Then
            ' Without the filter, the header cell spans every quantity column: three ColumnHeaders
            ' rows give colspan 3, matching the per-column cells that each step binds from a copy
            ' of the same table.
            If Me.EnableQuantityColumnFilter = False Then
                tbcQuantity.Attributes.Add("colspan", RecipeData.Tables(RecipeItem.RecipeDataType.ColumnHeaders).Rows.Count())
                rpColumnTitles.Visible = True
                rpColumnTitles.DataSource = RecipeData.Tables(RecipeItem.RecipeDataType.ColumnHeaders)
                rpColumnTitles.DataBind()

            Else
                ' The drop-down HTML-encodes item text, so a literal "&nbsp;" would show as text.
                ' The shared rows are edited in place, so later readers of the ColumnHeaders table also see
                ' plain spaces.
                For Each row As DataRow In RecipeData.Tables(RecipeItem.RecipeDataType.ColumnHeaders).Rows
                    row("RecipeDetailColumnName") = Replace(row("RecipeDetailColumnName"), "&nbsp;", " ")
                Next
                ddlColumnTitles.DataSource = RecipeData.Tables(RecipeItem.RecipeDataType.ColumnHeaders)
                ddlColumnTitles.DataBind()
                ' Picking an item calls toggleQuantity with the item's value prefixed by Q, so a
                ' value of 2 passes "Q2".
                ddlColumnTitles.Attributes.Add("onchange", "toggleQuantity('Q' + this.value)")
            End If
            ' This is set only when column rows exist; with none, the placeholder keeps whatever
            ' visibility the markup gives it.
            phColumnFilter.Visible = Me.EnableQuantityColumnFilter
        Else

            tbcQuantity.Visible = False
        End If


        ' Both step repeaters read the same Steps table, so the ingredient side and the procedure
        ' side list steps in the same order.
        If RecipeData.Tables(RecipeItem.RecipeDataType.Steps) Is Nothing = False Then
            rpSteps.DataSource = RecipeData.Tables(RecipeItem.RecipeDataType.Steps)
            AddHandler rpSteps.ItemDataBound, AddressOf ItemDataBound
            rpSteps.DataBind()

            rpSteps2.DataSource = RecipeData.Tables(RecipeItem.RecipeDataType.Steps)
            AddHandler rpSteps2.ItemDataBound, AddressOf ItemDataBound
            rpSteps2.DataBind()
        End If

        ' Runs last so that data-binding expressions on the page see the titles and data sources
        ' set above.
        Page.DataBind()
    End Sub
    ''' <summary>
    ''' Header, footer and separator items carry no DataItem, so only data rows reach the nested
    ''' binding. The relations StepToIngredient and StepToProcedure must exist on RecipeData for
    ''' CreateChildView to succeed.
    ''' </summary>
    Protected Overloads Overrides Sub ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.RepeaterItemEventArgs)
        If (Not e.Item.DataItem Is Nothing AndAlso e.Item.DataItem.GetType() Is GetType(DataRowView)) Then
            Dim drView As DataRowView = CType(e.Item.DataItem, DataRowView)

            If DirectCast(sender, Repeater).ID = "rpSteps" Then
                DirectCast(e.Item.FindControl("rpIngredients"), Repeater).DataSource = drView.CreateChildView("StepToIngredient")
                DirectCast(e.Item.FindControl("rpIngredients"), Repeater).DataBind()

                ' Each step gets its own copy, so adding the StepId column leaves the ColumnHeaders table
                ' untouched. Every column row is tagged with this step's ID for the column
                ' repeater's handler.
                Dim tempDataTable As DataTable = RecipeData.Tables(RecipeItem.RecipeDataType.ColumnHeaders).Copy
                tempDataTable.Columns.Add(New DataColumn("StepId", GetType(Guid)))
                Dim count As Integer = 0
                For Each tableRow As DataRow In tempDataTable.Rows

                    tableRow("StepId") = drView("RecipeDetailStepID")

                Next
                ' IngredientColumnDataBound is attached to this step's rpStepColumns before
                ' binding, so it sees rows that already carry the StepId set above.
                DirectCast(e.Item.FindControl("rpStepColumns"), Repeater).DataSource = tempDataTable
                AddHandler DirectCast(e.Item.FindControl("rpStepColumns"), Repeater).ItemDataBound, AddressOf IngredientColumnDataBound
                DirectCast(e.Item.FindControl("rpStepColumns"), Repeater).DataBind()
            End If
            If DirectCast(sender, Repeater).ID = "rpSteps2" Then
                DirectCast(e.Item.FindControl("rpProcedures"), Repeater).DataSource = drView.CreateChildView("StepToProcedure")
                DirectCast(e.Item.FindControl("rpProcedures"), Repeater).DataBind()
            End If

        End If
    End Sub

End Class
