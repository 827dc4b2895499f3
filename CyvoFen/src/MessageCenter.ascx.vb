' Shows the current user's messages in a grid and lets them acknowledge, reply to, edit or delete
' one, or open a compose popup. Page_Load calls BindData on every request, which either shows the
' composer when the request's msgctrmode is compose, or loads, filters, sorts and binds the
' message data. Grid commands and the client doReply function both reach
' CustomGrid_DataGridItemCommand, which keeps the chosen message id in ViewState so that
' btnReply_Click, on a later postback, acts on that message. Each change is followed by
' BindData(True) so the grid shows the result.
#Region " Imports "
Imports Microsoft
Imports Microsoft.VisualBasic.Strings
Imports Microsoft.VisualBasic.Information
Imports System.Collections

Imports System.Configuration
Imports System.ComponentModel
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Drawing
Imports ASPNET.StarterKit.Portal

Imports modCyvoFen

#End Region

Public Class MessageCenter
    Inherits PortalModuleControl
    Implements IPostBackEventHandler

#Region " Web Form Designer Generated Code "

    Protected WithEvents CustomGrid As CustomGrid
    Protected WithEvents DaysBack As System.Web.UI.WebControls.DropDownList
    Protected WithEvents ModuleTitle As DesktopModuleTitle
    Protected WithEvents DaysPanel As System.Web.UI.WebControls.Panel
    Protected WithEvents ViewPanel As System.Web.UI.WebControls.Panel
    Protected WithEvents ComposePanel As System.Web.UI.WebControls.Panel
    Protected WithEvents Composer As MessageCenterComposer
    Protected WithEvents GridDiv As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents GridRow As System.Web.UI.HtmlControls.HtmlTableRow
    Protected WithEvents ResponseRow As System.Web.UI.HtmlControls.HtmlTableRow
    Protected WithEvents lblEditLabel As System.Web.UI.WebControls.Literal
    Protected WithEvents ResponseText As System.Web.UI.WebControls.TextBox
    Protected WithEvents btnReply As System.Web.UI.WebControls.Button
    Protected WithEvents ResponsePanel As System.Web.UI.WebControls.Panel

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

#End Region

