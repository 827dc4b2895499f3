' Represents a row in [Recipe.ViewerGroups.Groups] that places a recipe group under a viewer
' group, with a display order. The group is held as an id plus a cached object, which the setters
' keep in step. When the object is missing on a saved row, LoadGroup fetches it from
' [Recipe.Groups] using RecipeGroup's own query builder. RecipeGroup reads this same table for
' InCategory and deletes from it in DeleteRecipes.
Imports TorreTo.Data
Imports System.ComponentModel
Imports System.Data.Common
Imports System.Data.SqlClient

Public Class RecipeViewerGroup
    Inherits UniqueTimestampedObject

#Region "Variables"

    Private m_RecipeGroup As RecipeGroup = Nothing
    Private m_RecipeGroupId As Guid = Guid.Empty
    Private m_ViewerGroupId As Guid = Guid.Empty
    Private m_DisplayOrder As Integer = 0

    ''' <summary>
    ''' Shared by all instances and built on first use by BaseQueryBuilder.
    ''' </summary>
    Private Shared m_QueryBuilder As QueryBuilder = Nothing

#End Region

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(ByVal row As DataRow)
        Fill(row)
    End Sub

    Public Sub New(ByVal RecipeGroup As RecipeGroup)
        MyBase.New()
        ' Assigns through the property setter, so the group id is copied too.
        Me.RecipeGroup = RecipeGroup
    End Sub

#Region "Public Properties"

    ''' <summary>
    ''' The group that the recipe belongs to
    ''' </summary>
    <Description("Gets the RecipeGroup linked to this object")> _
    <Browsable(True)> _
   <Category("Default")> _
    Public Property RecipeGroup() As RecipeGroup
        Get
            ' Only saved rows try a database load. A new object returns whatever group was set,
            ' which may be Nothing.
            If m_RecipeGroup Is Nothing AndAlso Not IsNew Then LoadGroup()
            Return m_RecipeGroup
        End Get
        Set(ByVal value As RecipeGroup)
            m_RecipeGroup = value
            ' Keeps the id in step with the object; Nothing gives Guid.Empty.
            m_RecipeGroupId = If(value Is Nothing, Guid.Empty, value.ID)
        End Set
    End Property

    ''' <summary>
    ''' The recipe group Id
    ''' </summary>
    <Category("Default")> _
    <Browsable(True)> _
    <Description("The Recipe Group Id")> _
    <DataFieldBinding("GroupId")> _
    Public Property RecipeGroupId() As Guid
        Get
            If m_RecipeGroupId = Guid.Empty AndAlso RecipeGroup IsNot Nothing Then m_RecipeGroupId = RecipeGroup.ID
            Return m_RecipeGroupId
        End Get
        Set(ByVal value As Guid)
            m_RecipeGroupId = value
            ' Dropping the cached group makes the next RecipeGroup read load the group for this
            ' id.
            m_RecipeGroup = Nothing
        End Set
    End Property

    ''' <summary>
    '''     Viewer Group Id
    ''' </summary>
    <Browsable(True)> _
    <DataObjectListParentId()> _
    <Description("The Viewer Group Id")> _
    <Category("Default")> _
    <DataFieldBinding("ViewerGroupId")> _
    Public Property ViewerGroupId() As Guid
        Get
            ' Only an id is kept for the viewer group; no object is cached or loaded for it.
            Return m_ViewerGroupId
        End Get
        Set(ByVal Value As Guid)
            m_ViewerGroupId = Value
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the Display Order of the Recipe Viewer Groups
    ''' </summary>
    <DataFieldBinding("ViewerGroupGroupSequenceNumber")> _
    <Browsable(True)> _
    <Description("The display sequence number")> _
    <Category("Default")> _
    Public Property DisplayOrder() As Integer
        Get
            ' Stored as ViewerGroupGroupSequenceNumber.
            Return m_DisplayOrder
        End Get
        Set(ByVal Value As Integer)
            m_DisplayOrder = Value
        End Set
    End Property

#End Region

#Region "Public Methods"

    ''' <summary>
    ''' Load all associated Groups
    ''' </summary>
    Public Overrides Sub LoadAssociatedObjects()
        MyBase.LoadAssociatedObjects()
        LoadGroup()
    End Sub

    Public Sub LoadGroup()

        ' New rows skip the query, so the group stays whatever was set.
        If Not IsNew Then
            Dim dt As DataTable

            ' A fresh RecipeGroup supplies the full group query, including its recipe-count join.
            ' The loaded group's RecipeCount is therefore filled without loading its recipes.
            Dim qb As QueryBuilder = New RecipeGroup().QueryBuilder
            qb.AppendWhere("GroupId=@GroupId")
            dt = Connection.ExecuteDataTable(qb.GetSelectQuery(), New DbParameter() {New SqlParameter("@GroupId", RecipeGroupId)})
            Try
                ' Only an exact single match is taken; no matching row leaves RecipeGroup
                ' unchanged.
                If (dt IsNot Nothing) AndAlso (dt.Rows.Count = 1) Then
                    ' Assigning through the property also resets the id from the loaded group.
                    Me.RecipeGroup = New RecipeGroup(dt.Rows(0))
                End If
            Finally
                If Not dt Is Nothing Then dt.Dispose()
            End Try
        End If
    End Sub

#End Region

#Region "Query Builder"

    Protected Overrides ReadOnly Property BaseQueryBuilder() As QueryBuilder
        Get
            ' If the shared variable hasn't yet been initialized, create it
            If m_QueryBuilder Is Nothing Then m_QueryBuilder = CreatePrivateQueryBuilder()
            Return m_QueryBuilder
        End Get
    End Property

    Private Function CreatePrivateQueryBuilder() As QueryBuilder
        Dim qb As New QueryBuilder(MyBase.BaseQueryBuilder)

        With qb
            .Table = "Recipe.ViewerGroups.Groups"
            .TableAlias = "t"
            ' ViewerGroupGroupId is the row's own key, mapped to ID.
            .Schema.Rows.Add("ViewerGroupGroupId", "ID", ColumnFlags.PrimaryKey Or ColumnFlags.NeverUpdate Or ColumnFlags.Insertable)
            BindAttributes(qb)
        End With

        Return qb

    End Function


#End Region

#Region "Debug Info"

    ''' <summary>
    ''' Overridden to support debug information
    ''' </summary>
    Public Overrides Function DumpObject(Optional ByVal Indent As Integer = 0) As String
        Dim output As String = MyBase.DumpObject(Indent)

        Dim group As RecipeGroup = RecipeGroup
        ' Reading RecipeGroup may load the group. The group's dump, including its recipes, is
        ' appended ten levels deeper.
        If group IsNot Nothing Then output = output & group.DumpObject(Indent + 10)

        Return output
    End Function

#End Region


End Class
