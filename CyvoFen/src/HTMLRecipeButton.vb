Imports CyvoFen.Recipe.DataObjects

''' <summary>
''' A recipe's button in the recipe lists and in the viewer's history: a link to the recipe viewer
''' in a container, marked "New" or "Modified" while the recipe system counts the recipe so.
''' </summary>
Public Class HTMLRecipeButton

    Private m_Container As HtmlGenericControl
    Private m_Button As HtmlAnchor
    Private m_ButtonText As String = String.Empty

    Public ReadOnly Property RecipeContainerButton() As Control
        Get
            Return m_Container
        End Get
    End Property

    Public ReadOnly Property RecipeButton() As Control
        Get
            Return m_Button
        End Get
    End Property

    Public ReadOnly Property ButtonText() As String
        Get
            Return m_ButtonText
        End Get
    End Property

    ''' <summary>
    ''' Builds the button. The link is basePath & "/RecipeViewer.aspx?rid=&amp;gid=&amp;lid="; the CSS
    ''' classes start with cssPrefix (cssPrefix & "Button", "Container", "New", "Modified"); a colour
    ''' of "none" leaves the style's colour.
    ''' </summary>
    Public Sub Create(ByVal systemId As Guid, ByVal groupId As Guid, ByVal recipeId As Guid, ByVal languageId As Guid, ByVal name As String, ByVal created As Date, ByVal modified As Date, ByVal showNewModified As Boolean, ByVal cssPrefix As String, ByVal basePath As String, ByVal backColor As String, ByVal textColor As String)
        m_ButtonText = name
        m_Button = New HtmlAnchor
        m_Button.ID = String.Format("{0}.{1}", recipeId, languageId)
        m_Button.HRef = String.Format("{0}/RecipeViewer.aspx?rid={1}&gid={2}&lid={3}", basePath, recipeId, groupId, languageId)
        m_Button.Attributes("class") = cssPrefix & "Button"
        If Not backColor.Equals("none", StringComparison.OrdinalIgnoreCase) Then m_Button.Style("background-color") = backColor
        If Not textColor.Equals("none", StringComparison.OrdinalIgnoreCase) Then m_Button.Style("color") = textColor
        m_Button.InnerHtml = name

        m_Container = New HtmlGenericControl("div")
        m_Container.Attributes("class") = cssPrefix & "Container"
        m_Container.Controls.Add(m_Button)

        If showNewModified Then
            Dim system As RecipeSystem = RecipeSystem.RecipeSystems(systemId)
            Dim mark As String = String.Empty
            If created.Date >= Date.Today.AddDays(-system.NumberOfDaysToMarkNew) Then
                mark = "New"
            ElseIf modified.Date >= Date.Today.AddDays(-system.NumberOfDaysToMarkModified) Then
                mark = "Modified"
            End If
            If mark.Length > 0 Then
                Dim markSpan As New HtmlGenericControl("span")
                markSpan.Attributes("class") = cssPrefix & mark
                markSpan.InnerText = mark
                m_Container.Controls.Add(markSpan)
            End If
        End If
    End Sub

End Class
