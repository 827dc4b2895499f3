Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Xml
Imports System.Configuration
Imports ASPNET.StarterKit.Portal

Public Module modUtil

    ''' <summary>
    ''' While empty, LogEvent fills this in with the AppDomain friendly name on its first call.
    ''' </summary>
    Public LogApplicationName As String = ""

    Sub Unexpected(ByVal Exception As Exception)
        ' Goes both to the trace queues at ErrorsOnly and to the event log. The other overload
        ' only traces.
        Tracing.Trace("Unexpected exception: " & Exception.Message, Exception.StackTrace.ToString, Tracing.TraceLevel.ErrorsOnly)
        LogEvent("Unexpected exception: " & Exception.Message & vbCrLf & vbCrLf & Exception.StackTrace.ToString, EventLogEntryType.Error)
    End Sub


    '--------------------------------------------------------------------------------
    '
    ' Get a configuration value from an ASP.NET configuration (details below).
    '
    '--------------------------------------------------------------------------------

    ReadOnly Property PortalHome() As String
        Get
            Return NetSetting("PortalHome")
        End Get
    End Property

    ReadOnly Property NetSetting(ByVal SettingName As String) As String
        Get
            Return DBStr(ConfigurationManager.AppSettings(SettingName))
        End Get
    End Property


    ''' <summary>
    ''' Updates the first appSettings "add" element whose key matches exactly, case included, or
    ''' appends a new one. The file must already have a /configuration/appSettings element, and
    ''' every "add" must carry a key attribute. Saving web.config makes ASP.NET restart the
    ''' application.
    ''' </summary>
    Sub SetNetSetting(ByVal Key As String, ByVal Value As String)
        Try
            Dim scInfo As New XmlDocument
            Dim bFound As Boolean = False

            scInfo.Load(ApplicationDir & "\web.config")

            ' find the request type
            Dim nodes As XmlNodeList = scInfo.SelectNodes("/configuration/appSettings/add")
            For Each node As XmlNode In nodes
                If node.Attributes("key").Value = Key Then
                    node.Attributes("value").Value = Value
                    bFound = True
                    ' Only the first match is changed, so later duplicate keys keep their old
                    ' values.
                    Exit For
                End If
            Next

            If Not (bFound) Then
                Dim NewNode As XmlNode
                NewNode = scInfo.CreateNode(XmlNodeType.Element, "add", "")
                NewNode.Attributes.Append(scInfo.CreateAttribute("key"))
                NewNode.Attributes.Append(scInfo.CreateAttribute("value"))
                NewNode.Attributes("key").Value = Key
                NewNode.Attributes("value").Value = Value
                scInfo.SelectSingleNode("/configuration/appSettings").AppendChild(NewNode)
            End If

            scInfo.Save(ApplicationDir & "\web.config")
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ReadOnly Property IntSetting(ByVal SettingName As String) As Integer
        Get
            Return IntAmount(NetSetting(SettingName))
        End Get
    End Property

    ReadOnly Property IntAmount(ByVal Val As String) As Integer
        Get
            Try
                ' A blank, unparsable or overflowing value gives 0, so a setting of 0 cannot be
                ' told apart from a bad one.
                Return CType(Val, Integer)
            Catch Ex As Exception
            End Try
            Return 0
        End Get
    End Property

    ReadOnly Property BoolValue(ByVal Val As String) As Boolean
        Get
            Try
                ' Accepts "True" and "False" in any case, and numeric text, where "0" is False and
                ' other numbers are True. Anything else gives False.
                Return CType(Val, Boolean)
            Catch Ex As Exception
            End Try
            Return False
        End Get
    End Property

    ReadOnly Property NetBoolSetting(ByVal SettingName As String) As Boolean
        Get
            Try
                ' Same conversion as BoolValue. A missing or unreadable setting gives False.
                Return CType(DBStr(ConfigurationManager.AppSettings(SettingName)), Boolean)
            Catch ex As Exception

            End Try
            Return False
        End Get
    End Property

    ReadOnly Property IntValue(ByVal Val As String) As Integer
        Get
            Try
                ' Same conversion as IntAmount. Failure gives 0.
                Return CType(Val, Integer)
            Catch Ex As Exception
            End Try
            Return 0
        End Get
    End Property

    ''' <summary>
    ''' Single quotes are removed so the message cannot end the script string early. For example,
    ''' "Can't save" is shown as "Cant save". The page must be a PortalPage; otherwise the cast
    ''' fails and no alert is added, without any error.
    ''' </summary>
    Sub AddJavascriptAlert(ByVal Page As Web.UI.Page, ByVal Msg As String)
        Try
            Dim sEventScripts As String = ""
            Msg = Msg.Replace("\", "\\").Replace("'", "").Replace(vbCr, "\r").Replace(vbLf, "\n")
            sEventScripts &= "alert('" & Msg & "');" & vbCrLf
            DirectCast(Page, PortalPage).AddJavaScript(vbCrLf & sEventScripts)
        Catch Ex As Exception
        End Try
    End Sub


    ReadOnly Property OrgTypeName(ByVal OrgTypeID As Integer) As String
        Get
            ' 0 and the negative codes -2 to -4 have fixed names and are never looked up. Any
            ' other ID, including -1, is looked up, and an unknown ID gives "".
            Select Case OrgTypeID

                Case 0
                    Return "Any"

                Case -2
                    Return "Everyone"

                Case -3
                    Return "Authenticated"

                Case -4
                    Return "Unauthenticated"

                Case Else

                    Dim row As DataRow = OrgTypeRow(OrgTypeID)
                    If IsNothing(row) Then Return ""
                    Try
                        Return DBStr(row("Name"))
                    Catch Ex As Exception
                        Return ""
                    End Try

            End Select
        End Get

    End Property

    ReadOnly Property OrgName(ByVal OrgID As Integer) As String
        Get
            '
            ' Get an OrgName given its OrgID.
            '

            ' handle special orgnames
            If OrgID = 0 Then Return "Any"

            ' lookup the row
            Dim row As DataRow = OrgRow(OrgID)
            If IsNothing(row) Then Return ""

            ' get a value
            Try
                Return DBStr(row("Name"))
            Catch Ex As Exception
                Return ""
            End Try

        End Get
    End Property

    ReadOnly Property OrgOrgType(ByVal OrgID As Integer) As Integer
        Get
            '
            ' Get an Org OrgType given its OrgID.
            '
            If OrgID = 0 Then Return 0
            Dim row As DataRow = OrgRow(OrgID)
            ' A missing row gives 0, the same value returned for OrgID 0.
            If IsNothing(row) Then Return 0
            Try
                Return DBInt(row("OrgTypeID"))
            Catch Ex As Exception
            End Try
            Return 0
        End Get

    End Property

    ReadOnly Property OrgRightName(ByVal RightID As Integer) As String
        Get
            If RightID = 0 Then Return "Any"

            ' lookup the row
            Dim row As DataRow = OrgRightRow(RightID)
            If IsNothing(row) Then Return ""

            ' get a value
            Try
                Return DBStr(row("Name"))
            Catch Ex As Exception
                Return ""
            End Try

        End Get
    End Property

    ReadOnly Property OrgRoleName(ByVal RoleID As Integer) As String
        Get
            If RoleID = 0 Then Return "Any"

            ' lookup the row
            Dim row As DataRow = OrgRoleRow(RoleID)
            If IsNothing(row) Then Return ""

            ' get a value
            Try
                Return DBStr(row("Name"))
            Catch Ex As Exception
                Return ""
            End Try
        End Get
    End Property

    ReadOnly Property OrgTypeRow(ByVal OrgTypeID As Integer) As DataRow
        Get
            '
            ' Find and return the OrgType row given its OrgType ID
            '

            ' get the roles and rights set
            Dim ds As DataSet = PortalGlobals.RolesAndRights(False)

            ' get the org types table from the dataset
            Dim tbl As DataTable = ds.Tables("OrgTypesView")

            ' get the rows that match the specified org type id
            Dim view As New DataView(tbl)
            ' The ID is an integer, so no quoting is needed. For example, -1 gives "OrgTypeID=-1".
            ' Only the first matching row is returned.
            view.RowFilter = "OrgTypeID=" & OrgTypeID
            If view.Count < 1 Then Return Nothing
            Return view.Item(0).Row
        End Get
    End Property

    ReadOnly Property OrgRightRow(ByVal OrgRightID As Integer) As DataRow
        Get
            '
            ' Find and return the OrgRight row given its OrgRight ID
            '

            ' get the roles and rights set
            Dim ds As DataSet = PortalGlobals.RolesAndRights(False)

            ' get the org rights table from the dataset
            Dim tbl As DataTable = ds.Tables("OrgRightsView")

            ' get the rows that match the specified org right id
            Dim view As New DataView(tbl)
            ' Same lookup rule as OrgTypeRow: first matching row, or Nothing when none match.
            view.RowFilter = "OrgRightID=" & OrgRightID
            If view.Count < 1 Then Return Nothing
            Return view.Item(0).Row
        End Get
    End Property

    ReadOnly Property OrgRoleRow(ByVal OrgRoleID As Integer) As DataRow
        Get
            '
            ' Find and return the OrgRole row given its OrgRole ID
            '

            ' get the roles and rights set
            Dim ds As DataSet = PortalGlobals.RolesAndRights(False)

            ' get the org roles table from the dataset
            Dim tbl As DataTable = ds.Tables("OrgRolesView")

            ' get the rows that match the specified org role id
            Dim view As New DataView(tbl)
            ' Same lookup rule as OrgTypeRow: first matching row, or Nothing when none match.
            view.RowFilter = "OrgRoleID=" & OrgRoleID
            If view.Count < 1 Then Return Nothing
            Return view.Item(0).Row
        End Get
    End Property

    ReadOnly Property OrgRow(ByVal OrgID As Integer) As DataRow
        Get
            '
            ' Find and return the Org row given its Org ID
            '

            ' get the roles and rights set
            Dim ds As DataSet = PortalGlobals.RolesAndRights(False)

            ' get the orgs table from the dataset
            Dim tbl As DataTable = ds.Tables("OrgsView")

            ' get the rows that match the specified org id
            Dim view As New DataView(tbl)
            ' Same lookup rule as OrgTypeRow: first matching row, or Nothing when none match.
            view.RowFilter = "OrgID=" & OrgID
            If view.Count < 1 Then Return Nothing
            Return view.Item(0).Row
        End Get
    End Property

    ReadOnly Property GetMemberOrgIDs(ByVal ParentOrgTypeCode As String, ByVal ParentOrgCode As String, ByVal MemberOrgTypeCode As String) As Collection
        Get
            '
            ' Find and return the member org IDs
            '
            Dim colMemberOrgs As New Collection
            Try
                ' get the roles and rights set
                Dim ds As DataSet = PortalGlobals.RolesAndRights(False)

                ' get the member orgs table from the dataset
                Dim tbl As DataTable = ds.Tables("OrgAllMemberOrgsView")

                ' get all the rows that match the specified parent org and member org type
                Dim view As New DataView(tbl)
                ' The codes are placed inside single-quoted filter literals. A code that contains
                ' a quote makes the expression invalid, the exception is caught, and an empty
                ' collection is returned.
                view.RowFilter = "ParentOrgCode='" & ParentOrgCode & "' and ParentOrgTypeCode='" & ParentOrgTypeCode & "' and MemberOrgTypeCode='" & MemberOrgTypeCode & "'"
                ' The IDs come back as strings in member org code order, not ID order, in a
                ' 1-based Collection.
                view.Sort = "MemberOrgCode"
                For Each userview As DataRowView In view
                    colMemberOrgs.Add(DBStr(userview("MemberOrgID")))
                Next
            Catch ex As Exception
            End Try
            Return colMemberOrgs
        End Get
    End Property


    ReadOnly Property GetMemberOrgCodes(ByVal ParentOrgTypeCode As String, ByVal ParentOrgCode As String, ByVal MemberOrgTypeCode As String) As Collection
        Get
            '
            ' Find and return the member org codes
            '
            Dim colMemberOrgCodes As New Collection
            Try
                ' get the roles and rights set
                Dim ds As DataSet = PortalGlobals.RolesAndRights(False)

                ' get the member orgs table from the dataset
                Dim tbl As DataTable = ds.Tables("OrgAllMemberOrgsView")

                ' get all the rows that match the specified parent org and member org type
                Dim view As New DataView(tbl)
                ' Same filter rules as GetMemberOrgIDs. An invalid filter yields an empty
                ' collection.
                view.RowFilter = "ParentOrgCode='" & ParentOrgCode & "' and ParentOrgTypeCode='" & ParentOrgTypeCode & "' and MemberOrgTypeCode='" & MemberOrgTypeCode & "'"
                view.Sort = "MemberOrgCode"
                For Each userview As DataRowView In view
                    colMemberOrgCodes.Add(DBStr(userview("MemberOrgCode")))
                Next
            Catch ex As Exception
            End Try
            Return colMemberOrgCodes
        End Get
    End Property


    Function FileContents(ByVal FilePath As String) As String
        Dim contents As String
        Dim fs As System.IO.StreamReader

        ' Reads the whole file, detecting encoding from a byte order mark and otherwise reading
        ' UTF-8. A missing file throws.
        fs = System.IO.File.OpenText(FilePath)
        contents = fs.ReadToEnd
        fs.Close()
        Return contents

    End Function

    Sub WriteFile(ByVal FilePath As String, ByVal Contents As String)
        Dim fs As System.IO.StreamWriter

        ' FileMode.Create truncates an existing file or creates a new one.
        fs = New System.IO.StreamWriter(System.IO.File.Open(FilePath, IO.FileMode.Create, IO.FileAccess.Write))
        fs.Write(Contents)
        fs.Close()

    End Sub

    ReadOnly Property ApplicationPath() As String
        Get
            Return HttpContext.Current.Request.ApplicationPath
        End Get
    End Property

    ReadOnly Property ApplicationDir() As String
        Get
            ' Physical folder of the application root. It needs a current HTTP request, because
            ' HttpContext.Current is used.
            Return HttpContext.Current.Server.MapPath(ApplicationPath)
        End Get
    End Property


    ReadOnly Property ConfigDir() As String
        Get
            Return ApplicationDir & "\config"
        End Get
    End Property

    ReadOnly Property LoadQuery(ByVal QueryName As String) As String
        Get
            '
            ' Load the query from a file in the config folder
            '
            Dim qsql As String
            ' For example, QueryName "Orders" loads <application dir>\config\Queries\Orders.dbq. A
            ' missing file throws.
            qsql = FileContents(ConfigDir & "\Queries\" & QueryName & ".dbq")
            Return qsql
        End Get
    End Property

    Sub Unexpected(ByVal Msg As String, Optional ByVal Ex As Exception = Nothing)
        ' trace unexpected exceptions with useful information if you can.
        Dim fullmessage As String = Msg
        If Not (IsNothing(Ex)) Then
            fullmessage &= " (" & Ex.Message & ")"
        End If
        ' Traced at Low and never written to the event log.
        Tracing.Trace(fullmessage, "", Tracing.TraceLevel.Low)
    End Sub


    ReadOnly Property IsNegligible(ByVal Number As Double) As Boolean
        Get
            '
            ' return true if the number is negligible (currently we see it as 0.001)
            '

            Return Math.Abs(Number) < 0.001
        End Get
    End Property

    ''' <summary>
    ''' Late bound on Object. An object without a Visible member reads as False, and setting it does
    ''' nothing.
    ''' </summary>
    Property ControlVisible(ByVal Control As Object) As Boolean
        Get
            Try
                ControlVisible = Control.Visible
            Catch ex As Exception

            End Try
        End Get
        Set(ByVal Value As Boolean)
            Try
                Control.Visible = Value
            Catch ex As Exception

            End Try
        End Set
    End Property

    '
    ' These utility methods simplify some common tasks when dealing with tables, etc.
    '
    Function AddHtmlTableRow(ByVal Table As HtmlControls.HtmlTable, Optional ByVal CSSClass As String = "") As HtmlControls.HtmlTableRow
        ' add an HtmlRow to the table, with optional CSS class and return the new row.
        Dim row As New HtmlControls.HtmlTableRow
        Table.Rows.Add(row)
        If CSSClass <> "" Then row.Attributes.Add("Class", CSSClass)
        Return row
    End Function

    ''' <summary>
    ''' An empty argument leaves that attribute out, so an empty value can never be written.
    ''' </summary>
    Function AddHtmlTableCell(ByVal TableRow As HtmlControls.HtmlTableRow, Optional ByVal CSSClass As String = "", Optional ByVal Align As String = "", Optional ByVal Valign As String = "", Optional ByVal Colspan As String = "", Optional ByVal Width As String = "") As HtmlControls.HtmlTableCell
        ' add an HtmlCell to the table row, with optional CSS class and alignment attributes.
        Dim cell As New HtmlControls.HtmlTableCell
        If CSSClass <> "" Then cell.Attributes.Add("Class", CSSClass)
        If Align <> "" Then cell.Attributes.Add("align", Align)
        If Valign <> "" Then cell.Attributes.Add("valign", Valign)
        If Colspan <> "" Then cell.Attributes.Add("colspan", Colspan)
        If Width <> "" Then cell.Attributes.Add("width", Width)
        TableRow.Cells.Add(cell)
        Return cell
    End Function

    Function FindContainingControlByType(ByVal Control As Web.UI.Control, ByVal ContainerType As Web.UI.Control) As Web.UI.Control
        ' find the first parent control of the given type.  This function is recursive, so 
        ' if you have multiple levels of the same type, it will return the most immediate parent.
        Try
            ' Reaching the top of the tree without a match gives Nothing.
            If IsNothing(Control) Then Return Nothing                       ' make sure we didn't get all the way to the top of the tree
            ' A control matches when its type and the sample's type are the same, or when either
            ' type derives from the other. The search starts with the control itself, so a
            ' matching control returns itself.
            If Control.GetType.IsInstanceOfType(ContainerType) Or _
                Control.GetType.IsSubclassOf(ContainerType.GetType) Then    ' found a control of the specified type
                Return Control                                                  ' so return it!
            Else                                                            ' haven't found the right control yet
                Return FindContainingControlByType(Control.Parent, ContainerType)   ' keep looking
            End If
        Catch ex As Exception
        End Try
        Return Nothing
    End Function

    Function FindPortalModuleControl(ByVal Control As Web.UI.Control) As PortalModuleControl

        Try
            ' This instance serves only as a sample of the type to search for.
            Dim pmctl As New PortalModuleControl
            Return DirectCast(FindContainingControlByType(Control, pmctl), PortalModuleControl)
        Catch ex As Exception
        End Try
        Return Nothing

    End Function

    Function GetPortalModuleID(ByVal Control As Web.UI.Control) As Integer

        Try
            Dim pmc As PortalModuleControl = FindPortalModuleControl(Control)
            ' 0 means the control is not inside a portal module.
            If IsNothing(pmc) Then Return 0
            Return pmc.PortalModuleID
        Catch ex As Exception
        End Try
        Return 0

    End Function


    Sub LogEvent(ByVal sLogMessage As String, Optional ByVal EntryType As EventLogEntryType = EventLogEntryType.Information)
        Try
            ' use the application domain name as the event source if none is set
            If LogApplicationName = "" Then LogApplicationName = System.AppDomain.CurrentDomain.FriendlyName

            ' If it does not exist, then create
            If Not System.Diagnostics.EventLog.SourceExists(LogApplicationName) Then
                System.Diagnostics.EventLog.CreateEventSource(LogApplicationName, "Application")
            End If

            ' Sets the log message AppName is the name of the Event/Log
            System.Diagnostics.EventLog.WriteEntry(LogApplicationName, sLogMessage, EntryType)

        Catch
        End Try
    End Sub

    Function AddTableRow(ByVal Table As HtmlControls.HtmlTable) As HtmlControls.HtmlTableRow
        ' add an HtmlRow to the table and return the new row.
        Dim row As New HtmlControls.HtmlTableRow
        Table.Rows.Add(row)
        Return row
    End Function

    Function AddTableCell(ByVal TableRow As HtmlControls.HtmlTableRow) As HtmlControls.HtmlTableCell
        ' add an HtmlCell to the table row and return the new cell.
        Dim cell As New HtmlControls.HtmlTableCell
        TableRow.Cells.Add(cell)
        Return cell
    End Function
    ReadOnly Property Quoted(ByVal S As String) As String
        Get
            ' Inner quotes are not doubled. For example, a"b becomes "a"b".
            Return """" & S & """"
        End Get
    End Property
End Module

''' <summary>
''' Template for a DataGrid column. Only Item rows get a Delete link, so AlternatingItem, Footer and
''' SelectedItem rows render nothing. Header cells stay empty, and EditItem rows get an empty
''' TextBox.
''' </summary>
Public Class RemLinkColumnTemplate
    Implements ITemplate
    Dim templateType As ListItemType
    Dim columnName As String


    Sub New(ByVal type As ListItemType, ByVal ColName As String)
        templateType = type
        columnName = ColName
    End Sub

    Sub InstantiateIn(ByVal container As Control) Implements ITemplate.InstantiateIn

        ' Create the content for the <ItemTemplate>.
        Dim lc As New LinkButton
        lc.ID = "btnDelete"
        lc.Text = "Delete"
        ' The link stays hidden unless BindData succeeds. A row whose column value cannot be read
        ' as an integer therefore shows no link.
        lc.Visible = False

        Select Case templateType

            Case ListItemType.Header

            Case ListItemType.Item
                ' Add the delete link.
                AddHandler lc.DataBinding, AddressOf Me.BindData
                container.Controls.Add(lc)
                Exit Select

            Case ListItemType.EditItem
                ' Create an edit control of the column.
                Dim tb As New TextBox
                tb.Text = ""
                container.Controls.Add(tb)
        End Select
    End Sub

    ' When the DataGrid control raises the DataBinding event,
    ' it calls the event handler defined in the template.
    ' The BindData event handler shows the delete link and sets its
    ' command argument to the value of the template's column in the
    ' current record of the underlying data source.

    Sub BindData(ByVal sender As Object, ByVal e As EventArgs)
        Try
            ' Get the current record from the DataGrid control's
            ' underlying data source.
            Dim container As Control = sender.NamingContainer
            Dim dataItem As Object = sender.NamingContainer.DataItem

            ' Read the column value from the DataItem.
            Dim quantity As Integer = CInt(DataBinder.Eval(dataItem, columnName))
            Dim lc As LinkButton = DirectCast(sender, LinkButton)
            lc.Visible = True
            lc.CommandArgument = quantity
            ' DataGrid matches command names without regard to case, so this raises its
            ' DeleteCommand event.
            lc.CommandName = "delete"
        Catch ex As Exception

        End Try
    End Sub 'BindData
End Class 'RemLinkColumnTemplate
