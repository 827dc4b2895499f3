<%@ Page AutoEventWireup="false" Inherits="CyvoFen.Portal.RecipeViewerNoNav" %>
<%@ Register TagPrefix="recipe" TagName="Display" Src="RecipeDisplayControl.ascx" %>
<!DOCTYPE html>
<html>
<head runat="server">
    <title>Recipe</title>
    <link href="../portal.css" rel="stylesheet" type="text/css" />
    <link href="recipe.css" rel="stylesheet" type="text/css" />
</head>
<body>
    <form id="form1" runat="server"><recipe:Display id="rdRecipe" runat="server" /></form>
</body>
</html>
