' A utensil is one line of text listed under a recipe detail, with a sequence number used for
' ordering on the site. The parent detail is held both as an ID bound to the RecipeDetailId column
' and as an object loaded lazily from that ID. The query builder for the utensils table is built
' once and shared by every instance.
Imports System.ComponentModel
Imports System.Data.Common
Imports TorreTo.Data
Imports Recipes = CyvoFen.Recipe.DataObjects

Public Class RecipeUtensil
      Inherits UniqueTimestampedObject

  Private m_RecipeDetailId As Guid = Guid.Empty
  Private m_Detail As Recipes.RecipeDetail = Nothing
  Private m_DisplayOrder As Integer = 0
  Private m_Text As String = String.Empty

  Public Sub New()
      End Sub

  Public Sub New(ByVal Detail As Recipes.RecipeDetail, ByVal Utensil As String)
    Me.Detail = Detail
    ' DisplayOrder follows the detail's current utensils, so 2 existing utensils give 3. The
    ' utensil is not added to Detail.Utensils here.
    Me.DisplayOrder = Detail.Utensils.Count + 1
    Me.Text = Utensil
  End Sub

  Public Sub New(ByVal ObjectID As Guid)
    MyBase.New(ObjectID)
    ' Load runs right after the base constructor takes the ID.
    Me.Load(False)
  End Sub

  Public Sub New(ByVal row As DataRow)
    Me.Fill(row)
  End Sub


  <Description("Gets or Sets the Parent Detail Id"), _
          DataFieldBinding("RecipeDetailId"), _
          Category("Default"), _
          DataObjectListParentId(), _
          Browsable(True)> _
    Public Property RecipeDetailId() As Guid
    Get
      Return m_RecipeDetailId
    End Get
    Set(ByVal Value As Guid)
      m_RecipeDetailId = Value
      ' Clearing the cached detail makes Detail reload for the new ID.
      m_Detail = Nothing
    End Set
  End Property

  <Description("Gets or Sets the parent Detail Object"), _
    Browsable(True), _
    Category("Default")> _
Public Property Detail() As Recipes.RecipeDetail
  Get
    ' A new utensil returns only an assigned detail, never one loaded from the database.
    If (m_Detail Is Nothing) AndAlso (Not IsNew) Then
      m_Detail = New Recipes.RecipeDetail(m_RecipeDetailId)
    End If
    Return m_Detail
  End Get
  Set(ByVal value As Recipes.RecipeDetail)
    m_Detail = value
    ' Assigning Nothing resets the ID to Guid.Empty.
    If Not value Is Nothing Then
      m_RecipeDetailId = value.ID
    Else
      m_RecipeDetailId = Guid.Empty
    End If
  End Set
End Property

  <Description("Gets or Sets the display order, used for sorting on the website."), _
              Browsable(True), _
    Category("Default"), _
  DataFieldBinding("RecipeDetailUtensilSequenceNumber")> _
Public Property DisplayOrder() As Integer
  Get
    Return m_DisplayOrder
  End Get
  Set(ByVal Value As Integer)
    m_DisplayOrder = Value
  End Set
End Property

  <DataFieldBinding("RecipeDetailUtensilText"), _
            Category("Default"), _
    Description("Gets or Sets the Utensil Text"), _
    Browsable(True)> _
  Public Property Text() As String
    Get
    Return m_Text
    End Get
    Set(ByVal Value As String)
    m_Text = Value
    End Set
  End Property

  ''' <summary>
  ''' Created on first read of BaseQueryBuilder and reused by all instances.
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
    ' Copies the base builder, names the utensils table and maps RecipeDetailUtensilId to ID as
    ' primary key before BindAttributes runs.
    Dim ThisQueryBuilder As New QueryBuilder(MyBase.BaseQueryBuilder)
    With ThisQueryBuilder
      .Table = "Recipe.Recipes.Details.Utensils"
      .Schema.Rows.Add("RecipeDetailUtensilId", "ID", ColumnFlags.PrimaryKey Or ColumnFlags.Insert Or ColumnFlags.Update)
      BindAttributes(ThisQueryBuilder)
    End With
    Return ThisQueryBuilder
  End Function

  Public Overrides Function DumpObject(Optional Indent As Integer = 0) As String
    Dim RtnVal As New System.Text.StringBuilder
    ' Adds nothing beyond the base dump, since a utensil has no child lists.
    RtnVal.AppendLine(MyBase.DumpObject(Indent))
    Return RtnVal.ToString
  End Function
End Class
