Namespace ASPNET.StarterKit.Portal

    ''' <summary>
    ''' The header of a desktop module: the module's title and a place for the module's own
    ''' header controls.
    ''' </summary>
    Public Class DesktopModuleTitle
        Inherits System.Web.UI.UserControl

        Protected ModuleTitle As Label
        ''' <summary>
        ''' Header controls that the module adds; shown when ServerSide is set.
        ''' </summary>
        Public PlaceHolder As PlaceHolder
        Public ServerSide As Boolean
        ''' <summary>
        ''' Query values that a zoomed view of the module is opened with.
        ''' </summary>
        Public ZoomArgs As String = ""

        Private Sub Page_PreRender(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.PreRender
            Dim portalModule As PortalModuleControl = modUtil.FindPortalModuleControl(Me)
            If Not IsNothing(portalModule) Then ModuleTitle.Text = Server.HtmlEncode(portalModule.ModuleConfiguration.ModuleTitle)
            PlaceHolder.Visible = ServerSide
        End Sub

    End Class

End Namespace
