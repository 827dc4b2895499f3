Imports System.Data.SqlClient

Namespace Global.TorreTo.Data.Authentication

    ''' <summary>
    ''' Who is working: the account in [Security.Users.Accounts] whose UserName is the name of the web
    ''' request's user, else of the thread's principal, else of the process's user. A host may set the
    ''' user itself.
    ''' </summary>
    Public NotInheritable Class Security

        Private Shared s_CurrentUser As NamedObject = Nothing

        Private Sub New()
        End Sub

        ''' <summary>
        ''' The current user. Without a stored account of that name, a user with that name and an empty
        ''' ID. Setting Nothing goes back to the signed-in user.
        ''' </summary>
        Public Shared Property CurrentUser() As NamedObject
            Get
                If s_CurrentUser IsNot Nothing Then Return s_CurrentUser
                Return UserAccount.Find(UserName())
            End Get
            Set(ByVal value As NamedObject)
                s_CurrentUser = value
            End Set
        End Property

        Private Shared Function UserName() As String
            Dim context As System.Web.HttpContext = System.Web.HttpContext.Current
            If context IsNot Nothing AndAlso context.User IsNot Nothing AndAlso context.User.Identity.IsAuthenticated Then
                Return context.User.Identity.Name
            End If
            Dim principal As System.Security.Principal.IPrincipal = System.Threading.Thread.CurrentPrincipal
            If principal IsNot Nothing AndAlso Not String.IsNullOrEmpty(principal.Identity.Name) Then Return principal.Identity.Name
            Return Environment.UserName
        End Function

    End Class

    ''' <summary>
    ''' A row of [Security.Users.Accounts]. Found accounts are kept for the life of the process.
    ''' </summary>
    Public Class UserAccount
        Inherits NamedObject

        Private Shared s_Accounts As New Dictionary(Of String, UserAccount)(StringComparer.OrdinalIgnoreCase)
        Private Shared m_QueryBuilder As QueryBuilder = Nothing

        Public Sub New()
        End Sub

        Public Sub New(ByVal ObjectName As String)
            MyBase.New(ObjectName)
        End Sub

        Friend Shared Function Find(ByVal Name As String) As UserAccount
            SyncLock s_Accounts
                If s_Accounts.ContainsKey(Name) Then Return s_Accounts(Name)
            End SyncLock
            Dim account As New UserAccount(Name) With {.ID = Guid.Empty}
            Dim qb As QueryBuilder = account.QueryBuilder
            qb.AppendWhere("UserName=@UserName")
            Using dt As DataTable = account.Connection.ExecuteDataTable(qb.GetSelectQuery(), New SqlParameter("@UserName", Name))
                If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                    account.Fill(dt.Rows(0))
                    SyncLock s_Accounts
                        s_Accounts(Name) = account
                    End SyncLock
                End If
            End Using
            Return account
        End Function

        Protected Overrides ReadOnly Property BaseQueryBuilder() As QueryBuilder
            Get
                If m_QueryBuilder Is Nothing Then
                    Dim qb As New QueryBuilder(MyBase.BaseQueryBuilder)
                    qb.Table = "Security.Users.Accounts"
                    qb.Schema.Rows.Add("UserId", "ID", ColumnFlags.PrimaryKey)
                    qb.Schema.Rows.Add("UserName", "Name")
                    m_QueryBuilder = qb
                End If
                Return m_QueryBuilder
            End Get
        End Property

    End Class

End Namespace
