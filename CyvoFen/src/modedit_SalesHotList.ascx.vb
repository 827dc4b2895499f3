Option Strict On
Option Explicit On

Imports ASPNET.StarterKit.Portal


''' <summary>
''' Editor for the sales hot list module. It shows the grid and hot list tabs and passes work to the
''' grid editor and the hot list editor.
''' </summary>
Public Class modedit_SalesHotList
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
    ''' <summary>
    ''' Both fields are set only in DoLayout. BindData and Update read them directly, so DoLayout
    ''' must run first on this instance or they are Nothing.
    ''' </summary>
    Protected WithEvents Editor As CustomGridEditor
    Dim HotListEditor As HotListEditor

#Region " DoLayout "

    Public Sub DoLayout(ByVal ModuleConfig As ModuleConfig, ByVal PortalSettings As ASPNET.StarterKit.Portal.PortalSettings, ByVal Settings As ASPNET.StarterKit.Portal.ModuleSettings) Implements IEditor.DoLayout

        ' Setup tabs.

        ModuleConfig.MakeTabVisible("tbGrid")
        ModuleConfig.MakeTabVisible("tbHotList")

        Editor = ModuleConfig.CustomGridEditor

        HotListEditor = ModuleConfig.HotListEditor
        ' Each layout call is guarded separately, so a failure in one editor does not stop the
        ' other.
        Try
            Editor.DoLayout(ModuleConfig, PortalSettings, Settings)
        Catch ex As Exception
            'don't worry it may not be visible anyway 
        End Try
        Try
            HotListEditor.DoLayout(ModuleConfig, PortalSettings, Settings)
        Catch ex As Exception
            'don't worry it may not be visible anyway 
        End Try

    End Sub

#End Region

#Region " BindData "

    Public Sub BindData(ByVal ModuleConfig As ModuleConfig, ByVal PortalSettings As ASPNET.StarterKit.Portal.PortalSettings, ByVal Settings As ASPNET.StarterKit.Portal.ModuleSettings) Implements IEditor.BindData

        ' These calls are not guarded. An exception from the grid editor skips the hot list
        ' editor.
        Editor.BindData(ModuleConfig, PortalSettings, Settings)
        HotListEditor.BindData(ModuleConfig, PortalSettings, Settings)

    End Sub

#End Region

#Region " Update "

    Public Sub Update(ByVal ModuleConfig As ModuleConfig, ByVal PortalSettings As ASPNET.StarterKit.Portal.PortalSettings, ByVal Settings As ASPNET.StarterKit.Portal.ModuleSettings) Implements IEditor.Update

        Editor.Update(ModuleConfig, PortalSettings, Settings)
        HotListEditor.Update(ModuleConfig, PortalSettings, Settings)

    End Sub

#End Region


End Class
