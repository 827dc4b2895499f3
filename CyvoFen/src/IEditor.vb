Imports ASPNET.StarterKit.Portal

''' <summary>
''' Generic Edit UI interface that differs from .ascx (web forms) UI interface.
''' </summary>
Public Interface IEditor
    ''' <summary>
    ''' Carries only the sender, so handlers learn nothing about what changed.
    ''' </summary>
    Event Changed(ByVal sender As Object)

    ''' <summary>
    ''' All three methods take the same three configuration arguments.
    ''' </summary>
    Sub DoLayout(ByVal ModuleConfig As ModuleConfig, ByVal PortalSettings As PortalSettings, ByVal Settings As ModuleSettings)
    Sub BindData(ByVal ModuleConfig As ModuleConfig, ByVal PortalSettings As PortalSettings, ByVal Settings As ModuleSettings)
    Sub Update(ByVal ModuleConfig As ModuleConfig, ByVal PortalSettings As PortalSettings, ByVal Settings As ModuleSettings)
End Interface
