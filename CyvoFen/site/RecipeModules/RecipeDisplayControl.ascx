<%@ Control AutoEventWireup="false" Inherits="RecipeDisplayControl" %>
<h1 class="RecipeName"><asp:Label id="RecipeName" runat="server" /></h1>
<div class="RecipeGroupName"><asp:Label id="RecipeGroupName" runat="server" /></div>
<table class="RecipeHeaders">
    <asp:Repeater id="rpHeader" runat="server"><ItemTemplate><tr><td><%# Eval("Column1Text") %></td><td><%# Eval("Column2Text") %></td></tr></ItemTemplate></asp:Repeater>
</table>
<asp:Panel id="pnlViewRecipe" runat="server" CssClass="RecipeView" />
<asp:Repeater id="rpNotes" runat="server">
    <HeaderTemplate><div class="RecipeNotes"><h3><asp:Label id="lblNoteTitle" runat="server" /></h3><ul></HeaderTemplate>
    <ItemTemplate><li><%# Eval("RecipeDetailNoteText") %></li></ItemTemplate>
    <FooterTemplate></ul></div></FooterTemplate>
</asp:Repeater>
<asp:Panel id="pnlUtensil" runat="server" CssClass="RecipeUtensils">
    <asp:Repeater id="rpUtensil" runat="server">
        <HeaderTemplate><h3><asp:Label id="lblUtensilTitle" runat="server" /></h3><ul></HeaderTemplate>
        <ItemTemplate><li><%# Eval("RecipeDetailUtensilText") %></li></ItemTemplate>
        <FooterTemplate></ul></FooterTemplate>
    </asp:Repeater>
</asp:Panel>
