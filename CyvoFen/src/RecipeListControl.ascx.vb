Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Text
Imports CyvoFen.Recipe.DataObjects

Public Class RecipeListControl
    Inherits System.Web.UI.UserControl

    ''' <summary>
    ''' One list div is created with the control and reused by Page_Load, which first adds column
    ''' divs to it and then adds it to pnlRecipeList.
    ''' </summary>
    Private m_recipeListDiv As HtmlControls.HtmlGenericControl = New HtmlControls.HtmlGenericControl("div")
    Private _recipeGroupIds As List(Of Guid) = Nothing
    ''' <summary>
    ''' Nothing for a Guid is Guid.Empty, so no group is shown unless RecipeGroupId or
    ''' RecipeGroupIds is set.
    ''' </summary>
    Private m_RecipeGroupId As Guid = Nothing
    ''' <summary>
    ''' Only recipes whose LanguageId equals this value are listed, so with the default only recipes
    ''' with an empty language id match.
    ''' </summary>
    Private m_LanguageId As Guid = Guid.Empty

#Region " Private Member Variables"
    Private _currentRecipeSystem As RecipeSystem = Nothing
#End Region

#Region " Web Form Designer Generated Code "

    ''' <summary>
    ''' The list panel sits inside the UpdatePanel's content template, so the list is re-rendered on
    ''' partial postbacks.
    ''' </summary>
    Protected Overrides Sub CreateChildControls()
        MyBase.CreateChildControls()
        ' Instantiate and add the two child controls to the Controls collection.
        pnlRecipeList = New Panel()
        UpdatePanel1 = New UpdatePanel()
        ''  Here is the handy reference to the ContentTemplateContainer.
        ''  As you already know, you want to add your Controls to this 
        ''  container.
        UpdatePanel1.ContentTemplateContainer.Controls.Add(pnlRecipeList)
        Me.Controls.Add(UpdatePanel1)
    End Sub
