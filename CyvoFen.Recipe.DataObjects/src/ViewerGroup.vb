' Models a stored viewer group (table Recipe.ViewerGroups) with a type, a display order and a list
' of RecipeViewerGroup links to recipe groups. The link list is loaded lazily on first use of
' RecipeGroups, or eagerly by LoadAssociatedObjects, using a query joined to Recipe.Groups and
' sorted by group name. SaveAssociatedObjects first saves any recipe groups that are still new,
' then saves the links under this group's ID. Delete with DeleteAll removes the links before the
' base class deletes the group row.
Imports System.ComponentModel
Imports TorreTo.Data

Public Class ViewerGroup
    Inherits SystemObject

    Private m_GroupType As GroupTypes = ViewerGroup.GroupTypes.Recipe
    Private m_DisplayOrder As Integer = 0
    ''' <summary>
    ''' Nothing means the links have not been loaded; LoadRecipeGroups always replaces the list.
    ''' </summary>
    Private m_RecipeGroups As UniqueObjectList(Of RecipeViewerGroup) = Nothing

#Region " Database "

    ''' <summary>
    ''' Created on first access and shared by all ViewerGroup instances.
    ''' </summary>
    Private Shared m_QueryBuilder As QueryBuilder = Nothing

    Public Sub New()

    End Sub

    Public Sub New(ByVal ObjectName As String)
        MyBase.New(ObjectName)
    End Sub

    Public Sub New(ByVal ObjectID As Guid)
        MyBase.New(ObjectID)
        Load(False)
    End Sub

    Public Sub New(ByVal row As DataRow)
        Fill(row)
    End Sub

#End Region


#Region " Public Properties "

    <DataFieldBindingAttribute("ViewerGroupType"), _
        Category("Default"), _
        Browsable(True), _
        Description("Gets or Sets the Group Type (used in the rendering of the recipes)")> _
    Public Property GroupType() As GroupTypes
        Get
            Return m_GroupType
        End Get
        Set(ByVal value As GroupTypes)
            m_GroupType = value
        End Set
    End Property

    <DataFieldBinding("ViewerGroupSequenceNumber"), _
        Description("Gets or Sets the display order of the group."), _
        Category("Default"), _
        Browsable(True)> _
    Public Property DisplayOrder() As Integer
        Get
            Return m_DisplayOrder
        End Get
        Set(ByVal value As Integer)
            m_DisplayOrder = value
        End Set
    End Property

    <Category("Default"), _
        Browsable(True), _
        Description("Gets a list of RecipeGroups that are a part of this object")> _
    Public ReadOnly Property RecipeGroups() As UniqueObjectList(Of RecipeViewerGroup)
        Get
            If (m_RecipeGroups Is Nothing) Then
                LoadRecipeGroups()
            End If

            Return m_RecipeGroups
        End Get
    End Property

#End Region

#Region " Public Members "


    ''' <summary>
    ''' Display order is the list count after the add, so positions start at 1: the third group
    ''' appended gets 3.
    ''' </summary>
    Public Function AppendGroup(ByVal Group As RecipeGroup) As RecipeViewerGroup
        Dim ot As RecipeViewerGroup = Me.RecipeGroups.Add(New RecipeViewerGroup(Group))
        ot.DisplayOrder = Me.RecipeGroups.Count

        Return ot
    End Function

#End Region

#Region " Database Interaction "

    Public Overrides Sub LoadAssociatedObjects()
        MyBase.LoadAssociatedObjects()

        LoadRecipeGroups()
    End Sub

    Public Sub LoadRecipeGroups()
        ' A fresh list is made on every call, so reloading discards links added since the last
        ' save.
        m_RecipeGroups = New UniqueObjectList(Of RecipeViewerGroup)()

        ' A new group has no stored links, so it keeps an empty list without a query.
        If Not (Me.IsNew) Then
            Dim qb As QueryBuilder = (New RecipeViewerGroup).QueryBuilder
            ' The join exists only so the rows can be sorted by g.GroupName; the filter is applied
            ' to the link table's ViewerGroupId.
            qb.AppendJoin("INNER JOIN [Recipe.Groups] g on g.GroupId = " & qb.GetQualifiedColumn("GroupId"))
            qb.AppendWhere("ViewerGroupId=@ViewerGroupId")

            ' Rows come back in group-name order, not in DisplayOrder.
            Using dt As DataTable = Connection.ExecuteDataTable(qb.GetSelectQuery & " ORDER BY g.GroupName", New System.Data.SqlClient.SqlParameter("@ViewerGroupId", Me.ID))
                If Not (dt Is Nothing) AndAlso (dt.Rows.Count > 0) Then
                    Dim row As DataRow
                    For Each row In dt.Rows
                        m_RecipeGroups.Add(New RecipeViewerGroup(row))
                    Next
                End If
            End Using
        End If
    End Sub

    Public Overrides Sub SaveAssociatedObjects()
        MyBase.SaveAssociatedObjects()

        For Each rg As RecipeViewerGroup In Me.RecipeGroups
            ' Recipe groups not saved yet are saved first, so the link rows saved next can
            ' refer to them.
            If (rg.RecipeGroup.IsNew) Then
                rg.RecipeGroup.Save()
            End If
        Next

        ' Links are saved only after their recipe groups exist, keyed by this group's ID.
        Me.RecipeGroups.Save(Me.ID)
    End Sub

    Public Overrides Function Delete(Optional ByVal DeleteAll As Boolean = True) As Boolean
        ' With DeleteAll false, only the group row itself is deleted through the base class.
        If (DeleteAll) Then
            DeleteAssociatedObjects()
        End If

        Return MyBase.Delete(DeleteAll)
    End Function

    Public Overrides Sub DeleteAssociatedObjects()
        MyBase.DeleteAssociatedObjects()

        ' Going through the property loads the links from the database first if needed, so stored
        ' links are deleted even when they were never read.
        Me.RecipeGroups.Delete()
    End Sub

#End Region

#Region " Querying/Dumping "

    Protected Overrides ReadOnly Property BaseQueryBuilder() As QueryBuilder
        Get
            If (IsNothing(m_QueryBuilder)) Then
                m_QueryBuilder = CreatePrivateQueryBuilder()
            End If

            Return m_QueryBuilder
        End Get
    End Property

    Private Function CreatePrivateQueryBuilder() As QueryBuilder
        Dim qb As New QueryBuilder(MyBase.BaseQueryBuilder)

        With qb
            .Table = "Recipe.ViewerGroups"
            .Schema.Rows.Add("ViewerGroupId", "ID", ColumnFlags.FullKey)
            .Schema.Rows.Add("ViewerGroupName", "Name")
            .Schema.Rows.Add("ViewerGroupDescription", "Description")
            Me.BindAttributes(qb)
        End With

        Return qb
    End Function

    Public Overrides Function DumpObject(Optional ByVal Indent As Integer = 0) As String
        Dim sDump As String = MyBase.DumpObject(Indent)
        ' The link dump is indented 10 further than this object's own dump.
        sDump += Me.RecipeGroups.Dump("Recipe Groups", Indent + 10)

        Return sDump
    End Function

#End Region


    Enum GroupTypes
        ''' <summary>
        ''' The only value, and the default for new groups.
        ''' </summary>
        Recipe = 0
    End Enum

End Class
