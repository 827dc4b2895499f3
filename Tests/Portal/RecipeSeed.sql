-- Test data for the recipe module and viewers (recipe database): the system Kitchen in English
-- (default) and Español, the groups Soups and "Desserts and Breads", and the recipes Tomato Soup
-- (new, in both languages, with two quantity columns and a picture with a note), Chocolate Cake
-- (new, stacked) and Old Bread (older than the new-and-modified window, staged), and the viewer
-- group Kitchen over both groups.
DECLARE @s uniqueidentifier, @en uniqueidentifier, @es uniqueidentifier, @r uniqueidentifier, @d uniqueidentifier, @t uniqueidentifier, @i uniqueidentifier
SET @s = '5e000000-0000-0000-0000-000000000001'
SET @en = '1a000000-0000-0000-0000-000000000001'
SET @es = '1a000000-0000-0000-0000-000000000002'
INSERT INTO [Recipe.Systems] (SystemId, SystemName) VALUES (@s, 'Kitchen')
INSERT INTO [Recipe.Languages] (LanguageId, LanguageName, LanguageDefault, SystemId) VALUES (@en, 'English', 1, @s)
INSERT INTO [Recipe.Languages] (LanguageId, LanguageName, LanguageDefault, SystemId) VALUES (@es, 'Español', 0, @s)
INSERT INTO [Recipe.Settings] (SettingId, SettingName, SettingValue, SystemId) VALUES (NEWID(), 'EnableUtensils', 'True', @s)
INSERT INTO [Recipe.Groups] (GroupId, GroupName, SystemId) VALUES ('60000000-0000-0000-0000-000000000001', 'Soups', @s)
INSERT INTO [Recipe.Groups] (GroupId, GroupName, SystemId) VALUES ('60000000-0000-0000-0000-000000000002', 'Desserts and Breads', @s)
INSERT INTO [Recipe.Languages.Strings] (ObjectId, LanguageId, LanguageString) VALUES ('60000000-0000-0000-0000-000000000001', @es, 'Sopas')
INSERT INTO [Recipe.Languages.Strings] (ObjectId, LanguageId, LanguageString) VALUES ('60000000-0000-0000-0000-000000000002', @es, 'Postres y panes')
INSERT INTO [Recipe.Recipes] (RecipeId, RecipeName, SystemId, UserCreatedDate, UserModifiedDate, RecipeLayoutMode) VALUES ('70000000-0000-0000-0000-000000000001', 'Tomato Soup', @s, GETDATE(), GETDATE(), 0)
INSERT INTO [Recipe.Recipes] (RecipeId, RecipeName, SystemId, UserCreatedDate, UserModifiedDate, RecipeLayoutMode) VALUES ('70000000-0000-0000-0000-000000000002', 'Chocolate Cake', @s, DATEADD(day, -2, GETDATE()), DATEADD(day, -2, GETDATE()), 1)
INSERT INTO [Recipe.Recipes] (RecipeId, RecipeName, SystemId, UserCreatedDate, UserModifiedDate, RecipeLayoutMode) VALUES ('70000000-0000-0000-0000-000000000003', 'Old Bread', @s, DATEADD(day, -400, GETDATE()), DATEADD(day, -400, GETDATE()), 2)
INSERT INTO [Recipe.Groups.Recipes] (RecipeGroupId, GroupId, RecipeId, RecipeGroupSequenceNumber) VALUES (NEWID(), '60000000-0000-0000-0000-000000000001', '70000000-0000-0000-0000-000000000001', 1)
INSERT INTO [Recipe.Groups.Recipes] (RecipeGroupId, GroupId, RecipeId, RecipeGroupSequenceNumber) VALUES (NEWID(), '60000000-0000-0000-0000-000000000002', '70000000-0000-0000-0000-000000000002', 1)
INSERT INTO [Recipe.Groups.Recipes] (RecipeGroupId, GroupId, RecipeId, RecipeGroupSequenceNumber) VALUES (NEWID(), '60000000-0000-0000-0000-000000000002', '70000000-0000-0000-0000-000000000003', 2)

