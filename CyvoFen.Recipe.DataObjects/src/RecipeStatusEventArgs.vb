''' <summary>
''' Holds the recipe reference it is given, not a copy. Handlers that change the recipe change what
''' SaveRecipes saves next.
''' </summary>
Public Class RecipeStatusEventArgs
    Inherits EventArgs

    Private m_Recipe As Recipe = Nothing


    ''' <summary>
    ''' Class representing additional event information
    ''' </summary>
    ''' <param name="recipe"></param>
    ''' <remarks></remarks>
    Public Sub New(ByVal recipe As Recipe)
        m_Recipe = recipe
    End Sub

    ''' <summary>
    ''' The recipe pertaining
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property Recipe() As Recipe
        Get
            Return m_Recipe
        End Get
    End Property

End Class
