Option Strict On
Option Explicit On

Partial Public Class ModuleEdit_Security

    '''<summary>
    '''authEditRoles control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents authEditRoles As Global.System.Web.UI.WebControls.CheckBoxList
End Class
