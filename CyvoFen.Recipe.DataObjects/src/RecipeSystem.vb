' Represents one recipe system record and the data hung under it: settings, languages, viewer
' groups, recipe groups, recipes and recipe integration codes, all stored in SQL tables keyed by
' SystemId. Each child list stays unset until its property is first read; the property then calls
' the matching Load method, which replaces the list and queries only when the system is not new.
' The typed settings properties keep their values as strings in the Settings list, parse them on
' read, and fall back to fixed defaults when the entry is missing. Save and SaveAssociatedObjects
' write the system row, rights, settings, child lists and integrations. The overridden Delete
' removes the child lists before the base delete. Shared fields cache the list of all systems, the
' image list and the query builder for the Recipe.Systems table.
#Region "Enums"
#End Region

#Region "Imports"
Imports System.Text
Imports System.Data
Imports TorreTo.Data
#End Region

''' <summary>
''' Represents a Recipe System
''' </summary>
Public Class RecipeSystem
	Inherits NamedTimestampedObject

#Region "Declarations"
	''' <summary>
	''' This is one shared cache of every system for the whole process. It is filled on first
	''' read by LoadRecipeSystems, and cleared after each save so the next read reloads it.
	''' </summary>
	Private Shared m_RecipeSystems As NamedTimestampedObjectList(Of RecipeSystem) = Nothing

	''' <summary>
	''' Backing values for the two DataFieldBinding properties below. A system that is not filled
	''' from a row keeps 2 for both.
	''' </summary>
	Private m_DefaultIngredientColumnCount As Integer = 2
	Private m_DefaultHeaderCount As Integer = 2

	''' <summary>
	''' Zero also means "not loaded yet". ExternalCode queries again on every read while this stays
	''' 0, and a new system never queries, so it reads 0.
	''' </summary>
	Private m_ExternalCode As Integer = 0

	''' <summary>
	''' Each child list stays Nothing until its property is read or its Load method runs. Each Load
	''' builds a new list, so calling one again drops any items added in memory and not yet saved.
	''' </summary>
	Private m_Settings As NamedTimestampedObjectList(Of RecipeSystemSetting) = Nothing
	Private m_ViewerGroups As NamedTimestampedObjectList(Of ViewerGroup) = Nothing
	Private m_RecipeGroups As NamedTimestampedObjectList(Of RecipeGroup) = Nothing
	Private m_Languages As NamedTimestampedObjectList(Of Language) = Nothing
	Private m_Recipes As NamedTimestampedObjectList(Of Recipe) = Nothing

	''' <summary>
	''' Maps Recipe objects taken from Recipes to their integer integration codes. It is filled by
	''' LoadIntegrations and written back by SaveIntegrations.
	''' </summary>
	Private m_Integrations As Dictionary(Of Recipe, Integer)
#End Region


#Region "Constructors"
	''' <summary>
	''' Loads nothing and adds no rights. The shared loaders create throwaway instances this way
	''' only to get a QueryBuilder and a Connection.
	''' </summary>
	Public Sub New()
		EnableObjectSecurity = True
	End Sub
	Public Sub New(ByVal ObjectName As String)
		MyBase.New(ObjectName)
		EnableObjectSecurity = True
	End Sub
	''' <summary>
	''' DoLoad reads the record before rights are added, so AddRights runs against the loaded
	''' object.
	''' </summary>
	Public Sub New(ByVal ObjectID As System.Guid)
		MyBase.New(ObjectID)
		DoLoad()
		EnableObjectSecurity = True
		AddRights()
	End Sub
	''' <summary>
	''' LoadRecipeSystems uses this constructor for every row. Each cached system therefore runs a
	''' language query right away, and it may also save a default-language flag.
	''' </summary>
	Public Sub New(ByVal row As DataRow)
		Fill(row)
		EnableObjectSecurity = True
		AddRights()
		LoadLanguages()
	End Sub
#End Region

#Region "Properties"
#Region "Global Properties"
	<System.ComponentModel.Category("Default"),
		System.ComponentModel.Browsable(True),
		System.ComponentModel.Description("Gets a list of Recipe Systems in the database.")>
	Public Shared ReadOnly Property RecipeSystems() As NamedTimestampedObjectList(Of RecipeSystem)
		Get
			' The first read fills the shared cache. A save sets it back to Nothing, so the next
			' read queries every system again.
			If m_RecipeSystems Is Nothing Then LoadRecipeSystems()
			Return m_RecipeSystems
		End Get
	End Property

	''' <summary>
	''' Gets a list of <see cref="Image"></see>s.
	''' </summary>
	''' <value></value>
	''' <remarks></remarks>
	''' 
	<System.ComponentModel.Description("Gets a list of Images"),
System.ComponentModel.Browsable(True),
System.ComponentModel.Category("Default")>
	Public Shared ReadOnly Property Images() As ImageList
		Get
			' Images read through this property are loaded without their binary data. Call
			' LoadImages(True) directly to load the list with image data.
			If m_Images Is Nothing Then LoadImages(False)
			Return m_Images
		End Get
	End Property
	Private Shared m_Images As ImageList = Nothing
#End Region


	''' <summary>
	''' DataFieldBinding ties this property to a column name. The property has no logic beyond the
	''' backing field.
	''' </summary>
	<System.ComponentModel.Description("Gets or Sets the number of columns that details are created with for Ingredients."), _
		DataFieldBinding("DefaultIngredientColumnCount"), _
		System.ComponentModel.Category("Default"), _
		System.ComponentModel.Browsable(True)> _
	Public Property DefaultIngredientColumnCount() As Integer
		Get
			Return m_DefaultIngredientColumnCount
		End Get
		Set(ByVal Value As Integer)
			m_DefaultIngredientColumnCount = Value
		End Set
	End Property

	<DataFieldBinding("DefaultHeaderCount"),
		System.ComponentModel.Description("Gets or Sets the number of headers that details are created with."),
		System.ComponentModel.Category("Default"),
		System.ComponentModel.Browsable(True)>
	Public Property DefaultHeaderCount() As Integer
		Get
			Return m_DefaultHeaderCount
		End Get
		Set(ByVal Value As Integer)
			m_DefaultHeaderCount = Value
		End Set
	End Property

	<System.ComponentModel.Browsable(True),
		System.ComponentModel.Category("Default"),
		System.ComponentModel.Description("Gets the External Code")>
	Public ReadOnly Property ExternalCode() As Integer
		Get
			If m_ExternalCode = 0 Then LoadExternalCode()
			Return m_ExternalCode
		End Get
	End Property

	''' <summary>
	''' Gets a list of <see cref="RecipeSystemSetting"></see>s for this recipe system.
	''' </summary>
	''' <value></value>
	''' <remarks></remarks>
	''' 
	<System.ComponentModel.Description("Gets a list of settings for the recipe system."),
System.ComponentModel.Category("Default"),
System.ComponentModel.Browsable(True)>
	Public ReadOnly Property Settings() As NamedTimestampedObjectList(Of RecipeSystemSetting)
		Get
			If m_Settings Is Nothing Then LoadSettings()
			Return m_Settings
		End Get
	End Property

	''' <summary>
	''' Gets a list of <see cref="ViewerGroup">ViewerGroups</see> for this recipe system.
	''' </summary>
	''' <value></value>
	''' <remarks></remarks>
	''' 
	<System.ComponentModel.Category("Default"), _
		System.ComponentModel.Description("Gets a list of Viewer Groups"), _
		System.ComponentModel.Browsable(True)> _
	Public ReadOnly Property ViewerGroups() As NamedTimestampedObjectList(Of ViewerGroup)
		Get
			If m_ViewerGroups Is Nothing Then LoadViewerGroups()
			Return m_ViewerGroups
		End Get
	End Property

	''' <summary>
	''' Gets a list of <see cref="RecipeGroup"></see>s for this recipe system.
	''' </summary>
	''' <value></value>
	''' <remarks></remarks>
	''' 
	<System.ComponentModel.Browsable(True), _
	System.ComponentModel.Description("Gets a list of Recipe Groups"), _
	System.ComponentModel.Category("Default")> _
	Public ReadOnly Property RecipeGroups() As NamedTimestampedObjectList(Of RecipeGroup)
		Get
			If m_RecipeGroups Is Nothing Then LoadRecipeGroups()
			Return m_RecipeGroups
		End Get
	End Property

	''' <summary>
	''' Gets a list of <see cref="Language"></see>s for this recipe system
	''' </summary>
	''' <value></value>
	''' <remarks></remarks>
	''' 
	<System.ComponentModel.Description("Gets a list of Languages"), _
		System.ComponentModel.Category("Default"), _
		System.ComponentModel.Browsable(True)> _
	Public ReadOnly Property Languages() As NamedTimestampedObjectList(Of Language)
		Get
			If m_Languages Is Nothing Then LoadLanguages()
			Return m_Languages
		End Get
	End Property

	''' <summary>
	''' Returns the first language flagged IsDefault, in list order, and loads Languages first if
	''' needed. When no language is flagged it returns Nothing, which AppendRecipe then passes on as
	''' is.
	''' </summary>
	Public ReadOnly Property DefaultLanguage() As Language
		Get
			For Each l As Language In Languages
				If l.IsDefault Then Return l
			Next
			Return Nothing
		End Get
	End Property

	''' <summary>
	''' Gets a list of <see cref="Recipe"></see>s for this recipe system.
	''' </summary>
	''' <value></value>
	''' <remarks></remarks>
	''' 
	<System.ComponentModel.Category("Default"), _
		System.ComponentModel.Browsable(True), _
		System.ComponentModel.Description("Gets a list of Recipes")> _
	Public ReadOnly Property Recipes() As NamedTimestampedObjectList(Of Recipe)
		Get
			If m_Recipes Is Nothing Then LoadRecipes()
			Return m_Recipes
		End Get
	End Property

	''' <summary>
	''' The getter parses the stored string with Boolean.Parse, so a stored value such as "yes"
	''' throws. A missing entry reads as True. The setter first adds the entry with the default
	''' string, then overwrites it, so the name appears at most once in the list.
	''' </summary>
	Public Property EnableUtensils() As Boolean
		Get
			If Me.Settings.Contains("EnableUtensils") Then
				Return Boolean.Parse(Settings.Item("EnableUtensils").Value)
			End If
			Return True
		End Get
		Set(ByVal Value As Boolean)
			If Me.Settings.Contains("EnableUtensils") = False Then Settings.Add(New RecipeSystemSetting("EnableUtensils", Boolean.TrueString))
			Settings.Item("EnableUtensils").Value = Value.ToString
		End Set
	End Property

	Public Property EnableAutoNumbering() As Boolean
		Get
			If Me.Settings.Contains("EnableAutoNumbering") Then
				Return Boolean.Parse(Settings.Item("EnableAutoNumbering").Value)
			End If
			Return True
		End Get
		Set(ByVal Value As Boolean)
			If Me.Settings.Contains("EnableAutoNumbering") = False Then Settings.Add(New RecipeSystemSetting("EnableAutoNumbering", Boolean.TrueString))
			Settings.Item("EnableAutoNumbering").Value = Value.ToString
		End Set
	End Property

	Public Property EnableByProcedureNumbering() As Boolean
		Get
			If Me.Settings.Contains("EnableByProcedureNumbering") Then
				Return Boolean.Parse(Settings.Item("EnableByProcedureNumbering").Value)
			End If
			Return True
		End Get
		Set(ByVal Value As Boolean)
			If Me.Settings.Contains("EnableByProcedureNumbering") = False Then Settings.Add(New RecipeSystemSetting("EnableByProcedureNumbering", Boolean.TrueString))
			Settings.Item("EnableByProcedureNumbering").Value = Value.ToString
		End Set
	End Property

	''' <summary>
	''' A missing entry reads as 30. The setter seeds "30" and then overwrites it, so setting 7
	''' stores "7". A stored value that is not an integer makes Integer.Parse throw.
	''' </summary>
	Public Property NumberOfDaysToMarkNew() As Integer
		Get
			If Me.Settings.Contains("NumberOfDaysToMarkNew") Then
				Return Integer.Parse(Settings.Item("NumberOfDaysToMarkNew").Value)
			End If
			Return 30
		End Get
		Set(ByVal Value As Integer)
			If Me.Settings.Contains("NumberOfDaysToMarkNew") = False Then Settings.Add(New RecipeSystemSetting("NumberOfDaysToMarkNew", 30.ToString))
			Settings.Item("NumberOfDaysToMarkNew").Value = Value.ToString
		End Set
	End Property

	''' <summary>
	''' Same pattern as NumberOfDaysToMarkNew, with 15 as the default.
	''' </summary>
	Public Property NumberOfDaysToMarkModified() As Integer
		Get
			If Me.Settings.Contains("NumberOfDaysToMarkModified") Then
				Return Integer.Parse(Settings.Item("NumberOfDaysToMarkModified").Value)
			End If
			Return 15
		End Get
		Set(ByVal Value As Integer)
			If Me.Settings.Contains("NumberOfDaysToMarkModified") = False Then Settings.Add(New RecipeSystemSetting("NumberOfDaysToMarkModified", 15.ToString))
			Settings.Item("NumberOfDaysToMarkModified").Value = Value.ToString
		End Set
	End Property

	Public Property EnabledNewModifiedImagesInHistoryPage() As Boolean
		Get
			If Me.Settings.Contains("EnabledNewModifiedImagesInHistoryPage") Then
				Return Boolean.Parse(Settings.Item("EnabledNewModifiedImagesInHistoryPage").Value)
			End If
			Return True
		End Get
		Set(ByVal Value As Boolean)
			If Me.Settings.Contains("EnabledNewModifiedImagesInHistoryPage") = False Then Settings.Add(New RecipeSystemSetting("EnabledNewModifiedImagesInHistoryPage", Boolean.TrueString))
			Settings.Item("EnabledNewModifiedImagesInHistoryPage").Value = Value.ToString
		End Set
	End Property

	''' <summary>
	''' A missing entry reads as 0. A stored value that is not an integer makes Integer.Parse throw.
	''' </summary>
	Public Property RecipeLayoutMode() As Integer
		Get
			If Not Me.Settings.Contains("RecipeLayoutMode") Then
				Return 0
			Else
				Return Integer.Parse(Settings.Item("RecipeLayoutMode").Value)
			End If
		End Get
		Set(ByVal Value As Integer)
			If Not Me.Settings.Contains("RecipeLayoutMode") Then
				Settings.Add(New RecipeSystemSetting("RecipeLayoutMode", "0"))
			End If
			Settings.Item("RecipeLayoutMode").Value = Value.ToString
		End Set
	End Property

	''' <summary>
	''' From here on, a missing entry is created with the given value itself instead of a default
	''' that is then overwritten. Unset flags read as False.
	''' </summary>
	Public Property EnableOnScreenSearch() As Boolean
		Get
			If Me.Settings.Contains("EnableOnScreenSearch") Then
				Return Boolean.Parse(Settings.Item("EnableOnScreenSearch").Value)
			End If
			Return False
		End Get
		Set(ByVal Value As Boolean)
			Dim SettingName As String = "EnableOnScreenSearch"
			If Me.Settings.Contains(SettingName) Then
				Settings.Item(SettingName).Value = Value.ToString
			Else
				Settings.Add(New RecipeSystemSetting(SettingName, Value.ToString))
			End If
		End Set
	End Property

	Public Property EnableOnScreenSearchOptions() As Boolean
		Get
			If Me.Settings.Contains("EnableOnScreenSearchOptions") Then
				Return Boolean.Parse(Settings.Item("EnableOnScreenSearchOptions").Value)
			End If
			Return False
		End Get
		Set(ByVal Value As Boolean)
			Dim SettingName As String = "EnableOnScreenSearchOptions"
			If Me.Settings.Contains(SettingName) Then
				Settings.Item(SettingName).Value = Value.ToString
			Else
				Settings.Add(New RecipeSystemSetting(SettingName, Value.ToString))
			End If
		End Set
	End Property

	Public Property EnablePortalPrinting() As Boolean
		Get
			If Me.Settings.Contains("EnablePortalPrinting") Then
				Return Boolean.Parse(Settings.Item("EnablePortalPrinting").Value)
			End If
			Return False
		End Get
		Set(ByVal Value As Boolean)
			Dim SettingName As String = "EnablePortalPrinting"
			If Me.Settings.Contains(SettingName) Then
				Settings.Item(SettingName).Value = Value.ToString
			Else
				Settings.Add(New RecipeSystemSetting(SettingName, Value.ToString))
			End If
		End Set
	End Property

	Public Property EnableMediaCarousel() As Boolean
		Get
			If Me.Settings.Contains("EnableMediaCarousel") Then
				Return Boolean.Parse(Settings.Item("EnableMediaCarousel").Value)
			End If
			Return False
		End Get
		Set(ByVal Value As Boolean)
			Dim SettingName As String = "EnableMediaCarousel"
			If Me.Settings.Contains(SettingName) Then
				Settings.Item(SettingName).Value = Value.ToString
			Else
				Settings.Add(New RecipeSystemSetting(SettingName, Value.ToString))
			End If
		End Set

	End Property

	Public Property EnableQuantityColumnFilter() As Boolean
		Get
			If Me.Settings.Contains("EnableQuantityColumnFilter") Then
				Return Boolean.Parse(Settings.Item("EnableQuantityColumnFilter").Value)
			End If
			Return False
		End Get
		Set(ByVal Value As Boolean)
			Dim SettingName As String = "EnableQuantityColumnFilter"
			If Me.Settings.Contains(SettingName) Then
				Settings.Item(SettingName).Value = Value.ToString
			Else
				Settings.Add(New RecipeSystemSetting(SettingName, Value.ToString))
			End If
		End Set
	End Property


	Public Property ClearHighlightAfterModifiedPeriod() As Boolean
		Get
			If Me.Settings.Contains("ClearHighlightAfterModifiedPeriod") Then
				Return Boolean.Parse(Settings.Item("ClearHighlightAfterModifiedPeriod").Value)
			End If
			Return False
		End Get
		Set(ByVal Value As Boolean)
			Dim SettingName As String = "ClearHighlightAfterModifiedPeriod"
			If Me.Settings.Contains(SettingName) Then
				Settings.Item(SettingName).Value = Value.ToString
			Else
				Settings.Add(New RecipeSystemSetting(SettingName, Value.ToString))
			End If
		End Set
	End Property


	''' <summary>
	''' The stored string is returned as is, with no parsing or format check. A missing entry reads
	''' as the built-in colour string.
	''' </summary>
	Public Property ModificationHighlightColor() As String
		Get
			If Me.Settings.Contains("ModificationHighlightColor") Then
				Return Settings.Item("ModificationHighlightColor").Value
			End If
			Return "#fff200"
		End Get
		Set(ByVal Value As String)
			If Me.Settings.Contains("ModificationHighlightColor") = False Then Settings.Add(New RecipeSystemSetting("ModificationHighlightColor", "#fff200"))
			Settings.Item("ModificationHighlightColor").Value = Value.ToString
		End Set
	End Property

	''' <summary>
	''' The setter seeds an empty entry before assigning. The getter returns a built-in fallback
	''' only when no entry exists, so an entry saved as empty reads as empty.
	''' </summary>
	Public Property URL() As String
		Get
			If Me.Settings.Contains("URL") Then
				Return Settings.Item("URL").Value
			End If
			Return "http://localhost/rv/"
		End Get
		Set(ByVal Value As String)
			If Me.Settings.Contains("URL") = False Then Settings.Add(New RecipeSystemSetting("URL", ""))
			Settings.Item("URL").Value = Value
		End Set
	End Property

	Public Property Company() As String
		Get
			If Me.Settings.Contains("Company") Then
				Return Settings.Item("Company").Value
			End If
			Return "Your Company"
		End Get
		Set(ByVal Value As String)
			If Me.Settings.Contains("Company") = False Then Settings.Add(New RecipeSystemSetting("Company", ""))
			Settings.Item("Company").Value = Value
		End Set
	End Property



	''' <summary>
	''' LoadIntegrations reads Recipes, so the first read of this property can also load every
	''' recipe of the system.
	''' </summary>
	Public ReadOnly Property Integrations() As Dictionary(Of Recipe, Integer)
		Get
			If m_Integrations Is Nothing Then LoadIntegrations()
			Return m_Integrations
		End Get
	End Property

#End Region

#Region "Methods"
	''' <summary>
	''' Appends a <see cref="Recipe"></see> to the system in the default <see cref="Language"></see>.
	''' </summary>
	''' <param name="Name">Name of the <see cref="Recipe"></see>.</param>
	''' <remarks>This is a convenience procedure, you could acchieve the same result by doing this:
	''' <code>MySystem.Recipes.Add(New Recipe(MySystem, Name))</code></remarks>
	''' 
	Public Function AppendRecipe(ByVal Name As String) As Recipe
		' Reading Recipes loads the list if needed. The new recipe is added first and only then
		' gets a detail in the default language, which is Nothing when no language is flagged
		' default.
		Dim NewRecipe As Recipe = Recipes.Add(New Recipe(Me, Name))
		NewRecipe.AppendDetail(DefaultLanguage)
		Return NewRecipe
	End Function

	''' <summary>
	''' Appends a copy of a <see cref="Recipe"></see> to the system.
	''' </summary>
	''' <param name="SourceRecipe">The <see cref="Recipe"></see> to Copy.</param>
	''' <remarks>
	''' <code>MySystem.Recipes.Add(New Recipe(MySystem, SourceRecipe))</code></remarks>
	''' 
	Public Function AppendRecipe(ByVal SourceRecipe As Recipe) As Recipe
		' The copy goes through the Recipe copy constructor. Unlike the name overload, no language
		' detail is appended here.
		Return Recipes.Add(New Recipe(Me, SourceRecipe))
	End Function

	Public Function AppendViewerGroup(ByVal Name As String) As ViewerGroup
		Dim NewViewerGroup As ViewerGroup = ViewerGroups.Add(New ViewerGroup(Name))
		' The order is set after Add, so it equals the new count. For example, the first group
		' added to an empty list gets DisplayOrder 1.
		NewViewerGroup.DisplayOrder = ViewerGroups.Count
		NewViewerGroup.System = Me
		Return NewViewerGroup
	End Function

	Public Function AppendRecipeGroup(ByVal Name As String) As RecipeGroup
		Dim NewRecipeGroup As RecipeGroup = RecipeGroups.Add(New RecipeGroup(Name))
		NewRecipeGroup.System = Me
		Return NewRecipeGroup
	End Function

	Public Function AppendLanguage(ByVal Name As String) As Language
		Dim NewLanguage As Language = Languages.Add(New Language(Name))
		NewLanguage.System = Me
		Return NewLanguage
	End Function


	''' <summary>
	''' Any exception from AddRight is swallowed. If one right fails, the rights listed after it are
	''' skipped without notice.
	''' </summary>
	Public Overrides Sub AddRights()
		MyBase.AddRights()
		Try
			AddRight("Recipes.View", "View Recipes", "Allows the user to view recipes")
			AddRight("Recipes.Edit", "Manage Recipes", "Allows the user to modify and remove recipes")
			AddRight("Recipes.Print", "Print Recipes", "Allows the user to print recipes")
			AddRight("Recipe System.ViewRecipeSystem", "View Recipe System", "Allows the user to access the recipe system")
			AddRight("Recipe System.Categories", "Manage Categories", "Allows the user to manage categories")
			AddRight("Recipe System.RecipeGroups", "Manage Recipe Groups", "Allows the user to manage recipe groups")
		Catch ex As Exception

		End Try
	End Sub

	''' <summary>
	''' Loads every child list eagerly, in this order. Each call replaces any list already held.
	''' </summary>
	Public Overrides Sub LoadAssociatedObjects()
		MyBase.LoadAssociatedObjects()
		LoadSettings()
		LoadLanguages()
		LoadViewerGroups()
		LoadRecipeGroups()
		LoadRecipes()
	End Sub

	Public Sub LoadExternalCode()
		If Me.IsNew = False Then
			' Only the first returned row is read. If no row comes back, the field stays 0.
			Using dt As DataTable = Connection.ExecuteDataTable("SELECT ExternalCode FROM [Recipe.Systems] WHERE SystemId=@SystemId", New System.Data.SqlClient.SqlParameter("@SystemId", ID))
				If (Not dt Is Nothing) AndAlso (dt.Rows.Count > 0) Then
					m_ExternalCode = Convert.ToInt32(dt.Rows(0)("ExternalCode"))
				End If
			End Using
		End If
	End Sub


	Public Sub LoadSettings()

		' The list is replaced before the IsNew check, so a new system gets an empty list and
		' never runs a query.
		m_Settings = New NamedTimestampedObjectList(Of RecipeSystemSetting)

		If Me.IsNew = False Then
			' A throwaway setting object supplies a QueryBuilder for the settings table. Only the
			' SystemId filter is added to it.
			Dim qb As QueryBuilder = (New RecipeSystemSetting).QueryBuilder
			qb.AppendWhere("SystemId=@SystemId")
			Using dt As DataTable = Connection.ExecuteDataTable(qb.GetSelectQuery, New System.Data.SqlClient.SqlParameter("@SystemId", ID))
				If (Not dt Is Nothing) AndAlso (dt.Rows.Count > 0) Then
					Dim dr As DataRow
					For Each dr In dt.Rows
						m_Settings.Add(New RecipeSystemSetting(dr))
					Next
				End If
			End Using
		End If
	End Sub

	Public Sub LoadViewerGroups()
		m_ViewerGroups = New NamedTimestampedObjectList(Of ViewerGroup)

		If Me.IsNew = False Then
			Dim qb As QueryBuilder = (New ViewerGroup).QueryBuilder
			qb.AppendWhere("SystemId=@SystemId")
			' Groups come back sorted by name. AppendViewerGroup later sets DisplayOrder from the
			' list count, not from this order.
			qb.AppendOrderBy("ViewerGroupName")

			Using dt As DataTable = Connection.ExecuteDataTable(qb.GetSelectQuery, New System.Data.SqlClient.SqlParameter("@SystemId", ID))
				If (Not dt Is Nothing) AndAlso (dt.Rows.Count > 0) Then
					Dim dr As DataRow
					For Each dr In dt.Rows
						m_ViewerGroups.Add(New ViewerGroup(dr))
					Next
				End If
			End Using
		End If
	End Sub


	Public Sub LoadRecipeGroups()

		m_RecipeGroups = New NamedTimestampedObjectList(Of RecipeGroup)

		If Me.IsNew = False Then
			Dim qb As QueryBuilder = (New RecipeGroup).QueryBuilder
			qb.AppendWhere("SystemId=@SystemId")
			qb.AppendOrderBy("GroupName")

			Using dt As DataTable = Connection.ExecuteDataTable(qb.GetSelectQuery, New System.Data.SqlClient.SqlParameter("@SystemId", ID))
				If (Not dt Is Nothing) AndAlso (dt.Rows.Count > 0) Then
					Dim dr As DataRow
					For Each dr In dt.Rows
						m_RecipeGroups.Add(New RecipeGroup(dr))
					Next
				End If
			End Using

		End If

	End Sub

	Public Sub LoadLanguages()

		m_Languages = New NamedTimestampedObjectList(Of Language)

		If Me.IsNew = False Then
			Dim qb As QueryBuilder = (New Language).QueryBuilder
			qb.AppendWhere("SystemId=@SystemId")
			' Flagged default languages sort first, then the rest by name. When none is flagged,
			' for example with French and German stored, French ends up at index 0.
			qb.AppendOrderBy("LanguageDefault DESC, LanguageName")

			Using dt As DataTable = Connection.ExecuteDataTable(qb.GetSelectQuery, New System.Data.SqlClient.SqlParameter("@SystemId", ID))
				If (Not dt Is Nothing) AndAlso (dt.Rows.Count > 0) Then
					Dim dr As DataRow
					For Each dr In dt.Rows
						m_Languages.Add(New Language(dr))
					Next
				End If
			End Using

			' DefaultLanguage reads through the Languages property, which is already set here, so
			' it does not load again. The promoted language is saved to the database at once,
			' during what is otherwise a read.
			If DefaultLanguage Is Nothing AndAlso m_Languages.Count > 0 Then
				m_Languages(0).IsDefault = True
				m_Languages(0).Save()
			End If

		End If

	End Sub

	Public Sub LoadRecipes()

		m_Recipes = New NamedTimestampedObjectList(Of Recipe)

		If Me.IsNew = False Then
			Dim qb As QueryBuilder = (New Recipe).QueryBuilder
			qb.AppendWhere("SystemId=@SystemId")
			qb.AppendOrderBy("RecipeName")

			Using dt As DataTable = Connection.ExecuteDataTable(qb.GetSelectQuery, New System.Data.SqlClient.SqlParameter("@SystemId", ID))
				If (Not dt Is Nothing) AndAlso (dt.Rows.Count > 0) Then
					Dim dr As DataRow
					For Each dr In dt.Rows
						m_Recipes.Add(New Recipe(dr))
					Next
				End If
			End Using
		End If
	End Sub

	''' <summary>
	''' Drops the cached instance when its ID is present, then reads that single recipe row again
	''' and adds a fresh object. It returns the new object's ID, or an empty Guid when no row
	''' matches.
	''' </summary>
	Public Function ReLoadRecipe(ByVal _Recipe As Recipe) As Guid
		' The ID is copied through its string form into a new Guid value.
		Dim RecipeId As Guid = New Guid(_Recipe.ID.ToString)
		If m_Recipes.Contains(RecipeId) Then
			m_Recipes.Remove(_Recipe, False)
		End If

		Dim qb As QueryBuilder = (New Recipe).QueryBuilder
		qb.AppendWhere("SystemId=@SystemId")
		qb.AppendWhere("RecipeId='" & RecipeId.ToString & "'")
		qb.AppendOrderBy("RecipeName")

		Using dt As DataTable = Connection.ExecuteDataTable(qb.GetSelectQuery, New System.Data.SqlClient.SqlParameter("@SystemId", ID))
			If (Not dt Is Nothing) AndAlso (dt.Rows.Count > 0) Then
				Dim dr As DataRow
				For Each dr In dt.Rows
					Dim r As New Recipe(dr)
					m_Recipes.Add(r)
					' Returns on the first row, so at most one recipe is added per call.
					Return r.ID
				Next
			End If
		End Using

		Return Nothing

	End Function

	''' <summary>
	''' The query builder is put together by hand, with the table name and three columns. Rows are
	''' read in IntegrationId order.
	''' </summary>
	Public Sub LoadIntegrations()
		m_Integrations = New Dictionary(Of Recipe, Integer)
		Dim qb As New QueryBuilder
		qb.Table = "Recipe.Integrations"
		qb.Schema.Rows.Add("SystemId")
		qb.Schema.Rows.Add("RecipeId")
		qb.Schema.Rows.Add("IntegrationId")
		qb.AppendWhere("SystemId=@SystemId")
		qb.AppendOrderBy("IntegrationId")
		Using dt As DataTable = Connection.ExecuteDataTable(qb.GetSelectQuery, New System.Data.SqlClient.SqlParameter("@SystemId", ID))
			If (Not dt Is Nothing) AndAlso (dt.Rows.Count > 0) Then
				For Each dr As DataRow In dt.Rows
					' Rows whose RecipeId is not in Recipes are skipped. Dictionary.Add throws if
					' two rows name the same recipe object.
					If Recipes.Contains(CType(dr("RecipeId"), Guid)) Then
						m_Integrations.Add(Recipes(CType(dr("RecipeId"), Guid)), CType(dr("IntegrationId"), Integer))
					End If
				Next
			End If
		End Using
	End Sub

	Public Shared Sub LoadImages(ByVal Optional LoadImageData As Boolean = True)
		m_Images = New ImageList
		Dim qb As QueryBuilder = (New Image).QueryBuilder
		' Removes the ImageData column from the select list, so the query does not fetch the
		' binary data.
		If LoadImageData = False Then
			For Each dr As DataRow In qb.Schema.Rows
				If dr("Column").ToString = "ImageData" Then
					dr.Delete()
					' The loop stops at the matching row, so it does not keep enumerating rows
					' after one has been deleted.
					Exit For
				End If
			Next
		End If
		qb.OrderBy = "ImageName"
		' A throwaway RecipeSystem supplies the Connection, because a shared method has no
		' instance of its own.
		Using dt As DataTable = (New RecipeSystem).Connection.ExecuteDataTable(qb.GetSelectQuery)
			If (Not dt Is Nothing) AndAlso (dt.Rows.Count > 0) Then
				' An ImageData column is added after the query, so the Image row constructor still
				' finds it. Its values are DBNull.
				If LoadImageData = False Then dt.Columns.Add(New DataColumn("ImageData"))
				For Each dr As DataRow In dt.Rows
					m_Images.Add(New Image(dr))
				Next
			End If
		End Using
	End Sub

	''' <summary>
	''' Each row passes through the DataRow constructor, so building the cache runs one rights setup
	''' and one language load per system.
	''' </summary>
	Public Shared Sub LoadRecipeSystems()
		m_RecipeSystems = New NamedTimestampedObjectList(Of RecipeSystem)

		Dim qb As QueryBuilder = (New RecipeSystem).QueryBuilder

		Using dt As DataTable = (New RecipeSystem).Connection.ExecuteDataTable(qb.GetSelectQuery)
			If (Not dt Is Nothing) AndAlso (dt.Rows.Count > 0) Then
				For Each dr As DataRow In dt.Rows
					m_RecipeSystems.Add(New RecipeSystem(dr))
				Next
			End If
		End Using

	End Sub

	''' <summary>
	''' CreateDefaults runs first so a system is never saved without a language. Rights and
	''' settings follow the base save. Settings are saved even when the base save returns False.
	''' </summary>
	Public Overrides Function Save(Optional ByVal SaveAll As Boolean = True) As Boolean

		CreateDefaults()
		Save = MyBase.Save(SaveAll)
		AddRights()
		Settings.Save(ID, True)

	End Function

	Public Overrides Sub SaveAssociatedObjects()
		MyBase.SaveAssociatedObjects()
		' Reading each property here loads that list if it was never loaded. A save with unloaded
		' children therefore queries them first and saves them again.
		Languages.Save(ID, True)
		Recipes.Save(ID, True)
		RecipeGroups.Save(ID, True)
		ViewerGroups.Save(ID, True)
		SaveIntegrations()
		' Every save clears the shared list of all systems. The next read reloads it, and each
		' system in it then runs its own constructor queries.
		m_RecipeSystems = Nothing
	End Sub

	Private Sub CreateDefaults()
		' Reading Languages loads them for a stored system first. A default is created only when
		' the system is new or has no stored languages.
		If Languages.Count = 0 Then
			' The culture's English name is cut at "(". For example, "English (United States)"
			' becomes "English". A name without "(" is used whole.
			Dim EnglishName As String = System.Globalization.CultureInfo.CurrentCulture.EnglishName
			' The name is cut at the first "(" and then trimmed, so trailing spaces before the
			' bracket are removed as well.
			If EnglishName.IndexOf("(") >= 0 Then EnglishName = EnglishName.Substring(0, EnglishName.IndexOf("("))
			With Languages.Add(New Language(EnglishName.Trim))
				.Description = "Default Language"
				.IsDefault = True
			End With
		End If
	End Sub

	''' <summary>
	''' This does nothing until Integrations has been read or loaded. Otherwise it deletes every
	''' integration row for the system and reinserts the current map in one transaction. An
	''' entry is written only if its recipe is in Recipes, is stored and has a code
	''' above zero. Setting a code to 0 therefore removes it.
	''' </summary>
	Public Sub SaveIntegrations()
		If Not m_Integrations Is Nothing Then
			Dim commands As New List(Of String)
			Dim params As New List(Of System.Data.SqlClient.SqlParameter)
			commands.Add("DELETE FROM [Recipe.Integrations] Where SystemId=@SystemId")
			params.Add(New System.Data.SqlClient.SqlParameter("@SystemId", ID))
			For Each r As Recipe In m_Integrations.Keys
				If Recipes.Contains(r) AndAlso Not r.IsNew AndAlso m_Integrations(r) > 0 Then
					' Parameter names end with the recipe's GUID digits with hyphens stripped,
					' giving names like @RecipeId followed by 32 hex characters. This keeps each
					' insert's names unique within the single batch.
					commands.Add(String.Format("INSERT INTO [Recipe.Integrations] (SystemId, RecipeId, IntegrationId) VALUES (@SystemId, @RecipeId{0}, @IntegrationId{0})", r.ID.ToString.Replace("-", "")))
					params.Add(New System.Data.SqlClient.SqlParameter(String.Format("@RecipeId{0}", r.ID.ToString.Replace("-", "")), r.ID))
					params.Add(New System.Data.SqlClient.SqlParameter(String.Format("@IntegrationId{0}", r.ID.ToString.Replace("-", "")), m_Integrations(r)))
				End If
			Next
			Connection.ExecuteTransaction(commands, params.ToArray)
		End If

	End Sub

	''' <summary>
	''' Child lists are removed only when DeleteAll is True. Integration rows are not touched here;
	''' DeleteIntegrations removes them separately.
	''' </summary>
	Public Overrides Function Delete(Optional ByVal DeleteAll As Boolean = True) As Boolean
		If DeleteAll Then
			DeleteAssociatedObjects()
		End If

		Return MyBase.Delete(DeleteAll)
	End Function

	Public Overrides Sub DeleteAssociatedObjects()
		MyBase.DeleteAssociatedObjects()
		' Groups and recipes are deleted before languages and settings. Each list is loaded first
		' if it was never read.
		ViewerGroups.Delete()
		RecipeGroups.Delete()
		Recipes.Delete()
		Languages.Delete()
		Settings.Delete()
	End Sub

	''' <summary>
	''' Deletes every integration row for the system. The in-memory map is cleared only when the
	''' transaction reports success, so the next read of Integrations reloads it.
	''' </summary>
	Public Sub DeleteIntegrations()
		Dim commands As New List(Of String)
		Dim params As New List(Of System.Data.SqlClient.SqlParameter)
		commands.Add("DELETE FROM [Recipe.Integrations] Where SystemId=@SystemId")
		params.Add(New System.Data.SqlClient.SqlParameter("@SystemId", ID))
		If Connection.ExecuteTransaction(commands, params.ToArray) Then
			m_Integrations = Nothing
		End If
	End Sub

	''' <summary>
	''' Child lists are dumped at a fixed indent of 10, whatever Indent is passed, and reading each
	''' one loads it if needed.
	''' </summary>
	Public Overrides Function DumpObject(Optional ByVal Indent As Integer = 0) As String
		Dim sb As New StringBuilder
		sb.Append(MyBase.DumpObject(Indent))
		sb.AppendLine()
		sb.AppendLine(ViewerGroups.Dump("Viewer Groups", 10))
		sb.AppendLine()
		sb.AppendLine(RecipeGroups.Dump("Recipe Groups", 10))
		sb.AppendLine()
		sb.AppendLine(Recipes.Dump("Recipes", 10))
		sb.AppendLine()
		sb.AppendLine(Settings.Dump("Settings", 10))
		sb.AppendLine()
		sb.AppendLine(Languages.Dump("Languages", 10))
		sb.AppendLine()
		Return sb.ToString
	End Function
#End Region

#Region "Private QueryBuilder"
	''' <summary>
	''' Shared by every RecipeSystem and built once, on the first access to BaseQueryBuilder.
	''' </summary>
	Private Shared m_QueryBuilder As QueryBuilder = Nothing
	Protected Overrides ReadOnly Property BaseQueryBuilder() As QueryBuilder
		Get
			If m_QueryBuilder Is Nothing Then m_QueryBuilder = CreatePrivateQueryBuilder()
			Return m_QueryBuilder
		End Get
	End Property

	Private Function CreatePrivateQueryBuilder() As QueryBuilder
		' Starts from a copy of the base builder's definition. It then sets the table, adds the
		' three mapped columns and hands the builder to BindAttributes.
		Dim qb As New QueryBuilder(MyBase.BaseQueryBuilder)
		With qb
			.Table = "Recipe.Systems"
			' SystemId maps to the ID property and is flagged as identity, primary key and key.
			.Schema.Rows.Add("SystemId", "ID", ColumnFlags.Identity Or ColumnFlags.PrimaryKey Or ColumnFlags.Key)
			.Schema.Rows.Add("SystemName", "Name")
			.Schema.Rows.Add("SystemDescription", "Description")
			MyBase.BindAttributes(qb)
		End With
		Return qb
	End Function
#End Region

End Class 'recipesystem
