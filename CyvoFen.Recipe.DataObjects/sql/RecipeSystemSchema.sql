-- The recipe system database: the tables of the recipe data objects (CyvoFen.Recipe.DataObjects) and the user accounts
-- their timestamps refer to. Keys are uniqueidentifiers given by the objects. CreatedDate and
-- ModifiedDate are filled here on insert; CreatedBy and ModifiedBy hold a UserId. The tables and
-- columns that later versions added come with CyvoFen_Recipe_Update.sql, which runs after this.

CREATE TABLE [Security.Users.Accounts] (
    UserId uniqueidentifier NOT NULL PRIMARY KEY,
    UserName nvarchar(256) NOT NULL UNIQUE
)

CREATE TABLE [Recipe.Systems] (
    SystemId uniqueidentifier NOT NULL PRIMARY KEY,
    SystemName nvarchar(255) NOT NULL,
    SystemDescription nvarchar(255) NULL,
    DefaultIngredientColumnCount int NOT NULL DEFAULT 2,
    DefaultHeaderCount int NOT NULL DEFAULT 2,
    ExternalCode int NOT NULL DEFAULT 0,
    Disabled bit NOT NULL DEFAULT 0,
    CreatedDate datetime NOT NULL DEFAULT GETDATE(),
    CreatedBy uniqueidentifier NULL,
    ModifiedDate datetime NOT NULL DEFAULT GETDATE(),
    ModifiedBy uniqueidentifier NULL
)

CREATE TABLE [Recipe.Settings] (
    SettingId uniqueidentifier NOT NULL PRIMARY KEY,
    SettingName nvarchar(255) NOT NULL,
    SettingDescription nvarchar(255) NULL,
    SettingValue nvarchar(max) NULL,
    SystemId uniqueidentifier NOT NULL,
    Disabled bit NOT NULL DEFAULT 0,
    CreatedDate datetime NOT NULL DEFAULT GETDATE(),
    CreatedBy uniqueidentifier NULL,
    ModifiedDate datetime NOT NULL DEFAULT GETDATE(),
    ModifiedBy uniqueidentifier NULL
)

CREATE TABLE [Recipe.Languages] (
    LanguageId uniqueidentifier NOT NULL PRIMARY KEY,
    LanguageName nvarchar(255) NOT NULL,
    LanguageDescription nvarchar(255) NULL,
    LanguageDefault bit NOT NULL DEFAULT 0,
    SystemId uniqueidentifier NOT NULL,
    Disabled bit NOT NULL DEFAULT 0,
    CreatedDate datetime NOT NULL DEFAULT GETDATE(),
    CreatedBy uniqueidentifier NULL,
    ModifiedDate datetime NOT NULL DEFAULT GETDATE(),
    ModifiedBy uniqueidentifier NULL
)

CREATE TABLE [Recipe.Languages.Strings] (
    ObjectId uniqueidentifier NOT NULL,
    LanguageId uniqueidentifier NOT NULL,
    LanguageString nvarchar(max) NULL,
    PRIMARY KEY (ObjectId, LanguageId)
)

CREATE TABLE [Recipe.Recipes] (
    RecipeId uniqueidentifier NOT NULL PRIMARY KEY,
    RecipeName nvarchar(255) NOT NULL,
    RecipeDescription nvarchar(255) NULL,
    SystemId uniqueidentifier NOT NULL,
    RecipeViewCount int NOT NULL DEFAULT 0,
    UserCreatedDate datetime NULL,
    UserModifiedDate datetime NULL,
    Disabled bit NOT NULL DEFAULT 0,
    CreatedDate datetime NOT NULL DEFAULT GETDATE(),
    CreatedBy uniqueidentifier NULL,
    ModifiedDate datetime NOT NULL DEFAULT GETDATE(),
    ModifiedBy uniqueidentifier NULL
)

CREATE TABLE [Recipe.Recipes.Details] (
    RecipeDetailId uniqueidentifier NOT NULL PRIMARY KEY,
    RecipeId uniqueidentifier NOT NULL,
    LanguageId uniqueidentifier NOT NULL,
    RecipeDetailName nvarchar(255) NULL,
    RecipeDetailIngredientText nvarchar(255) NULL,
    RecipeDetailQuantityText nvarchar(255) NULL,
    RecipeDetailProcedureText nvarchar(255) NULL,
    RecipeDetailNoteText nvarchar(255) NULL,
    RecipeDetailUtensilText nvarchar(255) NULL,
    CreatedDate datetime NOT NULL DEFAULT GETDATE(),
    CreatedBy uniqueidentifier NULL,
    ModifiedDate datetime NOT NULL DEFAULT GETDATE(),
    ModifiedBy uniqueidentifier NULL
)

