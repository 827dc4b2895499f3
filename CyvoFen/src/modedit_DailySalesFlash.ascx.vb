Option Strict Off
Imports Telerik.WebControls

Imports System.Web.UI.WebControls
Imports ASPNET.StarterKit.Portal


''' <summary>
''' Daily sales flash editor. It shows the "tbGrid" tab and forwards each IEditor call to the shared
''' grid editor in ModuleConfig.
''' </summary>
Public Class modedit_DailySalesFlash
    Inherits System.Web.UI.UserControl
    Implements IEditor


#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Public Event Changed(ByVal sender As Object) Implements IEditor.Changed

    Public Sub DoLayout(ByVal ModuleConfig As ModuleConfig, ByVal PortalSettings As PortalSettings, ByVal Settings As ModuleSettings) Implements IEditor.DoLayout
        ModuleConfig.MakeTabVisible("tbGrid")
        ' Unlike the alerts editor, errors from the grid editor's layout are not caught here, so
        ' they reach the caller.
        ModuleConfig.CustomGridEditor.DoLayout(ModuleConfig, PortalSettings, Settings)
    End Sub

    Public Sub BindData(ByVal ModuleConfig As ModuleConfig, ByVal PortalSettings As PortalSettings, ByVal Settings As ModuleSettings) Implements IEditor.BindData
        ModuleConfig.CustomGridEditor.BindData(ModuleConfig, PortalSettings, Settings)
    End Sub

    Public Sub Update(ByVal ModuleConfig As ModuleConfig, ByVal PortalSettings As PortalSettings, ByVal Settings As ModuleSettings) Implements IEditor.Update
        ModuleConfig.CustomGridEditor.Update(ModuleConfig, PortalSettings, Settings)
    End Sub

End Class
