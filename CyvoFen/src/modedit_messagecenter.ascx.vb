Option Strict On
Option Explicit On

Imports ASPNET.StarterKit.Portal

''' <summary>
''' Editor for the message center module. It shows the grid and messages tabs and passes work to the
''' shared grid editor and the message center editor.
''' </summary>
Public Class modedit_messagecenter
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
    Protected WithEvents MailboxList As System.Web.UI.WebControls.DropDownList
    Dim Editor As CustomGridEditor

    Public Sub DoLayout(ByVal ModuleConfig As ModuleConfig, ByVal PortalSettings As ASPNET.StarterKit.Portal.PortalSettings, ByVal Settings As ASPNET.StarterKit.Portal.ModuleSettings) Implements IEditor.DoLayout

        ' Setup tabs.

        ModuleConfig.MakeTabVisible("tbGrid")
        ModuleConfig.MakeTabVisible("tbMessages")

        Editor = ModuleConfig.CustomGridEditor

        ' Any exception from the grid editor's layout is dropped here, so the message center
        ' editor still lays out when the grid fails.
        Try
            Editor.DoLayout(ModuleConfig, PortalSettings, Settings)
        Catch ex As Exception

        End Try


        ' this is a custom editor
        ModuleConfig.MessageCenterEditor.DoLayout(ModuleConfig, PortalSettings, Settings)


    End Sub

#End Region

#Region " BindData "

    Public Sub BindData(ByVal ModuleConfig As ModuleConfig, ByVal PortalSettings As ASPNET.StarterKit.Portal.PortalSettings, ByVal Settings As ASPNET.StarterKit.Portal.ModuleSettings) Implements IEditor.BindData
        ' Binding and saving run the message center editor first and the grid second, the reverse
        ' of the layout order. Neither call is guarded, so a failure in the first skips the
        ' second.
        ModuleConfig.MessageCenterEditor.BindData(ModuleConfig, PortalSettings, Settings)
        ModuleConfig.CustomGridEditor.BindData(ModuleConfig, PortalSettings, Settings)
    End Sub

#End Region

#Region " Update "

    Public Sub Update(ByVal ModuleConfig As ModuleConfig, ByVal PortalSettings As ASPNET.StarterKit.Portal.PortalSettings, ByVal Settings As ASPNET.StarterKit.Portal.ModuleSettings) Implements IEditor.Update
        ModuleConfig.MessageCenterEditor.Update(ModuleConfig, PortalSettings, Settings)
        ModuleConfig.CustomGridEditor.Update(ModuleConfig, PortalSettings, Settings)
    End Sub


#End Region


End Class