#End Region

    ' Wired by its name: the control is made with New, and no markup turns automatic wiring off.
    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Const maxToDisplayInColumn As Integer = 120
        Dim recipeCount As Integer = 1
        Dim scriptBlock As StringBuilder
        Dim controlIdPrefix As String
        Dim controlIndex As Integer
        Dim recipeTable As Table = Nothing
        ' Makes CreateChildControls run first, so pnlRecipeList exists before the list div is
        ' added to it.
        Me.EnsureChildControls()

        m_recipeListDiv.ID = "recipeListDiv"
        m_recipeListDiv.Attributes.Add("class", "RecipeListDiv")
        Dim dict As New Dictionary(Of Integer, HtmlControls.HtmlGenericControl)
        controlIndex = 0
        ' Column 1 always exists, even when no recipe is listed.
        m_recipeListDiv.Controls.Add(RecipeColumnDiv(1))
        scriptBlock = New StringBuilder

        ' If we have a List of RecipeGroup ids, this was called from search results.
        If Not _recipeGroupIds Is Nothing Then
            Dim parentRecipeList As New List(Of Guid)
            Dim currentRecipeCount As Integer = 1
            Dim currentColumn As Integer = 1

            scriptBlock.AppendLine("clearArrays();")
            scriptBlock.AppendLine("controlPrefix = '[PFX]';")
            ' Client ids are written with a [PFX] placeholder because the column divs are not yet
            ' in the page tree. The placeholder is replaced by the real naming-container prefix
            ' once the list div has been added.
            scriptBlock.AppendLine(String.Format("recipeColumn[{0}] = '[PFX]{1}';", currentColumn, m_recipeListDiv.Controls(m_recipeListDiv.Controls.Count - 1).ClientID))
            For Each ltGroupId As Guid In _recipeGroupIds
                m_RecipeGroupId = ltGroupId
                If m_RecipeGroupId <> Guid.Empty Then
                    For Each ltVariationGroupRecipe As RecipeLoader.VariationGroupRecipe In RecipeLoader.GetGroupRecipes(m_RecipeGroupId)
                        ' A recipe found in several search groups gets only one button, the first
                        ' one met, because parentRecipeList tracks the ids already shown.
                        If Not parentRecipeList.Contains(ltVariationGroupRecipe.RecipeId) Then
                            ' Only recently new or changed recipes are kept. With
                            ' NumberOfDaysToMarkNew = 7, a recipe created exactly seven days ago
                            ' still qualifies, because both sides are compared as dates without
                            ' times. _currentRecipeSystem must be set before Load for this branch.
                            If ltVariationGroupRecipe.LanguageId = m_LanguageId AndAlso _
                                (ltVariationGroupRecipe.UserCreatedDate.Date >= Date.Now.AddDays(0 - _currentRecipeSystem.NumberOfDaysToMarkNew).Date Or _
                                ltVariationGroupRecipe.UserModifiedDate.Date >= Date.Now.AddDays(0 - _currentRecipeSystem.NumberOfDaysToMarkModified).Date) Then
                                Dim recipeItemButton As New HTMLRecipeButton
                                recipeItemButton.Create(ltVariationGroupRecipe.SystemId, ltVariationGroupRecipe.GroupId, ltVariationGroupRecipe.RecipeId, _
                                                        ltVariationGroupRecipe.LanguageId, ltVariationGroupRecipe.RecipeDetailName, ltVariationGroupRecipe.UserCreatedDate, _
                                                        ltVariationGroupRecipe.UserModifiedDate, True, "RecipeList", "./RecipeModules", _
                                                        ltVariationGroupRecipe.ButtonBackgroundColor, ltVariationGroupRecipe.ButtonTextColor)
                                m_recipeListDiv.Controls(m_recipeListDiv.Controls.Count - 1).Controls.Add(recipeItemButton.RecipeContainerButton)
                                ' Builds a zero-based client array of buttons. The text is made
                                ' safe for a double-quoted script string by escaping backslashes
                                ' before quotes, so the added backslashes are not doubled.
                                ' Escaping "</" keeps the text from closing the script tag.
                                scriptBlock.AppendLine(String.Format("recipeButton[{0}] = new RecipeButtonObject(""[PFX]{1}"",""{2}"",'');", currentRecipeCount - 1, recipeItemButton.RecipeButton.ID, recipeItemButton.ButtonText.Replace(vbCrLf, "").Replace("\", "\\").Replace("""", "\""").Replace("</", "<\/").Trim))
                                ' Every tenth button opens a new column. After button 10, column 2
                                ' is created for buttons 11 to 20. Exactly ten buttons therefore
                                ' leave an empty second column.
                                If currentRecipeCount Mod 10 = 0 Then
                                    currentColumn = currentColumn + 1
                                    m_recipeListDiv.Controls.Add(RecipeColumnDiv(currentColumn))
                                    scriptBlock.AppendLine(String.Format("recipeColumn[{0}] = '[PFX]{1}';", currentColumn, m_recipeListDiv.Controls(m_recipeListDiv.Controls.Count - 1).ClientID))
                                End If
                                currentRecipeCount = currentRecipeCount + 1
                                parentRecipeList.Add(ltVariationGroupRecipe.RecipeId)
                            End If
                        End If
                    Next
                End If
            Next
        ElseIf m_RecipeGroupId <> Guid.Empty Then
            Dim currentColumn As Integer = 1
            Dim currentRecipeCount As Integer = 1
            scriptBlock.AppendLine("clearArrays();")
            scriptBlock.AppendLine("controlPrefix = '[PFX]';")
            scriptBlock.AppendLine(String.Format("recipeColumn[{0}] = '[PFX]{1}';", currentColumn, m_recipeListDiv.Controls(m_recipeListDiv.Controls.Count - 1).ClientID))
            For Each ltVariationGroupRecipe As RecipeLoader.VariationGroupRecipe In RecipeLoader.GetGroupRecipes(m_RecipeGroupId)
                ' The single-group branch neither removes duplicates nor applies the new/modified
                ' window. It keeps recipes in the chosen language whose creation time has already
                ' passed.
                If ltVariationGroupRecipe.LanguageId = m_LanguageId AndAlso ltVariationGroupRecipe.UserCreatedDate < DateTime.Now Then
                    Dim recipeItemButton As New HTMLRecipeButton

                    recipeItemButton.Create(ltVariationGroupRecipe.SystemId, ltVariationGroupRecipe.GroupId, ltVariationGroupRecipe.RecipeId, _
                                            ltVariationGroupRecipe.LanguageId, ltVariationGroupRecipe.RecipeDetailName, ltVariationGroupRecipe.UserCreatedDate, _
                                            ltVariationGroupRecipe.UserModifiedDate, True, "RecipeList", "./RecipeModules", _
                                            ltVariationGroupRecipe.ButtonBackgroundColor, ltVariationGroupRecipe.ButtonTextColor)
                    m_recipeListDiv.Controls(m_recipeListDiv.Controls.Count - 1).Controls.Add(recipeItemButton.RecipeContainerButton)
                    scriptBlock.AppendLine(String.Format("recipeButton[{0}] = new RecipeButtonObject(""[PFX]{1}"",""{2}"",'');", currentRecipeCount - 1, recipeItemButton.RecipeButton.ID, recipeItemButton.ButtonText.Replace(vbCrLf, "").Replace("\", "\\").Replace("""", "\""").Replace("</", "<\/").Trim))
                    If currentRecipeCount Mod 10 = 0 Then
                        currentColumn = currentColumn + 1
                        m_recipeListDiv.Controls.Add(RecipeColumnDiv(currentColumn))
                        scriptBlock.AppendLine(String.Format("recipeColumn[{0}] = '[PFX]{1}';", currentColumn, m_recipeListDiv.Controls(m_recipeListDiv.Controls.Count - 1).ClientID))
                    End If
                    currentRecipeCount = currentRecipeCount + 1
                End If
            Next
        End If
        pnlRecipeList.Controls.Add(m_recipeListDiv)
        controlIdPrefix = String.Empty
        ' The prefix is the list div's client id minus its own ID. For example,
        ' "ctl00_list_recipeListDiv" minus the 13 characters of "recipeListDiv" leaves
        ' "ctl00_list_".
        controlIdPrefix = pnlRecipeList.Controls(0).ClientID.Substring(0, pnlRecipeList.Controls(0).ClientID.Length - m_recipeListDiv.ID.Length)
        ' The script is registered even when no branch ran. In that case the block is empty apart
        ' from the prefix replacement.
        ScriptManager.RegisterClientScriptBlock(Page, Page.GetType(), "recipeButtons", scriptBlock.ToString.Replace("[PFX]", controlIdPrefix), True)
        ' The client RVInit call runs 250 ms after startup.
        ScriptManager.RegisterStartupScript(Page, Page.GetType(), "checkScroll", "setTimeout('RVInit();',250);", True)
    End Sub

    ''' <summary>
    ''' Makes a column div whose ID holds its 1-based number, so column 3 becomes
    ''' "recipeListColumn3". This keeps IDs unique inside the list div.
    ''' </summary>
    Private Function RecipeColumnDiv(ByVal id As Integer) As HtmlControls.HtmlGenericControl

        Dim recipeColumn As New HtmlControls.HtmlGenericControl("div")
        With recipeColumn
            .ID = "recipeListColumn" + id.ToString
            .Attributes.Add("class", "RecipeListColumn")
        End With
        Return recipeColumn

    End Function

#Region "Public Properties"

    ''' <summary>
    ''' All four properties are write-only and must be set by the host before Load, because
    ''' Page_Load reads the fields they fill.
    ''' </summary>
    Friend WriteOnly Property RecipeGroupIds() As List(Of Guid)
        Set(ByVal value As List(Of Guid))
            _recipeGroupIds = value
        End Set
    End Property

    Friend WriteOnly Property RecipeGroupId() As Guid
        Set(ByVal value As Guid)
            m_RecipeGroupId = value
        End Set
    End Property

    Friend WriteOnly Property RecipeLanguageId() As Guid
        Set(ByVal value As Guid)
            m_LanguageId = value
        End Set
    End Property

    Friend WriteOnly Property CurrentRecipeSystem() As RecipeSystem
        Set(ByVal value As RecipeSystem)
            _currentRecipeSystem = value
        End Set
    End Property

#End Region

End Class
