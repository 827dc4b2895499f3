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
