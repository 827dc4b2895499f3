Option Strict On
Option Explicit On


Namespace CyvoFen.Portal
Partial Public Class ViewRecipeStacked

    '''<summary>
    '''lblIngredientTitle control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblIngredientTitle As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''tbcQuantity control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents tbcQuantity As Global.System.Web.UI.HtmlControls.HtmlTableCell

    '''<summary>
    '''lblQuantityTitle control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblQuantityTitle As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''phColumnFilter control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents phColumnFilter As Global.System.Web.UI.WebControls.PlaceHolder

    '''<summary>
    '''tbcQuantityFilter control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents tbcQuantityFilter As Global.System.Web.UI.HtmlControls.HtmlTableCell

    '''<summary>
    '''ddlColumnTitles control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ddlColumnTitles As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''rpColumnTitles control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents rpColumnTitles As Global.System.Web.UI.WebControls.Repeater

    '''<summary>
    '''rpSteps control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents rpSteps As Global.System.Web.UI.WebControls.Repeater

    '''<summary>
    '''tbcProcedures control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents tbcProcedures As Global.System.Web.UI.HtmlControls.HtmlTableCell

    '''<summary>
    '''lblProcedureTitle control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblProcedureTitle As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''rpSteps2 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents rpSteps2 As Global.System.Web.UI.WebControls.Repeater
End Class
End Namespace
