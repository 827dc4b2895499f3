-- Run by the installer on every install, after RecipeSystemSchema.sql on a new recipe database and
-- alone on an existing one, so each object here is created only when it is missing.

-- One row per recipe view in the portal; GroupId and RecipeImageId are set when the view came
-- through a group or showed an image.
IF OBJECT_ID(N'[Recipe.Tracking]', N'U') IS NULL
CREATE TABLE [Recipe.Tracking] (
    TrackingId uniqueidentifier NOT NULL PRIMARY KEY,
    UserIdentity nvarchar(256) NULL,
    GroupId uniqueidentifier NULL,
    RecipeId uniqueidentifier NOT NULL,
    RecipeImageId uniqueidentifier NULL,
    TrackingDate datetime NOT NULL DEFAULT GETDATE()
)
GO

-- The recipe viewer's procedures (portal). Each is dropped and made again, so an install always has
-- the current one.

-- A recipe's detail for the viewer, in the language asked for (else the system's default language),
-- as 14 result sets in the order of the portal's RecipeItem.RecipeDataType: settings, titles,
-- headers, quantity columns, notes, steps, ingredients, ingredients' column values, procedures,
-- utensils, variations, images, image notes and the recipe's other languages.
IF OBJECT_ID(N'[Recipe.GetRecipeDetail]', N'P') IS NOT NULL DROP PROCEDURE [Recipe.GetRecipeDetail]
GO
CREATE PROCEDURE [Recipe.GetRecipeDetail]
    @recipeID uniqueidentifier,
    @groupID uniqueidentifier = NULL,
    @languageID uniqueidentifier = NULL
AS
BEGIN
    SET NOCOUNT ON
    DECLARE @systemID uniqueidentifier
    DECLARE @detailID uniqueidentifier
    SELECT @systemID = SystemId FROM [Recipe.Recipes] WHERE RecipeId = @recipeID
    IF @languageID IS NULL
        SELECT @languageID = LanguageId FROM [Recipe.Languages] WHERE SystemId = @systemID AND LanguageDefault = 1
    SELECT @detailID = RecipeDetailId FROM [Recipe.Recipes.Details] WHERE RecipeId = @recipeID AND LanguageId = @languageID

    SELECT SettingName, SettingValue FROM [Recipe.Settings] WHERE SystemId = @systemID AND Disabled = 0

    SELECT d.RecipeDetailName, r.RecipeName, ISNULL(NULLIF(s.LanguageString, ''), g.GroupName) AS GroupName,
        ISNULL(r.UserCreatedDate, r.CreatedDate) AS UserCreatedDate, ISNULL(r.UserModifiedDate, r.ModifiedDate) AS UserModifiedDate,
        r.RecipeLayoutMode, d.RecipeDetailNoteText, d.RecipeDetailUtensilText, d.RecipeDetailIngredientText,
        d.RecipeDetailProcedureText, d.RecipeDetailQuantityText
    FROM [Recipe.Recipes] r
    INNER JOIN [Recipe.Recipes.Details] d ON d.RecipeDetailId = @detailID
    LEFT OUTER JOIN [Recipe.Groups] g ON g.GroupId = @groupID
    LEFT OUTER JOIN [Recipe.Languages.Strings] s ON s.ObjectId = @groupID AND s.LanguageId = @languageID
    WHERE r.RecipeId = @recipeID

    SELECT RecipeDetailHeaderName, RecipeDetailHeaderValue FROM [Recipe.Recipes.Details.Headers]
    WHERE RecipeDetailId = @detailID AND Disabled = 0 ORDER BY RecipeDetailHeaderSequenceNumber

    SELECT RecipeDetailColumnId AS RecipeDetailColumnID, RecipeDetailColumnName FROM [Recipe.Recipes.Details.Columns]
    WHERE RecipeDetailId = @detailID AND Disabled = 0 ORDER BY RecipeDetailColumnSequenceNumber

    SELECT RecipeDetailNoteText FROM [Recipe.Recipes.Details.Notes]
    WHERE RecipeDetailId = @detailID ORDER BY RecipeDetailNoteSequenceNumber

    SELECT RecipeDetailStepId AS RecipeDetailStepID, RecipeDetailStepSequenceNumber FROM [Recipe.Recipes.Details.Steps]
    WHERE RecipeDetailId = @detailID ORDER BY RecipeDetailStepSequenceNumber

    SELECT i.RecipeDetailStepId AS StepId, i.RecipeDetailStepIngredientId AS RecipeDetailStepIngredientID,
        i.RecipeDetailStepIngredientValue AS IngredientText
    FROM [Recipe.Recipes.Details.Steps.Ingredients] i
    INNER JOIN [Recipe.Recipes.Details.Steps] t ON t.RecipeDetailStepId = i.RecipeDetailStepId
    WHERE t.RecipeDetailId = @detailID ORDER BY t.RecipeDetailStepSequenceNumber, i.RecipeDetailStepIngredientSequenceNumber

    SELECT i.RecipeDetailStepId AS StepId, c.RecipeDetailStepIngredientId AS RecipeDetailStepIngredientID,
        c.RecipeDetailColumnId AS RecipeDetailColumnID, c.RecipeDetailStepIngredientColumnValue AS IngredientColumnText
    FROM [Recipe.Recipes.Details.Steps.Ingredients.Columns] c
    INNER JOIN [Recipe.Recipes.Details.Steps.Ingredients] i ON i.RecipeDetailStepIngredientId = c.RecipeDetailStepIngredientId
    INNER JOIN [Recipe.Recipes.Details.Steps] t ON t.RecipeDetailStepId = i.RecipeDetailStepId
    WHERE t.RecipeDetailId = @detailID ORDER BY t.RecipeDetailStepSequenceNumber, i.RecipeDetailStepIngredientSequenceNumber

    SELECT p.RecipeDetailStepId AS StepId, p.RecipeDetailStepProcedureValue AS ProcedureText,
        t.RecipeDetailStepSequenceNumber, p.RecipeDetailStepProcedureSequenceNumber
    FROM [Recipe.Recipes.Details.Steps.Procedures] p
    INNER JOIN [Recipe.Recipes.Details.Steps] t ON t.RecipeDetailStepId = p.RecipeDetailStepId
    WHERE t.RecipeDetailId = @detailID ORDER BY t.RecipeDetailStepSequenceNumber, p.RecipeDetailStepProcedureSequenceNumber

    SELECT RecipeDetailUtensilText FROM [Recipe.Recipes.Details.Utensils]
    WHERE RecipeDetailId = @detailID ORDER BY RecipeDetailUtensilSequenceNumber

    SELECT v.RecipeVariationVariationId AS RecipeVariationVariationID, v.RecipeVariationImageId, m.ImageFileName, m.ModifiedDate
    FROM [Recipe.Recipes.Variations] v
    LEFT OUTER JOIN [Recipe.Images] m ON m.ImageId = v.RecipeVariationImageId
    WHERE v.RecipeVariationRecipeId = @recipeID ORDER BY v.RecipeVariationSequenceNumber

    SELECT ri.RecipeImageId, ri.ImageId, m.ImageName, m.ImageDescription, m.ImageFileName, m.ImageWidth, m.ImageHeight,
        m.ImageType, m.ModifiedDate
    FROM [Recipe.Recipes.Images] ri
    INNER JOIN [Recipe.Images] m ON m.ImageId = ri.ImageId
    WHERE ri.RecipeId = @recipeID AND m.Disabled = 0 ORDER BY ri.RecipeImageSequenceNumber

    SELECT n.RecipeImageId, n.RecipeImageNoteTitle, n.RecipeImageNoteText
    FROM [Recipe.Recipes.Images.Notes] n
    INNER JOIN [Recipe.Recipes.Images] ri ON ri.RecipeImageId = n.RecipeImageId
    WHERE ri.RecipeId = @recipeID AND n.LanguageId = @languageID ORDER BY n.RecipeImageNoteSequenceNumber

    SELECT l.LanguageId, l.LanguageName
    FROM [Recipe.Languages] l
    INNER JOIN [Recipe.Recipes.Details] d ON d.LanguageId = l.LanguageId
    WHERE d.RecipeId = @recipeID AND l.LanguageId <> @languageID AND l.Disabled = 0
    ORDER BY l.LanguageDefault DESC, l.LanguageName
