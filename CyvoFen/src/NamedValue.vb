''' <summary>
''' Pairs a name with a value of any type; ToString returns the name, so controls that list these
''' objects show the name. The public fields and the properties use the same storage.
''' </summary>
Public Class NamedValue
    Public m_name As String
    Public m_value As Object

    Sub New()
        MyBase.New()
    End Sub

    Sub New(ByVal Name As String, ByVal Value As Object)
        MyBase.New()

        Me.Name = Name
        Me.Value = Value
    End Sub

    Public Overrides Function ToString() As String
        Return Me.Name
    End Function

    Property Name() As String
        Get
            Return m_name
        End Get
        Set(ByVal Value As String)
            m_name = Value
        End Set
    End Property

    Property Value() As Object
        Get
            Return m_value
        End Get
        Set(ByVal Value As Object)
            m_value = Value
        End Set
    End Property
End Class
