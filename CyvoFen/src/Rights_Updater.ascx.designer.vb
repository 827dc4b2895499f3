Partial Public Class Rights_Updater

    Protected WithEvents RightsName As System.Web.UI.WebControls.TextBox
    Protected WithEvents RightsCode As System.Web.UI.WebControls.TextBox
    Protected WithEvents Description As System.Web.UI.WebControls.TextBox
    Protected WithEvents chkIsInferrable As System.Web.UI.WebControls.CheckBox
    Protected WithEvents btnUpdate As System.Web.UI.WebControls.LinkButton
    Protected WithEvents btnDelete As System.Web.UI.WebControls.LinkButton

    Private designerPlaceholderDeclaration As System.Object

End Class