END
GO

-- Counts one more view of the recipe.
IF OBJECT_ID(N'[Recipe.UpdateViewCount]', N'P') IS NOT NULL DROP PROCEDURE [Recipe.UpdateViewCount]
GO
CREATE PROCEDURE [Recipe.UpdateViewCount]
    @recipeID uniqueidentifier
AS
    UPDATE [Recipe.Recipes] SET RecipeViewCount = RecipeViewCount + 1 WHERE RecipeId = @recipeID
GO

-- An image of the image library, with its data.
IF OBJECT_ID(N'[Recipe.GetRecipeImages]', N'P') IS NOT NULL DROP PROCEDURE [Recipe.GetRecipeImages]
GO
CREATE PROCEDURE [Recipe.GetRecipeImages]
    @imageID uniqueidentifier
AS
    SELECT ImageId, ImageName, ImageDescription, ImageData, ImageFileName, ImageType, ImageWidth, ImageHeight, ModifiedDate
    FROM [Recipe.Images] WHERE ImageId = @imageID
GO

-- The recipe and language of the detail that a system's external code (@ServerId) and a detail's
-- external code name.
IF OBJECT_ID(N'[Recipe.GetRecipeByExternalCodes]', N'P') IS NOT NULL DROP PROCEDURE [Recipe.GetRecipeByExternalCodes]
GO
CREATE PROCEDURE [Recipe.GetRecipeByExternalCodes]
    @ServerId int,
    @ExternalCode nvarchar(50)
AS
    SELECT d.RecipeId, d.LanguageId
    FROM [Recipe.Recipes.Details] d
    INNER JOIN [Recipe.Recipes] r ON r.RecipeId = d.RecipeId
    INNER JOIN [Recipe.Systems] s ON s.SystemId = r.SystemId
    WHERE s.ExternalCode = @ServerId AND d.ExternalCode = @ExternalCode
GO
