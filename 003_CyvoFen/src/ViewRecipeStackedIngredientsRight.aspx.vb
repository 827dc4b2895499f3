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

        ' Tables(3) holds one row per quantity column. With no rows, the quantity header cell is
        ' hidden.
        If RecipeData.Tables(3).Rows.Count > 0 Then
            If Me.EnableQuantityColumnFilter = False Then
                ' The quantity header spans one cell per column row, so 3 columns give colspan 3.
                tbcQuantity.Attributes.Add("colspan", RecipeData.Tables(3).Rows.Count())
                rpColumnTitles.Visible = True
                rpColumnTitles.DataSource = RecipeData.Tables(3)
                rpColumnTitles.DataBind()

            Else
                ' The drop-down HTML-encodes item text, so a literal "&nbsp;" would show as text.
                ' The shared rows are edited in place, so later readers of Tables(3) also see
                ' plain spaces.
                For Each row As DataRow In RecipeData.Tables(3).Rows
                    row("RecipeDetailColumnName") = Replace(row("RecipeDetailColumnName"), "&nbsp;", " ")
                Next
                ddlColumnTitles.DataSource = RecipeData.Tables(3)
                ddlColumnTitles.DataBind()
                ddlColumnTitles.Attributes.Add("onchange", "toggleQuantity('Q' + this.value)")
            End If
            phColumnFilter.Visible = Me.EnableQuantityColumnFilter
        Else

            tbcQuantity.Visible = False
        End If


        If RecipeData.Tables(5) Is Nothing = False Then
            rpSteps.DataSource = RecipeData.Tables(5)
            ' Both repeaters share one handler that branches on the sender's ID. Renaming either
            ' repeater breaks that branch.
            AddHandler rpSteps.ItemDataBound, AddressOf ItemDataBound
            rpSteps.DataBind()

            rpSteps2.DataSource = RecipeData.Tables(5)
            AddHandler rpSteps2.ItemDataBound, AddressOf ItemDataBound
            rpSteps2.DataBind()
        End If

        Page.DataBind()
    End Sub
    Protected Overloads Overrides Sub ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.RepeaterItemEventArgs)
        ' Header, footer and separator items carry no DataItem and are skipped.
        If (Not e.Item.DataItem Is Nothing AndAlso e.Item.DataItem.GetType() Is GetType(DataRowView)) Then
            Dim drView As DataRowView = CType(e.Item.DataItem, DataRowView)

            If DirectCast(sender, Repeater).ID = "rpSteps" Then
                DirectCast(e.Item.FindControl("rpIngredients"), Repeater).DataSource = drView.CreateChildView("StepToIngredient")
                DirectCast(e.Item.FindControl("rpIngredients"), Repeater).DataBind()

                ' Each step gets its own copy, so adding the StepId column leaves Tables(3)
                ' untouched. Every column row is tagged with this step's ID for the column
                ' repeater's handler.
                Dim tempDataTable As DataTable = RecipeData.Tables(3).Copy
                tempDataTable.Columns.Add(New DataColumn("StepId", GetType(Guid)))
                Dim count As Integer = 0
                For Each tableRow As DataRow In tempDataTable.Rows

                    tableRow("StepId") = drView("RecipeDetailStepID")

                Next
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
