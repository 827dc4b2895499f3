Imports System.Web.UI.WebControls
Imports ASPNET.StarterKit.Portal
Imports CyvoFen.Recipe.DataObjects

Public Class EditRecipeModule
  Inherits PortalPage

  Private moduleId As Integer = 0
  Private settings As Hashtable = Nothing

  Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
    ' Parse the module id
    moduleId = Integer.Parse(Request.Params("Mid"))

    ' If the user doesn't have permissions, redirect to access denied
    If Not PortalSecurity.HasEditPermissions(moduleId) Then Response.Redirect("~/Admin/EditAccessDenied.aspx")

    ' On the first pass through, populate list controls
    If Page.IsPostBack = False Then
      ' Load all the recipe systems
      RecipeSystem.LoadRecipeSystems()

      ' Add "none" option to top of list
      Me.cmbRecipeSystems.Items.Add(New ListItem("<None>", Guid.Empty.ToString))

      ' Iterate through the recipe systems and add them to the control
      For Each currentSystem As RecipeSystem In RecipeSystem.RecipeSystems.GetActive()
        Me.cmbRecipeSystems.Items.Add(New ListItem(currentSystem.Name, currentSystem.ID.ToString()))
      Next

      ' Check to see if existing setting(s) exist
      If moduleId > 0 Then
        settings = ASPNET.StarterKit.Portal.Configuration.GetModuleSettings(moduleId)

        ' Check to see if setting for the selected recipe system exists
        If Not settings("RecipeSystem") Is Nothing Then
          Me.cmbRecipeSystems.SelectedValue = settings("RecipeSystem").ToString
        Else
          Me.cmbRecipeSystems.SelectedIndex = 0
        End If
        ' Selection changes don't raise this event on the first load, so it is called by hand to
        ' fill the ten viewer group lists and select their saved groups.
        Me.cmbRecipeSystems_SelectedIndexChanged(Me.cmbRecipeSystems, System.EventArgs.Empty)
      End If

      ' Save referrer
      ViewState("UrlReferrer") = "~/DesktopDefault.aspx?tabindex=" & Request.QueryString("tabindex") & "&tabid=" & Request.QueryString("tabid")
    End If

  End Sub

  Protected Sub updateButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles updateButton.Click
    Dim adminDB As New ASPNET.StarterKit.Portal.Configuration()

    ' Update settings
    adminDB.UpdateModuleSetting(moduleId, "RecipeSystem", Me.cmbRecipeSystems.SelectedValue)

    ' Add each objects as a setting
    For i As Integer = 1 To 10
      ' Keys pair with the list IDs, e.g. cmbVG3 saves as "ViewerGroup3". All ten are written on
      ' every save, including "<None>" ones.
      adminDB.UpdateModuleSetting(moduleId, "ViewerGroup" & i, CType(FindControl("cmbVG" & i), DropDownList).SelectedValue)
    Next

    ' Redirect back to the portal home page
    Response.Redirect(ViewState("UrlReferrer"))
  End Sub

  Protected Sub cancelButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cancelButton.Click
    ' Redirect back to the portal home page
    Response.Redirect(ViewState("UrlReferrer"))
  End Sub

  ''' <summary>
  ''' Rebuilds every viewer group list for the chosen system and reselects from the saved settings,
  ''' not from what was picked before.
  ''' </summary>
  Protected Sub cmbRecipeSystems_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbRecipeSystems.SelectedIndexChanged
    ' Load all the viewer group list boxes with the group objects of the recipe system selected
    ' Get the module settings
    settings = ASPNET.StarterKit.Portal.Configuration.GetModuleSettings(moduleId)

    'For each viewer group drop down list
    For i As Integer = 1 To 10
      ' The lists must be named cmbVG1 to cmbVG10, or FindControl returns Nothing and the next
      ' line throws.
      Dim myCombo As DropDownList = CType(FindControl("cmbVG" & i), DropDownList)

      ' Clear the list
      myCombo.Items.Clear()

      ' Add "none" option to top of list
      myCombo.Items.Add(New ListItem("<None>", Guid.Empty.ToString))

      ' Check to see if a recipe system has been selected
      If Not Me.cmbRecipeSystems.SelectedValue = Guid.Empty.ToString Then

        ' Iterate through the recipe groups associated to the recipe system and add them to the control
        For Each currentGroup As RecipeGroup In RecipeSystem.RecipeSystems(New Guid(Me.cmbRecipeSystems.SelectedValue.ToString)).RecipeGroups
          If Not currentGroup.Disabled Then myCombo.Items.Add(New ListItem(currentGroup.Name, currentGroup.ID.ToString))
        Next

        ' Check to see if there is a setting for the selected group and that a recipe group exists with the stored id
        If settings.Contains("ViewerGroup" & i) AndAlso Not myCombo.Items.FindByValue(settings("ViewerGroup" & i)) Is Nothing Then
          myCombo.SelectedValue = settings("ViewerGroup" & i)
        Else
          myCombo.SelectedIndex = 0
        End If
      End If
      myCombo = Nothing
    Next
  End Sub

End Class
