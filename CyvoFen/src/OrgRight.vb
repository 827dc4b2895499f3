''' <summary>
''' Represents one right as three integers written OrgTypeID:OrgID:RightID. The string constructor
''' lowercases its input and maps keywords first: none, all and everyone become -2:0:0, auth and
''' authenticated become -3:0:0, and unauth and unauthenticated become -4:0:0. It then splits on
''' colons and converts the first three parts; fewer than three parts, or a part that will not
''' convert, throws Invalid rights code, and any extra parts are ignored. For example, auth yields
''' OrgTypeID -3 with OrgID and RightID 0. RightString and ToString rebuild the colon form, and the
''' name properties look up each ID through modUtil.
''' </summary>
Public Class OrgRight

    Public Const RIGHT_EVERYONE As Integer = -2
    Public Const RIGHT_AUTHENTICATED As Integer = -3
    Public Const RIGHT_UNAUTHENTICATED As Integer = -4

#Region "Properties"

    Public OrgTypeID As Integer
    Public OrgID As Integer
    Public RightID As Integer
#End Region

#Region "Constructors"
    Sub New()

    End Sub
    Sub New(ByVal OrgTypeID As Integer, ByVal OrgId As Integer, ByVal RightID As Integer)
        Me.New()
        Me.OrgTypeID = OrgTypeID
        Me.OrgID = OrgId
        Me.RightID = RightID

    End Sub
    Public Shared Function RightString_Everyone() As String
        Return RIGHT_EVERYONE & ":0:0"
    End Function
    Public Shared Function RightString_Authenticated() As String
        Return RIGHT_AUTHENTICATED & ":0:0"
    End Function
    Public Shared Function RightString_Unauthenticated() As String
        Return RIGHT_UNAUTHENTICATED & ":0:0"
    End Function
    Public Sub New(ByVal RightString As String)
        RightString = LCase(RightString)
        Select Case RightString
            Case "none", "all", "everyone"
                RightString = RightString_Everyone()
            Case "auth", "authenticated"
                RightString = RightString_Authenticated()
            Case "unauth", "unauthenticated"
                RightString = RightString_Unauthenticated()
        End Select
        Dim vt() As String = Split(RightString, ":")
        Try
            Me.OrgTypeID = vt(0)
            Me.OrgID = vt(1)
            Me.RightID = vt(2)
        Catch ex As Exception
            Throw New Exception("Invalid rights code")
        End Try
    End Sub

#End Region

#Region "String conversions"
    Public ReadOnly Property RightString() As String
        Get
            Return OrgTypeID & ":" & OrgID & ":" & RightID
        End Get
    End Property
    Public Overrides Function ToString() As String
        Return Me.RightString
    End Function
    ReadOnly Property OrgTypeName() As String
        Get
            Return modUtil.OrgTypeName(Me.OrgTypeID)
        End Get
    End Property
    ReadOnly Property OrgName() As String
        Get
            Return modUtil.OrgName(Me.OrgID)
        End Get
    End Property
    ReadOnly Property RightName() As String
        Get
            Return modUtil.OrgRightName(Me.RightID)
        End Get
    End Property


#End Region

End Class
