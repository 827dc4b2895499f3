<%@ Control AutoEventWireup="false" Inherits="CyvoFen.Portal.ViewRecipeSideBySide" %>
<table class="RecipeLayout SideBySide">
    <tr><th><asp:Label id="lblIngredientTitle" runat="server" /></th><th id="tbcQuantity" runat="server"><asp:Label id="lblQuantityTitle" runat="server" /></th><th><asp:Label id="lblProcedureTitle" runat="server" /></th></tr>
    <asp:PlaceHolder id="phColumnFilter" runat="server" Visible="false"><tr><td></td><td id="tbcQuantityFilter" runat="server"><asp:DropDownList id="ddlColumnTitles" runat="server" DataTextField="RecipeDetailColumnName" DataValueField="RecipeDetailColumnID" /></td></tr></asp:PlaceHolder>
    <asp:Repeater id="rpColumnTitles" runat="server" Visible="false">
        <HeaderTemplate><tr class="RecipeColumnTitles"><td></td></HeaderTemplate>
        <ItemTemplate><td class='Q<%# Eval("RecipeDetailColumnID") %>'><%# Eval("RecipeDetailColumnName") %></td></ItemTemplate>
        <FooterTemplate></tr></FooterTemplate>
    </asp:Repeater>
    <asp:Repeater id="rpSteps" runat="server"><ItemTemplate>
        <tr class="RecipeStep">
            <td class="Ingredients"><asp:Repeater id="rpIngredients" runat="server"><ItemTemplate><div><%# Eval("IngredientText") %></div></ItemTemplate></asp:Repeater></td>
            <asp:Repeater id="rpStepColumns" runat="server"><ItemTemplate><td class='Quantity Q<%# Eval("RecipeDetailColumnID") %>'><asp:Repeater id="rpColumnValues" runat="server"><ItemTemplate><div><%# Container.DataItem %></div></ItemTemplate></asp:Repeater></td></ItemTemplate></asp:Repeater>
            <td class="Procedures"><asp:Repeater id="rpProcedures" runat="server"><ItemTemplate><div><%# Eval("ProcedureText") %></div></ItemTemplate></asp:Repeater></td>
        </tr>
    </ItemTemplate></asp:Repeater>
</table>
