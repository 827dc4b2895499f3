Imports System.Security.Cryptography

Namespace ASPNET.StarterKit.Portal

    ''' <summary>
    ''' Role and rights checks for the current request's user, and the password hash.
    ''' </summary>
    Public Class PortalSecurity

        Public Shared Function IsInRole(ByVal role As String) As Boolean
            Return HttpContext.Current.User.IsInRole(role)
        End Function

        ''' <summary>
        ''' True when the user is in one of the roles ("Admins;Sales;"); "All Users" is everyone.
        ''' </summary>
        Public Shared Function IsInRoles(ByVal roles As String) As Boolean
            For Each role As String In DBStr(roles).Split(";"c)
                If role <> "" AndAlso (role = "All Users" OrElse IsInRole(role)) Then Return True
            Next
            Return False
        End Function

        ''' <summary>
        ''' True when the user holds one of the organisation rights ("type:org:right;..."):
        ''' everyone, the signed-in, the anonymous, or a right the user has in an organisation.
        ''' </summary>
        Public Shared Function HasRights(ByVal accessRights As String) As Boolean
            Dim signedIn As Boolean = HttpContext.Current.Request.IsAuthenticated
            Dim rights As OrgRights
            Try
                rights = New OrgRights(DBStr(accessRights))
            Catch ex As Exception
                Return False
            End Try
            For Each right As OrgRight In rights.Rights
                Select Case right.OrgTypeID
                    Case OrgRight.RIGHT_EVERYONE
                        Return True
                    Case OrgRight.RIGHT_AUTHENTICATED
                        If signedIn Then Return True
                    Case OrgRight.RIGHT_UNAUTHENTICATED
                        If Not signedIn Then Return True
                    Case Else
                        If signedIn Then
                            Dim user As PortalUser = PortalUser.CurrentUser
                            If Not IsNothing(user) AndAlso user.HasRight(right.RightString) Then Return True
                        End If
                End Select
            Next
            Return False
        End Function

        ''' <summary>
        ''' True when the user is in one of the module's edit roles.
        ''' </summary>
        Public Shared Function HasEditPermissions(ByVal moduleId As Integer) As Boolean
            Dim modules As DataTable = PortalData.GetTable("select AuthorizedEditRoles from Modules where ModuleID = @ModuleID", "@ModuleID", moduleId)
            Return modules.Rows.Count > 0 AndAlso IsInRoles(DBStr(modules.Rows(0)("AuthorizedEditRoles")))
        End Function

        ''' <summary>
        ''' The password as it is stored: its SHA-256 hash in hexadecimal.
        ''' </summary>
        Public Shared Function Encrypt(ByVal password As String) As String
            Using sha As SHA256 = SHA256.Create()
                Return BitConverter.ToString(sha.ComputeHash(Encoding.UTF8.GetBytes(DBStr(password)))).Replace("-", "")
            End Using
        End Function

    End Class

    ''' <summary>
    ''' The portal's users. A user's name is the e-mail address it signs in with.
    ''' </summary>
    Public Class UsersDB

        ''' <summary>
        ''' The user's name when e-mail and (encrypted) password match a user, else "".
        ''' </summary>
        Public Function Login(ByVal email As String, ByVal password As String) As String
            Return DBStr(PortalData.Scalar("select Email from Users where Email = @Email and Password = @Password", "@Email", email, "@Password", password))
        End Function

        ''' <summary>
        ''' Columns UserID, Name, Email.
        ''' </summary>
        Public Function GetSingleUser(ByVal userName As String) As DataTable
            Return PortalData.GetTable("select UserID, Name, Email from Users where Email = @Email", "@Email", userName)
        End Function

        Public Function GetRoles(ByVal userName As String) As String()
            Dim roles As New ArrayList
            For Each row As DataRow In GetRolesByUser(userName).Rows
                roles.Add(DBStr(row("RoleName")))
            Next
            Return CType(roles.ToArray(GetType(String)), String())
        End Function

        ''' <summary>
        ''' Columns RoleID, RoleName.
        ''' </summary>
        Public Function GetRolesByUser(ByVal userName As String) As DataTable
            Return PortalData.GetTable("select r.RoleID, r.RoleName from Roles r inner join UserRoles ur on ur.RoleID = r.RoleID inner join Users u on u.UserID = ur.UserID where u.Email = @Email order by r.RoleName", "@Email", userName)
        End Function

        ''' <summary>
        ''' The new user's id, or -1 when the e-mail is taken.
        ''' </summary>
        Public Function AddUser(ByVal fullName As String, ByVal email As String, ByVal password As String) As Integer
            If GetSingleUser(email).Rows.Count > 0 Then Return -1
            Return CInt(PortalData.Scalar("insert into Users (Name, Email, Password) values (@Name, @Email, @Password); select SCOPE_IDENTITY()", "@Name", fullName, "@Email", email, "@Password", password))
        End Function

        Public Sub UpdateUser(ByVal userId As Integer, ByVal email As String, ByVal password As String, ByVal fullName As String)
            PortalData.Execute("update Users set Email = @Email, Password = @Password, Name = @Name where UserID = @UserID", "@UserID", userId, "@Email", email, "@Password", password, "@Name", fullName)
        End Sub

    End Class

    ''' <summary>
    ''' The portal's roles and who holds them.
    ''' </summary>
    Public Class RolesDB

        ''' <summary>
        ''' Columns RoleID, RoleName.
        ''' </summary>
        Public Function GetPortalRoles(ByVal portalId As Integer) As DataTable
            Return PortalData.GetTable("select RoleID, RoleName from Roles where PortalID = @PortalID order by RoleName", "@PortalID", portalId)
        End Function

        Public Sub AddUserRole(ByVal roleId As Integer, ByVal userId As Integer)
            PortalData.Execute("insert into UserRoles (UserID, RoleID) select @UserID, @RoleID where not exists (select * from UserRoles where UserID = @UserID and RoleID = @RoleID)", "@UserID", userId, "@RoleID", roleId)
        End Sub

        Public Sub DeleteUserRole(ByVal roleId As Integer, ByVal userId As Integer)
            PortalData.Execute("delete from UserRoles where UserID = @UserID and RoleID = @RoleID", "@UserID", userId, "@RoleID", roleId)
        End Sub

    End Class

End Namespace