-- Tomato Soup in English: two headers, two quantity columns, two steps, a note and a utensil
SET @r = '70000000-0000-0000-0000-000000000001'
SET @d = NEWID()
INSERT INTO [Recipe.Recipes.Details] (RecipeDetailId, RecipeId, LanguageId, RecipeDetailName, RecipeDetailIngredientText, RecipeDetailQuantityText, RecipeDetailProcedureText, RecipeDetailNoteText, RecipeDetailUtensilText) VALUES (@d, @r, @en, 'Tomato Soup', 'Ingredients', 'Quantity', 'Procedure', 'Notes', 'Utensils')
INSERT INTO [Recipe.Recipes.Details.Headers] (RecipeDetailHeaderId, RecipeDetailHeaderName, RecipeDetailId, RecipeDetailHeaderValue, RecipeDetailHeaderSequenceNumber) VALUES (NEWID(), 'Yield', @d, '4 portions', 1)
INSERT INTO [Recipe.Recipes.Details.Headers] (RecipeDetailHeaderId, RecipeDetailHeaderName, RecipeDetailId, RecipeDetailHeaderValue, RecipeDetailHeaderSequenceNumber) VALUES (NEWID(), 'Time', @d, '30 minutes', 2)
INSERT INTO [Recipe.Recipes.Details.Columns] (RecipeDetailColumnId, RecipeDetailColumnName, RecipeDetailId, RecipeDetailColumnSequenceNumber) VALUES ('c0000000-0000-0000-0000-000000000001', 'Single batch', @d, 1)
INSERT INTO [Recipe.Recipes.Details.Columns] (RecipeDetailColumnId, RecipeDetailColumnName, RecipeDetailId, RecipeDetailColumnSequenceNumber) VALUES ('c0000000-0000-0000-0000-000000000002', 'Double batch', @d, 2)
INSERT INTO [Recipe.Recipes.Details.Notes] (RecipeDetailNoteId, RecipeDetailId, RecipeDetailNoteText, RecipeDetailNoteSequenceNumber) VALUES (NEWID(), @d, 'Serve hot.', 1)
INSERT INTO [Recipe.Recipes.Details.Utensils] (RecipeDetailUtensilId, RecipeDetailId, RecipeDetailUtensilText, RecipeDetailUtensilSequenceNumber) VALUES (NEWID(), @d, 'Large pot', 1)
SET @t = NEWID()
INSERT INTO [Recipe.Recipes.Details.Steps] (RecipeDetailStepId, RecipeDetailId, RecipeDetailStepSequenceNumber) VALUES (@t, @d, 1)
INSERT INTO [Recipe.Recipes.Details.Steps.Procedures] (RecipeDetailStepProcedureId, RecipeDetailStepId, RecipeDetailStepProcedureValue, RecipeDetailStepProcedureSequenceNumber) VALUES (NEWID(), @t, 'Chop the tomatoes and the onion.', 1)
SET @i = NEWID()
INSERT INTO [Recipe.Recipes.Details.Steps.Ingredients] (RecipeDetailStepIngredientId, RecipeDetailStepId, RecipeDetailStepIngredientValue, RecipeDetailStepIngredientSequenceNumber) VALUES (@i, @t, 'Tomatoes', 1)
INSERT INTO [Recipe.Recipes.Details.Steps.Ingredients.Columns] (RecipeDetailStepIngredientColumnId, RecipeDetailStepIngredientId, RecipeDetailColumnId, RecipeDetailStepIngredientColumnValue) VALUES (NEWID(), @i, 'c0000000-0000-0000-0000-000000000001', '1 kg')
INSERT INTO [Recipe.Recipes.Details.Steps.Ingredients.Columns] (RecipeDetailStepIngredientColumnId, RecipeDetailStepIngredientId, RecipeDetailColumnId, RecipeDetailStepIngredientColumnValue) VALUES (NEWID(), @i, 'c0000000-0000-0000-0000-000000000002', '2 kg')
SET @i = NEWID()
INSERT INTO [Recipe.Recipes.Details.Steps.Ingredients] (RecipeDetailStepIngredientId, RecipeDetailStepId, RecipeDetailStepIngredientValue, RecipeDetailStepIngredientSequenceNumber) VALUES (@i, @t, 'Onion', 2)
INSERT INTO [Recipe.Recipes.Details.Steps.Ingredients.Columns] (RecipeDetailStepIngredientColumnId, RecipeDetailStepIngredientId, RecipeDetailColumnId, RecipeDetailStepIngredientColumnValue) VALUES (NEWID(), @i, 'c0000000-0000-0000-0000-000000000002', '2 pieces')
SET @t = NEWID()
INSERT INTO [Recipe.Recipes.Details.Steps] (RecipeDetailStepId, RecipeDetailId, RecipeDetailStepSequenceNumber) VALUES (@t, @d, 2)
INSERT INTO [Recipe.Recipes.Details.Steps.Procedures] (RecipeDetailStepProcedureId, RecipeDetailStepId, RecipeDetailStepProcedureValue, RecipeDetailStepProcedureSequenceNumber) VALUES (NEWID(), @t, 'Simmer in the stock for 20 minutes.', 1)
SET @i = NEWID()
INSERT INTO [Recipe.Recipes.Details.Steps.Ingredients] (RecipeDetailStepIngredientId, RecipeDetailStepId, RecipeDetailStepIngredientValue, RecipeDetailStepIngredientSequenceNumber) VALUES (@i, @t, 'Vegetable stock', 1)
INSERT INTO [Recipe.Recipes.Details.Steps.Ingredients.Columns] (RecipeDetailStepIngredientColumnId, RecipeDetailStepIngredientId, RecipeDetailColumnId, RecipeDetailStepIngredientColumnValue) VALUES (NEWID(), @i, 'c0000000-0000-0000-0000-000000000001', '1 litre')

