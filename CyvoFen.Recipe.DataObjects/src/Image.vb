' Models one stored image record: an in-memory System.Drawing.Image plus file name, type, size and
' two flags, mapped to columns of the Recipe.Images table through a shared QueryBuilder. Name
' assignments pass through NameFix, which, once the object is loaded, adds " (n)" suffixes until
' no other image in RecipeSystem.Images holds the name. GetRecipes and GetVariations scan the
' recipe systems in memory for references to this image's ID, while IsUsedInRecipes and
' IsUsedInVariations count stored rows in the database. Save drops the bitmap for every type
' except DataImage, and Delete removes the recipe link rows and their notes in one transaction
' before the base delete.
Imports System.ComponentModel
Imports TorreTo.Data

Public Class Image
    Inherits NamedTimestampedObject
    Private m_Image As System.Drawing.Image = Nothing
    Private m_FileName As String = String.Empty
    Private m_ImageType As ImageTypes = ImageTypes.Url
    ''' <summary>
    ''' Zero for width and height means the size is not known yet; the getters then fill it from the
    ''' bitmap.
    ''' </summary>
    Private m_Width As Integer = 0
    Private m_Height As Integer = 0
    Private m_IsSystemImage As Boolean = False
    Private m_IsVariationImage As Boolean = False

#Region " Database "

    ''' <summary>
    ''' Built once, on the first read of BaseQueryBuilder, and then shared by every Image instance.
    ''' </summary>
    Private Shared m_QueryBuilder As QueryBuilder = Nothing

    Public Sub New()
    End Sub

    Public Sub New(ByVal ObjectName As String)
        MyBase.New(ObjectName)
    End Sub

    Public Sub New(ByVal ObjectName As String, ByVal SystemImage As Boolean)
        MyBase.New(ObjectName)
        Me.IsSystemImage = SystemImage
    End Sub

    ''' <summary>
    ''' The record is loaded as soon as the base constructor has set the ID.
    ''' </summary>
    Public Sub New(ByVal ObjectID As Guid)
        MyBase.New(ObjectID)
        Load(False)
    End Sub

    Public Sub New(ByVal row As DataRow)
        Fill(row)
    End Sub

#End Region

#Region " Public Properties "

    ''' <summary>
    ''' Because this shadows rather than overrides, only code that holds the object as an Image goes
    ''' through NameFix; a reference typed as the base class sets the name directly.
    ''' </summary>
    Public Shadows Property Name() As String
        Get
            Return MyBase.Name
        End Get
        Set(ByVal value As String)
            MyBase.Name = NameFix(value)
            ' Clearing the stored base name lets the next assignment start a fresh suffix sequence
            ' at 1.
            m_newName = String.Empty
        End Set
    End Property

    <DataFieldBinding("ImageData"), _
        Category("Default"), _
        Browsable(True), _
        Description("Gets or Sets the stored image.")> _
    Public Property Image() As System.Drawing.Image
        Get
            Return m_Image
        End Get
        Set(ByVal value As System.Drawing.Image)
            m_Image = value
        End Set
    End Property

    <DataFieldBinding("ImageFileName"), _
        Category("Default"), _
        Browsable(True), _
        Description("Gets or sets the filename of the image")> _
    Public Property FileName() As String
        Get
            Return m_FileName
        End Get
        Set(ByVal value As String)
            m_FileName = value
        End Set
    End Property

    <DataFieldBindingAttribute("ImageType"), _
        Category("Default"), _
        Browsable(True), _
        Description("Gets or Sets the Image Type")> _
    Public Property ImageType() As ImageTypes
        Get
            Return m_ImageType
        End Get
        Set(ByVal value As ImageTypes)
            m_ImageType = value
        End Set
    End Property

    <DataFieldBinding("ImageWidth")> _
    Public Property Width() As Integer
        Get
            ' The size is read from the bitmap only while the stored width is 0, and is then kept.
            ' For a 640x480 bitmap with no stored width this returns 640, and it stays 640 even if
            ' Image is later replaced.
            If ((Not (m_Image) Is Nothing) AndAlso (m_Width = 0)) Then
                m_Width = m_Image.Width
            End If

            Return m_Width
        End Get
        Set(ByVal value As Integer)
            m_Width = value
        End Set
    End Property

    <DataFieldBinding("ImageHeight")> _
    Public Property Height() As Integer
        Get
            If ((Not (m_Image) Is Nothing) AndAlso (m_Height = 0)) Then
                m_Height = m_Image.Height
            End If

            Return m_Height
        End Get
        Set(ByVal value As Integer)
            m_Height = value
        End Set
    End Property

    <DataFieldBinding("ImageIsSystemImage"), _
        Category("Default"), _
        Browsable(True), _
        Description("Gets or Sets whether this image is a System image or not.")> _
    Public Property IsSystemImage() As Boolean
        Get
            Return m_IsSystemImage
        End Get
        Set(ByVal value As Boolean)
            m_IsSystemImage = value
        End Set
    End Property

    <DataFieldBinding("ImageIsVariationImage"), _
        Category("Default"), _
        Browsable(True), _
        Description("Gets or Sets whether this image can be used as a variation image.")> _
    Public Property IsVariationImage() As Boolean
        Get
            Return m_IsVariationImage
        End Get
        Set(ByVal value As Boolean)
            m_IsVariationImage = value
        End Set
    End Property

#End Region

