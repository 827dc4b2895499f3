Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls

Public Class RecipeDisplayControl
    Inherits System.Web.UI.UserControl

#Region " Private Member Variables"
    ''' <summary>
    ''' Holds the recipe source for DoRecipeDisplay, which reads every title, header, setting and
    ''' table from it, so it must be set before that method is called.
    ''' </summary>
    Private m_RecipeItem As RecipeItem
    ''' <summary>
    ''' Read only to decide whether the group name label is filled; Guid.Empty leaves
    ''' RecipeGroupName unchanged.
    ''' </summary>
    Private m_GroupId As Guid
    Private m_UtensilTitle As String
    Private m_NoteTitle As String

#End Region

#Region " Public Properties"
    ''' <summary>
    ''' Copied into the lblUtensilTitle label of the utensil repeater after binding, so it must be
    ''' set before DoRecipeDisplay runs.
    ''' </summary>
    Public Property NoteTitle() As String
        Get
            Return m_NoteTitle
        End Get
        Set(ByVal value As String)
            m_NoteTitle = value
        End Set
    End Property

    ''' <summary>
    ''' Used the same way as NoteTitle, but for the utensil repeater, and only when the utensil
    ''' panel is shown.
    ''' </summary>
    Public Property UtensilTitle() As String
        Get
            Return m_UtensilTitle
        End Get
        Set(ByVal value As String)
            m_UtensilTitle = value
        End Set
    End Property

    Public Property GroupId() As Guid
        Get
            Return m_GroupId
        End Get
        Set(ByVal value As Guid)
            m_GroupId = value
        End Set
    End Property

    Public Property RecipeItem() As RecipeItem
        Get
            Return m_RecipeItem
        End Get
        Set(ByVal value As RecipeItem)
            m_RecipeItem = value
        End Set
    End Property

#End Region

#Region " Event Handlers"
    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load

    End Sub
#End Region