-- Tomato Soup in Spanish
SET @d = NEWID()
SET @t = NEWID()
INSERT INTO [Recipe.Recipes.Details] (RecipeDetailId, RecipeId, LanguageId, RecipeDetailName, RecipeDetailIngredientText, RecipeDetailProcedureText, RecipeDetailNoteText) VALUES (@d, @r, @es, 'Sopa de tomate', 'Ingredientes', 'Preparación', 'Notas')
INSERT INTO [Recipe.Recipes.Details.Notes] (RecipeDetailNoteId, RecipeDetailId, RecipeDetailNoteText, RecipeDetailNoteSequenceNumber) VALUES (NEWID(), @d, 'Servir caliente.', 1)
INSERT INTO [Recipe.Recipes.Details.Steps] (RecipeDetailStepId, RecipeDetailId, RecipeDetailStepSequenceNumber) VALUES (@t, @d, 1)
INSERT INTO [Recipe.Recipes.Details.Steps.Ingredients] (RecipeDetailStepIngredientId, RecipeDetailStepId, RecipeDetailStepIngredientValue, RecipeDetailStepIngredientSequenceNumber) VALUES (NEWID(), @t, 'Tomates', 1)
INSERT INTO [Recipe.Recipes.Details.Steps.Procedures] (RecipeDetailStepProcedureId, RecipeDetailStepId, RecipeDetailStepProcedureValue, RecipeDetailStepProcedureSequenceNumber) VALUES (NEWID(), @t, 'Picar los tomates.', 1)

-- Tomato Soup's picture, a JPEG kept in the database, with a note in English
INSERT INTO [Recipe.Images] (ImageId, ImageName, ImageDescription, ImageData, ImageFileName, ImageType, ImageWidth, ImageHeight) VALUES ('1e000000-0000-0000-0000-000000000001', 'Soup', 'Soup in the bowl', 0xffd8ffe000104a46494600010100000100010000ffdb004300140e0f120f0d14121012171514181e32211e1c1c1e3d2c2e243249404c4b47404645505a736250556d5645466488656d777b8182814e608d978c7d96737e817cffdb0043011517171e1a1e3b21213b7c5346537c7c7c7c7c7c7c7c7c7c7c7c7c7c7c7c7c7c7c7c7c7c7c7c7c7c7c7c7c7c7c7c7c7c7c7c7c7c7c7c7c7c7c7c7c7c7c7c7c7cffc00011080030004003012200021101031101ffc400160001010100000000000000000000000000000304ffc4001510010100000000000000000000000000000012ffc4001801010003010000000000000000000000000003040506ffc4001511010100000000000000000000000000000012ffda000c03010002110311003f00df65a365b9d96d4ad65a365924ad65a365924ad65a365924a1452165a795995e8a42cb2495e8a42cb2495e8a42cb249468a42cb4f2b32bd148596492bd148596492bd148596492ffd9, 'soup.jpg', 0, 320, 240)
INSERT INTO [Recipe.Recipes.Images] (RecipeImageId, RecipeId, ImageId, RecipeImageSequenceNumber) VALUES ('2e000000-0000-0000-0000-000000000001', @r, '1e000000-0000-0000-0000-000000000001', 1)
INSERT INTO [Recipe.Recipes.Images.Notes] (RecipeImageNoteId, RecipeImageId, LanguageId, RecipeImageNoteTitle, RecipeImageNoteText, RecipeImageNoteSequenceNumber) VALUES (NEWID(), '2e000000-0000-0000-0000-000000000001', @en, 'Plating', 'Garnish with basil.', 1)

