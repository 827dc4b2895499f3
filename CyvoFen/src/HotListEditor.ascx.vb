' Edits the named hot lists of one portal module, each kept as a node under "HotLists" in the
' module's XML configuration with a sort expression, a category filter and an item filter.
' BindLists fills the name list box from that document, and BindHotList loads the selected list's
' settings into a sort text box and two checkbox lists filled from the database. The module ID and
' the last bound selection are kept in ViewState, so postback handlers and DoLayout act on the
' right module and rebind only when the selection changes. The add, delete and default-list
' buttons change the document, save it back, rebind the names and raise Changed, while the update
' button saves the checked values and sort text for the selected list.
Option Strict Off
Imports System.Data.SqlClient
Imports System.Xml
Imports System.Web.UI.WebControls
Imports ASPNET.StarterKit.Portal

Public Class HotListEditor
    Inherits System.Web.UI.UserControl
    Implements IEditor

    Protected WithEvents btnCreateDefaultLists As LinkButton
    Protected WithEvents HotListNames As System.Web.UI.WebControls.ListBox

    Protected WithEvents btnUpdateHotList As System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkAddHotList As LinkButton
    Protected HotListName As TextBox

    Public WithEvents Categories As CheckBoxList
    Public WithEvents Items As CheckBoxList


    Protected SortExpression As TextBox

    Protected WithEvents btnDeleteHotList As LinkButton
    Protected WithEvents TabStrip2 As Telerik.WebControls.RadTabStrip
    Protected WithEvents tbSpacer As Telerik.WebControls.Tab
    Protected WithEvents debug As System.Web.UI.WebControls.PlaceHolder

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Public Event Changed(ByVal sender As Object) Implements IEditor.Changed
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Put user code to initialize the page here
        Me.DataBind()
        Try

        Catch ex As Exception
            Dim l As New Label
            l.Text = ex.Message.ToString
            Me.FindControl("debug").Controls.Add(l)
        End Try

        ' The two checkbox lists sit inside the tab strip, so they are looked up through it here
        ' and stored in the fields that BindHotList and the update button use.
        Categories = CType(TabStrip2.FindControl("Categories"), CheckBoxList)
        Items = CType(TabStrip2.FindControl("Items"), CheckBoxList)

        ' Puts back the tab that TabStrip2_TabClick saved, so a postback does not reset the
        ' visible tab.
        If Not Me.ViewState("TabStrip2:SelectedTab") Is Nothing Then
            TabStrip2.SelectedIndex = Me.ViewState("TabStrip2:SelectedTab")
        End If

    End Sub

    Public Sub BindData(ByVal ModuleConfig As ModuleConfig, ByVal PortalSettings As PortalSettings, ByVal Settings As ModuleSettings) Implements IEditor.BindData
        ' Kept in ViewState through the ModuleID property, so click handlers on later postbacks
        ' still know the module even when BindData is not called.
        Me.ModuleID = Settings.ModuleId
        Tracing.Trace("[hotlist editor] BindData - moduleid = " & ModuleID, "", Tracing.TraceLevel.Verbose)
        BindLists()
        BindHotList()
    End Sub
    Private Sub BindLists()
        Tracing.Trace("[hotlist editor] Binding Hotlists: ", "", Tracing.TraceLevel.Verbose)
        Dim x As XMLDocumentEx = modCyvoFen.HotListConfig(ModuleID)
        If HotListNames.Items.Count > 0 Then HotListNames.Items.Clear()

        Dim n As XmlNode = x.GetNodeOrCreate(x.GetRootNode, "HotLists")

        Dim iHotListNo As Integer = 0
        ' Each child of the HotLists node is one list, and its Name value becomes the list box
        ' text.
        For Each hotlistnode As XmlNode In n
            iHotListNo = iHotListNo + 1
            Dim sHotListName As String = CStr(x(hotlistnode, "Name"))
            Tracing.Trace("[hotlist editor] Hotlist - " & sHotListName, "", Tracing.TraceLevel.Verbose)
            ' Values are positional ("List1", "List2", ...), so they shift after a delete; other
            ' code looks lists up by the item text, not by this value.
            HotListNames.Items.Add(New ListItem(sHotListName, "List" & iHotListNo))
        Next
        Tracing.Trace("[hotlist editor] Hotlists bound", "", Tracing.TraceLevel.Verbose)
    End Sub

    Private Sub BindHotList()
        ' Records which selection is now shown, so DoLayout can tell when the list box has moved
        ' away from it.
        SelectedIndex = HotListNames.SelectedIndex

        ' With nothing selected, the edit controls are hidden and the checkbox lists keep whatever
        ' they held before.
        If HotListNames.SelectedIndex = -1 Then
            btnUpdateHotList.Visible = False
            btnDeleteHotList.Visible = False
            SortExpression.Visible = False
            Exit Sub
        Else
            btnUpdateHotList.Visible = True
            btnDeleteHotList.Visible = True
            SortExpression.Visible = True

        End If
        Dim sHotListName As String = HotListNames.SelectedItem.Text
        SortExpression.Text = HotListSortExpression(ModuleID, sHotListName)


        Dim sCatFilterList As String = HotListCategoriesFilter(ModuleID, sHotListName)
        Dim arrCatFilterList As String() = Split(sCatFilterList, ";")
        Dim htCatFilterList As New System.Collections.Hashtable
        Dim colCatFilter As New Collection
        ' Entries go in lower case with themselves as the key, so matching ignores case; a
        ' duplicate key makes Add throw, and the empty Catch drops it.
        For Each catitem As String In arrCatFilterList
            Try

                colCatFilter.Add(LCase(catitem), LCase(catitem))
            Catch
            End Try
        Next
        ' Each distinct Name in tblNameMaj becomes one category checkbox, with the same text and
        ' value.
        Dim cn As New SqlClient.SqlConnection(modCyvoFen.CyvoFenConnectionString)
        Categories.Items.Clear()

        Dim dt As Data.DataTable

        dt = DataUtil.AddTable(Nothing, "Major", "select distinct(Name) from tblNameMaj order by name", cn, True)
        Dim dr As Data.DataRow
        Dim strValue As String
        For Each dr In dt.Rows
            strValue = DataUtil.DBStr(dr.Item("Name"))
            Dim item As New ListItem(strValue, strValue)
            Try
                ' Collection.Item throws on a missing key, so a name that is not in the saved
                ' filter falls into the Catch and stays unchecked.
                If colCatFilter.Item(LCase(strValue)) <> "" Then
                    item.Selected = True
                End If
            Catch ex As Exception
            End Try
            Categories.Items.Add(item)
        Next

        Dim sItemFilterList As String = HotListItemsFilter(ModuleID, sHotListName)
        Dim arrItemFilterList As String() = Split(sItemFilterList, ";")
        Dim htItemFilterList As New Hashtable
        Dim colItemFilter As New Collection
        For Each itemitem As String In arrItemFilterList
            Try

                colItemFilter.Add(LCase(itemitem), LCase(itemitem))
            Catch
            End Try
        Next
        Items.Items.Clear()

        ' One checkbox per inventory row, keyed by INV_NUMBER and checked by the same
        ' case-insensitive lookup as the categories.
        dt = GetInventoryItems(False)
        Dim inum As String
        For Each dr In dt.Rows
            inum = DataUtil.DBStr(dr.Item("INV_NUMBER"))
            Dim item As New ListItem(inum, inum)
            Try
                If colItemFilter.Item(LCase(inum)) <> "" Then
                    item.Selected = True
                End If
            Catch ex As Exception
            End Try

            Items.Items.Add(item)
        Next

    End Sub

    Public Sub DoLayout(ByVal ModuleConfig As ModuleConfig, ByVal PortalSettings As PortalSettings, ByVal Settings As ModuleSettings) Implements IEditor.DoLayout
        Me.ModuleID = Settings.ModuleId
        Tracing.Trace("[hotlist editor] DoLayout - moduleid = " & ModuleID, "", Tracing.TraceLevel.Verbose)
        ' Rebinding runs only when the selection differs from the last bound one, so a layout pass
        ' does not reload the database lists and wipe unsaved checks.
        If HotListNames.SelectedIndex <> SelectedIndex Then
            BindHotList()
        End If
    End Sub

    Public Sub Update(ByVal ModuleConfig As ModuleConfig, ByVal PortalSettings As PortalSettings, ByVal Settings As ModuleSettings) Implements IEditor.Update
        ' Reads the module's document and assigns it straight back; the filters themselves are
        ' saved by the update button, not here.
        Dim x As XMLDocumentEx = modCyvoFen.HotListConfig(Settings.ModuleId)
        modCyvoFen.HotListConfig(Settings.ModuleId) = x
    End Sub

    Private Sub lnkAddHotList_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkAddHotList.Click
        HotListName.Text = Trim(HotListName.Text)
        ' A name that is blank after trimming is ignored, so no list without a name gets added.
        If HotListName.Text = "" Then Exit Sub
        Dim x As XMLDocumentEx = modCyvoFen.HotListConfig(ModuleID)
        Dim n As System.Xml.XmlNode = HotListNode(x, HotListName.Text, True)
        ' The document is written back before BindLists reads it again, so the new name appears in
        ' the list box.
        HotListConfig(ModuleID) = x
        BindLists()
        RaiseEvent Changed(Me)

    End Sub

    Private Sub btnDeleteHotList_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnDeleteHotList.Click
        ' The delete button is shown only while a list is selected (see BindHotList), which keeps
        ' SelectedItem from being Nothing here.
        Dim strHotListName As String = HotListNames.SelectedItem.Text
        Dim x As XMLDocumentEx = modCyvoFen.HotListConfig(ModuleID)
        Dim n As System.Xml.XmlNode = HotListNode(x, strHotListName, False)
        If Not IsNothing(n) Then
            x.RemoveElement(n)
        End If
        HotListConfig(ModuleID) = x
        ' BindLists clears the list box, so its selection becomes -1 while the stored index stays
        ' as before; a later DoLayout sees the difference and hides the edit controls.
        BindLists()
        RaiseEvent Changed(Me)
    End Sub

    Private Sub btnUpdateHotList_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnUpdateHotList.Click
        If HotListNames.SelectedIndex = -1 Then
            btnUpdateHotList.Visible = False
            Exit Sub
        End If
        Dim sHotListName As String = HotListNames.SelectedItem.Text
        Dim sCategoryFilter As String = ""
        Dim item As ListItem
        For Each item In Categories.Items
            If item.Selected Then
                ' Checked values are joined with ";" in list order; with A and C checked the
                ' filter becomes "A;C", the form BindHotList splits again.
                If sCategoryFilter <> "" Then sCategoryFilter &= ";"
                sCategoryFilter &= Trim(item.Value)
            End If
        Next
        Dim sItemFilter As String = ""
        Dim itm As ListItem
        For Each itm In Items.Items
            If itm.Selected Then
                If sItemFilter <> "" Then sItemFilter &= ";"
                sItemFilter &= Trim(itm.Value)
            End If
        Next
        HotListCategoriesFilter(ModuleID, sHotListName) = sCategoryFilter
        HotListItemsFilter(ModuleID, sHotListName) = sItemFilter
        HotListSortExpression(ModuleID, sHotListName) = Trim(SortExpression.Text)
    End Sub
    Private Property ModuleID() As Integer
        Get
            ' Under Option Strict Off the stored Object is converted implicitly; if nothing was
            ' stored yet, the result is 0.
            Return ViewState("ModuleID")
        End Get
        Set(ByVal Value As Integer)
            ViewState("ModuleID") = Value
        End Set
    End Property

    Private Sub AddHotList(ByVal HotListName As String, ByVal SortExpression As String)
        Dim x As XMLDocumentEx = modCyvoFen.HotListConfig(ModuleID)
        Dim n As System.Xml.XmlNode = HotListNode(x, HotListName, True)
        ' The document is saved before the sort expression is set, because that setter gets only
        ' the module ID and the name, not this document.
        HotListConfig(ModuleID) = x
        modCyvoFen.HotListSortExpression(ModuleID, HotListName) = SortExpression
    End Sub
    Private Sub btnCreateDefaultLists_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnCreateDefaultLists.Click
        ' Each call reads and saves the configuration on its own; the second argument is stored as
        ' the list's sort expression, with DESC reversing the order.
        AddHotList("Top Sellers", "OfNetPct DESC")
        AddHotList("Bottom Sellers", "OfNetPct")
        AddHotList("High Profit $", "Profit DESC")
        AddHotList("High Profit %", "ProfitPct DESC")
        AddHotList("Low Profit $", "Profit")
        AddHotList("Low Profit %", "ProfitPct")

        ' The list box is rebuilt once, after all six lists have been added.
        BindLists()
        RaiseEvent Changed(Me)

    End Sub

    Private Sub HotListNames_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles HotListNames.SelectedIndexChanged
        ' An index past the end of the items is treated as no selection.
        If HotListNames.SelectedIndex > HotListNames.Items.Count - 1 Then HotListNames.SelectedIndex = -1
        SelectedIndex = HotListNames.SelectedIndex
        BindHotList()
    End Sub
    Private Property SelectedIndex() As Integer
        Get
            Try
                ' CInt turns a missing key into 0, so the -1 below is returned only when the
                ' stored value cannot be converted.
                Return CInt(Me.ViewState("SelIndex"))
            Catch
            End Try
            Return -1
        End Get
        Set(ByVal Value As Integer)
            Me.ViewState("SelIndex") = Value
        End Set
    End Property
    Private Sub TabStrip2_TabClick(ByVal sender As Object, ByVal args As Telerik.WebControls.TabStripEventArgs) Handles TabStrip2.TabClick
        ' The clicked tab's position in the strip is what Page_Load restores as TabStrip2.SelectedIndex.
        If Me.ViewState("TabStrip2:SelectedTab") Is Nothing Then
            ' The first click creates the key; later clicks overwrite the same entry with the new
            ' position.
            Me.ViewState.Add("TabStrip2:SelectedTab", TabStrip2.TabCollection.IndexOf(args.ClickedTab))
        Else
            Me.ViewState("TabStrip2:SelectedTab") = TabStrip2.TabCollection.IndexOf(args.ClickedTab)
        End If
    End Sub
End Class
