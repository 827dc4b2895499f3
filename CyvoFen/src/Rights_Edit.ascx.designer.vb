Partial Public Class Rights_Edit

    Protected WithEvents Rights As System.Web.UI.WebControls.ListBox
    Protected WithEvents RoleRights As System.Web.UI.WebControls.CheckBoxList
    Protected WithEvents RoleInferredRights As System.Web.UI.WebControls.CheckBoxList
    Protected WithEvents RoleRightsPanel As System.Web.UI.WebControls.Panel
    Protected WithEvents RoleInferredRightsPanel As System.Web.UI.WebControls.Panel
    Protected WithEvents btnAddRight As System.Web.UI.WebControls.LinkButton
    Protected WithEvents btnAddRights As System.Web.UI.WebControls.LinkButton
    Protected WithEvents RightsUpdater As Rights_Updater
    Protected WithEvents btnUpdateRolesWithRight As System.Web.UI.WebControls.LinkButton
    Protected WithEvents btnUpdateRolesWithInferredRight As System.Web.UI.WebControls.LinkButton

    Private designerPlaceholderDeclaration As System.Object

End Class
