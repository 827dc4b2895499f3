' Shows one recipe on a page without navigation. Page_Load turns the rid, lid and gid query values
' into Guids and builds a RecipeItem from them. It then records a view through a stored procedure
' and passes the item and its titles to the rdRecipe control. The order matters: NoteTitle and
' UtensilTitle read m_RecipeItem, so the panel can only be loaded after the item exists, and a
' failed view count throws before anything is displayed. The session-backed properties store
' values under the keys flgClickHistory and sessionRid.
Imports Recipe.DataObjects
Imports System.Data.SqlClient

Imports System.Web.UI
Imports System.Configuration

Imports System.Web.UI.WebControls

Namespace CyvoFen.Portal
Partial Public Class RecipeViewerNoNav
    Inherits System.Web.UI.Page

    Private Enum ClickFrom
        ImageViewerImageButtonClick
        cmdHistory_Click
        cmdHistoryButton_Click
        cmdGroup_Click
        cmdImages_Click
        cmdHome_Click
        cmdBack_Click
        PageLoad
    End Enum

#Region " Class clsRecipeHistoryItem "

    ''' <summary>
    ''' Groups the identifiers of a viewed recipe as public fields; the constructor fills every
    ''' field except ImageId, which keeps Guid.Empty.
    ''' </summary>
    Private Class RecipeHistoryItem

        Public RecipeId As Guid
        Public LanguageId As Guid
        Public GroupId As Guid
        Public ImageId As Guid
        Public RecipeName As String

#Region " RecipeHistoryItem Methods "

        Public Sub New(ByVal Name As String, ByVal rid As Guid, ByVal lid As Guid, ByVal gid As Guid, ByVal var As Boolean)

            RecipeName = Name
            RecipeId = rid
            LanguageId = lid
            GroupId = gid
            ReferredVariation = var
        End Sub

#End Region
        ''' <summary>
        ''' VB runs field initializers before the constructor body, so this False is always replaced
        ''' by the var argument.
        ''' </summary>
        Public ReferredVariation As Boolean = False
    End Class

#End Region


    Private m_RecipeId As Guid
    Private m_LanguageId As Guid = Guid.Empty
    Private m_GroupId As Guid = Guid.Empty
    Private m_ReferredVariation As Boolean = False
    Private m_RecipeItem As RecipeItem
    Private m_ImageId As Guid = Guid.Empty

    Public Sub New()
        AddHandler Me.Load, AddressOf Page_Load
    End Sub

    ''' <summary>
    ''' Shows the recipe of the query (rid, in language lid, from group gid) and counts the view.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As Object, ByVal e As EventArgs)
        ' rid is required: if it is missing or not a valid Guid, the Guid constructor throws and
        ' the request fails.
        m_RecipeId = New Guid(Request.QueryString("rid"))
        ' In Visual Basic a missing query value compares equal to an empty string, so an absent or
        ' empty lid or gid leaves the field at Guid.Empty.
        If Request.QueryString("lid") <> "" Then m_LanguageId = New Guid(Request.QueryString("lid"))
        If Request.QueryString("gid") <> "" Then m_GroupId = New Guid(Request.QueryString("gid"))
        ' This must come before the two calls below, because LoadRecipePanel reads the titles from
        ' this item.
        m_RecipeItem = New RecipeItem(m_RecipeId, m_GroupId, m_LanguageId)
        IncrementViewCount()
        LoadRecipePanel()
    End Sub

#Region " Properites "


    Private ReadOnly Property IsRV1Mode() As Boolean
        Get

            Try

                ' Text such as "True" or "false" converts directly, and a missing key gives False;
                ' text that is not a Boolean throws, and the Catch turns that into False.
                Return CType(ConfigurationManager.AppSettings("RV1Mode"), Boolean)

            Catch

                Return False

            End Try

        End Get
    End Property


    Private Property passSaveSession() As Boolean
        Get
            ' An unset session entry is Nothing, which converts to False.
            Return CType(Session("flgClickHistory"), Boolean)
        End Get
        Set(ByVal Value As Boolean)
            Session("flgClickHistory") = Value
        End Set
    End Property


    Private Property sessionRid() As String
        Get
            Return CType(Session("sessionRid"), String)
        End Get
        Set(ByVal Value As String)
            Session("sessionRid") = Value
        End Set
    End Property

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

    Public ReadOnly Property PortalVersion() As String
        Get

            Return ASPNET.StarterKit.Portal.Global.PortalVersion

        End Get
    End Property

#End Region

#Region "Page Class"
    ''' <summary>
    ''' Holds one click: its panel, the click source as an Integer, the sender, the event args and
    ''' the recipe id string; the constructor leaves RecipeValues unset.
    ''' </summary>
    Private Class ClickHistoryItem
        Public pnlControl As Panel
        Public clickFrom As Integer
        Public sender As Object
        Public e As ImageClickEventArgs
        Public RecipeValues As RecipeHistoryItem
        Public rid As String

        Public Sub New(ByVal pnl As Panel, ByVal click As Integer, ByVal fromsender As Object, ByVal frome As ImageClickEventArgs, ByVal prid As String)
            rid = prid
            pnlControl = pnl
            clickFrom = click
            sender = fromsender
            e = frome
        End Sub

    End Class
#End Region

#Region " Methods "
    Private Sub IncrementViewCount()

        ' The connection is created inline and is reached afterwards only through cmd.Connection,
        ' which the Finally block closes and disposes.
        Dim cmd As New SqlCommand("[Recipe.UpdateViewCount]", New SqlConnection(ConfigurationManager.ConnectionStrings("Recipe").ConnectionString))
        cmd.CommandType = CommandType.StoredProcedure
        ' Value is in seconds, giving the stored procedure more time than the 30-second default.
        cmd.CommandTimeout = 90
        cmd.Parameters.Add(New SqlParameter("@recipeID", m_RecipeId))

        Try

            cmd.Connection.Open()
            cmd.ExecuteNonQuery()

        Catch ex As Exception

            ' Any failure is rethrown, so Page_Load stops before LoadRecipePanel and no recipe is
            ' shown.
            Throw ex

        Finally
            If cmd IsNot Nothing Then
                cmd.Connection.Close()
                cmd.Connection.Dispose()
                cmd.Dispose()
            End If
        End Try

    End Sub

    ''' <summary>
    ''' All properties are set on rdRecipe before DoRecipeDisplay, so they are in place when the
    ''' display runs.
    ''' </summary>
    Private Sub LoadRecipePanel()
        rdRecipe.UtensilTitle = Me.UtensilTitle
        rdRecipe.NoteTitle = Me.NoteTitle
        rdRecipe.GroupId = m_GroupId
        rdRecipe.RecipeItem = m_RecipeItem
        rdRecipe.DoRecipeDisplay()
    End Sub
#End Region

End Class
End Namespace