#Region " Public Methods"
    ''' <summary>
    ''' Fills the whole display from m_RecipeItem and is not run by Page_Load, so the host must call
    ''' it after setting RecipeItem and the title properties.
    ''' </summary>
    Public Sub DoRecipeDisplay()
        Dim ltControl As System.Web.UI.Control
        Dim recipeLayoutMode As Integer
        Dim viewRecipe As ViewRecipeBase
        Dim enableUtensils As Boolean
        Dim dtVitalStatistics As DataTable
        Dim userCreated As String
        Dim userModified As String
        Dim liCreated As DateTime
        Dim liModified As DateTime
        Dim ltPathAndFile As String
        Dim drUtensils As DataRow

        ' Any non-breaking space entity in the stored name is removed before it becomes both the
        ' label text and the page title.
        RecipeName.Text = m_RecipeItem.GetValue(RecipeItem.RecipeDataType.Titles, "RecipeDetailName", 0).Replace("&nbsp;", "")
        Me.Page.Title = String.Format("Recipe - {0}", RecipeName.Text)

        If m_GroupId <> Guid.Empty Then
            RecipeGroupName.Text = m_RecipeItem.GetValue(RecipeItem.RecipeDataType.Titles, "GroupName", 0).Replace("&nbsp;", "")
        End If

        ' Builds a two-column table for rpHeader: column one holds the recipe's header name/value
        ' pairs and column two holds the created and revised dates.
        dtVitalStatistics = New DataTable("Headers")
        dtVitalStatistics.Columns.Add("Column1Text")
        dtVitalStatistics.Columns.Add("Column2Text")
        ' DateTime.Parse throws if the stored text is not a date, and the dates are then shown as
        ' month/day/year.
        liCreated = DateTime.Parse(m_RecipeItem.GetValue(RecipeItem.RecipeDataType.Titles, "UserCreatedDate", 0))
        userCreated = liCreated.ToString("M/dd/yyyy")

        liModified = DateTime.Parse(m_RecipeItem.GetValue(RecipeItem.RecipeDataType.Titles, "UserModifiedDate", 0))
        userModified = liModified.ToString("M/dd/yyyy")
        ' Each header row takes a date cell by its position: the first gets Created, the second
        ' Revised and the rest a blank. With three headers the rows are Created, Revised and
        ' blank.
        For Each drUtensils In m_RecipeItem.RecipeTable(RecipeItem.RecipeDataType.Headers).Rows
            Select Case dtVitalStatistics.Rows.Count
                Case 0
                    dtVitalStatistics.Rows.Add(String.Format("<span class=""RecipeDetailHeaderName"">{0}</span>:<span class=""RecipeDetailHeaderValue"">{1}</span>", drUtensils("RecipeDetailHeaderName"), drUtensils("RecipeDetailHeaderValue")), String.Format("<b>Created: {0}</b>", userCreated))
                Case 1
                    dtVitalStatistics.Rows.Add(String.Format("<span class=""RecipeDetailHeaderName"">{0}</span>:<span class=""RecipeDetailHeaderValue"">{1}</span>", drUtensils("RecipeDetailHeaderName"), drUtensils("RecipeDetailHeaderValue")), String.Format("<b>Revised: {0}</b>", userModified))
                Case Else
                    dtVitalStatistics.Rows.Add(String.Format("<span class=""RecipeDetailHeaderName"">{0}</span>:<span class=""RecipeDetailHeaderValue"">{1}</span>", drUtensils("RecipeDetailHeaderName"), drUtensils("RecipeDetailHeaderValue")), "&nbsp;")
            End Select
        Next
        ' Pads the table so both dates always appear. With zero headers it adds two rows with
        ' blank first cells. With one header it adds only the Revised row, because Created is
        ' already on row one.
        Select Case m_RecipeItem.RecipeTable(RecipeItem.RecipeDataType.Headers).Rows.Count
            Case 0
                dtVitalStatistics.Rows.Add("&nbsp;", String.Format("<b>Created: {0}</b>", userCreated))
                dtVitalStatistics.Rows.Add("&nbsp;", String.Format("<b>Revised: {0}</b>", userModified))
            Case 1
                dtVitalStatistics.Rows.Add("&nbsp;", String.Format("<b>Revised: {0}</b>", userModified))
        End Select
        rpHeader.DataSource = dtVitalStatistics
        rpHeader.DataBind()

        ltPathAndFile = "ViewRecipeSideBySide.ascx"
        ' Integer.Parse throws on text that is not a number. Any value other than 1, 2 or 3, such
        ' as 0 or 7, falls to the side-by-side layout.
        recipeLayoutMode = Integer.Parse(m_RecipeItem.GetValue(RecipeItem.RecipeDataType.Titles, "RecipeLayoutMode", 0))
        Select Case recipeLayoutMode
            Case 1 '  Stacked
                ltPathAndFile = "ViewRecipeStacked.ascx"
            Case 2 '  Staged
                ltPathAndFile = "ViewRecipeStaged.ascx"
            Case 3 '  stacked with ingredients on the right
                ltPathAndFile = "ViewRecipeStackedIngredientsRight.ascx"
            Case Else '  side-by-side
                ltPathAndFile = "ViewRecipeSideBySide.ascx"
        End Select

        ' Each layout control must derive from ViewRecipeBase, or DirectCast throws. Titles and
        ' data are set before BindControls, so binding sees them.
        ltControl = LoadControl(ltPathAndFile)
        viewRecipe = DirectCast(ltControl, ViewRecipeBase)
        With viewRecipe
            .IngredientTitle = m_RecipeItem.GetTitle("RecipeDetailIngredientText")
            .ProcedureTitle = m_RecipeItem.GetTitle("RecipeDetailProcedureText")
            .QuantityTitle = m_RecipeItem.GetTitle("RecipeDetailQuantityText")
            .RecipeData = m_RecipeItem.RecipeData
            .BindControls()
        End With
        ' Only the typed reference is cleared; the loaded control is still added to the panel
        ' through ltControl.
        viewRecipe = Nothing
        pnlViewRecipe.Controls.Add(ltControl)

        ' When the setting is missing or not a Boolean, TryParse fails and utensils default to
        ' enabled rather than the False that TryParse leaves.
        If Not Boolean.TryParse(m_RecipeItem.GetSettingValue("EnableUtensils"), enableUtensils) Then enableUtensils = True
        pnlUtensil.Visible = (enableUtensils AndAlso (m_RecipeItem.RecipeTable(RecipeItem.RecipeDataType.Utensils).Rows.Count > 0))


        If pnlUtensil.Visible Then
            If m_RecipeItem.RecipeTable(RecipeItem.RecipeDataType.Utensils) IsNot Nothing Then
                rpUtensil.DataSource = m_RecipeItem.RecipeTable(RecipeItem.RecipeDataType.Utensils)
                rpUtensil.DataBind()
                ' After DataBind, Controls(0) is the first item the repeater created, which is the
                ' header item when a header template exists, so the title label is looked up
                ' there.
                If rpUtensil.Controls(0).FindControl("lblUtensilTitle") IsNot Nothing Then
                    DirectCast(rpUtensil.Controls(0).FindControl("lblUtensilTitle"), Label).Text = Me.UtensilTitle
                End If
            End If
        End If

        ' Unlike utensils, notes have no visibility switch and are bound whenever the Notes table
        ' exists, even when it is empty.
        If m_RecipeItem.RecipeTable(RecipeItem.RecipeDataType.Notes) IsNot Nothing Then
            rpNotes.DataSource = m_RecipeItem.RecipeTable(RecipeItem.RecipeDataType.Notes)
            rpNotes.DataBind()
            If rpNotes.Controls(0).FindControl("lblNoteTitle") IsNot Nothing Then
                DirectCast(rpNotes.Controls(0).FindControl("lblNoteTitle"), Label).Text = Me.NoteTitle
            End If
        End If
    End Sub

#End Region

End Class
