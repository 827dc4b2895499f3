Namespace ASPNET.StarterKit.Portal

    ''' <summary>
    ''' Base of the desktop modules. The page that loads a module hands it its ids and settings.
    ''' </summary>
    Public Class PortalModuleControl
        Inherits System.Web.UI.UserControl

        Private _moduleConfiguration As New ModuleSettings

        Public Property ModuleConfiguration() As ModuleSettings
            Get
                Return _moduleConfiguration
            End Get
            Set(ByVal Value As ModuleSettings)
                _moduleConfiguration = Value
            End Set
        End Property

        Public Property ModuleId() As Integer
            Get
                Return _moduleConfiguration.ModuleId
            End Get
            Set(ByVal Value As Integer)
                _moduleConfiguration.ModuleId = Value
            End Set
        End Property

        ''' <summary>
        ''' The same id as ModuleId.
        ''' </summary>
        Public ReadOnly Property PortalModuleID() As Integer
            Get
                Return ModuleId
            End Get
        End Property

        ''' <summary>
        ''' The tab the module is shown on.
        ''' </summary>
        Public TabID As Integer

        ''' <summary>
        ''' True when the module is shown alone, enlarged, rather than in its pane.
        ''' </summary>
        Public IsZoomed As Boolean

    End Class

End Namespace
