' Links one image to a recipe and keeps an ordered list of notes about it, each tied to a language
' and loaded on first use. The recipe and the image are each held both as an ID bound to a column
' and as an object fetched on demand; setting either ID drops the cached object. SetImage turns a
' file path or an absolute URI into a new entry of RecipeSystem.Images and attaches it. Saving
' writes the image before this row, then renumbers the notes and saves them under this row's ID. A
' full delete removes the notes before the row itself.
Imports TorreTo.Data
Imports TorreTo.Data.Connectivity
Imports System.ComponentModel


''' <summary>
''' Maps an image associated with a recipe.  Also provides access to associated notes.
''' </summary>
Public Class RecipeImage
    Inherits UniqueTimestampedObject

#Region " Member Variables "
    Private m_RecipeId As Guid = Guid.Empty
    Private m_Recipe As Recipe = Nothing
    Private m_DisplayOrder As Integer = 0
    Private m_ImageId As Guid = Guid.Empty
    Private m_Image As Image = Nothing
    ''' <summary>
    ''' Nothing means the notes have not been loaded yet; LoadNotes replaces it with a fresh list.
    ''' </summary>
    Private m_Notes As DataObjectList(Of RecipeImageNote) = Nothing

    ''' <summary>
    ''' Shared by all instances and built on first use.
    ''' </summary>
    Private Shared m_QueryBuilder As QueryBuilder = Nothing
#End Region

#Region " Constructors "
    Public Sub New()
        MyBase.New()
    End Sub
    Public Sub New(ByVal ObjectID As Guid)
        MyBase.New(ObjectID)
        ' The base constructor stores the ID before Load runs.
        Load(False)
    End Sub
    Public Sub New(ByVal row As DataRow)
        MyBase.New()
        Fill(row)
    End Sub
    Public Sub New(ByVal Recipe As Recipe)
        MyBase.New()
        Me.Recipe = Recipe
        ' The recipe is set first so its image count can be read through it; with two images
        ' already present the new one gets 3. The recipe must not be Nothing.
        DisplayOrder = Me.Recipe.Images.Count + 1
    End Sub
    Public Sub New(ByVal Recipe As Recipe, ByVal Image As Image)
        Me.New(Recipe)
        Me.Image = Image
    End Sub
#End Region

#Region " Binding Properties "
    <DataObjectListParentId()> _
    <DataFieldBinding("RecipeId")> _
    Public Property RecipeId() As Guid
        Get
            Return m_RecipeId
        End Get
        Set(ByVal value As Guid)
            m_RecipeId = value
            ' Clearing the cache makes the Recipe getter rebuild it for the new ID.
            m_Recipe = Nothing
        End Set
    End Property
#End Region

#Region " Normal Properties "
    <Browsable(True)> _
    <Description("Gets or Sets the Associated Recipe")> _
    <Category("Default")> _
    Public Property Recipe() As Recipe
        Get
            ' A new object without a recipe returns Nothing; otherwise the recipe is built once
            ' from the stored ID and cached.
            If (Not m_Recipe Is Nothing) OrElse IsNew Then
            Else : m_Recipe = New Recipe(m_RecipeId)
            End If
            Return m_Recipe
        End Get
        Set(ByVal value As Recipe)
            m_Recipe = value
            If Not value Is Nothing Then
                m_RecipeId = value.ID
            Else : m_RecipeId = Guid.Empty
            End If
        End Set
    End Property

    <DataFieldBinding("RecipeImageSequenceNumber")> _
    <Browsable(True)> _
    <Category("Default")> _
    <Description("Gets or Sets the display order, used for sorting on the website.")> _
    Public Property DisplayOrder() As Integer
        Get
            Return m_DisplayOrder
        End Get
        Set(ByVal value As Integer)
            m_DisplayOrder = value
        End Set
    End Property

    <DataFieldBinding("ImageId")> _
    <Browsable(True)> _
    <Category("Default")> _
    <Description("Gets or Sets an image associated with this step.")> _
    Public Property ImageId() As Guid
        Get
            Return m_ImageId
        End Get
        Set(ByVal value As Guid)
            m_ImageId = value
            ' Drops the cached image so the Image getter rebuilds it from this ID.
            m_Image = Nothing
        End Set
    End Property

    Public Property Image() As Image
        Get
            ' Follows the same caching rule as Recipe: Nothing for a new object with none set,
            ' otherwise built from ImageId and kept.
            If (Not m_Image Is Nothing) OrElse IsNew Then
            Else : m_Image = New Image(m_ImageId)
            End If
            Return m_Image
        End Get
        Set(ByVal value As Image)
            m_Image = value
            If Not value Is Nothing Then
                ' Keeps ImageId in step; clearing the image stores Guid.Empty.
                m_ImageId = value.ID
            Else : m_ImageId = Guid.Empty
            End If
        End Set
    End Property

    <Browsable(True)> _
    <Category("Default")> _
    <Description("Gets a collection of notes for the image")> _
    Public ReadOnly Property Notes() As DataObjectList(Of RecipeImageNote)
        Get
            ' Loads only on first access, and later calls return the same list, so edits to it
            ' last until LoadNotes runs again.
            If m_Notes Is Nothing Then LoadNotes()
            Return m_Notes
        End Get
    End Property

    <Browsable(True)> _
    <Category("Default")> _
    <Description("Gets a collection of notes for the image")> _
    Public ReadOnly Property Notes(ByVal Language As Language) As DataObjectList(Of RecipeImageNote)
        Get
            If m_Notes Is Nothing Then LoadNotes()
            ' Builds a new list, so adding to or removing from the result leaves the stored list's
            ' membership unchanged.
            Dim languageNotes As New DataObjectList(Of RecipeImageNote)
            For Each note As RecipeImageNote In Me.Notes
                ' Matches on the language's ID rather than object identity, so separately loaded
                ' Language objects still match. A Nothing language throws.
                If note.Language.ID = Language.ID Then
                    languageNotes.Add(note)
                End If
            Next note
            Return languageNotes
        End Get
    End Property

    <Browsable(True)> _
    <Category("Default")> _
    <Description("Gets a collection of notes for the image")> _
    Public ReadOnly Property Notes(ByVal LanguageId As Guid) As DataObjectList(Of RecipeImageNote)
        Get
            If m_Notes Is Nothing Then LoadNotes()
            Dim languageNotes As New DataObjectList(Of RecipeImageNote)
            For Each note As RecipeImageNote In Me.Notes
                If note.Language.ID = LanguageId Then
                    languageNotes.Add(note)
                End If
            Next note
            Return languageNotes
        End Get
    End Property

#End Region

#Region " Image Methods "
    Public Function AppendNote(ByVal Text As String)
        ' Without a language the note uses the recipe's system default language, so Recipe must be
        ' reachable. The result is whatever Notes.Add returns.
        Return Me.Notes.Add(New RecipeImageNote(Me, Me.Recipe.System.DefaultLanguage, Text))
    End Function

    Public Function AppendNote(ByVal Text As String, ByVal Title As String)
        Return Me.Notes.Add(New RecipeImageNote(Me, Me.Recipe.System.DefaultLanguage, Text, Title))
    End Function

    Public Function AppendNote(ByVal Language As Language, ByVal Text As String)
        ' The new note goes to the end of the list; its order number is set again when the image
        ' is saved.
        Return Me.Notes.Add(New RecipeImageNote(Me, Language, Text))
    End Function

    Public Function AppendNote(ByVal Language As Language, ByVal Text As String, ByVal Title As String)
        Return Me.Notes.Add(New RecipeImageNote(Me, Language, Text, Title))
    End Function
#End Region

#Region " Query Builder "
    Protected Overrides ReadOnly Property BaseQueryBuilder() As QueryBuilder
        Get
            If m_QueryBuilder Is Nothing Then
                m_QueryBuilder = CreatePrivateQueryBuilder()
            End If
            Return m_QueryBuilder
        End Get
    End Property

    Private Function CreatePrivateQueryBuilder() As QueryBuilder
        Dim qb As New QueryBuilder(MyBase.BaseQueryBuilder)
        With qb
            .Table = "Recipe.Recipes.Images"
            ' Only the key is fixed here; the other mapped fields carry DataFieldBinding
            ' attributes and are left to BindAttributes.
            .Schema.Rows.Add("RecipeImageId", "ID", ColumnFlags.PrimaryKey Or ColumnFlags.NotNull Or ColumnFlags.Readonly)
        End With
        BindAttributes(qb)
        Return qb
    End Function
#End Region

#Region " Load "
    Public Overrides Sub LoadAssociatedObjects()
        MyBase.LoadAssociatedObjects()
        ' Reloading discards any unsaved changes held in the current notes list.
        LoadNotes()
    End Sub
    Public Sub LoadNotes()
        ' Always starts a new list, so a new image gets an empty one without querying the
        ' database.
        m_Notes = New DataObjectList(Of RecipeImageNote)
        If Not Me.IsNew Then
            Dim qbNotes As QueryBuilder = New RecipeImageNote().QueryBuilder
            qbNotes.AppendWhere("RecipeImageId=@RecipeImageId")
            ' Rows come back in stored sequence order, so list position matches display order.
            qbNotes.AppendOrderBy("RecipeImageNoteSequenceNumber")
            Using noteTable As DataTable = Me.Connection.ExecuteDataTable(qbNotes.GetSelectQuery(), New SqlClient.SqlParameter("@RecipeImageId", Me.ID))
                If Not noteTable Is Nothing AndAlso noteTable.Rows.Count > 0 Then
                    For Each note As DataRow In noteTable.Rows
                        m_Notes.Add(New RecipeImageNote(note))
                    Next note
                End If
            End Using
        End If
    End Sub
#End Region

#Region " Save "
    Public Overrides Function Save(Optional ByVal SaveAll As Boolean = True) As Boolean
        ' The image row is saved first so that it exists before this row, which refers to it, is
        ' written.
        Me.Image.Save()  '  We need to save ourselves into the recipe library.

        ' Copies the ID back after saving, so the row written next refers to the saved image. On a
        ' new object Image must have been set, or the save call above throws.
        ImageId = Me.Image.ID
        Return MyBase.Save(SaveAll)
    End Function
    Public Overrides Sub SaveAssociatedObjects()
        MyBase.SaveAssociatedObjects()

        ' Reassign the display order.
        For Each note As RecipeImageNote In Me.Notes
            ' Numbers notes from 1 by list position, so three notes get 1, 2 and 3 whatever values
            ' they carried before.
            note.DisplayOrder = Me.Notes.IndexOf(note) + 1
        Next
        ' The notes are saved under this image's ID.
        Me.Notes.Save(Me.ID)
    End Sub
#End Region

#Region " Image Handling "
    Public Function SetImage(ByVal FileName As String) As Image
        ' Stays Nothing when the input is neither an existing file nor an absolute URI; the image
        ' is then cleared and Nothing is returned.
        Dim foundImage As Image = Nothing
        If System.IO.File.Exists(FileName) Then
            ' The extension is compared in lower case, so .JPG and .jpg match.
            Select Case System.IO.Path.GetExtension(FileName).ToLower()
                Case ".jpg", ".jpeg", ".gif", ".png", ".bmp"
                    ' Each entry is named after the file without its extension, so a path ending
                    ' in cake.png gives the name cake.
                    foundImage = RecipeSystem.Images.Add(New Image(System.IO.Path.GetFileNameWithoutExtension(FileName)))
                    ' Picture files are read into memory and keep only their file name, while
                    ' videos and Flash files keep the full path.
                    foundImage.Image = Drawing.Image.FromFile(FileName)
                    foundImage.FileName = System.IO.Path.GetFileName(FileName)
                Case ".wmv", ".mov", ".mpeg", ".avi"
                    foundImage = RecipeSystem.Images.Add(New Image(System.IO.Path.GetFileNameWithoutExtension(FileName)))
                    foundImage.ImageType = Image.ImageTypes.Video
                    foundImage.FileName = FileName
                Case ".swf"
                    foundImage = RecipeSystem.Images.Add(New Image(System.IO.Path.GetFileNameWithoutExtension(FileName)))
                    foundImage.ImageType = Image.ImageTypes.Flash
                    foundImage.FileName = FileName
                Case Else
                    ' Thrown before any entry is added to RecipeSystem.Images.
                    Throw New NotSupportedException("Image Format Not Supported")
            End Select
        ElseIf Uri.IsWellFormedUriString(Uri.EscapeUriString(FileName.Trim), UriKind.Absolute) Then
            ' The escaped form is the one stored as the file name.
            FileName = Uri.EscapeUriString(FileName.Trim)
            Select Case System.IO.Path.GetExtension(FileName).ToLower()
                Case ".jpg", ".jpeg", ".gif", ".png", ".bmp"
                    foundImage = RecipeSystem.Images.Add(New Image(System.IO.Path.GetFileNameWithoutExtension(FileName)))
                    ' A remote address with a picture extension is only recorded by its address,
                    ' whereas a local picture file is loaded.
                    foundImage.ImageType = Image.ImageTypes.LocalImage
                    foundImage.FileName = FileName
                Case ".wmv", ".mov", ".mpeg", ".avi"
                    foundImage = RecipeSystem.Images.Add(New Image(System.IO.Path.GetFileNameWithoutExtension(FileName)))
                    foundImage.ImageType = Image.ImageTypes.Video
                    foundImage.FileName = FileName
                Case ".swf"
                    foundImage = RecipeSystem.Images.Add(New Image(System.IO.Path.GetFileNameWithoutExtension(FileName)))
                    foundImage.ImageType = Image.ImageTypes.Flash
                    foundImage.FileName = FileName
                Case Else
                    foundImage = RecipeSystem.Images.Add(New Image(System.IO.Path.GetFileNameWithoutExtension(FileName)))
                    ' Any other extension, or none, is stored as a plain URL entry instead of
                    ' being rejected.
                    foundImage.ImageType = Image.ImageTypes.Url
                    foundImage.FileName = FileName
            End Select
        End If
        ' Goes through the Image setter, so ImageId follows it and becomes Guid.Empty when nothing
        ' matched.
        Me.Image = foundImage
        Return foundImage
    End Function
#End Region

#Region " Delete Overrides "
    Public Overrides Function Delete(Optional ByVal DeleteAll As Boolean = True) As Boolean
        If DeleteAll Then
            ' Notes are removed before this row; with DeleteAll set to False they are left in
            ' place.
            DeleteAssociatedObjects()
        End If
        Return MyBase.Delete(DeleteAll)
    End Function

    Public Overrides Sub DeleteAssociatedObjects()
        MyBase.DeleteAssociatedObjects()
        ' Reading Notes loads them first if needed, so stored notes are deleted even when they
        ' were never viewed.
        Me.Notes.Delete()
    End Sub
#End Region

#Region " Dump "
    Public Overrides Function DumpObject(Optional ByVal Indent As Integer = 0) As String
        With New System.Text.StringBuilder
            .AppendLine(MyBase.DumpObject(Indent))
            ' Notes are dumped 10 deeper than the indent passed in for the image itself.
            .AppendLine(Me.Notes.Dump("Notes", Indent + 10))
            Return .ToString
        End With
    End Function
#End Region

End Class
