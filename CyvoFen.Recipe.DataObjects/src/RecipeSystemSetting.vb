' Maps a recipe setting, which is a name with a string value, onto the Recipe.Settings table.
' Instances can be created empty, from a name and value, by loading an existing record by ID, or
' by filling from a data row. The query builder that describes the table is built on first request
' and then shared by all instances.
Imports System
Imports System.Data
Imports System.Data.SqlTypes
Imports System.ComponentModel
Imports TorreTo.Data

Public Class RecipeSystemSetting

    Inherits SystemObject


#Region "Local fields"

    Private m_Value As String = String.Empty
    ''' <summary>
    ''' Shared by all instances. It stays Nothing until BaseQueryBuilder first builds it.
    ''' </summary>
    Private Shared m_QueryBuilder As QueryBuilder = Nothing

#End Region


#Region " Constructor(s)"

    Public Sub New()
    End Sub

    Public Sub New(ByVal ObjectName As String, ByVal ObjectValue As String)
        MyBase.New(ObjectName)
        Value = ObjectValue
    End Sub

    Public Sub New(ByVal ObjectID As Guid)
        MyBase.New(ObjectID)
        ' The base constructor stores the ID first, so Load can fetch the matching record.
        Load(False)
    End Sub

    Public Sub New(ByVal row As DataRow)
        Fill(row)
    End Sub

#End Region


#Region "Public properties"

    <DataFieldBinding("SettingValue")> _
    <Category("Default")> _
    <Description("Gets or Sets the setting value")> _
    <Browsable(True)> _
    Public Property Value() As String
        Get
            Return Me.m_Value
        End Get
        Set(ByVal Value As String)
            Me.m_Value = Value
        End Set
    End Property

#End Region

#Region "Data binding"

    Protected Overrides ReadOnly Property BaseQueryBuilder() As QueryBuilder
        Get
            If m_QueryBuilder Is Nothing Then
                m_QueryBuilder = CreatePrivateQueryBuilder()
            End If

            Return m_QueryBuilder
        End Get
    End Property

    Private Function CreatePrivateQueryBuilder() As QueryBuilder
        ' Starts from the base class's builder so the inherited mapping is kept, then adds this
        ' table's columns.
        Dim builder As New QueryBuilder(MyBase.BaseQueryBuilder)
        With builder
            .Table = "Recipe.Settings"
            'Create a schema for the settings table
            .Schema.Rows.Add("SettingId", "ID", CType(39, ColumnFlags))
            .Schema.Rows.Add("SettingName", "Name")
            .Schema.Rows.Add("SettingDescription", "Description")
        End With

        'Bind all the class attributes
        BindAttributes(builder)
        Return builder
    End Function

#End Region

End Class