#Region " Name fixing "

    ''' <summary>
    ''' Before the object is loaded, the name is returned unchanged. After that, a clash with a
    ''' different image's ID gives the base name plus a counter. If "Logo" and "Logo (1)" belong to
    ''' other images, the first call sets "Logo (1)", and the recursive call moves on to "Logo (2)"
    ''' rather than "Logo (1) (1)". An image that keeps its own name is not renamed, because the ID
    ''' comparison matches itself.
    ''' </summary>
    Public Function NameFix(ByVal NewName As String) As String
        If Me.IsLoaded Then
            If m_newName = String.Empty Then
                m_newName = NewName
                m_newNameCount = 1
            End If

            If RecipeSystem.Images.Contains(NewName) AndAlso RecipeSystem.Images(NewName).ID <> Me.ID Then
                NewName = String.Format("{0} ({1})", m_newName, m_newNameCount)
                m_newNameCount += 1
                NewName = NameFix(NewName)
            End If
        End If

        Return NewName
    End Function

    ''' <summary>
    ''' Shared across the recursive NameFix calls so that each retry builds on the original name and
    ''' the next counter value.
    ''' </summary>
    Private m_newNameCount As Integer = 1
    Private m_newName As String = String.Empty

#End Region


    Public Overrides Function ToString() As String
        Return Name & " - " & Description
    End Function

    Public Function GetRecipes() As List(Of String)
        Dim results As New List(Of String)

        ' No stored recipe refers to a new image, so the scan is skipped. A recipe using the image
        ' twice is listed twice.
        If Not (IsNew) Then
            For Each rs As RecipeSystem In RecipeSystem.RecipeSystems
                For Each rcp As Recipe In rs.Recipes
                    For Each ri As RecipeImage In rcp.Images
                        If (ri.ImageId = ID) Then
                            results.Add(rs.Name & "/" & rcp.Name)
                        End If
                    Next
                Next
            Next
        End If

        Return results
    End Function

    ''' <summary>
    ''' Lists each recipe with one entry for every variation that uses this image, as
    ''' "system/recipe". The list is empty for a new image.
    ''' </summary>
    Public Function GetVariations() As List(Of String)
        Dim results As New List(Of String)

        If Not (IsNew) Then
            For Each rs As RecipeSystem In RecipeSystem.RecipeSystems
                For Each rcp As Recipe In rs.Recipes
                    For Each ri As RecipeVariation In rcp.Variations
                        If (ri.ImageId = ID) Then
                            results.Add(rs.Name & "/" & rcp.Name)
                        End If
                    Next
                Next
            Next
        End If

        Return results
    End Function

#Region " Database interaction "

    Public Overrides Function Save(Optional ByVal SaveAll As Boolean = True) As Boolean
        ' Only DataImage keeps its bitmap in the stored row. Any other type also loses its
        ' in-memory bitmap here, though cached Width and Height stay.
        If (Me.ImageType <> ImageTypes.DataImage) Then
            Image = Nothing
        End If

        Return MyBase.Save(SaveAll)
    End Function

    Public Overrides Function Delete(Optional ByVal DeleteAll As Boolean = True) As Boolean
        Dim cmds As New List(Of String)
        Dim parms As New List(Of System.Data.SqlClient.SqlParameter)
        parms.Add(New System.Data.SqlClient.SqlParameter("@ImageId", Me.ID))

        ' Delete the Image Notes
        cmds.Add("Delete from [Recipe.Recipes.Images.Notes] Where RecipeImageId IN (Select RecipeImageId from [Recipe.Recipes.Images] Where ImageId=@ImageId)")
        cmds.Add("Delete From [Recipe.Recipes.Images] Where ImageId=@ImageId")

        Connection.ExecuteTransaction(cmds, parms.ToArray)

        Return MyBase.Delete(DeleteAll)
    End Function

    Public Function IsUsedInRecipes() As Boolean
        ' Counts stored rows, so links that exist only in memory and are not yet saved are not
        ' seen, unlike in GetRecipes.
        Dim q As String = "Select count(*) from [Recipe.Recipes.Images] Where ImageId=@ImageId"
        Return Connection.ExecuteScalar(q, New System.Data.SqlClient.SqlParameter("@ImageId", Me.ID)) > 0
    End Function

    Public Function IsUsedInVariations() As Boolean
        Dim q As String = "Select count(*) from [Recipe.Recipes.Variations] Where RecipeVariationImageId=@ImageId"
        Return Connection.ExecuteScalar(q, New System.Data.SqlClient.SqlParameter("@ImageId", Me.ID)) > 0
    End Function

#End Region

#Region " Database Querying/Dumping "

    Protected Overrides ReadOnly Property BaseQueryBuilder() As QueryBuilder
        Get
            If (IsNothing(m_QueryBuilder)) Then
                m_QueryBuilder = CreatePrivateQueryBuilder()
            End If

            Return m_QueryBuilder
        End Get
    End Property

    Private Function CreatePrivateQueryBuilder() As QueryBuilder
        ' Starts from the base builder, adds the table and the key, name and description columns
        ' under their prefixed names, then binds the attribute-marked properties.
        Dim qb As New QueryBuilder(MyBase.BaseQueryBuilder)

        With qb
            .Table = "Recipe.Images"
            .Schema.Rows.Add("ImageId", "ID", ColumnFlags.FullKey)
            .Schema.Rows.Add("ImageName", "Name")
            .Schema.Rows.Add("ImageDescription", "Description")
            Me.BindAttributes(qb)
        End With

        Return qb
    End Function

#End Region

    ''' <summary>
    ''' The value is stored through the ImageType column as its integer; DataImage (0) is the only
    ''' type whose image data Save keeps.
    ''' </summary>
    Enum ImageTypes
        DataImage = 0
        LocalImage = 1
        Video = 2
        Flash = 3
        Url = 4
        ' The portal's names for the same values.
        famJPG = DataImage
        famGIF = LocalImage
        famVideo = Video
        famSWF = Flash
        famPDF = Url
    End Enum

End Class
