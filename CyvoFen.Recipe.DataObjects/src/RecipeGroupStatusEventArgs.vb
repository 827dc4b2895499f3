''' <summary>
''' Event data carrying the RecipeGroup for Integration's RecipeGroupAdded, RecipeGroupUpdated and
''' RecipeGroupDisabled events.
''' </summary>
Public Class RecipeGroupStatusEventArgs
    Inherits EventArgs

    Private m_RecipeGroup As RecipeGroup

    Public Sub New(ByVal RecipeGroup As RecipeGroup)
        m_RecipeGroup = RecipeGroup
    End Sub


    Public ReadOnly Property RecipeGroup() As RecipeGroup
        Get
            Return m_RecipeGroup
        End Get
    End Property
End Class
