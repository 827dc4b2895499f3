' Carries a client application's update details: version text, product number, beta and critical
' flags, and a license number. These are plain settable properties with no checks.
' <Serializable()> lets the runtime's formatters copy an instance by its private fields.
Namespace Utilities

    ''' <summary>
    ''' A generical object to store update information.
    ''' </summary>
    ''' <remarks>
    ''' This is used between the TorreTo.Update application to keep and monitor the client application.
    ''' </remarks>
    <Serializable()> Public Class UpdateObject

        ''' <summary>
        ''' Serialization stores fields by name, so renaming any m_App* field stops earlier
        ''' serialized data from filling it.
        ''' </summary>
        Private m_AppVersion As String

        ''' <summary>
        ''' Version is free text that is never parsed or compared here. An unset version stays
        ''' Nothing, while the other fields default to 0 or False.
        ''' </summary>
        Public Property Version() As String
            Get
                Return m_AppVersion
            End Get
            Set(ByVal Value As String)
                m_AppVersion = Value
            End Set

        End Property

        Private m_AppProductID As Integer

        Public Property ProductID() As Integer
            Get
                Return m_AppProductID
            End Get
            Set(ByVal value As Integer)
                m_AppProductID = value
            End Set
        End Property

        Private m_AppBeta As Boolean

        Public Property Beta() As Boolean
            Get
                Return m_AppBeta
            End Get
            Set(ByVal value As Boolean)
                m_AppBeta = value
            End Set
        End Property

        Private m_AppCritical As Boolean

        Public Property Critical() As Boolean
            Get
                Return m_AppCritical
            End Get
            Set(ByVal value As Boolean)
                m_AppCritical = value
            End Set
        End Property

        Private m_AppLicense As Integer

        Public Property License() As Integer
            Get
                Return m_AppLicense
            End Get
            Set(ByVal Value As Integer)
                m_AppLicense = Value
            End Set
        End Property


    End Class
End Namespace
