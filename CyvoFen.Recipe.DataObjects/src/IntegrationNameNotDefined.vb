''' <summary>
''' Thrown by IntegrationSettings.IntegrationSetting when Name is empty, so no prefixed setting key
''' can be formed.
''' </summary>
Public Class IntegrationNameNotDefined
    Inherits Exception

    Public Sub New(ByVal message As String)
        MyBase.New(message)
    End Sub

    Public Sub New(ByVal message As String, ByVal innerException As SystemException)
        MyBase.New(message, innerException)
    End Sub

End Class
