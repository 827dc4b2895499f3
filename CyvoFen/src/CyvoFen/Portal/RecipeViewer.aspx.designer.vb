Option Strict On
Option Explicit On

Namespace CyvoFen.Portal
    Partial Public Class RecipeViewer

        '''<summary>
        '''Head1 control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents Head1 As Global.System.Web.UI.HtmlControls.HtmlHead

        '''<summary>
        '''form1 control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents form1 As Global.System.Web.UI.HtmlControls.HtmlForm

        '''<summary>
        '''scrnw control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents scrnw As Global.System.Web.UI.WebControls.Label

        '''<summary>
        '''scrnh control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents scrnh As Global.System.Web.UI.WebControls.Label

        '''<summary>
        '''javaScriptInsert control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents javaScriptInsert As Global.System.Web.UI.WebControls.Literal

        '''<summary>
        '''sm control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents sm As Global.System.Web.UI.ScriptManager

        '''<summary>
        '''updatePanel control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents updatePanel As Global.System.Web.UI.UpdatePanel

        '''<summary>
        '''pnlRecipeView control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents pnlRecipeView As Global.System.Web.UI.WebControls.Panel

        '''<summary>
        '''rdRecipe control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents rdRecipe As Global.RecipeDisplayControl

        '''<summary>
        '''pnlHistoryView control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents pnlHistoryView As Global.System.Web.UI.WebControls.Panel

        '''<summary>
        '''pnlGroupView control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents pnlGroupView As Global.System.Web.UI.WebControls.Panel

        '''<summary>
        '''pnlLanguageView control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents pnlLanguageView As Global.System.Web.UI.WebControls.Panel

        '''<summary>
        '''pnlImagesView control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents pnlImagesView As Global.System.Web.UI.WebControls.Panel

        '''<summary>
        '''pnlImageViewer control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents pnlImageViewer As Global.System.Web.UI.WebControls.Panel

        '''<summary>
        '''RV1Mode control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents RV1Mode As Global.System.Web.UI.WebControls.Panel

        '''<summary>
        '''cmdBack control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents cmdBack As Global.System.Web.UI.WebControls.ImageButton

        '''<summary>
        '''hlViewerGroupHome control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents hlViewerGroupHome As Global.System.Web.UI.WebControls.HyperLink

        '''<summary>
        '''cmdHome control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents cmdHome As Global.System.Web.UI.WebControls.ImageButton

        '''<summary>
        '''cmdHistory control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents cmdHistory As Global.System.Web.UI.WebControls.ImageButton

        '''<summary>
        '''cmdImages control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents cmdImages As Global.System.Web.UI.WebControls.ImageButton

        '''<summary>
        '''cmdBackButton control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents cmdBackButton As Global.System.Web.UI.WebControls.ImageButton

        '''<summary>
        '''pnlVariations control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents pnlVariations As Global.System.Web.UI.WebControls.Panel

        '''<summary>
        '''pnlLanguageButton control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents pnlLanguageButton As Global.System.Web.UI.WebControls.Panel

        '''<summary>
        '''ltLanguages control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents ltLanguages As Global.System.Web.UI.WebControls.Literal

        '''<summary>
        '''pnlLanguageSelector control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents pnlLanguageSelector As Global.System.Web.UI.WebControls.Panel

        '''<summary>
        '''foLanguage control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents foLanguage As Global.OboutInc.Flyout2.Flyout

        '''<summary>
        '''flLanguageButtons control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents flLanguageButtons As Global.System.Web.UI.WebControls.Panel
    End Class
End Namespace
