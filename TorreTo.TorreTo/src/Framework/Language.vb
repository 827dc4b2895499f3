Namespace Global.TorreTo.Core

    ''' <summary>
    ''' A language as the core classes see it: the ID of a named language object, which converts to it.
    ''' </summary>
    Public Class Language

        Private m_ID As Guid = Guid.Empty

        Public Sub New(ByVal LanguageID As Guid)
            m_ID = LanguageID
        End Sub

        Public ReadOnly Property ID() As Guid
            Get
                Return m_ID
            End Get
        End Property

        Public Shared Widening Operator CType(ByVal Source As Global.TorreTo.Data.NamedObject) As Language
            If Source Is Nothing Then Return Nothing
            Return New Language(Source.ID)
        End Operator

    End Class

End Namespace
