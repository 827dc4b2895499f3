' A portal module control that builds a main DataGrid and a matching totals DataGrid from XML
' column definitions, colors and sizes them from module settings, and keeps sort state across
' postbacks. BindData records the config path, loads it through LoadConfig and passes it to
' BindColumns, which rebuilds both grids' columns and then raises ColumnsBound so the host can
' supply data through DG and TG. SortOrder and CfgFile live in ViewState, while ConfigFileName and
' ShowTotalsGrid are plain fields that reset on every request. Grid events are re-raised to the
' host, and PreRender hides the totals row when ShowTotalsGrid is False.
Imports ASPNET.StarterKit.Portal
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Xml

Public Class CustomGrid
    Inherits PortalModuleControl
    Protected WithEvents GridArea As HtmlGenericControl
    Protected WithEvents TotalsArea As HtmlGenericControl
    Protected WithEvents TotalsDatagrid As DataGrid
    Protected WithEvents DataGrid As System.Web.UI.WebControls.DataGrid

    Public Event ColumnsBound(ByVal sender As Object)
    Public Event LayoutChanged(ByVal sender As Object)
    Public Event SortChanged(ByVal sender As Object)
    Public Event EditorUpdateConfig(ByVal sender As Object)
    Public Event DataGridItemDataBound(ByVal sender As Object, ByVal e As DataGridItemEventArgs)
    Public Event DataGridItemCommand(ByVal source As Object, ByVal e As DataGridCommandEventArgs)
    Public Event DataGridSelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)
    ''' <summary>
    ''' Defaults to True on every request because it is not kept in ViewState, so a host that hides
    ''' the totals must set ShowTotalsGrid each time.
    ''' </summary>
    Protected m_showTotalsGrid As Boolean = True
    Protected WithEvents TotalsRow As System.Web.UI.HtmlControls.HtmlTableRow
    ''' <summary>
    ''' Set only by BindData within the current request, so on a postback it is empty until BindData
    ''' runs again.
    ''' </summary>
    Private _configFileName As String = ""

#Region " Web Form Designer Generated Code "

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        InitializeComponent()
    End Sub

