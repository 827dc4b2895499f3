Imports System.Data.SqlClient

Namespace ASPNET.StarterKit.Portal

    ''' <summary>
    ''' Desktop module that signs a user in with e-mail and password (forms authentication); shown
    ''' only to users who are not signed in.
    ''' </summary>
    Public Class Signin
        Inherits PortalModuleControl

        Protected email As TextBox
        Protected password As TextBox
        Protected WithEvents SigninBtn As Button
        Protected Message As Label

        Private Sub Page_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
            Visible = Not Request.IsAuthenticated
        End Sub

        Private Sub SigninBtn_Click(ByVal sender As Object, ByVal e As EventArgs) Handles SigninBtn.Click
            Dim users As New UsersDB
            Dim userName As String = users.Login(email.Text.Trim(), PortalSecurity.Encrypt(password.Text))
            If userName = "" Then
                Message.Text = "Login Failed!"
                Return
            End If
            ' Record the sign-in beside the sign-outs that Logoff records (LogInOrOut 0).
            Using cn As New SqlConnection(ConfigurationManager.AppSettings("ConnectionString")), cmd As New SqlCommand("INSERT INTO Portal_UserLog (UserName, LogTime, LogInOrOut) VALUES (@UserName, GETDATE(), 1)", cn)
                cmd.Parameters.AddWithValue("@UserName", userName)
                cn.Open()
                cmd.ExecuteNonQuery()
            End Using
            ' Back to the same page, now signed in.
            FormsAuthentication.SetAuthCookie(userName, False)
            Response.Redirect(Request.RawUrl)
        End Sub

    End Class

End Namespace
