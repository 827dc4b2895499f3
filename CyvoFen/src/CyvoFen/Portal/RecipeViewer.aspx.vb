Imports System.Xml
Imports System.Web.UI.HtmlControls
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web
Imports System.Web.Mail
Imports System.Web.Security
Imports System.Net.Dns
Imports System.Web.MobileControls
Imports System.IO
Imports System.Data.SqlClient
Imports System.Text
Imports System.Configuration
Imports CyvoFen.Recipe.DataObjects
Imports System.Collections.Generic
Imports System.Security.Principal
Imports System.Web.Services
Imports System.Web.Script.Services
Imports System.Web.Script.Serialization
Imports RecipeItem

Namespace CyvoFen.Portal
Public Partial Class RecipeViewer
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Displays one recipe and lets the user switch between panels on the same page: recipe
    ''' details, a media list or carousel, a single-media viewer, and a history list. Page_Load
    ''' reads the query string into the m_ fields, builds the RecipeItem and makes sure both session
    ''' history lists exist. On a first request it records history, the view count and a tracking
    ''' row, then picks a panel through SetVisible, which toggles visibility and calls LoadPanels to
    ''' fill the panels from RecipeItem. Each navigation handler appends a ClickHistoryItem to the
    ''' session through AddtoClickHistorySession, and cmdBack_Click removes entries to replay an
    ''' earlier handler or redirect. GetMedia is a shared web method that returns HTML for the
    ''' dotted id LoadMediaPanel writes into carousel panel IDs.
    ''' </summary>
    Private m_RecipeId As Guid
    ''' <summary>
    ''' Language and group stay Guid.Empty when the query string omits lid or gid. TrackUsage then
    ''' leaves out the GroupId column, and variation and language links carry the empty language id
    ''' forward.
    ''' </summary>
    Private m_LanguageId As Guid = Guid.Empty
    Private m_GroupId As Guid = Guid.Empty
    ''' <summary>
    ''' Set from var=true. AddToHistory uses it to choose between resetting and extending the
    ''' variation history, and it is copied into every history entry built by GetRecipeHistoryItem.
    ''' </summary>
    Private m_ReferredVariation As Boolean = False
    ''' <summary>
    ''' Built once per request in Page_Load. Every loader reads its tables, and RefreshData is
    ''' called on it before any panel is built.
    ''' </summary>
    Private m_RecipeItem As RecipeItem
    ''' <summary>
    ''' Holds the RecipeImageId of the item shown in the viewer, not the ImageId column.
    ''' ImageViewerImageButtonClickLoad sets it, and AddtoClickHistorySession copies it into a click
    ''' entry only while the viewer panel is visible. cmdBack_Click later sends it as iid.
    ''' </summary>
    Private m_ImageId As Guid = Guid.Empty

    ''' <summary>
    ''' Page_Load has no Handles clause, so it is wired to the Load event here. Without this line
    ''' nothing on the page would be populated.
    ''' </summary>
    Public Sub New()
        AddHandler Me.Load, AddressOf Page_Load
    End Sub

    ''' <summary>
    ''' Shows the recipe of the query (rid, in language lid, from group gid; var=true when reached
    ''' from a variation). A first request adds it to the histories, counts the view and shows the
    ''' recipe, or with panel=image the recipe's images (iid: the image viewer of that recipe image);
    ''' clickHistory=false keeps the request out of the click history. A postback rebuilds the image
    ''' list, whose buttons raise their clicks.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As Object, ByVal e As EventArgs)
        ' rid is required. If it is absent, QueryString returns Nothing; if it is malformed, the
        ' Guid constructor throws. Either way the request fails before anything else runs.
        m_RecipeId = New Guid(Request.QueryString("rid"))
        ' In Visual Basic, a Nothing string compares equal to "". A missing lid or gid therefore
        ' counts as empty, and the field keeps Guid.Empty instead of throwing.
        If Request.QueryString("lid") <> "" Then m_LanguageId = New Guid(Request.QueryString("lid"))
        If Request.QueryString("gid") <> "" Then m_GroupId = New Guid(Request.QueryString("gid"))
        ' Only the exact lowercase text "true" sets the flag. cmdBack_Click and
        ' cmdBackButton_Click lowercase Boolean.ToString when they build URLs so that they match
        ' this test.
        m_ReferredVariation = (Request.QueryString("var") = "true")
        m_RecipeItem = New RecipeItem(m_RecipeId, m_GroupId, m_LanguageId)
        ' Both lists are created lazily here. AddToHistory and LoadHistoryPanel can then cast the
        ' session values without null checks on any request that passed through Page_Load.
        If Session("RecipeHistory") Is Nothing Then Session("RecipeHistory") = New List(Of RecipeHistoryItem)
        If Session("RecipeVariationHistory") Is Nothing Then Session("RecipeVariationHistory") = New List(Of RecipeHistoryItem)

        ' Controls built in code are not kept across postbacks. The image list is rebuilt here so
        ' its ImageButtons, whose IDs are RecipeImageIds, exist again and can raise their Click
        ' events. Returning early stops postbacks from adding history, view counts or tracking
        ' rows.
        If IsPostBack Then
            ' Images must be loaded before LoadImagesPanel reads RecipeTable(Images).
            m_RecipeItem.RefreshData()
            LoadImagesPanel()
            Return
        End If
        ' The order matters here. History is updated first, so the front of RecipeHistory is the
        ' current recipe before any panel or click entry is built.
        AddToHistory()
        IncrementViewCount()
        TrackUsage(Context.User.Identity.Name, m_GroupId, m_RecipeId, Guid.Empty)
        ' cmdBack_Click adds clickHistory=false when it redirects. Setting the flag makes the
        ' AddtoClickHistorySession call below skip exactly one append, so the replayed view is not
        ' recorded a second time.
        If Request.QueryString("clickHistory") = "false" Then passSaveSession = True
        ' Any panel value other than "image", including none, shows the recipe. panel=image with
        ' an iid opens that media item in the viewer. panel=image without iid goes through
        ' cmdImages_Click.
        If Request.QueryString("panel") <> "image" Then
            SetVisible(pnlRecipeView)
            AddtoClickHistorySession(ClickFrom.PageLoad, pnlRecipeView, Nothing, Nothing)
        ElseIf Request.QueryString("iid") <> "" Then
            ' ImageViewerImageButtonClick reads the RecipeImageId from the sender's ID. A
            ' throwaway ImageButton carries the iid value in that ID, and the event args are
            ' passed as Nothing.
            Dim imageButton As New ImageButton
            imageButton.ID = Request.QueryString("iid")
            ImageViewerImageButtonClick(imageButton, Nothing)
        Else
            ' cmdImages is passed as the sender so a click entry recorded later can replay the
            ' handler with a real button.
            cmdImages_Click(cmdImages, Nothing)
        End If
    End Sub

    ''' <summary>
    ''' The entry name is the first Titles row's RecipeDetailName with &amp;nbsp; removed. ImageId
    ''' stays Guid.Empty until AddtoClickHistorySession sets it.
    ''' </summary>
    Private Function GetRecipeHistoryItem(ByVal referredVariation As Boolean) As RecipeHistoryItem
        Return New RecipeHistoryItem(m_RecipeItem.GetValue(RecipeDataType.Titles, "RecipeDetailName", 0).Replace("&nbsp;", ""), m_RecipeId, m_LanguageId, m_GroupId, referredVariation)
    End Function

    ''' <summary>
    ''' Serialized to JSON by SetQuantityColumn. JavaScriptSerializer writes public fields and
    ''' readable properties, and Id is write-only, so each item appears as Description plus
    ''' ColumnClass.
    ''' </summary>
    <Serializable()> _
    Structure Quantity
        Dim Description As String
        Private m_id As Guid
        Public WriteOnly Property Id() As Guid
            Set(ByVal value As Guid)
                m_id = value
            End Set
        End Property
        ''' <summary>
        ''' The class name is "Q" followed by the 36-character lowercase form that Guid.ToString
        ''' produces. An unset id gives "Q" plus the empty Guid text.
        ''' </summary>
        Public ReadOnly Property ColumnClass() As String
            Get
                Return "Q" & m_id.ToString()
            End Get
        End Property
    End Structure


    ''' <summary>
    ''' One visited recipe. The same shape is used in RecipeHistory, RecipeVariationHistory and as
    ''' ClickHistoryItem.RecipeValues, which cmdBack_Click and cmdBackButton_Click turn back into
    ''' RecipeViewer URLs.
    ''' </summary>
    Private Class RecipeHistoryItem
        Public RecipeId As Guid
        Public LanguageId As Guid
        Public GroupId As Guid
        Public ImageId As Guid
        Public RecipeName As String
        Public ReferredVariation As Boolean = False

        Public Sub New(ByVal Name As String, ByVal rid As Guid, ByVal lid As Guid, ByVal gid As Guid, ByVal var As Boolean)
            RecipeName = Name
            RecipeId = rid
            LanguageId = lid
            GroupId = gid
            ReferredVariation = var
        End Sub
    End Class

    ''' <summary>
    ''' Records enough about one navigation for cmdBack_Click to repeat it: the target panel, the
    ''' source as a ClickFrom value, the original sender and args to pass back into that handler,
    ''' and the raw rid text. RecipeValues is filled in after construction by
    ''' AddtoClickHistorySession.
    ''' </summary>
    Private Class ClickHistoryItem

        Public pnlControl As Panel
        Public clickFrom As Integer
        Public sender As Object
        Public e As System.Web.UI.ImageClickEventArgs
        Public RecipeValues As RecipeHistoryItem
        Public rid As String

        Public Sub New(ByVal pnl As Panel, ByVal click As Integer, ByVal fromsender As Object, ByVal frome As System.Web.UI.ImageClickEventArgs, ByVal prid As String)
            rid = prid
            pnlControl = pnl
            clickFrom = click
            sender = fromsender
            e = frome
        End Sub
    End Class

    ''' <summary>
    ''' The values start at 0 in declared order. They are stored as integers in
    ''' ClickHistoryItem.clickFrom and matched by the Select in cmdBack_Click, so adding a source
    ''' needs a matching case there.
    ''' </summary>
    Private Enum ClickFrom As Integer
        ImageViewerImageButtonClick = 0
        cmdHistory_Click
        cmdHistoryButton_Click
        cmdImages_Click
        cmdHome_Click
        cmdBack_Click
        PageLoad
    End Enum

    Public ReadOnly Property PortalVersion() As String
        Get
            Return ASPNET.StarterKit.Portal.Global.PortalVersion
        End Get

    End Property

    ''' <summary>
    ''' Reads the RV1Mode app setting as a Boolean. Text such as "True" or "false" converts
    ''' directly. A missing or unconvertible value makes CType throw, and the Catch turns that into
    ''' False.
    ''' </summary>
    Private ReadOnly Property IsRV1Mode() As Boolean
        Get
            Try
                Return CType(ConfigurationManager.AppSettings("RV1Mode"), Boolean)
            Catch
                Return False
            End Try
        End Get
    End Property

    ''' <summary>
    ''' A one-shot flag in session. While it is True, the next AddtoClickHistorySession call resets
    ''' it to False and records nothing. An unset session value converts to False.
    ''' </summary>
    Private Property passSaveSession() As Boolean
        Get
            Return Session("flgClickHistory")
        End Get
        Set(ByVal value As Boolean)
            Session("flgClickHistory") = value
        End Set
    End Property

    ''' <summary>
    ''' Written by cmdBack_Click with the rid of the entry it replays, and reset to Nothing whenever
    ''' the back handlers leave the page.
    ''' </summary>
    Private Property sessionRid() As String
        Get
            Return CType(Session("sessionRid"), String)
        End Get
        Set(ByVal value As String)
            Session("sessionRid") = value
        End Set
    End Property

    ''' <summary>
    ''' Looks up a title text by key through RecipeItem.GetTitle. LoadRecipePanel passes it to
    ''' rdRecipe together with UtensilTitle.
    ''' </summary>
    Public ReadOnly Property NoteTitle() As String
        Get
            Return m_RecipeItem.GetTitle("RecipeDetailNoteText")
        End Get
    End Property

    Public ReadOnly Property UtensilTitle() As String
        Get
            Return m_RecipeItem.GetTitle("RecipeDetailUtensilText")
        End Get
    End Property

    ''' <summary>
    ''' Inserts one row into Recipe.Tracking for each view of a recipe or media item. It is Shared
    ''' so that the shared GetMedia web method can call it. GroupId and RecipeImageId appear in the
    ''' column list, the VALUES list and the parameters only when they are not Guid.Empty, so all
    ''' three stay aligned. Example: with both empty, the statement has four columns (TrackingId,
    ''' UserIdentity, RecipeId, TrackingDate) and four matching parameters.
    ''' </summary>
    Public Shared Sub TrackUsage(ByVal userIdentity As String, ByVal groupId As Guid, ByVal recipeId As Guid, ByVal recipeImageId As Guid)
        Dim query As New StringBuilder
        query.Append("INSERT ")
        query.Append("INTO ")
        query.Append("[dbo].[Recipe.Tracking] ")
        query.Append("(")
        query.Append("[TrackingId] ")
        query.Append(",[UserIdentity] ")
        ' The same empty-Guid test is repeated for the column, the value placeholder and the
        ' parameter. All three must change together, or the column and value counts stop matching.
        If Not groupId = Guid.Empty Then
            query.Append(",[GroupId] ")
        End If
        query.Append(",[RecipeId] ")
        If Not recipeImageId = Guid.Empty Then
            query.Append(",[RecipeImageId] ")
        End If
        query.Append(",[TrackingDate]")
        query.Append(") ")
        query.Append("VALUES ")
        query.Append("(")
        query.Append("@TrackingId")
        query.Append(",@UserIdentity")
        If Not groupId = Guid.Empty Then
            query.Append(",@GroupId")
        End If
        query.Append(",@RecipeId")
        If Not recipeImageId = Guid.Empty Then
            query.Append(",@RecipeImageId")
        End If
        query.Append(",@TrackingDate")
        query.Append(")")

        ' The Using blocks close the connection even if ExecuteNonQuery throws. The exception
        ' still reaches the caller, so a failed tracking insert fails the page request or web
        ' method call.
        Using c As New System.Data.SqlClient.SqlConnection(ConfigurationManager.ConnectionStrings("Recipe").ConnectionString)
            Using cmd As New System.Data.SqlClient.SqlCommand(query.ToString, c)
                ' Each row gets a new Guid key and the web server's local time from Now.
                cmd.Parameters.AddWithValue("@TrackingId", Guid.NewGuid)
                ' A null identity name is stored as an empty string so the parameter always has a
                ' value.
                cmd.Parameters.AddWithValue("@UserIdentity", If(userIdentity, String.Empty))
                If Not groupId = Guid.Empty Then
                    cmd.Parameters.AddWithValue("@GroupId", groupId)
                End If
                cmd.Parameters.AddWithValue("@RecipeId", recipeId)
                If Not recipeImageId = Guid.Empty Then
                    cmd.Parameters.AddWithValue("@RecipeImageId", recipeImageId)
                End If
                cmd.Parameters.AddWithValue("@TrackingDate", Now)
                cmd.Connection.Open()
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Calls the Recipe.UpdateViewCount stored procedure for m_RecipeId with a 90-second timeout.
    ''' Page_Load calls it only on first requests, so postbacks do not count as views. Any database
    ''' error is rethrown after the Finally block closes and disposes the connection and command.
    ''' </summary>
    Private Sub IncrementViewCount()

        Dim command As New SqlCommand
        Dim command_connection As New SqlConnection
        command_connection.ConnectionString = ConfigurationManager.ConnectionStrings("Recipe").ConnectionString
        command.Connection = command_connection
        command.CommandText = "[Recipe.UpdateViewCount]"
        command.CommandType = CommandType.StoredProcedure
        command.CommandTimeout = 90

        command.Parameters.Add(New SqlParameter("@recipeID", m_RecipeId))

        Try
            command.Connection.Open()
            command.ExecuteNonQuery()
        Catch ex As Exception
            Throw ex
        Finally
            If Not command Is Nothing Then
                command.Connection.Close()
                command.Connection.Dispose()
                command.Dispose()
            End If
        End Try


    End Sub

    ''' <summary>
    ''' Rebuilds the media, variation and language areas from freshly refreshed data on every call.
    ''' The recipe panel is built only when requested, and cmdImages_Click asks for it to be
    ''' skipped. The RV1Mode control follows the app setting each time.
    ''' </summary>
    Private Sub LoadPanels(ByVal includeRecipePanel As Boolean)

        m_RecipeItem.RefreshData()


        RV1Mode.Visible = IsRV1Mode

        If includeRecipePanel Then LoadRecipePanel()

        Dim flgMediaCarousel As Boolean = False
        ' TryParse leaves the flag False for a missing or unrecognised setting, so the plain image
        ' list is the default. Only text that Boolean.TryParse accepts as true, such as "true" or
        ' "True", selects the carousel.
        Boolean.TryParse(m_RecipeItem.GetSettingValue("EnableMediaCarousel"), flgMediaCarousel)

        If flgMediaCarousel Then
            LoadMediaPanel()
        Else
            LoadImagesPanel()
        End If

        LoadVariations()
        LoadLanguages()
    End Sub

    ''' <summary>
    ''' Queues a client call to doPanelResize with the panel's rendered id. RegisterStartupScript
    ''' drops a second script with the same type and key, so a new Guid key lets every call in one
    ''' request render its script.
    ''' </summary>
    Private Sub ClientPanelRefresh(ByVal control As Panel)
        ScriptManager.RegisterStartupScript(Page, Page.GetType, Guid.NewGuid().ToString, "doPanelResize('" & control.ClientID & "');", True)
    End Sub

    ''' <summary>
    ''' Shows exactly the panel passed in by comparing references against the six known panels, and
    ''' hides the rest. It then rebuilds all panels and queues the client resize. Callers that fill
    ''' pnlImageViewer do so before calling this, because LoadPanels clears and refills
    ''' pnlImagesView but not the viewer. cmdHistory_Click fills the history panel afterwards.
    ''' </summary>
    Private Sub SetVisible(ByVal Control As Panel)
        pnlGroupView.Visible = Control Is pnlGroupView
        pnlImagesView.Visible = Control Is pnlImagesView
        pnlImageViewer.Visible = Control Is pnlImageViewer
        pnlLanguageView.Visible = Control Is pnlLanguageView
        pnlRecipeView.Visible = Control Is pnlRecipeView
        pnlHistoryView.Visible = Control Is pnlHistoryView
        LoadPanels(True)
        ClientPanelRefresh(Control)
    End Sub

    ''' <summary>
    ''' The rdRecipe properties must be set before DoRecipeDisplay, which renders from them.
    ''' cmdImages is only switched on here; LoadImagesPanel and LoadMediaPanel switch it off when
    ''' the recipe has no media.
    ''' </summary>
    Private Sub LoadRecipePanel()

        rdRecipe.UtensilTitle = UtensilTitle
        rdRecipe.NoteTitle = NoteTitle
        rdRecipe.GroupId = m_GroupId
        rdRecipe.RecipeItem = m_RecipeItem

        rdRecipe.DoRecipeDisplay()

        If m_RecipeItem.RecipeTable(RecipeDataType.Images).Rows.Count > 0 Then
            cmdImages.Visible = True
        End If

        SetQuantityColumn()
    End Sub

    ''' <summary>
    ''' Passes the quantity columns to the client script. When the Variables table has rows, each
    ''' ColumnHeaders row becomes a Quantity, and the list is written as a global JavaScript
    ''' variable named recipeQuantities under the fixed key quantitiesVar, so it registers once per
    ''' page. When EnableQuantityColumnFilter is true, the column selection saved in a per-recipe
    ''' cookie is applied at startup through toggleQuantity.
    ''' </summary>
    Private Sub SetQuantityColumn()

        If m_RecipeItem.RecipeData.Tables(RecipeDataType.Variables).Rows.Count > 0 Then
            Dim jsonQuantities As String = String.Empty
            Dim quantities As New List(Of Quantity)
            For Each row As DataRow In m_RecipeItem.RecipeData.Tables(RecipeDataType.ColumnHeaders).Rows
                Dim q As New Quantity
                ' The column id is lowercased before parsing. Guid parsing ignores case, and
                ' ColumnClass comes out lowercase either way, so it matches the lowercase form
                ' used elsewhere on the client.
                q.Id = New Guid(row.Item("RecipeDetailColumnID").ToString.ToLower())
                q.Description = row.Item("RecipeDetailColumnName").ToString.Replace("&nbsp;", "")
                quantities.Add(q)
            Next
            Dim serializer As JavaScriptSerializer = New JavaScriptSerializer()

            ClientScript.RegisterClientScriptBlock(Page.GetType(), "quantitiesVar", String.Format("var recipeQuantities = {0};", serializer.Serialize(quantities).ToString), True)
        End If

        Dim flgQuantities As Boolean = False

        Boolean.TryParse(m_RecipeItem.GetSettingValue("EnableQuantityColumnFilter"), flgQuantities)

        If flgQuantities Then

            Dim cookieValue As String = String.Empty
            ' The cookie name is the lowercase recipe Guid followed by ".selectedQ", so each
            ' recipe remembers its own column choice.
            Dim cookiekey As String = String.Format("{0}.selectedQ", m_RecipeId.ToString().ToLower())

            If Not Request.Cookies(cookiekey) Is Nothing Then
                cookieValue = Request.Cookies(cookiekey).Value
            End If

            ' A missing cookie passes an empty string. JavaScriptStringEncode escapes quotes and
            ' backslashes so the cookie text stays a single string argument inside the
            ' single-quoted call.
            ScriptManager.RegisterStartupScript(Page, Page.GetType, Guid.NewGuid.ToString, String.Format("toggleQuantity('{0}');", HttpUtility.JavaScriptStringEncode(cookieValue)), True)

        End If

    End Sub

    ''' <summary>
    ''' Builds the "Recipe History" panel from the session RecipeHistory list, newest first because
    ''' AddToHistory inserts at index 0. Each entry loads its Recipe object to get the system id and
    ''' the creation and modification dates. The new/modified-image flag handed to each button comes
    ''' from that entry's recipe system setting.
    ''' </summary>
    Private Sub LoadHistoryPanel()
        Dim ctrl As New HtmlGenericControl("div")
        ctrl.Attributes.Add("class", "PanelDiv")

        Dim header As New Literal
        header.Text = "<div class=""GroupHeader"" style=""padding-bottom:50px;"">Recipe History</div>"
        ctrl.Controls.Add(header)

        Dim recipeButton As HTMLRecipeButton

        Dim flgNewModifiedImages As Boolean = False

        Boolean.TryParse(m_RecipeItem.GetSettingValue("EnabledNewModifiedImagesInHistoryPage"), flgNewModifiedImages)

        Dim lst As List(Of RecipeHistoryItem) = CType(Session("RecipeHistory"), List(Of RecipeHistoryItem))
        ' The loop shows at most the first 24 entries, and the Count check stops it early for
        ' shorter lists. Example: with 30 entries, items 0 to 23 are shown; with 5, only items 0
        ' to 4.
        For i As Integer = 1 To 24
            If Not lst Is Nothing AndAlso lst.Count >= i Then
                Dim item As RecipeHistoryItem = lst.Item(i - 1)
                ' Each shown entry costs one Recipe lookup, so a full list means 24 lookups per
                ' history view.
                Dim r As New CyvoFen.Recipe.DataObjects.Recipe(item.RecipeId)
                recipeButton = New HTMLRecipeButton

                Dim flgSystemNewModifiedImages As Boolean = RecipeSystem.RecipeSystems(r.SystemID).EnabledNewModifiedImagesInHistoryPage

                recipeButton.Create(r.SystemID, item.GroupId, item.RecipeId, item.LanguageId, item.RecipeName, r.UserCreatedDate, r.UserModifiedDate, flgSystemNewModifiedImages, "RecipeHistory", ".", "none", "none")
                ctrl.Controls.Add(recipeButton.RecipeContainerButton)
            End If
        Next
        pnlHistoryView.Controls.Add(ctrl)
    End Sub

    ''' <summary>
    ''' Keeps RecipeHistory as a most-recent-first list of recipe and language pairs without
    ''' duplicates. A pair already in the list moves to the front; a new pair is inserted at the
    ''' front. It then updates RecipeVariationHistory depending on whether this visit came from a
    ''' variation link. The list is not trimmed here; LoadHistoryPanel only displays the first 24
    ''' entries.
    ''' </summary>
    Private Sub AddToHistory()
        Dim found As Boolean = False
        For Each item As RecipeHistoryItem In CType(Session("RecipeHistory"), List(Of RecipeHistoryItem))

            ' Entries match on recipe and language only. A revisit through another group moves the
            ' old entry, which keeps its original GroupId and name.
            If item.RecipeId = m_RecipeId AndAlso item.LanguageId = m_LanguageId Then
                CType(Session("RecipeHistory"), List(Of RecipeHistoryItem)).Remove(item)
                CType(Session("RecipeHistory"), List(Of RecipeHistoryItem)).Insert(0, item)
                found = True
                ' The loop must exit right after changing the list. Continuing a For Each over a
                ' List that was just modified throws on the next step.
                Exit For
            End If
        Next

        If Not found Then
            Dim item As RecipeHistoryItem = GetRecipeHistoryItem(False)
            ' When RecipeDetailName is empty, the RecipeName title is used as the display name.
            If item.RecipeName.Length = 0 Then
                item.RecipeName = m_RecipeItem.GetValue(RecipeDataType.Titles, "RecipeName", 0).Replace("&nbsp;", "")
            End If
            CType(Session("RecipeHistory"), List(Of RecipeHistoryItem)).Insert(0, item)
        End If

        Dim recipeHistory As RecipeHistoryItem = CType(Session("RecipeHistory"), List(Of RecipeHistoryItem)).Item(0)

        Dim RecipeVariationHistoryItem As RecipeHistoryItem = GetRecipeHistoryItem(m_ReferredVariation)

        ' A normal visit resets the variation trail to this recipe alone. A variation visit
        ' prepends only when the trail's front differs from the current recipe, which is now
        ' RecipeHistory's front. Example: view A, giving [A], then follow variation B with
        ' var=true, giving [B, A]. cmdBackButton_Click later returns to item 1 (A) and drops B. If
        ' the trail is empty on a variation visit, nothing is added.
        If Not m_ReferredVariation Then
            CType(Session("RecipeVariationHistory"), List(Of RecipeHistoryItem)).Clear()
            CType(Session("RecipeVariationHistory"), List(Of RecipeHistoryItem)).Insert(0, RecipeVariationHistoryItem)
        Else
            If CType(Session("RecipeVariationHistory"), List(Of RecipeHistoryItem)).Count > 0 Then
                If CType(Session("RecipeVariationHistory"), List(Of RecipeHistoryItem)).Item(0).RecipeId <> CType(Session("RecipeHistory"), List(Of RecipeHistoryItem)).Item(0).RecipeId Then
                    CType(Session("RecipeVariationHistory"), List(Of RecipeHistoryItem)).Insert(0, RecipeVariationHistoryItem)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns the HTML for one media item and its notes, for the carousel on the client. The id is
    ''' the four-part dotted value that LoadMediaPanel writes into each carousel panel ID. An empty
    ''' id returns an empty string. A part that is not a Guid throws, and no matching row makes the
    ''' Rows(0) access throw. groupId is used only for the tracking row.
    ''' </summary>
    <WebMethod()> _
    Public Shared Function GetMedia(ByVal id As String) As String
        Dim mediaHtml As String = String.Empty

        If id.Length > 0 Then

            Dim languageId As Guid = Guid.Empty
            Dim groupId As Guid = Guid.Empty
            Dim recipeId As Guid = Guid.Empty
            Dim imageId As Guid = Guid.Empty
            Dim query As New StringBuilder

            'id holds LanguageId.GroupId.RecipeId.ImageId
            languageId = New Guid(id.Split(".")(0))
            ' Each part is taken from a fresh Split. An id with fewer than four dot-separated
            ' parts throws IndexOutOfRangeException.
            groupId = New Guid(id.Split(".")(1))
            recipeId = New Guid(id.Split(".")(2))
            imageId = New Guid(id.Split(".")(3))

            query.Append("SELECT ")
            query.Append("C.LanguageId, ")
            query.Append("A.RecipeId, ")
            query.Append("A.ImageId, ")
            query.Append("A.RecipeImageId, ")
            query.Append("B.ImageName, ")
            query.Append("B.ImageDescription, ")
            query.Append("B.ImageFileName, ")
            query.Append("B.ImageWidth, ")
            query.Append("B.ImageHeight, ")
            query.Append("B.ModifiedDate, ")
            query.Append("B.ImageType, ")
            query.Append("C.RecipeImageNoteText, ")
            query.Append("C.RecipeImageNoteTitle ")
            query.Append("FROM ")
            query.Append("dbo.[Recipe.Images] AS B ")
            query.Append("LEFT OUTER JOIN ")
            query.Append("dbo.[Recipe.Recipes.Images] AS A ")
            query.Append("ON ")
            query.Append("B.ImageId = A.ImageId ")
            query.Append("LEFT OUTER JOIN ")
            query.Append("dbo.[Recipe.Recipes.Images.Notes] AS C ")
            query.Append("ON ")
            query.Append("A.RecipeImageId = C.RecipeImageId ")
            query.Append("WHERE ")
            ' The values written into the WHERE clause come from Guid.ToString, so each quoted
            ' literal holds only hex digits and dashes. The note join can return one row per note,
            ' which is why the language loop below scans every row.
            query.Append(String.Format("(A.RecipeId = '{0}') ", recipeId.ToString))
            query.Append("AND ")
            query.Append(String.Format("(A.ImageId = '{0}') ", imageId.ToString))

            Dim dt As DataTable

            Using conn As SqlConnection = New SqlConnection(ConfigurationManager.ConnectionStrings("Recipe").ConnectionString)
                Using sqlComm As SqlCommand = New SqlCommand(query.ToString, conn)
                    conn.Open()
                    Using reader As SqlDataReader = sqlComm.ExecuteReader()
                        dt = New DataTable()
                        dt.Load(reader)
                        conn.Close()
                    End Using
                End Using
            End Using

            'media size
            Dim mediaWidth As Integer
            Dim mediaHeight As Integer

            ' Large media is shrunk only when it is wider than 800 pixels and row 0 carries note
            ' text, leaving room for the notes column. Example: 1000x600 becomes 700x420, while
            ' exactly 800 wide keeps its size. ImageViewerImageButtonClickLoad applies the same
            ' rule, but there any note row counts.
            If dt.Rows.Item(0).Item("ImageWidth") > 800 _
                    And dt.Rows.Item(0).Item("RecipeImageNoteText").ToString.Length > 0 Then

                mediaWidth = CInt(int32.Parse(dt.Rows.Item(0).Item("ImageWidth")) * 0.7)
                mediaHeight = CInt(int32.Parse(dt.Rows.Item(0).Item("ImageHeight")) * 0.7)
            Else
                mediaWidth = int32.Parse(dt.Rows.Item(0).Item("ImageWidth"))
                mediaHeight = int32.Parse(dt.Rows.Item(0).Item("ImageHeight"))
            End If


            Dim sbMedia As New StringBuilder

            ' The outer table has two cells: the media on the left and the notes on the right.
            sbMedia.Append("<table cellspacing=""10"" cellpadding=""10"" style=""height:100%; width:100%; text-align:center; vertical-align:middle;"" id=""imagePreviewTable"">")

            sbMedia.Append("<tbody>")
            sbMedia.Append("<tr>")
            sbMedia.Append("<td valign=""top"" align=""center"">")
            sbMedia.Append("<table style=""height:100%; width:100%;"">")
            sbMedia.Append("<tbody>")
            sbMedia.Append("<tr>")

            sbMedia.Append("<td height=""100%"" valign=""top"" align=""center"">")

            ' The media type picks the markup. Each known type is wrapped in a bordered box headed
            ' by the description. Types not listed fall to Case Else and leave the media cell
            ' empty, but the notes are still rendered.
            Select Case CType(dt.Rows.Item(0).Item("ImageType"), CyvoFen.Recipe.DataObjects.Image.ImageTypes)
                Case Recipe.DataObjects.Image.ImageTypes.famJPG
                    sbMedia.Append("<div style=""display: inline-block; padding: 10px; background-color: white; border: 2px solid #000; margin: auto;"">")
                    sbMedia.Append(String.Format("<h3 class=""RecipeMediaTitle"">{0}</h3>", dt.Rows.Item(0).Item("ImageDescription").ToString))
                    ' Still images are served through ImageViewer.aspx. This shared method cannot
                    ' call the instance GetImageURL, so the same URL is built inline. Because
                    ' dtmod carries the URL-encoded ModifiedDate, the URL changes whenever the
                    ' image is modified.
                    sbMedia.Append(String.Format("<img id=""{0}"" alt=""{1}"" src=""{2}"" width=""{3}px"" height=""{4}px"" />", dt.Rows.Item(0).Item("ImageId").ToString, dt.Rows.Item(0).Item("ImageDescription").ToString, String.Format("../images/ImageViewer.aspx?rid={0}&iid={1}&itype={2}&dtmod={3}", recipeId, New Guid(dt.Rows.Item(0).Item("ImageId").ToString), System.IO.Path.GetExtension(dt.Rows.Item(0).Item("ImageFileName")).ToLower, System.Web.HttpContext.Current.Server.UrlEncode(dt.Rows(0).Item("ModifiedDate").ToString)), mediaWidth, mediaHeight))
                    sbMedia.Append("</div>")
                Case Recipe.DataObjects.Image.ImageTypes.famGIF
                    sbMedia.Append("<div style=""display: inline-block; padding: 10px; background-color: white; border: 2px solid #000; margin: auto;"">")
                    sbMedia.Append(String.Format("<h3 class=""RecipeMediaTitle"">{0}</h3>", dt.Rows.Item(0).Item("ImageDescription")))
                    ' GIF files are linked by their stored file name instead of through
                    ' ImageViewer.aspx.
                    sbMedia.Append(String.Format("<img id=""{0}"" alt=""{1}"" src=""{2}"" width=""{3}px"" height=""{4}px"" />", dt.Rows.Item(0).Item("ImageId").ToString, dt.Rows.Item(0).Item("ImageDescription").ToString, dt.Rows.Item(0).Item("ImageFileName"), mediaWidth, mediaHeight))
                    sbMedia.Append("</div>")
                Case Recipe.DataObjects.Image.ImageTypes.famSWF
                    sbMedia.Append("<div style=""display: inline-block; padding: 10px; background-color: white; border: 2px solid #000; margin: auto;"">")
                    sbMedia.Append(String.Format("<h3 class=""RecipeMediaTitle"">{0}</h3>", dt.Rows.Item(0).Item("ImageDescription")))
                    sbMedia.Append("<object classid=""clsid:d27cdb6e-ae6d-11cf-96b8-444553540000"" codebase=""http://download.macromedia.com/pub/shockwave/cabs/flash/swflash.cab#version=6,0,40,0"">")
                    sbMedia.Append(String.Format("<param name=""movie"" value=""{0}"" />", dt.Rows.Item(0).Item("ImageFileName")))
                    sbMedia.Append("</object>")
                    sbMedia.Append("</div>")
                Case Recipe.DataObjects.Image.ImageTypes.famPDF

                    sbMedia.Append("<div style=""display: inline-block; padding: 10px; background-color: white; border: 2px solid #000; margin: auto;"">")
                    sbMedia.Append(String.Format("<h3 class=""RecipeMediaTitle"">{0}</h3>", dt.Rows.Item(0).Item("ImageDescription")))

                    ' When the file name contains ".pdf", viewer options are added as a URL
                    ' fragment. Other files in this category load plainly in the iframe.
                    If dt.Rows.Item(0).Item("ImageFileName").ToString.ToLower.Contains(".pdf") Then
                        sbMedia.Append(String.Format("<iframe id=""pdf"" src=""{0}{1}"" style=""width:{2}px; height:{3}px;"" frameborder=""0""></iframe>", dt.Rows.Item(0).Item("ImageFileName"), "#toolbar=1&navpanes=0&embedded=1", mediaWidth, mediaHeight))
                    Else
                        sbMedia.Append(String.Format("<iframe id=""RVMediaIFRAME"" src=""{0}"" style=""width:{1}px; height:{2}px;"" frameborder=""0""></iframe>", dt.Rows.Item(0).Item("ImageFileName"), mediaWidth, mediaHeight))
                    End If

                    sbMedia.Append("</div>")

                Case Recipe.DataObjects.Image.ImageTypes.famVideo
                    ' Video markup is chosen by the lowercased extension. Example: "Clip.MP4"
                    ' gives ".mp4", which takes the HTML5 video branch.
                    Dim fileType As String = System.IO.Path.GetExtension(dt.Rows.Item(0).Item("ImageFileName")).ToLower
                    If fileType = ".asf" Then
                        sbMedia.Append("<div style=""display: inline-block; padding: 10px; background-color: white; border: 2px solid #000; margin: auto;"">")
                        sbMedia.Append(String.Format("<h3 class=""RecipeMediaTitle"">{0}</h3>", dt.Rows.Item(0).Item("ImageDescription")))
                        sbMedia.Append(String.Format("<embed src=""{0}"" width=""{1}px"" height=""{2}px"" autostart=""true"" align=""bottom"" showcontrols=""true"" showstatusbar=""true""></embed>", dt.Rows.Item(0).Item("ImageFileName"), mediaWidth, mediaHeight))
                        sbMedia.Append("</div>")
                    ElseIf fileType = ".flv" Or fileType = ".swf" Then
                        sbMedia.Append("<div style=""display: inline-block; padding: 10px; background-color: white; border: 2px solid #000; margin: auto;"">")
                        sbMedia.Append(String.Format("<h3 class=""RecipeMediaTitle"">{0}</h3>", dt.Rows.Item(0).Item("ImageDescription")))
                        sbMedia.Append(String.Format("<object width=""{0}px"" height=""{1}px"" type=""application/x-shockwave-flash"" data=""../images/flashmediaelement.swf"">", mediaWidth, mediaHeight))
                        sbMedia.Append("<param name=""movie"" value=""../images/flashmediaelement.swf"" />")
                        sbMedia.Append(String.Format("<param name=""flashvars"" value=""controls=true&autoplay=true&file={0}"" />", dt.Rows.Item(0).Item("ImageFileName")))
                        sbMedia.Append("</object>")
                        sbMedia.Append("</div>")
                    ElseIf fileType = ".mov" Then
                        sbMedia.Append("<div style=""display: inline-block; padding: 10px; background-color: white; border: 2px solid #000; margin: auto;"">")
                        sbMedia.Append(String.Format("<h3 class=""RecipeMediaTitle"">{0}</h3>", dt.Rows.Item(0).Item("ImageDescription")))
                        sbMedia.Append(String.Format("<object CLASSID = ""clsid:6BF52A52-394A-11D3-B153-00C04F79FAA6"" width=""{0}px"" height=""{1}px"" CODEBASE=""http://www.apple.com/qtactivex/qtplugin.cab"">", mediaWidth, mediaHeight))
                        sbMedia.Append("<param name=""autoplay"" value=""true"" />")
                        sbMedia.Append(String.Format("<param name=""src"" value=""{0}"" />", dt.Rows.Item(0).Item("ImageFileName")))
                        sbMedia.Append("<strong>Error:</strong> QuickTime Plugin Installation required.")
                        sbMedia.Append("</object>")
                        sbMedia.Append("</div>")
                    ElseIf fileType = ".mpeg" Or fileType = ".mpg" Or fileType = ".mp3" Then
                        sbMedia.Append("<div style=""display: inline-block; padding: 10px; background-color: white; border: 2px solid #000; margin: auto;"">")
                        sbMedia.Append(String.Format("<h3 class=""RecipeMediaTitle"">{0}</h3>", dt.Rows.Item(0).Item("ImageDescription")))
                        sbMedia.Append(String.Format("<object type=""video/mpeg"" data=""{0}"" width=""{1}px"" height=""{2}px"">", dt.Rows.Item(0).Item("ImageFileName"), mediaWidth, mediaHeight))
                        sbMedia.Append(String.Format("<param name=""src"" value=""{0}"" />", dt.Rows.Item(0).Item("ImageFileName")))
                        sbMedia.Append("<param name=""autostart"" value=""true"" />")
                        sbMedia.Append("<param name=""controller"" value=""true"" />")
                        sbMedia.Append("<strong>Error:</strong> Windows Media Player Plugin Installation required.")
                        sbMedia.Append("</object>")
                        sbMedia.Append("</div>")
                    ElseIf fileType = ".wmv" Then
                        sbMedia.Append("<div style=""display: inline-block; padding: 10px; background-color: white; border: 2px solid #000; margin: auto;"">")
                        sbMedia.Append(String.Format("<h3 class=""RecipeMediaTitle"">{0}</h3>", dt.Rows.Item(0).Item("ImageDescription")))
                        sbMedia.Append(String.Format("<object type=""video/x-ms-wmv"" data=""{0}"" width=""{1}px"" height=""{2}px"">", dt.Rows.Item(0).Item("ImageFileName"), mediaWidth, mediaHeight))
                        sbMedia.Append(String.Format("<param name=""src"" value=""{0}"" />", dt.Rows.Item(0).Item("ImageFileName")))
                        sbMedia.Append("<param name=""autostart"" value=""true"" />")
                        sbMedia.Append("<param name=""controller"" value=""true"" />")
                        sbMedia.Append("<strong>Error:</strong> Windows Media Player Plugin Installation required.")
                        sbMedia.Append("</object>")
                        sbMedia.Append("</div>")
                    ElseIf fileType = ".avi" Then
                        sbMedia.Append("<div style=""display: inline-block; padding: 10px; background-color: white; border: 2px solid #000; margin: auto;"">")
                        sbMedia.Append(String.Format("<h3 class=""RecipeMediaTitle"">{0}</h3>", dt.Rows.Item(0).Item("ImageDescription")))
                        sbMedia.Append(String.Format("<object type=""video/x-msvideo"" data=""{0}"" width=""{1}px"" height=""{2}px"">", dt.Rows.Item(0).Item("ImageFileName"), mediaWidth, mediaHeight))
                        sbMedia.Append(String.Format("<param name=""src"" value=""{0}"" />", dt.Rows.Item(0).Item("ImageFileName")))
                        sbMedia.Append("<param name=""autostart"" value=""true"" />")
                        sbMedia.Append("<param name=""controller"" value=""true"" />")
                        sbMedia.Append("<strong>Error:</strong> Windows Media Player Plugin Installation required.")
                        sbMedia.Append("</object>")
                        sbMedia.Append("</div>")
                    ElseIf fileType = ".m4v" Or fileType = ".mp4" Then
                        sbMedia.Append("<div style=""display: inline-block; padding: 10px; background-color: white; border: 2px solid #000; margin: auto;"">")
                        sbMedia.Append(String.Format("<h3 class=""RecipeMediaTitle"">{0}</h3>", dt.Rows.Item(0).Item("ImageDescription")))
                        sbMedia.Append(String.Format("<video id=""player1"" class=""mejs-wmp"" width=""{0}px"" height=""{1}px"" poster=""../images/logo.jpg"" controls=""controls"" autoplay=""autoplay"">", mediaWidth, mediaHeight))
                        sbMedia.Append(String.Format("<source type='video/mp4' src='{0}' />", dt.Rows.Item(0).Item("ImageFileName")))
                        sbMedia.Append(String.Format("<object width=""{0}px"" height=""{1}px"" type=""application/x-shockwave-flash"" data=""../images/flashmediaelement.swf"">", mediaWidth, mediaHeight))
                        sbMedia.Append("<param name=""movie"" value=""../images/flashmediaelement.swf"" />")
                        sbMedia.Append(String.Format("<param name=""flashvars"" value=""controls=true&autoplay=true&file={0}"" />", dt.Rows.Item(0).Item("ImageFileName")))
                        sbMedia.Append("</object>")
                        sbMedia.Append("</video>")
                        sbMedia.Append("<script type=""text/javascript"">")
                        sbMedia.Append("MediaElement('player1', {success: function(me) {me.play(); }});")
                        sbMedia.Append("</script>")
                        sbMedia.Append("</div>")
                    Else
                        sbMedia.Append("<div style=""display: inline-block; padding: 10px; background-color: white; border: 2px solid #000; margin: auto;"">")
                        sbMedia.Append(String.Format("<h3 class=""RecipeMediaTitle"">{0}</h3>", dt.Rows.Item(0).Item("ImageDescription")))
                        sbMedia.Append(String.Format("<video id=""player1"" class=""mejs-wmp"" width=""{0}px"" height=""{1}px"" poster=""../images/logo.jpg"" controls=""controls"" autoplay=""autoplay"">", mediaWidth, mediaHeight))
                        sbMedia.Append(String.Format("<source type='application/{0}' src='{1}' />", System.IO.Path.GetExtension(dt.Rows.Item(0).Item("ImageFileName")).ToLower, dt.Rows.Item(0).Item("ImageFileName")))
                        sbMedia.Append(String.Format("<object width=""{0}px"" height=""{1}px"" type=""application/x-shockwave-flash"" data=""../images/flashmediaelement.swf"">", mediaWidth, mediaHeight))
                        sbMedia.Append("<param name=""movie"" value=""../images/flashmediaelement.swf"" />")
                        sbMedia.Append(String.Format("<param name=""flashvars"" value=""controls=true&autoplay=true&file={0}"" />", dt.Rows.Item(0).Item("ImageFileName")))
                        sbMedia.Append("</object>")
                        sbMedia.Append("</video>")
                        sbMedia.Append("<script type=""text/javascript"">")
                        sbMedia.Append("MediaElement('player1', {success: function(me) {me.play(); }});")
                        sbMedia.Append("</script>")
                        sbMedia.Append("</div>")
                    End If
                Case Else
            End Select

            sbMedia.Append("</td>")
            sbMedia.Append("</tr>")
            sbMedia.Append("</tbody>")
            sbMedia.Append("</table>")
            sbMedia.Append("</td>")
            sbMedia.Append("<td valign=""top"" align=""left"">")
            sbMedia.Append("<table>")
            sbMedia.Append("<tbody>")

            ' Rows with a null LanguageId have no joined note and are skipped. Only notes in the
            ' requested language are added, with their title and text inserted into the HTML as
            ' stored.
            For Each row As DataRow In dt.Rows
                If Not row.IsNull("LanguageId") Then
                    If CType(row.Item("LanguageId"), Guid) = languageId Then
                        sbMedia.Append("<tr>")
                        sbMedia.Append("<td valign=""top"" align=""left"">")
                        sbMedia.Append("<div class=""RecipeNoteBox"">")
                        sbMedia.Append(String.Format("<h4 class=""RecipeNoteText"">{0}</h4>", row.Item("RecipeImageNoteTitle")))
                        sbMedia.Append(String.Format("<div>{0}</div>", row.Item("RecipeImageNoteText")))
                        sbMedia.Append("</div>")
                        sbMedia.Append("</td>")
                        sbMedia.Append("</tr>")
                    End If
                End If
            Next

            sbMedia.Append("</tbody>")
            sbMedia.Append("</table>")
            sbMedia.Append("</td>")
            sbMedia.Append("</tr>")
            sbMedia.Append("</tbody>")
            sbMedia.Append("</table>")

            mediaHtml = sbMedia.ToString

            ' The tracking row uses row 0's RecipeImageId. HttpContext.Current is needed because a
            ' Shared method has no page Context.
            TrackUsage(System.Web.HttpContext.Current.User.Identity.Name, groupId, recipeId, New Guid(dt.Rows.Item(0).Item("RecipeImageId").ToString))

        End If

        Return mediaHtml
    End Function

    ''' <summary>
    ''' Builds the carousel form of the media panel, replacing anything already in pnlImagesView.
    ''' The first table row holds the "liquid1" panel: a previous span, a wrapper with a list of one
    ''' item per media row, and a next span. The second row holds an empty "mediacontainer" panel. A
    ''' recipe without media hides cmdImages instead.
    ''' </summary>
    Private Sub LoadMediaPanel()

        If m_RecipeItem.RecipeTable(RecipeDataType.Images).Rows.Count > 0 Then

            pnlImagesView.Controls.Clear()

            Dim tableMedia As New Table()
            tableMedia.CellPadding = 0
            tableMedia.CellSpacing = 0
            tableMedia.Attributes.Add("width", "100%")
            tableMedia.Attributes.Add("height", "99%")

            'Start: Inner Table 1 ------------------------------------------------------|

            Dim rowHeaderTitle As New TableRow
            rowHeaderTitle.Attributes.Add("height", "100px")
            Dim cellLeft As New TableCell
            cellLeft.Attributes.Add("valign", "top")
            'Detail Panel >>

            Dim detailPanel As New Panel
            detailPanel.CssClass = "liquid"
            detailPanel.ID = "liquid1"

            Dim ctrlPreviousMedia As New HtmlGenericControl("span")
            ctrlPreviousMedia.Attributes.Add("class", "previous")

            Dim mediaView As New Panel
            mediaView.CssClass = "wrapper"

            Dim ctrlListContainer As New HtmlGenericControl("ul")

            For Each row As DataRow In m_RecipeItem.RecipeTable(RecipeDataType.Images).Rows
                Dim ctrlListItem As New HtmlGenericControl("li")


                'sliding class color options

                Select Case CType(row.Item("ImageType"), CyvoFen.Recipe.DataObjects.Image.ImageTypes)
                    Case Recipe.DataObjects.Image.ImageTypes.famJPG
                        Dim detailBlue As New Panel
                        detailBlue.CssClass = "blue"
                        ' The panel ID joins language, group, recipe and image ids with dots, in
                        ' the order GetMedia splits them. When lid or gid was missing from the
                        ' query string, those parts are Guid.Empty.
                        detailBlue.ID = String.Format("{0}.{1}.{2}.{3}", m_LanguageId.ToString, m_GroupId.ToString, m_RecipeId.ToString, row.Item("ImageId").ToString) 'will contain LanguageId/GroupId/RecipeId/ImageId

                        Dim imageJPG As New WebControls.Image
                        imageJPG.AlternateText = row.Item("ImageDescription").ToString
                        ' Still images show a real thumbnail through GetImageURL. The other types
                        ' show a fixed 50x50 icon plus a title.
                        imageJPG.ImageUrl = GetImageURL(New Guid(row.Item("ImageId").ToString), row.Item("ImageFileName"), CType(row.Item("ModifiedDate"), DateTime))

                        detailBlue.Controls.Add(imageJPG)

                        ctrlListItem.Controls.Add(detailBlue)

                    Case Recipe.DataObjects.Image.ImageTypes.famGIF
                        Dim detailGreen As New Panel
                        detailGreen.CssClass = "green"
                        detailGreen.ID = String.Format("{0}.{1}.{2}.{3}", m_LanguageId.ToString, m_GroupId.ToString, m_RecipeId.ToString, row.Item("ImageId").ToString) 'will contain LanguageId/GroupId/RecipeId/ImageId

                        Dim ctrlMediaTitle As New HtmlGenericControl("h2")
                        ' InnerHtml takes the description as markup, so any HTML stored in the
                        ' description renders as HTML.
                        ctrlMediaTitle.InnerHtml = row.Item("ImageDescription")

                        Dim imageGIF As New WebControls.Image
                        imageGIF.AlternateText = row.Item("ImageDescription").ToString
                        imageGIF.ImageUrl = "~/images/viewimage.png"
                        imageGIF.Width = CType(50, Unit)
                        imageGIF.Height = CType(50, Unit)

                        detailGreen.Controls.Add(imageGIF)
                        detailGreen.Controls.Add(ctrlMediaTitle)

                        ctrlListItem.Controls.Add(detailGreen)

                    ' PDF items share the green style with GIF items but use the file icon.
                    Case Recipe.DataObjects.Image.ImageTypes.famPDF
                        Dim detailGreen As New Panel
                        detailGreen.CssClass = "green"
                        detailGreen.ID = String.Format("{0}.{1}.{2}.{3}", m_LanguageId.ToString, m_GroupId.ToString, m_RecipeId.ToString, row.Item("ImageId").ToString) 'will contain LanguageId/GroupId/RecipeId/ImageId

                        Dim ctrlMediaTitle As New HtmlGenericControl("h2")
                        ctrlMediaTitle.InnerHtml = row.Item("ImageDescription")

                        Dim imageGIF As New WebControls.Image
                        imageGIF.AlternateText = row.Item("ImageDescription").ToString
                        imageGIF.ImageUrl = "~/images/viewfile.png"
                        imageGIF.Width = CType(50, Unit)
                        imageGIF.Height = CType(50, Unit)

                        detailGreen.Controls.Add(imageGIF)
                        detailGreen.Controls.Add(ctrlMediaTitle)

                        ctrlListItem.Controls.Add(detailGreen)

                    ' Every remaining type, video included, gets the yellow style and the video
                    ' icon.
                    Case Else

                        Dim detailYellow As New Panel
                        detailYellow.CssClass = "yellow"
                        detailYellow.ID = String.Format("{0}.{1}.{2}.{3}", m_LanguageId.ToString, m_GroupId.ToString, m_RecipeId.ToString, row.Item("ImageId").ToString) 'will contain LanguageId/GroupId/RecipeId/ImageId

                        Dim ctrlMediaTitle As New HtmlGenericControl("h2")
                        ctrlMediaTitle.InnerHtml = row.Item("ImageDescription")

                        Dim imageYellow As New WebControls.Image
                        imageYellow.AlternateText = row.Item("ImageDescription").ToString
                        imageYellow.ImageUrl = "~/images/viewvideo.png"
                        imageYellow.Width = CType(50, Unit)
                        imageYellow.Height = CType(50, Unit)

                        detailYellow.Controls.Add(imageYellow)
                        detailYellow.Controls.Add(ctrlMediaTitle)

                        ctrlListItem.Controls.Add(detailYellow)

                End Select


                ctrlListContainer.Controls.Add(ctrlListItem)

            Next


            Dim ctrlNextMedia As New HtmlGenericControl("span")
            ctrlNextMedia.Attributes.Add("class", "next")


            mediaView.Controls.Add(ctrlListContainer)


            detailPanel.Controls.Add(ctrlPreviousMedia)
            detailPanel.Controls.Add(mediaView)
            detailPanel.Controls.Add(ctrlNextMedia)

            'Detail Panel <<

            cellLeft.Controls.Add(detailPanel)

            rowHeaderTitle.Controls.Add(cellLeft)
            tableMedia.Controls.Add(rowHeaderTitle)

            'End: Inner Table 1 --------------------------------------------------------|


            'Start: Inner Table 2 ------------------------------------------------------|

            Dim rowMediaDetail As New TableRow

            Dim cellLeftMediaDetail As New TableCell

            Dim divMedia As New Panel
            ' An empty panel with a fixed id, built with no content in this code.
            divMedia.ID = "mediacontainer"
            divMedia.Style.Add("width", "100%")
            divMedia.Style.Add("height", "auto !important")
            divMedia.Style.Add("overflow", "hidden")
            cellLeftMediaDetail.Controls.Add(divMedia)
            rowMediaDetail.Controls.Add(cellLeftMediaDetail)
            tableMedia.Controls.Add(rowMediaDetail)

            'End: Inner Table 2 --------------------------------------------------------|

            pnlImagesView.Controls.Add(tableMedia)

        Else
            cmdImages.Visible = False
        End If
    End Sub


    ''' <summary>
    ''' Builds the media list as two side-by-side columns, replacing anything already in
    ''' pnlImagesView. Page_Load also calls it on every postback so the thumbnail buttons exist to
    ''' raise their clicks. Items alternate between the left and right tables. The left table starts
    ''' with the "Recipe Media" header, and the right starts with a blank cell of the same 25
    ''' height, so the rows line up. A recipe without media hides cmdImages instead.
    ''' </summary>
    Private Sub LoadImagesPanel()

        If m_RecipeItem.RecipeTable(RecipeDataType.Images).Rows.Count > 0 Then

            pnlImagesView.Controls.Clear()
            pnlImagesView.Style.Add(HtmlTextWriterStyle.TextAlign, "center")

            Dim tblOuter As New Table
            tblOuter.Rows.Add(New TableRow)
            tblOuter.Rows(0).Cells.Add(New TableCell)
            tblOuter.Rows(0).Cells(0).VerticalAlign = VerticalAlign.Top
            tblOuter.Attributes.Add("cellpadding", "0")
            tblOuter.Attributes.Add("cellspacing", "0")
            tblOuter.Attributes.Add("height", "98%")
            tblOuter.Style.Add("margin-left", "auto")
            tblOuter.Style.Add("margin-right", "auto")


            'create a separator column between the two tables
            tblOuter.Rows(0).Cells.Add(New TableCell)
            ' The middle cell is a 5-wide spacer between the two columns, so the right column goes
            ' in cell 2.
            tblOuter.Rows(0).Cells(1).Text = "&nbsp;"
            tblOuter.Rows(0).Cells(1).Width = "5"
            tblOuter.Rows(0).Cells.Add(New TableCell)
            tblOuter.Rows(0).Cells(2).VerticalAlign = VerticalAlign.Top

            Dim t As New Table
            t.Attributes.Add("cellpadding", "10")
            t.Attributes.Add("cellspacing", "0")

            Dim topHeaderRight As New Table
            topHeaderRight.Attributes.Add("cellpadding", "10")
            topHeaderRight.Attributes.Add("cellspacing", "0")

            'create the title or our images and video list
            Dim title As New Literal
            title.Text = String.Format("<div class=""GroupHeader"">Recipe Media</div>")
            t.Rows.Add(New TableRow)
            t.Rows(0).Cells.Add(New TableCell)
            t.Rows(0).Cells(0).Attributes.Add("valign", "top")
            t.Rows(0).Cells(0).Height = "25"
            t.Rows(0).Cells(0).ColumnSpan = 2
            t.Rows(0).Cells(0).Controls.Add(title)

            topHeaderRight.Rows.Add(New TableRow)
            topHeaderRight.Rows(0).Cells.Add(New TableCell)
            topHeaderRight.Rows(0).Cells(0).Text = "&nbsp;"
            topHeaderRight.Rows(0).Cells(0).Height = "25"
            topHeaderRight.Rows(0).Cells(0).ColumnSpan = 2
            Dim lPos As Int32 = 1

            For Each row As DataRow In m_RecipeItem.RecipeTable(RecipeDataType.Images).Rows

                Dim tr2ROW As New TableRow
                tr2ROW.CssClass = "ImageRow"
                Dim td1ROW As New TableCell
                Dim td2ROW As New TableCell
                td1ROW.Attributes.Add("valign", "top")
                td2ROW.Attributes.Add("valign", "middle")
                td1ROW.Height = "50"
                td1ROW.Style.Add("max-height", "50px")
                td2ROW.Height = "50"
                td1ROW.CssClass = "left"
                td2ROW.CssClass = "right"

                Dim thumbReel As New ImageButton
                Select Case CType(row.Item("ImageType"), CyvoFen.Recipe.DataObjects.Image.ImageTypes)
                    Case Recipe.DataObjects.Image.ImageTypes.famGIF, Recipe.DataObjects.Image.ImageTypes.famJPG
                        thumbReel.ImageUrl = "~/images/ViewImage.png"
                    Case Recipe.DataObjects.Image.ImageTypes.famPDF
                        thumbReel.ImageUrl = "~/images/ViewFile.png"
                    Case Else
                        thumbReel.ImageUrl = "~/images/ViewVideo.png"
                End Select

                ' The button ID is the RecipeImageId text. ImageViewerImageButtonClick parses it
                ' back into a Guid, so the ID must stay a plain Guid string.
                thumbReel.ID = row.Item("RecipeImageId").ToString
                AddHandler thumbReel.Click, AddressOf ImageViewerImageButtonClick
                td1ROW.Controls.Add(thumbReel)

                Dim lbl As New Literal
                ' The description is concatenated into HTML as stored, followed by a non-breaking
                ' space so empty descriptions still take up a line.
                lbl.Text = "<div>" + row.Item("ImageDescription").ToString + "&nbsp;</div>"

                td2ROW.Controls.Add(lbl)

                tr2ROW.Cells.Add(td1ROW)
                tr2ROW.Cells.Add(td2ROW)

                ' lPos alternates 1, 2, 1, and so on. Example: five items put items 1, 3 and 5 on
                ' the left and 2 and 4 on the right.
                If lPos = 1 Then
                    t.Rows.Add(tr2ROW)
                    lPos = 2
                Else
                    lPos = 1
                    topHeaderRight.Rows.Add(tr2ROW)
                End If

            Next

            tblOuter.Rows(0).Cells(0).Controls.Add(t)
            tblOuter.Rows(0).Cells(2).Controls.Add(topHeaderRight)

            pnlImagesView.Controls.Add(tblOuter)

        Else
            cmdImages.Visible = False
        End If
    End Sub

    ''' <summary>
    ''' Appends one navigation to the session click history unless passSaveSession is set. In that
    ''' case the flag is consumed (set False) and nothing is recorded. The entry holds the raw rid
    ''' query text, the current recipe values, and the viewed RecipeImageId only when the viewer
    ''' panel is visible. Callers run SetVisible first so that this visibility check reflects the
    ''' new view.
    ''' </summary>
    Private Sub AddtoClickHistorySession(ByVal clickSource As Integer, ByVal pnlcontrol As Panel, ByVal fromsender As Object, ByVal frome As System.Web.UI.ImageClickEventArgs)
        Dim thisUrl As String
        If passSaveSession Then
            passSaveSession = False
        Else
            thisUrl = Request.QueryString("rid")
            Dim clicks As New ClickHistoryItem(pnlcontrol, clickSource, fromsender, frome, thisUrl)
            clicks.RecipeValues = GetRecipeHistoryItem(m_ReferredVariation)
            If pnlImageViewer.Visible Then clicks.RecipeValues.ImageId = m_ImageId
            If Session("ClickHistory") Is Nothing Then Session.Add("ClickHistory", New List(Of ClickHistoryItem))
            ' Inserting at Count appends, which keeps the list oldest-first with the current view
            ' last. cmdBack_Click depends on that order.
            Dim iposition As Integer = CType(Session("ClickHistory"), List(Of ClickHistoryItem)).Count
            CType(Session("ClickHistory"), List(Of ClickHistoryItem)).Insert(iposition, clicks)
        End If
    End Sub

    ''' <summary>
    ''' Fills the viewer panel for one RecipeImageId: the media in one cell and its notes in a
    ''' second cell. The ImageId is found by comparing each row's RecipeImageId text with
    ''' Guid.ToString output, and stays Guid.Empty if none matches. When no image row matches, the
    ''' panel is left empty and no tracking row or m_ImageId is set.
    ''' </summary>
    Private Sub ImageViewerImageButtonClickLoad(ByVal recipeImageId As Guid)

        pnlImageViewer.Controls.Clear()

        Dim ImageId As Guid = Guid.Empty

        For Each row As DataRow In m_RecipeItem.RecipeTable(RecipeDataType.Images).Rows
            If row.Item("RecipeImageId").ToString = recipeImageId.ToString Then
                ImageId = New Guid(row.Item("ImageId").ToString)
                Exit For
            End If
        Next

        ' The note filter matches RecipeImageId in the ImageNotes table, with no language test, so
        ' all notes of that media item are shown.
        Dim noteRows() As DataRow = m_RecipeItem.RecipeTable(RecipeDataType.ImageNotes).Select(String.Format("RecipeImageId='{0}'", recipeImageId))

        Dim tblOuter As New WebControls.Table
        tblOuter.ID = "imagePreviewTable"
        tblOuter.Style.Add("Height", "100%")
        tblOuter.CellPadding = 10
        tblOuter.CellSpacing = 10
        tblOuter.Style.Add("Width", "100%")
        tblOuter.Style.Add("text-align", "center")
        tblOuter.Style.Add("vertical-align", "middle")

        Dim trOUTER As New TableRow
        Dim tdOUTER As New TableCell
        Dim td2OUTER As New TableCell

        Dim tblInsideTD As New Table
        Dim tblNoteTD As New Table

        Dim trImage As New WebControls.TableRow
        trImage.Cells.Add(New WebControls.TableCell)

        Dim imageRows() As DataRow = m_RecipeItem.RecipeTable(RecipeDataType.Images).Select(String.Concat("RecipeImageId='", recipeImageId.ToString, "'"))
        If Not imageRows.Length = 0 Then

            Dim height As Integer
            Dim width As Integer

            ' Same 800-pixel, 70 percent rule as GetMedia, applied when any note exists. Example:
            ' 1200x900 with one note becomes 840x630. CInt rounds to the nearest integer.
            If int32.Parse(imageRows(0).Item("ImageWidth")) > 800 _
                            And noteRows.Length > 0 Then

                width = CInt(int32.Parse(imageRows(0).Item("ImageWidth")) * 0.7)
                height = CInt(int32.Parse(imageRows(0).Item("ImageHeight")) * 0.7)
            Else
                width = int32.Parse(imageRows(0).Item("ImageWidth"))
                height = int32.Parse(imageRows(0).Item("ImageHeight"))
            End If


            ' ImageType is parsed as an integer and compared with the enum constants. A type with
            ' no matching case leaves the media cell empty.
            Select Case int32.Parse(imageRows(0).Item("ImageType"))
                'main images use this codebase
                Case Recipe.DataObjects.Image.ImageTypes.famJPG
                    ' The box is 20 pixels wider than the image to allow for its padding. Example:
                    ' a width of 840 gives an 860px box. The img alt text is ImageName, while the
                    ' heading shows ImageDescription.
                    trImage.Cells(0).Text = String.Format("<div class=""DataImageDisplayBox"" style=""width:{1}px;""><h3 class=""RecipeMediaTitle"">{0}</h3>", imageRows(0).Item("ImageDescription"), width + 20) & String.Format("<img src=""{0}"" alt=""{1}"" " & " height=""{2}"" width=""{3}"" /></div>", GetImageURL(ImageId, CStr(imageRows(0).Item("ImageFileName")), CDate(imageRows(0).Item("ModifiedDate"))), imageRows(0).Item("ImageName"), height, width)

                Case Recipe.DataObjects.Image.ImageTypes.famGIF
                    trImage.Cells(0).Text = String.Format("<div style=""width:{1}px;padding-bottom:10px;background-color:white;border:2px solid #000;margin:auto;""><h3 class=""RecipeMediaTitle"">{0}</h3>", imageRows(0).Item("ImageDescription"), width + 20) & String.Format("<img src=""{0}"" alt=""{1}"" height=""{2}"" width=""{3}"" /></div>", imageRows(0).Item("ImageFileName"), imageRows(0).Item("ImageName"), height, width)

                Case Recipe.DataObjects.Image.ImageTypes.famSWF
                    ' The format arguments are file, height and width, so the width attribute uses
                    ' {2} and the height attribute uses {1}.
                    trImage.Cells(0).Text = String.Format("<h3 class=""RecipeMediaTitle"">{0}</h3>", imageRows(0).Item("ImageDescription")) & String.Format("<object width=""{2}"" height=""{1}"" classid=""clsid:d27cdb6e-ae6d-11cf-96b8-444553540000"" codebase=""http://download.macromedia.com/pub/shockwave/cabs/flash/swflash.cab#version=6,0,40,0""><param name=""movie"" value=""{0}"" /></object>", imageRows(0).Item("ImageFileName"), height, width)

                Case Recipe.DataObjects.Image.ImageTypes.famPDF
                    trImage.Cells(0).Text = String.Format("<h3 class=""RecipeMediaTitle"">{0}</h3>", imageRows(0).Item("ImageDescription")) & String.Format("<iframe id=""RVMediaIFRAME"" src=""{0}"" height=""{1}"" width=""{2}"" frameborder=""0""></iframe>", imageRows(0).Item("ImageFileName"), height, width)

                Case Recipe.DataObjects.Image.ImageTypes.famVideo
                    ' LoadControl creates the .ascx with its markup children, replacing the plain
                    ' instance made on the line before. All display properties must be set before
                    ' SetDisplayFromContentType, which renders from them.
                    Dim myme As New VideoDisplayControl
                    myme = Page.LoadControl("~/DesktopModules/VideoDisplayControl.ascx")
                    myme.MediaContentType = myme.GetContentFromExtension(System.IO.Path.GetExtension(imageRows(0).Item("ImageFileName")).ToLower)
                    myme.RecipeMediaTitle = imageRows(0).Item("ImageDescription")
                    myme.DisplayHeight = height
                    myme.DisplayWidth = width
                    myme.MediaFilePath = imageRows(0).Item("ImageFileName")
                    myme.SetDisplayFromContentType()
                    trImage.Cells(0).Controls.Add(myme)
            End Select

            tblInsideTD.Rows.Add(trImage)

            ' With notes, the media is aligned to the top. Wide media (over 800 pixels) is also
            ' pushed left so the notes column fits beside it. Without notes, the media is centred
            ' both ways.
            If noteRows.Length > 0 Then
                tdOUTER.VerticalAlign = VerticalAlign.Top
                'this spacing formatting is important
                If int32.Parse(imageRows(0).Item("ImageWidth")) > 800 Then
                    tdOUTER.HorizontalAlign = HorizontalAlign.Left
                Else
                    tdOUTER.HorizontalAlign = HorizontalAlign.Center
                End If
            Else
                tdOUTER.VerticalAlign = VerticalAlign.Middle
                tdOUTER.HorizontalAlign = HorizontalAlign.Center
            End If

            tdOUTER.Controls.Add(tblInsideTD)
            trOUTER.Cells.Add(tdOUTER)
            tblOuter.Rows.Add(trOUTER)

            Dim noteIndex As Integer = 1
            ' Each note adds one row to the shared notes table. noteIndex numbers the notes from 1
            ' in table order, and that number is used when a note has no title.
            For Each row As DataRow In noteRows
                Dim tr As New TableRow
                Dim td As New TableCell
                td.Attributes.Add("valign", "top")
                td.Attributes.Add("align", "left")
                Try
                    ' A non-null title gives a titled box. A DBNull title throws on purpose so
                    ' that the Catch writes "Note n" instead. Example: a third note with no title
                    ' is shown as "Note 3". Any other exception in this block, such as a missing
                    ' column, ends in the same fallback.
                    If Not row.Item("RecipeImageNoteTitle") Is System.DBNull.Value Then
                        'this should work if version 1 portal
                        td.Text = String.Format("<div class=""RecipeNoteBox""><h4 class=""RecipeNoteText"">{0}</h4>", row.Item("RecipeImageNoteTitle")) & String.Format("<div>{0}</div></div>", row.Item("RecipeImageNoteText"))
                    Else
                        'this should work if retro-fitted portal where note control is not in version 1 of a recipe
                        Throw New System.NullReferenceException
                    End If

                Catch ex As Exception
                    td.Text = String.Format("<div class=""RecipeNoteBox""><h4 class=""RecipeNoteText"">Note {0}</h4>", noteIndex) & String.Format("<div>{0}</div></div>", row.Item("RecipeImageNoteText"))
                End Try
                tr.Cells.Add(td)
                tblNoteTD.Rows.Add(tr)

                td2OUTER.Controls.Add(tblNoteTD)

                td2OUTER.VerticalAlign = VerticalAlign.Top
                td2OUTER.HorizontalAlign = HorizontalAlign.Left

                trOUTER.Cells.Add(td2OUTER)
                tblOuter.Rows.Add(trOUTER)

                noteIndex += 1
            Next

            pnlImageViewer.Controls.Add(tblOuter)

            ' Stores the RecipeImageId, not the ImageId, so a back navigation can reopen this same
            ' item through iid.
            m_ImageId = recipeImageId

            TrackUsage(Context.User.Identity.Name, m_GroupId, m_RecipeId, recipeImageId)

        End If
    End Sub

    ''' <summary>
    ''' Builds the ImageViewer.aspx URL for media of the current page recipe. itype is the
    ''' lowercased extension with its dot, for example "Photo.JPG" gives ".jpg". dtmod is
    ''' ModifiedDate formatted with the server culture and URL-encoded, so the URL changes when the
    ''' image does.
    ''' </summary>
    Protected Function GetImageURL(ByVal ImageId As Guid, ByVal ImageFileName As String, ByVal ModifiedDate As Date) As String
        Dim imagesrc As String = String.Empty
        imagesrc = String.Format("../images/ImageViewer.aspx?rid={0}&iid={1}&itype={2}&dtmod={3}", m_RecipeId, ImageId, Path.GetExtension(ImageFileName).ToLower, Server.UrlEncode(ModifiedDate.ToString))
        Return imagesrc
    End Function

    ''' <summary>
    ''' Shows the variation back button only for var=true visits, and never in RV1 mode. It then
    ''' rebuilds the variation strip: one linked thumbnail per Variations row, inside the same
    ''' previous, wrapper and next structure the carousel uses.
    ''' </summary>
    Private Sub LoadVariations()
        Dim nVariationCounter As Integer = m_RecipeItem.RecipeTable(RecipeDataType.Variations).Rows.Count

        If IsRV1Mode Then
            cmdBackButton.Visible = False
        Else
            cmdBackButton.Visible = (Request.QueryString("var") = "true")
        End If
        Dim linkUrl As String
        pnlVariations.Controls.Clear()
        Dim mediaPnl As New Panel
        mediaPnl.CssClass = "variation"
        mediaPnl.ID = "variations"

        Dim ctrlPreviousMedia As New HtmlGenericControl("span")
        ctrlPreviousMedia.Attributes.Add("class", "previous")

        Dim mediaView As New Panel
        mediaView.CssClass = "wrapper"

        Dim ctrlListContainer As New HtmlGenericControl("ul")

        ' The loop runs to the row count, but the guard skips the last pass, so indexes 0 to n-1
        ' are used. Example: 3 rows give items 0, 1 and 2. With 0 rows the list is empty, but the
        ' panel is still added.
        For mediaCounter As Integer = 0 To nVariationCounter

            If nVariationCounter >= mediaCounter + 1 Then

                Dim ctrlListItem As New HtmlGenericControl("li")

                Dim ctrlImage As New Literal()

                ' A new Guid gives each literal a unique ID on every build.
                ctrlImage.ID = Guid.NewGuid.ToString
                ctrlImage.Visible = True

                ' Variation links leave gid empty and set var=true. The target page therefore
                ' loads with Guid.Empty as the group and extends the variation trail.
                linkUrl = "javascript:window.location='./RecipeViewer.aspx?rid={0}&lid={1}&gid=&var=true';"

                ctrlImage.Text = String.Format("<a href=""{0}""><img src=""{1}"" alt=""Variation"" /></a>", String.Format(linkUrl, m_RecipeItem.GetValue(RecipeDataType.Variations, "RecipeVariationVariationID", mediaCounter), m_LanguageId), GetImageURL(New Guid(m_RecipeItem.GetValue(RecipeDataType.Variations, "RecipeVariationImageId", mediaCounter)), m_RecipeItem.GetValue(RecipeDataType.Variations, "ImageFileName", mediaCounter), CType(m_RecipeItem.GetValue(RecipeDataType.Variations, "ModifiedDate", mediaCounter), DateTime)))

                ctrlListItem.Controls.Add(ctrlImage)
                ctrlListContainer.Controls.Add(ctrlListItem)

            End If

        Next

        Dim ctrlNextMedia As New HtmlGenericControl("span")
        ctrlNextMedia.Attributes.Add("class", "next")

        mediaView.Controls.Add(ctrlListContainer)
        mediaPnl.Controls.Add(ctrlPreviousMedia)
        mediaPnl.Controls.Add(mediaView)
        mediaPnl.Controls.Add(ctrlNextMedia)

        pnlVariations.Controls.Add(mediaPnl)

    End Sub

    ''' <summary>
    ''' Builds the language switcher from the Languages table. With no rows, the selector's
    ''' visibility is left unchanged. With one row, a single button reloads the page in that
    ''' language and the foLanguage list is hidden. With several, one button per language is added
    ''' inside foLanguage. Every link sets var=false, so switching language resets the variation
    ''' trail in AddToHistory.
    ''' </summary>
    Private Sub LoadLanguages()
        Dim dt As DataTable = m_RecipeItem.RecipeTable(RecipeDataType.Languages)

        If dt.Rows.Count > 0 Then
            pnlLanguageSelector.Visible = True
            Dim LinkPattern As String = "javascript:window.location='./RecipeViewer.aspx?rid={0}&lid={1}&gid=&var=false';"
            ltLanguages.Visible = True
            If dt.Rows.Count = 1 Then
                Page.FindControl("foLanguage").Visible = False
                pnlLanguageButton.Visible = True
                pnlLanguageButton.Attributes.Add("onclick", String.Format(LinkPattern, m_RecipeId, dt.Rows(0).Item("LanguageId").ToString))
                pnlLanguageButton.CssClass = "LanguageButton"

            Else

                pnlLanguageButton.Visible = True
                pnlLanguageButton.CssClass = "LanguagesButton"

                Dim fo As Control = Page.FindControl("foLanguage")
                fo.Visible = True

                For Each row As DataRow In dt.Rows

                    Dim btn As New WebControls.Button
                    btn.Text = (row.Item("LanguageName").ToString)
                    ' Appending "return false;" stops the button from posting back after the
                    ' script has started the navigation.
                    btn.OnClientClick = String.Format(LinkPattern, m_RecipeId, New Guid(row.Item("LanguageId").ToString)) & "return false;"
                    btn.CssClass = "RecipeModuleLanguageButton"

                    fo.FindControl("flLanguageButtons").Controls.Add(btn)
                Next

            End If
        End If
    End Sub

    ''' <summary>
    ''' Opens the viewer for the RecipeImageId carried in the sender ImageButton's ID. Page_Load and
    ''' cmdBack_Click also call it with a built or stored sender. The viewer is filled before
    ''' SetVisible, which does not clear it. The original sender and args are recorded so Back can
    ''' repeat this call.
    ''' </summary>
    Protected Sub ImageViewerImageButtonClick(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs)

        Dim recipeImageId As Guid = New Guid(CType(sender, ImageButton).ID)

        ImageViewerImageButtonClickLoad(recipeImageId)
        SetVisible(pnlImageViewer)
        AddtoClickHistorySession(ClickFrom.ImageViewerImageButtonClick, pnlImageViewer, sender, e)
    End Sub

    ''' <summary>
    ''' Setting the flag after SetVisible makes the following AddtoClickHistorySession consume it
    ''' and record nothing. History views therefore never enter the click history, and Back skips
    ''' over them.
    ''' </summary>
    Private Sub cmdHistory_Click(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles cmdHistory.Click
        SetVisible(pnlHistoryView)
        LoadHistoryPanel()
        passSaveSession = True
        AddtoClickHistorySession(ClickFrom.cmdHistory_Click, pnlHistoryView, sender, e)
    End Sub

    ''' <summary>
    ''' Shows the media for the current recipe without rebuilding the recipe panel first. When the
    ''' recipe has exactly one media item, the list is skipped and that item opens straight in the
    ''' viewer. Otherwise the list or carousel panel is shown. Either way the click is recorded as
    ''' cmdImages_Click, with the panel actually shown.
    ''' </summary>
    Private Sub cmdImages_Click(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles cmdImages.Click
        LoadPanels(False)

        Dim flgMediaCarousel As Boolean = False
        Boolean.TryParse(m_RecipeItem.GetSettingValue("EnableMediaCarousel"), flgMediaCarousel)

        If flgMediaCarousel Then
            LoadMediaPanel()
        Else
            LoadImagesPanel()
        End If

        LoadImagesPanel()

        If m_RecipeItem.RecipeTable(RecipeDataType.Images).Rows.Count = 1 Then
            Dim myIR As New ImageButton
            ' The single item's RecipeImageId string from row 0 becomes the button ID, matching
            ' what the list buttons carry.
            myIR.ID = m_RecipeItem.GetValue(RecipeDataType.Images, "RecipeImageId", 0)
            Dim recipeImageId As Guid = New Guid(myIR.ID)
            ImageViewerImageButtonClickLoad(recipeImageId)
            SetVisible(pnlImageViewer)
            AddtoClickHistorySession(ClickFrom.cmdImages_Click, pnlImageViewer, sender, e)
        Else
            SetVisible(pnlImagesView)
            AddtoClickHistorySession(ClickFrom.cmdImages_Click, pnlImagesView, sender, e)
        End If

    End Sub

    ''' <summary>
    ''' Returns to the recipe panel and records it, so Back can come back to this view.
    ''' </summary>
    Private Sub cmdHome_Click(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles cmdHome.Click
        SetVisible(pnlRecipeView)
        AddtoClickHistorySession(ClickFrom.cmdHome_Click, pnlRecipeView, sender, e)

    End Sub

    ''' <summary>
    ''' Steps back one view using the oldest-first session click history, whose last entry is the
    ''' current view. With two or more entries, the last one is removed and the new last entry is
    ''' replayed. passSaveSession is set so the replay does not append it again. Example: [PageLoad
    ''' A, Images A, Viewer A] becomes [PageLoad A, Images A], and cmdImages_Click runs. With one or
    ''' no entries, the session state is cleared and the user is redirected to the saved module tab
    ''' or the default page.
    ''' </summary>
    Private Sub cmdBack_Click(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles cmdBack.Click
        Dim CapturePosition As Integer = 0
        ' These placeholders are replaced by the entry the loop finds.
        Dim rValues As New RecipeHistoryItem("", CType(Nothing, Guid), CType(Nothing, Guid), CType(Nothing, Guid), CType(Nothing, Boolean))
        Dim ClickHistory As New ClickHistoryItem(CType(Nothing, Panel), 0, sender, e, "")
        If Not Session("ClickHistory") Is Nothing Then

            If CType(Session("ClickHistory"), List(Of ClickHistoryItem)).Count > 1 Then
                Dim iposition As Integer = CType(Session("ClickHistory"), List(Of ClickHistoryItem)).Count - 1
                CType(Session("ClickHistory"), List(Of ClickHistoryItem)).RemoveAt(iposition)
                iposition = iposition - 1
                ' The walk stops at index iposition, which after the removal is the last entry.
                For Each ClickHistoryItem As ClickHistoryItem In CType(Session("ClickHistory"), List(Of ClickHistoryItem))
                    If CapturePosition = iposition Then
                        ClickHistory = CType(ClickHistoryItem, ClickHistoryItem)
                        Exit For
                    End If
                    CapturePosition = CapturePosition + 1
                Next
                passSaveSession = True
                sessionRid = ClickHistory.rid
                ' The URL is prepared for cases that must leave this recipe. Boolean.ToString
                ' gives "True", which is lowercased to "true" so Page_Load's test matches.
                ' clickHistory=false makes the target page skip recording its own load.
                Dim myurl As String = String.Format("~/RecipeModules/RecipeViewer.aspx?rid={0}&lid={1}&var={2}&gid={3}&clickHistory=false", ClickHistory.RecipeValues.RecipeId.ToString, ClickHistory.RecipeValues.LanguageId.ToString, ClickHistory.RecipeValues.ReferredVariation.ToString.ToLower, ClickHistory.RecipeValues.GroupId.ToString.ToLower)
                Select Case ClickHistory.clickFrom
                    Case ClickFrom.cmdHistory_Click
                        cmdHistory_Click(ClickHistory.sender, ClickHistory.e)
                    Case ClickFrom.cmdImages_Click
                        ' Images of another recipe cannot be replayed here, so the request
                        ' redirects with panel=image. The stored RecipeImageId is added as iid
                        ' when there is one, and Page_Load then opens the viewer or the list.
                        If ClickHistory.RecipeValues.RecipeId = m_RecipeId Then
                            cmdImages_Click(ClickHistory.sender, ClickHistory.e)
                        Else
                            myurl = myurl & "&panel=image"
                            If ClickHistory.RecipeValues.ImageId <> Guid.Empty Then
                                myurl = myurl & String.Format("&iid={0}", ClickHistory.RecipeValues.ImageId)
                            End If
                            Response.Redirect(myurl)
                        End If
                    Case ClickFrom.ImageViewerImageButtonClick
                        ImageViewerImageButtonClick(ClickHistory.sender, ClickHistory.e)
                    ' An entry of this kind is removed as well, and the handler recurses to step
                    ' back one more view.
                    Case ClickFrom.cmdBack_Click
                        CType(Session("ClickHistory"), List(Of ClickHistoryItem)).RemoveAt(CapturePosition)
                        cmdBack_Click(ClickHistory.sender, ClickHistory.e)
                    ' Recipe views of the current recipe are shown in place. Those of another
                    ' recipe redirect to that recipe's page.
                    Case ClickFrom.PageLoad, ClickFrom.cmdHistoryButton_Click, ClickFrom.cmdHome_Click
                        If ClickHistory.RecipeValues.RecipeId = m_RecipeId Then
                            SetVisible(pnlRecipeView)
                        Else
                            Response.Redirect(myurl)
                        End If
                End Select
            Else
                ' Response.Redirect ends the response, so everything after it in this handler is
                ' skipped.
                Session("ClickHistory") = Nothing
                passSaveSession = False
                sessionRid = Nothing
                If Not Session("CurrentModuleTab") Is Nothing Then
                    Response.Redirect(CType(Session("CurrentModuleTab"), String))
                Else
                    Session("ClickHistory") = Nothing
                    passSaveSession = False
                    sessionRid = Nothing
                    Response.Redirect("~/DesktopDefault.aspx")
                End If
            End If
        Else
            Session("ClickHistory") = Nothing
            passSaveSession = False
            sessionRid = Nothing
            If Not Session("CurrentModuleTab") Is Nothing Then
                Response.Redirect(CType(Session("CurrentModuleTab"), String))
            Else
                Session("ClickHistory") = Nothing
                passSaveSession = False
                sessionRid = Nothing
                Response.Redirect("~/DesktopDefault.aspx")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns to the previous recipe on the variation trail. When the trail has at least two
    ''' entries, the front entry (the current recipe) is dropped and the request redirects to the
    ''' next one, without gid or clickHistory. Otherwise it leaves for the saved module tab, or for
    ''' the default page after clearing the click-history state.
    ''' </summary>
    Private Sub cmdBackButton_Click(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles cmdBackButton.Click

        Dim lst As List(Of RecipeHistoryItem) = CType(Session("RecipeVariationHistory"), List(Of RecipeHistoryItem))

        ' AndAlso skips the Count check when the session list is missing, which leaves lst as
        ' Nothing.
        If Not Session("RecipeVariationHistory") Is Nothing _
            AndAlso lst.Count > 1 Then
            Dim url As String = String.Format("~/RecipeModules/RecipeViewer.aspx?rid={0}&lid={1}&var={2}", lst.Item(1).RecipeId.ToString, lst.Item(1).LanguageId.ToString, lst.Item(1).ReferredVariation.ToString.ToLower)
            ' The front entry is removed before Response.Redirect, because Redirect ends the
            ' response and nothing after it would run.
            lst.RemoveAt(0)
            Response.Redirect(url)
        Else
            If Not Session("CurrentModuleTab") Is Nothing Then
                Response.Redirect(CType(Session("CurrentModuleTab"), String))
            Else
                Session("ClickHistory") = Nothing
                passSaveSession = False
                sessionRid = Nothing
                Response.Redirect("~/DesktopDefault.aspx")
            End If
        End If
        lst = Nothing
    End Sub

    Sub sm_AsyncPostBackError(ByVal sender As Object, ByVal e As System.Web.UI.AsyncPostBackErrorEventArgs) Handles sm.AsyncPostBackError

        ' The message returned to the client for a failed partial postback is the exception text
        ' followed by its stack trace.
        sm.AsyncPostBackErrorMessage = e.Exception.Message & e.Exception.StackTrace

    End Sub

End Class
End Namespace
