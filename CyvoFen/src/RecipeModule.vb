' Portal module that shows a recipe system's groups as buttons and, on a click, adds a recipe list
' control to the contents panel. The Load handler reads the module settings, builds language,
' group and new-and-modified buttons in code, and stores the current system, search option and URL
' in session. Because Load recreates the buttons with the same IDs on every request, postback
' clicks reach the handlers wired with AddHandler. Session "CurrentLanguage" is the shared state:
' Language_Click writes it and the group handlers read it. Button IDs carry the language or group
' Guids, which the handlers parse back.
Imports System
Imports System.Collections.Generic
Imports System.Linq
Imports System.Web
Imports System.Web.Mobile
Imports System.Web.UI
Imports System.Web.UI.MobileControls
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports CyvoFen.Portal
Imports System.Drawing
Imports System.Data.Common
Imports CyvoFen.Recipe.DataObjects
Imports CyvoFen.Recipe.DataObjects.Language

Partial Public Class RecipeModule
	Inherits ASPNET.StarterKit.Portal.PortalModuleControl

#Region " Private Members "
    ''' <summary>
    ''' A new Guid is Guid.Empty, and it stays so when the settings have no RecipeSystem entry.
    ''' </summary>
    Dim m_RecipeSystemID As Guid = New Guid()
    Dim m_CurrentLanguage As CyvoFen.Recipe.DataObjects.Language = Nothing
    ''' <summary>
    ''' Active languages by ID, filled in Load and used to check that a language kept in session is
    ''' still offered.
    ''' </summary>
    Dim m_LoadedLanguageButtons As New Dictionary(Of Guid, Language)
    Dim m_CurrentRecipeSystem As RecipeSystem = Nothing
    Protected WithEvents sm As System.Web.UI.ScriptManager
    Protected WithEvents recipeListUpdatePanel As System.Web.UI.UpdatePanel
    Protected WithEvents headerTable As System.Web.UI.WebControls.Table
    Protected WithEvents headerTableRow As System.Web.UI.WebControls.TableRow
    Protected WithEvents pnlContents As System.Web.UI.WebControls.Panel
    Protected WithEvents footerTable As System.Web.UI.WebControls.Table
    Protected WithEvents footerTableRow As System.Web.UI.WebControls.TableRow
    Protected WithEvents languageTable As System.Web.UI.WebControls.Table
    Protected WithEvents languageTableRow As System.Web.UI.WebControls.TableRow
    Protected WithEvents newAndModifiedTable As System.Web.UI.WebControls.Table
    Protected WithEvents newAndModifiedTableRow As System.Web.UI.WebControls.TableRow
    Protected WithEvents SearchButton As System.Web.UI.WebControls.ImageButton
#End Region

#Region " Event Handlers "
    ''' <summary>
    ''' Builds the module from its settings RecipeSystem and ViewerGroup1 to ViewerGroup10: the edit
    ''' link for editors, a button for each of the system's languages, a button for each viewer
    ''' group (ID "ViewerGroup.n.groupId") labelled in the current language, and the new-and-modified
    ''' button over all of them (ID "ViewerGroup.0.groupId.groupId..."). Keeps the current system,
    ''' language, search options and desktop page in session for the viewer and the search.
    ''' </summary>
    Private Sub RecipeModule_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' The scripts that the recipe lists call.
        ScriptManager.RegisterClientScriptInclude(Me, GetType(RecipeModule), "recipe", ResolveUrl("recipe.js"))
        ' The edit link is only added for users with edit rights on this module.
        If ASPNET.StarterKit.Portal.PortalSecurity.HasEditPermissions(Me.ModuleId) Then
            Dim editLink As New LinkButton
            editLink.ID = "EditRecipeModule"
            editLink.Text = "Edit"
            AddHandler editLink.Click, AddressOf DoEdit
            AddCell(footerTableRow, editLink)
        End If

        Dim settings As Hashtable = ASPNET.StarterKit.Portal.Configuration.GetModuleSettings(Me.ModuleId)
        ' Settings hold strings, so the Guid constructor throws FormatException on a malformed
        ' value.
        If settings.Contains("RecipeSystem") Then m_RecipeSystemID = New Guid(CStr(settings("RecipeSystem")))
        m_CurrentRecipeSystem = RecipeSystem.RecipeSystems(m_RecipeSystemID)
        ' Without a recipe system no buttons are built and the session keys are left as they were.
        If m_CurrentRecipeSystem Is Nothing Then Return
        Session("CurrentRecipeSystem") = m_RecipeSystemID.ToString
        Session("EnableOnScreenSearchOptions") = m_CurrentRecipeSystem.EnableOnScreenSearchOptions.ToString
        Session("CurrentModuleTab") = Request.RawUrl

        For Each systemLanguage As Language In m_CurrentRecipeSystem.Languages.GetActive()
            Dim languageButton As New Button
            languageButton.ID = systemLanguage.ID.ToString
            languageButton.Text = systemLanguage.Name
            languageButton.CssClass = "RecipeModuleLanguageButton"
            AddHandler languageButton.Click, AddressOf Language_Click
            AddCell(languageTableRow, languageButton)
            m_LoadedLanguageButtons.Add(systemLanguage.ID, systemLanguage)
        Next
        Dim currentLanguageId As Guid = m_CurrentRecipeSystem.DefaultLanguage.ID
        ' A language kept in session is used only if it is still among the active ones; otherwise
        ' the system default applies.
        If Session("CurrentLanguage") IsNot Nothing AndAlso m_LoadedLanguageButtons.ContainsKey(New Guid(Session("CurrentLanguage").ToString)) Then currentLanguageId = New Guid(Session("CurrentLanguage").ToString)
        ' The default language must itself be active, because only active languages are in this
        ' dictionary.
        m_CurrentLanguage = m_LoadedLanguageButtons(currentLanguageId)

        Dim groupIds As New List(Of String)
        ' Slots 1 to 10 are read, and empty or disabled slots are skipped, so IDs can have gaps.
        ' For example, groups in slots 2 and 5 give "ViewerGroup.2.id" and "ViewerGroup.5.id".
        For i As Integer = 1 To 10
            Dim group As RecipeGroup = Nothing
            If settings.Contains("ViewerGroup" & i) Then group = m_CurrentRecipeSystem.RecipeGroups(New Guid(CStr(settings("ViewerGroup" & i))))
            If group IsNot Nothing AndAlso Not group.Disabled Then
                Dim groupButton As New Button
                groupButton.ID = String.Format("ViewerGroup.{0}.{1}", i, group.ID)
                groupButton.Text = group.Name
                groupButton.CssClass = "RecipeModuleGroupButton"
                AddHandler groupButton.Click, AddressOf ViewerGroup_Click
                AddCell(headerTableRow, groupButton)
                ' A group set in two slots is added twice here, and NewAndModifiedClick removes
                ' the repeat.
                groupIds.Add(group.ID.ToString)
            End If
        Next
        If groupIds.Count > 0 Then
            Dim newAndModifiedButton As New Button
            ' Guid text has hyphens but no dots, so the dots split the IDs cleanly. For example,
            ' groups a and b give "ViewerGroup.0.a.b".
            newAndModifiedButton.ID = "ViewerGroup.0." & String.Join(".", groupIds.ToArray())
            newAndModifiedButton.Text = "New & Modified"
            newAndModifiedButton.CssClass = "RecipeModuleGroupButton"
            AddHandler newAndModifiedButton.Click, AddressOf NewAndModifiedClick
            AddCell(newAndModifiedTableRow, newAndModifiedButton)
        End If

        ' Labels the group buttons in the current language and marks its button.
        Language_Click(languageTableRow.FindControl(currentLanguageId.ToString), EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' Each control gets its own cell, which is why the handlers read a button as Controls(0) of
    ''' each cell.
    ''' </summary>
    Private Shared Sub AddCell(ByVal row As TableRow, ByVal control As Control)
        Dim cell As New TableCell
        cell.Controls.Add(control)
        row.Cells.Add(cell)
    End Sub

    ''' <summary>
    ''' Splitting "ViewerGroup.3.guid" on dots gives "ViewerGroup", "3" and the group Guid at index
    ''' 2. The language comes from session, which Load always sets through Language_Click before
    ''' click events run.
    ''' </summary>
    Protected Sub ViewerGroup_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)


        Dim recipeListControl As New RecipeListControl
        recipeListControl.RecipeGroupId = New Guid(CType(sender, System.Web.UI.WebControls.Button).ID.Split("."c)(2))
        recipeListControl.RecipeLanguageId = New Guid(Session("CurrentLanguage").ToString)
        ' Stored as a Guid value, unlike the other session keys, which hold strings.
        Session("SelectedGroupId") = New Guid(CType(sender, System.Web.UI.WebControls.Button).ID.Split("."c)(2))
        pnlContents.Controls.Add(recipeListControl)
        ' Every group and new-and-modified button is reset first, so only the sender ends up
        ' marked as selected.
        For Each button As TableCell In headerTableRow.Cells
            If button.Controls.Count > 0 Then CType(button.Controls(0), Button).CssClass = "RecipeModuleGroupButton"
        Next

        For Each button2 As TableCell In newAndModifiedTableRow.Cells
            If button2.Controls.Count > 0 Then
                CType(button2.Controls(0), Button).CssClass = "RecipeModuleGroupButton"
            End If
        Next

        CType(sender, System.Web.UI.WebControls.Button).CssClass = "RecipeModuleGroupButtonSelected"
    End Sub

    ''' <summary>
    ''' Strips the prefix, parses the remaining dot-separated Guids and drops repeats. For example,
    ''' "ViewerGroup.0.a.b.a" gives a and b. Unlike a single group click, it also passes the recipe
    ''' system to the list.
    ''' </summary>
    Protected Sub NewAndModifiedClick(ByVal sender As Object, ByVal e As EventArgs)
        Dim collection As List(Of Guid) = New List(Of Guid)
        For Each item As String In CType(sender, Button).ID.Replace("ViewerGroup.0.", "").Split("."c)
            Dim b As Guid = New Guid(item.ToString)
            If collection.Contains(b) = False Then
                collection.Add(b)
            End If

        Next

        Dim recipeList As New RecipeListControl
        recipeList.RecipeGroupIds = collection
        recipeList.RecipeLanguageId = New Guid(Session("CurrentLanguage").ToString)
        recipeList.CurrentRecipeSystem = Me.m_CurrentRecipeSystem
        pnlContents.Controls.Add(recipeList)
        ' Only the group buttons need resetting here, because the new-and-modified button is the
        ' sender itself.
        For Each button As TableCell In headerTableRow.Cells
            If button.Controls.Count > 0 Then CType(button.Controls(0), Button).CssClass = "RecipeModuleGroupButton"
        Next

        CType(sender, System.Web.UI.WebControls.Button).CssClass = "RecipeModuleGroupButtonSelected"
    End Sub

    ''' <summary>
    ''' The sender's ID is the language Guid. Each group button is relabelled with that group's
    ''' string for the language, and all buttons are reset before the sender is marked. As a result,
    ''' no group appears selected after a language change.
    ''' </summary>
    Protected Sub Language_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Session("CurrentLanguage") = CType(sender, System.Web.UI.WebControls.Button).ID.ToString

        For Each button As TableCell In headerTableRow.Cells
            If button.Controls.Count > 0 Then
                CType(button.Controls(0), Button).CssClass = "RecipeModuleGroupButton"

                Try
                    ' The group Guid again comes from index 2 of the button ID, and the label is
                    ' looked up in the system's group for this language.
                    CType(button.Controls(0), Button).Text = CyvoFen.Recipe.DataObjects.RecipeSystem.RecipeSystems(m_RecipeSystemID).RecipeGroups(New Guid(CType(button.Controls(0), Button).ID.Split("."c)(2))).LanguageStrings(New Guid(CType(sender, Button).ID))

                    ' Labels over 10 characters are split at the last space at or before index 10.
                    ' For example, "Main Course Dishes" has no space at index 10, so the scan
                    ' moves back to index 4 and gives " Main", a new line, then "Course Dishes".
                    ' With no space in that range the label stays on one line.
                    If CType(button.Controls(0), Button).Text.Length > 10 Then
                        Dim a As Integer = 10
                        While a >= 0
                            If CType(button.Controls(0), Button).Text.Substring(a, 1) = " " Then
                                CType(button.Controls(0), Button).Text = " " & CType(button.Controls(0), Button).Text.Substring(0, a).Trim & Environment.NewLine & CType(button.Controls(0), Button).Text.Substring(a).Trim
                                Exit While
                            End If
                            a -= 1
                        End While
                    End If
                Catch ex As Exception

                End Try
            End If
        Next

        For Each button As TableCell In languageTableRow.Cells
            If button.Controls.Count > 0 Then
                CType(button.Controls(0), Button).CssClass = "RecipeModuleLanguageButton"
                CType(button.Controls(0), Button).BackColor = System.Drawing.Color.Empty
            End If
        Next

        For Each button3 As TableCell In newAndModifiedTableRow.Cells
            If button3.Controls.Count > 0 Then
                CType(button3.Controls(0), Button).CssClass = "RecipeModuleGroupButton"
                CType(button3.Controls(0), Button).BackColor = System.Drawing.Color.Empty
            End If
        Next
        CType(sender, System.Web.UI.WebControls.Button).CssClass = "RecipeModuleLanguageButtonSelected"

    End Sub
#End Region

#Region " Code Related to the Edit Page "

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Kicks off the edit page to take over editing of the Recipe control context.
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Protected Sub DoEdit(ByVal sender As Object, ByVal e As System.EventArgs)

        ' Pass the module id and the active tab on to the edit page. Response.Redirect
        ' ends the response, so nothing after it runs.
        Me.Response.Redirect("~/RecipeModules/EditRecipeModule.aspx?Mid=" & Me.ModuleId & "&tabid=" & Me.TabID & "&tabindex=" & CType(Context.Items("PortalSettings"), ASPNET.StarterKit.Portal.PortalSettings).ActiveTab.TabIndex)
    End Sub

    ''' <summary>
    ''' Wired through Handles to the declared SearchButton, and it redirects with no query string,
    ''' unlike DoEdit.
    ''' </summary>
    Protected Sub DoSearch(sender As Object, e As EventArgs) Handles SearchButton.Click
        Me.Response.Redirect("~/RecipeModules/RecipeSearchModule.aspx")
    End Sub
#End Region

End Class
