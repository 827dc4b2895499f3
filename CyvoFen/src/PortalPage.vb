' Base page that gathers extra markup and script from derived pages and writes them out at
' pre-render. Derived pages fill PreBodyContent, PostBodyContent and the two script buffers, and
' Page_PreRender copies them into Literal controls with the IDs PreBody and PostBody. The
' post-body control gets the script after the post-body markup. PreInit, PreLoad and PostLoad are
' overridable hooks called from the Init and Load handlers.
Option Strict Off
Imports System
Imports System.Data.SqlClient
Imports System.ComponentModel
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.Page
Imports System.Web.UI.WebControls

Public Class PortalPage

	Inherits System.Web.UI.Page

	''' <summary>
	''' AddDlgHelper looks for this exact text, and the literal it inserts must stay identical to it
	''' or the duplicate check stops matching.
	''' </summary>
	Public Const DLG_HELPER As String = "<OBJECT id='dlgHelper' height='0px' width='0px' classid='clsid:3050f819-98b5-11cf-bb82-00aa00bdce0b'></OBJECT>"

	Private m_postBodyContent As String = ""
	Private m_preBodyContent As String = ""
	Private m_pageScript As String = ""
	Private m_javaScript As String = ""

	''' <summary>
	''' Hides the page's PreInit member, and when called from Page_Init it raises the base PreInit
	''' event inside the Init stage; an override that wants that event raised must call
	''' MyBase.PreInit.
	''' </summary>
	Public Overridable Shadows Sub PreInit()
		MyBase.OnPreInit(EventArgs.Empty)
	End Sub

	Public Overridable Shadows Sub PreLoad()
		MyBase.OnPreLoad(EventArgs.Empty)
	End Sub

	Public Overridable Sub PostLoad()

	End Sub

	Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
		Me.PreInit()
	End Sub

	Public Property PreBodyContent() As String
		Get
			Return m_preBodyContent
		End Get
		Set(ByVal Value As String)
			m_preBodyContent = Value
		End Set
	End Property

	Public Property PostBodyContent() As String
		Get
			Return m_postBodyContent
		End Get
		Set(ByVal Value As String)
			m_postBodyContent = Value
		End Set
	End Property

	Private Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
		PreLoad()
		PostLoad()
	End Sub

	Private Sub Page_UnLoad(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Unload

	End Sub


	Public Function IsAuthenticated() As Boolean
		IsAuthenticated = Context.User.Identity.IsAuthenticated
	End Function

	Public Sub AddDlgHelper()
		If InStr(PreBodyContent, DLG_HELPER) < 1 Then
			' Skips the insert when the markup is already present, so repeated calls add it once;
			' the markup goes after any existing content.
			PreBodyContent = vbCrLf & PreBodyContent & "<OBJECT id='dlgHelper' height='0px' width='0px' classid='clsid:3050f819-98b5-11cf-bb82-00aa00bdce0b'></OBJECT>" & vbCrLf
		End If
	End Sub

	Public Sub ExpirePage()
		Response.Cache.SetExpires(DateTime.Now.AddSeconds(0))
		Response.Cache.SetCacheability(HttpCacheability.NoCache)
		Response.Cache.SetValidUntilExpires(False)
	End Sub

	Public ReadOnly Property PageScript() As String
		Get
			Dim theScript As String = ""
			If m_javaScript <> "" Then
				' Add the <script>
				theScript += "<script language='javascript'>" & vbCrLf
				theScript += m_javaScript
				theScript += "</script>" & vbCrLf
			End If
			' All AddJavaScript text shares one script element, and AddScriptBlock text follows it
			' unwrapped; e.g. AddJavaScript("a()") gives the script tags around "a()" plus a line
			' break, then any raw blocks.
			Return theScript + m_pageScript
		End Get
	End Property

	Public Sub AddJavaScript(ByVal theScript As String)
		' Must contain valid java script
		m_javaScript += theScript + vbCrLf
	End Sub
	Public Sub AddScriptBlock(ByVal theScript As String)
		m_pageScript += theScript + vbCrLf
	End Sub

	Private Sub Page_PreRender(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.PreRender
		' We can add page content at the body of the page by added literal
		' controls with ID of PreBody and PostBody

		Try
			' A missing control makes FindControl return Nothing, and a control of another type
			' fails the cast; either exception is caught, so the content is dropped without error.
			CType(Me.FindControl("PreBody"), Literal).Text = PreBodyContent
		Catch ex As Exception
			' Probably missing PreBody!
		End Try
		Try
			Dim str As String = PostBodyContent
			If PageScript <> "" Then
				str += PageScript
			End If
			CType(Me.FindControl("PostBody"), Literal).Text = str
		Catch ex As Exception
			' Probably missing PostBody!
		End Try
	End Sub

End Class
