Option Strict Off
Imports System.Web.UI.WebControls

Imports Telerik.WebControls
Imports ASPNET.StarterKit.Portal

''' <summary>
''' Alerts editor. It shows the "tbGrid" tab and hands every IEditor call to the shared grid editor
''' held by ModuleConfig.
''' </summary>
Public Class modedit_alerts
    Inherits System.Web.UI.UserControl
    Implements IEditor

    Private Editor As CustomGridEditor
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

    Protected WithEvents MailboxList As DropDownList

    Public Sub DoLayout(ByVal ModuleConfig As ModuleConfig, ByVal PortalSettings As PortalSettings, ByVal Settings As ModuleSettings) Implements IEditor.DoLayout
        ModuleConfig.MakeTabVisible("tbGrid")
        ' Reassigned on every layout call.
        Editor = ModuleConfig.CustomGridEditor
        ' Exceptions from the grid editor's layout are swallowed here, unlike in BindData and
        ' Update.
        Try
            Editor.DoLayout(ModuleConfig, PortalSettings, Settings)
        Catch ex As Exception

        End Try

    End Sub

    Public Sub BindData( _
        ByVal ModuleConfig As ModuleConfig, _
        ByVal PortalSettings As PortalSettings, _
        ByVal Settings As ModuleSettings) Implements IEditor.BindData
        ' Goes through ModuleConfig rather than the Editor field, so this works even if DoLayout
        ' has not run.
        ModuleConfig.CustomGridEditor.BindData(ModuleConfig, PortalSettings, Settings)
    End Sub

    Public Sub Update(ByVal ModuleConfig As ModuleConfig, ByVal PortalSettings As PortalSettings, ByVal Settings As ModuleSettings) Implements IEditor.Update
        ModuleConfig.CustomGridEditor.Update(ModuleConfig, PortalSettings, Settings)
    End Sub


End Class
