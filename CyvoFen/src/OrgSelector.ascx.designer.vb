Option Strict Off
Option Explicit On


Partial Public Class OrgSelector

    '''<summary>
    '''OrgTypes control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents OrgTypes As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''Rights control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents Rights As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''Orgs control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents Orgs As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''btnSelect control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents btnSelect As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''OrgTypeCell control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents OrgTypeCell As Global.System.Web.UI.HtmlControls.HtmlTableCell

    '''<summary>
    '''OrgRightCell control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents OrgRightCell As Global.System.Web.UI.HtmlControls.HtmlTableCell

    '''<summary>
    '''OrgCell control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents OrgCell As Global.System.Web.UI.HtmlControls.HtmlTableCell

    '''<summary>
    '''ButtonCell control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ButtonCell As Global.System.Web.UI.HtmlControls.HtmlTableCell

    '''<summary>
    '''OrgRoleCell control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents OrgRoleCell As Global.System.Web.UI.HtmlControls.HtmlTableCell

    '''<summary>
    '''Roles control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents Roles As Global.System.Web.UI.WebControls.DropDownList
End Class
