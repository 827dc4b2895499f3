-- The update of the recipe database, run on every install (and at the portal's first start): after
-- RecipeSystemSchema.sql on a new database and alone on an existing one, so each part changes only
-- what is missing or older. Each part, from its "-- SQL_..." line to the next one, is also one of the
-- portal's update resources (My.Resources of CyvoFen, which Utilities.Versioning applies): first
-- the tables, then the functions and procedures, versioned as "(TYPE name, version n)" (Versioning
-- makes one again when the Version extended property it keeps on the object is older), then the
-- triggers.

-- SQL_Recipe_Group_ButtonColor: the colours of a group's button.
IF NOT EXISTS (SELECT * FROM sys.columns WHERE object_id = OBJECT_ID(N'[Recipe.Groups]') AND name = N'ButtonBackgroundColor')
ALTER TABLE [Recipe.Groups] ADD ButtonBackgroundColor nvarchar(50) NULL, ButtonTextColor nvarchar(50) NULL
GO

-- SQL_Recipe_Recipes_ButtonColor: the colours of a recipe's button.
IF NOT EXISTS (SELECT * FROM sys.columns WHERE object_id = OBJECT_ID(N'[Recipe.Recipes]') AND name = N'ButtonBackgroundColor')
ALTER TABLE [Recipe.Recipes] ADD ButtonBackgroundColor nvarchar(50) NULL, ButtonTextColor nvarchar(50) NULL
GO

-- SQL_Recipe_Recipes_Details_ExternalCode: a detail's code in an outside system.
IF NOT EXISTS (SELECT * FROM sys.columns WHERE object_id = OBJECT_ID(N'[Recipe.Recipes.Details]') AND name = N'ExternalCode')
ALTER TABLE [Recipe.Recipes.Details] ADD ExternalCode nvarchar(50) NULL
GO

-- SQL_Recipe_Recipes_Details_Notes: a detail's notes.
IF OBJECT_ID(N'[Recipe.Recipes.Details.Notes]', N'U') IS NULL
CREATE TABLE [Recipe.Recipes.Details.Notes] (
    RecipeDetailNoteId uniqueidentifier NOT NULL PRIMARY KEY,
    RecipeDetailId uniqueidentifier NOT NULL,
    RecipeDetailNoteText nvarchar(max) NULL,
    RecipeDetailNoteSequenceNumber int NOT NULL DEFAULT 0,
    CreatedDate datetime NOT NULL DEFAULT GETDATE(),
    CreatedBy uniqueidentifier NULL,
    ModifiedDate datetime NOT NULL DEFAULT GETDATE(),
    ModifiedBy uniqueidentifier NULL
)
GO

-- SQL_Recipe_Recipes_Details_Steps_Ingredients: the ingredients of a step.
IF OBJECT_ID(N'[Recipe.Recipes.Details.Steps.Ingredients]', N'U') IS NULL
CREATE TABLE [Recipe.Recipes.Details.Steps.Ingredients] (
    RecipeDetailStepIngredientId uniqueidentifier NOT NULL PRIMARY KEY,
    RecipeDetailStepId uniqueidentifier NOT NULL,
    RecipeDetailStepIngredientValue nvarchar(max) NULL,
    RecipeDetailStepIngredientSequenceNumber int NOT NULL DEFAULT 0,
    CreatedDate datetime NOT NULL DEFAULT GETDATE(),
    CreatedBy uniqueidentifier NULL,
    ModifiedDate datetime NOT NULL DEFAULT GETDATE(),
    ModifiedBy uniqueidentifier NULL
)
GO

-- SQL_Recipe_Recipes_Details_Steps_Ingredients_ImageId: an ingredient's image.
IF NOT EXISTS (SELECT * FROM sys.columns WHERE object_id = OBJECT_ID(N'[Recipe.Recipes.Details.Steps.Ingredients]') AND name = N'RecipeDetailStepIngredientImageId')
ALTER TABLE [Recipe.Recipes.Details.Steps.Ingredients] ADD RecipeDetailStepIngredientImageId uniqueidentifier NULL
GO

-- SQL_Recipe_Recipes_Details_Steps_Procedure_ImageId: a procedure's image.
IF NOT EXISTS (SELECT * FROM sys.columns WHERE object_id = OBJECT_ID(N'[Recipe.Recipes.Details.Steps.Procedures]') AND name = N'RecipeDetailStepProcedureImageId')
ALTER TABLE [Recipe.Recipes.Details.Steps.Procedures] ADD RecipeDetailStepProcedureImageId uniqueidentifier NULL
GO

-- SQL_Recipe_Recipes_Details_Utensils: a detail's utensils.
IF OBJECT_ID(N'[Recipe.Recipes.Details.Utensils]', N'U') IS NULL
CREATE TABLE [Recipe.Recipes.Details.Utensils] (
    RecipeDetailUtensilId uniqueidentifier NOT NULL PRIMARY KEY,
    RecipeDetailId uniqueidentifier NOT NULL,
    RecipeDetailUtensilText nvarchar(max) NULL,
    RecipeDetailUtensilSequenceNumber int NOT NULL DEFAULT 0,
    CreatedDate datetime NOT NULL DEFAULT GETDATE(),
    CreatedBy uniqueidentifier NULL,
    ModifiedDate datetime NOT NULL DEFAULT GETDATE(),
    ModifiedBy uniqueidentifier NULL
)
GO

-- SQL_Recipe_Recipes_Images_Notes: the notes of a recipe's image, by language.
IF OBJECT_ID(N'[Recipe.Recipes.Images.Notes]', N'U') IS NULL
CREATE TABLE [Recipe.Recipes.Images.Notes] (
    RecipeImageNoteId uniqueidentifier NOT NULL PRIMARY KEY,
    RecipeImageId uniqueidentifier NOT NULL,
    LanguageId uniqueidentifier NULL,
    RecipeImageNoteTitle nvarchar(255) NULL,
    RecipeImageNoteText nvarchar(max) NULL,
    RecipeImageNoteSequenceNumber int NOT NULL DEFAULT 0,
    CreatedDate datetime NOT NULL DEFAULT GETDATE(),
    CreatedBy uniqueidentifier NULL,
    ModifiedDate datetime NOT NULL DEFAULT GETDATE(),
    ModifiedBy uniqueidentifier NULL
)
GO

-- SQL_Recipe_Recipes_RecipeLayoutMode: the viewer's layout of a recipe (0 side by side, 1 stacked, 2 staged, 3
-- stacked with the ingredients on the right).
IF NOT EXISTS (SELECT * FROM sys.columns WHERE object_id = OBJECT_ID(N'[Recipe.Recipes]') AND name = N'RecipeLayoutMode')
ALTER TABLE [Recipe.Recipes] ADD RecipeLayoutMode int NOT NULL DEFAULT 0
GO

