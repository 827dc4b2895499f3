Option Strict On
Option Explicit On

''' <summary>
''' Editor for the sales graph module. It shows the grid and graph tabs and passes layout, binding
''' and saving on to the shared grid and chart editors.
''' </summary>
Public Class modedit_salesgraph
    Inherits System.Web.UI.UserControl
    Implements IEditor

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private designerPlaceholderDeclaration As System.Object

#End Region

#Region " Custom Properties "

    ' This event will be raised by your control to indicate
    ' that the control's layout, to the level that
    ' the layout can be initialized by the host (PortalModuleControl
    ' base class) needs to be reset. This event must be surfaced by
    ' the IEditor interface.

    Public Event Changed As IEditor.ChangedEventHandler Implements IEditor.Changed

#End Region

#Region " DoLayout "

    Public Sub DoLayout(ByVal ModuleConfig As ModuleConfig, ByVal PortalSettings As ASPNET.StarterKit.Portal.PortalSettings, ByVal Settings As ASPNET.StarterKit.Portal.ModuleSettings) Implements IEditor.DoLayout

        ' Setup tabs.

        ModuleConfig.MakeTabVisible("tbGrid")
        ModuleConfig.MakeTabVisible("tbGraph")

        ' The grid editor always runs before the chart editor. Neither call is guarded, so an
        ' exception from the grid editor also stops the chart editor's layout.
        ModuleConfig.CustomGridEditor.DoLayout(ModuleConfig, PortalSettings, Settings)
        ModuleConfig.CustomChartEditor.DoLayout(ModuleConfig, PortalSettings, Settings)

    End Sub

#End Region

#Region " BindData "

    Public Sub BindData(ByVal ModuleConfig As ModuleConfig, ByVal PortalSettings As ASPNET.StarterKit.Portal.PortalSettings, ByVal Settings As ASPNET.StarterKit.Portal.ModuleSettings) Implements IEditor.BindData
        ' Binding keeps the same grid-then-chart order as layout.
        ModuleConfig.CustomGridEditor.BindData(ModuleConfig, PortalSettings, Settings)
        ModuleConfig.CustomChartEditor.BindData(ModuleConfig, PortalSettings, Settings)
    End Sub

#End Region

#Region " Update "

    Public Sub Update(ByVal ModuleConfig As ModuleConfig, ByVal PortalSettings As ASPNET.StarterKit.Portal.PortalSettings, ByVal Settings As ASPNET.StarterKit.Portal.ModuleSettings) Implements IEditor.Update
        ' Saving keeps the same order, and an exception in the grid editor skips the chart save.
        ModuleConfig.CustomGridEditor.Update(ModuleConfig, PortalSettings, Settings)
        ModuleConfig.CustomChartEditor.Update(ModuleConfig, PortalSettings, Settings)
    End Sub

#End Region

End Class
