<%@ Page AutoEventWireup="false" Inherits="CyvoFen.Portal.RecipeViewer" %>
<%@ Register TagPrefix="recipe" TagName="Display" Src="RecipeDisplayControl.ascx" %>
<%@ Register TagPrefix="obout" Namespace="OboutInc.Flyout2" Assembly="Obout" %>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server">
    <title>Recipe</title>
    <link href="../portal.css" rel="stylesheet" type="text/css" />
    <link href="recipe.css" rel="stylesheet" type="text/css" />
    <script type="text/javascript" src="recipe.js"></script>
</head>
<body>
    <form id="form1" runat="server">
        <asp:ScriptManager id="sm" runat="server" EnablePageMethods="true" />
        <asp:Label id="scrnw" runat="server" Visible="false" /><asp:Label id="scrnh" runat="server" Visible="false" />
        <asp:Literal id="javaScriptInsert" runat="server" />
        <asp:UpdatePanel id="updatePanel" runat="server">
            <ContentTemplate>
                <div class="RecipeViewerBar">
                    <asp:ImageButton id="cmdBack" runat="server" ImageUrl="~/images/RecipeBack.png" AlternateText="Back" />
                    <asp:ImageButton id="cmdHome" runat="server" ImageUrl="~/images/RecipeHome.png" AlternateText="Recipe" />
                    <asp:ImageButton id="cmdHistory" runat="server" ImageUrl="~/images/RecipeHistory.png" AlternateText="History" />
                    <asp:ImageButton id="cmdImages" runat="server" ImageUrl="~/images/RecipeImages.png" AlternateText="Media" Visible="false" />
                    <asp:ImageButton id="cmdBackButton" runat="server" ImageUrl="~/images/RecipeVariationBack.png" AlternateText="Back to recipe" Visible="false" />
                    <asp:HyperLink id="hlViewerGroupHome" runat="server" NavigateUrl="~/DesktopDefault.aspx" Text="Desktop" />
                    <asp:Panel id="pnlLanguageSelector" runat="server" CssClass="LanguageSelector" Visible="false">
                        <asp:Panel id="pnlLanguageButton" runat="server"><asp:Literal id="ltLanguages" runat="server" Text="Language" Visible="false" /></asp:Panel>
                        <obout:Flyout id="foLanguage" runat="server" AttachTo="pnlLanguageButton" CssClass="LanguageFlyout"><asp:Panel id="flLanguageButtons" runat="server" /></obout:Flyout>
                    </asp:Panel>
                </div>
                <asp:Panel id="RV1Mode" runat="server" Visible="false" />
                <asp:Panel id="pnlRecipeView" runat="server"><recipe:Display id="rdRecipe" runat="server" /></asp:Panel>
                <asp:Panel id="pnlHistoryView" runat="server" Visible="false" />
                <asp:Panel id="pnlGroupView" runat="server" Visible="false" />
                <asp:Panel id="pnlLanguageView" runat="server" Visible="false" />
                <asp:Panel id="pnlImagesView" runat="server" Visible="false" />
                <asp:Panel id="pnlImageViewer" runat="server" Visible="false" />
                <asp:Panel id="pnlVariations" runat="server" />
            </ContentTemplate>
        </asp:UpdatePanel>
    </form>
</body>
</html>
