' Loads a user's org rights into a set of lookup keys, caches loaded users process-wide by name,
' and keeps per-user settings in an XML file named after the user ID. Lookups go through the
' default User property, which CurrentUser and CurrentUserID reach through a throwaway instance:
' it returns a cached user, or creates one, runs Load and stores it in the shared table. Load
' resolves the ID, reads the rights rows, expands them into the keys that HasRight checks, and
' then sets the admin flag. Invalidate clears a cache entry so that the next lookup reloads.
Imports System.Xml
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web
Imports ASPNET.StarterKit.Portal

Partial Public Class PortalUser

	Public Const TABLE_USERRIGHTS As String = "UserOrgRights"

	Private _htRights As New Hashtable
	Private _userID As Integer = 0
	Private _userName As String = ""
	Private _isPortalAdmin As Boolean = False
	Private _userData As DataSet = Nothing

	Public Sub New()

	End Sub

	Public Sub New(ByVal UserName As String)
		Me.UserName = UserName
	End Sub

	''' <summary>
	''' Shared by every instance, so a lookup through any instance sees users loaded by any other;
	''' writes are made under a lock on it.
	''' </summary>
	Private Shared _userTable As New Hashtable
	Private ReadOnly Property UserTable() As Hashtable
		Get
			Return PortalUser._userTable
		End Get
	End Property

	Public Sub ClearUserTable()
		SyncLock PortalUser._userTable
			Me.UserTable.Clear()
		End SyncLock
	End Sub

	Public ReadOnly Property UserData() As DataSet
		Get
			Return _userData
		End Get
	End Property

	Public Shared ReadOnly Property CurrentUserName() As String
		Get
			Try
				Return HttpContext.Current.User.Identity.Name
			Catch
			End Try
			Return ""
		End Get
	End Property

	Private Shared ReadOnly Property CacheKey(ByVal UserName As String) As String
		Get
			' Lower-casing makes lookups case-insensitive, e.g. "Bob" and "BOB" both map to
			' "un:bob".
			Return ("un:" & UserName).ToLower
		End Get
	End Property

	Public ReadOnly Property UserID() As Integer
		Get
			Return _userID
		End Get
	End Property

	Public Property UserName() As String
		Get
			Return _userName
		End Get
		Set(value As String)
			_userName = value
		End Set
	End Property

	Default Public ReadOnly Property User(ByVal UserName As String) As PortalUser
		Get
			' Returns the cached user when its entry is present and not Nothing, otherwise loads
			' and caches a new one. A load failure, such as no matching user row, is swallowed and
			' gives Nothing with nothing cached, while a failed cache write still returns the
			' user.
			If UserName = "" Then Return Nothing
			Dim M As PortalUser
			Try
				M = Me.UserTable(CacheKey(UserName))
				If Not IsNothing(M) Then Return M
			Catch ex As Exception
				Dim safety As Boolean = True
			End Try
			Try
				M = New PortalUser(UserName)
				M.Load()
				Try
					SyncLock PortalUser._userTable
						Me.UserTable(CacheKey(UserName)) = M
					End SyncLock
				Catch ex As Exception

				End Try
				Return M
			Catch ex As Exception
			End Try
			Return Nothing
		End Get
	End Property

	Public Shared Sub Invalidate(ByVal UserName As String)
		Dim U As New PortalUser(UserName)
		U.Invalidate()
	End Sub

	Public Sub Invalidate()
		SyncLock PortalUser._userTable
			' Sets the entry to Nothing instead of removing it; User treats Nothing as a miss, so
			' the next lookup reloads from the database.
			Me.UserTable(CacheKey(UserName)) = Nothing
		End SyncLock
	End Sub

	Private Sub Load()
		' A new instance has ID 0, so the ID is looked up by name here; if no row comes back,
		' Rows(0) throws.
		If _userID = 0 Then
			Dim uData As New UsersDB
			Dim dtUser As DataTable
			dtUser = uData.GetSingleUser(UserName)
			_userID = dtUser.Rows(0).Item("UserID")
		End If
		Dim ds As New DataSet
		Dim dbConn As New SqlConnection(NetSetting("ConnectionString"))
		DataUtil.AddTable(ds, TABLE_USERRIGHTS, "select * from ViewAllUserRightsInfo where UserID=" & _userID, dbConn, True)
		Dim dr As DataRow
		' Each row adds four keys, with 0 standing for any org or any right: type 2, org 5, right
		' 7 adds (2,5,7), (2,0,7), (2,5,0) and (2,0,0). Hashtable.Add throws on an existing key,
		' and that exception is caught, so keys repeated across rows are kept once.
		For Each dr In ds.Tables(TABLE_USERRIGHTS).Rows
			Dim orgTypeID As Integer = dr.Item("OrgTypeID")
			Dim orgID As Integer = dr.Item("OrgID")
			Dim rightID As Integer = dr.Item("OrgRightID")
			Dim Right As OrgRight = New OrgRight(orgTypeID, orgID, rightID)
			Try
				_htRights.Add(Right.RightString, Right)
			Catch ex As Exception
			End Try
			' Also assign this to the 'all other entities'
			Right = New OrgRight(orgTypeID, 0, rightID)
			Try
				_htRights.Add(Right.RightString, Right)
			Catch ex As Exception
			End Try

			' Also assign this to the 'all other entities'
			Right = New OrgRight(orgTypeID, orgID, 0)
			Try
				_htRights.Add(Right.RightString, Right)
			Catch ex As Exception
			End Try

			' Also assign to all orgs
			Right = New OrgRight(orgTypeID, 0, 0)
			Try
				_htRights.Add(Right.RightString, Right)
			Catch ex As Exception
			End Try
		Next
		_userData = ds
		' Set Portal Admin
		Dim fullRights As String
		fullRights = NetSetting("PortalAdminRights")		' This is how we define the Portal ADmin
		' Must run after the rights loop because HasRight reads _htRights; a user named admin in
		' any letter case is portal admin without holding the configured right.
		_isPortalAdmin = (LCase(_userName) = "admin") Or (Me.HasRight(fullRights))
	End Sub

	Public ReadOnly Property UserRightsTable() As DataTable
		Get
			Try
				Return Me.UserData.Tables(TABLE_USERRIGHTS)
			Catch ex As Exception
			End Try
			Return Nothing
		End Get
	End Property
	Public ReadOnly Property HasRight(ByVal RightsCode As String) As Boolean
		Get
			' The three keywords bypass the table: none and authenticated give True, and
			' unauthenticated gives False; other codes are looked up in lower case.
			RightsCode = LCase(RightsCode)
			If RightsCode = "none" Then Return True
			If RightsCode = "authenticated" Then Return True
			If RightsCode = "unauthenticated" Then Return False
			Try
				Dim r As OrgRight
				r = _htRights(RightsCode)
				If Not IsNothing(r) Then
					Return True
				End If
			Catch ex As Exception
			End Try
			Return False
		End Get
	End Property

	Public ReadOnly Property HasRight(ByVal OrgTypeID As Integer, ByVal OrgID As Integer, ByVal RightID As Integer) As Boolean
		Get
			' Builds the same key form that Load stores, so asking with OrgID 0 is true when the
			' user holds the right on any org of that type.
			Dim R As OrgRight = New OrgRight(OrgTypeID, OrgID, RightID)
			Try
				Return Me.HasRight(R.RightString)
			Catch ex As Exception

			End Try
			Return False
		End Get
	End Property

	Public Shared ReadOnly Property CurrentUser() As PortalUser
		Get
			' The instance only gives access to the default property, and the shared table is what
			' gets searched; the result is Nothing when there is no request user or loading fails,
			' and CurrentUserID then gives 0.
			Dim U As New PortalUser
			Return U.User(PortalUser.CurrentUserName)
		End Get
	End Property

	Public Shared ReadOnly Property CurrentUserID() As Integer
		Get
			Dim U As New PortalUser
			U = U.User(PortalUser.CurrentUserName)
			If IsNothing(U) Then Return 0
			Return U.UserID
		End Get
	End Property

	Public ReadOnly Property IsPortalAdmin() As Boolean
		Get
			Return _isPortalAdmin
		End Get
	End Property

	Public Sub SaveUserSettings(ByVal Settings As XMLDocumentEx)
		Settings.SaveEx(UserSettingsFile, Nothing)
		' Reloads from disk after saving so that the cached document matches the file.
		Dim X As XMLDocumentEx = Me.GetUserSettings(True)
	End Sub

	Private _userSettings As XMLDocumentEx
	Public ReadOnly Property GetUserSettings(Optional ByVal Refresh As Boolean = False) As XMLDocumentEx
		Get

			If Not Refresh And Not IsNothing(_userSettings) Then Return _userSettings
			Dim Settings As New XMLDocumentEx("", "")
			If Settings.LoadEx(UserSettingsFile, Nothing) Then
				_userSettings = Settings
			Else
				' A missing or unreadable file is replaced with an empty root, which is saved and
				' kept; reading the file back here would repeat without end when it can't be written.
				Settings = New XMLDocumentEx("<UserSettings/>", "")
				Settings.SaveEx(UserSettingsFile, Nothing)
				_userSettings = Settings
			End If
			Return _userSettings
		End Get
	End Property

	Public ReadOnly Property UserSettingsFile() As String
		Get
			' For user ID 42 this is the config directory plus \UserSettings\42.config; an
			' instance that was never loaded has ID 0.
			Return modUtil.ConfigDir & "\UserSettings\" & Me.UserID & ".config"
		End Get
	End Property

	Public Property UserSetting(ByVal SettingName As String, ByVal ModuleID As Integer) As String
		Get
			' Folds the module into the key, e.g. setting Color for module 5 becomes Mod:5:Color,
			' which the single-name version then lower-cases to mod:5:color.
			Return Me.UserSetting("Mod:" & ModuleID & ":" & SettingName)
		End Get
		Set(ByVal Value As String)
			Me.UserSetting("Mod:" & ModuleID & ":" & SettingName) = Value
		End Set
	End Property

	' Access a user Specific setting.
	Public Property UserSetting(ByVal SettingName As String) As String
		Get
			SettingName = LCase(Trim(SettingName))
			Dim nd As XmlNode
			Dim X As XMLDocumentEx = Me.GetUserSettings(False)
			' Names are trimmed and lower-cased before matching, so callers' casing doesn't
			' matter; a missing node reads as an empty string.
			nd = X.GetNode(X.GetRootNode, "UserSetting[@Name='" & SettingName & "']", False)
			If IsNothing(nd) Then Return ""
			Return X(nd, "Value")
		End Get
		Set(ByVal Value As String)
			SettingName = LCase(Trim(SettingName))
			Dim X As XMLDocumentEx = Me.GetUserSettings(False)
			' Creates the node on the first write, and each write saves the whole file.
			X(X.GetNodeOrCreate(X.GetRootNode, "UserSetting", "Name", SettingName), "Value") = Value
			Me.SaveUserSettings(X)
		End Set
	End Property
End Class
