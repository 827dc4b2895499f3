''' <summary>
''' Base for per-integration settings kept in a RecipeSystem's Settings store. RecipeSystem must be
''' assigned before LoadSettings or Save, since both dereference it, and subclasses supply Name to
''' prefix their keys.
''' </summary>
Public MustInherit Class IntegrationSettings
    Public MustOverride ReadOnly Property Name() As String

    Private m_RecipeSystem As RecipeSystem

    Public Sub New()
        m_RecipeSystem = Nothing
    End Sub


    Public Sub LoadSettings()
        If Me.RecipeSystem.Settings Is Nothing Then
            Me.RecipeSystem.LoadSettings()
        End If
    End Sub

    Public Sub Save()
        Me.RecipeSystem.Settings.Save(Me.RecipeSystem.ID, False)
    End Sub

    Public Overridable Property RecipeSystem() As RecipeSystem
        Get
            Return m_RecipeSystem
        End Get
        Set(ByVal value As RecipeSystem)
            m_RecipeSystem = value
        End Set
    End Property

    ''' <summary>
    ''' Prefixes a setting name with Name, so Name "Feed" and "Url" give "Feed.Url"; an empty Name
    ''' throws instead.
    ''' </summary>
    Protected Function IntegrationSetting(ByVal settingName As String) As String
        If Me.Name = String.Empty Then
            Throw New IntegrationNameNotDefined("Unable to load integration settings. " & _
                "Verify that the integration plug-in is valid.", Nothing)
        End If

        Return String.Format("{0}.{1}", Me.Name, settingName)
    End Function
End Class
