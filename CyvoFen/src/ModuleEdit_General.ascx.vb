Imports System.Web.HttpContext
Imports ASPNET.StarterKit.Portal

''' <summary>
''' General tab: title, cache time, mobile and frame flags, and the Zoomable module setting.
''' </summary>
Public Class ModuleEdit_General
    Inherits System.Web.UI.UserControl

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Protected WithEvents moduleTitle As System.Web.UI.WebControls.TextBox
    Protected WithEvents cacheTime As System.Web.UI.WebControls.TextBox
    Protected WithEvents authEditRoles As System.Web.UI.WebControls.CheckBoxList
    Protected WithEvents showMobile As System.Web.UI.WebControls.CheckBox

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region
    Protected WithEvents ApplyButton As System.Web.UI.WebControls.LinkButton
    Protected WithEvents chkIsFrame As System.Web.UI.WebControls.CheckBox

    Public Sub DoLayout()

    End Sub

    Protected WithEvents chkZoom As System.Web.UI.WebControls.CheckBox

    Public Sub BindData(ByVal PortalSettings As PortalSettings, ByVal Settings As ModuleSettings)

        Dim hSettings As Hashtable = ASPNET.StarterKit.Portal.Configuration.GetModuleSettings(Settings.ModuleId)
        ' Zoomable is held in the per-module settings table, not on ModuleSettings, so it is read
        ' and written separately.
        chkZoom.Checked = modUtil.BoolValue(CStr(hSettings("Zoomable")))

        moduleTitle.Text = Settings.ModuleTitle
        cacheTime.Text = Settings.CacheTime.ToString()
        showMobile.Checked = Settings.ShowMobile
        chkIsFrame.Checked = Settings.IsFrame
    End Sub

    Public Sub Update(ByVal PortalSettings As PortalSettings, ByVal Settings As ModuleSettings)
        Dim objPortalSecurity As New Configuration()
        ' Zoomable is saved by its own call here, before ModuleConfig saves the other fields.
        objPortalSecurity.UpdateModuleSetting(Settings.ModuleId, "Zoomable", chkZoom.Checked)
        Settings.ModuleTitle = moduleTitle.Text
        ' The cache time's validators make sure that it is an integer before Apply calls this.
        Settings.CacheTime = Int32.Parse(cacheTime.Text)
        Settings.ShowMobile = showMobile.Checked
        Settings.IsFrame = chkIsFrame.Checked


    End Sub

End Class
