''' <summary>
''' Event data carrying the ViewerGroup for Integration's ViewerGroupAdded, ViewerGroupUpdated and
''' ViewerGroupDisabled events.
''' </summary>
Public Class ViewerGroupStatusEventArgs
    Inherits EventArgs

    Private m_ViewerGroup As ViewerGroup

    Public Sub New(ByVal viewergroup As ViewerGroup)
        m_ViewerGroup = viewergroup
    End Sub


    Public ReadOnly Property ViewerGroup() As ViewerGroup
        Get
            Return m_ViewerGroup
        End Get
    End Property
End Class
