' Renders a recipe with quantity columns and steps side by side, on top of ViewRecipeBase, which
' supplies RecipeData, the titles and the column filter switch. BindControls runs the base binding
' first. It then picks one of two layouts for the ColumnHeaders table: a repeater of titles under
' a spanning quantity cell, or a dropdown whose change event calls a client script. With no header
' rows the quantity cell is hidden, and the Steps table is bound last through the inherited
' ItemDataBound handler.
Imports Recipe.DataObjects
Imports System.Web.UI
Namespace CyvoFen.Portal
Partial Public Class ViewRecipeSideBySide
    Inherits ViewRecipeBase

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

    End Sub

    Public ReadOnly Property QuantityColumnCount() As Integer
        Get
            ' Returns the header count only in filter mode with at least one header, otherwise 1.
            ' For example, 3 headers with the filter on give 3; the same headers with it off give
            ' 1.
            If EnableQuantityColumnFilter AndAlso RecipeData.Tables(RecipeItem.RecipeDataType.ColumnHeaders).Rows.Count > 0 Then

                If RecipeData.Tables(RecipeItem.RecipeDataType.ColumnHeaders).Rows.Count = 0 Then Return 1 Else Return RecipeData.Tables(RecipeItem.RecipeDataType.ColumnHeaders).Rows.Count
            Else
                Return 1
            End If

        End Get

    End Property

    Public Overrides Sub BindControls()

        MyBase.BindControls()

        lblIngredientTitle.Text = IngredientTitle
        lblProcedureTitle.Text = ProcedureTitle
        lblQuantityTitle.Text = QuantityTitle

        If RecipeData.Tables(RecipeItem.RecipeDataType.ColumnHeaders).Rows.Count > 0 Then

            If Not EnableQuantityColumnFilter Then

                ' With 3 header rows the quantity cell gets colspan 3, one cell per column title.
                tbcQuantity.Attributes.Add("colspan", CStr(RecipeData.Tables(RecipeItem.RecipeDataType.ColumnHeaders).Rows.Count))
                rpColumnTitles.Visible = True
                rpColumnTitles.DataSource = RecipeData.Tables(RecipeItem.RecipeDataType.ColumnHeaders)
                rpColumnTitles.DataBind()
            Else

                Dim context As DataTable = RecipeData.Tables(RecipeItem.RecipeDataType.ColumnHeaders)
                For Each row As DataRow In context.Rows
                    ' Dropdown text is HTML-encoded, so "&nbsp;" would show as literal characters.
                    ' This edits the shared table in place, so later readers of the ColumnHeaders table see
                    ' spaces.
                    row("RecipeDetailColumnName") = Replace(CType(row("RecipeDetailColumnName"), String), "&nbsp;", " ")
                Next
                ddlColumnTitles.DataSource = RecipeData.Tables(RecipeItem.RecipeDataType.ColumnHeaders)
                ddlColumnTitles.DataBind()
                ' Choosing an entry whose value is 2 calls toggleQuantity('Q2') in the browser.
                ddlColumnTitles.Attributes.Add("onchange", "toggleQuantity('Q' + this.value)")

            End If
            phColumnFilter.Visible = EnableQuantityColumnFilter
        Else

            tbcQuantity.Visible = False

        End If


        If Not RecipeData.Tables(RecipeItem.RecipeDataType.Steps) Is Nothing Then
            rpSteps.DataSource = RecipeData.Tables(RecipeItem.RecipeDataType.Steps)
            ' The handler is attached before DataBind so it runs for each step row as the repeater
            ' builds it.
            AddHandler rpSteps.ItemDataBound, AddressOf ItemDataBound
            rpSteps.DataBind()
        End If
    End Sub
End Class
End Namespace