#Region " Page_Init, Page_Load "

    Private Sub Page_Init(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Init
        'CODEGEN: This call is required by the ASP.NET Web Form Designer.
        InitializeComponent()
    End Sub

    Private Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ModuleTitle.ServerSide = True

        ' Runs on postbacks too, before the grid command and button events fire, so the grid's
        ' data source is set again on every request; handlers that change data bind a second time.
        BindData()

        ' The responders' names under a message (MessageItemColumnTemplate) call doReply, which posts
        ' the message id back to this module.
        Page.ClientScript.RegisterClientScriptBlock(GetType(MessageCenter), "doReply", "function doReply(responderUserID, messageID, responseID) { " & Page.ClientScript.GetPostBackEventReference(Me, "").Replace("''", "messageID") & "; }", True)
    End Sub

#End Region

#Region " Properties "
    Public ReadOnly Property Mode() As String
        Get
            ' When the key is absent LCase returns an empty string, which BindData treats as the
            ' list view.
            Return LCase(Request("msgctrmode"))
        End Get
    End Property

    Private _mailBoxName As String = ""
    Public Property MailboxName() As String
        Get
            Return _mailBoxName
        End Get
        Set(ByVal Value As String)
            _mailBoxName = Value
        End Set
    End Property

    ''' <summary>
    ''' MailboxName holds the lowercased MailBox module setting. An empty value, or one starting
    ''' with both, shows both directions, so inbox gives incoming only, outbox gives outgoing only,
    ''' and any other text shows neither.
    ''' </summary>
    Private ReadOnly Property ShowIncoming() As Boolean
        Get
            If MailboxName = "" Then Return True
            If MailboxName.StartsWith("in") Then Return True
            If MailboxName.StartsWith("both") Then Return True
            Return False
        End Get
    End Property

    ''' <summary>
    ''' When both are false, the filter gets no direction or date term and DaysPanel is hidden.
    ''' </summary>
    Private ReadOnly Property ShowOutgoing() As Boolean
        Get
            If MailboxName = "" Then Return True
            If MailboxName.StartsWith("out") Then Return True
            If MailboxName.StartsWith("both") Then Return True

            Return False
        End Get
    End Property

    ''' <summary>
    ''' The dropdown value is text converted to Integer. If reading it fails, the error is traced
    ''' and 3 is returned. The setter selects the item whose value matches; an unmatched value gives
    ''' an IndexOf of -1.
    ''' </summary>
    Private Property DaysToShow() As Integer
        Get
            Try
                Return DaysBack.SelectedItem.Value
            Catch ex As Exception
                Tracing.Trace("Error accessing 'DaysToShow' in message center module", "", Tracing.TraceLevel.ErrorsOnly)
            End Try
            Return 3
        End Get
        Set(ByVal Value As Integer)
            Try
                DaysBack.SelectedIndex = DaysBack.Items.IndexOf(DaysBack.Items.FindByValue(Value))
            Catch ex As Exception
                Tracing.Trace("Error accessing 'DaysToShow' in message center module", "", Tracing.TraceLevel.ErrorsOnly)
            End Try
        End Set
    End Property

#End Region

    Private Sub BindComposer()
        ModuleTitle.Visible = False


    End Sub

    Private Sub BindData(Optional ByVal ForceRefresh As Boolean = False)
        Select Case Mode
            Case "compose"
                BindComposer()
                ComposePanel.Visible = True
                ViewPanel.Visible = False
                Exit Sub
            Case Else
                ModuleTitle.Visible = True
                ComposePanel.Visible = False
                ViewPanel.Visible = True


                ' The day choices 0 through 14 are built only on the first request, with 3 as the
                ' default. A zoomed first request takes daysback from the request, which the
                ' non-zoomed view writes into ZoomArgs below, so zooming keeps the same window.
                ' Zero or negative values keep 3.
                If Not IsPostBack Then
                    DaysBack.Items.Clear()

                    Dim i As Integer
                    For i = 0 To 14
                        DaysBack.Items.Add(i)
                    Next

                    DaysBack.SelectedIndex = 0
                    DaysToShow = 3

                    If Not IsPostBack And IsZoomed Then
                        Dim tempDays As Integer = IntAmount(Request("daysback"))
                        If tempDays > 0 Then
                            DaysToShow = tempDays
                        End If
                    End If
                End If

                Dim settings As Hashtable = ASPNET.StarterKit.Portal.Configuration.GetModuleSettings(ModuleId)

                MailboxName = LCase(settings.Item("MailBox"))

                Dim ds As DataSet
                ds = GetMessageData2(True)

                Session("MessageData") = ds

                Dim dv As New DataView(ds.Tables("Messages"))

                ' With no rows, no data source is set, so an edit command on this request fails
                ' inside its Try and closes the response panel.
                If dv.Count < 1 Then
                    CustomGrid.DG.Visible = False
                    CustomGrid.TG.Visible = False
                Else
                    Try
                        ' A saved grid sort order wins; otherwise rows are ordered by Direction,
                        ' then newest first. A sort expression the view rejects is ignored.
                        If Me.CustomGrid.SortOrder <> "" Then
                            dv.Sort = Me.CustomGrid.SortOrder
                        Else
                            dv.Sort = "Direction, DatePosted DESC"
                        End If
                    Catch ex As Exception

                    End Try

                    Dim filter As String

                    ' For user 42, incoming only, the filter becomes IsCancelled=0 and
                    ' PosterUserID <> 42 and 42<>0 and (PosterUserID=42 OR DatePosted >=
                    ' 'cutoff'). The 42<>0 term hides every row when the current id is 0. With
                    ' both directions shown, the user's own posts pass at any age while others'
                    ' posts must fall inside the window.
                    filter = "IsCancelled=0"

                    If ShowIncoming And Not ShowOutgoing Then
                        filter &= " and PosterUserID <> " & PortalUser.CurrentUserID & " and " & PortalUser.CurrentUserID & "<>0"
                    End If

                    ' Outgoing only shows just the user's own posts, with no date window, because
                    ' the window is added only when incoming is shown.
                    If ShowOutgoing And Not ShowIncoming Then
                        filter &= " and PosterUserID = " & PortalUser.CurrentUserID
                    End If

                    If ShowIncoming Then
                        Dim tempFromDate As String
                        ' The cutoff is midnight of today minus the window, in the current
                        ' culture's general date format; a window of 0 lets through only today's
                        ' messages from others.
                        tempFromDate = FormatDateTime(Date.Today.AddDays(-1 * DaysToShow), DateFormat.GeneralDate)

                        filter &= " and (PosterUserID=" & PortalUser.CurrentUserID & " OR DatePosted >= '" & tempFromDate & "')"
                    End If

                    dv.RowFilter = filter

                    CustomGrid.DG.EnableViewState = True
                    CustomGrid.TG.EnableViewState = True

                    CustomGrid.BindData(ConfigFileName)
                    CustomGrid.ApplyLayout(ModuleId)
                    ' The edit command reads this view back from DG.DataSource later in the same
                    ' request.
                    CustomGrid.DG.DataSource = dv
                    CustomGrid.DG.DataBind()

                    Try
                        CustomGrid.TG.DataSource = Nothing
                        CustomGrid.TG.DataBind()
                    Catch ex As Exception

                    End Try
                    CustomGrid.DG.Visible = True
                    CustomGrid.TG.Visible = False
                End If

        End Select

        DaysPanel.Visible = ShowIncoming

        Dim lit As New LiteralControl
        Dim f As String = "msgctrmode=compose"
        Dim u, ut As String
        Dim h, w As Integer
        u = "compose"
        w = 500
        h = 500
        ' The query text is the same msgctrmode=compose that Mode checks at the top of BindData,
        ' and 500 and 500 are passed as width and height.
        ut = "javascript:popModule(" & TabID & "," & ModuleId & ", '" & f & "','" & u & "'," & w & "," & h & ",'no')"

        lit.Text = "<a href=" & Quoted(ut) & " target='_self'><img src='images/sendmsg.gif' border=0></a>"

        ModuleTitle.PlaceHolder.Controls.Clear()
        ModuleTitle.PlaceHolder.Controls.Add(lit)

        If Not IsZoomed Then
            ' Outside the zoomed view, the grid sits in a scrolling div 10% taller than DG's
            ' height value, so 200 becomes 220.
            GridDiv.Attributes.Add("style", "OVERFLOW: auto; HEIGHT:" & (CustomGrid.DG.Height.Value * 1.1))
            ModuleTitle.ZoomArgs = "daysback=" & DaysToShow
        End If

        CustomizeEditor()


    End Sub

    Private Sub CustomizeEditor()
    End Sub

    Private Sub CustomGrid_EditorUpdateConfig(ByVal sender As Object) Handles CustomGrid.EditorUpdateConfig
    End Sub

    Private ReadOnly Property ConfigFileName() As String
        Get
            Return Server.MapPath("config/reports/Messages.config")
        End Get
    End Property


    ''' <summary>
    ''' Body is inserted at index 1, right after the first column the layout built, so at least one
    ''' column must already exist. ResponseType is appended last. Each column uses its template
    ''' class for every item type and sorts on its field name.
    ''' </summary>
    Private Sub CustomGrid_ColumnsBound(ByVal sender As Object) Handles CustomGrid.ColumnsBound

        Dim DG As DataGrid = CustomGrid.DG

        DG.AllowSorting = True

        Dim BodyColumn As New TemplateColumn
        BodyColumn.HeaderTemplate = New MessageItemColumnTemplate(ListItemType.Header, "Body")
        BodyColumn.ItemTemplate = New MessageItemColumnTemplate(ListItemType.Item, "Body")
        BodyColumn.EditItemTemplate = New MessageItemColumnTemplate(ListItemType.EditItem, "Body")
        BodyColumn.FooterTemplate = New MessageItemColumnTemplate(ListItemType.Footer, "Body")
        BodyColumn.ItemStyle.HorizontalAlign = WebControls.HorizontalAlign.Left
        BodyColumn.ItemStyle.VerticalAlign = WebControls.VerticalAlign.Top
        BodyColumn.HeaderStyle.Width = New Unit("300", WebControls.UnitType.Pixel)
        BodyColumn.ItemStyle.Width = New Unit("300", WebControls.UnitType.Pixel)
        BodyColumn.SortExpression = "Body"
        DG.Columns.AddAt(1, BodyColumn)


        Dim ResponseColumn As TemplateColumn
        ResponseColumn = New TemplateColumn
        ResponseColumn.HeaderTemplate = New MessageAckColumnTemplate(ListItemType.Header, "ResponseType")
        ResponseColumn.ItemTemplate = New MessageAckColumnTemplate(ListItemType.Item, "ResponseType")
        ResponseColumn.EditItemTemplate = New MessageAckColumnTemplate(ListItemType.EditItem, "ResponseType")
        ResponseColumn.FooterTemplate = New MessageAckColumnTemplate(ListItemType.Footer, "ResponseType")
        ResponseColumn.ItemStyle.HorizontalAlign = WebControls.HorizontalAlign.Center
        ResponseColumn.ItemStyle.VerticalAlign = WebControls.VerticalAlign.Top
        ResponseColumn.SortExpression = "ResponseType"
        DG.Columns.Add(ResponseColumn)
    End Sub

    Private Sub CustomGrid_DataGridItemCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles CustomGrid.DataGridItemCommand
        Dim Cmd As String = LCase(e.CommandName)
        ' IntAmount's result is stored in a String and compared with 0 by implicit conversion. A
        ' zero id leaves CurrentMessageID unchanged, so the command then acts on the message
        ' chosen earlier.
        Dim ID As String = IntAmount(e.CommandArgument)

        Select Case Cmd
            Case "ack", "reply", "delete", "edit"

                If ID <> 0 Then
                    CurrentMessageID = ID
                End If

                Select Case Cmd

                    ' The button text Send is what btnReply_Click checks to create a response
                    ' rather than edit.
                    Case "reply"
                        ResponsePanel.Visible = True
                        ResponseRow.Visible = True
                        btnReply.Text = "Send"
                        lblEditLabel.Text = "Response:"


                    ' An acknowledgement is recorded as a response with empty texts.
                    Case "ack"
                        CreateMessageResponse(CurrentMessageID, "", "")
                        BindData(True)

                    Case "delete"
                        DeleteMessage(CurrentMessageID)
                        BindData(True)


                    Case "edit"
                        ResponsePanel.Visible = True
                        ResponseRow.Visible = True
                        Try
                            ' Replacing the RowFilter selects the one message by id, and <br /> is
                            ' turned back into line breaks, the reverse of what btnReply_Click
                            ' stores. A missing row or an unset data source is traced and closes
                            ' the panel.
                            Dim DV As DataView = CustomGrid.DG.DataSource

                            DV.RowFilter = "MessageID=" & CurrentMessageID
                            ResponseText.Text = CStr(DV.Item(0).Item("body")).Replace("<br />", vbNewLine)
                            btnReply.Text = "Update"
                            lblEditLabel.Text = "Edit:"

                        Catch ex As Exception
                            Tracing.Trace("Error loading message for edit in message center module", "", Tracing.TraceLevel.ErrorsOnly)
                            ResponseText.Text = ""
                            ResponsePanel.Visible = False
                            ResponseRow.Visible = False
                        End Try

                End Select
        End Select
    End Sub


    Private Sub btnReply_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnReply.Click
        ' The button text decides the action: Send creates a response to CurrentMessageID, and
        ' Update replaces its body. Line breaks are stored as <br />. Blank text after trimming is
        ' refused with a browser alert, and the panel stays open.
        ResponseText.Text = Trim(ResponseText.Text)

        If ResponseText.Text = "" Then
            AddJavascriptAlert(Page, "You can not submit blank text.")
            Exit Sub
        End If

        If btnReply.Text = "Send" Then
            CreateMessageResponse(CurrentMessageID, "", Trim(ResponseText.Text).Replace(vbNewLine, "<br />"))
        ElseIf btnReply.Text = "Update" Then
            EditMessage(CurrentMessageID, Trim(ResponseText.Text).Replace(vbNewLine, "<br />"))
        End If

        ResponseText.Text = ""
        BindData(True)
        ResponsePanel.Visible = False
        ResponseRow.Visible = False
    End Sub

    ''' <summary>
    ''' doReply opens the reply to the message, as its Respond link does.
    ''' </summary>
    Public Sub RaisePostBackEvent(ByVal eventArgument As String) Implements IPostBackEventHandler.RaisePostBackEvent
        ' The command carries no grid item; the argument is the message id text from doReply,
        ' which the handler turns into an integer.
        CustomGrid_DataGridItemCommand(Me, New DataGridCommandEventArgs(Nothing, Me, New CommandEventArgs("reply", eventArgument)))
    End Sub

    ''' <summary>
    ''' Kept in ViewState so that the id chosen by one postback is still known when the Send or
    ''' Update click arrives on the next.
    ''' </summary>
    Public Property CurrentMessageID() As Integer
        Get
            Return IntValue(ViewState("CurrentMessageID"))
        End Get
        Set(ByVal Value As Integer)
            ViewState("CurrentMessageID") = Value
        End Set
    End Property

End Class