#End Region

    Public Property ConfigFileName() As String
        Get
            Return _configFileName
        End Get
        Set(ByVal Value As String)
            _configFileName = Value
        End Set
    End Property
    ''' <summary>
    ''' The sort key is kept in ViewState. Setting it immediately calls BindData with the current
    ''' ConfigFileName, which rebuilds columns only if BindData has already run with a file in this
    ''' request.
    ''' </summary>
    Public Property SortOrder() As String
        Get
            Return ViewState("SortOrder")
        End Get
        Set(ByVal Value As String)
            ViewState("SortOrder") = Value
            BindData(Me.ConfigFileName)
        End Set
    End Property
    ''' <summary>
    ''' Exposes the main grid so the host can set its data source and bind it after ColumnsBound.
    ''' </summary>
    Public ReadOnly Property DG() As DataGrid
        Get
            Return DataGrid
        End Get
    End Property
    ''' <summary>
    ''' Exposes the totals grid, whose columns BindColumns builds to line up with the main grid.
    ''' </summary>
    Public ReadOnly Property TG() As DataGrid
        Get
            Return TotalsDatagrid
        End Get
    End Property
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'DO NOT DELETE - Put your initialization code here!
    End Sub

    ''' <summary>
    ''' An empty ConfigFile clears ConfigFileName but leaves the existing columns untouched. A
    ''' non-empty one is also saved in CfgFile so ToggleSort can reload it on later postbacks.
    ''' </summary>
    Public Overridable Sub BindData(Optional ByVal ConfigFile As String = "")
        ConfigFileName = ConfigFile
        If ConfigFile <> "" Then
            CfgFile = ConfigFile
            Dim x As XMLDocumentEx = LoadConfig(ConfigFile)
            BindColumns(x)
        End If
    End Sub

    ''' <summary>
    ''' Builds a new document on every call, with no caching, and throws a generic exception when
    ''' LoadEx reports failure, so BindData and ToggleSort both propagate a load error.
    ''' </summary>
    Public Function LoadConfig(ByVal ConfigFile As String) As XMLDocumentEx
        Dim xDoc As New XMLDocumentEx("", "")
        If Not xDoc.LoadEx(ConfigFile, Nothing) Then
            Throw New Exception("Unable to load configuration information")
        End If
        Return xDoc

    End Function

    ''' <summary>
    ''' Clears both column collections first so repeated binds do not duplicate columns. Turning off
    ''' auto-generation means only the configured columns appear.
    ''' </summary>
    Private Sub BindColumns(ByVal xConfig As XMLDocumentEx)
        DataGrid.Columns.Clear()
        DataGrid.AutoGenerateColumns = False
        TotalsDatagrid.Columns.Clear()
        TotalsDatagrid.AutoGenerateColumns = False
        For Each c As System.Xml.XmlNode In xConfig.GetNodes(xConfig.GetRootNode(), "Data/Columns/BoundColumn")
            ' Each node gets its own Try, so a malformed node drops just that column and the loop
            ' continues.
            Try
                ' Nodes flagged IsSortColumn produce no grid column, but they stay in the document
                ' where ToggleSort's XPath can still match them.
                Dim sSortColumn As Boolean = xConfig.BoolAttribute(c, "IsSortColumn")
                If sSortColumn = False Then
                    'Add the column to the datagrid
                    Dim gcol As New BoundColumn()
                    Dim sField, sSortExpression, sDisplayTitle, sFormat As String
                    sField = xConfig(c, "DataField")
                    sSortExpression = xConfig(c, "SortExpression")
                    sDisplayTitle = xConfig(c, "HeaderText")
                    sFormat = xConfig(c, "DataFormatString")
                    gcol.DataField = sField
                    ' The header falls back to the field name, so a node with DataField "Amount"
                    ' and no HeaderText shows "Amount".
                    If sDisplayTitle <> "" Then
                        gcol.HeaderText = sDisplayTitle
                    Else
                        gcol.HeaderText = sField
                    End If
                    If sFormat <> "" Then gcol.DataFormatString = sFormat
                    If sSortExpression <> "" Then
                        Try
                            gcol.SortExpression = sSortExpression
                        Catch
                        End Try
                    End If
                    ' Apply Item and Header Style
                    ApplyStyle(gcol.HeaderStyle, xConfig, xConfig.GetNode(c, "HeaderStyle", False))
                    ApplyStyle(gcol.ItemStyle, xConfig, xConfig.GetNode(c, "ItemStyle", False))
                    ' Set after ApplyStyle, so configuration cannot turn cell wrapping back on.
                    gcol.ItemStyle.Wrap = False

                    DataGrid.Columns.Add(gcol)
                    ' The totals column copies the main column's field, styles, header and format
                    ' so the two grids' columns line up. It gets no SortExpression, so it cannot
                    ' be sorted.
                    Dim gTotalsCol As New BoundColumn
                    Try
                        gTotalsCol.DataField = sField

                        'Apply Item and Header Style
                        gTotalsCol.ItemStyle.CopyFrom(gcol.ItemStyle)
                        gTotalsCol.HeaderStyle.CopyFrom(gcol.HeaderStyle)
                        If sDisplayTitle <> "" Then
                            gTotalsCol.HeaderText = sDisplayTitle
                        Else
                            gTotalsCol.HeaderText = sField
                        End If
                        If sFormat <> "" Then gTotalsCol.DataFormatString = sFormat
                        TotalsDatagrid.Columns.Add(gTotalsCol)
                    Catch ex As Exception
                        'Do nothing
                    End Try
                End If
            Catch ex As Exception
                'Do nothing
            End Try

        Next
        ' Raised once after the loop, even when no columns were added.
        RaiseEvent ColumnsBound(Me)
    End Sub

    ''' <summary>
    ''' Leaves the style unchanged when the node is missing. Every error is swallowed, so a bad
    ''' attribute only skips that setting.
    ''' </summary>
    Private Sub ApplyStyle(ByVal Style As System.Web.UI.WebControls.TableItemStyle, _
                            ByVal ConfigDocument As XMLDocumentEx, _
                            ByVal StyleNode As System.Xml.XmlNode)
        Try
            If IsNothing(StyleNode) Then
                Exit Sub
            End If
            Dim sHorizontalAlign, sVerticalAlign As String
            Dim iWidth As Integer, iZoomedWidth As Integer
            sHorizontalAlign = ConfigDocument(StyleNode, "HorizontalAlign")
            sVerticalAlign = ConfigDocument(StyleNode, "VerticalAlign")
            iWidth = ConfigDocument.LongAttribute(StyleNode, "Width")
            ' ZoomedWidth overrides Width only in the zoomed view and only when non-zero. For
            ' example, Width 120 with ZoomedWidth 200 gives 200px when zoomed, while ZoomedWidth 0
            ' keeps 120px.
            If IsZoomed Then
                iZoomedWidth = ConfigDocument.LongAttribute(StyleNode, "ZoomedWidth")
                If iZoomedWidth <> 0 Then
                    iWidth = iZoomedWidth
                End If
            End If
            If iWidth <> 0 Then
                Try
                    Style.Width = New Unit(iWidth, UnitType.Pixel)
                Catch
                    'Do nothing
                End Try
            End If
            If sHorizontalAlign <> "" Then
                Try
                    ' Matching is case-insensitive, and any value other than left, right or center
                    ' leaves the alignment as it was.
                    Select Case LCase(sHorizontalAlign)
                        Case "left"
                            Style.HorizontalAlign = HorizontalAlign.Left
                        Case "right"
                            Style.HorizontalAlign = HorizontalAlign.Right
                        Case "center"
                            Style.HorizontalAlign = HorizontalAlign.Center
                    End Select
                Catch ex As Exception
                    'Do nothing
                End Try
            End If
            If sVerticalAlign <> "" Then
                Try
                    Select Case LCase(sVerticalAlign)
                        Case "top"
                            Style.VerticalAlign = VerticalAlign.Top
                        Case "middle"
                            Style.VerticalAlign = VerticalAlign.Middle
                        Case "bottom"
                            Style.VerticalAlign = VerticalAlign.Bottom
                    End Select
                Catch ex As Exception
                    'Do nothing
                End Try
            End If

        Catch ex As Exception
            'Do Nothing
        End Try

    End Sub

    ''' <summary>
    ''' Each color setting is applied to both grids, each inside its own Try, so an invalid HTML
    ''' color string is ignored for that grid only.
    ''' </summary>
    Public Overridable Sub ApplyLayout(ByVal ModuleID As Integer)
        Dim sColor As String
        Dim ModuleSettings As Hashtable = ASPNET.StarterKit.Portal.Configuration.GetModuleSettings(ModuleID)
        sColor = ""
        ' A missing key yields Nothing, which VB compares as equal to an empty string, so the
        ' color is skipped.
        sColor = ModuleSettings.Item("HeaderBGColor")
        If sColor <> "" Then
            Try
                DataGrid.HeaderStyle.BackColor = System.Drawing.ColorTranslator.FromHtml(sColor)
            Catch
                'Do Nothing
            End Try
            Try
                TotalsDatagrid.HeaderStyle.BackColor = System.Drawing.ColorTranslator.FromHtml(sColor)
            Catch
                'Do Nothing
            End Try
        End If

        sColor = ""
        sColor = ModuleSettings.Item("ItemBGColor")
        If sColor <> "" Then
            Try
                DataGrid.ItemStyle.BackColor = System.Drawing.ColorTranslator.FromHtml(sColor)
            Catch
                'Do Nothing
            End Try
            Try
                TotalsDatagrid.ItemStyle.BackColor = System.Drawing.ColorTranslator.FromHtml(sColor)
            Catch
                'Do Nothing
            End Try
        End If
        sColor = ""
        sColor = ModuleSettings.Item("AlternatingItemBGColor")
        If sColor <> "" Then
            Try
                DataGrid.AlternatingItemStyle.BackColor = System.Drawing.ColorTranslator.FromHtml(sColor)
            Catch
                'Do Nothing
            End Try
            Try
                TotalsDatagrid.AlternatingItemStyle.BackColor = System.Drawing.ColorTranslator.FromHtml(sColor)
            Catch
                'Do Nothing
            End Try
        End If

        sColor = ""
        sColor = ModuleSettings.Item("ForeColor")
        If sColor <> "" Then
            Try
                DataGrid.ForeColor = System.Drawing.ColorTranslator.FromHtml(sColor)
            Catch
                'Do Nothing
            End Try
            Try
                TotalsDatagrid.ForeColor = System.Drawing.ColorTranslator.FromHtml(sColor)
            Catch
                'Do Nothing
            End Try
        End If

        Dim iWidth As Integer = modUtil.IntValue(ModuleSettings.Item("GridWidth"))
        Dim iHeight As Integer = modUtil.IntValue(ModuleSettings.Item("GridHeight"))
        ' In the zoomed view, each zoomed dimension replaces the normal one separately, and only
        ' when it is non-zero.
        If IsZoomed Then
            Dim i As Integer
            Dim j As Integer
            i = modUtil.IntValue(ModuleSettings.Item("GridWidthZoomed"))
            j = modUtil.IntValue(ModuleSettings.Item("GridHeightZoomed"))
            If i <> 0 Then
                iWidth = i
            End If
            If j <> 0 Then
                iHeight = j
            End If
        End If
        ' With width 600 and height 0, the grid area gets "OVERFLOW-Y:auto;
        ' OVERFLOW-X:auto;width:600px;", so it scrolls inside a fixed-width box.
        If iWidth <> 0 Or iHeight <> 0 Then
            Dim sStyle As String = "OVERFLOW-Y:auto; OVERFLOW-X:auto;"
            If iWidth <> 0 Then
                sStyle &= "width:" & iWidth & "px;"
            End If
            If iHeight <> 0 Then
                sStyle &= "height:" & iHeight & "px;"
            End If
            GridArea.Attributes.Add("style", sStyle)
        End If
        ' The totals area takes only the width and a fixed height, so with width 600 it becomes
        ' ";OVERFLOW-X:auto;width:600px;;height:50". Because the height part is always appended,
        ' the totals area always receives a style attribute.
        Dim sStyle2 As String = ""
        If iWidth <> 0 Then
            sStyle2 &= ";OVERFLOW-X:auto;"
            If iWidth <> 0 Then
                sStyle2 &= "width:" & iWidth & "px;"
            End If
        End If
        sStyle2 &= ";height:50"
        If sStyle2 <> "" Then
            TotalsArea.Attributes.Add("style", sStyle2)
        End If
    End Sub

    ''' <summary>
    ''' Reloads the config from CfgFile and finds the column whose SortExpression matches exactly,
    ''' since XPath comparison is case-sensitive. If that column has an AltSortExpression, SortOrder
    ''' switches to it. Otherwise nothing changes and no event is raised here.
    ''' </summary>
    Private Sub ToggleSort(ByVal SortExpression As String)
        If CfgFile = "" Then Exit Sub
        Dim xDoc As XMLDocumentEx = LoadConfig(CfgFile)
        Dim n As System.Xml.XmlNode = xDoc.GetNode(xDoc.GetRootNode(), "Data/Columns/BoundColumn[@SortExpression='" & SortExpression & "']", False)
        If Not IsNothing(n) Then
            Dim sAltSort As String = xDoc(n, "AltSortExpression")
            If sAltSort <> "" Then
                SortOrder = sAltSort
                RaiseEvent SortChanged(Me)
            End If
        End If
    End Sub
    ''' <summary>
    ''' A repeat click on the current sort column is detected case-insensitively. If the "Name"
    ''' column's node has AltSortExpression "Name DESC", the first click on it sets "Name". The
    ''' second click toggles to "Name DESC". A third click sees "Name" differ from "Name DESC" and
    ''' sets "Name" again.
    ''' </summary>
    Private Sub DataGrid_SortCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridSortCommandEventArgs) Handles DataGrid.SortCommand
        If LCase(SortOrder) = LCase(e.SortExpression) Then
            'Let's see if our config file has a backup sort col
            ToggleSort(SortOrder)
        Else
            SortOrder = e.SortExpression
        End If
        ' Raised on every sort click, so a successful toggle raises SortChanged twice: once in
        ' ToggleSort and once here.
        RaiseEvent SortChanged(Me)
    End Sub
    ''' <summary>
    ''' Passes an editor layout change on to the host as this control's own LayoutChanged event.
    ''' </summary>
    Private Sub Editor_LayoutChanged()
        RaiseEvent LayoutChanged(Me)
    End Sub
    Private Sub Editor_UpdateConfig(ByVal sender As Object)
        RaiseEvent EditorUpdateConfig(Me)
    End Sub
    ''' <summary>
    ''' Re-raises the row event with the grid as sender, so host handlers see the DataGrid rather
    ''' than this control.
    ''' </summary>
    Private Sub DataGrid_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles DataGrid.ItemDataBound
        RaiseEvent DataGridItemDataBound(sender, e)
    End Sub
    Private Sub DataGrid_ItemCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles DataGrid.ItemCommand
        RaiseEvent DataGridItemCommand(source, e)
    End Sub
    Private Sub DataGrid_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles DataGrid.SelectedIndexChanged
        RaiseEvent DataGridSelectedIndexChanged(sender, e)
    End Sub

    ''' <summary>
    ''' Kept in ViewState so ToggleSort can reload the configuration on a postback, where
    ''' ConfigFileName is still empty.
    ''' </summary>
    Private Property CfgFile() As String
        Get
            Return ViewState("CfgFile")
        End Get
        Set(ByVal Value As String)
            ViewState("CfgFile") = Value
        End Set
    End Property
    Public Property ShowTotalsGrid() As Boolean
        Get
            Return m_showTotalsGrid
        End Get
        Set(ByVal Value As Boolean)
            m_showTotalsGrid = Value
        End Set
    End Property


    ''' <summary>
    ''' Hides the whole TotalsRow, not just the totals grid. Because this runs at PreRender,
    ''' ShowTotalsGrid can be changed up to that point in the request.
    ''' </summary>
    Private Sub Page_PreRender(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.PreRender
        If ShowTotalsGrid = False Then
            Dim c As Control = FindControl("TotalsRow")
            c.Visible = False
        End If
    End Sub

End Class
