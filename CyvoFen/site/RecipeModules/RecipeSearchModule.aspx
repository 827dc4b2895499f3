<%@ Page AutoEventWireup="false" Inherits="RecipeSearchModule" %>
<%@ Register TagPrefix="portal" TagName="Banner" Src="../DesktopModules/DesktopPortalBanner.ascx" %>
<!DOCTYPE html>
<html>
<head runat="server">
    <title>Recipe Search</title>
    <link href="../portal.css" rel="stylesheet" type="text/css" />
    <link href="recipe.css" rel="stylesheet" type="text/css" />
</head>
<body>
    <form id="RecipeSearchForm" runat="server">
        <asp:Literal id="PreBody" runat="server" />
        <asp:ScriptManager id="RecipeSearchScriptManager" runat="server" EnablePageMethods="true" />
        <asp:HiddenField id="EnableOnScreenSearchOptions" runat="server" />
        <asp:HiddenField id="currentLanguageId" runat="server" />
        <asp:HiddenField id="currentRecipeSystemId" runat="server" />
        <asp:HiddenField id="userName" runat="server" />
        <portal:Banner id="SiteHeader" runat="server" />
        <div class="AdminPage">
            <h1 class="Head">Recipe Search</h1>
            <datalist id="recipeNames"></datalist>
            <asp:UpdateProgress id="RecipeSearchUpdateProgress" runat="server" AssociatedUpdatePanelID="RecipeSearchUpdatePanel">
                <ProgressTemplate><span class="Normal">Searching...</span></ProgressTemplate>
            </asp:UpdateProgress>
            <asp:UpdatePanel id="RecipeSearchUpdatePanel" runat="server">
                <ContentTemplate>
                    <input type="text" id="searchTextbox" runat="server" list="recipeNames" autocomplete="off" size="40" />
                    <input type="submit" value="Search" />
                    <div id="searchOptions" class="Normal">
                        Search in:
                        <asp:CheckBox id="searchTitles" runat="server" AutoPostBack="true" Checked="true" Text="Titles" />
                        <asp:CheckBox id="searchHeaders" runat="server" AutoPostBack="true" Checked="true" Text="Headers" />
                        <asp:CheckBox id="searchIngredients" runat="server" AutoPostBack="true" Checked="true" Text="Ingredients" />
                        <asp:CheckBox id="searchProcedures" runat="server" AutoPostBack="true" Checked="true" Text="Procedures" />
                        <asp:CheckBox id="searchNotes" runat="server" AutoPostBack="true" Checked="true" Text="Notes" />
                        <asp:CheckBox id="searchUtensils" runat="server" AutoPostBack="true" Checked="true" Text="Utensils" />
                    </div>
                    <asp:GridView id="recipeSearchGrid" runat="server" DataSourceID="RecipeDataSource" AutoGenerateColumns="false"
                        AllowPaging="true" PageSize="10" CssClass="RecipeSearchGrid" RowStyle-CssClass="RecipeSearchRow"
                        EmptyDataText="No recipe matches the search.">
                        <Columns>
                            <asp:BoundField DataField="RecipeDetailName" HeaderText="Recipe" />
                            <asp:BoundField DataField="RecipeDescription" HeaderText="Description" />
                            <asp:BoundField DataField="RecipeViewCount" HeaderText="Views" />
                            <asp:BoundField DataField="UserCreatedDate" HeaderText="Created" DataFormatString="{0:d}" />
                            <asp:BoundField DataField="UserModifiedDate" HeaderText="Modified" DataFormatString="{0:d}" />
                        </Columns>
                    </asp:GridView>
                    <asp:SqlDataSource id="RecipeDataSource" runat="server" ConnectionString="<%$ ConnectionStrings:Recipe %>" />
                </ContentTemplate>
            </asp:UpdatePanel>
        </div>
        <script type="text/javascript">
            // The search options show on screen when the recipe system enables them; the recipe
            // names of the search's system and language fill the search box's suggestions.
            Sys.Application.add_load(function () {
                $get('searchOptions').style.display = $get('EnableOnScreenSearchOptions').value == 'True' ? '' : 'none';
            });
            PageMethods.GetRecipeNamesData($get('currentLanguageId').value, $get('currentRecipeSystemId').value, $get('userName').value, function (names) {
                var list = $get('recipeNames');
                for (var i = 0; i < names.length; i++) {
                    var option = document.createElement('option');
                    option.value = names[i];
                    list.appendChild(option);
                }
            });
        </script>
        <asp:Literal id="PostBody" runat="server" />
    </form>
</body>
</html>
