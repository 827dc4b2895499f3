' Holds one recipe's identifiers and loads its details lazily as a multi-table DataSet from a
' stored procedure, then reads single fields from it by table, column and row. RecipeDataType
' values are table positions, so their order must match the order of the procedure's result sets.
' GetValue calls RefreshData, which queries only while no DataSet is set. GetSettingValue and
' RecipeTable read m_RecipeData directly, so data must be loaded or assigned first. All database
' access goes through GetData and the "Recipe" connection string.
Imports System.Collections.Generic
Imports System.Data
Imports System.Data.SqlClient
Imports System.Drawing.Imaging

Public Class RecipeItem
	''' <summary>
	''' Cached result; setting RecipeData to Nothing makes the next GetValue reload with the current
	''' ids, and assigning a DataSet skips the query.
	''' </summary>
	Private m_RecipeData As DataSet
	Public Property RecipeData() As DataSet
		Get
			Return m_RecipeData
		End Get
		Set(ByVal value As DataSet)
			m_RecipeData = value
		End Set
	End Property
	Private m_RecipeId As Guid
	Public Property RecipeId() As Guid
		Get
			Return m_RecipeId
		End Get
		Set(ByVal value As Guid)
			m_RecipeId = value
		End Set
	End Property

	Private m_GroupId As Guid
	Public Property GroupId() As Guid
		Get
			Return m_GroupId
		End Get
		Set(ByVal value As Guid)
			m_GroupId = value
		End Set
	End Property

	Private m_LanguageId As Guid
	Public Property LanguageId() As Guid
		Get
			Return m_LanguageId
		End Get
		Set(ByVal value As Guid)
			m_LanguageId = value
		End Set
	End Property

	Public Sub New()

	End Sub

	''' <summary>
	''' Only stores the ids; no query runs until a value is requested.
	''' </summary>
	Public Sub New(ByVal RecipeID As Guid, ByVal GroupID As Guid, ByVal LanguageID As Guid)
		Me.m_RecipeId = RecipeID
		Me.m_GroupId = GroupID
		Me.m_LanguageId = LanguageID
	End Sub

	''' <summary>
	''' The table index is the enum's integer value, so Steps (5) reads Tables(5).
	''' </summary>
	Friend Function RecipeTable(ByVal Datatype As RecipeDataType) As DataTable
		Return m_RecipeData.Tables(CInt(Datatype))
	End Function

	Friend Function GetTitle(ByVal TitleName As String) As String
		Return Me.GetValue(RecipeDataType.Titles, TitleName, 0)
	End Function

	''' <summary>
	''' Returns an empty string when the data, table or row is absent or the field is DBNull. With 3
	''' rows, RowIndex 3 fails the check because 2 &gt;= 3 is false.
	''' </summary>
	Friend Function GetValue(ByVal type As RecipeDataType, ByVal FieldName As String, Optional ByVal RowIndex As Integer = 0) As String
		Dim FieldValue As String = String.Empty
		Me.RefreshData()
		If m_RecipeData IsNot Nothing Then
			If RecipeTable(type) IsNot Nothing AndAlso RecipeTable(type).Rows.Count > 0 AndAlso RecipeTable(type).Rows.Count - 1 >= RowIndex Then
				If (RecipeTable(type).Rows(RowIndex)(FieldName) IsNot DBNull.Value) Then
					FieldValue = RecipeTable(type).Rows(RowIndex)(FieldName).ToString()
				End If
			End If
		End If
		Return FieldValue
	End Function

	Friend Sub RefreshData()
		If m_RecipeData Is Nothing Then
			m_RecipeData = GetRecipeData(m_RecipeId, m_GroupId, m_LanguageId)
		End If
	End Sub

	Friend Function GetSettingValue(ByVal SettingName As String) As String
		Dim SettingValue As String = String.Empty
		' Doubling quotes keeps the filter literal intact: "chef's note" becomes 'chef''s note'. A
		' value is returned only when exactly one row matches; zero or several matches give an
		' empty string.
		Dim DRS As DataRow() = m_RecipeData.Tables(0).Select(String.Format("SettingName='{0}'", Replace(SettingName, "'", "''")))
		If DRS.Length = 1 Then
			SettingValue = DRS(0)("SettingValue").ToString()
		End If
		Return SettingValue
	End Function

	''' <summary>
	''' Performs the same lookup on any table that has SettingName and SettingValue columns.
	''' </summary>
	Public Shared Function GetSettingValue(ByVal table As DataTable, ByVal SettingName As String) As String
		Dim SettingValue As String = String.Empty
		Dim DRS As DataRow() = table.Select(String.Format("SettingName='{0}'", Replace(SettingName, "'", "''")))
		If DRS.Length = 1 Then
			SettingValue = DRS(0)("SettingValue").ToString()
		End If
		Return SettingValue
	End Function
	Public Enum RecipeDataType
		RecipeSettings
		Titles
		Headers
		ColumnHeaders
		Notes
		Steps
		Ingredients
		IngredientColumns
		Procedures
		Utensils
		Variations
		Images
		ImageNotes
		Languages
		''' <summary>
		''' This alias has the same value as ColumnHeaders (3), so both names read the same table.
		''' </summary>
		Variables = ColumnHeaders
	End Enum

	Public Shared Function GetRecipeData(ByVal recipeID As Guid, ByVal groupID As Guid, ByVal languageID As Guid) As DataSet
		Dim sqlParams As New List(Of SqlParameter)()
		sqlParams.Add(New SqlParameter("@recipeID", recipeID))

		' An empty group or language id leaves the parameter out instead of sending an empty Guid.
		If (groupID <> Guid.Empty) Then
			sqlParams.Add(New SqlParameter("@groupID", groupID))
		End If

		If (languageID <> Guid.Empty) Then
			sqlParams.Add(New SqlParameter("@languageID", languageID))
		End If

		Return GetData("[Recipe.GetRecipeDetail]", sqlParams)
	End Function

	'to be depricated
	Public Shared Function GetImageData(ByVal imageID As Guid) As DataSet
		Dim sqlParams As New List(Of SqlParameter)()
		sqlParams.Add(New SqlParameter("@imageID", imageID))

		Return GetData("[Recipe.GetRecipeImages]", sqlParams)
	End Function

	''' <summary>
	''' Sets RecipeId and LanguageId only when the lookup returns exactly one table with one row;
	''' otherwise the ids stay as they were. GroupId and any already loaded DataSet are left
	''' untouched.
	''' </summary>
	Public Sub GetRecipeFromExternalCodes(ByVal serverCode As Integer, ByVal recipeCode As String)
		Dim sqlParams As New List(Of SqlParameter)()
		sqlParams.Add(New SqlParameter("@ServerId", serverCode))
		sqlParams.Add(New SqlParameter("@ExternalCode", recipeCode))

		Dim DS As DataSet = GetData("[Recipe.GetRecipeByExternalCodes]", sqlParams)
		If DS.Tables.Count = 1 AndAlso DS.Tables(0).Rows.Count = 1 Then
			Me.RecipeId = New Guid(DS.Tables(0).Rows(0)("RecipeId").ToString())
			Me.LanguageId = New Guid(DS.Tables(0).Rows(0)("LanguageId").ToString())
		End If
	End Sub


	''' <summary>
	''' Each call uses its own connection, which Fill opens for the call, with a 90-second command
	''' timeout. The Finally block closes and disposes the connection and command whether or not
	''' filling succeeds. Each result set becomes one table in the returned DataSet.
	''' </summary>
	Public Shared Function GetData(ByVal sprocName As String, ByVal sqlParams As List(Of SqlParameter)) As DataSet
		Dim ds As DataSet = Nothing
		Dim cmd As SqlCommand = New SqlCommand(sprocName, New SqlConnection(System.Configuration.ConfigurationManager.ConnectionStrings("Recipe").ConnectionString))
		cmd.CommandType = CommandType.StoredProcedure
		cmd.CommandTimeout = 90
		cmd.Parameters.AddRange(sqlParams.ToArray())
		Dim da As SqlDataAdapter = New SqlDataAdapter(cmd)
		ds = New DataSet()
		Try
			da.Fill(ds)
		Catch ex As System.Exception
			Throw ex
		Finally
			If cmd IsNot Nothing Then
				cmd.Connection.Close()
				cmd.Connection.Dispose()
				cmd.Dispose()
			End If
		End Try
		Return ds

	End Function
End Class