CREATE TABLE [Recipe.Recipes.Details.Headers] (
    RecipeDetailHeaderId uniqueidentifier NOT NULL PRIMARY KEY,
    RecipeDetailHeaderName nvarchar(255) NOT NULL,
    RecipeDetailHeaderDescription nvarchar(255) NULL,
    RecipeDetailId uniqueidentifier NOT NULL,
    RecipeDetailHeaderValue nvarchar(max) NULL,
    RecipeDetailHeaderSequenceNumber int NOT NULL DEFAULT 0,
    Disabled bit NOT NULL DEFAULT 0,
    CreatedDate datetime NOT NULL DEFAULT GETDATE(),
    CreatedBy uniqueidentifier NULL,
    ModifiedDate datetime NOT NULL DEFAULT GETDATE(),
    ModifiedBy uniqueidentifier NULL
)

CREATE TABLE [Recipe.Recipes.Details.Columns] (
    RecipeDetailColumnId uniqueidentifier NOT NULL PRIMARY KEY,
    RecipeDetailColumnName nvarchar(255) NOT NULL,
    RecipeDetailColumnDescription nvarchar(255) NULL,
    RecipeDetailId uniqueidentifier NOT NULL,
    RecipeDetailColumnSequenceNumber int NOT NULL DEFAULT 0,
    Disabled bit NOT NULL DEFAULT 0,
    CreatedDate datetime NOT NULL DEFAULT GETDATE(),
    CreatedBy uniqueidentifier NULL,
    ModifiedDate datetime NOT NULL DEFAULT GETDATE(),
    ModifiedBy uniqueidentifier NULL
)

CREATE TABLE [Recipe.Recipes.Details.Steps] (
    RecipeDetailStepId uniqueidentifier NOT NULL PRIMARY KEY,
    RecipeDetailId uniqueidentifier NOT NULL,
    RecipeDetailStepSequenceNumber int NOT NULL DEFAULT 0,
    RecipeDetailStepImageId uniqueidentifier NULL,
    CreatedDate datetime NOT NULL DEFAULT GETDATE(),
    CreatedBy uniqueidentifier NULL,
    ModifiedDate datetime NOT NULL DEFAULT GETDATE(),
    ModifiedBy uniqueidentifier NULL
)

CREATE TABLE [Recipe.Recipes.Details.Steps.Ingredients.Columns] (
    RecipeDetailStepIngredientColumnId uniqueidentifier NOT NULL PRIMARY KEY,
    RecipeDetailStepIngredientId uniqueidentifier NOT NULL,
    RecipeDetailColumnId uniqueidentifier NOT NULL,
    RecipeDetailStepIngredientColumnValue nvarchar(max) NULL
)

CREATE TABLE [Recipe.Recipes.Details.Steps.Procedures] (
    RecipeDetailStepProcedureId uniqueidentifier NOT NULL PRIMARY KEY,
    RecipeDetailStepId uniqueidentifier NOT NULL,
    RecipeDetailStepProcedureValue nvarchar(max) NULL,
    RecipeDetailStepProcedureSequenceNumber int NOT NULL DEFAULT 0,
    CreatedDate datetime NOT NULL DEFAULT GETDATE(),
    CreatedBy uniqueidentifier NULL,
    ModifiedDate datetime NOT NULL DEFAULT GETDATE(),
    ModifiedBy uniqueidentifier NULL
)

CREATE TABLE [Recipe.Images] (
    ImageId uniqueidentifier NOT NULL PRIMARY KEY,
    ImageName nvarchar(50) NOT NULL,
    ImageDescription nvarchar(50) NULL,
    ImageData varbinary(max) NULL,
    ImageFileName nvarchar(1000) NULL,
    ImageType int NOT NULL DEFAULT 4,
    ImageWidth int NOT NULL DEFAULT 0,
    ImageHeight int NOT NULL DEFAULT 0,
    ImageIsSystemImage bit NOT NULL DEFAULT 0,
    ImageIsVariationImage bit NOT NULL DEFAULT 0,
    Disabled bit NOT NULL DEFAULT 0,
    CreatedDate datetime NOT NULL DEFAULT GETDATE(),
    CreatedBy uniqueidentifier NULL,
    ModifiedDate datetime NOT NULL DEFAULT GETDATE(),
    ModifiedBy uniqueidentifier NULL
)

