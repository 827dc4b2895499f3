Partial Public Class ViewRecipeStaged

    '''<summary>
    '''StepTable control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents StepTable As Global.System.Web.UI.WebControls.Table
End Class
