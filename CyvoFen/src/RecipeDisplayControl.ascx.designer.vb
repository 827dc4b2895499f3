Partial Public Class RecipeDisplayControl

    '''<summary>
    '''RecipeName control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents RecipeName As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''RecipeGroupName control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents RecipeGroupName As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''rpHeader control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents rpHeader As Global.System.Web.UI.WebControls.Repeater

    '''<summary>
    '''pnlViewRecipe control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents pnlViewRecipe As Global.System.Web.UI.WebControls.Panel

    '''<summary>
    '''rpNotes control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents rpNotes As Global.System.Web.UI.WebControls.Repeater

    '''<summary>
    '''pnlUtensil control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents pnlUtensil As Global.System.Web.UI.WebControls.Panel

    '''<summary>
    '''rpUtensil control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents rpUtensil As Global.System.Web.UI.WebControls.Repeater
End Class
