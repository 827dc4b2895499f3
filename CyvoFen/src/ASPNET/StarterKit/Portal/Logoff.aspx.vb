Imports System.Web
Imports System.Web.Security
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports ASPNET.StarterKit.Portal
Imports System.Configuration
Imports System.Data.SqlTypes
Imports System.Data.SqlClient
Namespace ASPNET.StarterKit.Portal
	Public Class Logoff
		Inherits System.Web.UI.Page
		#Region " Web Form Designer Generated Code "

		<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

		Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
			'CODEGEN: This method call is required by the Web Form Designer
			'Do not modify it using the code editor.
			InitializeComponent()
		End Sub

		#End Region

		Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
			System.Web.Security.FormsAuthentication.SignOut
			Response.Cookies("NSportalroles").Value = Nothing
			Response.Cookies("NSportalroles").Path = "/"
			' The past expiry date makes the browser delete the role cookie, and the path has to
			' match the one the cookie was set with.
			Response.Cookies("NSportalroles").Expires = New DateTime(1999, 10, 12)
         'Record the fact that the user logged off in the web log database
			Dim strConnection As String = ConfigurationManager.AppSettings("ConnectionString")
			Dim cnWebLog As New SqlConnection(strConnection)
			Try
			cnWebLog.Open()
			Dim strLogUpdate As String = "INSERT INTO Portal_UserLog (UserName, LogTime, LogInOrOut)"
			strLogUpdate += " VALUES ( @UserName, " & _
					" CONVERT(DATETIME, GETDATE(), 109), 0)"
			Dim objCmd As New SqlCommand(strLogUpdate, cnWebLog)
			' User still holds the signed-in name for this request, because SignOut only removes
			' the ticket cookie.
			objCmd.Parameters.AddWithValue("@UserName", User.Identity.Name)
			objCmd.ExecuteNonQuery()
			'Delete all log entries older than 90 days
			objCmd.CommandText = "DELETE FROM Portal_UserLog WHERE LogTime < (DATEADD(day, -90, GETDATE()))"
			' This purge covers every user's rows, not just this user's, and runs on each logoff.
			objCmd.ExecuteNonQuery()
			objCmd.Dispose()
			Finally
			cnWebLog.Close()
			End Try
			' Redirect ends the response, so it has to come after the connection is closed.
			Response.Redirect([Global].GetApplicationPath(Request) & "/")
		End Sub

	End Class
End Namespace
