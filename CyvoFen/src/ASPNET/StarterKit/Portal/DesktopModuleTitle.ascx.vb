Namespace ASPNET.StarterKit.Portal

    ''' <summary>
    ''' The header of a desktop module: the module's title and a place for the module's own
    ''' header controls.
    ''' </summary>
    Public Class DesktopModuleTitle
        Inherits System.Web.UI.UserControl

        Protected ModuleTitle As Label
        ''' <summary>
        ''' Opens the module zoomed in a pop-up (popModule) when its setting Zoomable is on.
        ''' </summary>
        Protected ZoomLink As HyperLink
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
            ZoomLink.Visible = Not IsNothing(portalModule) AndAlso Not portalModule.IsZoomed AndAlso BoolValue(CStr(Configuration.GetModuleSettings(portalModule.ModuleId)("Zoomable")))
            If ZoomLink.Visible Then ZoomLink.NavigateUrl = "javascript:popModule(" & portalModule.TabID & "," & portalModule.ModuleId & ",'" & ZoomArgs & "','zoom" & portalModule.ModuleId & "',800,600,'yes')"
        End Sub

    End Class

End Namespace
