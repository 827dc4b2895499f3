<%@ Control AutoEventWireup="false" Inherits="RecipeModule" %>
<link href="RecipeModules/recipe.css" rel="stylesheet" type="text/css" />
<asp:ScriptManager id="sm" runat="server" />
<asp:Table id="headerTable" runat="server"><asp:TableRow id="headerTableRow" runat="server" /></asp:Table>
<asp:Table id="newAndModifiedTable" runat="server"><asp:TableRow id="newAndModifiedTableRow" runat="server" /></asp:Table>
<asp:Table id="languageTable" runat="server"><asp:TableRow id="languageTableRow" runat="server" /></asp:Table>
<asp:UpdatePanel id="recipeListUpdatePanel" runat="server"><ContentTemplate><asp:Panel id="pnlContents" runat="server" /></ContentTemplate></asp:UpdatePanel>
<asp:Table id="footerTable" runat="server"><asp:TableRow id="footerTableRow" runat="server" /></asp:Table>
<asp:ImageButton id="SearchButton" runat="server" ImageUrl="~/images/RecipeSearch.png" AlternateText="Search" />
