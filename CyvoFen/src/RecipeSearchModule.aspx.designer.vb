Option Strict On
Option Explicit On


Partial Public Class RecipeSearchModule

    '''<summary>
    '''RecipeSearchForm control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents RecipeSearchForm As Global.System.Web.UI.HtmlControls.HtmlForm

    '''<summary>
    '''RecipeSearchScriptManager control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents RecipeSearchScriptManager As Global.System.Web.UI.ScriptManager

    '''<summary>
    '''EnableOnScreenSearchOptions control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents EnableOnScreenSearchOptions As Global.System.Web.UI.WebControls.HiddenField

    '''<summary>
    '''currentLanguageId control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents currentLanguageId As Global.System.Web.UI.WebControls.HiddenField

    '''<summary>
    '''currentRecipeSystemId control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents currentRecipeSystemId As Global.System.Web.UI.WebControls.HiddenField

    '''<summary>
    '''userName control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents userName As Global.System.Web.UI.WebControls.HiddenField

    '''<summary>
    '''SiteHeader control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents SiteHeader As Global.ASPNET.StarterKit.Portal.DesktopPortalBanner

    '''<summary>
    '''RecipeSearchUpdateProgress control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents RecipeSearchUpdateProgress As Global.System.Web.UI.UpdateProgress

    '''<summary>
    '''RecipeSearchUpdatePanel control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents RecipeSearchUpdatePanel As Global.System.Web.UI.UpdatePanel

    '''<summary>
    '''searchTextbox control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents searchTextbox As Global.System.Web.UI.HtmlControls.HtmlInputText

    '''<summary>
    '''searchTitles control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents searchTitles As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''searchHeaders control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents searchHeaders As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''searchIngredients control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents searchIngredients As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''searchProcedures control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents searchProcedures As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''searchNotes control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents searchNotes As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''searchUtensils control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents searchUtensils As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''recipeSearchGrid control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents recipeSearchGrid As Global.System.Web.UI.WebControls.GridView

    '''<summary>
    '''RecipeDataSource control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents RecipeDataSource As Global.System.Web.UI.WebControls.SqlDataSource
End Class
