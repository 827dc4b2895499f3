' Lets an administrator rearrange the modules of one layout pane and edit that pane's display
' settings. BindData fills the controls from the site configuration held in HttpContext.Items and
' stores the pane name, row and column in ViewState, so later postbacks can act on them. The arrow
' buttons use the indexer to find the neighbouring pane in the grid and then move the selected
' module there through Configuration. The in-pane buttons reorder the module, and the update
' button writes the settings back and saves them. After each change the control raises an event so
' the host page can rebind.
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls

Namespace ASPNET.StarterKit.Portal
	''' <summary>
	''' The host page must set TabID and call BindData with RepopulateData True before the list and
	''' arrows mean anything, and it should rebind when PaneContentsChanged or PagePropertiesChanged
	''' is raised.
	''' </summary>
	<CLSCompliant(False)> _
	Public Class PaneEditor
		Inherits System.Web.UI.UserControl

		''' <summary>
		''' These arrow buttons move the selected module to a neighbouring pane, and BindData
		''' decides which of them are visible.
		''' </summary>
		Protected WithEvents LeftBtn As System.Web.UI.WebControls.ImageButton
		Protected WithEvents RightBtn As System.Web.UI.WebControls.ImageButton
		''' <summary>
		''' Each item's text is "module title - friendly name" and its value is the module ID, which
		''' every action handler parses back to an integer.
		''' </summary>
		Protected WithEvents ModulesList As System.Web.UI.WebControls.ListBox
		Protected WithEvents TextBox1 As System.Web.UI.WebControls.TextBox
		Protected WithEvents TextBox2 As System.Web.UI.WebControls.TextBox
		Protected WithEvents TextBox3 As System.Web.UI.WebControls.TextBox
		Protected WithEvents btnUpdate As System.Web.UI.WebControls.LinkButton
		Protected WithEvents UpBtn As System.Web.UI.WebControls.ImageButton
		Protected WithEvents DownBtn As System.Web.UI.WebControls.ImageButton
		Protected WithEvents ConfigPanel As System.Web.UI.WebControls.Panel
		Protected WithEvents btnMoveUpInPane As System.Web.UI.WebControls.ImageButton
		Protected WithEvents btnMoveDownInPane As System.Web.UI.WebControls.ImageButton
		Protected WithEvents btnCancel As System.Web.UI.WebControls.LinkButton
		Protected WithEvents btnMore As System.Web.UI.WebControls.LinkButton
		Protected WithEvents Align As System.Web.UI.WebControls.TextBox
		Protected WithEvents VAlign As System.Web.UI.WebControls.TextBox
		Protected WithEvents txtHeight As System.Web.UI.WebControls.TextBox
		Protected WithEvents txtWidth As System.Web.UI.WebControls.TextBox
		Protected WithEvents txtBGColor As System.Web.UI.WebControls.TextBox
		Protected WithEvents txtAlign As System.Web.UI.WebControls.TextBox
		Protected WithEvents txtVAlign As System.Web.UI.WebControls.TextBox
		''' <summary>
		''' EmptyAction offers a blank entry, Hide or Pad, and its selected value is stored as the
		''' pane's IfEmpty setting.
		''' </summary>
		Protected WithEvents EmptyAction As System.Web.UI.WebControls.DropDownList
		Protected WithEvents btnDeleteModule As System.Web.UI.WebControls.ImageButton
		Protected WithEvents btnEditModule As System.Web.UI.WebControls.ImageButton
		Protected WithEvents chkIsFrame As System.Web.UI.WebControls.CheckBox

		Private designerPlaceholderDeclaration As System.Object

		Public Sub New()
		End Sub

		<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

		End Sub

		Private Sub Page_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Init
			'CODEGEN: This method call is required by the Web Form Designer
			'Do not modify it using the code editor.
			InitializeComponent()
		End Sub

		Public Event PaneContentsChanged(ByVal sender As Object)
		Public Event PaneLocationChanged(ByVal sender As Object)
		Public Event PagePropertiesChanged(ByVal sender As Object)


		Private Sub Page_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
		End Sub

		''' <summary>
		''' This only does work when RepopulateData is True, so a caller can skip it on postbacks
		''' and keep the state restored from ViewState.
		''' </summary>
		Public Sub BindData(ByVal SiteSettings As SiteConfiguration, ByVal PaneName As String, _
		  ByVal Row As Integer, ByVal Column As Integer, ByVal RepopulateData As Boolean)

			If RepopulateData = True Then
				Me.PaneName = PaneName
				Me.Row = Row
				Me.Column = Column

				Dim EmptyValue As String = String.Empty
				Try
					' Retrieve pane info
					Dim objSiteConfiguration As SiteConfiguration = CType(HttpContext.Current.Items("SiteSettings"), SiteConfiguration)
					' Indexes the site configuration by the stored TabID and this pane's name.
					' When no row exists the boxes are cleared, and if an exception is thrown here
					' it is ignored and the empty-action value stays blank.
					Dim paneRow As DataRow = objSiteConfiguration(TabID, PaneName)
					If Not IsNothing(paneRow) Then
						txtAlign.Text = DataUtil.DBStr(paneRow("Align"))
						txtVAlign.Text = DataUtil.DBStr(paneRow("VAlign"))
						txtWidth.Text = DataUtil.DBStr(paneRow("width"))
						txtHeight.Text = DataUtil.DBStr(paneRow("height"))
						txtBGColor.Text = DataUtil.DBStr(paneRow("BGColor"))
						EmptyValue = DataUtil.DBStr(paneRow("IfEmpty"))
						chkIsFrame.Checked = DataUtil.DBBool(paneRow("IsFrame"))
					Else
						txtAlign.Text = ""
						txtVAlign.Text = ""
						txtWidth.Text = ""
						txtHeight.Text = ""
						txtBGColor.Text = ""
						chkIsFrame.Checked = False
					End If
				Catch
				End Try


				' Empty Action
				EmptyAction.Items.Clear()
				EmptyAction.Items.Add("")
				EmptyAction.Items.Add("Hide")
				EmptyAction.Items.Add("Pad")
				' Selects the item whose value equals the stored IfEmpty text, so a pane with no
				' stored value selects the blank first item.
				EmptyAction.SelectedIndex = EmptyAction.Items.IndexOf(EmptyAction.Items.FindByValue(EmptyValue))

				' module list
				ModulesList.Items.Clear()

				Dim configEntries As New Collection
				Dim objConfiguration As New Configuration
				' A module whose definition lookup throws is left out of the list, and the rest of
				' the bind carries on.
				For Each objModuleItem As ModuleItem In GetModules(PaneName)
					Try
						ModulesList.Items.Add(New System.Web.UI.WebControls.ListItem(objModuleItem.ModuleTitle + " - " + _
						  objConfiguration.GetSingleModuleDefinition(objModuleItem.ModuleDefId).FriendlyName, CType(objModuleItem.ModuleID, String)))

					Catch ex As Exception
					End Try
				Next objModuleItem

				' The three named panes have fixed neighbours across the page, Left to Content to
				' Right. Content can go down only when a pane exists at grid cell (1,1). Any other
				' pane shows an arrow only where the indexer finds a neighbouring pane on the same
				' tab.
				Select Case Me.PaneName.ToLower
					Case "contentpane"
						If Me(1, 1) <> "" Then
							DownBtn.Visible = True
						Else
							DownBtn.Visible = False
						End If
						UpBtn.Visible = False
						LeftBtn.Visible = True
						RightBtn.Visible = True
					Case "leftpane"
						RightBtn.Visible = True
						LeftBtn.Visible = False
						DownBtn.Visible = False
						UpBtn.Visible = False
					Case "rightpane"
						RightBtn.Visible = False
						LeftBtn.Visible = True
						DownBtn.Visible = False
						UpBtn.Visible = False
					Case Else
						' For example, a pane at row 2, column 1 looks up (2,0), which matches no
						' pane and returns an empty string, so LeftBtn is hidden.
						LeftBtn.Visible = Not (Me(Row, Column - 1) = "")
						RightBtn.Visible = Not (Me(Row, Column + 1) = "")
						' The pane at (1,1) always shows Up, because UpBtn_Click sends a module
						' with no pane above it back to ContentPane.
						If Row = 1 And Column = 1 Then
							UpBtn.Visible = True
						Else
							UpBtn.Visible = Not (Me(Row - 1, Column) = "")
						End If
						DownBtn.Visible = Not (Me(Row + 1, Column) = "")
				End Select

				' Clears the selection so that no module is acted on until the user picks one.
				ModulesList.SelectedIndex = -1
			End If
		End Sub

		''' <summary>
		''' Kept in ViewState so the value survives postbacks. It returns 0 when nothing is stored
		''' or the stored value can't be converted.
		''' </summary>
		Public Property TabID() As Integer
			Get
				Try
					Return CInt(ViewState("TabID"))

				Catch
				End Try

				Return 0
			End Get
			Set(ByVal Value As Integer)
				ViewState("TabID") = Value
			End Set
		End Property

		''' <summary>
		''' Every click handler reads this to decide where the module moves, so BindData must have
		''' set it on an earlier request.
		''' </summary>
		Public Property PaneName() As String
			Get
				Return CType(ViewState("PaneNamne"), String)
			End Get
			Set(ByVal Value As String)
				ViewState("PaneNamne") = Value
			End Set
		End Property

		''' <summary>
		''' Row and Column give the pane's grid position for the indexer lookups, and like TabID
		''' they default to 0.
		''' </summary>
		Public Property Row() As Integer
			Get
				Try
					Return CInt(ViewState("Row"))

				Catch ex As Exception
				End Try

				Return 0
			End Get
			Set(ByVal Value As Integer)
				ViewState("Row") = Value
			End Set
		End Property

		Public Property Column() As Integer
			Get
				Try
					Return CInt(ViewState("Column"))

				Catch ex As Exception
				End Try

				Return 0
			End Get
			Set(ByVal Value As Integer)
				ViewState("Column") = Value
			End Set
		End Property


		''' <summary>
		''' Compares pane names without regard to case and keeps the order of ActiveTab.Modules.
		''' ModuleOrder is copied, but the list isn't sorted by it.
		''' </summary>
		Public Function GetModules(ByVal pane As String) As ArrayList

			Dim _portalSettings As PortalSettings = CType(Context.Items("PortalSettings"), PortalSettings)
			Dim userModules As New ArrayList()
			Dim moduleInfo As ModuleSettings
			For Each moduleInfo In _portalSettings.ActiveTab.Modules
				If moduleInfo.PaneName.ToLower = pane.ToLower Then
					Dim myModule As New ModuleItem()
					myModule.ModuleTitle = moduleInfo.ModuleTitle
					myModule.ModuleID = moduleInfo.ModuleID
					myModule.ModuleDefID = moduleInfo.ModuleDefID
					myModule.ModuleOrder = moduleInfo.ModuleOrder
					userModules.Add(myModule)
				End If
			Next moduleInfo

			Return userModules
		End Function


		''' <summary>
		''' Looks up which pane occupies a grid cell on the current tab, so Me(row, column) gives
		''' either a pane name or an empty string.
		''' </summary>
		Default Public ReadOnly Property Item(ByVal Row As Integer, ByVal Column As Integer) As String
			Get

				Dim objSiteConfiguration As SiteConfiguration = CType(HttpContext.Current.Items("SiteSettings"), SiteConfiguration)
				Dim objDataView As New DataView(objSiteConfiguration.Panes)
				' With Row 2, Column 3 and TabID 5, the filter reads "Row = 2 and Column = 3 and
				' TabId=5".
				objDataView.RowFilter = "Row = " + CType(Row, String) + " and Column = " + CType(Column, String) + " and TabId=" + CType(TabID, String)
				Try
					' When the filter matches nothing, indexing row 0 throws and the empty string
					' is returned, which callers treat as no pane being there.
					Return CType(objDataView(0)("PaneName"), String)
				Catch ex As Exception
					Return String.Empty
				End Try

			End Get
		End Property

		''' <summary>
		''' Only grid panes move up; the three named panes fall through with no action.
		''' </summary>
		Private Sub UpBtn_Click(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles UpBtn.Click
			Try
				Dim PaneMoveTo As String
				Select Case PaneName
					Case "ContentPane"
					Case "LeftPane"
					Case "RightPane"
					Case Else
						' The target is the pane one row above, in the same column.
						PaneMoveTo = Me(Row - 1, Column)
						If PaneMoveTo <> "" Then
							Dim ModuleID As Integer = Int32.Parse(ModulesList.SelectedItem.Value)
							If ModuleID <> 0 Then
								Dim objConfiguration As New Configuration
								objConfiguration.UpdateModuleOrder(ModuleID, 1, PaneMoveTo)
							End If
						Else
							' With no pane above, the module goes to ContentPane, which is what
							' the Up arrow on the (1,1) pane does.
							Dim ModuleID As Integer = Int32.Parse(ModulesList.SelectedItem.Value)
							If ModuleID <> 0 Then
								Dim objConfiguration As New Configuration
								objConfiguration.UpdateModuleOrder(ModuleID, 1, "ContentPane")
							End If

						End If
				End Select
			Catch ex As Exception
			End Try

			' Raised even when nothing moved, for example when no module is selected and reading
			' SelectedItem throws inside the Try.
			RaiseEvent PaneContentsChanged(Me)
		End Sub

		''' <summary>
		''' Named panes move along the fixed chain Left to Content to Right. Grid panes move to the
		''' cell at Column + 1, and only when a pane exists there.
		''' </summary>
		Private Sub RightBtn_Click(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles RightBtn.Click
			Try
				Select Case PaneName
					Case "ContentPane"	   'ContentPane direct to RightPane, one direction
						Dim ModuleID As Integer = Int32.Parse(ModulesList.SelectedItem.Value)
						If ModuleID <> 0 Then
							Dim objConfiguration As New Configuration
							objConfiguration.UpdateModuleOrder(ModuleID, 1, "RightPane")
						End If
					Case "LeftPane"  'LeftPane direct to ContentPane, one direction
						Dim ModuleID As Integer = Int32.Parse(ModulesList.SelectedItem.Value)
						If ModuleID <> 0 Then
							Dim objConfiguration As New Configuration
							objConfiguration.UpdateModuleOrder(ModuleID, 1, "ContentPane")
						End If
					Case "RightPane" 'rightPane can not move to right
					Case Else
						Dim PaneMoveTo As String
						PaneMoveTo = Me(Me.Row, Me.Column + 1)
						If PaneMoveTo <> "" Then
							Dim ModuleID As Integer = Int32.Parse(ModulesList.SelectedItem.Value)
							If ModuleID <> 0 Then
								Dim objConfiguration As New Configuration
								objConfiguration.UpdateModuleOrder(ModuleID, 1, PaneMoveTo)
							End If
						End If
				End Select
			Catch ex As Exception
			End Try

			RaiseEvent PaneContentsChanged(Me)
		End Sub

		''' <summary>
		''' This mirrors RightBtn_Click. ContentPane goes to LeftPane, RightPane goes back to
		''' ContentPane, LeftPane does nothing, and grid panes use Column - 1.
		''' </summary>
		Private Sub LeftBtn_Click(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles LeftBtn.Click
			Try
				Select Case PaneName
					Case "ContentPane"
						Dim ModuleID As Integer = Int32.Parse(ModulesList.SelectedItem.Value)
						If ModuleID <> 0 Then
							Dim objConfiguration As New Configuration
							objConfiguration.UpdateModuleOrder(ModuleID, 1, "LeftPane")
						End If
					Case "LeftPane"
					Case "RightPane"
						Dim ModuleID As Integer = Int32.Parse(ModulesList.SelectedItem.Value)
						If ModuleID <> 0 Then
							Dim objConfiguration As New Configuration
							objConfiguration.UpdateModuleOrder(ModuleID, 1, "ContentPane")
						End If

					Case Else
						Dim PaneMoveTo As String
						PaneMoveTo = Me(Me.Row, Me.Column - 1)
						If PaneMoveTo <> "" Then
							Dim ModuleID As Integer = Int32.Parse(ModulesList.SelectedItem.Value)
							If ModuleID <> 0 Then
								Dim objConfiguration As New Configuration
								objConfiguration.UpdateModuleOrder(ModuleID, 1, PaneMoveTo)
							End If
						End If
				End Select
			Catch ex As Exception
			End Try

			RaiseEvent PaneContentsChanged(Me)
		End Sub

		''' <summary>
		''' There is no case for the named panes. Every pane looks up the cell at Row + 1 in its
		''' stored column and moves the module only if that cell names a pane.
		''' </summary>
		Private Sub DownBtn_Click(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles DownBtn.Click
			Try
				Dim PaneMoveTo As String
				PaneMoveTo = Me(CType(Me.Row + 1, Integer), CType(Me.Column, Integer))
				If PaneMoveTo <> "" Then
					Dim ModuleID As Integer = Int32.Parse(ModulesList.SelectedItem.Value)
					If ModuleID <> 0 Then
						Dim objConfiguration As New Configuration
						objConfiguration.UpdateModuleOrder(ModuleID, 1, PaneMoveTo)
					End If
				End If
			Catch ex As Exception
			End Try

			RaiseEvent PaneContentsChanged(Me)
		End Sub


		''' <summary>
		''' Reordering within the pane is delegated to Configuration using the stored PaneName. If
		''' nothing is selected, CInt fails inside the Try and nothing changes.
		''' </summary>
		Private Sub btnMoveUpInPane_Click(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles btnMoveUpInPane.Click
			Try
				Dim ModuleID As Integer = CInt(ModulesList.SelectedItem.Value)
				If ModuleID <> 0 Then
					Dim objConfiguration As New Configuration
					objConfiguration.MoveModuleUp(ModuleID, PaneName)
				End If
			Catch ex As Exception
			End Try

			RaiseEvent PaneContentsChanged(Me)
		End Sub

		Private Sub btnMoveDownInPane_Click(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles btnMoveDownInPane.Click
			Try
				Dim ModuleID As Integer = CInt(ModulesList.SelectedItem.Value)
				If ModuleID <> 0 Then
					Dim objConfiguration As New Configuration
					objConfiguration.MoveModuleDown(ModuleID, PaneName)
				End If
			Catch ex As Exception
			End Try

			RaiseEvent PaneContentsChanged(Me)
		End Sub

		''' <summary>
		''' btnMore and btnCancel switch between the collapsed view and ConfigPanel, which holds the
		''' pane settings boxes.
		''' </summary>
		Private Sub btnMore_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnMore.Click
			btnMore.Visible = False
			ConfigPanel.Visible = True
		End Sub

		Private Sub btnCancel_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnCancel.Click
			btnMore.Visible = True
			ConfigPanel.Visible = False
		End Sub

		''' <summary>
		''' Writes every settings box and the empty action into the site configuration for this tab
		''' and pane, then saves it through Configuration.
		''' </summary>
		Private Sub btnUpdate_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnUpdate.Click
			Try
				Dim objSiteConfiguration As SiteConfiguration = CType(HttpContext.Current.Items("SiteSettings"), SiteConfiguration)
				objSiteConfiguration.UpdatePane(Me.TabID, Me.PaneName, txtWidth.Text, txtHeight.Text, _
				  txtAlign.Text, txtVAlign.Text, txtBGColor.Text, EmptyAction.SelectedItem.Value, _
				  chkIsFrame.Checked)

				Dim objConfiguration As New Configuration
				objConfiguration.SaveSiteSettings(Nothing)

				btnMore.Visible = True
				ConfigPanel.Visible = False

				' Raised only when the update and the save both succeed; on an exception the panel
				' stays open and no event fires.
				RaiseEvent PaneContentsChanged(Me)
			Catch ex As Exception
			End Try
		End Sub

		''' <summary>
		''' Width and height are set in pixels through New Unit(Integer), and the getters return the
		''' numeric part of whatever unit the list has.
		''' </summary>
		Public Property ModulesListWidth() As Integer
			Get
				Return CInt(ModulesList.Width.Value)
			End Get
			Set(ByVal Value As Integer)
				ModulesList.Width = New Unit(Value)
			End Set
		End Property

		Public Property ModulesListHeight() As Integer
			Get
				Return CInt(ModulesList.Height.Value)
			End Get
			Set(ByVal Value As Integer)
				ModulesList.Height = New Unit(Value)
			End Set
		End Property

		Private Sub btnEditModule_Click(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles btnEditModule.Click
			Try
				Dim ModuleID As Integer = CInt(ModulesList.SelectedItem.Value)
				If ModuleID <> 0 Then
					' Sends the browser to the module settings page, with the tab, the module ID
					' and the active tab's index in the query string.
					Response.Redirect("modulesettings.aspx?tabid=" & Me.TabID.ToString & "&mid=" & ModuleID.ToString & "&tabindex=" & CType(Context.Items("PortalSettings"), PortalSettings).ActiveTab.TabIndex)
				End If
			Catch ex As Exception
			End Try
		End Sub

		''' <summary>
		''' Deleting raises PagePropertiesChanged rather than PaneContentsChanged, and only when a
		''' module ID other than 0 was selected.
		''' </summary>
		Private Sub btnDeleteModule_Click(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles btnDeleteModule.Click
			Try
				Dim ModuleID As Integer = CInt(ModulesList.SelectedItem.Value)
				If ModuleID <> 0 Then
					Dim objConfiguration As New Configuration
					objConfiguration.DeleteModule(ModuleID)

					RaiseEvent PagePropertiesChanged(Me)
				End If
			Catch
			End Try
		End Sub

	End Class
End Namespace