-- Chocolate Cake (its second step without ingredients) and Old Bread in English
SET @d = NEWID()
SET @t = NEWID()
INSERT INTO [Recipe.Recipes.Details] (RecipeDetailId, RecipeId, LanguageId, RecipeDetailName) VALUES (@d, '70000000-0000-0000-0000-000000000002', @en, 'Chocolate Cake')
INSERT INTO [Recipe.Recipes.Details.Steps] (RecipeDetailStepId, RecipeDetailId, RecipeDetailStepSequenceNumber) VALUES (@t, @d, 1)
INSERT INTO [Recipe.Recipes.Details.Steps.Ingredients] (RecipeDetailStepIngredientId, RecipeDetailStepId, RecipeDetailStepIngredientValue, RecipeDetailStepIngredientSequenceNumber) VALUES (NEWID(), @t, 'Dark chocolate', 1)
INSERT INTO [Recipe.Recipes.Details.Steps.Procedures] (RecipeDetailStepProcedureId, RecipeDetailStepId, RecipeDetailStepProcedureValue, RecipeDetailStepProcedureSequenceNumber) VALUES (NEWID(), @t, 'Melt the chocolate.', 1)
SET @t = NEWID()
INSERT INTO [Recipe.Recipes.Details.Steps] (RecipeDetailStepId, RecipeDetailId, RecipeDetailStepSequenceNumber) VALUES (@t, @d, 2)
INSERT INTO [Recipe.Recipes.Details.Steps.Procedures] (RecipeDetailStepProcedureId, RecipeDetailStepId, RecipeDetailStepProcedureValue, RecipeDetailStepProcedureSequenceNumber) VALUES (NEWID(), @t, 'Let it cool.', 1)
SET @d = NEWID()
SET @t = NEWID()
INSERT INTO [Recipe.Recipes.Details] (RecipeDetailId, RecipeId, LanguageId, RecipeDetailName) VALUES (@d, '70000000-0000-0000-0000-000000000003', @en, 'Old Bread')
INSERT INTO [Recipe.Recipes.Details.Steps] (RecipeDetailStepId, RecipeDetailId, RecipeDetailStepSequenceNumber) VALUES (@t, @d, 1)
INSERT INTO [Recipe.Recipes.Details.Steps.Ingredients] (RecipeDetailStepIngredientId, RecipeDetailStepId, RecipeDetailStepIngredientValue, RecipeDetailStepIngredientSequenceNumber) VALUES (NEWID(), @t, 'Flour', 1)
INSERT INTO [Recipe.Recipes.Details.Steps.Procedures] (RecipeDetailStepProcedureId, RecipeDetailStepId, RecipeDetailStepProcedureValue, RecipeDetailStepProcedureSequenceNumber) VALUES (NEWID(), @t, 'Knead the dough.', 1)

-- The viewer group Kitchen with both groups (the recipe search looks through viewer groups' groups)
INSERT INTO [Recipe.ViewerGroups] (ViewerGroupId, ViewerGroupName, SystemId) VALUES ('90000000-0000-0000-0000-000000000001', 'Kitchen', @s)
INSERT INTO [Recipe.ViewerGroups.Groups] (ViewerGroupGroupId, ViewerGroupId, GroupId) VALUES (NEWID(), '90000000-0000-0000-0000-000000000001', '60000000-0000-0000-0000-000000000001')
INSERT INTO [Recipe.ViewerGroups.Groups] (ViewerGroupGroupId, ViewerGroupId, GroupId) VALUES (NEWID(), '90000000-0000-0000-0000-000000000001', '60000000-0000-0000-0000-000000000002')
