Imports System.Data.SqlClient

Namespace ASPNET.StarterKit.Portal

    ''' <summary>
    ''' Reads and writes the portal's layout in the portal database (connection string "Portal"):
    ''' tabs, modules, module definitions, module settings and the site (pane) settings.
    ''' </summary>
    Public Class Configuration

        ''' <summary>
        ''' The module's own settings, name to value.
        ''' </summary>
        Public Shared Function GetModuleSettings(ByVal moduleId As Integer) As Hashtable
            ' Setting names become the keys. A name that appears twice keeps the value of the
            ' later row. A module with no settings gives an empty table, and asking for a missing
            ' name returns Nothing.
            Dim settings As New Hashtable
            For Each row As DataRow In PortalData.GetTable("select SettingName, SettingValue from ModuleSettings where ModuleID = @ModuleID", "@ModuleID", moduleId).Rows
                settings(DBStr(row("SettingName"))) = DBStr(row("SettingValue"))
            Next
            Return settings
        End Function

        ''' <summary>
        ''' This is an upsert: the update runs first, and the insert runs only when it changed no
        ''' row. Repeated calls for the same module and name therefore keep updating the existing
        ''' row instead of adding more.
        ''' </summary>
        Public Sub UpdateModuleSetting(ByVal moduleId As Integer, ByVal key As String, ByVal value As String)
            If PortalData.Execute("update ModuleSettings set SettingValue = @SettingValue where ModuleID = @ModuleID and SettingName = @SettingName", "@ModuleID", moduleId, "@SettingName", key, "@SettingValue", value) = 0 Then
                PortalData.Execute("insert into ModuleSettings (ModuleID, SettingName, SettingValue) values (@ModuleID, @SettingName, @SettingValue)", "@ModuleID", moduleId, "@SettingName", key, "@SettingValue", value)
            End If
        End Sub

        ''' <summary>
        ''' Loads the panes of every tab, sorted by tab, row and column. The adapter accepts changes
        ''' while filling, so each loaded row starts Unchanged. SaveSiteSettings therefore writes
        ''' only rows changed or added later, for example through UpdatePane.
        ''' </summary>
        Public Function GetSiteSettings() As SiteConfiguration
            Dim site As New SiteConfiguration
            site.Panes = PortalData.GetTable("select TabId, PaneName, [Row], [Column], Align, VAlign, width, height, BGColor, IfEmpty, IsFrame from Panes order by TabId, [Row], [Column]")
            Return site
        End Function

        ''' <summary>
        ''' Writes the panes of the given site settings, or of the request's when Nothing.
        ''' </summary>
        Public Sub SaveSiteSettings(ByVal siteSettings As SiteConfiguration)
            ' Calling with Nothing needs a request whose Items hold the SiteConfiguration under
            ' "SiteSettings"; otherwise the loop below fails on a null reference.
            If IsNothing(siteSettings) Then siteSettings = CType(HttpContext.Current.Items("SiteSettings"), SiteConfiguration)
            For Each row As DataRow In siteSettings.Panes.Rows
                ' Added and Modified rows both go through the update-then-insert below, so a new
                ' pane and an edited pane share one path.
                If row.RowState = DataRowState.Unchanged Then Continue For
                ' The flat name/value array is passed whole to the ParamArray, and Command reads
                ' it in pairs. The same array serves both the update and the insert.
                Dim values() As Object = {"@TabId", row("TabId"), "@PaneName", row("PaneName"), "@Row", row("Row"), "@Column", row("Column"), "@Align", row("Align"), "@VAlign", row("VAlign"),
                    "@width", row("width"), "@height", row("height"), "@BGColor", row("BGColor"), "@IfEmpty", row("IfEmpty"), "@IsFrame", row("IsFrame")}
                ' Rows are matched by TabId and PaneName only; Row and Column are written like any
                ' other attribute. When no row matches, as for a pane created by UpdatePane, the
                ' insert adds it.
                If PortalData.Execute("update Panes set [Row] = @Row, [Column] = @Column, Align = @Align, VAlign = @VAlign, width = @width, height = @height, BGColor = @BGColor, IfEmpty = @IfEmpty, IsFrame = @IsFrame where TabId = @TabId and PaneName = @PaneName", values) = 0 Then
                    PortalData.Execute("insert into Panes (TabId, PaneName, [Row], [Column], Align, VAlign, width, height, BGColor, IfEmpty, IsFrame) values (@TabId, @PaneName, @Row, @Column, @Align, @VAlign, @width, @height, @BGColor, @IfEmpty, @IsFrame)", values)
                End If
            Next
            ' AcceptChanges runs after the loop, so a second save writes nothing new. If a command
            ' throws partway, this line is never reached and the rows keep their state. A retry
            ' then rewrites them, and the update matches the rows that were already written.
            siteSettings.Panes.AcceptChanges()
        End Sub

        ''' <summary>
        ''' Sets this tab's order only; other tabs keep their numbers, so two tabs can share an
        ''' order.
        ''' </summary>
        Public Sub UpdateTabOrder(ByVal tabId As Integer, ByVal tabOrder As Integer)
            PortalData.Execute("update Tabs set TabOrder = @TabOrder where TabID = @TabID", "@TabID", tabId, "@TabOrder", tabOrder)
        End Sub

        ''' <summary>
        ''' Adds a tab that no role sees yet (UpdateTab sets its roles) and returns its id.
        ''' </summary>
        Public Function AddTab(ByVal portalId As Integer, ByVal tabName As String, ByVal tabOrder As Integer) As Integer
            ' The insert and SCOPE_IDENTITY run in one batch, so the identity comes from this
            ' insert's scope. CInt converts the numeric it returns. The mobile name starts as the
            ' tab name, with ShowMobile off.
            Return CInt(PortalData.Scalar("insert into Tabs (PortalID, TabName, TabOrder, AuthorizedRoles, MobileTabName, ShowMobile, AccessRights) values (@PortalID, @TabName, @TabOrder, '', @TabName, 0, ''); select SCOPE_IDENTITY()",
                "@PortalID", portalId, "@TabName", tabName, "@TabOrder", tabOrder))
        End Function

        Public Sub UpdateTab(ByVal portalId As Integer, ByVal tabId As Integer, ByVal tabName As String, ByVal tabOrder As Integer, ByVal authorizedRoles As String, ByVal mobileTabName As String, ByVal showMobile As Boolean, ByVal accessRights As String)
            ' The PortalID condition means a tab id from a different portal changes nothing.
            PortalData.Execute("update Tabs set TabName = @TabName, TabOrder = @TabOrder, AuthorizedRoles = @AuthorizedRoles, MobileTabName = @MobileTabName, ShowMobile = @ShowMobile, AccessRights = @AccessRights where TabID = @TabID and PortalID = @PortalID",
                "@PortalID", portalId, "@TabID", tabId, "@TabName", tabName, "@TabOrder", tabOrder, "@AuthorizedRoles", authorizedRoles, "@MobileTabName", mobileTabName, "@ShowMobile", showMobile, "@AccessRights", accessRights)
        End Sub

        ''' <summary>
        ''' Deletes the tab with its modules, their settings and its panes.
        ''' </summary>
        Public Sub DeleteTab(ByVal tabId As Integer)
            ' Module settings are deleted first because their subquery finds the tab's modules
            ' through Modules. Run after the Modules delete, it would match nothing and leave the
            ' settings behind.
            PortalData.Execute("delete from ModuleSettings where ModuleID in (select ModuleID from Modules where TabID = @TabID); delete from Modules where TabID = @TabID; delete from Panes where TabId = @TabID; delete from Tabs where TabID = @TabID", "@TabID", tabId)
        End Sub

        Public Function GetSingleModuleDefinition(ByVal moduleDefId As Integer) As ModuleDefinitionItem
            Dim definition As New ModuleDefinitionItem
            ' Only FriendlyName is filled. An id with no definition leaves the table empty, and
            ' Rows(0) throws.
            definition.FriendlyName = DBStr(PortalData.GetTable("select FriendlyName from ModuleDefinitions where ModuleDefID = @ModuleDefID", "@ModuleDefID", moduleDefId).Rows(0)("FriendlyName"))
            Return definition
        End Function

        ''' <summary>
        ''' Puts the module into the pane at the given order.
        ''' </summary>
        Public Sub UpdateModuleOrder(ByVal moduleId As Integer, ByVal moduleOrder As Integer, ByVal paneName As String)
            ' Other modules in the pane are not renumbered here, so orders may repeat;
            ' MoveModule's sort by ModuleOrder, then ModuleID, still gives them a fixed order.
            PortalData.Execute("update Modules set ModuleOrder = @ModuleOrder, PaneName = @PaneName where ModuleID = @ModuleID", "@ModuleID", moduleId, "@ModuleOrder", moduleOrder, "@PaneName", paneName)
        End Sub

        Public Sub MoveModuleUp(ByVal moduleId As Integer, ByVal paneName As String)
            ' A shift of -1 moves the module toward the lower orders, that is, earlier in the
            ' pane.
            MoveModule(moduleId, paneName, -1)
        End Sub

        Public Sub MoveModuleDown(ByVal moduleId As Integer, ByVal paneName As String)
            ' A shift of 1 moves the module toward the higher orders.
            MoveModule(moduleId, paneName, 1)
        End Sub

        ''' <summary>
        ''' Swaps the module with its neighbour in the pane and numbers the pane's modules 1, 2, 3...
        ''' </summary>
        Private Sub MoveModule(ByVal moduleId As Integer, ByVal paneName As String, ByVal shift As Integer)
            Dim ids As New ArrayList
            ' Lists the modules in the named pane on the moving module's own tab. ModuleID breaks
            ' ties so that equal orders still sort the same way each time.
            For Each row As DataRow In PortalData.GetTable("select ModuleID from Modules where PaneName = @PaneName and TabID = (select TabID from Modules where ModuleID = @ModuleID) order by ModuleOrder, ModuleID", "@ModuleID", moduleId, "@PaneName", paneName).Rows
                ids.Add(DBInt(row("ModuleID")))
            Next
            ' The result is -1 when the module is not in the named pane.
            Dim i As Integer = ids.IndexOf(moduleId)
            ' Nothing changes when the module is not found, is first and moving up, or is last and
            ' moving down.
            If i < 0 OrElse i + shift < 0 OrElse i + shift >= ids.Count Then Return
            ids(i) = ids(i + shift)
            ids(i + shift) = moduleId
            ' Every module in the pane is renumbered from 1. Example: ids 7, 5, 9 with orders 1,
            ' 3, 3, moving 9 up: i = 2 and the list becomes 7, 9, 5, so 7 gets order 1, 9 gets 2
            ' and 5 gets 3.
            For i = 0 To ids.Count - 1
                PortalData.Execute("update Modules set ModuleOrder = @ModuleOrder where ModuleID = @ModuleID", "@ModuleID", ids(i), "@ModuleOrder", i + 1)
            Next
        End Sub

        Public Sub DeleteModule(ByVal moduleId As Integer)
            ' The module's settings go before the module, as in DeleteTab.
            PortalData.Execute("delete from ModuleSettings where ModuleID = @ModuleID; delete from Modules where ModuleID = @ModuleID", "@ModuleID", moduleId)
        End Sub

        Public Sub UpdateModule(ByVal moduleId As Integer, ByVal moduleOrder As Integer, ByVal paneName As String, ByVal title As String, ByVal cacheTime As Integer, ByVal editRoles As String, ByVal showMobile As Boolean, ByVal accessRights As String, ByVal isFrame As Boolean)
            ' Overwrites every listed column of the module. As in UpdateModuleOrder, the other
            ' modules keep their orders.
            PortalData.Execute("update Modules set ModuleOrder = @ModuleOrder, PaneName = @PaneName, ModuleTitle = @ModuleTitle, CacheTime = @CacheTime, AuthorizedEditRoles = @AuthorizedEditRoles, ShowMobile = @ShowMobile, AccessRights = @AccessRights, IsFrame = @IsFrame where ModuleID = @ModuleID",
                "@ModuleID", moduleId, "@ModuleOrder", moduleOrder, "@PaneName", paneName, "@ModuleTitle", title, "@CacheTime", cacheTime, "@AuthorizedEditRoles", editRoles, "@ShowMobile", showMobile, "@AccessRights", accessRights, "@IsFrame", isFrame)
        End Sub

    End Class

    ''' <summary>
    ''' The site settings: the panes of every tab with their layout attributes. Named panes
    ''' (LeftPane, ContentPane, RightPane) have row and column 0; grid panes sit below ContentPane
    ''' at their row (from 1) and column (from 1).
    ''' </summary>
    Public Class SiteConfiguration

        ''' <summary>
        ''' Columns TabId, PaneName, Row, Column, Align, VAlign, width, height, BGColor, IfEmpty
        ''' ("", Hide or Pad) and IsFrame.
        ''' </summary>
        Public Panes As DataTable

        ''' <summary>
        ''' The pane's row, or Nothing when the tab has no settings for it.
        ''' </summary>
        Default Public ReadOnly Property Item(ByVal tabId As Integer, ByVal paneName As String) As DataRow
            Get
                ' This is a linear scan; the first row that matches is returned. Deleted rows are
                ' skipped because reading their values throws.
                For Each row As DataRow In Panes.Rows
                    ' The tab id must be equal; the pane name matches regardless of case. The row
                    ' itself is returned, so writing to it marks it Modified.
                    If row.RowState <> DataRowState.Deleted AndAlso DBInt(row("TabId")) = tabId AndAlso String.Equals(DBStr(row("PaneName")), paneName, StringComparison.OrdinalIgnoreCase) Then Return row
                Next
                Return Nothing
            End Get
        End Property

        ''' <summary>
        ''' Sets the pane's attributes here; Configuration.SaveSiteSettings writes them.
        ''' </summary>
        Public Sub UpdatePane(ByVal tabId As Integer, ByVal paneName As String, ByVal width As String, ByVal height As String, ByVal align As String, ByVal valign As String, ByVal bgColor As String, ByVal ifEmpty As String, ByVal isFrame As Boolean)
            ' An existing row keeps its Row and Column. Only a new row gets 0 and 0, so this
            ' method creates named panes, never grid panes.
            Dim row As DataRow = Me(tabId, paneName)
            If IsNothing(row) Then
                row = Panes.NewRow()
                row("TabId") = tabId
                row("PaneName") = paneName
                row("Row") = 0
                row("Column") = 0
                ' The new row is Added, and an edited existing row becomes Modified.
                ' SaveSiteSettings writes both kinds.
                Panes.Rows.Add(row)
            End If
            row("width") = width
            row("height") = height
            row("Align") = align
            row("VAlign") = valign
            row("BGColor") = bgColor
            row("IfEmpty") = ifEmpty
            row("IsFrame") = isFrame
        End Sub

    End Class

    Public Class ModuleDefinitionItem
        Public Property FriendlyName As String = ""
    End Class

    ''' <summary>
    ''' A tab in the banner's reordering; sorts by TabOrder.
    ''' </summary>
    Public Class TabItem
        Implements IComparable

        Public Property TabId As Integer
        Public Property TabName As String = ""
        Public Property TabOrder As Integer

        Public Function CompareTo(ByVal value As Object) As Integer Implements IComparable.CompareTo
            ' Compares by TabOrder alone, so two tabs with equal orders compare as 0. Passing an
            ' object that is not a TabItem throws InvalidCastException, and passing Nothing throws
            ' NullReferenceException.
            Return TabOrder.CompareTo(CType(value, TabItem).TabOrder)
        End Function
    End Class

    ''' <summary>
    ''' A module in the pane editor's list.
    ''' </summary>
    Public Class ModuleItem
        Public Property ModuleTitle As String = ""
        Public Property ModuleId As Integer
        Public Property ModuleDefId As Integer
        Public Property ModuleOrder As Integer
    End Class

    ''' <summary>
    ''' Commands on the portal database, with values passed as name/value pairs of parameters.
    ''' </summary>
    Friend Module PortalData

        Public Function Connection() As SqlConnection
            ' Each call gets a new connection that is not yet open; the callers below open it and
            ' dispose of it. A missing "Portal" connection string makes this line throw.
            Return New SqlConnection(ConfigurationManager.ConnectionStrings("Portal").ConnectionString)
        End Function

        Private Function Command(ByVal sql As String, ByVal connection As SqlConnection, ByVal parameters() As Object) As SqlCommand
            Dim cmd As New SqlCommand(sql, connection)
            ' Reads the array in pairs, so a final unpaired element is ignored. Example:
            ' ("@ModuleID", 5, "@PaneName", Nothing) gives @ModuleID = 5 and @PaneName = NULL.
            For i As Integer = 0 To parameters.Length - 2 Step 2
                ' Nothing is replaced by DBNull.Value, because a parameter whose value is Nothing
                ' is not sent at all. A name used twice in the SQL, like @TabName in AddTab, is
                ' served by one parameter.
                cmd.Parameters.AddWithValue(CStr(parameters(i)), If(parameters(i + 1), DBNull.Value))
            Next
            Return cmd
        End Function

        Public Function GetTable(ByVal sql As String, ByVal ParamArray parameters() As Object) As DataTable
            Dim table As New DataTable
            Using cn As SqlConnection = Connection(), adapter As New SqlDataAdapter(Command(sql, cn, parameters))
                ' Fill opens and closes the connection itself, so the returned table stays usable
                ' after the Using block disposes the connection.
                adapter.Fill(table)
            End Using
            Return table
        End Function

        ''' <summary>
        ''' Runs the command and returns the number of rows it changed.
        ''' </summary>
        Public Function Execute(ByVal sql As String, ByVal ParamArray parameters() As Object) As Integer
            Using cn As SqlConnection = Connection()
                cn.Open()
                ' The result is the number of rows changed. For a single update, 0 means no row
                ' matched, which the upserts rely on. The connection is disposed once the value is
                ' returned.
                Return Command(sql, cn, parameters).ExecuteNonQuery()
            End Using
        End Function

        Public Function Scalar(ByVal sql As String, ByVal ParamArray parameters() As Object) As Object
            Using cn As SqlConnection = Connection()
                cn.Open()
                ' Gives the first column of the first row. In AddTab the insert returns no rows,
                ' so that value is SCOPE_IDENTITY. A query that finds no row gives Nothing, as in
                ' a failed Login.
                Return Command(sql, cn, parameters).ExecuteScalar()
            End Using
        End Function

    End Module

End Namespace