-- SQL_Recipe_Recipes_ShowMediaFirst: the image or video a recipe shows first.
IF NOT EXISTS (SELECT * FROM sys.columns WHERE object_id = OBJECT_ID(N'[Recipe.Recipes]') AND name = N'ShowMediaFirst')
ALTER TABLE [Recipe.Recipes] ADD ShowMediaFirst uniqueidentifier NULL
GO

-- SQL_Recipe_Tracking: one row per recipe view in the portal; GroupId and RecipeImageId are set
-- when the view came through a group or showed an image.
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

-- SQL_Versioned_Recipe_FunctionStripHTML (FUNCTION StripHtml, version 1): the text without its HTML
-- tags, each "<" up to the next ">" (the portal's recipe search compares the rest).
IF OBJECT_ID(N'StripHtml', N'FN') IS NOT NULL DROP FUNCTION StripHtml
GO
CREATE FUNCTION dbo.StripHtml (@text nvarchar(max))
RETURNS nvarchar(max)
AS
BEGIN
    DECLARE @start int, @end int
    SET @start = CHARINDEX('<', @text)
    SET @end = CHARINDEX('>', @text, @start)
    WHILE @start > 0 AND @end > @start
    BEGIN
        SET @text = STUFF(@text, @start, @end - @start + 1, '')
        SET @start = CHARINDEX('<', @text)
        SET @end = CHARINDEX('>', @text, @start)
    END
    RETURN @text
END
GO

-- SQL_Versioned_Recipe_FunctionStripHtmlFontTag (FUNCTION StripHtmlFontTag, version 1): the text
-- without its <font ...> and </font> tags; other HTML stays.
IF OBJECT_ID(N'StripHtmlFontTag', N'FN') IS NOT NULL DROP FUNCTION StripHtmlFontTag
GO
CREATE FUNCTION dbo.StripHtmlFontTag (@text nvarchar(max))
RETURNS nvarchar(max)
AS
BEGIN
    DECLARE @start int, @end int
    SET @text = REPLACE(@text, '</font>', '')
    SET @start = CHARINDEX('<font', @text)
    SET @end = CHARINDEX('>', @text, @start)
    WHILE @start > 0 AND @end > @start
    BEGIN
        SET @text = STUFF(@text, @start, @end - @start + 1, '')
        SET @start = CHARINDEX('<font', @text)
        SET @end = CHARINDEX('>', @text, @start)
    END
    RETURN @text
END
GO

-- The recipe viewer's procedures (portal), each dropped and made again.

-- SQL_Versioned_Recipe_GetRecipeByExternalCodes (PROCEDURE Recipe.GetRecipeByExternalCodes, version 1):
-- the recipe and language of the detail that a system's external code (@ServerId) and a detail's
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

-- SQL_Versioned_Recipe_GetRecipeDetail (PROCEDURE Recipe.GetRecipeDetail, version 1): a recipe's
-- detail for the viewer, in the language asked for (else the system's default language), as 14
-- result sets in the order of the portal's RecipeItem.RecipeDataType: settings, titles, headers,
-- quantity columns, notes, steps, ingredients, ingredients' column values, procedures, utensils,
-- variations, images, image notes and the recipe's other languages.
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

-- SQL_Versioned_Recipe_GetRecipeImages (PROCEDURE Recipe.GetRecipeImages, version 1): an image of
-- the image library, with its data.
IF OBJECT_ID(N'[Recipe.GetRecipeImages]', N'P') IS NOT NULL DROP PROCEDURE [Recipe.GetRecipeImages]
GO
CREATE PROCEDURE [Recipe.GetRecipeImages]
    @imageID uniqueidentifier
AS
    SELECT ImageId, ImageName, ImageDescription, ImageData, ImageFileName, ImageType, ImageWidth, ImageHeight, ModifiedDate
    FROM [Recipe.Images] WHERE ImageId = @imageID
GO

-- SQL_Versioned_Recipe_UpdateViewCount (PROCEDURE Recipe.UpdateViewCount, version 1): counts one
-- more view of the recipe.
IF OBJECT_ID(N'[Recipe.UpdateViewCount]', N'P') IS NOT NULL DROP PROCEDURE [Recipe.UpdateViewCount]
GO
CREATE PROCEDURE [Recipe.UpdateViewCount]
    @recipeID uniqueidentifier
AS
    UPDATE [Recipe.Recipes] SET RecipeViewCount = RecipeViewCount + 1 WHERE RecipeId = @recipeID
GO

-- The audit trail: a recipe's ModifiedDate tells when its content last changed, whichever table of
-- the recipe was written (a view, which only counts, is no change; a write that sets ModifiedDate
-- itself keeps its date).

-- SQL_Trigger_Recipe_Recipes_AuditTrail
IF OBJECT_ID(N'[Recipe.Recipes.AuditTrail]', N'TR') IS NOT NULL DROP TRIGGER [Recipe.Recipes.AuditTrail]
GO
CREATE TRIGGER [Recipe.Recipes.AuditTrail] ON [Recipe.Recipes] AFTER UPDATE
AS
SET NOCOUNT ON
UPDATE [Recipe.Recipes] SET ModifiedDate = GETDATE()
WHERE RecipeId IN (SELECT i.RecipeId FROM inserted i INNER JOIN deleted d ON d.RecipeId = i.RecipeId
    WHERE i.RecipeViewCount = d.RecipeViewCount AND i.ModifiedDate = d.ModifiedDate)
GO

-- SQL_Trigger_Recipe_Recipes_Details_AuditTrail
IF OBJECT_ID(N'[Recipe.Recipes.Details.AuditTrail]', N'TR') IS NOT NULL DROP TRIGGER [Recipe.Recipes.Details.AuditTrail]
GO
CREATE TRIGGER [Recipe.Recipes.Details.AuditTrail] ON [Recipe.Recipes.Details] AFTER INSERT, UPDATE, DELETE
AS
SET NOCOUNT ON
UPDATE [Recipe.Recipes] SET ModifiedDate = GETDATE()
WHERE RecipeId IN (SELECT RecipeId FROM inserted UNION SELECT RecipeId FROM deleted)
GO

-- SQL_Trigger_Recipe_Recipes_Details_Columns_AuditTrail
IF OBJECT_ID(N'[Recipe.Recipes.Details.Columns.AuditTrail]', N'TR') IS NOT NULL DROP TRIGGER [Recipe.Recipes.Details.Columns.AuditTrail]
GO
CREATE TRIGGER [Recipe.Recipes.Details.Columns.AuditTrail] ON [Recipe.Recipes.Details.Columns] AFTER INSERT, UPDATE, DELETE
AS
SET NOCOUNT ON
UPDATE [Recipe.Recipes] SET ModifiedDate = GETDATE()
WHERE RecipeId IN (SELECT d.RecipeId FROM [Recipe.Recipes.Details] d
    WHERE d.RecipeDetailId IN (SELECT RecipeDetailId FROM inserted UNION SELECT RecipeDetailId FROM deleted))
GO

-- SQL_Trigger_Recipe_Recipes_Details_Headers_AuditTrail
IF OBJECT_ID(N'[Recipe.Recipes.Details.Headers.AuditTrail]', N'TR') IS NOT NULL DROP TRIGGER [Recipe.Recipes.Details.Headers.AuditTrail]
GO
CREATE TRIGGER [Recipe.Recipes.Details.Headers.AuditTrail] ON [Recipe.Recipes.Details.Headers] AFTER INSERT, UPDATE, DELETE
AS
SET NOCOUNT ON
UPDATE [Recipe.Recipes] SET ModifiedDate = GETDATE()
WHERE RecipeId IN (SELECT d.RecipeId FROM [Recipe.Recipes.Details] d
    WHERE d.RecipeDetailId IN (SELECT RecipeDetailId FROM inserted UNION SELECT RecipeDetailId FROM deleted))
GO

-- SQL_Trigger_Recipe_Recipes_Details_Notes_AuditTrail
IF OBJECT_ID(N'[Recipe.Recipes.Details.Notes.AuditTrail]', N'TR') IS NOT NULL DROP TRIGGER [Recipe.Recipes.Details.Notes.AuditTrail]
GO
CREATE TRIGGER [Recipe.Recipes.Details.Notes.AuditTrail] ON [Recipe.Recipes.Details.Notes] AFTER INSERT, UPDATE, DELETE
AS
SET NOCOUNT ON
UPDATE [Recipe.Recipes] SET ModifiedDate = GETDATE()
WHERE RecipeId IN (SELECT d.RecipeId FROM [Recipe.Recipes.Details] d
    WHERE d.RecipeDetailId IN (SELECT RecipeDetailId FROM inserted UNION SELECT RecipeDetailId FROM deleted))
GO

-- SQL_Trigger_Recipe_Recipes_Details_Steps_Ingredients_AuditTrail
IF OBJECT_ID(N'[Recipe.Recipes.Details.Steps.Ingredients.AuditTrail]', N'TR') IS NOT NULL DROP TRIGGER [Recipe.Recipes.Details.Steps.Ingredients.AuditTrail]
GO
CREATE TRIGGER [Recipe.Recipes.Details.Steps.Ingredients.AuditTrail] ON [Recipe.Recipes.Details.Steps.Ingredients] AFTER INSERT, UPDATE, DELETE
AS
SET NOCOUNT ON
UPDATE [Recipe.Recipes] SET ModifiedDate = GETDATE()
WHERE RecipeId IN (SELECT d.RecipeId FROM [Recipe.Recipes.Details] d
    INNER JOIN [Recipe.Recipes.Details.Steps] s ON s.RecipeDetailId = d.RecipeDetailId
    WHERE s.RecipeDetailStepId IN (SELECT RecipeDetailStepId FROM inserted UNION SELECT RecipeDetailStepId FROM deleted))
GO

-- SQL_Trigger_Recipe_Recipes_Details_Steps_Ingredients_Columns_AuditTrail
IF OBJECT_ID(N'[Recipe.Recipes.Details.Steps.Ingredients.Columns.AuditTrail]', N'TR') IS NOT NULL DROP TRIGGER [Recipe.Recipes.Details.Steps.Ingredients.Columns.AuditTrail]
GO
CREATE TRIGGER [Recipe.Recipes.Details.Steps.Ingredients.Columns.AuditTrail] ON [Recipe.Recipes.Details.Steps.Ingredients.Columns] AFTER INSERT, UPDATE, DELETE
AS
SET NOCOUNT ON
UPDATE [Recipe.Recipes] SET ModifiedDate = GETDATE()
WHERE RecipeId IN (SELECT d.RecipeId FROM [Recipe.Recipes.Details] d
    INNER JOIN [Recipe.Recipes.Details.Columns] c ON c.RecipeDetailId = d.RecipeDetailId
    WHERE c.RecipeDetailColumnId IN (SELECT RecipeDetailColumnId FROM inserted UNION SELECT RecipeDetailColumnId FROM deleted))
GO

-- SQL_Trigger_Recipe_Recipes_Details_Steps_Procedures_AuditTrail
IF OBJECT_ID(N'[Recipe.Recipes.Details.Steps.Procedures.AuditTrail]', N'TR') IS NOT NULL DROP TRIGGER [Recipe.Recipes.Details.Steps.Procedures.AuditTrail]
GO
CREATE TRIGGER [Recipe.Recipes.Details.Steps.Procedures.AuditTrail] ON [Recipe.Recipes.Details.Steps.Procedures] AFTER INSERT, UPDATE, DELETE
AS
SET NOCOUNT ON
UPDATE [Recipe.Recipes] SET ModifiedDate = GETDATE()
WHERE RecipeId IN (SELECT d.RecipeId FROM [Recipe.Recipes.Details] d
    INNER JOIN [Recipe.Recipes.Details.Steps] s ON s.RecipeDetailId = d.RecipeDetailId
    WHERE s.RecipeDetailStepId IN (SELECT RecipeDetailStepId FROM inserted UNION SELECT RecipeDetailStepId FROM deleted))
GO

-- SQL_Trigger_Recipe_Recipes_Details_Utensils_AuditTrail
IF OBJECT_ID(N'[Recipe.Recipes.Details.Utensils.AuditTrail]', N'TR') IS NOT NULL DROP TRIGGER [Recipe.Recipes.Details.Utensils.AuditTrail]
GO
CREATE TRIGGER [Recipe.Recipes.Details.Utensils.AuditTrail] ON [Recipe.Recipes.Details.Utensils] AFTER INSERT, UPDATE, DELETE
AS
SET NOCOUNT ON
UPDATE [Recipe.Recipes] SET ModifiedDate = GETDATE()
WHERE RecipeId IN (SELECT d.RecipeId FROM [Recipe.Recipes.Details] d
    WHERE d.RecipeDetailId IN (SELECT RecipeDetailId FROM inserted UNION SELECT RecipeDetailId FROM deleted))
GO
