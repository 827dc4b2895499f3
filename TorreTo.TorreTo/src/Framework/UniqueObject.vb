Namespace Global.TorreTo.Data

    ''' <summary>
    ''' A data object identified by a Guid, which a new object has from its creation, so that what
    ''' refers to it can take its ID before it is saved. IsNew tells whether it has been stored.
    ''' </summary>
    Public Class UniqueObject
        Inherits DataObject

        Private m_ID As Guid = Guid.NewGuid()
        Private m_EnableObjectSecurity As Boolean = False
        Private m_Rights As New Dictionary(Of String, String())(StringComparer.OrdinalIgnoreCase)

        Public Sub New()
        End Sub

        ''' <summary>
        ''' Sets the ID only; loading is left to the subclass.
        ''' </summary>
        Public Sub New(ByVal ObjectID As Guid)
            m_ID = ObjectID
        End Sub

        Public Property ID() As Guid
            Get
                Return m_ID
            End Get
            Friend Set(ByVal value As Guid)
                m_ID = value
            End Set
        End Property

        ''' <summary>
        ''' Whether the object registers rights (see AddRights).
        ''' </summary>
        Public Property EnableObjectSecurity() As Boolean
            Get
                Return m_EnableObjectSecurity
            End Get
            Set(ByVal value As Boolean)
                m_EnableObjectSecurity = value
            End Set
        End Property

        ''' <summary>
        ''' Registers the rights of the object; subclasses add theirs with AddRight.
        ''' </summary>
        Public Overridable Sub AddRights()
        End Sub

        ''' <summary>
        ''' Registers a named right (title and description) of this object while object security is on.
        ''' </summary>
        Protected Sub AddRight(ByVal RightKey As String, ByVal Title As String, ByVal Description As String)
            If m_EnableObjectSecurity Then m_Rights(RightKey) = New String() {Title, Description}
        End Sub

        Public Overrides Function DumpObject(Optional ByVal Indent As Integer = 0) As String
            Return MyBase.DumpObject(Indent) & New String(" "c, Math.Max(Indent, 0)) & "ID: " & m_ID.ToString() & Environment.NewLine
        End Function

    End Class

End Namespace
