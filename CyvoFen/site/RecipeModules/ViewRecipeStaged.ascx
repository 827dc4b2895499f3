<%@ Control AutoEventWireup="false" Inherits="ViewRecipeStaged" %>
<asp:Table id="StepTable" runat="server" CssClass="RecipeLayout Staged" />
