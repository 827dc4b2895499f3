''' <summary>
''' Thrown by SaveRecipes when RecipeSystem is Nothing or has an empty ID.
''' </summary>
Public Class RecipeSystemNotDefinedException
    Inherits Exception

End Class
