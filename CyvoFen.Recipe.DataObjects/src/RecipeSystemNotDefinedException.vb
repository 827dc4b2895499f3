''' <summary>
''' Thrown by SaveRecipes when RecipeSystem is Nothing or not stored.
''' </summary>
Public Class RecipeSystemNotDefinedException
    Inherits Exception

End Class
