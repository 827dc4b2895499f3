' Renders a recipe in a stacked layout on top of ViewRecipeBase. BindControls sets the titles and
' the quantity header or dropdown in the same way as the side-by-side view, then binds the one
' Steps table to two repeaters. The ItemDataBound override tells the repeaters apart by ID.
' rpSteps items get their ingredients through the StepToIngredient relation plus a per-step copy
' of the column headers. rpSteps2 items get their procedures through the StepToProcedure relation.
Imports Recipe.DataObjects
Imports System.Web.UI
Imports System.Web.UI.WebControls
Namespace CyvoFen.Portal
Partial Public Class ViewRecipeStacked
    Inherits ViewRecipeBase
    Public stepsStyle As String = String.Empty
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

    End Sub

    Public Overrides Sub BindControls()

        MyBase.BindControls()

        lblIngredientTitle.Text = IngredientTitle
        lblProcedureTitle.Text = ProcedureTitle
        lblQuantityTitle.Text = QuantityTitle
        'Bind Quantity Columns.
        If RecipeData.Tables(RecipeItem.RecipeDataType.ColumnHeaders).Rows.Count > 0 Then

            If Not EnableQuantityColumnFilter Then

                ' The quantity cell spans one cell per header row, so 4 headers give colspan 4.
                tbcQuantity.Attributes.Add("colspan", CStr(RecipeData.Tables(RecipeItem.RecipeDataType.ColumnHeaders).Rows.Count))
                rpColumnTitles.Visible = True
                rpColumnTitles.DataSource = RecipeData.Tables(RecipeItem.RecipeDataType.ColumnHeaders)
                rpColumnTitles.DataBind()
            Else
                'this is to remove markup characters which causes errors
                Dim ingContext As DataTable = RecipeData.Tables(RecipeItem.RecipeDataType.ColumnHeaders)
                For Each row As DataRow In ingContext.Rows
                    row("RecipeDetailColumnName") = Replace(CType(row("RecipeDetailColumnName"), String), "&nbsp;", " ")
                Next
                ddlColumnTitles.DataSource = RecipeData.Tables(RecipeItem.RecipeDataType.ColumnHeaders)
                ddlColumnTitles.DataBind()
                ' Selecting the entry with value 1 runs toggleQuantity('Q1') on the client.
                ddlColumnTitles.Attributes.Add("onchange", "toggleQuantity('Q' + this.value)")
            End If
            phColumnFilter.Visible = EnableQuantityColumnFilter
        Else
            ' With no column headers there are no quantities to show, so the cell is hidden.
            tbcQuantity.Visible = False
        End If
        'Bind Steps.


        If Not RecipeData.Tables(RecipeItem.RecipeDataType.Steps) Is Nothing Then

            rpSteps.DataSource = RecipeData.Tables(RecipeItem.RecipeDataType.Steps)
            ' Both repeaters share the overridden ItemDataBound, which branches on the repeater's
            ' ID. The handlers must be attached before each DataBind call.
            AddHandler rpSteps.ItemDataBound, AddressOf ItemDataBound

            rpSteps.DataBind()

            rpSteps2.DataSource = RecipeData.Tables(RecipeItem.RecipeDataType.Steps)
            AddHandler rpSteps2.ItemDataBound, AddressOf ItemDataBound

            rpSteps2.DataBind()


        End If

        ' Runs data binding over the whole page after the repeaters have their sources, so binding
        ' expressions in the markup are evaluated as well.
        Me.Page.DataBind()

    End Sub

    Protected Overrides Sub ItemDataBound(ByVal sender As System.Object, ByVal e As System.Web.UI.WebControls.RepeaterItemEventArgs)

        ' Header, footer and separator items carry no DataRowView, so only step rows go on.
        If e.Item.DataItem Is Nothing OrElse Not e.Item.DataItem.GetType Is GetType(DataRowView) Then Return
        Dim rv As DataRowView = CType(e.Item.DataItem, DataRowView)
        With CType(sender, Repeater)
            If .ID = "rpSteps" Then

                ' The child view holds only the ingredient rows related to this step through the
                ' StepToIngredient relation in RecipeData.
                CType(e.Item.FindControl("rpIngredients"), Repeater).DataSource = rv.CreateChildView("StepToIngredient")
                CType(e.Item.FindControl("rpIngredients"), Repeater).DataBind()

                'Bind on Quantity column
                Dim IngQuantities As DataTable = RecipeData.Tables(RecipeItem.RecipeDataType.ColumnHeaders).Copy

                ' The table is a copy so that adding StepId leaves the ColumnHeaders table unchanged. Each row
                ' gets this step's id, so 3 columns give 3 rows tagged with the current step.
                IngQuantities.Columns.Add(New DataColumn("StepId", GetType(Guid)))
                Dim rowindex As Integer = 0
                For Each row As DataRow In IngQuantities.Rows

                    ' Every copied header row gets the current step's RecipeDetailStepID, so the
                    ' nested column repeater knows which step it belongs to.
                    row("StepId") = rv("RecipeDetailStepID")

                Next

                CType(e.Item.FindControl("rpStepColumns"), Repeater).DataSource = IngQuantities
                ' The column handler is attached before binding so it runs for each header row of
                ' this step.
                AddHandler CType(e.Item.FindControl("rpStepColumns"), Repeater).ItemDataBound, AddressOf IngredientColumnDataBound
                CType(e.Item.FindControl("rpStepColumns"), Repeater).DataBind()
            End If
            If .ID = "rpSteps2" Then

                ' Procedures come from this step's child rows through the StepToProcedure
                ' relation.
                CType(e.Item.FindControl("rpProcedures"), Repeater).DataSource = rv.CreateChildView("StepToProcedure")
                CType(e.Item.FindControl("rpProcedures"), Repeater).DataBind()
            End If

        End With
    End Sub
End Class
End Namespace