CREATE TABLE [Recipe.Recipes.Images] (
    RecipeImageId uniqueidentifier NOT NULL PRIMARY KEY,
    RecipeId uniqueidentifier NOT NULL,
    ImageId uniqueidentifier NOT NULL,
    RecipeImageSequenceNumber int NOT NULL DEFAULT 0,
    CreatedDate datetime NOT NULL DEFAULT GETDATE(),
    CreatedBy uniqueidentifier NULL,
    ModifiedDate datetime NOT NULL DEFAULT GETDATE(),
    ModifiedBy uniqueidentifier NULL
)

CREATE TABLE [Recipe.Recipes.Variations] (
    RecipeVariationId uniqueidentifier NOT NULL PRIMARY KEY,
    RecipeVariationRecipeId uniqueidentifier NOT NULL,
    RecipeVariationVariationId uniqueidentifier NOT NULL,
    RecipeVariationSequenceNumber int NOT NULL DEFAULT 0,
    RecipeVariationImageId uniqueidentifier NULL,
    CreatedDate datetime NOT NULL DEFAULT GETDATE(),
    CreatedBy uniqueidentifier NULL,
    ModifiedDate datetime NOT NULL DEFAULT GETDATE(),
    ModifiedBy uniqueidentifier NULL
)

CREATE TABLE [Recipe.Groups] (
    GroupId uniqueidentifier NOT NULL PRIMARY KEY,
    GroupName nvarchar(255) NOT NULL,
    GroupDescription nvarchar(255) NULL,
    SystemId uniqueidentifier NOT NULL,
    Disabled bit NOT NULL DEFAULT 0,
    CreatedDate datetime NOT NULL DEFAULT GETDATE(),
    CreatedBy uniqueidentifier NULL,
    ModifiedDate datetime NOT NULL DEFAULT GETDATE(),
    ModifiedBy uniqueidentifier NULL
)

CREATE TABLE [Recipe.Groups.Recipes] (
    RecipeGroupId uniqueidentifier NOT NULL PRIMARY KEY,
    GroupId uniqueidentifier NOT NULL,
    RecipeId uniqueidentifier NOT NULL,
    RecipeGroupSequenceNumber int NOT NULL DEFAULT 0,
    CreatedDate datetime NOT NULL DEFAULT GETDATE(),
    CreatedBy uniqueidentifier NULL,
    ModifiedDate datetime NOT NULL DEFAULT GETDATE(),
    ModifiedBy uniqueidentifier NULL
)

CREATE TABLE [Recipe.ViewerGroups] (
    ViewerGroupId uniqueidentifier NOT NULL PRIMARY KEY,
    ViewerGroupName nvarchar(255) NOT NULL,
    ViewerGroupDescription nvarchar(255) NULL,
    SystemId uniqueidentifier NOT NULL,
    ViewerGroupType int NOT NULL DEFAULT 0,
    ViewerGroupSequenceNumber int NOT NULL DEFAULT 0,
    Disabled bit NOT NULL DEFAULT 0,
    CreatedDate datetime NOT NULL DEFAULT GETDATE(),
    CreatedBy uniqueidentifier NULL,
    ModifiedDate datetime NOT NULL DEFAULT GETDATE(),
    ModifiedBy uniqueidentifier NULL
)

CREATE TABLE [Recipe.ViewerGroups.Groups] (
    ViewerGroupGroupId uniqueidentifier NOT NULL PRIMARY KEY,
    ViewerGroupId uniqueidentifier NOT NULL,
    GroupId uniqueidentifier NOT NULL,
    ViewerGroupGroupSequenceNumber int NOT NULL DEFAULT 0,
    CreatedDate datetime NOT NULL DEFAULT GETDATE(),
    CreatedBy uniqueidentifier NULL,
    ModifiedDate datetime NOT NULL DEFAULT GETDATE(),
    ModifiedBy uniqueidentifier NULL
)

CREATE TABLE [Recipe.Integrations] (
    SystemId uniqueidentifier NOT NULL,
    RecipeId uniqueidentifier NOT NULL,
    IntegrationId int NOT NULL,
    PRIMARY KEY (SystemId, RecipeId)
)

CREATE TABLE [Recipe.Utensils] (
    UtensilId uniqueidentifier NOT NULL PRIMARY KEY,
    UtensilName nvarchar(255) NOT NULL,
    UtensilDescription nvarchar(255) NULL,
    SystemId uniqueidentifier NOT NULL,
    Disabled bit NOT NULL DEFAULT 0,
    CreatedDate datetime NOT NULL DEFAULT GETDATE(),
    CreatedBy uniqueidentifier NULL,
    ModifiedDate datetime NOT NULL DEFAULT GETDATE(),
    ModifiedBy uniqueidentifier NULL
)
