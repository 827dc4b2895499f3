' Builds a recipe view from server-side tables: one nested table per step, titled by the step's
' first ingredient, with an ingredients table and a procedures table side by side below the title.
' BindControls first creates every step's empty tables under StepTable. It then fills each Steps
' row through AppendIngredients and AppendProcedures, which find their tables again by IDs built
' from the step's GUID. SetImageWidth is a separate helper that rewrites image HTML so the images
' share the width evenly.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Text.RegularExpressions


Partial Public Class ViewRecipeStaged
    Inherits ViewRecipeBase

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
    End Sub


    ''' <summary>
    ''' Strips style, width and height attributes with their values, then gives every img tag an
    ''' equal percentage width: one image gets 100%, and three get 100/3, about 33.3% each. With no
    ''' img tag the division gives infinity, but the final replace matches nothing, so the text
    ''' comes back with only the attributes removed.
    ''' </summary>
    Protected Function SetImageWidth(ByVal html As String) As String
        html = Regex.Replace(html, "style[=]?[""']?((?:.(?![""']?\s+(?:\S+)=|[>""']))+.)[""']?", "", RegexOptions.IgnoreCase)
        html = Regex.Replace(html, "width[=]?[""']?((?:.(?![""']?\s+(?:\S+)=|[>""']))+.)[""']?", "", RegexOptions.IgnoreCase)
        html = Regex.Replace(html, "height[=]?[""']?((?:.(?![""']?\s+(?:\S+)=|[>""']))+.)[""']?", "", RegexOptions.IgnoreCase)
        Dim imageCount As Integer = Regex.Matches(html, "<img", RegexOptions.IgnoreCase).Count
        html = Regex.Replace(html, "<img", String.Format("<img width=""{0}%""", 100 / imageCount), RegexOptions.IgnoreCase)
        Return html
    End Function

    Protected Sub AppendStepTables()
        ' Tracks the step whose tables were built last, so only the first ingredient row of each
        ' step builds tables; a step with no ingredient rows gets none at all.
        Dim currentStepID As System.Guid = Guid.Empty
        For Each stepRow As DataRow In RecipeData.Tables(RecipeItem.RecipeDataType.Steps).Rows
            Dim ingredientRows As DataRow() = RecipeData.Tables(RecipeItem.RecipeDataType.Ingredients).Select(String.Format("StepId = '{0}'", stepRow("RecipeDetailStepID").ToString()))
            For Each ingredientRow As DataRow In ingredientRows
                Dim stepId As Guid = CType(stepRow("RecipeDetailStepID"), Guid)
                If Not stepId = currentStepID Then

                    Dim currentStepTable As New Table()
                    currentStepTable.ID = stepId.ToString()
                    With currentStepTable
                        currentStepTable.Attributes.Add("class", "step")
                        Dim headerCell As New TableHeaderCell()
                        headerCell.Attributes.Add("colspan", "2")
                        ' The step's first ingredient becomes the title over both columns;
                        ' AppendIngredients skips that same row so it is not listed twice.
                        headerCell.Text = CType(ingredientRow("IngredientText"), String)
                        Dim row As New TableRow()
                        row.Controls.Add(headerCell)
                        currentStepTable.Controls.Add(row)
                    End With

                    Dim cell As New TableCell()
                    cell.Controls.Add(currentStepTable)
                    Dim stepRow1 As New TableRow()
                    stepRow1.Controls.Add(cell)
                    StepTable.Controls.Add(stepRow1)

                    Dim ingredientsTable As New Table()
                    ' These ID formats, the GUID plus .ingredients or .procedures, are how
                    ' AppendIngredients and AppendProcedures find the tables later.
                    ingredientsTable.ID = String.Format("{0}.ingredients", stepId.ToString())
                    With ingredientsTable
                        ingredientsTable.Attributes.Add("class", "ingredient")
                    End With
                    Dim cell2 As New TableCell()
                    cell2.Controls.Add(ingredientsTable)
                    Dim stepRow2 As New TableRow()
                    stepRow2.Controls.Add(cell2)

                    'Procedures table
                    Dim proceduresTable As New Table()
                    proceduresTable.ID = String.Format("{0}.procedures", stepId.ToString())
                    With proceduresTable
                        proceduresTable.Attributes.Add("class", "procedure")
                    End With
                    Dim cell3 As New TableCell()
                    cell3.Controls.Add(proceduresTable)
                    stepRow2.Controls.Add(cell3)


                    ' The ingredients and procedures cells share stepRow2, which places the two
                    ' lists side by side under the title.
                    currentStepTable.Controls.Add(stepRow2)

                End If
                currentStepID = stepId
            Next
        Next
    End Sub

    Protected Sub AppendIngredients(ByVal stepId As Guid)
        Dim ingredientsTable As Table = CType(StepTable.Controls(0).FindControl(String.Format("{0}.ingredients", stepId.ToString())), Table)
        Dim ingredientRow0 As DataRow = RecipeData.Tables(RecipeItem.RecipeDataType.Ingredients).Select(String.Format("StepId = '{0}'", stepId.ToString())).FirstOrDefault()
        ' No ingredients means AppendStepTables built no tables for this step, so there is nothing
        ' to fill.
        If ingredientRow0 Is Nothing Then Return


        For Each ingredientRow As DataRow In RecipeData.Tables(RecipeItem.RecipeDataType.Ingredients).Select(String.Format("StepId = '{0}' AND RecipeDetailStepIngredientID <> '{1}'", stepId.ToString(), ingredientRow0("RecipeDetailStepIngredientID")))
            Dim cell2 As New TableCell()
            Dim ingredientTitle = CType(ingredientRow("IngredientText"), String)
            cell2.Text = ingredientTitle
            Dim row As New TableRow()
            row.Controls.Add(cell2)
            ingredientsTable.Controls.Add(row)
            Dim cell As TableCell = CType(ingredientsTable.Parent, TableCell)
            ' The ingredients column is set to half the width only when the step has at least one
            ' ingredient beyond its title.
            cell.Attributes.Add("style", "width:50%")
        Next
    End Sub

    Protected Sub AppendProcedures(ByVal stepId As Guid)
        Dim proceduresTable As Table = CType(StepTable.Controls(0).FindControl(String.Format("{0}.procedures", stepId.ToString())), Table)
        If proceduresTable Is Nothing Then Return

        ' The layout is picked from the step sequence number on the step's first procedure row, so
        ' a step that has tables needs at least one procedure row here.
        Dim stepSequenceNumber As Integer = CType(RecipeData.Tables(RecipeItem.RecipeDataType.Procedures).Select(String.Format("StepId = '{0}'", stepId.ToString()))(0)("RecipeDetailStepSequenceNumber"), Integer)

        ' For step sequence 2, procedures, taken in the order Select returns them, go into a grid
        ' two rows high, filled column by column in groups of four. With procedure sequence
        ' numbers 1 to 4, j runs 1, 2, 1, 2 and then 3, so rows 1 and 2 each get two cells and
        ' procedure 5 opens row 3. Existing rows are reused by their ID, the GUID plus "." plus j.
        If stepSequenceNumber = 2 Then
            Dim j As Integer = 1
            For Each row As DataRow In RecipeData.Tables(RecipeItem.RecipeDataType.Procedures).Select(String.Format("StepId = '{0}'", stepId.ToString()))
                Dim cell As New TableCell()
                cell.Text = CType(row("ProcedureText"), String)
                Dim rowId As String = String.Format("{0}.{1}", stepId.ToString, j.ToString)

                Dim row2 As TableRow = Nothing
                If proceduresTable.Controls.Count > 0 Then
                    row2 = CType(proceduresTable.Controls(0).FindControl(rowId), TableRow)

                End If
                If row2 Is Nothing Then
                    row2 = New TableRow()
                    row2.ID = rowId
                    proceduresTable.Controls.Add(row2)
                End If
                row2.Controls.Add(cell)

                If row("RecipeDetailStepProcedureSequenceNumber") Mod 4 = 0 Then
                    j = j + 1
                ElseIf row("RecipeDetailStepProcedureSequenceNumber") Mod 2 = 0 Then
                    j = j - 1
                Else
                    j = j + 1
                End If

            Next

        Else
            ' Any other step sequence lists each procedure in its own row.
            For Each row As DataRow In RecipeData.Tables(RecipeItem.RecipeDataType.Procedures).Select(String.Format("StepId = '{0}'", stepId.ToString()))
                Dim cell2 As New TableCell()
                cell2.Text = CType(row("ProcedureText"), String)
                Dim row2 As New TableRow()
                row2.Controls.Add(cell2)
                proceduresTable.Controls.Add(row2)
            Next
        End If

    End Sub
    Public Overrides Sub BindControls()

        AppendStepTables()
        ' AppendIngredients and AppendProcedures search from StepTable.Controls(0), so filling is
        ' skipped when no step produced a table.
        If StepTable.Controls.Count > 0 Then
            For Each row As DataRow In RecipeData.Tables(RecipeItem.RecipeDataType.Steps).Rows
                AppendIngredients(CType(row("RecipeDetailStepID"), Guid))
                AppendProcedures(CType(row("RecipeDetailStepID"), Guid))
            Next
        End If
    End Sub


End Class
