' Maps a named header of a recipe detail to a row of the Recipe.Recipes.Details.Headers table.
' Each row carries header text, a display order, the parent detail's ID and a parent object
' fetched on demand. Like the column class, an instance is built from a parent and a name, from an
' ID loaded at once, or from a filled data row. All instances share one SQL builder, created on
' first use.
Imports TorreTo.Data
Imports TorreTo.Data.Connectivity
Imports System.ComponentModel

''' <summary>
''' Provides additional information about an ingredient.
''' </summary>
Public Class RecipeDetailHeader
    Inherits NamedTimestampedObject

#Region " Member Variables "
    Private m_RecipeDetailId As Guid = Guid.Empty
    Private m_Detail As RecipeDetail = Nothing
    Private m_Text As String = String.Empty
    Private m_DisplayOrder As Integer = 0
    ''' <summary>
    ''' Shared by all headers; BaseQueryBuilder creates it on first use and reuses it after that.
    ''' </summary>
    Private Shared m_QueryBuilder As QueryBuilder = Nothing
#End Region

#Region " Constructors "
    Public Sub New()
        MyBase.New()
    End Sub
    Public Sub New(ByVal Detail As RecipeDetail, ByVal HeaderName As String)
        MyBase.New(HeaderName)
        Me.Detail = Detail
        ' Numbers the header after the ones the detail already has, so two existing headers give
        ' 3. A Nothing detail throws here.
        DisplayOrder = Detail.Headers.Count + 1
    End Sub
    Public Sub New(ByVal ObjectID As Guid)
        MyBase.New(ObjectID)
        ' Runs after the base constructor has stored the ID that Load reads.
        Load(False)
    End Sub
    Public Sub New(ByVal row As DataRow)
        MyBase.New()
        Fill(row)
    End Sub
#End Region

#Region " Binding Properties "
    <DataObjectListParentId()> _
    <Category("Default")> _
    <Description("Gets or Sets the Parent Detail Id")> _
    <Browsable(True)> _
    <DataFieldBinding("RecipeDetailId")> _
    Public Property RecipeDetailId() As Guid
        Get
            Return m_RecipeDetailId
        End Get
        Set(ByVal value As Guid)
            m_RecipeDetailId = value
            ' Forces the Detail getter to rebuild the parent for the new ID.
            m_Detail = Nothing
        End Set
    End Property
#End Region

#Region " Normal Properties "
    <Category("Default")> _
    <Description("Gets or Sets the parent Detail Object")> _
    <Browsable(True)> _
    Public Property Detail() As RecipeDetail
        Get
            ' Returns the cached parent, or Nothing for a new object that has none. Otherwise it
            ' builds a parent from the stored ID and caches it.
            If (Not m_Detail Is Nothing) OrElse IsNew Then
            Else : m_Detail = New RecipeDetail(m_RecipeDetailId)
            End If
            Return m_Detail
        End Get
        Set(ByVal value As RecipeDetail)
            m_Detail = value
            If Not value Is Nothing Then
                ' Assigning Nothing resets the bound ID to Guid.Empty.
                m_RecipeDetailId = value.ID
            Else : m_RecipeDetailId = Guid.Empty
            End If
        End Set
    End Property

    <Category("Default")> _
    <DataFieldBinding("RecipeDetailHeaderValue")> _
    <Description("Gets or Sets the Text for the Detail Header")> _
    <Browsable(True)> _
    Public Property Text() As String
        Get
            Return m_Text
        End Get
        Set(ByVal value As String)
            m_Text = value
        End Set
    End Property

    <Category("Default")> _
    <Browsable(True)> _
    <Description("Gets or Sets the display order, used for sorting on the website.")> _
    <DataFieldBinding("RecipeDetailHeaderSequenceNumber")> _
    Public Property DisplayOrder() As Integer
        Get
            Return m_DisplayOrder
        End Get
        Set(ByVal value As Integer)
            m_DisplayOrder = value
        End Set
    End Property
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
            .Table = "Recipe.Recipes.Details.Headers"
            ' Only the ID, name and description are fixed here. Text, DisplayOrder and
            ' RecipeDetailId carry DataFieldBinding attributes and are left to BindAttributes.
            .Schema.Rows.Add("RecipeDetailHeaderId", "ID", ColumnFlags.PrimaryKey Or ColumnFlags.NotNull Or ColumnFlags.Readonly)
            .Schema.Rows.Add("RecipeDetailHeaderName", "Name")
            .Schema.Rows.Add("RecipeDetailHeaderDescription", "Description")
        End With
        BindAttributes(qb)
        Return qb
    End Function
#End Region


End Class
