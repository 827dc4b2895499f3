Imports System.ComponentModel
Imports TorreTo.Data
Imports Recipes = CyvoFen.Recipe.DataObjects

''' <summary>
''' A procedure of a recipe step, stored in Recipe.Recipes.Details.Steps.Procedures.
''' </summary>
Public Class RecipeProcedure
    Inherits UniqueTimestampedObject

    ''' <summary>
    ''' The Guid fields pair with the object fields after them. Each setter keeps its pair in step,
    ''' and Guid.Empty stands for no link.
    ''' </summary>
    Private m_RecipeDetailStepId As Guid = Guid.Empty
    Private m_RecipeStep As Recipes.RecipeStep = Nothing
    Private m_DisplayOrder As Integer = 0
    Private m_Value As String = String.Empty
    Private m_ImageId As Guid = Guid.Empty
    Private m_Image As Recipes.Image = Nothing

    Public Sub New()
    End Sub

    Public Sub New(ByVal row As DataRow)
        Me.Fill(row)
    End Sub

    ''' <summary>
    ''' RecipeStep must not be Nothing. The procedure goes after the step's existing ones.
    ''' </summary>
    Public Sub New(ByVal RecipeStep As Recipes.RecipeStep, ByVal Procedure As String)
        ' The step is set first so that its ID fills RecipeDetailStepId. The order counts the
        ' step's Procedures: a step with 3 procedures gives 4. The procedure is not added to that
        ' list here.
        Me.RecipeStep = RecipeStep
        Me.DisplayOrder = RecipeStep.Procedures.Count + 1
        Me.Value = Procedure
    End Sub

    <DataFieldBinding("RecipeDetailStepId"), _
        DataObjectListParentId()> _
    Public Property RecipeDetailStepId() As Guid
        Get
            Return m_RecipeDetailStepId
        End Get
        Set(ByVal Value As Guid)
            ' Dropping the cached step makes the next RecipeStep read build it from the new ID.
            m_RecipeDetailStepId = Value
            m_RecipeStep = Nothing
        End Set
    End Property

    Public Property RecipeStep() As Recipes.RecipeStep
        Get
            ' A new procedure never builds its step from the ID, so it returns only an assigned
            ' step, or Nothing.
            If m_RecipeStep Is Nothing AndAlso Not IsNew Then m_RecipeStep = New Recipes.RecipeStep(m_RecipeDetailStepId)
            Return m_RecipeStep
        End Get
        Set(ByVal value As Recipes.RecipeStep)
            m_RecipeStep = value
            ' Assigning Nothing clears RecipeDetailStepId to Guid.Empty.
            m_RecipeDetailStepId = If(value Is Nothing, Guid.Empty, value.ID)
        End Set
    End Property

    <Description("Gets or Sets the display order, used for sorting on the website."), _
        DataFieldBinding("RecipeDetailStepProcedureSequenceNumber")> _
    Public Property DisplayOrder() As Integer
        Get
            Return m_DisplayOrder
        End Get
        Set(ByVal Value As Integer)
            m_DisplayOrder = Value
        End Set
    End Property

    <Description("Gets or Sets the procedure text"), _
        DataFieldBinding("RecipeDetailStepProcedureValue")> _
    Public Property Value() As String
        Get
            Return m_Value
        End Get
        Set(ByVal Value As String)
            m_Value = Value
        End Set
    End Property

    <DataFieldBinding("RecipeDetailStepProcedureImageId")> _
    Public Property ImageId() As Guid
        Get
            Return m_ImageId
        End Get
        Set(ByVal Value As Guid)
            ' Dropping the cached image makes the next Image read build it from the new ID.
            m_ImageId = Value
            m_Image = Nothing
        End Set
    End Property

    ''' <summary>
    ''' Nothing means the procedure has no image.
    ''' </summary>
    Public Property Image() As Recipes.Image
        Get
            ' Builds the image only for a saved procedure with a non-empty ImageId, so a new
            ' procedure returns only an assigned image.
            If m_Image Is Nothing AndAlso m_ImageId <> Guid.Empty AndAlso Not IsNew Then m_Image = New Recipes.Image(m_ImageId)
            Return m_Image
        End Get
        Set(ByVal Value As Recipes.Image)
            m_Image = Value
            m_ImageId = If(Value Is Nothing, Guid.Empty, Value.ID)
        End Set
    End Property

    ''' <summary>
    ''' Shared, so the builder is made once on first use and reused by every RecipeProcedure
    ''' instance.
    ''' </summary>
    Private Shared m_QueryBuilder As QueryBuilder = Nothing
    Protected Overrides ReadOnly Property BaseQueryBuilder() As QueryBuilder
        Get
            If m_QueryBuilder Is Nothing Then
                m_QueryBuilder = CreatePrivateQueryBuilder()
            End If
            Return m_QueryBuilder
        End Get
    End Property

    Private Function CreatePrivateQueryBuilder() As QueryBuilder
        Dim ThisQueryBuilder As New QueryBuilder(MyBase.BaseQueryBuilder)
        With ThisQueryBuilder
            .Table = "Recipe.Recipes.Details.Steps.Procedures"
            ' The key row maps column RecipeDetailStepProcedureId to the ID property. The table
            ' and key are set before BindAttributes is handed the builder.
            .Schema.Rows.Add("RecipeDetailStepProcedureId", "ID", ColumnFlags.PrimaryKey Or ColumnFlags.Insert Or ColumnFlags.Update)
            BindAttributes(ThisQueryBuilder)
        End With
        Return ThisQueryBuilder
    End Function

End Class
