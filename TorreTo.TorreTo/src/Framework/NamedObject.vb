Namespace Global.TorreTo.Data

    ''' <summary>
    ''' A unique object with a name.
    ''' </summary>
    Public Class NamedObject
        Inherits UniqueObject

        ''' <summary>
        ''' Adds a name to a unique object. The name starts empty, or as given by the string
        ''' constructor, and the object's dump shows it. Copy runs the base copy first, then takes
        ''' the source's name only when asked.
        ''' </summary>
        Private m_Name As String = String.Empty

        Public Sub New()
        End Sub

        Public Sub New(ByVal ObjectID As Guid)
            MyBase.New(ObjectID)
        End Sub

        ''' <summary>
        ''' The base's parameterless constructor runs implicitly, so only the name is set here.
        ''' </summary>
        Public Sub New(ByVal ObjectName As String)
            m_Name = ObjectName
        End Sub

        Public Property Name() As String
            Get
                Return m_Name
            End Get
            Set(ByVal value As String)
                m_Name = value
            End Set
        End Property

        ''' <summary>
        ''' Copies the source's values; its name only with CopyName.
        ''' </summary>
        Public Overloads Sub Copy(ByVal Source As NamedObject, ByVal CopyAll As Boolean, ByVal CopyName As Boolean)
            MyBase.Copy(Source, CopyAll)
            ' A Nothing source leaves the name unchanged, but the base copy is still called with
            ' it first.
            If CopyName AndAlso Source IsNot Nothing Then Name = Source.Name
        End Sub

        Public Overrides Function DumpObject(Optional ByVal Indent As Integer = 0) As String
            ' Example: Indent 2 and name Salt append "  Name: Salt" after the base dump's line.
            Return MyBase.DumpObject(Indent) & New String(" "c, Math.Max(Indent, 0)) & "Name: " & m_Name & Environment.NewLine
        End Function

    End Class

End Namespace
