Imports System.ComponentModel
Imports TorreTo.Data

''' <summary>
''' A note in one language on an image of a recipe, stored in Recipe.Recipes.Images.Notes.
''' </summary>
Public Class RecipeImageNote
    Inherits UniqueTimestampedObject

    ''' <summary>
    ''' The Guid fields pair with the object fields after them. Each setter keeps its pair in step,
    ''' and Guid.Empty stands for no link.
    ''' </summary>
    Private m_RecipeImageId As Guid = Guid.Empty
    Private m_RecipeImage As RecipeImage = Nothing
    Private m_LanguageId As Guid = Guid.Empty
    Private m_Language As Language = Nothing
    Private m_DisplayOrder As Integer = 0
    Private m_Text As String = String.Empty
    Private m_Title As String = String.Empty

    ''' <summary>
    ''' Shared, so the builder is made once on first use and then reused by every RecipeImageNote
    ''' instance.
    ''' </summary>
    Private Shared m_QueryBuilder As QueryBuilder = Nothing

    Public Sub New()
    End Sub

    Public Sub New(ByVal row As DataRow)
        Fill(row)
    End Sub

    ''' <summary>
    ''' RecipeImage must not be Nothing. The note goes after the image's existing notes.
    ''' </summary>
    Public Sub New(ByVal RecipeImage As RecipeImage, ByVal Language As Language, ByVal Text As String)
        ' The image is set first so that its ID fills RecipeImageId. DisplayOrder reads the Notes
        ' of the passed image: an image with 3 notes gives this note order 4. This code only
        ' counts Notes and does not add the note to it.
        Me.RecipeImage = RecipeImage
        Me.Language = Language
        Me.Text = Text
        DisplayOrder = RecipeImage.Notes.Count + 1
    End Sub

    Public Sub New(ByVal RecipeImage As RecipeImage, ByVal Language As Language, ByVal Text As String, ByVal Title As String)
        ' Chains to the three-argument constructor, so the image, language, text and order are
        ' already set when Title is assigned.
        Me.New(RecipeImage, Language, Text)
        Me.Title = Title
    End Sub

    <DataObjectListParentId()> _
    <DataFieldBinding("RecipeImageId")> _
    Public Property RecipeImageId() As Guid
        Get
            Return m_RecipeImageId
        End Get
        Set(ByVal value As Guid)
            ' Dropping the cached image makes the next RecipeImage read build it from the new ID.
            m_RecipeImageId = value
            m_RecipeImage = Nothing
        End Set
    End Property

    Public Property RecipeImage() As RecipeImage
        Get
            ' A new note never builds its image from the ID. It returns only what was assigned, or
            ' Nothing.
            If m_RecipeImage Is Nothing AndAlso Not IsNew Then m_RecipeImage = New RecipeImage(m_RecipeImageId)
            Return m_RecipeImage
        End Get
        Set(ByVal value As RecipeImage)
            m_RecipeImage = value
            ' Assigning Nothing clears RecipeImageId to Guid.Empty.
            m_RecipeImageId = If(value Is Nothing, Guid.Empty, value.ID)
        End Set
    End Property

    <DataFieldBinding("LanguageId")> _
    Public Property LanguageId() As Guid
        Get
            Return m_LanguageId
        End Get
        Set(ByVal value As Guid)
            m_LanguageId = value
            m_Language = Nothing
        End Set
    End Property

    ''' <summary>
    ''' Loaded from LanguageId on first read; Nothing while LanguageId is empty.
    ''' </summary>
    Public Property Language() As Language
        Get
            ' Unlike the RecipeImage getter, this load is not limited to saved notes. A new note
            ' with a LanguageId still builds its Language.
            If m_Language Is Nothing AndAlso m_LanguageId <> Guid.Empty Then m_Language = New Language(m_LanguageId)
            Return m_Language
        End Get
        Set(ByVal value As Language)
            m_Language = value
            m_LanguageId = If(value Is Nothing, Guid.Empty, value.ID)
        End Set
    End Property

    <DataFieldBinding("RecipeImageNoteText")> _
    Public Property Text() As String
        Get
            Return m_Text
        End Get
        Set(ByVal value As String)
            m_Text = value
        End Set
    End Property

    <DataFieldBinding("RecipeImageNoteTitle")> _
    Public Property Title() As String
        Get
            Return m_Title
        End Get
        Set(ByVal value As String)
            m_Title = value
        End Set
    End Property

    <DataFieldBinding("RecipeImageNoteSequenceNumber")> _
    <Description("Gets or Sets the display order, used for sorting on the website.")> _
    Public Property DisplayOrder() As Integer
        Get
            Return m_DisplayOrder
        End Get
        Set(ByVal value As Integer)
            m_DisplayOrder = value
        End Set
    End Property

    Protected Overrides ReadOnly Property BaseQueryBuilder() As QueryBuilder
        Get
            ' The builder is made lazily on the first read, from the base type's builder.
            If m_QueryBuilder Is Nothing Then
                m_QueryBuilder = CreatePrivateQueryBuilder()
            End If
            Return m_QueryBuilder
        End Get
    End Property

    Private Function CreatePrivateQueryBuilder() As QueryBuilder
        Dim qb As New QueryBuilder(MyBase.BaseQueryBuilder)
        With qb
            .Table = "Recipe.Recipes.Images.Notes"
            ' The key row maps column RecipeImageNoteId to the ID property. It is flagged NotNull
            ' and Readonly rather than Insert and Update. The table and key are set before
            ' BindAttributes is handed the builder.
            .Schema.Rows.Add("RecipeImageNoteId", "ID", ColumnFlags.PrimaryKey Or ColumnFlags.NotNull Or ColumnFlags.Readonly)
        End With
        BindAttributes(qb)
        Return qb
    End Function

End Class
